Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

' Jobs 7 and 8: the FTP tool run under Mono as a user runs it, against Debian's pyftpdlib on a
' free port with a folder of its own.
Public Class FtpToolTests
    Implements IDisposable
    ReadOnly Ftp As Process
    ReadOnly Url As String

    Sub New()
        Dim root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(root, "share"))
        Dim port = Server.FreePort()
        Ftp = Process.Start("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {port} -u tool -P secret -d {root}")
        Url = $"ftp://127.0.0.1:{port}/"
        Server.Until(Function()
                         Try
                             Using New TcpClient("127.0.0.1", port)
                             End Using
                             Return True
                         Catch ex As SocketException
                             Return False
                         End Try
                     End Function)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Ftp.Kill()
    End Sub

    Shared Function Run(ParamArray args As String()) As (Integer, String)
        Dim info As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FTP.exe") & " " & String.Join(" ", args)) With
            {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
        Using p = Process.Start(info)
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, out)
        End Using
    End Function

    <Fact>
    Sub ExistingFolderPrintsSettingsThatDecryptBack()
        Dim result = Run(Url & "share/", "tool", "secret", "k3y")
        Assert.Equal(0, result.Item1)
        Dim lines = result.Item2.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"FTP_URL=" & Url & "share/", "FTP_USER=tool"}, lines.Take(2))
        Assert.StartsWith("FTP_PASSWORD=", lines(2))
        Assert.Equal((0, "secret" & vbLf), Run("/d", lines(2).Substring(13), "k3y"))
    End Sub

    <Fact>
    Sub MissingFolderWrongPasswordAndBadArgumentsExitOne()
        Assert.Equal((1, "FTPフォルダに接続できませんでした。" & vbLf), Run(Url & "nosuch/", "tool", "secret", "k3y"))
        Assert.Equal((1, "FTPフォルダに接続できませんでした。" & vbLf), Run(Url & "share/", "tool", "wrong", "k3y"))
        Dim usage = Run(Url)
        Assert.Equal(1, usage.Item1)
        Assert.StartsWith("使い方:", usage.Item2)
    End Sub
End Class
