' Stand-in for the update server (http://updateserver.example), which can't be had here.
' Serves the files of a folder by HTTP GET on a loopback port to callers with HTTP Basic
' credentials among the given accounts; the updater reaches it through http_proxy.
' Start: UpdateServer FOLDER PORT USER:PASSWORD [USER:PASSWORD ...]
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module UpdateServer
    Sub Main(args As String())
        Start(args(0), CInt(args(1)), args.Skip(2).ToArray())
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Listens on 127.0.0.1:port (0 picks a free one) and serves each connection on its own thread.
    Public Function Start(folder As String, port As Integer, accounts As String()) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptLoop As New Threading.Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Threading.Tasks.Task.Run(Sub() Serve(client.GetStream(), folder, accounts))
                Loop
            End Sub) With {.IsBackground = True}
        acceptLoop.Start()
        Return listener
    End Function

    ' Closing the reader closes the stream and, with it, the connection.
    Private Sub Serve(stream As NetworkStream, folder As String, accounts As String())
        Using reader As New IO.StreamReader(stream, Encoding.ASCII)
            ' The request line holds the whole URL when it comes through a proxy, else the path alone.
            Dim target = New Uri(New Uri("http://localhost/"), reader.ReadLine().Split(" "c)(1))
            Dim account = ""
            Dim line = reader.ReadLine()
            Do While line <> ""
                If line.StartsWith("Authorization: Basic ", StringComparison.OrdinalIgnoreCase) Then
                    account = Encoding.UTF8.GetString(Convert.FromBase64String(line.Substring(21).Trim()))
                End If
                line = reader.ReadLine()
            Loop
            Dim file = IO.Path.Combine(folder, Uri.UnescapeDataString(target.AbsolutePath).TrimStart("/"c))
            Dim body As Byte() = {}
            Dim head As String
            If Not accounts.Contains(account) Then
                head = "401 Unauthorized" & vbCrLf & "WWW-Authenticate: Basic realm=""update"""
            ElseIf Not IO.File.Exists(file) Then
                head = "404 Not Found"
            Else
                head = "200 OK"
                body = IO.File.ReadAllBytes(file)
            End If
            Dim response = Encoding.ASCII.GetBytes("HTTP/1.1 " & head & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(response, 0, response.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub
End Module
