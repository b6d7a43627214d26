' Stand-in for the update server (http://updates.example/): a small HTTP server on 127.0.0.1 that
' serves the files of a folder by the request's path, the query ignored, 404 for what is missing.
' The updater reaches it through http_proxy=http://127.0.0.1:PORT, so request lines come in
' absolute form (GET http://updates.example/webtool/... HTTP/1.1); a plain path is taken too.
' Usage: UpdateServer.exe PORT FOLDER
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module UpdateServer

    Sub Main(ByVal args() As String)
        Dim root = Path.GetFullPath(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Update server stand-in on " & listener.LocalEndpoint.ToString() & ", serving " & root)
        Do
            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim target = reader.ReadLine().Split(" "c)(1)
                Do While reader.ReadLine() <> ""
                Loop
                Dim file = Path.Combine(root, Uri.UnescapeDataString(New Uri(New Uri("http://updates.example/"), target).AbsolutePath.TrimStart("/"c)))
                Dim found = IO.File.Exists(file)
                Dim body = If(found, IO.File.ReadAllBytes(file), Encoding.ASCII.GetBytes("Not Found"))
                Dim head = Encoding.ASCII.GetBytes(If(found, "HTTP/1.1 200 OK", "HTTP/1.1 404 Not Found") &
                    vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

End Module
