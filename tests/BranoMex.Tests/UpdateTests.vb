Imports System.IO
Imports Xunit

''' <summary>The unattended update, run as the "start" argument runs it.</summary>
Public Class UpdateTests

    ''' <summary>
    ''' Runs the unattended update from start to end through TestEnv.RunUnattended against the local
    ''' update server and K-server, then checks Base, the temp folder, the log and the server's
    ''' requests. ServerSet is used by every test: it puts A.DB, B.DB and C.DB, all with update
    ''' number 528, on the server. Each test then seeds Base with outdated, current, partial,
    ''' damaged or missing copies. The cases cover direct and temp download, resuming with Range,
    ''' changing file servers, refusals, the integrity check run with operation 2, and skipping
    ''' annual volumes.
    ''' </summary>
    Private Shared Sub ServerSet(env As TestEnv)
        ' Volume writes 528 as bytes 16 and 2 at offsets 33 and 34 (2 × 256 + 16). The content is
        ' seeded from the name and the number, so each server volume differs from the others.
        TestEnv.Volume(env.Volumes, "A.DB", 528, 150000)
        TestEnv.Volume(env.Volumes, "B.DB", 528, 70000)
        TestEnv.Volume(env.Volumes, "C.DB", 528, 90000)
    End Sub

    <Fact>
    Public Sub DirectModeReplacesTheSetInBaseWithTheKServerInMaintenance()
        Using env As New TestEnv
            ServerSet(env)
            TestEnv.Volume(env.Base, "A.DB", 500, 120000)     ' outdated
            TestEnv.Volume(env.Base, "B.DB", 528, 70000)      ' current
            TestEnv.Volume(env.Base, "Z.DB", 400, 1000)       ' a volume of no set
            File.WriteAllText(Path.Combine(env.Base, "notes.txt"), "no volume")
            Dim pk = Path.Combine(env.Folder, "PK")
            Dim operup = Path.Combine(pk, "Operup")
            Directory.CreateDirectory(operup)
            ' The operative update in Operup is expected to be cleared by the run.
            File.WriteAllText(Path.Combine(operup, "0001.ud6"), "operative update")
            SetIniValue(_pathAppConfig, "pathToPK", pk)
            SetIniValue(_pathAppConfig, "pathToOperup", operup)
            ' The server also hands out a registration task and a log task. These two account for
            ' the two CloseToDo requests checked below.
            env.Server.RegTaskFileName = "654321.reg"
            env.Server.RegTaskContent = Text.Encoding.UTF8.GetBytes("new registration")
            Directory.CreateDirectory(Path.Combine(pk, "logs"))
            File.WriteAllText(Path.Combine(pk, "logs", "kserver.log"), "log")
            env.Server.KsLogTaskFrom = Date.Now.AddDays(-2).ToString("s")

            env.RunUnattended()

            ' Z.DB, which belongs to no set, is removed, while notes.txt, which is not a volume,
            ' stays.
            Assert.Equal({"A.DB", "B.DB", "C.DB", "notes.txt"}, env.FilesIn(env.Base))
            For Each name In {"A.DB", "B.DB", "C.DB"}
                Assert.Equal(File.ReadAllBytes(Path.Combine(env.Volumes, name)), File.ReadAllBytes(Path.Combine(env.Base, name)))
            Next
            ' B.DB already carries 528, so it is never requested.
            Assert.Empty(env.Server.Received().Where(Function(r) r.Path.EndsWith("/db/B.DB")))
            ' The K-server is stopped for the replacement and started again, giving the same
            ' history as the check button.
            Assert.Equal({3, 2, 0, 1, 3}, env.KServer.History)
            Assert.Empty(Directory.GetFiles(operup))
            Assert.Equal("new registration", File.ReadAllText(Path.Combine(pk, "654321.reg")))
            Assert.Equal(2, env.Server.Received("/Client/CloseToDo").Count)
            Assert.Contains("Результат: Обновление завершено успешно.", env.Log())
            Dim final = env.Server.Received("/Client/Notification").Last.Form()
            ' The last notification must carry code "1" and final "True".
            Assert.Equal({"1", "True"}, {final("code"), final("final")})
        End Using
    End Sub

    <Fact>
    Public Sub TempModeDownloadsIntoTheTempFolderThenMovesToBase()
        Using env As New TestEnv
            ServerSet(env)
            Dim temp = Path.Combine(env.Folder, "temp")
            Directory.CreateDirectory(temp)
            ' old.tmp is not of the set, and temp still ends empty.
            File.WriteAllText(Path.Combine(temp, "old.tmp"), "not of the set")
            TestEnv.Volume(env.Base, "A.DB", 500, 120000)
            SetIniValue(_pathAppConfig, "updateMode", "temp")
            SetIniValue(_pathAppConfig, "pathToTemp", temp)

            env.RunUnattended()

            ' B.DB and C.DB, absent from Base, are fetched as well, and all three leave temp for
            ' Base.
            Assert.Equal({"A.DB", "B.DB", "C.DB"}, env.FilesIn(env.Base))
            Assert.Empty(env.FilesIn(temp))
            Assert.Equal(File.ReadAllBytes(Path.Combine(env.Volumes, "A.DB")), File.ReadAllBytes(Path.Combine(env.Base, "A.DB")))
            Assert.Contains("C.DB > перемещён.", env.Log())
            Assert.Contains("Результат: Обновление завершено успешно.", env.Log())
        End Using
    End Sub

    <Fact>
    Public Sub APartialVolumeIsResumedWithARangeRequest()
        Using env As New TestEnv
            ServerSet(env)
            Dim full = File.ReadAllBytes(Path.Combine(env.Volumes, "C.DB"))
            ' Base holds the first 40000 bytes of the 90000-byte C.DB. So exactly one request is
            ' sent, with Range "bytes=40000-", and the joined file equals the server copy.
            File.WriteAllBytes(Path.Combine(env.Base, "C.DB"), full.Take(40000).ToArray)

            env.RunUnattended()

            Dim requests = env.Server.Received().Where(Function(r) r.Path.EndsWith("/db/C.DB")).ToList
            Assert.Equal("bytes=40000-", Assert.Single(requests).Headers("Range"))
            Assert.Equal(full, File.ReadAllBytes(Path.Combine(env.Base, "C.DB")))
            Assert.Contains("C.DB > загружен новый (докачано", env.Log())
        End Using
    End Sub

    <Fact>
    Public Sub AFileServerThatIsUnavailableIsChangedForAnother()
        Using env As New TestEnv
            ServerSet(env)
            env.Server.FailingFileServers.Add("fs1")

            env.RunUnattended()

            Assert.Equal({"A.DB", "B.DB", "C.DB"}, env.FilesIn(env.Base))
            Assert.Contains("пробуем подключиться к другому", env.Log())
            ' The first whole-file request goes to fs1 and fails. Every later one without Range
            ' must go to fs2.
            Assert.All(env.Server.Received().Where(Function(r) r.Path.Contains("/db/") AndAlso r.Headers("Range") Is Nothing).Skip(1),
                       Sub(r) Assert.StartsWith("/fs2/", r.Path))
            Assert.Contains("Результат: Обновление завершено успешно.", env.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ARefusalOrADayAnswerLeavesBaseUntouched()
        Using env As New TestEnv
            ServerSet(env)
            TestEnv.Volume(env.Base, "A.DB", 500, 120000)
            Dim before = File.ReadAllBytes(Path.Combine(env.Base, "A.DB"))
            ' A refusal text is written to the log and the run stops before any download.
            env.Server.RefusalText = "Обновление для вашего комплекта пока не готово."

            env.RunUnattended()

            Assert.Contains("Обновление для вашего комплекта пока не готово.", env.Log())
            env.Server.RefusalText = Nothing
            ' A day answer of "25" is reported in the result line instead of an update.
            env.Server.AvailableFromDay = "25"

            env.RunUnattended()

            Assert.Contains("Результат: Получение обновлений в автоматическом режиме будет доступно с 25 числа.", env.Log())
            Assert.Equal({"A.DB"}, env.FilesIn(env.Base))
            Assert.Equal(before, File.ReadAllBytes(Path.Combine(env.Base, "A.DB")))
            ' Neither run reaches the balancer, and the K-server history holds only its starting
            ' 3.
            Assert.Empty(env.Server.Received("/Client/Balancer"))
            Assert.Equal({3}, env.KServer.History)
        End Using
    End Sub

    <Fact>
    Public Sub TheIntegrityCheckWarnsOfADamagedVolumeOnly()
        Using env As New TestEnv
            ServerSet(env)
            For Each name In {"A.DB", "B.DB", "C.DB"}
                File.Copy(Path.Combine(env.Volumes, name), Path.Combine(env.Base, name))
            Next
            Dim damaged = File.ReadAllBytes(Path.Combine(env.Base, "B.DB"))
            ' Flipping all bits of byte 5000 keeps the size and the header (bytes 0-1 and 33-34),
            ' so only the content check catches it.
            damaged(5000) = CByte(damaged(5000) Xor &HFF)
            File.WriteAllBytes(Path.Combine(env.Base, "B.DB"), damaged)

            env.RunUnattended(2)

            Assert.Contains("A.DB > соответствует эталону.", env.Log())
            Assert.Contains("B.DB > содержимое не соответствует эталону!", env.Log())
            Assert.Contains("C.DB > соответствует эталону.", env.Log())
            ' A damaged volume alone turns the result into a warning.
            Assert.Contains("Результат: В ходе проверки возникли предупреждения, см. подробности!", env.Log())
        End Using
    End Sub

    <Fact>
    Public Sub TheIntegrityCheckWarnsOfAVolumeMissingFromBase()
        Using env As New TestEnv
            ServerSet(env)
            For Each name In {"A.DB", "B.DB"}
                File.Copy(Path.Combine(env.Volumes, name), Path.Combine(env.Base, name))
            Next

            env.RunUnattended(2)

            ' A volume on the server but not in Base is also a warning.
            Assert.Contains("C.DB > отсутствует в папке с базами данных!", env.Log())
            Assert.Contains("Результат: В ходе проверки возникли предупреждения, см. подробности!", env.Log())
        End Using
    End Sub

    <Fact>
    Public Sub AnnualVolumesAreSkippedWhenSoConfigured()
        Using env As New TestEnv
            ServerSet(env)
            TestEnv.Volume(env.Volumes, "Y.DB", 500, 30000)   ' annual: the oldest number of the set
            TestEnv.Volume(env.Base, "Y.DB", 400, 20000)
            ' With ignoreAnnualUpd "Yes", Y.DB is neither requested nor replaced. It keeps number
            ' 400, stored by Volume as bytes 144 and 1 and read back by GetUpdateNumber.
            SetIniValue(_pathAppConfig, "ignoreAnnualUpd", "Yes")

            env.RunUnattended()

            Assert.Contains("Y.DB > пропущен.", env.Log())
            Assert.Empty(env.Server.Received().Where(Function(r) r.Path.EndsWith("/db/Y.DB")))
            Assert.Equal("400", GetUpdateNumber(Path.Combine(env.Base, "Y.DB")))
            ' The other volumes are still brought to the server set.
            Assert.Equal({"A.DB", "B.DB", "C.DB", "Y.DB"}, env.FilesIn(env.Base))
        End Using
    End Sub

End Class
