Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Module Module1

    ''' <summary>
    ''' Every query in Module3 creates its command from this one shared connection, so it must be
    ''' open before any of those functions runs.
    ''' </summary>
    Public Cn As New SqlConnection
    Public DB_Connect As String
    Public DB_Password As String
    Public FTP_URL As String
    Public FTP_USER As String
    Public FTP_PASSWORD As String

    ''' <summary>
    ''' Encrypts the UTF-8 bytes of sourceString with a key and IV both derived from password, and
    ''' returns Base64 text; DC_password with the same password reverses it.
    ''' </summary>
    Public Function EC_password(ByVal sourceString As String, ByVal password As String) As String
        Dim rijndael As New RijndaelManaged()
        ' These one-byte arrays are placeholders; GenerateKeyFromPassword replaces both through
        ' ByRef before they are assigned to the cipher.
        Dim key As Byte() = New Byte(0) {}
        Dim iv As Byte() = New Byte(0) {}

        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        Dim strmArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sourceString)
        Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor()
        Dim encryptedArray As Byte() = encryptor.TransformFinalBlock(strmArray, 0, strmArray.Length)
        encryptor.Dispose()

        Return Convert.ToBase64String(encryptedArray)
    End Function

    Public Function DC_password(ByVal sourceString As String, ByVal password As String) As String
        Dim rijndael As New RijndaelManaged()
        Dim key As Byte() = New Byte(0) {}
        Dim iv As Byte() = New Byte(0) {}

        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        Dim strmArray As Byte() = Convert.FromBase64String(sourceString)
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()
        Dim decryptedArray As Byte() = decryptor.TransformFinalBlock(strmArray, 0, strmArray.Length)
        decryptor.Dispose()

        Return System.Text.Encoding.UTF8.GetString(decryptedArray)

    End Function

    ''' <summary>
    ''' PBKDF2 with a fixed salt and 1000 iterations makes the same password always yield the same
    ''' key and IV; with the RijndaelManaged defaults of a 256-bit key and 128-bit block it takes 32
    ''' key bytes, then the next 16 bytes of the same stream as the IV.
    ''' </summary>
    Private Sub GenerateKeyFromPassword(ByVal password As String, ByVal keySize As Integer, ByRef key As Byte(), ByVal blockSize As Integer, ByRef iv As Byte())
        Dim salt As Byte() = System.Text.Encoding.UTF8.GetBytes("saltは必ず8バイト以上")
        Dim rfc2898 As New Rfc2898DeriveBytes(password, salt)
        rfc2898.IterationCount = 1000
        key = rfc2898.GetBytes(keySize \ 8)
        iv = rfc2898.GetBytes(blockSize \ 8)
    End Sub

End Module
