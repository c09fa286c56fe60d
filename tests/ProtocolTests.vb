Imports System.Threading
Imports ファイル管理サーバ

' The server's protocol through Form1's listener and the database stand-in, as a client sees it.
Public Class ProtocolTests
    Const Empty = "DELETE FROM m_folder_info; DELETE FROM m_file_info"

    <Fact>
    Sub LoginAndRefusals()
        Using s = Server.Running(), c As New Client(s.Port)
            ' Before a LOGIN succeeds every key is refused; DOWNLOAD and UPLOADNG get no reply.
            Assert.Equal("LOGIN??0?", c.Login("admin", "wrong"))
            Assert.Equal("FOLDERGP?0??", c.Ask("FOLDERGP", "1", "1"))
            Assert.Equal("FOLDERNODE?0?0??", c.Ask("FOLDERNODE", "1", "-1", "1"))
            Assert.Equal("FILE?0?0??", c.Ask("FILE", "0", "1"))
            Assert.Equal("UPLOAD?NG?", c.Ask("UPLOAD", "0", "a.txt", "a", "1"))
            c.Send("DOWNLOAD", "0", "0", "a.txt")
            c.Send("UPLOADNG", "x")
            Assert.Equal("DELFILE?NG?", c.Ask("DELFILE", "0", "0", "a.txt"))
            Assert.Equal("UPDATEFILE?NG?", c.Ask("UPDATEFILE", "0", "0", "a,0"))
            Assert.Equal("DELNODE?NG?", c.Ask("DELNODE", "1"))
            Assert.Equal("UPDATENODE?NG?", c.Ask("UPDATENODE", "1", "a,000,0"))
            Assert.Equal("ADDNODE?NG?0?", c.Ask("ADDNODE", "0", "000"))
            Assert.Equal("INFONODE?NG??", c.Ask("INFONODE", "0"))
            Assert.Equal("SEARACH?0??", c.Ask("SEARACH", "1", "", "", "____/__/__", "1"))
            Assert.Equal("LOGIN?2?0?", c.Login("user1", "user1"))
            Assert.Equal("LOGIN?1?1?", c.Login("admin", "admin"))
            ' An unknown key is only logged.
            c.Send("NOSUCHKEY", "1")
            Assert.StartsWith("FOLDERGP?2?", c.Ask("FOLDERGP", "1", "1"))
        End Using
    End Sub

    ' The folder rows of a FOLDERNODE reply in folder_no order, as its SQL gives none.
    Shared Function Folders(reply As String) As String
        Dim f = reply.Split("?"c)(3).TrimEnd(","c).Split(","c)
        Return String.Join("|", Enumerable.Range(0, f.Length \ 5).Select(Function(i) String.Join(",", f.Skip(i * 5).Take(5))).OrderBy(Function(r) r))
    End Function

    ' The admin and an ordinary user (user1, group 001) walk the tree; folders of other groups are
    ' hidden from user1.
    <Fact>
    Sub FolderTree()
        Using s = Server.Running(), admin As New Client(s.Port), user As New Client(s.Port)
            Server.Sql(Empty)
            admin.Login("admin", "admin")
            user.Login("user1", "user1")
            Assert.Equal("FOLDERNODE?-1?1?0,ROOT,000,全ユーザ,0,?", admin.Ask("FOLDERNODE", "1", "-1", "1"))
            Assert.Equal("FOLDERNODE?-1?1?0,ROOT,000,全ユーザ,0,?", user.Ask("FOLDERNODE", "2", "-1", "0"))
            Assert.Equal("FOLDERGP?2?000,全ユーザ,001,営業部?", admin.Ask("FOLDERGP", "1", "1"))
            Assert.Equal("FOLDERGP?2?000,全ユーザ,001,営業部?", user.Ask("FOLDERGP", "2", "0"))
            Assert.Equal("ADDNODE?OK?1?", admin.Ask("ADDNODE", "0", "001"))
            Assert.Equal("ADDNODE?OK?2?", admin.Ask("ADDNODE", "0", "000"))
            Assert.Equal("ADDNODE?OK?3?", admin.Ask("ADDNODE", "0", "ZZZ"))
            Assert.Equal("UPDATENODE?OK?", admin.Ask("UPDATENODE", "2", "公開,000,0"))
            Assert.Equal("INFONODE?OK?公開,全ユーザ,0?", admin.Ask("INFONODE", "2"))
            Assert.Equal("INFONODE?NG?NG?", admin.Ask("INFONODE", "99"))
            Assert.Equal("1,新しいファルダ,001,営業部,0|2,公開,000,全ユーザ,0|3,新しいファルダ,ZZZ,,0", Folders(admin.Ask("FOLDERNODE", "1", "0", "1")))
            Assert.Equal("1,新しいファルダ,001,営業部,0|2,公開,000,全ユーザ,0", Folders(user.Ask("FOLDERNODE", "2", "0", "0")))
            Assert.Equal("DELNODE?OK?", admin.Ask("DELNODE", "1"))
            Assert.Equal("FOLDERNODE?0?1?2,公開,000,全ユーザ,0,?", user.Ask("FOLDERNODE", "2", "0", "0"))
        End Using
    End Sub

    <Fact>
    Sub FilesAndSearch()
        Using s = Server.Running(), admin As New Client(s.Port), user As New Client(s.Port)
            Server.Sql(Empty & "; INSERT INTO m_folder_info VALUES (1, 0, 'a', '001', 0), (2, 0, 'b', 'ZZZ', 0)")
            admin.Login("admin", "admin")
            user.Login("user1", "user1")
            Dim first = admin.Ask("UPLOAD", "1", "報告.txt", "報告書", "10").Split("?"c)
            Assert.Equal(36, first(1).Length)
            Assert.Equal({"ftp://127.0.0.1:2121/", "ftpuser", Module1.EC_password("ftppass", "a1b2c3d4e5f6g7")}, first.Skip(2).Take(3))
            Dim second = admin.Ask("UPLOAD", "1", "報告.txt", "報告書", "20").Split("?"c)(1)
            admin.Ask("UPLOAD", "2", "秘密.txt", "秘密", "30")
            ' A failed upload is refused and leaves the files there are (the first is file 0, version 0).
            Assert.Equal("UPLOAD?NG?", admin.Ask("UPLOAD", "x", "x.txt", "x", "1"))
            Dim today = Date.Now.ToString("yyyy/MM/dd")
            Assert.Matches("^FILE\?1\?2\?0,1,報告.txt,報告書,[0-9/: ]{19},0,20,0,0,報告.txt,報告書,[0-9/: ]{19},0,10,\?$", admin.Ask("FILE", "1", "1"))
            Assert.StartsWith("DOWNLOAD?報告.txt?" & second & "?", admin.Ask("DOWNLOAD", "0", "1", "報告.txt"))
            Assert.StartsWith("DOWNLOAD???", admin.Ask("DOWNLOAD", "9", "9", "x"))
            admin.Send("UPLOADNG", second)
            Assert.StartsWith("FILE?1?1?0,0,", admin.Ask("FILE", "1", "1"))
            Assert.Equal("UPDATEFILE?OK?", admin.Ask("UPDATEFILE", "0", "0", "改訂,1"))
            Assert.Equal("FILE?1?0??", user.Ask("FILE", "1", "0"))
            Assert.StartsWith("FILE?1?1?0,0,報告.txt,改訂,", admin.Ask("FILE", "1", "1"))
            ' user1 finds only what lies in folders of his groups or of all users.
            Assert.StartsWith("SEARACH?1?0,0,報告.txt,改訂,", user.Ask("SEARACH", "2", "改", "", "____/__/__", "0"))
            Assert.StartsWith("SEARACH?2?0,0,報告.txt,", admin.Ask("SEARACH", "1", "", ".txt", today, "1"))
            Assert.Equal("SEARACH?0??", user.Ask("SEARACH", "2", "秘", "", today, "0"))
            Assert.Equal("SEARACH?0??", admin.Ask("SEARACH", "1", "", "", "1999/01/01", "1"))
            Assert.Equal("DELFILE?OK?", admin.Ask("DELFILE", "0", "0", "報告.txt"))
            Assert.Equal("FILE?1?0??", admin.Ask("FILE", "1", "1"))
            Assert.StartsWith("FILE?-2?1?0,0,報告.txt,改訂,", admin.Ask("FILE", "-2", "1"))
        End Using
    End Sub

    ' 停止 drops a connected client, whose thread logs one error and ends.
    <Fact>
    Sub StopDropsClients()
        Using s = Server.Running()
            Using c As New Client(s.Port)
                c.Login("admin", "admin")
                s.Press(s.Form.Button2)
                Assert.Null(c.Ask("FOLDERGP", "1", "1"))
            End Using
            Thread.Sleep(1000)
            Dim log = s.OnUi(Function() s.Form.textBoxReceivedMessage.Text)
            Assert.Single(log.Split(CChar(vbLf)), Function(l) l.Contains("エラーが発生しました。"))
            Assert.Equal({True, False}, s.Enabled())
        End Using
    End Sub
End Class
