' Stand-in for the local K-server (Config.ini kServerURL): /serverstatus with its states, start and
' stop by password, sign-in with a session cookie and the sysinfo report pages.

Public Class KServer
    Inherits StubListener

    ''' <summary>0 maintenance, 1 starting, 2 stopping, 3 serving users.</summary>
    Public Property State As Integer = 3
    Public Property Password As String
    ''' <summary>Status reads a switch takes to finish (1 and 2 last this long).</summary>
    Public Property SwitchReads As Integer = 2
    ''' <summary>Every state the server has been in, in order.</summary>
    Public ReadOnly Property History As New List(Of Integer) From {3}

    Private _target As Integer
    Private _readsLeft As Integer
    Private ReadOnly _sessions As New HashSet(Of String)

    Public Sub New(port As Integer, password As String)
        MyBase.New(port)
        Me.Password = password
    End Sub

    Protected Overrides Sub Handle(request As ReceivedRequest, response As HttpListenerResponse)
        SyncLock History
            Select Case request.Path
                Case "/serverstatus" : Status(request, response)
                Case "/login" : Login(request, response)
                Case "/sysinfo/si_save_request" : SysInfo(request, response)
                Case Else : response.StatusCode = 404
            End Select
        End SyncLock
    End Sub

    Private Sub SetState(value As Integer)
        State = value
        History.Add(value)
    End Sub

    Private Sub Status(request As ReceivedRequest, response As HttpListenerResponse)
        Dim action As String = request.Query("action")
        If action IsNot Nothing Then
            If request.Query("pass") <> Password Then
                response.StatusCode = 403
                Return
            End If
            If action = "stop" AndAlso State = 3 Then
                SetState(2) : _target = 0 : _readsLeft = SwitchReads
            ElseIf action = "start" AndAlso State = 0 Then
                SetState(1) : _target = 3 : _readsLeft = SwitchReads
            End If
            Send(response, CStr(State))
            Return
        End If
        If State = 1 OrElse State = 2 Then
            _readsLeft -= 1
            If _readsLeft <= 0 Then SetState(_target)
        End If
        Send(response, CStr(State))
    End Sub

    Private Sub Login(request As ReceivedRequest, response As HttpListenerResponse)
        If request.Query("pass") <> Password Then
            Send(response, "-1")
            Return
        End If
        Dim session As String = Guid.NewGuid.ToString("N")
        _sessions.Add(session)
        response.Cookies.Add(New Cookie("ks", session, "/"))
        Send(response, session)
    End Sub

    ''' <summary>The system report of a signed-in session, as XML or HTML.</summary>
    Private Sub SysInfo(request As ReceivedRequest, response As HttpListenerResponse)
        Dim cookie As String = If(request.Headers("Cookie"), "")
        If Not _sessions.Any(Function(s) cookie.Contains("ks=" & s)) Then
            response.StatusCode = 401
            Return
        End If
        Dim stateText As String = {"тех. обслуживание", "запуск", "остановка", "работает"}(State)
        If request.Query("type") = "html" Then
            Send(response, $"<html><body><h1>Состояние Кодекс-Сервера</h1><p>{stateText}</p><p>{Date.Now:s}</p></body></html>")
        Else
            Send(response, New XElement("sysinfo", New XElement("state", State), New XElement("stateText", stateText), New XElement("time", Date.Now.ToString("s"))).ToString)
        End If
    End Sub
End Class
