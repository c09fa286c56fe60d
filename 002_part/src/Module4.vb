Module Module4

    Public Sub ADDLOG(str As String, user As String)
        ' Each thread has its own My.Application, and under Mono one thread's log listener that holds
        ' the file open keeps the others out, so the file is closed after each entry.
        SyncLock GetType(Module4)
            My.Application.Log.WriteEntry(str & " : " & user)
            My.Application.Log.DefaultFileLogWriter.Close()
        End SyncLock
    End Sub
End Module
