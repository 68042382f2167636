Imports System.IO
Imports Xunit

''' <summary>The K-server: its log task, the health report of a second copy and the "Проверить" button.</summary>
Public Class KServerTests

    ''' <summary>
    ''' Tests the K-server features. The first is the log task, which zips the PK log files changed
    ''' since the server's date and uploads them. The second is the health report a second copy
    ''' sends to /ors, and the third is signing in, reading the state and stopping and starting the
    ''' K-server. ZipEntries reads a zip held in memory and returns its entry names sorted, so the
    ''' assertions can compare with a fixed order. Each test checks what TestEnv's local servers
    ''' received or recorded.
    ''' </summary>
    Private Shared Function ZipEntries(data As Byte()) As String()
        Using zip = Ionic.Zip.ZipFile.Read(New MemoryStream(data))
            Return zip.EntryFileNames.OrderBy(Function(n) n).ToArray
        End Using
    End Function

    <Fact>
    Public Sub TheLogTaskUploadsTheLogsChangedSinceItsDateOrFails()
        Using env As New TestEnv
            Dim pk = Path.Combine(env.Folder, "PK")
            Directory.CreateDirectory(Path.Combine(pk, "logs", "web"))
            File.WriteAllText(Path.Combine(pk, "logs", "old.log"), "old")
            ' Ten days old, which is before the two-day task date, so old.log is left out of the
            ' zip.
            File.SetLastWriteTime(Path.Combine(pk, "logs", "old.log"), Date.Now.AddDays(-10))
            File.WriteAllText(Path.Combine(pk, "logs", "new.log"), "new")
            File.WriteAllText(Path.Combine(pk, "logs", "web", "access.log"), "new")
            SetIniValue(_pathAppConfig, "pathToPK", pk)
            ConfigRead()
            env.Server.KsLogTaskFrom = Date.Now.AddDays(-2).ToString("s")

            ToDoKSLog()

            Dim upload = Assert.Single(env.Server.Received("/Client/UploadKSLog")).Parts()
            ' The subfolder is its own "web/" entry, and nested files keep their relative path
            ' with forward slashes.
            Assert.Equal({"new.log", "web/", "web/access.log"}, ZipEntries(upload("file")))
            ' A successful upload is followed by exactly one CloseToDo.
            Assert.Single(env.Server.Received("/Client/CloseToDo"))

            Directory.Delete(Path.Combine(pk, "logs"), True)
            env.Server.KsLogTaskFrom = Date.Now.AddDays(-2).ToString("s")

            ToDoKSLog()

            ' With the logs folder gone, the task fails through FailToDo with a message that names
            ' the folder. The upload count stays at the single earlier one.
            Assert.Contains("папка logs", Assert.Single(env.Server.Received("/Client/FailToDo")).Form()("msg"))
            Assert.Single(env.Server.Received("/Client/UploadKSLog"))
        End Using
    End Sub

    <Fact>
    Public Sub ASecondCopySendsTheHealthReportAtMostFiveTimesADay()
        Using env As New TestEnv
            ' The second copy's own sequence: the log task, the report values, the report.
            ToDoKSLog()
            Dim asru = "", asrp = "", orsh = "", orsu = "", orsp = ""
            ' GetReportAuth fills the five ByRef strings that HealthControl then takes.
            GetReportAuth(asru, asrp, orsh, orsu, orsp)
            Dim answer = HealthControl(asru, asrp, 0, orsh, orsu, orsp)

            Dim report = Assert.Single(env.Server.Received("/ors")).Parts()
            Assert.Equal({"pkstate.json", "sysinfo.html", "sysinfo.xml"}, ZipEntries(report("file")))
            ' The answer lists the three files in the order the server accepted them, not in the
            ' sorted order of the zip.
            Assert.Equal("Принят отчёт: pkstate.json, sysinfo.xml, sysinfo.html", answer)
            Using zip = Ionic.Zip.ZipFile.Read(New MemoryStream(report("file"))), xml As New MemoryStream
                zip("sysinfo.xml").Extract(xml)
                ' The report's sysinfo.xml carries the state read from TestEnv's K-server.
                Assert.Contains("<state>3</state>", Text.Encoding.UTF8.GetString(xml.ToArray))
            End Using

            For i = 2 To 6
                HealthControl(asru, asrp, 0, orsh, orsu, orsp)
            Next
            ' Six calls in all, but only five reports reach /ors.
            Assert.Equal(5, env.Server.Received("/ors").Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheCheckButtonSignsInReadsTheStateAndSwitchesIt()
        Using env As New TestEnv
            Dim pk = Path.Combine(env.Folder, "PK")
            Directory.CreateDirectory(pk)
            ' With a wrong password, sign-in answers "-1" and the stop is not sent ("err").
            File.WriteAllText(Path.Combine(pk, "monitor.ini"), "password = wrong" & vbCrLf)
            SetIniValue(_pathAppConfig, "pathToPK", pk)
            ConfigRead()

            SetKServerPass()
            Assert.Equal("-1", KServerAuth(_Settings.KServerURL))
            Assert.Equal("err", KServerStop(_Settings.KServerURL))

            File.WriteAllText(Path.Combine(pk, "monitor.ini"), "password = kodeks" & vbCrLf)
            ' SetKServerPass is called again, so the rewritten password is read.
            SetKServerPass()
            Assert.NotEqual("-1", KServerAuth(_Settings.KServerURL))
            Assert.Equal("3", KServerGetState(_Settings.KServerURL))
            Assert.Equal("sent", KServerStop(_Settings.KServerURL))
            Assert.Equal("0", KServerGetState(_Settings.KServerURL))
            Assert.Equal("sent", KServerStart(_Settings.KServerURL))
            Assert.Equal("3", KServerGetState(_Settings.KServerURL))
            ' History has five entries against three state reads. The 2 and the 1 between the
            ' reads were never returned by KServerGetState.
            Assert.Equal({3, 2, 0, 1, 3}, env.KServer.History)
        End Using
    End Sub

End Class
