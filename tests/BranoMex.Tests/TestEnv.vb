Imports System.IO
Imports System.Net.Sockets
Imports ServerStubs

' The module's state is shared, so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A utility folder with Config.ini and srvdata as the start writes them, pointed at the stand-in
''' update server and K-server on free loopback ports.
''' </summary>
Friend Class TestEnv
    Implements IDisposable

    Public ReadOnly Folder As String = NewFolder()
    Public ReadOnly Base As String = Path.Combine(Folder, "Base")
    Public ReadOnly Volumes As String = Path.Combine(Folder, "server")
    Public ReadOnly Server As UpdateServer
    Public ReadOnly KServer As KServer

    Public Sub New()
        Directory.CreateDirectory(Base)
        Directory.CreateDirectory(Volumes)
        Server = New UpdateServer(FreePort(), Volumes)
        KServer = New KServer(FreePort(), "kodeks") With {.SwitchReads = 1}

        _appDirectory = Folder
        _isGUI = False
        _logFile = Path.Combine(Folder, "test.log")
        ConfigDefaults()
        SetIniValue(_pathAppConfig, "URL", Server.Url)
        SetIniValue(_pathAppConfig, "regNumber", "123456")
        SetIniValue(_pathAppConfig, "pathToBase", Base)
        SetIniValue(_pathAppConfig, "kServerURL", KServer.Url)
        ConfigRead()
    End Sub

    Public Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "BranoMexTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Writes a database volume: "DB", the update number at bytes 33-34, then content fixed by name and number.</summary>
    Public Shared Sub Volume(folder As String, name As String, updateNumber As Integer, size As Integer)
        Dim data(size - 1) As Byte
        Call New Random(name.Sum(Function(c) AscW(c)) * 1000 + updateNumber).NextBytes(data)
        data(0) = AscW("D"c) : data(1) = AscW("B"c)
        data(33) = CByte(updateNumber Mod 256) : data(34) = CByte(updateNumber \ 256)
        File.WriteAllBytes(Path.Combine(folder, name), data)
    End Sub

    ''' <summary>The unattended start after the defaults: proxy, configuration check, update.</summary>
    Public Sub RunUnattended(Optional operation As Byte = 0)
        ConfigRead()
        Xunit.Assert.True(NetSettingsDetect())
        Xunit.Assert.Equal("", IsConfigValid(False))
        StartProcess(operation, Nothing).GetAwaiter().GetResult()
    End Sub

    Public Function Log() As String
        Return File.ReadAllText(_logFile)
    End Function

    Public Function FilesIn(folder As String) As String()
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        KServer.Dispose()
    End Sub
End Class
