Imports System.IO
Imports Xunit

''' <summary>Config.ini as the unattended start reads it (job 3: a config refusal).</summary>
Public Class ConfigTests

    <Fact>
    Public Sub DefaultsAreWrittenAndTheFirstMissingSettingIsNamed()
        _appDirectory = Path.Combine(Path.GetTempPath(), "BranoMexTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(_appDirectory)
        ConfigDefaults()
        ConfigRead()

        Assert.Equal("https://solratra.ru", _Settings.URL)
        Assert.True(_Settings.CleanBaseFolder)
        Assert.Equal(20, _Settings.StartHours)
        Assert.Contains("regNumber", IsConfigValid(False))

        SetIniValue(_pathAppConfig, "regNumber", "12345")
        ConfigRead()
        Assert.Contains("pathToBase", IsConfigValid(False))

        ' Defaults never overwrite what is set.
        ConfigDefaults()
        ConfigRead()
        Assert.Equal("12345", _Settings.RegNumber)
    End Sub

End Class
