' Stand-in for the DSWS data web service: an HTTPS listener on 127.0.0.1 with the certificate that
' stubs/setup makes (localhost.pfx beside the program), reading one request per connection.
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class Server

    Private ReadOnly listener As TcpListener
    Private ReadOnly certificate As X509Certificate2
    Private ReadOnly service As Service

    ''' <summary>folder holds localhost.pfx and data/; port 0 takes a free port.</summary>
    Public Sub New(folder As String, port As Integer)
        certificate = New X509Certificate2(Path.Combine(folder, "localhost.pfx"), "dsws")
        service = New Service(New Store(Path.Combine(folder, "data")))
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Serves on a background thread, for a caller in the same process.</summary>
    Public Sub Start()
        Dim thread As New Thread(AddressOf Run) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public Sub Run()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thread As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using connection As TcpClient = client, tls As New SslStream(client.GetStream())
                tls.AuthenticateAsServer(certificate, False, SslProtocols.Tls12, False)
                Dim head As String = ReadHead(tls)
                Dim lines As String() = head.Split({vbCrLf}, StringSplitOptions.None)
                Dim requestLine As String() = lines(0).Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line As String In lines.Skip(1)
                    Dim colon As Integer = line.IndexOf(":"c)
                    If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                Next
                ' Any Expect header gets a 100 Continue, whatever its value, whereas an HTTP/1.1
                ' server answers this way only to 100-continue.
                If headers.ContainsKey("Expect") Then Send(tls, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                ' The body length comes only from Content-Length, so a chunked request body, which
                ' HTTP/1.1 servers must accept, is read here as empty.
                Dim body(If(headers.ContainsKey("Content-Length"), CInt(headers("Content-Length")), 0) - 1) As Byte
                Dim read As Integer = 0
                While read < body.Length
                    Dim count As Integer = tls.Read(body, read, body.Length - read)
                    If count = 0 Then Exit While
                    read += count
                End While
                Dim answer As Service.Answer = service.Handle(requestLine(0), New Uri(New Uri("https://localhost/"), requestLine(1)), Encoding.UTF8.GetString(body, 0, read))
                Dim content As Byte() = Encoding.UTF8.GetBytes(answer.Body)
                Send(tls, "HTTP/1.1 " & answer.Status & vbCrLf & "Content-Type: " & answer.ContentType & "; charset=utf-8" & vbCrLf &
                     "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                tls.Write(content, 0, content.Length)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("DSWS stand-in: " & ex.Message)
        End Try
    End Sub

    Private Shared Function ReadHead(stream As Stream) As String
        Dim head As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit Do
            head.Append(ChrW(b))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString().TrimEnd()
    End Function

    Private Shared Sub Send(stream As Stream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

End Class
