' Stand-in for the update server, which can't be had here: serves the files of a folder by their path
' over plain HTTP/1.x GET, also when asked as a proxy with an absolute URI (http_proxy).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class UpdateServer
   Public ReadOnly Folder As String
   Private ReadOnly listener As TcpListener

   Public Sub New(ByVal folder As String, ByVal port As Integer)
      Me.Folder = folder
      listener = New TcpListener(IPAddress.Loopback, port)
   End Sub

   Public Sub Start()
      listener.Start()
      Dim worker As New Thread(AddressOf Run)
      worker.IsBackground = True
      worker.Start()
   End Sub

   Public Sub [Stop]()
      listener.Stop()
   End Sub

   Private Sub Run()
      Try
         Do
            Using client As TcpClient = listener.AcceptTcpClient()
               Serve(client.GetStream())
            End Using
         Loop
      Catch ex As SocketException
      Catch ex As ObjectDisposedException
      End Try
   End Sub

   Private Sub Serve(ByVal stream As NetworkStream)
      Dim reader As New StreamReader(stream, Text.Encoding.ASCII)
      Dim request() As String = reader.ReadLine().Split(" "c)          ' GET <path or absolute URI> HTTP/1.1
      Do Until String.IsNullOrEmpty(reader.ReadLine())
      Loop
      Dim target As String = request(1)
      If Not target.StartsWith("/") Then target = New Uri(target).AbsolutePath
      Dim localPath As String = Path.Combine(Folder, Uri.UnescapeDataString(target).TrimStart("/"c))
      Dim status As String = "200 OK"
      Dim body() As Byte = New Byte() {}
      If File.Exists(localPath) Then
         body = File.ReadAllBytes(localPath)
      ElseIf Not Directory.Exists(localPath) Then
         status = "404 Not Found"
      End If
      Dim header() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & status & vbCrLf & _
            "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
      stream.Write(header, 0, header.Length)
      stream.Write(body, 0, body.Length)
   End Sub
End Class
