' Handles a lost server connection, measures free drive space, deletes directories, finds an
' unused network port, and defines plain property classes for state records and per-error
' connection counters. ChangeDBServer retries GetFileServer with growing waits and turns final
' failure into OperationCanceledException. GetFreePort walks a port range and relies on
' IsPortAvailable, which checks active TCP connections and TCP and UDP listeners. The property
' classes hold no logic, and ChangeDBServer resets one counter on the shared _connCtrl instance
' before retrying.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports System.IO.Compression

Partial Module Cross_platform

    Private Sub ChangeDBServer()
        AddToLog($"Нет связи с сервером {_URIBase.TrimEnd("/"c, "d"c, "b"c)}, пробуем подключиться к другому.", True, True, True)
        _connCtrl.NullTrySequentially = 0
        ' i starts at 2 and is passed to GetDelay, so there are at most eight attempts, and the
        ' last failure (i = 9) ends the loop without waiting.
        For i As Byte = 2 To 9
            Try
                Dim res = GetFileServer(False, True)
                ' A False result is raised as OperationCanceledException so that the first Catch
                ' rethrows it at once instead of retrying it like a connection fault.
                If Not res Then Throw New OperationCanceledException("Нет связи ни с одним из раздающих обновление серверов.")
                Exit For
            Catch ex As OperationCanceledException
                Throw ex
            Catch ex As Exception
                AddToLog($"Неполадки с соединением. {ex.Message}", True, True, True)
                If i = 9 Then Throw New OperationCanceledException("Связь отсутствует.")
                AddToLog($"Следующая попытка через {GetDelay(i)} секунд.", True, True, True)
                Sleep(GetDelay(i))
                AddToLog("Продолжаем.", True, True, True)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' targetPath has no type, so it is Object. The function returns free space in whole GiB for a
    ''' local path, and Nothing for an empty or non-local path or if anything throws.
    ''' </summary>
    Private Function GetAvailableSpace(targetPath) As Integer?
        Try
            If Not String.IsNullOrEmpty(targetPath) AndAlso IsLocalPath(targetPath) Then
                Dim UserTargetDriveInfo As New DriveInfo(targetPath)
                ' The "/" operator divides as Double, and CInt rounds halves to even, so
                ' 1,610,612,736 bytes (1.5 GiB) becomes 2.
                Dim freeSpace As Integer = CInt(UserTargetDriveInfo.AvailableFreeSpace / 1024 / 1024 / 1024)
                Return freeSpace
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Friend Sub DeleteDirectoryIfExists(d As String)
        If Directory.Exists(d) Then Directory.Delete(d, True)
    End Sub

    ''' <summary>
    ''' The first failing Delete throws out of the loop, and directories removed before it stay
    ''' removed. A Nothing list throws at For Each.
    ''' </summary>
    Friend Sub DeleteDirectoriesIfExist(lst As List(Of String))
        For Each d In lst
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
    End Sub

    ''' <summary>
    ''' The return type is omitted, so the result is Object. It is the first port in the inclusive
    ''' range that passes IsPortAvailable, or Nothing if none passes or if startPort &gt; maxPort.
    ''' </summary>
    Friend Function GetFreePort(startPort As Integer, maxPort As Integer)
        For port As Integer = startPort To maxPort
            If IsPortAvailable(port) Then Return port
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A port counts as busy if it is the local port of any active TCP connection or is bound by
    ''' any TCP or UDP listener on any address. The result is only a snapshot taken at call time.
    ''' </summary>
    Friend Function IsPortAvailable(myPort As Integer) As Boolean
        Dim properties As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()

        Dim Connections() As System.Net.NetworkInformation.TcpConnectionInformation = properties.GetActiveTcpConnections()
        For Each c As System.Net.NetworkInformation.TcpConnectionInformation In Connections
            If c.LocalEndPoint.Port = myPort Then Return False
        Next

        Dim listeners() As System.Net.IPEndPoint = properties.GetActiveTcpListeners()
        For Each l In listeners
            If l.Port = myPort Then Return False
        Next

        Dim udpListeners() As System.Net.IPEndPoint = properties.GetActiveUdpListeners()
        For Each l In udpListeners
            If l.Port = myPort Then Return False
        Next

        Return True
    End Function

    Friend Class Netstat
        Public Property Port As String
        Public Property PId As String
    End Class

    Friend Class Product
        Public Property Id As String
        Public Property Name As String
    End Class

    Friend Class Tom
        Public Property FN As String
        Public Property UN As String
        Public Property FS As String
        Public Property DM As String
        Public Property FH As String
        Public Property IsUpdated As Boolean
        Public Property CurrentSize As Long
        Public Property IsTemp As Boolean
    End Class

    Friend Class My_KeyValueIsAny
        Public Property Key As String
        Public Property Value As String
        Public Property IsAny As Boolean
    End Class

    Friend Class ToDoData
        Public Property Id As Integer
        Public Property P1 As String
    End Class

    Friend Class SysInfoUploadResult
        Public Property ico As String
        Public Property name As String
        Public Property info As String
    End Class

    Friend Class PKState
        Public Property DId As String
        Public Property RegNumber As String
        Public Property State As String
        Public Property SInfoErr As String
        Public Property App As String
        Public Property Ver As String
        Public Property ProtectState As String
        ''' <summary>
        ''' Products starts as an empty list rather than Nothing, and Newtonsoft.Json by default
        ''' adds deserialized items into this existing list.
        ''' </summary>
        Public Property Products As New List(Of Product)
        Public Property Warnings As String
        Public Property Html As String
        Public Property HtmlErr As String
        Public Property TrialDate As String
        Public Property OperDate As String
        Public Property ExtInfo As String
        Public Property PKSpace As Integer?
        Public Property BaseSpace As Integer?
        Public Property OperupSpace As Integer?
        Public Property UpdateSpace As Integer?
        Public Property TempSpace As Integer?
        Public Property IsTemp As Boolean
    End Class

    Partial Friend Class ConnectControl
        ''' <summary>
        ''' The counters are Byte, so each holds 0 to 255, and adding past 255 throws
        ''' OverflowException under VB's default overflow checking.
        ''' </summary>
        Public Property NullData As Byte
        Public Property ConnectionReset As Byte
        Public Property ConnectionReset104 As Byte
        Public Property ConnectionTimedOut As Byte
        Public Property ConnectFailure As Byte
        Public Property ConnectionClosed As Byte
        Public Property KeepAliveFailure As Byte
        Public Property ReceiveFailure As Byte
        Public Property RequestCanceled As Byte
        Public Property SendFailure As Byte
        Public Property Timeout As Byte
        Public Property NameResolutionFailure As Byte
        Public Property InternalServerError As Byte
        Public Property BadGateway As Byte
        Public Property GatewayTimeout As Byte
        Public Property Unauthorized As Byte
        Public Property Forbidden As Byte
        Public Property ServiceUnavailable As Byte
        Public Property NotFound As Byte
        Public Property ResponseEndedPrematurely As Byte
        Public Property NoRouteToHost As Byte
        Public Property UnexpectedEOF As Byte
        Public Property NullTrySequentially As Byte
        Public Property DisconnectTotal As Byte
        Public Property BytesAllAttempts As Long
        Public Property Msg As String
        Public Property IsValidDB As Boolean
    End Class

End Module
