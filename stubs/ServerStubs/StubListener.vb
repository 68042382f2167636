' Part of the stand-ins for the update server and the K-server: an HttpListener on a 127.0.0.1 port
' that hands each request to the stand-in and records what it received.

''' <summary>What a stand-in received: method, path, query, headers and body.</summary>
Public Class ReceivedRequest
    Public Property Method As String
    Public Property Path As String
    Public Property Query As Specialized.NameValueCollection
    Public Property Headers As Specialized.NameValueCollection
    Public Property Body As Byte()

    ''' <summary>The body as form values (application/x-www-form-urlencoded).</summary>
    Public Function Form() As Specialized.NameValueCollection
        Return Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(Body))
    End Function

    ''' <summary>The parts of a multipart/form-data body by field name: text fields and files alike.</summary>
    Public Function Parts() As Dictionary(Of String, Byte())
        Dim result As New Dictionary(Of String, Byte())
        Dim contentType As String = Headers("Content-Type")
        ' A delimiter is the boundary at the start of a line. The client writes its lines with
        ' Environment.NewLine: CRLF on Windows, LF under Mono.
        Dim boundary As Byte() = Encoding.UTF8.GetBytes(vbLf & "--" & contentType.Substring(contentType.IndexOf("boundary=") + 9))
        Dim start As Integer = IndexOf(Body, boundary.Skip(1).ToArray, 0)
        While start >= 0
            Dim headerStart As Integer = start + boundary.Length - If(start = 0, 1, 0)
            Dim nextBoundary As Integer = IndexOf(Body, boundary, headerStart)
            If nextBoundary < 0 Then Exit While
            Dim crlf As Integer = IndexOf(Body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), headerStart)
            Dim lf As Integer = IndexOf(Body, Encoding.ASCII.GetBytes(vbLf & vbLf), headerStart)
            Dim headerEnd As Integer = If(crlf >= 0 AndAlso (lf < 0 OrElse crlf < lf), crlf, lf)
            If headerEnd < 0 OrElse headerEnd > nextBoundary Then Exit While
            Dim dataStart As Integer = headerEnd + If(headerEnd = crlf, 4, 2)
            Dim header As String = Encoding.UTF8.GetString(Body, headerStart, headerEnd - headerStart)
            Dim name As String = Text.RegularExpressions.Regex.Match(header, "name='?([^;'\r\n]+)").Groups(1).Value
            ' The line break before the next boundary is not part of the data.
            Dim dataEnd As Integer = nextBoundary - If(Body(nextBoundary - 1) = 13, 1, 0)
            result(name) = Body.Skip(dataStart).Take(Math.Max(0, dataEnd - dataStart)).ToArray
            start = nextBoundary
        End While
        Return result
    End Function

    Private Shared Function IndexOf(data As Byte(), pattern As Byte(), from As Integer) As Integer
        For i As Integer = from To data.Length - pattern.Length
            Dim found As Boolean = True
            For j As Integer = 0 To pattern.Length - 1
                If data(i + j) <> pattern(j) Then found = False : Exit For
            Next
            If found Then Return i
        Next
        Return -1
    End Function
End Class

''' <summary>Listens on 127.0.0.1:port and answers each request through Handle.</summary>
Public MustInherit Class StubListener
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _received As New List(Of ReceivedRequest)

    Public ReadOnly Property Url As String

    Protected Sub New(port As Integer)
        Url = $"http://127.0.0.1:{port}"
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        _listener.BeginGetContext(AddressOf OnContext, Nothing)
    End Sub

    ''' <summary>Everything received so far, oldest first.</summary>
    Public Function Received() As List(Of ReceivedRequest)
        SyncLock _received
            Return _received.ToList
        End SyncLock
    End Function

    ''' <summary>The requests received on a path.</summary>
    Public Function Received(path As String) As List(Of ReceivedRequest)
        Return Received().Where(Function(r) r.Path = path).ToList
    End Function

    Private Sub OnContext(result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = _listener.EndGetContext(result)
            _listener.BeginGetContext(AddressOf OnContext, Nothing)
        Catch ex As Exception
            Return ' the listener was stopped
        End Try

        Dim request As New ReceivedRequest With {
            .Method = context.Request.HttpMethod,
            .Path = context.Request.Url.AbsolutePath,
            .Query = Web.HttpUtility.ParseQueryString(context.Request.Url.Query),
            .Headers = context.Request.Headers}
        Using ms As New MemoryStream
            context.Request.InputStream.CopyTo(ms)
            request.Body = ms.ToArray
        End Using
        SyncLock _received
            _received.Add(request)
        End SyncLock

        Try
            Handle(request, context.Response)
        Catch ex As Exception
            Try
                context.Response.StatusCode = 500
            Catch
            End Try
        End Try
        Try
            context.Response.Close()
        Catch
        End Try
    End Sub

    Protected MustOverride Sub Handle(request As ReceivedRequest, response As HttpListenerResponse)

    Protected Shared Sub Send(response As HttpListenerResponse, text As String)
        Send(response, Encoding.UTF8.GetBytes(text))
    End Sub

    Protected Shared Sub Send(response As HttpListenerResponse, data As Byte())
        response.ContentLength64 = data.Length
        response.OutputStream.Write(data, 0, data.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
