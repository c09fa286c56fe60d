Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports ファイル管理サーバ

' Jobs 3, 5 and 6: the port, the log view and ADDLOG.
Public Class WindowTests
    ' 開始 refuses an empty port, one outside 1 to 65535 and one in use; the port box lets only
    ' digits through.
    <Fact>
    Sub PortRules()
        Using s As New Server()
            s.Login("admin", "admin")
            s.WaitShown()
            For Each port In {"", "0", "65536"}
                s.Form.Invoke(Sub() s.Form.TextBox1.Text = port)
                s.Form.BeginInvoke(Sub() s.Form.Button1.PerformClick())
                Assert.Equal(If(port = "", "ポートを入力してください。", "正しいポートを入力してください。"), Server.Message())
            Next
            Dim busy As New TcpListener(IPAddress.Any, 0)
            busy.Start()
            s.Form.Invoke(Sub() s.Form.TextBox1.Text = CType(busy.LocalEndpoint, IPEndPoint).Port.ToString())
            s.Form.BeginInvoke(Sub() s.Form.Button1.PerformClick())
            Assert.StartsWith("次のエラーが発生したため開始できません。", Server.Message())
            busy.Stop()
            Assert.Equal({True, False}, s.Enabled())
            Dim keyPress = GetType(Form1).GetMethod("TextBox1_KeyPress", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim letter As New KeyPressEventArgs("a"c), digit As New KeyPressEventArgs("7"c)
            keyPress.Invoke(s.Form, {s.Form.TextBox1, letter})
            keyPress.Invoke(s.Form, {s.Form.TextBox1, digit})
            Assert.True(letter.Handled)
            Assert.False(digit.Handled)
        End Using
    End Sub

    ' The port is written to the port file when the window closes and read back at the next start.
    <Fact>
    Sub PortFileKeepsThePort()
        Const PortFile = "ファイル管理サーバ.TXT"
        File.Delete(PortFile)
        Using s As New Server()
            s.Cancel()
            s.WaitShown()
            s.Form.Invoke(Sub() s.Form.TextBox1.Text = "12345")
        End Using
        Assert.Equal("12345", File.ReadAllText(PortFile, Encoding.Default))
        Using s As New Server()
            s.Login("admin", "admin")
            s.WaitShown()
            Assert.Equal("12345", s.OnUi(Function() s.Form.TextBox1.Text))
        End Using
        File.Delete(PortFile)
    End Sub

    <Fact>
    Sub LogViewDropsOldestLinesPastMaxLength()
        Using s As New Server()
            s.Cancel()
            s.WaitShown()
            Dim text = s.OnUi(Function()
                                  s.Form.textBoxReceivedMessage.MaxLength = 150
                                  For Each message In {"first", "second", "third"}
                                      s.Form.WriteLineMessage(message & New String("x"c, 30))
                                  Next
                                  Return s.Form.textBoxReceivedMessage.Text
                              End Function)
            Assert.DoesNotContain("first", text)
            Assert.Contains("second", text)
            Assert.Contains("third", text)
        End Using
    End Sub

    <Fact>
    Sub AddlogWritesTheApplicationLog()
        Module4.ADDLOG("ログ記録の確認", "user1:127.0.0.1")
        Dim logFile = Global.ファイル管理サーバ.My.MyProject.Application.Log.DefaultFileLogWriter.FullLogFileName
        Assert.Contains("ログ記録の確認 : user1:127.0.0.1", File.ReadAllText(logFile))
    End Sub
End Class
