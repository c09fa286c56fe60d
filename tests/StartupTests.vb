Imports Microsoft.Win32
Imports ファイル管理サーバ

' Jobs 1 and 2: the start-up from the registry and the database, and the admin's login in Form2.
Public Class StartupTests
    <Fact>
    Sub AdminLoginEnablesStart()
        Using s As New Server()
            s.Login("admin", "admin")
            s.WaitShown()
            Assert.Equal({True, False}, s.Enabled())
        End Using
    End Sub

    <Fact>
    Sub WrongDatabasePasswordDisablesBothButtons()
        Dim key = Registry.CurrentUser.OpenSubKey("software\jalmetra\ファイル管理クライアントサーバシステム", True)
        Dim saved = key.GetValue("SQL_PASSWORD")
        key.SetValue("SQL_PASSWORD", Module1.EC_password("wrong", "a1b2c3d4e5f6g7"))
        Try
            Using s As New Server()
                Assert.StartsWith("次のエラーが発生したため入力できません。", Server.Message())
                s.WaitShown()
                Assert.Equal({False, False}, s.Enabled())
            End Using
        Finally
            key.SetValue("SQL_PASSWORD", saved)
            key.Close()
        End Try
    End Sub

    ' A wrong password and a user outside group ZZZ are refused; the third refusal locks the server.
    <Fact>
    Sub ThirdRefusedLoginLocksTheServer()
        Using s As New Server()
            For Each login In {"admin", "user1", "admin"}
                s.Login(login, If(login = "user1", "user1", "wrong"))
                Assert.StartsWith("管理者ユーザでは、ありません。", Server.Message())
            Next
            s.WaitShown()
            Assert.Equal({False, False}, s.Enabled())
        End Using
    End Sub

    <Fact>
    Sub CancelLocksTheServer()
        Using s As New Server()
            s.Cancel()
            s.WaitShown()
            Assert.Equal({False, False}, s.Enabled())
        End Using
    End Sub
End Class
