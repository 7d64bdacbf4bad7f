' Stand-in for the CryTools update server (www.crytools-updates.example), which this machine can't reach.
' It serves the files under a folder over HTTP on 127.0.0.1; the updater reaches it through http_proxy,
' so each request line carries the whole URL and the file is looked up by the URL's path.
' Usage: UpdateServer FOLDER PORT
Module UpdateServer
    Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Serve(listener, args(0))
    End Sub

    Friend Sub Serve(ByVal listener As TcpListener, ByVal folder As String)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim requestLine As String = reader.ReadLine()
                Do While reader.ReadLine() <> ""
                Loop
                Dim urlPath As String = Uri.UnescapeDataString(New Uri(requestLine.Split(" "c)(1)).AbsolutePath)
                Dim filePath As String = Path.Combine(folder, urlPath.TrimStart("/"c))
                Dim body() As Byte = New Byte() {}
                Dim status As String = "404 Not Found"
                If File.Exists(filePath) Then
                    body = File.ReadAllBytes(filePath)
                    status = "200 OK"
                End If
                Dim header() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Try
                    stream.Write(header, 0, header.Length)
                    stream.Write(body, 0, body.Length)
                Catch ex As IOException
                    ' The updater dropped the download (Cancel); go on with the next request.
                End Try
            End Using
        Loop
    End Sub
End Module
