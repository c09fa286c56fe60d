Imports Microsoft.Win32
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Public Class Form1
    Public ReturnDialog As Boolean
    Dim myListener As TcpListener
    Dim myClient(255) As ClientTcpIp

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'レジストリから復元
            Dim regkey_CU As RegistryKey = Registry.CurrentUser.OpenSubKey("software\jalmetra\ファイル管理クライアントサーバシステム")

            'DB接続文字列を取得
            DB_Connect = CType(regkey_CU.GetValue("SQL_CN"), String)

            'DBパスワード文字列を取得
            DB_Password = DC_password(CType(regkey_CU.GetValue("SQL_PASSWORD"), String), "a1b2c3d4e5f6g7")
            'DCパスワードをセットする
            DB_Connect = DB_Connect.Replace("[**********]", DB_Password)

            'FTP接続情報を取得
            FTP_URL = CType(regkey_CU.GetValue("FTP_URL"), String)
            FTP_USER = CType(regkey_CU.GetValue("FTP_USER"), String)
            FTP_PASSWORD = CType(regkey_CU.GetValue("FTP_PASSWORD"), String)
            regkey_CU.Close()

            'DBとコネクト
            Cn.ConnectionString = DB_Connect
            ' The connection is opened before the login because Form2 queries through Cn.
            Cn.Open()

            'Form2ログイン認証
            Form2.ShowDialog()
            ' Under Mono a modal dialog shown from Load leaves this window disabled when it closes.
            Me.Enabled = True
            ' Form2 sets ReturnDialog to False on cancel and after three failed tries. Both
            ' buttons stay disabled, so the listener cannot be started.
            If ReturnDialog = False Then
                'ログインされない場合はプログラムを停止
                Button1.Enabled = False
                Button2.Enabled = False
                Exit Sub
            End If

        Catch ex As Exception
            ' Any setup failure disables both buttons. The port file below is still read.
            MessageBox.Show("次のエラーが発生したため入力できません。" + ControlChars.NewLine + ex.Message, "ファイル管理クライアントサーバシステム")
            Button1.Enabled = False
            Button2.Enabled = False
        End Try

        Dim 読み込みファイル As String
        Dim 読み込みデータA() As String
        Dim sr As System.IO.StreamReader

        '読み込む
        読み込みファイル = "ファイル管理サーバ.TXT"
        sr = Nothing

        Try
            sr = New System.IO.StreamReader(読み込みファイル, System.Text.Encoding.Default)
            '項目名を読み込む
            While sr.EndOfStream = False
                読み込みデータA = sr.ReadLine().Split(",")
                ' Only the first comma field of the last line is kept. If the file is missing or
                ' unreadable, the error is ignored and the designer default port stays.
                TextBox1.Text = 読み込みデータA(0)
            End While
        Catch ex As Exception
        Finally
            '閉じる
            If sr IsNot Nothing Then
                sr.Close()
                sr.Dispose()
            End If
        End Try

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The empty check comes first, with its own message.
        If TextBox1.Text = "" Then
            MessageBox.Show("ポートを入力してください。", "ファイル管理クライアントサーバシステム")
            Return
        End If

        ' KeyPress lets only digits and backspace through. This check keeps the value within the
        ' TCP port range of 1 to 65535.
        ' TryParse also refuses pasted text and digits past Integer's range.
        Dim port As Integer
        If Not Integer.TryParse(TextBox1.Text, port) OrElse port < 1 Or port > 65535 Then
            MessageBox.Show("正しいポートを入力してください。", "ファイル管理クライアントサーバシステム")
            Return
        End If

        ' ＴＣＰポートを作成する
        ' IPAddress.Any listens on every local interface.
        Dim myEP As New IPEndPoint(IPAddress.Any, port)

        myListener = New TcpListener(myEP)
        Try
            myListener.Start()
        Catch ex As SocketException
            ' A port already in use leaves the listener stopped and 開始 usable.
            MessageBox.Show("次のエラーが発生したため開始できません。" + ControlChars.NewLine + ex.Message, "ファイル管理クライアントサーバシステム")
            Return
        End Try
        Me.WriteLineMessage("リスナー開始")

        ' Accepting connections blocks, so it runs on a separate thread to keep the form
        ' responsive.
        Dim myServerThread As New Thread(New ThreadStart(AddressOf ServerThread))
        ' ＴＣＰポートをＣｌｉｅｎｔから受け入れ、ClientTcpIpクラスに登録する処理を起動する
        myServerThread.Start()

        ' 開始ボタンをグレーにして停止ボタンを使用可に
        Button1.Enabled = False
        Button2.Enabled = True
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Dim 書き込みファイル As String
        Dim sw As System.IO.StreamWriter = Nothing

        ' myListener is Nothing when the listener was never started. Stopping it also ends the
        ' accept loop.
        If myListener IsNot Nothing Then
            'リスナー停止
            myListener.Stop()

            ' クライアント全クライアントと接続を断つ
            For I As Integer = 0 To myClient.GetLength(0) - 1
                ' Each stream is closed before its socket. Empty and disconnected slots are
                ' skipped.
                If (myClient(I) IsNot Nothing) AndAlso myClient(I).objSck.Connected Then
                    myClient(I).objStm.Close()
                    myClient(I).objSck.Close()
                End If
            Next
        End If

        '書き込む
        書き込みファイル = "ファイル管理サーバ.TXT"
        Try
            ' False overwrites the file, which is resolved against the current working directory.
            sw = New System.IO.StreamWriter(書き込みファイル, False, Encoding.Default)
            sw.Write(TextBox1.Text)
        Catch ex As Exception
            MessageBox.Show("次のエラーが発生したため出力できません。" + ControlChars.NewLine + ex.Message, "ファイル管理サーバ")
        Finally
            '閉じる
            If sw IsNot Nothing Then
                sw.Close()
                sw.Dispose()
            End If
        End Try
    End Sub

    '停止
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' クライアントの新規受け入れを停止する
        myListener.Stop()
        Me.WriteLineMessage("リスナー終了")

        ' 全クライアントと接続を断つ
        For I As Integer = 0 To myClient.GetLength(0) - 1
            If (myClient(I) IsNot Nothing) AndAlso myClient(I).objSck.Connected Then
                myClient(I).objStm.Close()
                myClient(I).objSck.Close()
            End If
        Next

        ' 停止ボタンをグレーにして開始ボタンを使用可に
        Button1.Enabled = True
        Button2.Enabled = False
    End Sub

    ' クライアントのＴＣＰポートを受け入れ、ClientTcpIpに保存するための処理
    Private Sub ServerThread()
        Try
            Dim I As Integer

            ' This loop has no exit of its own. It ends only when stopping the listener makes
            ' AcceptTcpClient throw.
            Do
                ' クライアントのＴＣＰポートを受け入れる
                Dim objSck As TcpClient = myListener.AcceptTcpClient

                For I = 0 To myClient.GetLength(0) - 1
                    If myClient(I) Is Nothing OrElse Not myClient(I).objSck.Connected Then
                        Exit For
                    End If
                Next

                ' Only slots 0 to 254 are handed out, so at most 255 clients are held at once; any
                ' other connection is closed at once and logged as refused.
                If I < myClient.GetLength(0) - 1 Then
                    ' ClientTcpIpオブジェクトを生成し、myClientにセットする
                    ' The slot gets the client only once its socket is set: 停止 and closing read it.
                    myClient(I) = New ClientTcpIp(Me) With {
                        .ADDRESS = DirectCast(objSck.Client.RemoteEndPoint, IPEndPoint).Address.ToString,
                        .objSck = objSck,
                        .objStm = objSck.GetStream}
                    ' This runs on the listener thread.
                    ADDLOG("クライアントが接続しました。", DirectCast(objSck.Client.RemoteEndPoint, IPEndPoint).Address.ToString)

                    '一覧に記録する
                    textBoxReceivedMessage.BeginInvoke(New WriteLineMessageHandler(AddressOf WriteLineMessage), New Object() {"クライアントが接続しました。: (" + (I + 1).ToString + ")：" + DirectCast(objSck.Client.RemoteEndPoint, IPEndPoint).Address.ToString})
                    ' Each client gets its own thread running ReadWrite, so the accept loop can
                    ' keep waiting for the next connection.
                    Dim objThread As New Thread(New ThreadStart(AddressOf myClient(I).ReadWrite))

                    objThread.Start()
                Else
                    objSck.Close()

                    '一覧に記録する
                    textBoxReceivedMessage.BeginInvoke(New WriteLineMessageHandler(AddressOf WriteLineMessage), New Object() {"接続拒否: (" + (I + 1).ToString + ")"})
                End If
            Loop

        Catch ex As Exception

            ' 「リスナー停止」されると System.Net.Sockets.SocketException(10004)例外が発生する

        End Try
    End Sub

    ' キー入力＝＞数値のみ
    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox1.KeyPress
        ' 入力可能な文字を決める
        If e.KeyChar < "0" Or "9" < e.KeyChar Then
            If e.KeyChar <> vbBack Then
                ' 押されたキーが 0～9でない場合、イベントをキャンセルする
                e.Handled = True
            End If
        End If
    End Sub

    ' 文字列を受信した場合
    Delegate Sub WriteLineMessageHandler(ByVal message As String)
    ''' <summary>
    ''' This touches the RichTextBox directly, so it must run on the UI thread. The listener thread
    ''' reaches it only through BeginInvoke.
    ''' </summary>
    Friend Sub WriteLineMessage(ByVal message As String)
        Dim str As String = Date.Now.ToString() + " : " + message + vbLf

        ' 最大値オーバーした場合は先頭から行単位で削除する
        If textBoxReceivedMessage.TextLength + str.Length > textBoxReceivedMessage.MaxLength Then
            ' This is the number of characters over MaxLength. IndexOf moves the cut forward to
            ' the next line break so only whole lines are removed. For example, with MaxLength
            ' 100, TextLength 95 and a 20-character entry, 15 characters are over; if the next
            ' break at or after index 15 is at 18, the first 19 characters are deleted. If no
            ' break is found, len becomes 0 and nothing is removed.
            Dim len As Integer = textBoxReceivedMessage.TextLength + str.Length - textBoxReceivedMessage.MaxLength
            len = textBoxReceivedMessage.Text.IndexOf(vbLf, len) + 1
            textBoxReceivedMessage.Select(0, len)
            textBoxReceivedMessage.SelectedText = ""
        End If

        ' スクロール
        Me.textBoxReceivedMessage.SelectionStart = Me.textBoxReceivedMessage.TextLength
        Me.textBoxReceivedMessage.SelectionLength = 0

        ' 追加
        textBoxReceivedMessage.AppendText(str)

        ' スクロール
        Me.textBoxReceivedMessage.SelectionStart = Me.textBoxReceivedMessage.TextLength
        Me.textBoxReceivedMessage.Focus()
        Me.textBoxReceivedMessage.ScrollToCaret()
    End Sub

    '保存
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim SaveFileName As String
        Dim SaveFileName_result As DialogResult
        Dim SaveDate As Date

        SaveDate = Date.Now
        ' The timestamp in the suggested name keeps successive saves from overwriting each other.
        SaveFileDialog1.FileName = "Server_Log_" & Format(SaveDate, "yyyy年MM月dd日HH時mm分ss秒") & ".txt"

        '保存するファイル名をSaveFileDialog1から取得　保存します？　-> (はい or いいえ)
        SaveFileName_result = SaveFileDialog1.ShowDialog()
        '保存するファイル名の絶対パスをSaveFileNameに格納
        SaveFileName = SaveFileDialog1.FileName

        'はい（保存）
        If SaveFileName_result = System.Windows.Forms.DialogResult.OK Then
            Try
                'エディタの文字列全てを指定したファイルに上書き保存する
                ' Unicode: under Mono PlainText is written as ASCII, which loses every Japanese character.
                textBoxReceivedMessage.SaveFile(SaveFileName, RichTextBoxStreamType.UnicodePlainText)
                MessageBox.Show("保存されました", "保存")
            Catch ex As Exception
                MessageBox.Show("次のエラーが発生したため保存できません。" + ControlChars.NewLine + ex.Message, "保存")
            End Try
        End If

    End Sub
End Class
