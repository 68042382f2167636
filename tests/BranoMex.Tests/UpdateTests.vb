Imports System.IO
Imports Xunit

''' <summary>The unattended update (job 1), run as the "start" argument runs it.</summary>
Public Class UpdateTests

    Private Shared Sub ServerSet(env As TestEnv)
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

            env.RunUnattended()

            Assert.Equal({"A.DB", "B.DB", "C.DB", "notes.txt"}, env.FilesIn(env.Base))
            For Each name In {"A.DB", "B.DB", "C.DB"}
                Assert.Equal(File.ReadAllBytes(Path.Combine(env.Volumes, name)), File.ReadAllBytes(Path.Combine(env.Base, name)))
            Next
            Assert.Empty(env.Server.Received().Where(Function(r) r.Path.EndsWith("/db/B.DB")))
            Assert.Equal({3, 2, 0, 1, 3}, env.KServer.History)
            Assert.Contains("Результат: Обновление завершено успешно.", env.Log())
            Dim final = env.Server.Received("/Client/Notification").Last.Form()
            Assert.Equal({"1", "True"}, {final("code"), final("final")})
        End Using
    End Sub

End Class
