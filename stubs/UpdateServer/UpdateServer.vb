' 更新サーバーの代役（stub）です。本物の更新サーバーはここでは使えません。
' ループバックの指定ポートで待ち受け、Form1.vb が要求するパスにだけ、
' リリースフォルダーの全フォルダーと全ファイルを、多くのアーカイバーと同じようにその相対パスの名前
' （フォルダーは末尾に /）で詰めた zip を、要求のたびに作って返します。
' ほかのパスは 404 です。更新プログラムは http_proxy でここに向けます。
' 使い方: mono UpdateServer.exe リリースフォルダー ポート
Module UpdateServer
    Sub Main(args As String())
        Dim release As String = Path.GetFullPath(args(0)).TrimEnd(Path.DirectorySeparatorChar)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(1))

        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream)
                'プロキシ形式（絶対アドレス）でも通常の形式でも、要求行からパスを取り出す
                Dim requestLine As String = reader.ReadLine()
                Do While reader.ReadLine() <> ""
                Loop
                Dim url As New Uri(New Uri("http://127.0.0.1/"), requestLine.Split(" "c)(1))

                Dim body As Byte() = New Byte() {}
                Dim status As String = "404 Not Found"
                If url.AbsolutePath = "/mandara/download/new_mandara10.zip" Then
                    body = MakeZip(release)
                    status = "200 OK"
                End If

                Dim header As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf)
                stream.Write(header, 0, header.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

    Private Function MakeZip(ByVal release As String) As Byte()
        Using buffer As New MemoryStream()
            Using zip As New ZipArchive(buffer, ZipArchiveMode.Create, True)
                For Each folder As String In Directory.GetDirectories(release, "*", SearchOption.AllDirectories)
                    zip.CreateEntry(folder.Substring(release.Length + 1) & "/")
                Next
                For Each file As String In Directory.GetFiles(release, "*", SearchOption.AllDirectories)
                    zip.CreateEntryFromFile(file, file.Substring(release.Length + 1))
                Next
            End Using
            Return buffer.ToArray()
        End Using
    End Function
End Module
