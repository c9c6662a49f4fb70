' Part of the stand-ins for the EET, VIES and chart services: a small HTTP/1.1 server on 127.0.0.1, over
' TLS when it is given a certificate. One request per connection.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Namespace StandIns

    ''' <summary>Answers a request body; status is 200 unless the handler sets another.</summary>
    Public Delegate Function RequestHandler(body As String, ByRef status As Integer) As String

    ''' <summary>Answers a request's target (path and query) and body with bytes; status is 200 and the
    ''' content type XML unless the handler sets others.</summary>
    Public Delegate Function ResourceHandler(target As String, body As String, ByRef status As Integer, ByRef contentType As String) As Byte()

    Public Class HttpServer
        Private ReadOnly _listener As TcpListener
        Private ReadOnly _certificate As X509Certificate2
        Private ReadOnly _handler As ResourceHandler

        Public Sub New(port As Integer, certificate As X509Certificate2, handler As RequestHandler)
            Me.New(port, certificate, Function(target As String, body As String, ByRef status As Integer, ByRef contentType As String) Encoding.UTF8.GetBytes(handler(body, status)))
        End Sub

        Public Sub New(port As Integer, certificate As X509Certificate2, handler As ResourceHandler)
            _listener = New TcpListener(IPAddress.Loopback, port)
            _certificate = certificate
            _handler = handler
        End Sub

        Public Sub Start()
            _listener.Start()
            Dim acceptLoop As New Thread(
                Sub()
                    Try
                        While True
                            Dim client = _listener.AcceptTcpClient()
                            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
                        End While
                    Catch ex As SocketException
                    Catch ex As ObjectDisposedException
                    End Try
                End Sub) With {.IsBackground = True}
            acceptLoop.Start()
        End Sub

        Public Sub [Stop]()
            _listener.Stop()
        End Sub

        Private Sub Serve(client As TcpClient)
            Using client
                Try
                    Dim stream As Stream = client.GetStream()
                    If _certificate IsNot Nothing Then
                        Dim ssl As New SslStream(stream, False)
                        ssl.AuthenticateAsServer(_certificate, False, SslProtocols.Tls12, False)
                        stream = ssl
                    End If
                    Dim head = ReadHead(stream)
                    Dim length = 0
                    For Each line In head.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                        Dim parts = line.Split({":"c}, 2)
                        If parts.Length < 2 Then Continue For
                        If parts(0).Trim().Equals("Content-Length", StringComparison.OrdinalIgnoreCase) Then length = CInt(parts(1).Trim())
                        If parts(0).Trim().Equals("Expect", StringComparison.OrdinalIgnoreCase) Then Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Next
                    Dim body(length - 1) As Byte
                    Dim read = 0
                    While read < length
                        Dim n = stream.Read(body, read, length - read)
                        If n = 0 Then Exit While
                        read += n
                    End While
                    Dim status = 200, contentType = "text/xml; charset=utf-8"
                    Dim answer = _handler(head.Split(" "c)(1), Encoding.UTF8.GetString(body, 0, read), status, contentType)
                    Write(stream, String.Format("HTTP/1.1 {0} {1}{2}Content-Type: {4}{2}Content-Length: {3}{2}Connection: close{2}{2}",
                                                status, If(status = 200, "OK", "Internal Server Error"), vbCrLf, answer.Length, contentType))
                    stream.Write(answer, 0, answer.Length)
                    stream.Flush()
                Catch ex As Exception
                    Console.Error.WriteLine("Stand-in: " & ex.Message)
                End Try
            End Using
        End Sub

        Public Shared Function ReadHead(stream As Stream) As String
            Dim head As New StringBuilder
            While Not head.ToString().EndsWith(vbCrLf & vbCrLf)
                Dim b = stream.ReadByte()
                If b < 0 Then Exit While
                head.Append(ChrW(b))
            End While
            Return head.ToString()
        End Function

        Private Shared Sub Write(stream As Stream, text As String)
            Dim bytes = Encoding.ASCII.GetBytes(text)
            stream.Write(bytes, 0, bytes.Length)
        End Sub
    End Class

End Namespace
