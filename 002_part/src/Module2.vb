Imports System.IO
Module Module2
    ''' <summary>
    ''' Splits data on ? and returns field No, so "X?a?b" with No 1 gives "a"; a No beyond the last
    ''' field throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetItemStreamText(data As String, No As Integer) As String
        Dim dat As String() = data.Split("?")
        GetItemStreamText = dat(No)
    End Function
    Public Function GetDataFromStreamText(Data As String, No As Integer) As Byte()
        Dim dat As String() = Data.Split("?")
        GetDataFromStreamText = System.Convert.FromBase64String(dat(No))
    End Function
    ''' <summary>
    ''' Builds name?base64? so field 0 reads back the name and field 1 the bytes; the trailing ?
    ''' only adds an empty last field.
    ''' </summary>
    Public Function ToBase64EncodedData(Keyfilename As String, data As Byte()) As String
        ToBase64EncodedData = Keyfilename & "?" & System.Convert.ToBase64String(data) & "?"
    End Function

    Public Sub DeleteFile(filename As String)
        File.Delete(filename)
    End Sub

End Module
