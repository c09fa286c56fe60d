Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports ファイル管理サーバ

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The server's window run as the program runs it: the default instance of Form1 on a UI thread of
' its own, with Form2 and the message boxes answered from the test's thread. It needs the settings
' and the database stand-in that stubs/start.sh starts.
Friend Class Server
    Implements IDisposable
    Public Form As Form1
    Public Port As Integer
    ReadOnly UiThread As Thread
    ReadOnly Shown As New ManualResetEvent(False)

    Sub New()
        ' One program run per process: the connection of the run before is closed first.
        Module1.Cn.Close()
        UiThread = New Thread(Sub()
                                  Form = Global.ファイル管理サーバ.My.MyProject.Forms.Form1
                                  AddHandler Form.Shown, Sub() Shown.Set()
                                  Application.Run(Form)
                              End Sub)
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
    End Sub

    ' The window after the admin's login, with 開始 pressed on a free port.
    Shared Function Running() As Server
        Dim s As New Server()
        s.Login("admin", "admin")
        s.WaitShown()
        Return s.StartListener()
    End Function

    ' Runs SQL on the server's own connection, to set the tables up for a test.
    Shared Sub Sql(text As String)
        Using cmd = Module1.Cn.CreateCommand()
            cmd.CommandText = text
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Answers Form2 with a login.
    Sub Login(name As String, password As String)
        Dim f = WaitFor(Of Form2)()
        f.Invoke(Sub()
                     f.TextBox1.Text = name
                     f.TextBox2.Text = password
                 End Sub)
        f.BeginInvoke(Sub() f.Button1.PerformClick())
    End Sub

    Sub Cancel()
        Dim f = WaitFor(Of Form2)()
        f.BeginInvoke(Sub() f.Button2.PerformClick())
    End Sub

    ' Waits until Form1_Load, with the start-up and the login, is over and the window is shown.
    Sub WaitShown()
        Assert.True(Shown.WaitOne(20000), "the window was not shown")
    End Sub

    Function OnUi(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Function Enabled() As Boolean()
        Return OnUi(Function() New Boolean() {Form.Button1.Enabled, Form.Button2.Enabled})
    End Function

    Sub Press(button As Button)
        Form.Invoke(Sub() button.PerformClick())
    End Sub

    ' Sets a free port and presses 開始.
    Function StartListener() As Server
        Port = FreePort()
        Form.Invoke(Sub()
                        Form.TextBox1.Text = Port.ToString()
                        Form.Button1.PerformClick()
                    End Sub)
        Return Me
    End Function

    ' Closes the window as its close box does.
    Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing AndAlso Form.IsHandleCreated Then Form.BeginInvoke(Sub() Form.Close())
        Assert.True(UiThread.Join(20000), "the window did not close")
    End Sub

    Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ' The open form of that type, once it is shown (and fits the match, when one is given).
    Shared Function WaitFor(Of T As Form)(Optional match As Func(Of T, Boolean) = Nothing) As T
        Dim found As T = Nothing
        Until(Function()
                  found = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible AndAlso (match Is Nothing OrElse match(f)))
                  Return found IsNot Nothing
              End Function)
        Return found
    End Function

    ' Waits for a message box, closes it and returns its text.
    Shared Function Message() As String
        Dim box = WaitFor(Of Form)(Function(f) f.GetType().Name = "MessageBoxForm")
        Dim text = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
        box.BeginInvoke(Sub() box.Close())
        Until(Function() Not box.Visible)
        Return text
    End Function

    Shared Sub Until(condition As Func(Of Boolean))
        Dim limit = Date.Now.AddSeconds(20)
        While Not condition()
            If Date.Now > limit Then Throw New TimeoutException()
            Thread.Sleep(50)
        End While
    End Sub
End Class

' A client of the server's protocol over a plain TCP socket.
Friend Class Client
    Implements IDisposable
    ReadOnly Tcp As TcpClient
    ReadOnly Reader As StreamReader

    Sub New(port As Integer)
        Tcp = New TcpClient("127.0.0.1", port)
        Tcp.ReceiveTimeout = 20000
        Reader = New StreamReader(Tcp.GetStream(), Encoding.UTF8)
    End Sub

    ' A request without a reply: the pause keeps the next request out of the same read.
    Sub Send(ParamArray fields As String())
        Dim bytes = Encoding.UTF8.GetBytes(String.Join("?", fields) & "?" & vbLf)
        Tcp.GetStream().Write(bytes, 0, bytes.Length)
        Thread.Sleep(300)
    End Sub

    ' Sends one request and returns the reply line.
    Function Ask(ParamArray fields As String()) As String
        Send(fields)
        Return Reader.ReadLine()
    End Function

    Function Login(name As String, password As String) As String
        Return Ask("LOGIN", name, Module1.EC_password(password, "a1b2c3d4e5f6g7"))
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Tcp.Close()
    End Sub
End Class
