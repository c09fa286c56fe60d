Imports System.Net

Module Module2
    'FTP.exe <FTPフォルダURL> <ユーザ> <パスワード> <キー>　または　FTP.exe /d <暗号化文字列> <キー>
    Function Main(args As String()) As Integer
        If args.Length = 3 AndAlso args(0) = "/d" Then
            '暗号化文字列を復号化する
            Console.WriteLine(DC_password(args(1), args(2)))
            Return 0
        End If

        If args.Length <> 4 Then
            Console.WriteLine("使い方: FTP.exe <FTPフォルダURL> <ユーザ> <パスワード> <キー>　または　FTP.exe /d <暗号化文字列> <キー>")
            Return 1
        End If

        'FTPフォルダの存在を確認する
        If Not dirExists(New NetworkCredential(args(1), args(2)), args(0)) Then
            Console.WriteLine("FTPフォルダに接続できませんでした。")
            Return 1
        End If

        '接続文字列を表示する
        Console.WriteLine("FTP_URL=" & args(0))
        Console.WriteLine("FTP_USER=" & args(1))
        Console.WriteLine("FTP_PASSWORD=" & EC_password(args(2), args(3)))
        Return 0
    End Function
End Module
