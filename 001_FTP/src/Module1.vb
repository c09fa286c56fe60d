Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Friend Module Module1
    '文字列を暗号化する
    Public Function EC_password(ByVal sourceString As String, password As String) As String
        '暗号化アルゴリズムRijndaelオブジェクトを作成する
        Dim rijndael As RijndaelManaged = New RijndaelManaged()

        ' Single-byte placeholders; GenerateKeyFromPassword replaces both arrays through ByRef
        ' with arrays of the right length.
        Dim key As Byte() = New Byte(0) {}
        Dim iv As Byte() = New Byte(0) {}
        ' Key and IV both come only from the password, so the same password always gives the same
        ' pair, which is what lets DC_password undo this output.
        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        '文字列をバイト型配列に変換す
        Dim sourceBytes As Byte() = Encoding.UTF8.GetBytes(sourceString)

        '対称暗号化オブジェクトの作成
        Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor()
        ' TransformFinalBlock handles the whole input at once and pads it to the block size, so
        ' with a 128-bit block a 5-byte UTF-8 input becomes 16 bytes.
        Dim encrypted As Byte() = encryptor.TransformFinalBlock(sourceBytes, 0, sourceBytes.Length)
        encryptor.Dispose()

        'Base64で文字列に変更して結果を返す
        Return Convert.ToBase64String(encrypted)
    End Function
    '文字列を復号化する
    Public Function DC_password(ByVal sourceString As String, password As String) As String
        '暗号化アルゴリズムRijndaelオブジェクトを作成する
        Dim rijndael As RijndaelManaged = New RijndaelManaged()

        Dim key As Byte() = New Byte(0) {}
        Dim iv As Byte() = New Byte(0) {}
        ' Must use the same derivation as EC_password; a different password gives a different key
        ' and IV, and the text is not recovered.
        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        rijndael.IV = iv

        'Base64で文字列をバイト型配列に変換する
        Dim sourceBytes As Byte() = Convert.FromBase64String(sourceString)

        '対称復号化オブジェクトの作成
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()
        ' Input must be the Base64 text made by EC_password, or FromBase64String and this step
        ' fail.
        Dim decrypted As Byte() = decryptor.TransformFinalBlock(sourceBytes, 0, sourceBytes.Length)
        decryptor.Dispose()

        'バイト型配列を文字列に変換して結果を返す
        Return Encoding.UTF8.GetString(decrypted)
    End Function
    ''' <summary>
    ''' Callers pass key and block sizes in bits; both outputs are read from one PBKDF2 stream.
    ''' </summary>
    Private Sub GenerateKeyFromPassword(password As String, keySize As Integer, ByRef key As Byte(), blockSize As Integer, ByRef iv As Byte())
        'Saltを決定する
        'Saltは必ず8バイト以上である必要がある
        Dim salt As Byte() = Encoding.UTF8.GetBytes("saltは必ず8バイト以上")
        ' The fixed salt keeps the derivation the same on every call.
        Dim deriveBytes = New Rfc2898DeriveBytes(password, salt)
        '//Iteration countを決定する
        deriveBytes.IterationCount = 1000
        ' Bits become bytes: a 256-bit key gives 32 bytes.
        key = deriveBytes.GetBytes(keySize \ 8)
        ' GetBytes continues the stream, so the IV is the 16 bytes (128-bit block) after the key;
        ' swapping these two calls changes both values.
        iv = deriveBytes.GetBytes(blockSize \ 8)
    End Sub

    ''' <summary>
    ''' Returns True if the directory at uri can be listed with cred; a missing folder, a failed
    ''' login or a failed connection give False, and other protocol errors are rethrown.
    ''' </summary>
    Function dirExists(cred As NetworkCredential, uri As String) As Boolean
        'FtpWebRequestの作成
        Dim ftpReq As FtpWebRequest = CType(WebRequest.Create(uri), FtpWebRequest)
        'ログインユーザー名とパスワードを指定
        ftpReq.Proxy = Nothing          '指定しないと遅い
        ftpReq.Credentials = cred
        'NLSTメソッドを指定（ファイル一覧を取得）すると、フォルダーが存在しないときに例外になる
        '存在チェックの場合はこれを使用する
        ftpReq.UsePassive = False
        ftpReq.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

        Dim ftpRes As FtpWebResponse = Nothing
        Try
            '応答を取得
            ftpRes = CType(ftpReq.GetResponse(), FtpWebResponse)
            ' Finally still runs after this Return and closes the response.
            Return True
        Catch ex As WebException
            Dim res As System.Net.FtpWebResponse
            ' Only protocol errors carry a server response with an FTP status code to inspect.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                res = CType(ex.Response, System.Net.FtpWebResponse)
                ' Finally closes the error response too.
                ftpRes = res
                If res.StatusCode = FtpStatusCode.ActionNotTakenFileUnavailable Then
                    'フォルダーが存在しない場合の応答
                    Return False
                ElseIf res.StatusCode = FtpStatusCode.NotLoggedIn Then
                    'ユーザー名またはパスワードが違う場合の応答
                    Return False
                Else
                    ' Rethrows the original exception after Finally closes the error response.
                    Throw
                End If
            ElseIf ex.Status <> WebExceptionStatus.Success Then
                '接続に失敗した場合
                '（プロキシの設定間違いやタイムアウト）
                Return False
            Else
                ' Reached only when the status is Success despite the exception.
                Throw
            End If
        Finally
            If Not ftpRes Is Nothing Then
                ftpRes.Close()
            End If
        End Try
    End Function
End Module
