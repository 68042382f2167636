Imports System.IO
Imports Xunit

''' <summary>Config.ini as the unattended start reads it, and its refusal.</summary>
Public Class ConfigTests

    ''' <summary>
    ''' Tests Config.ini handling. ConfigDefaults fills only the keys that are unset, and ConfigRead
    ''' loads them into _Settings. IsConfigValid names the first required key that is missing, a
    ''' property change is saved through ConfigWrite, and LoopProtection limits the unattended
    ''' starts in a day. Most tests first point _appDirectory at a fresh folder, which is where
    ''' ConfigRead finds Config.ini. The expert-mode helpers that read monitor.ini and .reg file
    ''' names are checked alongside.
    ''' </summary>
    <Fact>
    Public Sub DefaultsAreWrittenAndTheFirstMissingSettingIsNamed()
        _appDirectory = TestEnv.NewFolder()
        ' Saved as Notepad saves it: no line break after the last line.
        File.WriteAllText(Path.Combine(_appDirectory, "Config.ini"), "URL = https://updates.test")
        ConfigDefaults()
        ConfigRead()

        Assert.Equal("https://updates.test", _Settings.URL)
        Assert.True(_Settings.CleanBaseFolder)
        Assert.Equal(20, _Settings.StartHours)
        ' regNumber is the first key reported. Once it is set to 12345, pathToBase becomes the
        ' first.
        Assert.Contains("regNumber", IsConfigValid(False))

        SetIniValue(_pathAppConfig, "regNumber", "12345")
        ConfigRead()
        Assert.Contains("pathToBase", IsConfigValid(False))

        ' Defaults never overwrite what is set.
        ConfigDefaults()
        ConfigRead()
        Assert.Equal("12345", _Settings.RegNumber)
    End Sub

    <Fact>
    Public Sub WhatTheWindowChangesIsStoredWhereTheUnattendedStartReadsIt()
        _appDirectory = TestEnv.NewFolder()
        ConfigDefaults()
        ConfigRead()
        ' Each property change is written at once, so the ConfigRead below reads back what the
        ' window set.
        AddHandler _Settings.PropertyChanged, Sub() ConfigWrite()

        _Settings.IsTemp = True
        _Settings.StopAllServers = True
        _Settings.StartHours = 6
        ConfigRead()

        ' updateMode is stored in Config.ini but startHours in srvdata, and both come back through
        ' ConfigRead.
        Assert.Equal("temp", GetIniValue(_pathAppConfig, "updateMode"))
        Assert.True(_Settings.IsTemp AndAlso _Settings.StopAllServers)
        Assert.Equal("6", GetIniValue(_pathSrvData, "startHours"))
        Assert.Equal(6, _Settings.StartHours)
    End Sub

    <Fact>
    Public Sub ExpertModeFindsTheNumberAndTheKServerOfThePK()
        Dim pk = TestEnv.NewFolder()
        Assert.Equal("", GetKServerURL(pk))
        File.WriteAllText(Path.Combine(pk, "monitor.ini"), "[server]" & vbCrLf & "port=8090" & vbCrLf)

        ' Only the port is taken from monitor.ini, and the address is always loopback over http.
        Assert.Equal("http://127.0.0.1:8090", GetKServerURL(pk))
        ' The digits after the underscore are kept with their leading zero, and a name without
        ' them gives "".
        Assert.Equal("012345", GetRegNumber("kodeks_012345.reg"))
        Assert.Equal("", GetRegNumber("licence.reg"))
    End Sub

    <Fact>
    Public Sub UnattendedStartsPastTheDailyLimitAreStopped()
        _appDirectory = TestEnv.NewFolder()
        ConfigDefaults()
        ' With _isGUI False the starts count as unattended, so the daily limit applies.
        _isGUI = False

        For i = 1 To 20
            LoopProtection()
        Next
        ' Twenty starts pass and the twenty-first throws.
        Assert.Throws(Of OperationCanceledException)(Sub() LoopProtection())

        ' A new day counts from the start.
        SetIniValue(_pathSrvData, "useDate", CStr(Date.Now.Date.AddDays(-1)))
        LoopProtection()
        ' Once useDate is set to yesterday, this start resets the counter and records 1.
        Assert.Equal("1", GetIniValue(_pathSrvData, "useCount"))
    End Sub

End Class
