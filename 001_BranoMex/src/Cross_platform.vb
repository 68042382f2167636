Imports System.IO

Partial Module Cross_platform
    '#######################Классы, необходимые в обоих проектах###################################################
    Friend _connCtrl As ConnectControl

    Friend _Settings As Setting
    Friend _distrID As String   'номер дистрибьютора
    Friend _strGUID As String   'GUID сессии обновления
    Friend _proxy As Net.WebProxy
    Friend _updNumber As String   'номер обновления
    Friend _annualNumber As String  'номер ЕО

    Friend _resultMsg As String
    Friend _isGUI As Boolean
    Friend _hasError As Boolean
    Friend _notError As Boolean    'переменная в том числе используется в DownloadAsync

    Friend _totalBytes As Long
    Friend _token As System.Threading.CancellationTokenSource
    Friend _thisVersion As Version

    Friend _durationAllDownload As Stopwatch
    Friend _durationFileDownload As Stopwatch

#Region "Обновление баз данных"
    ''' <summary>
    ''' Обновление баз данных
    ''' </summary>
    Public Sub UpdateDB()
        ' This is True only when PathToPK has a Client subfolder. It is sent as netV and enables
        ' the products header and Add_compound.
        Dim debugged As Boolean = False
        Dim UserA As String = ""    'учётные данные АСРП
        Dim PasswordA As String = "" 'учётные данные АСРП
        Dim UserF As String = ""    'учётные данные Рассыльщика
        Dim PasswordF As String = "" 'учётные данные Рассыльщика
        Dim kServerURL As String = ""    'адрес сервера актуализации
        Dim kServerU As String = ""    'учётные данные Сервера актуализации
        Dim kServerP As String = ""    'учётные данные Сервера актуализации

        Dim errMsg As String = ""
        Dim dateOfPrice As String = ""
        Dim extInfo As String = "" 'доп. информация о ежегодном обновлении или какие продукты были документального обновления
        Dim tomList As List(Of Tom)
        Dim jsonTomList As String
        Dim targetFolder As String  'папка, в которую скачиваются тома
        Dim whatIsSetup As Byte
        Dim ExcludeList As List(Of String)
        Dim availableSpace As Boolean = True

        If Not String.IsNullOrWhiteSpace(_Settings.PathToPK) Then
            If IO.Directory.Exists(IO.Path.Combine(_Settings.PathToPK, "Client")) Then
                debugged = True
            End If
        End If

        ToDoKSLog()

        'получаем список томов
        AddToLog($"Запрос обновлений с сервера {_Settings.URL} для рег. № {_Settings.RegNumber}.", True, True, True)
        Using wc As New Net.WebClient With {.Proxy = _proxy, .Encoding = Text.Encoding.UTF8}
            Dim reqparm As New Specialized.NameValueCollection From {
                {"id", _Settings.RegNumber},
                {"netV", debugged},
                {"major", _thisVersion.Major},
                {"minor", _thisVersion.Minor},
                {"build", _thisVersion.Build},
                {"hand", _isGUI},
                {"lnx", False}
        }
            wc.QueryString.Add(reqparm)
            jsonTomList = wc.DownloadString(New Uri($"{_Settings.URL}/api/Values"))
            ' An errMsg header means the server refused. The body then carries the text to show,
            ' not the volume list.
            If Not IsNothing(wc.ResponseHeaders("errMsg")) Then
                Throw New OperationCanceledException(jsonTomList)  'сюда приходит сообщение о том, пора или рано получать обновление
            End If

            'копируем полученные от сервера заголовки
            If Not IsNothing(wc.ResponseHeaders("asru")) Then
                UserA = wc.ResponseHeaders("asru")
            End If
            If Not IsNothing(wc.ResponseHeaders("asrp")) Then
                PasswordA = wc.ResponseHeaders("asrp")
            End If
            If String.IsNullOrWhiteSpace(UserA) OrElse String.IsNullOrWhiteSpace(PasswordA) Then
                AddToLog("ВНИМАНИЕ! Не удалось получить учётные данные АСРП.", True, True, True)
            End If

            If Not IsNothing(wc.ResponseHeaders("orsh")) Then
                kServerURL = wc.ResponseHeaders("orsh")
            End If
            If Not IsNothing(wc.ResponseHeaders("orsu")) Then
                kServerU = wc.ResponseHeaders("orsu")
            End If
            If Not IsNothing(wc.ResponseHeaders("orsp")) Then
                kServerP = wc.ResponseHeaders("orsp")
            End If

            ' The value is reset before reading, so nothing from an earlier run is reused. An
            ' empty distributor ID aborts the run.
            _distrID = String.Empty
            If Not IsNothing(wc.ResponseHeaders("did")) Then
                _distrID = wc.ResponseHeaders("did")
            End If
            If String.IsNullOrWhiteSpace(_distrID) Then
                Throw New OperationCanceledException("Информация о дистрибьюторе не получена, наиболее вероятная причина - на стороне клиента блокируется приём нестандартных http-заголовков.")
            End If

            ' A "day" header ends the run early. The status is still sent with code 0, and neither
            ' the service nor the files are touched.
            If Not IsNothing(wc.ResponseHeaders("day")) Then
                AddToLog("Получение обновлений будет доступно позже.", True, True, True)
                If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then
                    HealthControl(UserA, PasswordA, 0, kServerURL, kServerU, kServerP)
                End If
                _resultMsg = $"Результат: Получение обновлений в автоматическом режиме будет доступно с {wc.ResponseHeaders("day")} числа."
                Exit Sub
            End If

            dateOfPrice = String.Empty
            If Not IsNothing(wc.ResponseHeaders("dateOfPrice")) Then
                dateOfPrice = wc.ResponseHeaders("dateOfPrice")
            End If
            If Not String.IsNullOrWhiteSpace(dateOfPrice) Then
                dateOfPrice = " от " & dateOfPrice
            End If

            _updNumber = String.Empty
            If Not IsNothing(wc.ResponseHeaders("updN")) Then
                _updNumber = wc.ResponseHeaders("updN")
            End If
            If String.IsNullOrWhiteSpace(_updNumber) Then
                Throw New OperationCanceledException($"Не определен текущий № обновления.")
            End If

            _annualNumber = String.Empty
            If Not IsNothing(wc.ResponseHeaders("annN")) Then
                _annualNumber = wc.ResponseHeaders("annN")
            End If
            ' The annual number is required only when annual volumes are skipped, because the skip
            ' below matches on it.
            If String.IsNullOrWhiteSpace(_annualNumber) AndAlso _Settings.IgnoreAnnualUpd Then
                Throw New OperationCanceledException($"Не определен № ежегодного обновления.")
            End If

            extInfo = String.Empty
            If debugged Then
                If Not IsNothing(wc.ResponseHeaders("products")) Then
                    extInfo = wc.ResponseHeaders("products")
                End If
            End If
        End Using

        tomList = DirectCast(JSON_DeserializeToObject(jsonTomList, GetType(List(Of Tom))), List(Of Tom))
        ' An empty or unreadable list aborts the run before any file is touched.
        If IsNothing(tomList) OrElse tomList.Count < 1 Then
            Throw New OperationCanceledException("ВНИМАНИЕ! Не удалось получить от сервера информацию о составе комплекта. " &
                                                 "Обратитесь к Вашему представителю для устранения данной проблемы.")
        Else
            AddToLog($"Получена информация об обновлении № {_updNumber}{dateOfPrice}.", True, True, True)
        End If
        ' Every name from the server is later passed to Path.Combine and then written, deleted or
        ' moved. Rejecting invalid file-name characters (path separators among them), "." and ".."
        ' keeps each volume inside the base or temp folder.
        If tomList.Any(Function(t) Not IsPlainTomFileName(t.FN)) Then
            Throw New OperationCanceledException("ВНИМАНИЕ! Получено недопустимое имя тома в составе комплекта. " &
                                                 "Обратитесь к Вашему представителю для устранения данной проблемы.")
        End If

        If debugged AndAlso Not String.IsNullOrWhiteSpace(_Settings.PathToPK) Then
            Add_compound(extInfo)
        End If

        AddToLog("Анализ томов в папке Base.", True, True, True)
        If _Settings.IgnoreAnnualUpd Then
            ' Skipped annual volumes are marked IsUpdated, which keeps them out of analysis, size
            ' checks and download.
            For Each curTom As Tom In tomList.Where(Function(t) t.UN = _annualNumber)
                curTom.IsUpdated = True
                AddToLog($"{curTom.FN} > пропущен.", True, True, True)
            Next
        End If

        ' Temp mode makes two passes. Volumes already current in Base are settled first, and only
        ' those still outdated are checked against the temp folder.
        If _Settings.IsTemp Then    'первичный проход, поиск неактуальных томов в папке БД чтобы скачать их во временную папку
            targetFolder = _Settings.PathToTemp
            AnalysisDB(tomList.Where(Function(t) Not t.IsUpdated).ToList, _Settings.PathToBase, False, False, False)

            If tomList.Where(Function(t) Not t.IsUpdated).Any Then   'вторично анализируем временную папку
                AddToLog("Следующие действия выполняются с временной папкой.", True, True, True)
                AnalysisDB(tomList.Where(Function(t) Not t.IsUpdated).ToList, _Settings.PathToTemp, True, True, True)

                'удаляем лишние тома из временной папки
                Try
                    ' Any top-level temp file whose name is not in the set is removed. A failure
                    ' is only logged.
                    Dim filesInTemp As String() = Directory.GetFiles(_Settings.PathToTemp, "*.*", SearchOption.TopDirectoryOnly)    'удаляем файлы
                    For Each fileInTemp In filesInTemp
                        Dim fn As String = New IO.FileInfo(fileInTemp).Name
                        If Not tomList.Where(Function(t) t.FN = fn).Any Then
                            File.Delete(fileInTemp) 'удаляем файлы, которые не входят в комплект выпуска
                        End If
                    Next
                Catch ex As Exception
                    AddToLog(ex.Message, True, True, True)
                End Try
            End If
        Else                        'если баз данных нет, то без первичного прохода качаем в папку БД
            targetFolder = _Settings.PathToBase
            AnalysisDB(tomList.Where(Function(t) Not t.IsUpdated).ToList, _Settings.PathToBase, False, True, False)
        End If

        ' Codes used below: 0 means nothing to download, 2 a download failed, 4 success (shown as
        ' 1), 5 the move failed, 6 not enough disk space.
        whatIsSetup = 0 'пока пустая ошибка
        ExcludeList = New List(Of String)
        ' Despite its name, ExcludeList holds the files to delete. These are all top-level files
        ' in Base except SERVICE.XML, names from GetExcludeList and files of the set. Names are
        ' upper-cased before comparing.
        If _Settings.CleanBaseFolder Then   'готовим список рабочей папки на зачистку
            Dim ExcludeListTemp As List(Of String) = GetExcludeList()
            Dim filesInBase As String() = Directory.GetFiles(_Settings.PathToBase, "*.*", SearchOption.TopDirectoryOnly)    'добавили файлы для удаления
            For Each fileInBase In filesInBase
                Dim fn As String = New IO.FileInfo(fileInBase).Name.ToUpper
                If fn <> "SERVICE.XML" AndAlso
                  Not ExcludeListTemp.Exists(Function(item) item = fn) AndAlso
                  Not IsFileInComplect(tomList, fn) Then
                    ExcludeList.Add(fileInBase)
                End If
            Next
        Else
            AddToLog($"Внимание! Удаление лишних файлов в папке Base отключено.", True, True, True)
        End If

        If tomList.Where(Function(t) Not t.IsUpdated).Any Then
            'перед началом, проверяем доступное на диске место
            Dim oldTomSizeSumm As Long = 0
            ' Only in direct mode are files removed before downloading: old volumes with
            ' CurrentSize 0 and, if cleanup is on, the files in ExcludeList. In temp mode nothing
            ' is freed first, so the sum stays 0.
            If Not _Settings.IsTemp Then
                For Each curTom In tomList.Where(Function(t) Not t.IsUpdated AndAlso t.CurrentSize = 0)
                    Dim fullPath As String = IO.Path.Combine(_Settings.PathToBase, curTom.FN)
                    If File.Exists(fullPath) Then
                        oldTomSizeSumm += New IO.FileInfo(fullPath).Length
                    End If
                Next
                If _Settings.CleanBaseFolder Then
                    For Each fn In ExcludeList
                        oldTomSizeSumm += New IO.FileInfo(fn).Length
                    Next
                End If
            End If

            _totalBytes = 0
            ' Only the missing remainder of each volume is counted. For example, FS 500 MB with
            ' CurrentSize 200 MB adds 300 MB.
            For Each curTom As Tom In tomList.Where(Function(t) Not t.IsUpdated)
                _totalBytes += (CDbl(curTom.FS) - curTom.CurrentSize)
            Next
            Try
                ' The space check is made only for local paths. If it fails, the error is logged
                ' and the download goes ahead.
                If IsLocalPath(targetFolder) Then
                    Dim cInfo = New IO.DriveInfo(targetFolder)
                    ' Free space plus space freed by deletions must cover the download. For
                    ' example, 1,000 MB free + 300 MB freed - 1,500 MB needed = -200, so 200 MB is
                    ' reported as missing and code 6 is set.
                    If cInfo.AvailableFreeSpace + oldTomSizeSumm - _totalBytes < 0 Then
                        AddToLog($"ВНИМАНИЕ! На диске {cInfo.Name} свободно {cInfo.AvailableFreeSpace \ 1024:N0} КБ. " &
                                 $"Будет освобождено после удаления старых файлов {oldTomSizeSumm \ 1024:N0} КБ. " &
                                 $"Требуется дополнительно {(_totalBytes - cInfo.AvailableFreeSpace - oldTomSizeSumm) \ 1024:N0} КБ.", True, True, True)
                        _hasError = True
                        whatIsSetup = 6
                    End If
                End If
            Catch ex As Exception
                AddToLog($"ВНИМАНИЕ! Не удалось определить свободное место на диске. {ex.Message}", True, True, True)
            End Try

            If Not _hasError Then
                Dim sessionGuid As Guid = Guid.NewGuid()
                _strGUID = sessionGuid.ToString

                If Not GetFileServer(False, False) Then
                    Throw New OperationCanceledException($"В данный момент отсутствуют серверы, с которых можно скачать обновление.")
                End If

                If Not _Settings.IsTemp Then
                    KodeksStop_withTryCatch()   'необходимо остановить систему, иначе под Windows не можем удалить старые файлы томов БД
                    ' These volumes are deleted before the download. Attributes are reset so
                    ' read-only files can go, and a failed reset is ignored. A failed delete
                    ' aborts the whole run.
                    For Each curTom As Tom In tomList.Where(Function(t) Not t.IsUpdated AndAlso t.CurrentSize = 0)
                        Dim fullPath As String = IO.Path.Combine(_Settings.PathToBase, curTom.FN)
                        If File.Exists(fullPath) Then
                            Try
                                File.SetAttributes(fullPath, FileAttributes.Normal)
                            Catch ex As Exception
                            End Try
                            Try
                                File.Delete(fullPath)   'необходимо удалить старый том, потому что адаптивная загрузка удаляет область,
                            Catch ex As Exception '      остающуюся после старого, более длинного файла
                                Throw New OperationCanceledException($"Не удалось удалить старый том БД, возможно, требуется завершить работу системы Кодекс/Техэксперт. {ex.Message}")
                            End Try
                        End If
                    Next
                    If _Settings.CleanBaseFolder Then
                        DelOldBase(ExcludeList)
                    End If
                End If

                _durationAllDownload.Reset()
                For Each curTom As Tom In tomList.Where(Function(t) Not t.IsUpdated)
                    _token.Token.ThrowIfCancellationRequested()
                    _connCtrl = New ConnectControl() 'в предыдущей сессии с сервера могла прийти команда закрыть все соединения (например, списали лимит)
                    ' This flag is reset for each volume. The balancer is asked again only when it
                    ' is still True after Download.
                    _notError = True
                    _durationFileDownload.Reset()
                    Download(curTom, IO.Path.Combine(targetFolder, curTom.FN), True)
                    If _notError Then
                        Try
                            If Not GetFileServer(True, False) Then
                                AddToLog("Результат запроса к балансировщику нагрузки вернулся пустым (информация не получена).", True, True, True)
                            End If
                        Catch ex As Exception
                            AddToLog($"Запрос к балансировщику нагрузки завершился ошибкой. {ex.Message}", True, True, True)
                        End Try
                    End If
                Next
            End If

            ' The closing request is sent whenever downloading was needed, even when the space
            ' check stopped it.
            SessionEnd(_Settings.URL)    'закрывающий запрос

            If _hasError Then
                ' Code 6 is kept so the result names the lack of space rather than a generic
                ' download failure.
                If Not whatIsSetup = 6 Then
                    whatIsSetup = 2
                End If
            Else
                whatIsSetup = 4
            End If
            SendNotify(whatIsSetup, "", False)
        End If

        'обновление из временной папки
        If tomList.Where(Function(t) t.IsTemp).Any Then
            ' After any error the volumes already downloaded stay in the temp folder, and Base is
            ' left unchanged.
            If _hasError Then
                AddToLog("ВНИМАНИЕ! Перемещение новых томов в рабочую папку не будет выполнено до тех пор, пока не будут скачаны все необходимые тома.", True, True, True)
            Else
                KodeksStop_withTryCatch()
                If _Settings.CleanBaseFolder Then
                    DelOldBase(ExcludeList)
                End If
                AddToLog("Перемещение новых томов в рабочую папку.", True, True, True)
                GUIUpdate(New ProgressData() With {.ProgressState = "Перемещение новых томов в рабочую папку"})
                Try
                    For Each curTom As Tom In tomList.Where(Function(t) t.IsTemp)
                        ' File.Move fails when the target exists, so the old volume is deleted
                        ' first. File.Delete does not fail when the file is absent.
                        File.Delete(IO.Path.Combine(_Settings.PathToBase, curTom.FN))
                        File.Move(IO.Path.Combine(_Settings.PathToTemp, curTom.FN), IO.Path.Combine(_Settings.PathToBase, curTom.FN))
                        AddToLog(curTom.FN & " > перемещён.", True, True, True)
                        ' A cancellation here is caught by the Catch below, so it reports code 5
                        ' and can leave some volumes already moved.
                        _token.Token.ThrowIfCancellationRequested()
                    Next
                    whatIsSetup = 4
                Catch ex As Exception
                    AddToLog("ВНИМАНИЕ! Не удалось переместить новые тома в рабочую папку. " & ex.Message, True, True, True)
                    whatIsSetup = 5
                    SendNotify(whatIsSetup, "", False)
                End Try
            End If
        End If

        ' The service is stopped again before the cache is cleared, because the temp move path may
        ' not have stopped it yet.
        If whatIsSetup = 4 Then
            KodeksStop_withTryCatch()
            ClearOperUpdCache()
        End If

        ' Registration runs only when all volumes were already current or the update succeeded.
        If whatIsSetup = 0 OrElse whatIsSetup = 4 Then
            ToDoUpdReg()
        End If

        ' The service is started on every path that reaches here, including after errors.
        KodeksStart_withTryCatch()

        Dim hcMsg As String = ""  'сообщение от сервера актуализации
        If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then 'сначала проверяем, не переданы ли через железку коннект к серверу актуализации
            ' This gives a short pause after the start before the status is reported.
            Sleep(3)
            hcMsg = HealthControl(UserA, PasswordA, whatIsSetup, kServerURL, kServerU, kServerP)
        End If

        ' Code 4 is reported as 1 from here on.
        If whatIsSetup = 4 Then whatIsSetup = 1

        Select Case whatIsSetup
            Case 0  '"Все тома актуальны, обновление не требуется."
                _resultMsg = "Результат: Все тома актуальны, обновление не требуется."
            Case 1
                _resultMsg = "Результат: Обновление завершено успешно."
            Case 2
                _resultMsg = "Результат: Не удалось скачать все необходимые тома! Обратитесь к Вашему представителю для устранения данной проблемы."
            Case 5
                _resultMsg = "Результат: Не удалось переместить новые тома в рабочую папку!"
            Case 6
                _resultMsg = "Результат: Недостаточно места для обновления баз данных!"
        End Select
        SendNotify(whatIsSetup, hcMsg, True)
        SendDetail()
    End Sub

    ''' <summary>
    ''' Accepts only a bare, non-empty file name with no invalid characters that is not "." or "..".
    ''' </summary>
    Private Function IsPlainTomFileName(name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return False
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return name <> "." AndAlso name <> ".."
    End Function
#End Region

End Module
