' Stand-in for the update server (Config.ini URL): the volume list, the balancer and the file
' servers under /db/, the /Client/ calls of the utility and the report upload (orsh). Every answer
' is computed from the volume folder, the client folder and what the stand-in was told to do.

Public Class UpdateServer
    Inherits StubListener

    ''' <summary>The current set of volumes: each DB volume file in this folder.</summary>
    Public Property VolumesFolder As String
    ''' <summary>The new version of the utility: its files, with BranoMex.exe among them.</summary>
    Public Property ClientFolder As String
    Public Property DistributorId As String = "1"
    ''' <summary>When set, /api/Values refuses with this text (errMsg header).</summary>
    Public Property RefusalText As String
    ''' <summary>When set, /api/Values answers that updates come on this day of the month.</summary>
    Public Property AvailableFromDay As String
    ''' <summary>Report credentials (asru/asrp), sent only when set.</summary>
    Public Property AsrUser As String
    Public Property AsrPassword As String
    Public Property ReportUser As String = "ors"
    Public Property ReportPassword As String = "ors-password"
    ''' <summary>File servers handed out by the balancer; those in FailingFileServers answer 503.</summary>
    Public Property FileServers As New List(Of String) From {"fs1", "fs2"}
    Public Property FailingFileServers As New List(Of String)
    ''' <summary>An open K-server log task: the date from which logs are wanted.</summary>
    Public Property KsLogTaskFrom As String
    ''' <summary>An open registration task: the name and content of the new registration file.</summary>
    Public Property RegTaskFileName As String
    Public Property RegTaskContent As Byte()

    Private ReadOnly _sessions As New Dictionary(Of String, String) ' user -> password
    Private _nextTaskId As Integer = 1
    ' The id of each open task, 0 until the task is first handed out; it stays until the task is closed.
    Private _ksLogTaskId, _regTaskId As Integer

    Public Sub New(port As Integer, volumesFolder As String)
        MyBase.New(port)
        Me.VolumesFolder = volumesFolder
    End Sub

    ''' <summary>The volume files of the folder with their number, size, date and MD5.</summary>
    Public Function Volumes() As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        For Each path In Directory.GetFiles(VolumesFolder).OrderBy(Function(p) p)
            Dim header(34) As Byte
            Using fs = File.OpenRead(path)
                If fs.Read(header, 0, header.Length) < header.Length Then Continue For
            End Using
            If header(0) <> AscW("D"c) OrElse header(1) <> AscW("B"c) Then Continue For
            Using md5 = Security.Cryptography.MD5.Create(), fs = File.OpenRead(path)
                result.Add(New Dictionary(Of String, Object) From {
                    {"FN", IO.Path.GetFileName(path)},
                    {"UN", CStr(header(34) * 256 + header(33))},
                    {"FS", New FileInfo(path).Length},
                    {"DM", File.GetLastWriteTime(path).ToString("s")},
                    {"FH", BitConverter.ToString(md5.ComputeHash(fs)).Replace("-", "").ToLower}})
            End Using
        Next
        Return result
    End Function

    Protected Overrides Sub Handle(request As ReceivedRequest, response As HttpListenerResponse)
        Select Case request.Path
            Case "/api/Values" : Values(response)
            Case "/Client/Balancer" : Balancer(request, response)
            Case "/Client/CheckToDoKSLog"
                Send(response, If(KsLogTaskFrom Is Nothing, "", Newtonsoft.Json.JsonConvert.SerializeObject(New With {.Id = TaskId(_ksLogTaskId), .P1 = KsLogTaskFrom})))
            Case "/Client/CheckToDoUpdReg"
                Send(response, If(RegTaskFileName Is Nothing, "", Newtonsoft.Json.JsonConvert.SerializeObject(New With {.Id = TaskId(_regTaskId), .P1 = RegTaskFileName})))
            Case "/Client/UpdRegFile" : Send(response, RegTaskContent)
            Case "/Client/CloseToDo", "/Client/FailToDo"
                ' Only the task whose id is given (query for CloseToDo, form for FailToDo) is closed.
                Dim id As Integer = CInt(Val(If(request.Query("id"), request.Form()("id"))))
                If id = _ksLogTaskId Then KsLogTaskFrom = Nothing : _ksLogTaskId = 0
                If id = _regTaskId Then RegTaskFileName = Nothing : _regTaskId = 0
                Send(response, "ok")
            Case "/Client/ReportAuth"
                ReportHeaders(response)
                Send(response, "")
            Case "/Client/ClientVersion" : Send(response, ClientVersion().ToString)
            Case "/Client/ClientArchive" : Send(response, ClientArchive())
            Case "/Client/UploadKSLog", "/Client/Report", "/Client/SessionEnd", "/Client/Notification", "/Client/Detail"
                Send(response, "ok")
            Case "/ors" : ReportUpload(request, response)
            Case Else
                If request.Path.Contains("/db/") Then
                    FileServer(request, response)
                Else
                    response.StatusCode = 404
                End If
        End Select
    End Sub

    Private Function TaskId(ByRef id As Integer) As Integer
        If id = 0 Then
            _nextTaskId += 1
            id = _nextTaskId
        End If
        Return id
    End Function

    Private Sub ReportHeaders(response As HttpListenerResponse)
        If AsrUser IsNot Nothing Then response.AddHeader("asru", AsrUser)
        If AsrPassword IsNot Nothing Then response.AddHeader("asrp", AsrPassword)
        response.AddHeader("orsh", Url & "/ors")
        response.AddHeader("orsu", ReportUser)
        response.AddHeader("orsp", ReportPassword)
    End Sub

    ''' <summary>The volume list with the update numbers: updN the newest, annN the oldest (annual) one.</summary>
    Private Sub Values(response As HttpListenerResponse)
        If RefusalText IsNot Nothing Then
            response.AddHeader("errMsg", "1")
            Send(response, RefusalText)
            Return
        End If
        Dim toms = Volumes()
        response.AddHeader("did", DistributorId)
        ReportHeaders(response)
        If AvailableFromDay IsNot Nothing Then
            response.AddHeader("day", AvailableFromDay)
            Send(response, "")
            Return
        End If
        If toms.Count > 0 Then
            Dim numbers = toms.Select(Function(t) CInt(t("UN"))).ToList
            response.AddHeader("updN", CStr(numbers.Max))
            response.AddHeader("annN", CStr(numbers.Min))
            response.AddHeader("dateOfPrice", Date.Parse(toms.Max(Function(t) CStr(t("DM")))).ToString("dd.MM.yyyy"))
        End If
        Send(response, Newtonsoft.Json.JsonConvert.SerializeObject(toms))
    End Sub

    ''' <summary>A file server for the session with credentials of its own; change: another than current.</summary>
    Private Sub Balancer(request As ReceivedRequest, response As HttpListenerResponse)
        Dim current As String = If(request.Query("current"), "")
        Dim candidates = FileServers.Where(Function(f) Not current.Contains($"/{f}/")).ToList
        If request.Query("change") <> "True" AndAlso current <> "" Then candidates = FileServers.Where(Function(f) current.Contains($"/{f}/")).ToList
        If candidates.Count = 0 Then
            Send(response, "")
            Return
        End If
        Dim user As String = "u" & request.Query("client")
        Dim password As String = Nothing
        SyncLock _sessions
            If Not _sessions.TryGetValue(user, password) Then
                password = Guid.NewGuid.ToString("N")
                _sessions(user) = password
            End If
        End SyncLock
        Send(response, Newtonsoft.Json.JsonConvert.SerializeObject(New With {.host = $"{Url}/{candidates(0)}", user, password}))
    End Sub

    ''' <summary>A volume from /{server}/db/{name}, with Basic credentials from the balancer and Range.</summary>
    Private Sub FileServer(request As ReceivedRequest, response As HttpListenerResponse)
        Dim server As String = request.Path.Split("/"c)(1)
        If FailingFileServers.Contains(server) Then
            response.StatusCode = 503
            Return
        End If
        If Not IsAuthorized(request) Then
            response.StatusCode = 401
            Return
        End If
        Dim path As String = IO.Path.Combine(VolumesFolder, IO.Path.GetFileName(Uri.UnescapeDataString(request.Path)))
        If Not File.Exists(path) Then
            response.StatusCode = 404
            Return
        End If
        Dim data As Byte() = File.ReadAllBytes(path)
        Dim from As Long = 0
        Dim range As String = request.Headers("Range")
        If range IsNot Nothing Then
            from = CLng(range.Replace("bytes=", "").TrimEnd("-"c))
            If from >= data.Length Then
                response.StatusCode = 416
                Return
            End If
            response.StatusCode = 206
            response.AddHeader("Content-Range", $"bytes {from}-{data.Length - 1}/{data.Length}")
        End If
        Send(response, data.Skip(CInt(from)).ToArray)
    End Sub

    Private Function IsAuthorized(request As ReceivedRequest) As Boolean
        Dim auth As String = request.Headers("Authorization")
        If auth Is Nothing OrElse Not auth.StartsWith("Basic ") Then Return False
        Dim pair = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split({":"c}, 2)
        Dim password As String = Nothing
        SyncLock _sessions
            Return pair.Length = 2 AndAlso _sessions.TryGetValue(pair(0), password) AndAlso password = pair(1)
        End SyncLock
    End Function

    ''' <summary>The report upload (orsh): Basic credentials orsu/orsp, a zip in the field "file".</summary>
    Private Sub ReportUpload(request As ReceivedRequest, response As HttpListenerResponse)
        Dim expected As String = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(ReportUser & ":" & ReportPassword))
        If request.Headers("Authorization") <> expected Then
            response.StatusCode = 401
            Return
        End If
        Dim parts = request.Parts()
        Using zip = Ionic.Zip.ZipFile.Read(New MemoryStream(parts("file")))
            Send(response, $"Принят отчёт: {String.Join(", ", zip.EntryFileNames)}")
        End Using
    End Sub

    ''' <summary>The version of BranoMex.exe in the client folder.</summary>
    Public Function ClientVersion() As Version
        Dim exe = Directory.GetFiles(ClientFolder, "BranoMex.exe", SearchOption.AllDirectories).First
        Return Reflection.AssemblyName.GetAssemblyName(exe).Version
    End Function

    ''' <summary>The client folder, subfolders included, as a zip.</summary>
    Private Function ClientArchive() As Byte()
        Using zip As New Ionic.Zip.ZipFile, ms As New MemoryStream
            zip.AddDirectory(ClientFolder)
            zip.Save(ms)
            Return ms.ToArray
        End Using
    End Function
End Class
