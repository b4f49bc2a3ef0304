' Stand-in for the vendor's servers: the HTTP server on 127.0.0.1 that takes the programs' requests
' and hands them to the update server or the licence and asset server. Through http_proxy each
' request line names the original address (http://www.updates.example/distribution/), so requests
' are told apart by their path. Every reply carries its Content-Length.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Server
    Private ReadOnly updates As UpdateServer
    Private ReadOnly library As AssetLibrary
    Private listener As TcpListener

    Public Sub New(ByVal releasesFolder As String, ByVal libraryFolder As String)
        updates = New UpdateServer(releasesFolder)
        library = New AssetLibrary(libraryFolder)
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 (port 0 takes a free port) and returns the port.
    ''' </summary>
    Public Function Start(ByVal port As Integer) As Integer
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accepting As New Thread(AddressOf Accept) With {.IsBackground = True}
        accepting.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub() Answer(client))
            Loop
        Catch ex As SocketException
            ' Stop closed the listener.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Answer(ByVal client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim head() As String = ReadHead(stream).Split({vbCrLf}, StringSplitOptions.None)
                Dim request() As String = head(0).Split(" "c)
                Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line In head.Skip(1)
                    Dim colon As Integer = line.IndexOf(":"c)
                    If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                Next
                If headers.ContainsKey("Expect") Then Send(stream, Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf))

                Dim body(If(headers.ContainsKey("Content-Length"), CInt(headers("Content-Length")), 0) - 1) As Byte
                Dim received As Integer = 0
                Do While received < body.Length
                    Dim count As Integer = stream.Read(body, received, body.Length - received)
                    If count = 0 Then Exit Do
                    received += count
                Loop

                Dim reply As Reply
                Try
                    ' Without a proxy the request line holds only the path, and Host names the server.
                    Dim target As New Uri(If(request(1).StartsWith("/"), "http://" & headers("Host") & request(1), request(1)))
                    Dim form As Dictionary(Of String, String) = Fields(Encoding.UTF8.GetString(body))
                    If target.AbsolutePath = "/distribution/" Then
                        reply = updates.Answer(form)
                    ElseIf target.AbsolutePath.StartsWith("/valnevo/") Then
                        reply = library.Answer(request(0), target.AbsolutePath.Substring("/valnevo/".Length), Fields(target.Query.TrimStart("?"c)), form)
                    Else
                        reply = New Reply(404, "text/plain", "Not found: " & target.AbsolutePath)
                    End If
                Catch ex As Exception
                    reply = New Reply(500, "text/plain", ex.Message)
                End Try

                Send(stream, Encoding.ASCII.GetBytes(String.Format("HTTP/1.1 {0} {1}{2}Content-Type: {3}{2}Content-Length: {4}{2}Connection: close{2}{2}",
                                                                   reply.Status, If(reply.Status = 200, "OK", "Error"), vbCrLf, reply.ContentType, reply.Body.Length)))
                Send(stream, reply.Body)
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the request line and the headers, up to the empty line.
    ''' </summary>
    Private Shared Function ReadHead(ByVal stream As Stream) As String
        Dim head As New StringBuilder
        Do Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit Do
            head.Append(ChrW(b))
        Loop
        Return head.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' The fields of a form body or a query string (name=value&amp;name=value).
    ''' </summary>
    Private Shared Function Fields(ByVal text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each pair In text.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts() As String = pair.Split({"="c}, 2)
            result(WebUtility.UrlDecode(parts(0))) = If(parts.Length > 1, WebUtility.UrlDecode(parts(1)), "")
        Next
        Return result
    End Function

    Private Shared Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        stream.Write(data, 0, data.Length)
    End Sub
End Class

''' <summary>
''' What the server sends back: a status, a content type and the body.
''' </summary>
Public Class Reply
    Public ReadOnly Status As Integer
    Public ReadOnly ContentType As String
    Public ReadOnly Body As Byte()

    Public Sub New(ByVal status As Integer, ByVal contentType As String, ByVal body As Byte())
        Me.Status = status
        Me.ContentType = contentType
        Me.Body = body
    End Sub

    Public Sub New(ByVal status As Integer, ByVal contentType As String, ByVal text As String)
        Me.New(status, contentType, Encoding.UTF8.GetBytes(text))
    End Sub
End Class
