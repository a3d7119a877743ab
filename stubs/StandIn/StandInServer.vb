' Stand-in for the music service and the update site, which can't be had here: an HTTP proxy on
' 127.0.0.1 that answers every host itself, by the host name that each request names.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class StandInServer
    Private ReadOnly myListener As TcpListener
    Private ReadOnly myCertificate As X509Certificate2
    Private ReadOnly myService As MusicService
    Private ReadOnly myBlocked As Boolean

    Private Sub New(ByVal port As Integer, ByVal blocked As Boolean)
        Dim folder = Path.GetDirectoryName(New Uri(GetType(StandInServer).Assembly.CodeBase).LocalPath)
        myCertificate = New X509Certificate2(Path.Combine(folder, "grooveshark.pfx"), "")
        myService = New MusicService(folder)
        myBlocked = blocked
        myListener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    ''' <summary>
    ''' Starts listening on 127.0.0.1:port (0 takes a free port); blocked answers grooveshark.com
    ''' with the GEMA page.
    ''' </summary>
    Public Shared Function Start(Optional ByVal port As Integer = 0, Optional ByVal blocked As Boolean = False) As StandInServer
        Dim server As New StandInServer(port, blocked)
        server.myListener.Start()
        Dim acceptThread As New Thread(AddressOf server.AcceptLoop)
        acceptThread.IsBackground = True
        acceptThread.Start()
        Return server
    End Function

    Public ReadOnly Property Port As Integer
        Get
            Return CType(myListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub [Stop]()
        myListener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client = myListener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub() Serve(client))
            Loop
        Catch ex As SocketException
            ' the listener was stopped
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' One request a connection: an absolute-form request, or a CONNECT whose TLS tunnel carries
    ''' one request.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim request = HttpRequest.Read(stream)
                If request Is Nothing Then Exit Sub
                If request.Method = "CONNECT" Then
                    Dim host = request.Target.Split(":"c)(0)
                    Dim established = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    stream.Write(established, 0, established.Length)
                    Using tls As New SslStream(stream)
                        tls.AuthenticateAsServer(myCertificate, False, SslProtocols.Tls12, False)
                        request = HttpRequest.Read(tls)
                        If request IsNot Nothing Then Answer(host, request.Target, request).WriteTo(tls)
                    End Using
                Else
                    Dim uri As New Uri(request.Target)
                    Answer(uri.Host, uri.PathAndQuery, request).WriteTo(stream)
                End If
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("Stand-in: " & ex.Message)
        End Try
    End Sub

    Private Function Answer(ByVal host As String, ByVal target As String, ByVal request As HttpRequest) As HttpAnswer
        Dim pathOnly = target.Split("?"c)(0)
        Dim query = Web.HttpUtility.ParseQueryString(If(target.Contains("?"), target.Substring(target.IndexOf("?"c)), ""))
        Dim key = request.Method & " " & host.ToLowerInvariant() & pathOnly
        Dim gzip = request.Header("Accept-Encoding").Contains("gzip")

        Select Case key
            Case "GET grooveshark.com/"
                Dim html As New HttpAnswer(200, "text/html", SessionPage(), gzip)
                html.Headers.Add("Set-Cookie: PHPSESSID=" & myService.NewSession() & "; path=/; domain=.grooveshark.com")
                Return html
            Case "GET html5.grooveshark.com/"
                Return New HttpAnswer(200, "text/html", "<html><head><title>Grooveshark</title></head><body><div id=""app""></div></body></html>", gzip)
            Case "POST grooveshark.com/more.php"
                Return New HttpAnswer(200, "application/json", myService.Call(Encoding.UTF8.GetString(request.Body)), gzip)
            Case "POST " & myService.StreamHost & "/stream.php"
                Dim audio = myService.Audio(Web.HttpUtility.ParseQueryString(Encoding.ASCII.GetString(request.Body))("streamKey"))
                If audio Is Nothing Then Return New HttpAnswer(404, "text/plain", "Unknown stream key", False)
                Return New HttpAnswer(200, "audio/mpeg", audio)
            Case "GET www.belbeno.com/updatecheck.php"
                Return New HttpAnswer(200, "text/plain", myService.UpdateCheck(query("p"), query("v"), query("a"), query("o")), False)
            Case "GET updates.example/grooveshark/xml/GrooveFix.xml"
                Return New HttpAnswer(200, "text/xml", myService.GrooveFixDownload(), False)
        End Select
        Return New HttpAnswer(404, "text/plain", "Not found: " & key, False)
    End Function

    Private Function SessionPage() As String
        If myBlocked Then
            Return "<html><body><div id=""heartbroken""><h1>Grooveshark is not available in your country</h1>" &
                "<p>GEMA keeps Grooveshark from playing music in Germany.</p></div></body></html>"
        End If
        Return "<html><head><script>window.GS = {""config"":{""country"":" & myService.CountryJson() &
            ",""locale"":""en""}};</script></head><body><div id=""app""></div></body></html>"
    End Function
End Class

''' <summary>
''' One HTTP request: request line, headers and a Content-Length body.
''' </summary>
Public Class HttpRequest
    Public Method As String
    Public Target As String
    Private ReadOnly myHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte() = {}

    Public Function Header(ByVal name As String) As String
        Dim value As String = Nothing
        Return If(myHeaders.TryGetValue(name, value), value, "")
    End Function

    ''' <summary>
    ''' Reads a body only by its Content-Length; a chunked body, which HTTP/1.1 clients may send, is
    ''' left unread and Body stays empty.
    ''' </summary>
    Public Shared Function Read(ByVal stream As Stream) As HttpRequest
        Dim requestLine = ReadLine(stream)
        If String.IsNullOrEmpty(requestLine) Then Return Nothing
        Dim parts = requestLine.Split(" "c)
        Dim request As New HttpRequest With {.Method = parts(0), .Target = parts(1)}
        Do
            Dim line = ReadLine(stream)
            If String.IsNullOrEmpty(line) Then Exit Do
            Dim colon = line.IndexOf(":"c)
            request.myHeaders(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Loop
        Dim length = request.Header("Content-Length")
        If length <> "" Then
            ReDim request.Body(CInt(length) - 1)
            Dim total = 0
            Do While total < request.Body.Length
                Dim count = stream.Read(request.Body, total, request.Body.Length - total)
                If count = 0 Then Exit Do
                total += count
            Loop
        End If
        Return request
    End Function

    Private Shared Function ReadLine(ByVal stream As Stream) As String
        Dim line As New StringBuilder
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return If(line.Length = 0, Nothing, line.ToString())
            If b = 10 Then Return line.ToString().TrimEnd(ChrW(13))
            line.Append(ChrW(b))
        Loop
    End Function
End Class

''' <summary>
''' One HTTP answer; the connection closes after it.
''' </summary>
Public Class HttpAnswer
    Public ReadOnly Headers As New List(Of String)
    Private ReadOnly myStatus As Integer
    Private ReadOnly myBody As Byte()

    Public Sub New(ByVal status As Integer, ByVal contentType As String, ByVal body As Byte())
        myStatus = status
        myBody = body
        Headers.Add("Content-Type: " & contentType)
    End Sub

    ''' <summary>
    ''' A text answer in UTF-8, gzipped when gzip is True.
    ''' </summary>
    Public Sub New(ByVal status As Integer, ByVal contentType As String, ByVal text As String, ByVal gzip As Boolean)
        Me.New(status, contentType & "; charset=utf-8", Encoding.UTF8.GetBytes(text))
        If Not gzip Then Exit Sub
        Using packed As New MemoryStream
            Using zip As New GZipStream(packed, CompressionMode.Compress)
                zip.Write(myBody, 0, myBody.Length)
            End Using
            myBody = packed.ToArray()
        End Using
        Headers.Add("Content-Encoding: gzip")
    End Sub

    Public Sub WriteTo(ByVal stream As Stream)
        Dim head As New StringBuilder
        head.Append("HTTP/1.1 " & myStatus & " " & CType(myStatus, HttpStatusCode).ToString() & vbCrLf)
        For Each line In Headers
            head.Append(line & vbCrLf)
        Next
        head.Append("Content-Length: " & myBody.Length & vbCrLf & "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf)
        Dim headBytes = Encoding.ASCII.GetBytes(head.ToString())
        stream.Write(headBytes, 0, headBytes.Length)
        stream.Write(myBody, 0, myBody.Length)
        stream.Flush()
    End Sub
End Class
