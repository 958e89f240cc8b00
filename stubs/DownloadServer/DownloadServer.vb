' Stand-in for the vendor's download server that the internet update (IUpdate) fetches
' version4.txt and 4-ci-oof-update.zip from. IUpdate reaches it through its proxy fields, so it
' answers the absolute-URL requests a client sends to an HTTP proxy ("GET http://host/path") as
' well as plain "GET /path": it serves <folder>\<file name of path> with Content-Length, 404 when
' the file is missing.
' Usage: DownloadServer.exe FOLDER PORT [DELAY_MS]  (DELAY_MS: pause after each 4 KB, to serve slowly)
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program

    Private folder As String
    Private delayMs As Integer

    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: DownloadServer.exe FOLDER PORT [DELAY_MS]")
            Environment.Exit(2)
        End If
        folder = Path.GetFullPath(args(0))
        If args.Length > 2 Then delayMs = Integer.Parse(args(2))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(1)))
        listener.Start()
        Console.WriteLine("Serving " & folder & " on 127.0.0.1:" & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim requestLine As String = reader.ReadLine()
                If requestLine Is Nothing Then Return
                Do
                    Dim header As String = reader.ReadLine()
                    If String.IsNullOrEmpty(header) Then Exit Do
                Loop
                Dim parts As String() = requestLine.Split(" "c)
                If parts.Length < 2 Then Return
                Dim target As String = parts(1)
                If target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then target = New Uri(target).AbsolutePath
                Dim fileName As String = Path.GetFileName(Uri.UnescapeDataString(target))
                Dim filePath As String = Path.Combine(folder, fileName)
                Console.WriteLine(requestLine)

                If fileName = "" OrElse Not File.Exists(filePath) Then
                    Dim body As Byte() = Encoding.ASCII.GetBytes("Not Found")
                    WriteHead(stream, "404 Not Found", body.Length, "text/plain")
                    stream.Write(body, 0, body.Length)
                    Return
                End If

                Using fs As FileStream = File.OpenRead(filePath)
                    WriteHead(stream, "200 OK", fs.Length, "application/octet-stream")
                    If parts(0).ToUpperInvariant() = "HEAD" Then Return
                    Dim buf(4095) As Byte
                    Do
                        Dim count As Integer = fs.Read(buf, 0, buf.Length)
                        If count = 0 Then Exit Do
                        stream.Write(buf, 0, count)
                        If delayMs > 0 Then Thread.Sleep(delayMs)
                    Loop
                End Using
            End Using
        Catch ex As IOException
            ' The client went away (a cancelled download).
        End Try
    End Sub

    Private Sub WriteHead(ByVal stream As Stream, ByVal status As String, ByVal length As Long, ByVal contentType As String)
        Dim head As String = "HTTP/1.1 " & status & vbCrLf &
            "Content-Type: " & contentType & vbCrLf &
            "Content-Length: " & length & vbCrLf &
            "Connection: close" & vbCrLf & vbCrLf
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(head)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

End Module
