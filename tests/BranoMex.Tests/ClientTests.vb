Imports System.IO
Imports Xunit

''' <summary>Refusals before any request, and the self-update of the window's start.</summary>
Public Class ClientTests

    ''' <summary>
    ''' Checks that a bad proxy or an incomplete temp-mode config is refused before any HTTP request
    ''' goes out, and that the self-update compares the server's BranoMex.exe with this build and
    ''' unpacks the newer files flat into Temp. Each step edits Config.ini with SetIniValue and then
    ''' calls ConfigRead, so the edit reaches NetSettingsDetect, IsConfigValid and IsNeedUpdClient.
    ''' </summary>
    <Fact>
    Public Sub AnInvalidProxyOrAnIncompleteConfigSendsNoRequest()
        Using env As New TestEnv
            SetIniValue(_pathAppConfig, "proxyMode", "manual")
            SetIniValue(_pathAppConfig, "proxyServer", "proxy.local")
            ConfigRead()
            ' A manual proxy with no port is refused; once ":3128" is added it passes, and the
            ' address gets the http scheme.
            Assert.False(NetSettingsDetect())

            SetIniValue(_pathAppConfig, "proxyServer", "proxy.local:3128")
            SetIniValue(_pathAppConfig, "proxyUser", "user")
            ConfigRead()
            Assert.True(NetSettingsDetect())
            Assert.Equal(New Uri("http://proxy.local:3128"), _proxy.Address)
            Assert.Equal("user", _proxy.Credentials.GetCredential(_proxy.Address, "Basic").UserName)

            SetIniValue(_pathAppConfig, "updateMode", "temp")
            ConfigRead()
            Assert.Contains("pathToTemp", IsConfigValid(False))
            ' Temp mode without pathToTemp is named by IsConfigValid, and the update server has
            ' received nothing at all.
            Assert.Empty(env.Server.Received())
        End Using
    End Sub

    <Fact>
    Public Sub ANewerVersionOnTheServerIsUnpackedFlatIntoTemp()
        Using env As New TestEnv
            Dim client = Path.Combine(env.Folder, "client")
            Directory.CreateDirectory(Path.Combine(client, "bin", "lib"))
            ' The same version as this build: no update.
            File.Copy(GetType(Cross_platform.Setting).Assembly.Location, Path.Combine(client, "bin", "BranoMex.exe"))
            env.Server.ClientFolder = client
            ' The copied assembly has the same version as the running build, so no update is
            ' needed.
            Assert.False(IsNeedUpdClient())

            ' Any assembly of a higher version stands for the new BranoMex.exe.
            File.Copy(GetType(Newtonsoft.Json.JsonConvert).Assembly.Location, Path.Combine(client, "bin", "BranoMex.exe"), True)
            File.WriteAllText(Path.Combine(client, "bin", "lib", "UpApp.exe"), "new helper")
            Assert.True(IsNeedUpdClient())

            UpdateClient()

            Dim temp = Path.Combine(env.Folder, "Temp")
            ' Files from bin and bin\lib end up side by side in Temp, with no subfolders.
            Assert.Equal({"BranoMex.exe", "UpApp.exe"}, env.FilesIn(temp))
            Assert.Empty(Directory.GetDirectories(temp))
            Assert.Equal("new helper", File.ReadAllText(Path.Combine(temp, "UpApp.exe")))
        End Using
    End Sub

End Class
