' Stand-in for the download servers that the program fetches the instrument's software from. It
' serves the placeholder .apk files beside it on 127.0.0.1, at the port given as its argument, to
' requests sent to it as a proxy (http_proxy): the request's last path part names the file.
Module Program
    Sub Main(args As String())
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Try
                    Dim reader As New StreamReader(stream)
                    Dim requestLine As String = reader.ReadLine()
                    While Not String.IsNullOrEmpty(reader.ReadLine())
                    End While
                    Dim target As String = If(requestLine, "").Split(" "c).ElementAtOrDefault(1)
                    Dim name As String = Path.GetFileName(If(target, ""))
                    Dim file As String = Path.Combine(folder, name)
                    Dim body As Byte() = If(name.EndsWith(".apk") AndAlso IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
                    Dim status As String = If(body Is Nothing, "404 Not Found", "200 OK")
                    If body Is Nothing Then body = Text.Encoding.ASCII.GetBytes("not found")
                    Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf &
                        "Content-Type: application/octet-stream" & vbCrLf &
                        "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(body, 0, body.Length)
                    Console.WriteLine(status & ": " & target)
                Catch ex As IOException
                    Console.WriteLine("client went away: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub
End Module
