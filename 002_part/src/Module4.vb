Module Module4

    Public Sub ADDLOG(str As String, user As String)

    End Sub
End Module
