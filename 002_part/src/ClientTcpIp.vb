Imports System.IO
Imports System.Text
Imports System.Net.Sockets
Imports System.Data.SqlClient

''' <summary>
''' Serves one connected client on its own reading thread. ReadWrite receives LF-terminated UTF-8
''' requests and dispatches on the first item. Each handler's reply goes back through
''' SendMessageText, and status lines go to the form. Handlers share the per-connection fields
''' (user, OK_USER and the file_ fields), so the values set by one request are still there for the
''' next.
''' </summary>
Public Class ClientTcpIp
    Dim Fm As Form1
    Public ADDRESS As String
    Public objSck As TcpClient
    Public objStm As NetworkStream

    Public user As String
    Public OK_USER As String

    ''' <summary>
    ''' Runs until the client disconnects, or until an exception occurs while the socket is no
    ''' longer connected. The stream and socket are closed only on that way out.
    ''' </summary>
    Public Sub ReadWrite()
        Do
            Try
                Dim messageData As MemoryStream
                Do
                    ' A new 1 KB buffer and a new MemoryStream are made for each request, so no
                    ' bytes from the previous request carry over.
                    Dim readBuffer As Byte() = New Byte(1023) {}
                    messageData = New MemoryStream

                    '受信する
                    Dim byteSize As Integer = 0
                    Do

                        ' A zero-byte read means the peer closed the stream. If nothing was
                        ' gathered yet, the check below turns this into a disconnect. Any partial
                        ' data already gathered is still dispatched, and the next read then
                        ' returns zero again.
                        byteSize = objStm.Read(readBuffer, 0, readBuffer.Length)
                        If byteSize = 0 Then
                            Exit Do
                        End If


                        ' 終了文字（"\n"）以外の時、受信データのバイト数分、バッファーをまわす
                        messageData.Write(readBuffer, 0, byteSize)

                    Loop While (objStm.DataAvailable OrElse readBuffer(byteSize - 1) <> 10)

                    ' This is the only normal way out of the request loop. It is reached when a
                    ' read returns zero bytes before any data for a new request arrives.
                    If messageData.Length <= 0 Then
                        Exit Do
                    End If

                    ' バイト型配列をString型に変換
                    Dim message As String = Encoding.UTF8.GetString(messageData.ToArray(), 0, CInt(messageData.Length))

                    messageData.Dispose()

                    ' Drops the trailing LF so that it is not kept in the last item of the
                    ' request.
                    message = message.TrimEnd(ControlChars.Lf)

                    ' Item 0 is the command key. Every branch below ends with Continue Do, which
                    ' starts the next request in the inner loop, not the outer one.
                    Dim KEY As String = GetItemStreamText(message, 0)

                    ' LOGIN is the only command accepted before a successful login. Its reply is
                    ' sent first, and only then is OK_USER set from item 0 of that reply; an empty
                    ' item means the login failed. The user is taken from the request even when
                    ' the login fails, so later log lines name whoever tried.
                    If KEY = "LOGIN" Then
                        Dim retWK As String = RetLOGIN(message)
                        SendMessageText("LOGIN", retWK)

                        user = GetItemStreamText(message, 1)
                        OK_USER = GetItemStreamText(retWK, 0)
                        If OK_USER = "" Then
                            ADDLOG("ログイン失敗", user & ":" & ADDRESS)
                            Fm.Invoke(WriteLineMessageDelegate, {"ログイン失敗：(" & user & ":" & ADDRESS & ")"})
                        Else
                            ADDLOG("ログイン成功", user & ":" & ADDRESS)
                            Fm.Invoke(WriteLineMessageDelegate, {"ログイン成功：(" & user & ":" & ADDRESS & ")"})
                        End If
                        Continue Do
                    End If

                    If KEY = "FOLDERGP" Then
                        ' An empty OK_USER means no successful login on this connection. Each
                        ' command then gets its own fixed reply instead of running its handler,
                        ' and the number of items in that reply differs per key.
                        If OK_USER = "" Then
                            SendMessageText("FOLDERGP", "0?")
                        Else
                            Dim retWK As String = RetFOLDERGP(message)
                            SendMessageText("FOLDERGP", retWK)
                        End If
                        Continue Do
                    End If

                    If KEY = "FOLDERNODE" Then
                        If OK_USER = "" Then
                            SendMessageText("FOLDERNODE", "0?0?")
                        Else
                            Dim retWK As String = RetFOLDERNODE(message)
                            SendMessageText("FOLDERNODE", retWK)
                        End If
                        Continue Do
                    End If

                    If KEY = "FILE" Then

                        If OK_USER = "" Then
                            SendMessageText("FILE", "0?0?")
                        Else
                            Dim retWK As String = RetFILE(message)
                            SendMessageText("FILE", retWK)
                        End If
                        Continue Do
                    End If

                    If KEY = "UPLOAD" Then
                        If OK_USER = "" Then
                            SendMessageText("UPLOAD", "NG")
                        Else
                            Dim retWK As String = RetUPLOAD(message)
                            SendMessageText("UPLOAD", retWK)

                            ' The log names item 2 of the request. The status line uses file_org,
                            ' which RetUPLOAD sets from the same item before any database work, so
                            ' both show the same name even when the reply is NG.
                            ADDLOG("アップロード：" & GetItemStreamText(message, 2), user & ":" & ADDRESS)
                            Fm.Invoke(WriteLineMessageDelegate, {"アップロード：(" & user & "：" & ADDRESS & ")：" & file_org})
                        End If
                        Continue Do
                    End If

                    If KEY = "DOWNLOAD" Then
                        ' Unlike the other commands, DOWNLOAD sends no reply at all when no one is
                        ' logged in.
                        If Not (OK_USER = "") Then
                            Dim retWK As String = RetDOWNLOAD(message)
                            SendMessageText("DOWNLOAD", retWK)

                            ADDLOG("ダウンロード：" & GetItemStreamText(message, 3), user & ":" & ADDRESS)
                            Fm.Invoke(WriteLineMessageDelegate, {"ダウンロード：(" & user & "：" & ADDRESS & ")：" & GetItemStreamText(message, 3)})
                        End If
                        Continue Do
                    End If


                    If KEY = "DELFILE" Then
                        If OK_USER = "" Then
                            SendMessageText("DELFILE", "NG")
                        Else
                            Dim retWK As String = RetDELFILE(message)
                            SendMessageText("DELFILE", retWK)
                        End If
                        ' For DELFILE, UPDATEFILE, DELNODE, UPDATENODE and ADDNODE, the log and
                        ' status lines are written whether or not the user is logged in.
                        ADDLOG("ファイル削除：" & GetItemStreamText(message, 1) & "," & GetItemStreamText(message, 2) & "：" & GetItemStreamText(message, 3), user & ":" & ADDRESS)
                        Fm.Invoke(WriteLineMessageDelegate, {"ファイル削除：(" & user & "：" & ADDRESS & ")：" & GetItemStreamText(message, 1) & "," & GetItemStreamText(message, 2) & "：" & GetItemStreamText(message, 3)})
                        Continue Do
                    End If

                    If KEY = "UPDATEFILE" Then
                        If OK_USER = "" Then
                            SendMessageText("UPDATEFILE", "NG")
                        Else
                            Dim retWK As String = RetUPDATEFILE(message)
                            SendMessageText("UPDATEFILE", retWK)
                        End If
                        ADDLOG("ファイル情報の変更", user & ":" & ADDRESS)
                        Fm.Invoke(WriteLineMessageDelegate, {"ファイル情報の変更：(" & user & "：" & ADDRESS & ")"})
                        Continue Do
                    End If

                    If KEY = "DELNODE" Then
                        If OK_USER = "" Then
                            SendMessageText("DELNODE", "NG")
                        Else
                            Dim retWK As String = RetDELNODE(message)
                            SendMessageText("DELNODE", retWK)
                        End If
                        ADDLOG("フォルダの削除", user & ":" & ADDRESS)
                        Fm.Invoke(WriteLineMessageDelegate, {"フォルダの削除：(" & user & "：" & ADDRESS & ")"})
                        Continue Do
                    End If


                    If KEY = "UPDATENODE" Then
                        If OK_USER = "" Then
                            SendMessageText("UPDATENODE", "NG")
                        Else
                            Dim retWK As String = RetUPDATENODE(message)
                            SendMessageText("UPDATENODE", retWK)
                        End If
                        ADDLOG("フォルダ情報の変更", user & ":" & ADDRESS)
                        Fm.Invoke(WriteLineMessageDelegate, {"フォルダ情報の変更：(" & user & "：" & ADDRESS & ")"})
                        Continue Do
                    End If

                    If KEY = "ADDNODE" Then
                        If OK_USER = "" Then
                            SendMessageText("ADDNODE", "NG?0")
                        Else
                            Dim retWK As String = RetADDNODE(message)
                            SendMessageText("ADDNODE", retWK)
                        End If
                        ADDLOG("フォルダの追加", user & ":" & ADDRESS)
                        Fm.Invoke(WriteLineMessageDelegate, {"フォルダの追加：(" & user & "：" & ADDRESS & ")"})
                        Continue Do
                    End If

                    If KEY = "INFONODE" Then
                        If OK_USER = "" Then
                            SendMessageText("INFONODE", "NG?")
                        Else
                            Dim retWK As String = RetINFONODE(message)
                            SendMessageText("INFONODE", retWK)
                        End If
                        Continue Do
                    End If

                    If KEY = "SEARACH" Then
                        If OK_USER = "" Then
                            SendMessageText("SEARACH", "0?")
                        Else
                            Dim retWK As String = RetSEARACH(message)
                            SendMessageText("SEARACH", retWK)
                        End If
                        Continue Do
                    End If


                    ' UPLOADNG never sends a reply. Its status line shows file_org as left by the
                    ' most recent RetUPLOAD or RetDOWNLOAD on this connection.
                    If KEY = "UPLOADNG" Then
                        If Not (OK_USER = "") Then
                            RetUPLOADNG(message)
                            Fm.Invoke(WriteLineMessageDelegate, {"アップロード失敗：(" & user & "：" & ADDRESS & ")：" & file_org})
                        End If
                        Continue Do
                    End If

                    ' An unknown key is logged and the connection stays open for the next request,
                    ' with nothing sent back.
                    ADDLOG("キーが無効です。", user & ":" & ADDRESS)
                    Fm.Invoke(WriteLineMessageDelegate, {"キーが無効です。：(" & user & "：" & ADDRESS & ")"})


                Loop

                ' Reached only from the empty-read exit, so this closes the empty stream made for
                ' the request that never came.
                messageData.Close()
                ADDLOG("クライアントが切断されました。", user & ":" & ADDRESS)
                Fm.Invoke(WriteLineMessageDelegate, {"クライアントが切断されました。：(" & user & "：" & ADDRESS & ")"})
            Catch ex As Exception
                ADDLOG("エラーが発生しました。", user & ":" & ADDRESS)
                Fm.Invoke(WriteLineMessageDelegate, {"エラーが発生しました。：(" & user & "：" & ADDRESS & ")" & ex.Message})

                ' Closing the default file log writer flushes the exception to the log file. The
                ' writer is reopened on the next write.
                My.Application.Log.WriteException(ex)
                My.Application.Log.DefaultFileLogWriter.Close()

                ' A stream closed by 停止 or by closing the window ends the thread.
                If objSck.Connected Then Continue Do
            End Try
            ' Closing the stream and then the socket makes this connection unusable, so the thread
            ' leaves the outer loop.
            objStm.Close()
            objSck.Close()
            Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' Frames a reply as key, "?", text, "?" and LF. For example, ("UPLOAD", "NG") is sent as
    ''' "UPLOAD?NG?" followed by LF. When the text already ends in "?", as "0?" does, the frame ends
    ''' in "??".
    ''' </summary>
    Public Sub SendMessageText(ByVal key As String, ByVal strText As String)
        Dim message As String = key & "?" & strText & "?"


        Dim sendBytes As Byte() = Encoding.UTF8.GetBytes(message & ControlChars.Lf)
        objStm.Write(sendBytes, 0, sendBytes.Length)
        objStm.Flush()
    End Sub

    ''' <summary>
    ''' Binds the delegate to the form's WriteLineMessage. Every status line from the reading thread
    ''' reaches the form through Fm.Invoke with this delegate.
    ''' </summary>
    Sub New(ByVal frm As Form1)
        Fm = frm
        WriteLineMessageDelegate = New WriteLineMessageHandler(AddressOf Fm.WriteLineMessage)
    End Sub
    Delegate Sub WriteLineMessageHandler(ByVal message As String)

    Dim WriteLineMessageDelegate As WriteLineMessageHandler

    ''' <summary>
    ''' These fields are filled per request by RetUPLOAD or RetDOWNLOAD and are read afterwards by
    ''' ReadWrite's status lines. They keep their values between requests.
    ''' </summary>
    Public folder_no As String
    Public file_save As String
    Public file_org As String
    Public file_view As String
    Public file_size As Long

    ''' <summary>
    ''' Items 1 to 4 of the request are the folder, the original name, the displayed name and the
    ''' size. file_save gets its real value from the database in RetUPLOAD_SUB.
    ''' </summary>
    Public Function RetUPLOAD(ByVal kdat As String) As String
        folder_no = GetItemStreamText(kdat, 1)
        file_save = "TEST"
        file_org = GetItemStreamText(kdat, 2)
        file_view = GetItemStreamText(kdat, 3)
        ' Implicit String-to-Long conversion happens here, outside RetUPLOAD_SUB's Try. A
        ' non-numeric size therefore throws into ReadWrite's Catch instead of producing an NG
        ' reply.
        file_size = GetItemStreamText(kdat, 4)


        Return RetUPLOAD_SUB()
    End Function

    ''' <summary>
    ''' Chooses the file_no and file_ver for the new row, inserts it, and reads back the file_save
    ''' value the database generated. On success the reply is file_save followed by FTP_URL,
    ''' FTP_USER and FTP_PASSWORD, each ending in "?".
    ''' </summary>
    Public Function RetUPLOAD_SUB() As String
        Dim file_no As Long
        Dim file_ver As Long
        Dim inserted As Boolean
        Dim readerUpdate As SqlDataReader = Nothing
        Dim readerget As SqlDataReader = Nothing
        Try

            Dim SQL As String
            ' One command object carries the three parameters through every query below, so each
            ' later SQL text can refer to them.
            Dim cmd As SqlClient.SqlCommand = Cn.CreateCommand()
            cmd.Parameters.Add("@folder_no", SqlDbType.VarChar).Value = If(folder_no, "")
            cmd.Parameters.Add("@file_org", SqlDbType.VarChar).Value = If(file_org, "")
            cmd.Parameters.Add("@file_view", SqlDbType.NVarChar).Value = If(file_view, "")

            SQL = "SELECT *  FROM m_file_info " & _
                      " WHERE folder_no = @folder_no" & _
                      " AND   file_org = @file_org ORDER BY file_no, file_ver DESC"
            cmd.CommandText = SQL

            readerUpdate = cmd.ExecuteReader
            cmd.Dispose()


            ' A row here means this original name already exists in the folder. Because of the
            ' ordering, the first row holds the lowest matching file_no.
            If readerUpdate.Read() Then
                file_no = CLng(readerUpdate("file_no"))
                ' Each reader is closed before the next ExecuteReader, because a SqlConnection
                ' without multiple active result sets allows only one open reader at a time.
                readerUpdate.Close()

                ' AND binds tighter than OR. Rows therefore match either the same folder and name,
                ' or folder -2 with the same name and this file_no. The first row gives the
                ' highest version of the lowest file_no, and the new version is one more: existing
                ' versions 0 and 1 yield file_ver 2.
                SQL = "SELECT *  FROM m_file_info " & _
                      " WHERE folder_no = @folder_no" & _
                      " AND   file_org = @file_org" & _
                      " OR    folder_no = -2" & _
                      " AND   file_org = @file_org" & _
                      " AND   file_no = " & file_no & _
                      " ORDER BY file_no, file_ver DESC"
                cmd.CommandText = SQL

                readerUpdate = cmd.ExecuteReader
                cmd.Dispose()

                If readerUpdate.Read() Then
                    file_ver = CLng(readerUpdate("file_ver"))
                    file_ver = file_ver + 1
                Else
                    file_ver = 0
                End If
                readerUpdate.Close()

            Else
                readerUpdate.Close()

                ' For a name that is new to the folder, the new file gets the highest file_no in
                ' the table plus one (41 becomes 42), or 0 if the table is empty, and always
                ' starts at version 0.
                SQL = "SELECT *  FROM m_file_info  ORDER BY file_no DESC"

                cmd.CommandText = SQL

                readerUpdate = cmd.ExecuteReader
                cmd.Dispose()

                If readerUpdate.Read() Then
                    file_no = CLng(readerUpdate("file_no"))
                    file_no = file_no + 1
                Else
                    file_no = 0
                End If
                file_ver = 0

                readerUpdate.Close()
            End If

            cmd.Dispose()

            ' sakusei is stored as text in yyyy/MM/dd HH:mm:ss form, built from local time.
            Dim d1 As String = Format(System.DateTime.Now, "yyyy/MM/dd HH:mm:ss")

            ' NEWID() has the database generate file_save. That is why the row is selected again
            ' by file_no and file_ver right after the insert.
            cmd.CommandText = "INSERT INTO m_file_info" & _
                      " (  file_no,file_ver,folder_no,file_view,file_save,file_org,del_flag,sakusei,size)" & _
                      " VALUES ( " & file_no & "," & file_ver & ",@folder_no,@file_view,NEWID() ,@file_org,0,'" & d1 & "'," & file_size & ")"
            cmd.ExecuteNonQuery()
            ' Set only after the insert succeeds, so the rollback in the Catch deletes a row only
            ' if this call created one.
            inserted = True

            SQL = "SELECT * FROM m_file_info " & _
                   " WHERE file_no = " & file_no & _
                   " AND   file_ver = " & file_ver

            cmd.CommandText = SQL

            readerget = cmd.ExecuteReader
            readerget.Read()

            cmd.Dispose()

            file_save = readerget("file_save").ToString()

            readerget.Close()

        Catch ex As Exception
            ' A reader left open would keep the shared connection busy.
            If readerUpdate IsNot Nothing Then readerUpdate.Close()
            If readerget IsNot Nothing Then readerget.Close()
            ' Removes the row this call inserted, located by its file_no and file_ver, so that a
            ' failed upload leaves no record. Any failure in this request ends in an NG reply.
            Dim cmd As SqlClient.SqlCommand = Cn.CreateCommand()
            '登録されたデータを削除する

            Dim SQL As String = "DELETE FROM m_file_info " & _
               " WHERE file_no = " & file_no & _
               " AND   file_ver = " & file_ver

            cmd.CommandText = SQL
            If inserted Then cmd.ExecuteNonQuery()
            cmd.Dispose()
            Return "NG"
        End Try
        Return file_save & "?" & FTP_URL & "?" & FTP_USER & "?" & FTP_PASSWORD & "?"

    End Function

    ''' <summary>
    ''' Item 1 of the request is the file_save value returned by an earlier UPLOAD reply. Every row
    ''' carrying it is deleted. The returned "NG" is not used by ReadWrite.
    ''' </summary>
    Public Function RetUPLOADNG(ByVal kdat As String) As String
        Dim cmd As SqlClient.SqlCommand = Cn.CreateCommand()
        '登録されたデータを削除する

        Dim SQL As String = "DELETE FROM m_file_info " & _
           " WHERE file_save = @file_save"
        cmd.Parameters.Add("@file_save", SqlDbType.VarChar).Value = If(GetItemStreamText(kdat, 1), "")

        cmd.CommandText = SQL
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        Return "NG"
    End Function

    ''' <summary>
    ''' Items 1 and 2 of the request are file_no and file_ver. A non-numeric item makes CLng throw
    ''' into the Catch. The reply starts with the original name and the saved name, followed by the
    ''' FTP_URL, FTP_USER and FTP_PASSWORD values.
    ''' </summary>
    Public Function RetDOWNLOAD(ByVal kdat As String) As String
        Try
            Dim file_no As Long
            Dim file_ver As Long


            file_no = CLng(GetItemStreamText(kdat, 1))
            file_ver = CLng(GetItemStreamText(kdat, 2))

            Dim SQL As String

            Dim cmd As SqlClient.SqlCommand = Cn.CreateCommand()
            SQL = "SELECT * FROM m_file_info " & _
                    " WHERE file_no = " & file_no & _
                    " AND   file_ver = " & file_ver

            cmd.CommandText = SQL

            Dim readerget As SqlDataReader = cmd.ExecuteReader
            cmd.Dispose()

            If Not readerget.Read() Then readerget.Close()
            file_save = readerget("file_save").ToString()
            file_org = readerget("file_org").ToString()

            readerget.Close()

        Catch ex As Exception
            ' No such file: the reply names none, not the file of an earlier request.
            file_save = ""
            file_org = ""
        End Try
        Return file_org & "?" & file_save & "?" & FTP_URL & "?" & FTP_USER & "?" & FTP_PASSWORD & "?"

    End Function

End Class
