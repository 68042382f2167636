' Updates local database volume files from an update server and holds the shared state for that
' run. StartProcess resets the module-level fields and then runs UpdateDB or CheckDB on a worker
' thread. UpdateDB asks the server for the volume list and session headers, compares the volumes
' with Base or a temp folder, and checks disk space. It then gets a file server from the balancer,
' downloads the stale volumes, moves them into place, and reports the outcome. ConfigDefaults must
' run before ConfigRead, because ConfigRead needs the two INI-style file paths it sets, and
' UpdateDB reads _Settings without null checks.
Imports System.IO
Imports Newtonsoft.Json

Partial Module Cross_platform
    '#######################Классы, необходимые в обоих проектах###################################################
    Friend _connCtrl As ConnectControl

    ''' <summary>
    ''' Replaced as a whole by each ConfigRead call, and SearchInRegedit writes PathToPK and
    ''' RegNumber into it, so code that holds an older instance will not see later reads.
    ''' </summary>
    Friend _Settings As Setting
    ''' <summary>
    ''' Filled from the "did" response header in UpdateDB; an empty value stops the run, and
    ''' HealthControl copies it into the report.
    ''' </summary>
    Friend _distrID As String   'номер дистрибьютора
    ''' <summary>
    ''' A new value is made only when UpdateDB reaches the download phase. It is sent as "client" to
    ''' the balancer and to the SessionEnd, Notification and Detail posts so the server can link
    ''' those requests.
    ''' </summary>
    Friend _strGUID As String   'GUID сессии обновления
    ''' <summary>
    ''' Set by NetSettingsDetect and assigned to every WebClient here; Nothing means the requests go
    ''' out with no proxy.
    ''' </summary>
    Friend _proxy As Net.WebProxy
    ''' <summary>
    ''' Taken from the "updN" header; a missing value stops UpdateDB before any volume is checked.
    ''' </summary>
    Friend _updNumber As String   'номер обновления
    ''' <summary>
    ''' Taken from the "annN" header; when IgnoreAnnualUpd is on, volumes whose UN equals this value
    ''' are marked up to date and skipped.
    ''' </summary>
    Friend _annualNumber As String  'номер ЕО

    ''' <summary>
    ''' Final one-line result. StartProcess clears it before the run and logs it after the worker
    ''' ends, even if an exception was thrown after it was set.
    ''' </summary>
    Friend _resultMsg As String
    ''' <summary>
    ''' Sent to the server as "hand" and used by LoopProtection, which neither counts nor limits
    ''' launches made with a window.
    ''' </summary>
    Friend _isGUI As Boolean
    ''' <summary>
    ''' Once set, it stays set for the rest of the run. It stops the download loop when space is
    ''' short and it blocks the move from the temp folder.
    ''' </summary>
    Friend _hasError As Boolean
    ''' <summary>
    ''' Reset to True before each volume; if it is still True after Download returns, UpdateDB asks
    ''' the balancer for a server again with afterFile set.
    ''' </summary>
    Friend _notError As Boolean    'переменная в том числе используется в DownloadAsync

    ''' <summary>
    ''' Bytes still to fetch, summed as FS minus CurrentSize for each volume not yet updated; for
    ''' example FS 1000 and CurrentSize 400 add 600.
    ''' </summary>
    Friend _totalBytes As Long
    ''' <summary>
    ''' A new source is made by each StartProcess call; UpdateDB checks it before each volume
    ''' download and after each move out of the temp folder.
    ''' </summary>
    Friend _token As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' Read once from the running assembly; UpdateDB sends its parts as major, minor and build, and
    ''' IsNeedUpdClient compares the server's version with it.
    ''' </summary>
    Friend _thisVersion As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version

    ''' <summary>
    ''' Both stopwatches are created in StartProcess; UpdateDB resets the whole-download one before
    ''' the loop and the per-file one before each volume.
    ''' </summary>
    Friend _durationAllDownload As Stopwatch
    Friend _durationFileDownload As Stopwatch

#Region "Обновление баз данных"
    ''' <summary>
    ''' Обновление баз данных
    ''' </summary>
    Public Sub UpdateDB()
        ' True only when PathToPK is set and has a Client subfolder; it is sent as "netV" and
        ' decides whether the "products" header is kept and written out by Add_compound.
        Dim isNetVersion As Boolean = False
        Dim asrpUser As String = ""    'учётные данные АСРП
        Dim asrpPassword As String = "" 'учётные данные АСРП
        Dim UserF As String = ""    'учётные данные Рассыльщика
        Dim PasswordF As String = "" 'учётные данные Рассыльщика
        Dim orsHost As String = ""    'адрес сервера актуализации
        Dim orsUser As String = ""    'учётные данные Сервера актуализации
        Dim orsPassword As String = ""    'учётные данные Сервера актуализации

        Dim errMsg As String = ""
        Dim dateOfPrice As String = ""
        Dim extInfo As String = "" 'доп. информация о ежегодном обновлении или какие продукты были документального обновления
        Dim tomList As List(Of Tom)
        Dim jsonTomList As String
        Dim targetFolder As String  'папка, в которую скачиваются тома
        ' Result code used through the rest of the method: 0 means nothing was fetched or moved, 2
        ' a download error, 4 success (later shown as 1), 5 a failed move from temp, 6 too little
        ' disk space.
        Dim whatIsSetup As Byte
        Dim ExcludeList As List(Of String)
        Dim availableSpace As Boolean = True

        If Not String.IsNullOrWhiteSpace(_Settings.PathToPK) Then
            If IO.Directory.Exists(IO.Path.Combine(_Settings.PathToPK, "Client")) Then
                isNetVersion = True
            End If
        End If

        ToDoKSLog()

        'получаем список томов
        AddToLog($"Запрос обновлений с сервера {_Settings.URL} для рег. № {_Settings.RegNumber}.", True, True, True)
        ' Boolean and version values in this collection are sent as their string forms, so "netV"
        ' goes as True or False and "build" as a plain number.
        Using wc As New Net.WebClient With {.Proxy = _proxy, .Encoding = Text.Encoding.UTF8}
            Dim reqparm As New Specialized.NameValueCollection From {
                {"id", _Settings.RegNumber},
                {"netV", isNetVersion},
                {"major", _thisVersion.Major},
                {"minor", _thisVersion.Minor},
                {"build", _thisVersion.Build},
                {"hand", _isGUI},
                {"lnx", False}
        }
            wc.QueryString.Add(reqparm)
            jsonTomList = wc.DownloadString(New Uri($"{_Settings.URL}/api/Values"))
            ' Any "errMsg" header, whatever its value, means the body is a server message and not
            ' the JSON list. It is thrown as OperationCanceledException so that StartProcess logs
            ' only that text.
            If Not IsNothing(wc.ResponseHeaders("errMsg")) Then
                Throw New OperationCanceledException(jsonTomList)  'сюда приходит сообщение о том, пора или рано получать обновление
            End If

            'копируем полученные от сервера заголовки
            If Not IsNothing(wc.ResponseHeaders("asru")) Then
                asrpUser = wc.ResponseHeaders("asru")
            End If
            If Not IsNothing(wc.ResponseHeaders("asrp")) Then
                asrpPassword = wc.ResponseHeaders("asrp")
            End If
            ' Missing ASRP credentials are only logged; HealthControl later skips that upload
            ' unless both values are non-empty.
            If String.IsNullOrWhiteSpace(asrpUser) OrElse String.IsNullOrWhiteSpace(asrpPassword) Then
                AddToLog("ВНИМАНИЕ! Не удалось получить учётные данные АСРП.", True, True, True)
            End If

            ' The orsh, orsu and orsp values stay empty when their headers are absent;
            ' HealthControl uploads to that host only when orsh is non-empty.
            If Not IsNothing(wc.ResponseHeaders("orsh")) Then
                orsHost = wc.ResponseHeaders("orsh")
            End If
            If Not IsNothing(wc.ResponseHeaders("orsu")) Then
                orsUser = wc.ResponseHeaders("orsu")
            End If
            If Not IsNothing(wc.ResponseHeaders("orsp")) Then
                orsPassword = wc.ResponseHeaders("orsp")
            End If

            _distrID = String.Empty
            If Not IsNothing(wc.ResponseHeaders("did")) Then
                _distrID = wc.ResponseHeaders("did")
            End If
            ' The run cannot go on without a distributor id, so it stops here with an explanatory
            ' message and not with a later null failure.
            If String.IsNullOrWhiteSpace(_distrID) Then
                Throw New OperationCanceledException("Информация о дистрибьюторе не получена, наиболее вероятная причина - на стороне клиента блокируется приём нестандартных http-заголовков.")
            End If

            ' A "day" header means it is too early to update. An optional health report with code
            ' 0 is sent, the result message names the day, and the method returns. No notify or
            ' detail post is made, and the WebClient is still disposed by the Using block.
            If Not IsNothing(wc.ResponseHeaders("day")) Then
                AddToLog("Получение обновлений будет доступно позже.", True, True, True)
                If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then
                    HealthControl(asrpUser, asrpPassword, 0, orsHost, orsUser, orsPassword)
                End If
                _resultMsg = $"Результат: Получение обновлений в автоматическом режиме будет доступно с {wc.ResponseHeaders("day")} числа."
                Exit Sub
            End If

            dateOfPrice = String.Empty
            If Not IsNothing(wc.ResponseHeaders("dateOfPrice")) Then
                dateOfPrice = wc.ResponseHeaders("dateOfPrice")
            End If
            ' The " от " prefix is added only when a date came back, so the later log line reads
            ' either "№ N" or "№ N от date".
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
            ' The annual number is needed only when IgnoreAnnualUpd is on, because it is the value
            ' used below to pick the volumes to skip; otherwise an empty value is accepted.
            If String.IsNullOrWhiteSpace(_annualNumber) AndAlso _Settings.IgnoreAnnualUpd Then
                Throw New OperationCanceledException($"Не определен № ежегодного обновления.")
            End If

            extInfo = String.Empty
            If isNetVersion Then
                If Not IsNothing(wc.ResponseHeaders("products")) Then
                    extInfo = wc.ResponseHeaders("products")
                End If
            End If
        End Using

        ' JSON_DeserializeToObject returns Nothing on any parse failure, so a malformed body ends
        ' up in the same branch as an empty list.
        tomList = DirectCast(JSON_DeserializeToObject(jsonTomList, GetType(List(Of Tom))), List(Of Tom))
        If IsNothing(tomList) OrElse tomList.Count < 1 Then
            Throw New OperationCanceledException("ВНИМАНИЕ! Не удалось получить от сервера информацию о составе комплекта. " &
                                                 "Обратитесь к Вашему представителю для устранения данной проблемы.")
        Else
            AddToLog($"Получена информация об обновлении № {_updNumber}{dateOfPrice}.", True, True, True)
        End If
        ' Each FN is later combined with the Base and temp paths and used in deletes and moves.
        ' Any name with an invalid file-name character, such as a path separator, or equal to "."
        ' or "..", stops the run before any file is touched.
        If tomList.Any(Function(t) Not IsPlainTomFileName(t.FN)) Then
            Throw New OperationCanceledException("ВНИМАНИЕ! Получено недопустимое имя тома в составе комплекта. " &
                                                 "Обратитесь к Вашему представителю для устранения данной проблемы.")
        End If

        ' Only the network variant gets the "products" list written under its Client folder;
        ' failures there are logged by Add_compound and do not stop the update.
        If isNetVersion AndAlso Not String.IsNullOrWhiteSpace(_Settings.PathToPK) Then
            Add_compound(extInfo)
        End If

        AddToLog("Анализ томов в папке Base.", True, True, True)
        ' Marking these volumes updated removes them from every later "Not t.IsUpdated" filter:
        ' analysis, space check, deletion and download.
        If _Settings.IgnoreAnnualUpd Then
            For Each curTom As Tom In tomList.Where(Function(t) t.UN = _annualNumber)
                curTom.IsUpdated = True
                AddToLog($"{curTom.FN} > пропущен.", True, True, True)
            Next
        End If

        ' In temp mode Base is analysed first with all three flags off. Only the volumes that pass
        ' still not updated are analysed again in the temp folder, with all flags on. Downloads go
        ' to the temp folder and Base is untouched until the move stage.
        If _Settings.IsTemp Then    'первичный проход, поиск неактуальных томов в папке БД чтобы скачать их во временную папку
            targetFolder = _Settings.PathToTemp
            AnalysisDB(tomList.Where(Function(t) Not t.IsUpdated).ToList, _Settings.PathToBase, False, False, False)

            If tomList.Where(Function(t) Not t.IsUpdated).Any Then   'вторично анализируем временную папку
                AddToLog("Следующие действия выполняются с временной папкой.", True, True, True)
                AnalysisDB(tomList.Where(Function(t) Not t.IsUpdated).ToList, _Settings.PathToTemp, True, True, True)

                'удаляем лишние тома из временной папки
                Try
                    ' Only top-level files are removed. The comparison with FN is case-sensitive,
                    ' so a file whose name differs only in case from a volume is deleted. Errors
                    ' are logged and the run continues.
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
            ' Without the temp mode, downloads go straight into Base after a single analysis pass.
            targetFolder = _Settings.PathToBase
            AnalysisDB(tomList.Where(Function(t) Not t.IsUpdated).ToList, _Settings.PathToBase, False, True, False)
        End If

        ' Stays 0 when no volume needs downloading and nothing is moved, which later yields the
        ' "all volumes current" message.
        whatIsSetup = 0 'пока пустая ошибка
        ExcludeList = New List(Of String)
        ' ExcludeList collects files to delete, despite its name. A Base file goes on it unless it
        ' is SERVICE.XML, is a non-volume file from GetExcludeList, or matches a volume name. All
        ' three tests compare upper-case names, so "a.db" matches a volume named "A.DB".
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

        ' Space check, download and notifications happen only when at least one volume still needs
        ' fetching.
        If tomList.Where(Function(t) Not t.IsUpdated).Any Then
            'перед началом, проверяем доступное на диске место
            Dim oldTomSizeSumm As Long = 0
            ' In direct mode, old volumes with CurrentSize 0 and the cleanup list are deleted
            ' before downloading, so their sizes count as freed space. In temp mode nothing in
            ' Base is removed first, so the freed amount stays 0.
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

            ' Recomputed here, not carried over: for example two volumes with FS 500 and 300, one
            ' of them with CurrentSize 100, give 700.
            _totalBytes = 0
            For Each curTom As Tom In tomList.Where(Function(t) Not t.IsUpdated)
                _totalBytes += (CDbl(curTom.FS) - curTom.CurrentSize)
            Next
            Try
                ' Only local drives are checked; UNC paths, network drives and any path that
                ' IsLocalPath cannot resolve skip the check, and the download goes ahead.
                If IsLocalPath(targetFolder) Then
                    Dim cInfo = New IO.DriveInfo(targetFolder)
                    ' Example: 1,000,000 bytes free, 200,000 freed and 1,500,000 needed gives
                    ' -300,000, so the log asks for about 292 KB more (300,000 \ 1024) and code 6
                    ' is set.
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

            ' After a space failure nothing is downloaded, but SessionEnd and the code 6
            ' notification below still run.
            If Not _hasError Then
                Dim sessionGuid As Guid = Guid.NewGuid()
                _strGUID = sessionGuid.ToString

                ' The first balancer call must return a server, otherwise there is nowhere to
                ' download from. Its network or parse exceptions are not caught here and end the
                ' run through StartProcess.
                If Not GetFileServer(False, False) Then
                    Throw New OperationCanceledException($"В данный момент отсутствуют серверы, с которых можно скачать обновление.")
                End If

                If Not _Settings.IsTemp Then
                    KodeksStop_withTryCatch()   'необходимо остановить систему, иначе под Windows не можем удалить старые файлы томов БД
                    ' Only volumes with CurrentSize 0 are deleted. Volumes with existing bytes
                    ' stay, because those bytes were subtracted from the amount still to fetch.
                    For Each curTom As Tom In tomList.Where(Function(t) Not t.IsUpdated AndAlso t.CurrentSize = 0)
                        Dim fullPath As String = IO.Path.Combine(_Settings.PathToBase, curTom.FN)
                        If File.Exists(fullPath) Then
                            Try
                                ' The attribute reset is best-effort; a read-only flag would
                                ' otherwise make the delete below fail.
                                File.SetAttributes(fullPath, FileAttributes.Normal)
                            Catch ex As Exception
                            End Try
                            Try
                                File.Delete(fullPath)   'необходимо удалить старый том, потому что адаптивная загрузка удаляет область,
                            Catch ex As Exception '      остающуюся после старого, более длинного файла
                                ' A volume that cannot be deleted stops the whole run, because the
                                ' old file would otherwise be overwritten in place.
                                Throw New OperationCanceledException($"Не удалось удалить старый том БД, возможно, требуется завершить работу системы Кодекс/Техэксперт. {ex.Message}")
                            End Try
                        End If
                    Next
                    If _Settings.CleanBaseFolder Then
                        ' In direct mode the extra Base files are removed before downloading; in
                        ' temp mode the same list is removed only at the move stage.
                        DelOldBase(ExcludeList)
                    End If
                End If

                _durationAllDownload.Reset()
                For Each curTom As Tom In tomList.Where(Function(t) Not t.IsUpdated)
                    ' Cancellation is checked before each volume, so a volume already being
                    ' downloaded is finished or stopped only by Download itself.
                    _token.Token.ThrowIfCancellationRequested()
                    _connCtrl = New ConnectControl() 'в предыдущей сессии с сервера могла прийти команда закрыть все соединения (например, списали лимит)
                    _notError = True
                    _durationFileDownload.Reset()
                    Download(curTom, IO.Path.Combine(targetFolder, curTom.FN), True)
                    ' After a successful volume the balancer is asked again with afterFile set.
                    ' Failures and empty answers are only logged, so the next volume uses the
                    ' server already in _URIBase.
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

            ' The session is closed whenever the download block was entered, including after the
            ' space check failed and nothing was fetched.
            SessionEnd(_Settings.URL)    'закрывающий запрос

            ' Any error keeps code 6 if it was set by the space check and otherwise becomes 2; no
            ' error gives 4. The result is sent as a non-final notification.
            If _hasError Then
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
            ' Any earlier error, including lack of space, blocks the whole move, so Base never
            ' gets only some of the new volumes.
            If _hasError Then
                AddToLog("ВНИМАНИЕ! Перемещение новых томов в рабочую папку не будет выполнено до тех пор, пока не будут скачаны все необходимые тома.", True, True, True)
            Else
                KodeksStop_withTryCatch()
                ' The Base cleanup list is applied here in temp mode, after the servers were
                ' stopped and only when all downloads succeeded.
                If _Settings.CleanBaseFolder Then
                    DelOldBase(ExcludeList)
                End If
                AddToLog("Перемещение новых томов в рабочую папку.", True, True, True)
                GUIUpdate(New ProgressData() With {.ProgressState = "Перемещение новых томов в рабочую папку"})
                Try
                    For Each curTom As Tom In tomList.Where(Function(t) t.IsTemp)
                        ' File.Delete does not fail when the target is missing, so new volumes are
                        ' moved in as well. The first failed move ends the loop, leaving the
                        ' volumes before it in Base and the rest in temp.
                        File.Delete(IO.Path.Combine(_Settings.PathToBase, curTom.FN))
                        File.Move(IO.Path.Combine(_Settings.PathToTemp, curTom.FN), IO.Path.Combine(_Settings.PathToBase, curTom.FN))
                        AddToLog(curTom.FN & " > перемещён.", True, True, True)
                        ' A cancellation raised here is caught by the handler below and reported
                        ' as a failed move with code 5.
                        _token.Token.ThrowIfCancellationRequested()
                    Next
                    whatIsSetup = 4
                Catch ex As Exception
                    AddToLog("ВНИМАНИЕ! Не удалось переместить новые тома в рабочую папку. " & ex.Message, True, True, True)
                    ' The failure is notified at once as non-final; the final notification with
                    ' the same code is sent near the end of the method.
                    whatIsSetup = 5
                    SendNotify(whatIsSetup, "", False)
                End Try
            End If
        End If

        ' After a successful install the servers are stopped again and the operational update
        ' volumes are removed, so no old *.ud6 files remain beside the new database.
        If whatIsSetup = 4 Then
            KodeksStop_withTryCatch()
            ClearOperUpdCache()
        End If

        ' The registration task is checked only when nothing was needed or everything succeeded,
        ' and skipped after codes 2, 5 and 6.
        If whatIsSetup = 0 OrElse whatIsSetup = 4 Then
            ToDoUpdReg()
        End If

        ' The servers are restarted on every path that reaches this point, including failed
        ' downloads and failed moves.
        KodeksStart_withTryCatch()

        Dim hcMsg As String = ""  'сообщение от сервера актуализации
        ' The health report is sent only when a server URL is configured. It still gets the raw
        ' code, so success goes out as 4, and its reply becomes the message of the final
        ' notification.
        If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then 'сначала проверяем, не переданы ли через железку коннект к серверу актуализации
            Sleep(3)
            hcMsg = HealthControl(asrpUser, asrpPassword, whatIsSetup, orsHost, orsUser, orsPassword)
        End If

        ' Code 4 was used for the intermediate notifications; the final message and notification
        ' use 1 for success.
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
        ' The final notification is followed by the full detail log collected by AddToLog during
        ' this run.
        SendNotify(whatIsSetup, hcMsg, True)
        SendDetail()
    End Sub

    ''' <summary>
    ''' Examples: "A.DB" passes; "sub\A.DB" fails on the separator, and ".." fails the last check;
    ''' null or blank names fail at once.
    ''' </summary>
    Private Function IsPlainTomFileName(name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return False
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return name <> "." AndAlso name <> ".."
    End Function
#End Region

#Region "Настройки"
    Friend _defaultCulture As Globalization.CultureInfo
    ''' <summary>
    ''' AddToLog writes to this file only when the path is non-empty.
    ''' </summary>
    Friend _logFile As String
    Friend _isTimer As Boolean
    ''' <summary>
    ''' Set by ConfigDefaults; ConfigRead, ConfigWrite and the srvdata counters depend on these two
    ''' paths being set first.
    ''' </summary>
    Friend _pathAppConfig As String
    Friend _pathSrvData As String

    ''' <summary>
    ''' Не больше стольких запусков без окна в день, чтобы зациклившийся планировщик не нагружал сервер.
    ''' </summary>
    Private Const MaxStartsPerDay As Integer = 20
    ''' <summary>
    ''' Не больше стольких отчётов о состоянии системы в день.
    ''' </summary>
    Private Const MaxReportsPerDay As Integer = 5

    ''' <summary>
    ''' Настройки из Config.ini и srvdata; окно привязывает к ним свои поля.
    ''' </summary>
    Friend Class Setting
        Implements ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Raised by SetValue with the property name, so a window bound to these properties
        ''' refreshes only the field that changed.
        ''' </summary>
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Backing store for every property, keyed by property name; a key is present only after
        ''' its setter has run once.
        ''' </summary>
        Private ReadOnly _values As New Dictionary(Of String, Object)

        ''' <summary>
        ''' A missing key returns the type's default: Nothing for strings, False for Booleans, 0 for
        ''' integers. DirectCast does not fail, because each key is written only through its own
        ''' typed property.
        ''' </summary>
        Private Function GetValue(Of T)(name As String) As T
            Dim value As Object = Nothing
            If _values.TryGetValue(name, value) Then Return DirectCast(value, T)
            Return Nothing
        End Function

        ''' <summary>
        ''' Object.Equals accepts Nothing on either side. A repeated value raises no event, while
        ''' the first assignment of a key always does, even when it is Nothing.
        ''' </summary>
        Private Sub SetValue(name As String, value As Object)
            Dim old As Object = Nothing
            If _values.TryGetValue(name, old) AndAlso Equals(old, value) Then Return
            _values(name) = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
        End Sub

        ''' <summary>
        ''' Every property below follows this pattern; NameOf keeps the dictionary key and the
        ''' event's property name equal to the property's own name.
        ''' </summary>
        Public Property ProxyMode As String
            Get
                Return GetValue(Of String)(NameOf(ProxyMode))
            End Get
            Set(value As String)
                SetValue(NameOf(ProxyMode), value)
            End Set
        End Property

        Public Property ProxyServer As String
            Get
                Return GetValue(Of String)(NameOf(ProxyServer))
            End Get
            Set(value As String)
                SetValue(NameOf(ProxyServer), value)
            End Set
        End Property

        Public Property ProxyUser As String
            Get
                Return GetValue(Of String)(NameOf(ProxyUser))
            End Get
            Set(value As String)
                SetValue(NameOf(ProxyUser), value)
            End Set
        End Property

        Public Property ProxyPassword As String
            Get
                Return GetValue(Of String)(NameOf(ProxyPassword))
            End Get
            Set(value As String)
                SetValue(NameOf(ProxyPassword), value)
            End Set
        End Property

        Public Property URL As String
            Get
                Return GetValue(Of String)(NameOf(URL))
            End Get
            Set(value As String)
                SetValue(NameOf(URL), value)
            End Set
        End Property

        Public Property PathToPK As String
            Get
                Return GetValue(Of String)(NameOf(PathToPK))
            End Get
            Set(value As String)
                SetValue(NameOf(PathToPK), value)
            End Set
        End Property

        Public Property PathToBase As String
            Get
                Return GetValue(Of String)(NameOf(PathToBase))
            End Get
            Set(value As String)
                SetValue(NameOf(PathToBase), value)
            End Set
        End Property

        Public Property PathToOperup As String
            Get
                Return GetValue(Of String)(NameOf(PathToOperup))
            End Get
            Set(value As String)
                SetValue(NameOf(PathToOperup), value)
            End Set
        End Property

        Public Property RegNumber As String
            Get
                Return GetValue(Of String)(NameOf(RegNumber))
            End Get
            Set(value As String)
                SetValue(NameOf(RegNumber), value)
            End Set
        End Property

        Public Property KServerURL As String
            Get
                Return GetValue(Of String)(NameOf(KServerURL))
            End Get
            Set(value As String)
                SetValue(NameOf(KServerURL), value)
            End Set
        End Property

        ''' <summary>
        ''' updateMode = temp: тома скачиваются во временную папку и затем переносятся в Base.
        ''' </summary>
        Public Property IsTemp As Boolean
            Get
                Return GetValue(Of Boolean)(NameOf(IsTemp))
            End Get
            Set(value As Boolean)
                SetValue(NameOf(IsTemp), value)
            End Set
        End Property

        Public Property PathToTemp As String
            Get
                Return GetValue(Of String)(NameOf(PathToTemp))
            End Get
            Set(value As String)
                SetValue(NameOf(PathToTemp), value)
            End Set
        End Property

        Public Property IgnoreAnnualUpd As Boolean
            Get
                Return GetValue(Of Boolean)(NameOf(IgnoreAnnualUpd))
            End Get
            Set(value As Boolean)
                SetValue(NameOf(IgnoreAnnualUpd), value)
            End Set
        End Property

        Public Property CleanBaseFolder As Boolean
            Get
                Return GetValue(Of Boolean)(NameOf(CleanBaseFolder))
            End Get
            Set(value As Boolean)
                SetValue(NameOf(CleanBaseFolder), value)
            End Set
        End Property

        Public Property StopAllServers As Boolean
            Get
                Return GetValue(Of Boolean)(NameOf(StopAllServers))
            End Get
            Set(value As Boolean)
                SetValue(NameOf(StopAllServers), value)
            End Set
        End Property

        Public Property StartHours As Integer
            Get
                Return GetValue(Of Integer)(NameOf(StartHours))
            End Get
            Set(value As Integer)
                SetValue(NameOf(StartHours), value)
            End Set
        End Property

        Public Property StartMinutes As Integer
            Get
                Return GetValue(Of Integer)(NameOf(StartMinutes))
            End Get
            Set(value As Integer)
                SetValue(NameOf(StartMinutes), value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Состояние процесса для окна: строка состояния, прогресс файла, скорость, остаток и строка лога.
    ''' </summary>
    Friend Class ProgressData
        ''' <summary>
        ''' Each report fills only the fields it needs: AddToLog sends only LogLine, and UpdateDB's
        ''' move stage sends only ProgressState.
        ''' </summary>
        Public Property ProgressState As String
        Public Property ProgressAmount As Integer
        Public Property ProgressFileName As String
        Public Property Speed As Decimal
        Public Property ResidueBytes As Long
        Public Property ResidueTime As String
        Public Property LogLine As String
    End Class

    ''' <summary>
    ''' Создаёт Config.ini и srvdata при отсутствии и дописывает в них недостающие ключи со значениями по умолчанию.
    ''' </summary>
    Friend Sub ConfigDefaults()
        ' Config.ini and srvdata live in the application folder; existing values are never
        ' overwritten, only missing keys are appended, so repeated calls change nothing.
        _pathAppConfig = Path.Combine(_appDirectory, "Config.ini")
        ' The stream from File.Create is disposed at once so that IniAdd can open the new empty
        ' file.
        If Not File.Exists(_pathAppConfig) Then File.Create(_pathAppConfig).Dispose()
        IniAdd(_pathAppConfig, "proxyMode", "auto", "Настройки подключения: proxyMode = auto (использовать системные настройки) | proxyMode = manual (использовать прокси-сервер указанный в поле proxyServer).")
        IniAdd(_pathAppConfig, "proxyServer", "", "Адрес прокси-сервера: proxyServer = <host:port> (используется, только если proxyMode = manual).")
        IniAdd(_pathAppConfig, "proxyUser", "", "Пользователь прокси-сервера.")
        IniAdd(_pathAppConfig, "proxyPassword", "", "Пароль к прокси-серверу.")
        IniAdd(_pathAppConfig, "URL", "https://solratra.ru", "Сервер обновлений.")
        IniAdd(_pathAppConfig, "pathToPK", "", "Путь к программному комплексу Кодекс/Техэксперт.")
        IniAdd(_pathAppConfig, "pathToBase", "", "Путь к базам данных (папка Base).")
        IniAdd(_pathAppConfig, "pathToOperup", "", "Путь к томам оперативных обновлений *.ud6 (папка Operup).")
        IniAdd(_pathAppConfig, "regNumber", "", "Регистрационный номер обновляемого комплекта.")
        IniAdd(_pathAppConfig, "kServerURL", "", "Веб-адрес обновляемого Кодекс-Сервера.")
        IniAdd(_pathAppConfig, "updateMode", "direct", "Режим обновления БД: updateMode = temp (обновление через временную папку) | updateMode = direct (обновление напрямую в папку Base).")
        IniAdd(_pathAppConfig, "pathToTemp", "", "Путь к временной папке.")
        IniAdd(_pathAppConfig, "ignoreAnnualUpd", "No", "Игнорировать скачивание и проверку томов обновляемых раз в год (Yes | No).")
        IniAdd(_pathAppConfig, "cleanBaseFolder", "Yes", "Удалять лишние файлы в папке Base (Yes | No).")
        IniAdd(_pathAppConfig, "stopAllServers", "No", "Переводить в режим тех. обслуживания все запущенные Кодекс-Серверы (Yes | No).")

        ' проверяем в каталоге приложения наличие файла srvdata
        _pathSrvData = Path.Combine(_appDirectory, "srvdata")
        If Not File.Exists(_pathSrvData) Then File.Create(_pathSrvData).Dispose()
        ' The counters used by LoopProtection and HealthControl start at 0, with useDate stored in
        ' the same string form that CountToday compares against.
        IniAdd(_pathSrvData, "startHours", CStr(20), "")
        IniAdd(_pathSrvData, "startMinutes", CStr(0), "")
        IniAdd(_pathSrvData, "useDate", CStr(Date.Now.Date), "")
        IniAdd(_pathSrvData, "useCount", CStr(0), "")
        IniAdd(_pathSrvData, "siDate", "", "")
        IniAdd(_pathSrvData, "siCount", CStr(0), "")
    End Sub

    ''' <summary>
    ''' Номер строки "key = value" в файле или -1; строки комментариев (; и #) не учитываются.
    ''' </summary>
    Private Function IniFindLine(lines As IList(Of String), key As String) As Integer
        ' Lines are trimmed, and comment lines or lines without "=" are skipped. The key before
        ' the first "=" is compared case-insensitively, so "  URL = x" matches "url", and the
        ' first match wins.
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim
            If line.StartsWith(";") OrElse line.StartsWith("#") OrElse Not line.Contains("=") Then Continue For
            If String.Equals(line.Substring(0, line.IndexOf("="c)).Trim, key, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Добавляет "key = value" с комментарием, только если ключа в файле ещё нет.
    ''' </summary>
    Friend Sub IniAdd(iniFile As String, key As String, value As String, comment As String)
        Dim text As String = File.ReadAllText(iniFile)
        ' All three line-break styles are split so a file saved with any of them is searched line
        ' by line.
        If IniFindLine(text.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None), key) >= 0 Then Return
        Dim lines As New List(Of String)
        ' A last line without a line break (as Notepad saves it) is ended first.
        If text.Length > 0 AndAlso Not text.EndsWith(vbLf) Then lines.Add("")
        If Not String.IsNullOrWhiteSpace(comment) Then lines.Add("; " & comment)
        lines.Add($"{key} = {value}")
        File.AppendAllLines(iniFile, lines, System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Returns "" both for a missing file and for a missing key, so callers cannot tell the two
    ''' cases apart.
    ''' </summary>
    Friend Function GetIniValue(iniFile As String, key As String) As String
        If Not File.Exists(iniFile) Then Return ""
        Dim lines As String() = File.ReadAllLines(iniFile)
        Dim index As Integer = IniFindLine(lines, key)
        If index < 0 Then Return ""
        ' Everything after the first "=" is the value, so "proxyServer = host:8080" gives
        ' "host:8080" and values may themselves contain "=".
        Return lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim
    End Function

    ''' <summary>
    ''' Заменяет значение ключа или дописывает ключ в конец файла.
    ''' </summary>
    Friend Sub SetIniValue(iniFile As String, key As String, value As String)
        ' The whole file is read and rewritten in UTF-8 with comments and order kept; only the
        ' first line with the key is replaced. A missing file throws here.
        Dim lines As New List(Of String)(File.ReadAllLines(iniFile))
        Dim index As Integer = IniFindLine(lines, key)
        If index < 0 Then
            lines.Add($"{key} = {value}")
        Else
            lines(index) = $"{key} = {value}"
        End If
        File.WriteAllLines(iniFile, lines, System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Only "Yes" in any letter case counts as true; blank, "1" or "true" all give False.
    ''' </summary>
    Private Function IsYes(value As String) As Boolean
        Return String.Equals(value, "Yes", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function YesNo(value As Boolean) As String
        Return If(value, "Yes", "No")
    End Function

    ''' <summary>
    ''' Читает Config.ini и srvdata в _Settings.
    ''' </summary>
    Friend Sub ConfigRead()
        ' Only "temp" selects the temp mode and anything else means direct. Val reads leading
        ' digits, so "20x" gives 20, and a non-numeric value gives 0.
        _Settings = New Setting With {
            .ProxyMode = GetIniValue(_pathAppConfig, "proxyMode"),
            .ProxyServer = GetIniValue(_pathAppConfig, "proxyServer"),
            .ProxyUser = GetIniValue(_pathAppConfig, "proxyUser"),
            .ProxyPassword = GetIniValue(_pathAppConfig, "proxyPassword"),
            .URL = GetIniValue(_pathAppConfig, "URL"),
            .PathToPK = GetIniValue(_pathAppConfig, "pathToPK"),
            .PathToBase = GetIniValue(_pathAppConfig, "pathToBase"),
            .PathToOperup = GetIniValue(_pathAppConfig, "pathToOperup"),
            .RegNumber = GetIniValue(_pathAppConfig, "regNumber"),
            .KServerURL = GetIniValue(_pathAppConfig, "kServerURL"),
            .IsTemp = String.Equals(GetIniValue(_pathAppConfig, "updateMode"), "temp", StringComparison.OrdinalIgnoreCase),
            .PathToTemp = GetIniValue(_pathAppConfig, "pathToTemp"),
            .IgnoreAnnualUpd = IsYes(GetIniValue(_pathAppConfig, "ignoreAnnualUpd")),
            .CleanBaseFolder = IsYes(GetIniValue(_pathAppConfig, "cleanBaseFolder")),
            .StopAllServers = IsYes(GetIniValue(_pathAppConfig, "stopAllServers")),
            .StartHours = CInt(Val(GetIniValue(_pathSrvData, "startHours"))),
            .StartMinutes = CInt(Val(GetIniValue(_pathSrvData, "startMinutes")))
        }
    End Sub

    ''' <summary>
    ''' Записывает _Settings обратно в Config.ini и srvdata (время ежедневного запуска).
    ''' </summary>
    Friend Sub ConfigWrite()
        ' Writes back the same keys ConfigRead reads, with the same textual forms
        ' ("temp"/"direct", "Yes"/"No"), so a read followed by a write keeps the meaning of every
        ' value.
        SetIniValue(_pathAppConfig, "proxyMode", _Settings.ProxyMode)
        SetIniValue(_pathAppConfig, "proxyServer", _Settings.ProxyServer)
        SetIniValue(_pathAppConfig, "proxyUser", _Settings.ProxyUser)
        SetIniValue(_pathAppConfig, "proxyPassword", _Settings.ProxyPassword)
        SetIniValue(_pathAppConfig, "URL", _Settings.URL)
        SetIniValue(_pathAppConfig, "pathToPK", _Settings.PathToPK)
        SetIniValue(_pathAppConfig, "pathToBase", _Settings.PathToBase)
        SetIniValue(_pathAppConfig, "pathToOperup", _Settings.PathToOperup)
        SetIniValue(_pathAppConfig, "regNumber", _Settings.RegNumber)
        SetIniValue(_pathAppConfig, "kServerURL", _Settings.KServerURL)
        SetIniValue(_pathAppConfig, "updateMode", If(_Settings.IsTemp, "temp", "direct"))
        SetIniValue(_pathAppConfig, "pathToTemp", _Settings.PathToTemp)
        SetIniValue(_pathAppConfig, "ignoreAnnualUpd", YesNo(_Settings.IgnoreAnnualUpd))
        SetIniValue(_pathAppConfig, "cleanBaseFolder", YesNo(_Settings.CleanBaseFolder))
        SetIniValue(_pathAppConfig, "stopAllServers", YesNo(_Settings.StopAllServers))
        SetIniValue(_pathSrvData, "startHours", CStr(_Settings.StartHours))
        SetIniValue(_pathSrvData, "startMinutes", CStr(_Settings.StartMinutes))
    End Sub

    ''' <summary>
    ''' Сегодняшнее значение счётчика srvdata (dateKey - день счёта, countKey - счёт); 0 в новый день.
    ''' </summary>
    Private Function CountToday(dateKey As String, countKey As String) As Integer
        ' The stored day is compared with today's date as a string. If they differ the count
        ' restarts: useDate yesterday with useCount 7 gives 0 today.
        If GetIniValue(_pathSrvData, dateKey) <> CStr(Date.Now.Date) Then Return 0
        Return CInt(Val(GetIniValue(_pathSrvData, countKey)))
    End Function

    ''' <summary>
    ''' Both keys are always rewritten, so a new day's first call moves the stored date forward
    ''' together with the count.
    ''' </summary>
    Private Sub SetCountToday(dateKey As String, countKey As String, count As Integer)
        SetIniValue(_pathSrvData, dateKey, CStr(Date.Now.Date))
        SetIniValue(_pathSrvData, countKey, CStr(count))
    End Sub

    ''' <summary>
    ''' Считает сегодняшние запуски без окна (useDate/useCount в srvdata) и прерывает запуск сверх дневного предела.
    ''' </summary>
    Friend Sub LoopProtection()
        If _isGUI Then Return
        ' The count is increased and saved before the check, so a blocked launch also counts: a
        ' stored 20 becomes 21, which exceeds the limit and stops the run.
        Dim count As Integer = CountToday("useDate", "useCount") + 1
        SetCountToday("useDate", "useCount", count)
        If count > MaxStartsPerDay Then
            Throw New OperationCanceledException($"ВНИМАНИЕ! Утилита запускается сегодня уже {count}-й раз, допускается не более {MaxStartsPerDay}. Проверьте настройки планировщика.")
        End If
    End Sub

    ''' <summary>
    ''' Прокси для запросов к серверу обновлений: auto - системный, manual - proxyServer (host:port).
    ''' False, если в режиме manual адрес недопустим.
    ''' </summary>
    Friend Function NetSettingsDetect() As Boolean
        ' Manual mode needs exactly one colon, a host that Uri.CheckHostName accepts, and a port
        ' from 1 to 65535. "proxy:3128" passes, while "proxy", "proxy:0" and an IPv6 literal fail
        ' and return False.
        If String.Equals(_Settings.ProxyMode, "manual", StringComparison.OrdinalIgnoreCase) Then
            Dim parts As String() = If(_Settings.ProxyServer, "").Trim.Split(":"c)
            Dim port As Integer
            If parts.Length <> 2 OrElse Uri.CheckHostName(parts(0)) = UriHostNameType.Unknown OrElse
               Not Integer.TryParse(parts(1), port) OrElse port < 1 OrElse port > 65535 Then Return False
            _proxy = New Net.WebProxy(parts(0), port)
            ' Credentials are attached only when a user name is set; the password may then be
            ' empty.
            If Not String.IsNullOrWhiteSpace(_Settings.ProxyUser) Then
                _proxy.Credentials = New Net.NetworkCredential(_Settings.ProxyUser, _Settings.ProxyPassword)
            End If
        Else
            Dim target As Uri = Nothing
            ' In auto mode the system proxy is asked for the update server URL. An unparsable URL
            ' or a bypassed host leaves _proxy as Nothing, which means a direct connection, and
            ' the function still returns True.
            Dim systemProxy As Net.IWebProxy = Net.WebRequest.GetSystemWebProxy()
            _proxy = Nothing
            If Uri.TryCreate(_Settings.URL, UriKind.Absolute, target) AndAlso Not systemProxy.IsBypassed(target) Then
                ' The system proxy is wrapped with the logged-on user's default credentials.
                _proxy = New Net.WebProxy(systemProxy.GetProxy(target)) With {.UseDefaultCredentials = True}
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' "" или сообщение о первой отсутствующей или неверной настройке.
    ''' </summary>
    Friend Function IsConfigValid(isPK As Boolean) As String
        Dim url As Uri = Nothing
        ' Checks run in a fixed order and the first failure is returned, so a user fixing settings
        ' sees one message at a time; "" means all passed.
        If Not Uri.TryCreate(_Settings.URL, UriKind.Absolute, url) OrElse (url.Scheme <> Uri.UriSchemeHttp AndAlso url.Scheme <> Uri.UriSchemeHttps) Then
            Return "Не указан или указан неверно адрес сервера обновлений (URL)."
        End If
        If String.IsNullOrWhiteSpace(_Settings.RegNumber) Then Return "Не указан регистрационный номер комплекта (regNumber)."
        If String.IsNullOrWhiteSpace(_Settings.PathToBase) OrElse Not Directory.Exists(_Settings.PathToBase) Then
            Return "Не указана или не существует папка с базами данных (pathToBase)."
        End If
        If _Settings.IsTemp AndAlso (String.IsNullOrWhiteSpace(_Settings.PathToTemp) OrElse Not Directory.Exists(_Settings.PathToTemp)) Then
            Return "Не указана или не существует временная папка (pathToTemp)."
        End If
        ' The program folder is required only when the caller passes isPK.
        If isPK AndAlso (String.IsNullOrWhiteSpace(_Settings.PathToPK) OrElse Not Directory.Exists(_Settings.PathToPK)) Then
            Return "Не указана или не существует папка программного комплекса (pathToPK)."
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Пароль управления Кодекс-Сервером: password из monitor.ini ПК, иначе "kodeks".
    ''' </summary>
    Friend Sub SetKServerPass()
        _KServerPass = ""
        If String.IsNullOrWhiteSpace(_Settings.PathToPK) = False Then
            If System.IO.File.Exists(Path.Combine(_Settings.PathToPK, "monitor.ini")) Then
                _KServerPass = Cross_platform.GetIniValue(Path.Combine(_Settings.PathToPK, "monitor.ini"), "password")
            End If
        End If
        ' An empty or missing password in monitor.ini falls back to a built-in default, so
        ' KServerAuth always has a value to send.
        If String.IsNullOrWhiteSpace(_KServerPass) = True Then _KServerPass = "kodeks"
    End Sub

    ''' <summary>
    ''' Номер из имени регистрационного файла (.reg); "" если цифр в имени нет.
    ''' </summary>
    Friend Function GetRegNumber(fileName As String) As String
        ' The first run of digits in the name without extension is returned: "client12345.reg"
        ' gives "12345", and "a1b22.reg" gives "1".
        Return Text.RegularExpressions.Regex.Match(Path.GetFileNameWithoutExtension(fileName), "\d+").Value
    End Function

    ''' <summary>
    ''' http://127.0.0.1:port Кодекс-Сервера из monitor.ini ПК; "" если порт не найден.
    ''' </summary>
    Friend Function GetKServerURL(pathToPK As String) As String
        ' The port is used as read, without a number check, so any non-empty text after "port ="
        ' ends up in the URL.
        Dim port As String = GetIniValue(Path.Combine(pathToPK, "monitor.ini"), "port")
        If String.IsNullOrWhiteSpace(port) Then Return ""
        Return "http://127.0.0.1:" & port
    End Function

    ''' <summary>
    ''' Папка ПК и рег. номер из записей удаления программ в реестре, если номер ещё не сохранён.
    ''' </summary>
    Friend Sub SearchInRegedit()
        Try
            ' Both the 64-bit and the 32-bit uninstall views are searched; a view that cannot be
            ' opened is skipped.
            For Each uninstallKey In {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}
                Using root = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(uninstallKey)
                    If root Is Nothing Then Continue For
                    For Each name In root.GetSubKeyNames
                        Using entry = root.OpenSubKey(name)
                            Dim displayName As String = CStr(entry?.GetValue("DisplayName", ""))
                            Dim location As String = CStr(entry?.GetValue("InstallLocation", ""))
                            ' An entry is used only if its display name contains one of the two
                            ' product words and it has an existing install folder with at least
                            ' one .reg file.
                            If Not (displayName.Contains("Кодекс") OrElse displayName.Contains("Техэксперт")) OrElse
                               String.IsNullOrWhiteSpace(location) OrElse Not Directory.Exists(location) Then Continue For
                            Dim regFiles As String() = Directory.GetFiles(location, "*.reg", SearchOption.TopDirectoryOnly)
                            If regFiles.Length = 0 Then Continue For
                            ' The first matching entry wins and only the first .reg file in
                            ' GetFiles order is used. The trailing backslash is removed so later
                            ' Path.Combine calls get a clean folder path.
                            _Settings.PathToPK = location.TrimEnd("\"c)
                            _Settings.RegNumber = GetRegNumber(regFiles(0))
                            Return
                        End Using
                    Next
                End Using
            Next
        Catch ex As Exception
            ' Registry errors are written only to the log file, not to the report or the screen.
            AddToLog($"Внимание! Не удалось найти программный комплекс в реестре. {ex.Message}", True, False, False)
        End Try
    End Sub
#End Region

#Region "Лог и прогресс"
    ''' <summary>
    ''' Serialises the log file writes and all access to _detail, which AddToLog, StartProcess and
    ''' SendDetail may use from different threads.
    ''' </summary>
    Private ReadOnly _logLock As New Object
    ''' <summary>
    ''' Подробный лог текущего процесса для SendDetail.
    ''' </summary>
    Private ReadOnly _detail As New System.Text.StringBuilder
    ''' <summary>
    ''' Прогресс окна, запустившего процесс; Nothing без окна.
    ''' </summary>
    Private _progress As IProgress(Of ProgressData)

    Friend Sub AddToLog(str As String, toFile As Boolean, toReport As Boolean, toScreen As Boolean)
        ' The timestamp uses the calling thread's culture, which StartProcess sets on the worker
        ' thread.
        Dim line As String = $"{Date.Now} - {str}"
        SyncLock _logLock
            If toFile AndAlso Not String.IsNullOrEmpty(_logFile) Then File.AppendAllText(_logFile, line & Environment.NewLine, System.Text.Encoding.UTF8)
            If toReport Then _detail.AppendLine(line)
        End SyncLock
        ' Screen output happens outside the lock: it goes to the window while a run holds a
        ' progress sink, otherwise to the console.
        If toScreen Then
            If _progress IsNot Nothing Then
                _progress.Report(New ProgressData With {.LogLine = line})
            Else
                Console.WriteLine(line)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no window started the run.
    ''' </summary>
    Friend Sub GUIUpdate(data As ProgressData)
        _progress?.Report(data)
    End Sub
#End Region

#Region "Запуск процесса"
    ''' <summary>
    ''' Запускает обновление (0) или проверку целостности (2) вне вызывающего потока и пишет в лог его итог.
    ''' </summary>
    Friend Async Function StartProcess(operation As Byte, progress As IProgress(Of ProgressData)) As Task
        ' All shared state is reset here because the module fields keep their values between runs;
        ' the counters, detail buffer and password must start fresh for each one.
        _progress = progress
        _token = New Threading.CancellationTokenSource
        _durationAllDownload = New Stopwatch
        _durationFileDownload = New Stopwatch
        _connCtrl = New ConnectControl
        _hasError = False
        _notError = True
        _resultMsg = ""
        _totalBytes = 0
        _totalDownloaded = 0
        _isReportedSpeed = False
        _residueTime = ""
        SyncLock _logLock
            _detail.Clear()
        End SyncLock
        SetKServerPass()

        Try
            ' The worker runs on a pool thread with the Russian culture set for both formatting
            ' and resources. Operation 2 runs CheckDB and any other value runs UpdateDB.
            Await Task.Run(Sub()
                               Threading.Thread.CurrentThread.CurrentCulture = _ruCulture
                               Threading.Thread.CurrentThread.CurrentUICulture = _ruCulture
                               If operation = 2 Then
                                   CheckDB()
                               Else
                                   UpdateDB()
                               End If
                           End Sub)
        Catch ex As OperationCanceledException
            ' OperationCanceledException is the planned way to stop with a message, so only its
            ' text is logged, and an empty message logs nothing.
            If ex.Message <> "" Then AddToLog(ex.Message, True, True, True)
        Catch ex As Exception
            ' For other exceptions the inner exception's message is preferred, so an
            ' AggregateException from Task.WaitAll shows the first underlying error.
            AddToLog($"ВНИМАНИЕ! {If(ex.InnerException, ex).Message}", True, True, True)
        End Try

        If Not String.IsNullOrWhiteSpace(_resultMsg) Then AddToLog(_resultMsg, True, True, True)
        ' Clearing the sink makes later log lines go to the console instead of a window that may
        ' have closed.
        _progress = Nothing
    End Function
#End Region

#Region "Сеть"
    ''' <summary>
    ''' Any exception from Json.NET becomes Nothing; every caller checks for Nothing and handles it
    ''' as a bad answer.
    ''' </summary>
    Friend Function JSON_DeserializeToObject(json As String, type As Type) As Object
        Try
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(json, type)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exactly one slash joins the two parts: "h:8080/" with "/login" and "h:8080" with "login"
    ''' both give "h:8080/login".
    ''' </summary>
    Friend Function CombineUri(baseUri As String, relativeUri As String) As String
        Return baseUri.TrimEnd("/"c) & "/" & relativeUri.TrimStart("/"c)
    End Function

    ''' <summary>
    ''' Запрос с Range от rangeFrom (если больше 0), Basic-авторизацией (если указан пользователь) и прокси _proxy (если useProxy).
    ''' </summary>
    Friend Function NewRequest(url As String, rangeFrom As Long, user As String, password As String, useProxy As Boolean, timeoutMs As Integer) As Net.HttpWebRequest
        Dim request = DirectCast(Net.WebRequest.Create(url), Net.HttpWebRequest)
        ' The same limit applies to getting the response and to each stream read, so a stalled
        ' download fails after timeoutMs and not only a slow connect.
        request.Timeout = timeoutMs
        request.ReadWriteTimeout = timeoutMs
        ' Requests to local servers pass useProxy False, which sets no proxy at all.
        request.Proxy = If(useProxy, _proxy, Nothing)
        ' A positive offset asks for the rest of the file, so 600 requests bytes 600 to the end; 0
        ' requests the whole file.
        If rangeFrom > 0 Then request.AddRange(rangeFrom)
        ' The Basic header is built by hand from UTF-8 "user:password" so it is sent on the first
        ' request without waiting for a challenge.
        If Not String.IsNullOrEmpty(user) Then
            request.Headers(Net.HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(user & ":" & password))
        End If
        Return request
    End Function

    ''' <summary>
    ''' Отправляет значения POST-запросом на {url}/Client/{name}; ошибка только пишется в лог.
    ''' </summary>
    Private Sub PostToServer(url As String, name As String, data As Specialized.NameValueCollection, failMsg As String)
        ' Every server post goes through here; failures are logged to file and screen but not to
        ' the detail report, and the caller never sees an exception.
        Try
            Using wc As New Net.WebClient With {.Proxy = _proxy, .Encoding = System.Text.Encoding.UTF8}
                wc.UploadValues(New Uri($"{url}/Client/{name}"), data)
            End Using
        Catch ex As Exception
            AddToLog($"Внимание! {failMsg} {ex.Message}", True, False, True)
        End Try
    End Sub

    ''' <summary>
    ''' Запрашивает у балансировщика раздающий сервер для сессии _strGUID (change - другой, чем _URIBase).
    ''' False, если ответ пуст.
    ''' </summary>
    Friend Function GetFileServer(afterFile As Boolean, change As Boolean) As Boolean
        Dim res As String
        Using wc As New Net.WebClient With {.Proxy = _proxy, .Encoding = System.Text.Encoding.UTF8}
            ' The current server is sent as "current" so that, with change set, the balancer can
            ' offer a different one; Boolean values go as True or False.
            wc.QueryString.Add(New Specialized.NameValueCollection From {
                {"id", _Settings.RegNumber}, {"client", _strGUID}, {"afterFile", afterFile}, {"change", change}, {"current", If(_URIBase, "")}})
            res = wc.DownloadString(New Uri($"{_Settings.URL}/Client/Balancer"))
        End Using
        ' An empty answer leaves _URIBase and the base credentials unchanged. Network and JSON
        ' errors are not caught here and reach the caller.
        If String.IsNullOrWhiteSpace(res) Then Return False
        Dim server = Newtonsoft.Json.Linq.JObject.Parse(res)
        _URIBase = CStr(server("host")).TrimEnd("/"c) & "/db/"
        _UserNameToBase = CStr(server("user"))
        _PasswordToBase = CStr(server("password"))
        Return True
    End Function

    ''' <summary>
    ''' Закрывающий запрос сессии обновления.
    ''' </summary>
    Friend Sub SessionEnd(url As String)
        PostToServer(url, "SessionEnd", New Specialized.NameValueCollection From {{"client", _strGUID}}, "Не удалось завершить сессию на сервере.")
    End Sub

    ''' <summary>
    ''' Код результата обновления для сервера.
    ''' </summary>
    Friend Sub SendNotify(code As Byte, message As String, isFinal As Boolean)
        ' The final flag separates the intermediate codes (2, 4, 5, 6) sent during the run from
        ' the single final code sent at its end.
        PostToServer(_Settings.URL, "Notification", New Specialized.NameValueCollection From {
                     {"id", _Settings.RegNumber}, {"client", _strGUID}, {"code", code}, {"msg", message}, {"final", isFinal}},
                     "Не удалось отправить результат обновления.")
    End Sub

    ''' <summary>
    ''' Подробный лог процесса для сервера.
    ''' </summary>
    Friend Sub SendDetail()
        ' The buffer is copied under the lock so the post sends a stable snapshot even if other
        ' threads are still logging.
        Dim detail As String
        SyncLock _logLock
            detail = _detail.ToString
        End SyncLock
        PostToServer(_Settings.URL, "Detail", New Specialized.NameValueCollection From {
                     {"id", _Settings.RegNumber}, {"client", _strGUID}, {"detail", detail}},
                     "Не удалось отправить подробный отчёт.")
    End Sub

    ''' <summary>
    ''' Те же пять значений для отчёта, что сервер передаёт заголовками при запросе обновления.
    ''' </summary>
    Friend Sub GetReportAuth(ByRef asru As String, ByRef asrp As String, ByRef orsh As String, ByRef orsu As String, ByRef orsp As String)
        ' The response body is ignored; the five values come only from headers, and a missing
        ' header becomes "".
        Using wc As New Net.WebClient With {.Proxy = _proxy, .Encoding = System.Text.Encoding.UTF8}
            wc.DownloadString(New Uri($"{_Settings.URL}/Client/ReportAuth?id={_Settings.RegNumber}"))
            asru = If(wc.ResponseHeaders("asru"), "")
            asrp = If(wc.ResponseHeaders("asrp"), "")
            orsh = If(wc.ResponseHeaders("orsh"), "")
            orsu = If(wc.ResponseHeaders("orsu"), "")
            orsp = If(wc.ResponseHeaders("orsp"), "")
        End Using
    End Sub

    ''' <summary>
    ''' На сервере есть версия утилиты новее этой.
    ''' </summary>
    Friend Function IsNeedUpdClient() As Boolean
        Using wc As New Net.WebClient With {.Proxy = _proxy, .Encoding = System.Text.Encoding.UTF8}
            Return New Version(wc.DownloadString(New Uri($"{_Settings.URL}/Client/ClientVersion")).Trim) > _thisVersion
        End Using
    End Function

    ''' <summary>
    ''' Распаковывает новую версию утилиты в папку Temp рядом с exe (без подпапок), откуда её переносит UpApp.
    ''' </summary>
    Friend Sub UpdateClient()
        ' The Temp folder is deleted and recreated so no files from an earlier download remain
        ' beside the new ones.
        Dim tempFolder As String = Path.Combine(_appDirectory, "Temp")
        DeleteDirectoryIfExists(tempFolder)
        Directory.CreateDirectory(tempFolder)
        Using wc As New Net.WebClient With {.Proxy = _proxy}
            ' The whole archive is held in memory before it is extracted.
            Using ms As New MemoryStream(wc.DownloadData(New Uri($"{_Settings.URL}/Client/ClientArchive")))
                Using zip = Ionic.Zip.ZipFile.Read(ms)
                    ' Folder structure inside the archive is dropped, so two entries with the same
                    ' file name in different folders overwrite each other without a warning.
                    zip.FlattenFoldersOnExtract = True
                    zip.ExtractAll(tempFolder, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                End Using
            End Using
        End Using
        AddToLog("Новая версия утилиты загружена.", True, False, False)
    End Sub
#End Region

#Region "Файлы"
    ''' <summary>
    ''' № обновления тома, прочитанный как в Download (заголовок "DB", байт 34 * 256 + байт 33); "" если файл не том БД.
    ''' </summary>
    Friend Function GetUpdateNumber(path As String) As String
        ' VB array bounds are inclusive, so this buffer holds 35 bytes, indexes 0 to 34; a shorter
        ' file returns "" before the header test.
        Dim header(34) As Byte
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If fs.Read(header, 0, header.Length) < header.Length Then Return ""
        End Using
        If header(0) <> AscW("D"c) OrElse header(1) <> AscW("B"c) Then Return ""
        ' The two bytes are read low byte first: byte 33 = 16 and byte 34 = 2 give 2 * 256 + 16 =
        ' 528.
        Return CStr(header(34) * 256 + header(33))
    End Function

    Friend Function GetMD5(path As String) As String
        ' FileShare.ReadWrite lets the hash be taken while another process holds the file open for
        ' writing; the result is 32 upper-case hex characters without dashes.
        Using md5 = Security.Cryptography.MD5.Create(), fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return BitConverter.ToString(md5.ComputeHash(fs)).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' False для UNC-путей и сетевых дисков.
    ''' </summary>
    Friend Function IsLocalPath(path As String) As Boolean
        Try
            ' Both slash styles of UNC prefix count as non-local; any exception, such as an
            ' invalid path or a missing root, also gives False.
            If path.StartsWith("\\") OrElse path.StartsWith("//") Then Return False
            Return New DriveInfo(IO.Path.GetPathRoot(IO.Path.GetFullPath(path))).DriveType <> DriveType.Network
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The caller must pass an upper-case name, because only the volume names are upper-cased here.
    ''' </summary>
    Friend Function IsFileInComplect(tomList As List(Of Tom), name As String) As Boolean
        Return tomList.Any(Function(t) t.FN.ToUpper = name)
    End Function

    ''' <summary>
    ''' Имена (в верхнем регистре) файлов Base, которые не являются томами БД: очистка их не удаляет.
    ''' </summary>
    Friend Function GetExcludeList() As List(Of String)
        ' Every file in Base has its header read. Files too short or without the volume header
        ' count as non-volume and are kept by the cleanup in UpdateDB.
        Return Directory.GetFiles(_Settings.PathToBase).Where(Function(f) GetUpdateNumber(f) = "").Select(Function(f) Path.GetFileName(f).ToUpper).ToList
    End Function

    ''' <summary>
    ''' Each file is handled on its own: the read-only flag is cleared first, and a failure is
    ''' logged without stopping the rest of the list.
    ''' </summary>
    Friend Sub DelOldBase(list As List(Of String))
        For Each fullPath In list
            Try
                File.SetAttributes(fullPath, FileAttributes.Normal)
                File.Delete(fullPath)
                AddToLog($"{Path.GetFileName(fullPath)} > удалён.", True, True, True)
            Catch ex As Exception
                AddToLog($"ВНИМАНИЕ! Не удалось удалить {fullPath}. {ex.Message}", True, True, True)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Удаляет тома оперативных обновлений (*.ud6) после установки новой БД.
    ''' </summary>
    Friend Sub ClearOperUpdCache()
        ' A blank or missing folder is silently skipped; only top-level *.ud6 files are removed.
        If String.IsNullOrWhiteSpace(_Settings.PathToOperup) OrElse Not Directory.Exists(_Settings.PathToOperup) Then Return
        DelOldBase(Directory.GetFiles(_Settings.PathToOperup, "*.ud6").ToList)
    End Sub

    ''' <summary>
    ''' Сетевая версия: сохраняет в папке Client список продуктов, полученный от сервера.
    ''' </summary>
    Friend Sub Add_compound(extInfo As String)
        ' Any existing list is overwritten; a write failure is only logged.
        Try
            File.WriteAllText(Path.Combine(_Settings.PathToPK, "Client", "compound.txt"), extInfo, System.Text.Encoding.UTF8)
        Catch ex As Exception
            AddToLog($"Внимание! Не удалось сохранить состав комплекта. {ex.Message}", True, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Копирует файлы, изменённые начиная с fromDate, вместе с подпапками; count - число скопированных.
    ''' </summary>
    Friend Sub CopyAll_DateFrom(source As String, target As String, fromDate As Date, ByRef count As Integer)
        For Each f In Directory.GetFiles(source)
            ' The cutoff is inclusive: with fromDate at noon, a file last written at noon is
            ' copied and one written a second earlier is not.
            If File.GetLastWriteTime(f) < fromDate Then Continue For
            ' The target folder is created only when a file qualifies, so branches with no recent
            ' files are not created; existing target files are overwritten.
            Directory.CreateDirectory(target)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)), True)
            count += 1
        Next
        ' Subfolders are copied recursively with the same cutoff, and count keeps growing through
        ' the ByRef parameter across all levels.
        For Each d In Directory.GetDirectories(source)
            CopyAll_DateFrom(d, Path.Combine(target, Path.GetFileName(d)), fromDate, count)
        Next
    End Sub

    Friend Sub CreateZip(folder As String, stream As Stream)
        ' Entry names are encoded as UTF-8 so Cyrillic names survive; the caller owns the stream
        ' and receives the saved archive in it.
        Using zip As New Ionic.Zip.ZipFile(System.Text.Encoding.UTF8)
            zip.AddDirectory(folder)
            zip.Save(stream)
        End Using
    End Sub
#End Region

#Region "Кодекс-Сервер"
    ''' <summary>
    ''' Обёртка для обработки исключений.
    ''' </summary>
    Friend Sub KodeksStop_withTryCatch()
        Dim tsk As New List(Of Task)

        ' The configured server and, with StopAllServers on, every other running server are
        ' stopped at the same time on separate tasks.
        If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then
            tsk.Add(Task.Factory.StartNew(Sub()
                                              KServerCheckAndStop(_Settings.KServerURL)
                                          End Sub))
        End If

        If _Settings.StopAllServers Then
            For Each port In GetKServerPorts(True)
                tsk.Add(Task.Factory.StartNew(Sub()
                                                  KServerCheckAndStop("http://127.0.0.1:" & port.Local.Port)
                                              End Sub))
            Next
        End If

        ' Blocks until every stop attempt ends. If any task throws, WaitAll raises an
        ' AggregateException to the caller, and StartProcess reports its inner message.
        Task.WaitAll(tsk.ToArray)
    End Sub

    ''' <summary>
    ''' Holds a loopback endpoint for one listening port found by GetKServerPorts.
    ''' </summary>
    Friend Class KServerPort
        Public Property Local As Net.IPEndPoint
    End Class

    ''' <summary>
    ''' Локальные порты, которые слушают запущенные процессы kserver (по netstat -ano);
    ''' excludeConfigured - без порта kServerURL, который обрабатывается отдельно.
    ''' </summary>
    Friend Function GetKServerPorts(excludeConfigured As Boolean) As List(Of KServerPort)
        Dim result As New List(Of KServerPort)
        ' Without a running kserver process, netstat is not started and an empty list is returned.
        Dim pids As List(Of String) = Process.GetProcessesByName("kserver").Select(Function(p) CStr(p.Id)).ToList
        If pids.Count = 0 Then Return result

        Dim configuredPort As Integer = -1
        Dim configured As Uri = Nothing
        ' With excludeConfigured, the port of kServerURL is left out because
        ' KodeksStop_withTryCatch stops that server separately; an unparsable URL keeps the marker
        ' at -1, which matches no port.
        If excludeConfigured AndAlso Uri.TryCreate(_Settings.KServerURL, UriKind.Absolute, configured) Then configuredPort = configured.Port

        Dim output As String
        ' Output is read to the end before WaitForExit so a full output buffer cannot leave
        ' netstat waiting.
        Using netstat As Process = Process.Start(New ProcessStartInfo("netstat", "-ano -p tcp") With {
                                                 .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True})
            output = netstat.StandardOutput.ReadToEnd()
            netstat.WaitForExit()
        End Using

        ' Строка netstat: протокол, локальный адрес, удалённый адрес, состояние, PID; у слушающего порта удалённый порт 0.
        For Each line In output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' A row counts only with exactly five columns, a remote address ending in ":0" and a
            ' PID owned by kserver. The state word is not read, so a localised netstat still
            ' parses.
            Dim cols As String() = line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            If cols.Length <> 5 OrElse Not cols(2).EndsWith(":0") OrElse Not pids.Contains(cols(4)) Then Continue For
            Dim port As Integer
            ' The port follows the last colon of the local address, so a local address ending in
            ' ":8080" gives 8080.
            If Not Integer.TryParse(cols(1).Substring(cols(1).LastIndexOf(":"c) + 1), port) OrElse port = configuredPort Then Continue For
            ' The same port can appear on several rows, for example once per bound address, so
            ' duplicates are dropped.
            If result.Any(Function(p) p.Local.Port = port) Then Continue For
            result.Add(New KServerPort With {.Local = New Net.IPEndPoint(Net.IPAddress.Loopback, port)})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Вход на Кодекс-Сервер с паролем _KServerPass: "-1" - отказ, "err" - нет ответа, иначе успех.
    ''' Куки сохраняются в _cookiesKS для запросов sysinfo.
    ''' </summary>
    Friend Function KServerAuth(url As String) As String
        Try
            ' A new container for each login, so sysinfo requests use only the cookies from the
            ' latest login.
            _cookiesKS = New Net.CookieContainer
            ' The password is URL-escaped into the query, and the request goes without a proxy
            ' with a 30-second limit; any failure returns "err".
            Dim request As Net.HttpWebRequest = NewRequest(CombineUri(url, "login?pass=" & Uri.EscapeDataString(_KServerPass)), 0, "", "", False, 30000)
            request.CookieContainer = _cookiesKS
            Using response = request.GetResponse(), sr As New StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                Return sr.ReadToEnd().Trim
            End Using
        Catch ex As Exception
            Return "err"
        End Try
    End Function

    ''' <summary>
    ''' Отчёт о состоянии системы (дистрибьютор, рег. №, код результата, sysinfo, свободное место, режим):
    ''' JSON и HTML в zip-архиве на сервер актуализации (orsh) и в АСРП (asru/asrp). Возвращает ответы серверов.
    ''' Не больше MaxReportsPerDay раз в день (siDate/siCount в srvdata).
    ''' </summary>
    Friend Function HealthControl(asru As String, asrp As String, code As Byte, orsh As String, orsu As String, orsp As String) As String
        Try
            ' The counter is increased before sending, so failed attempts also use the daily
            ' quota: a count of 4 allows one more report and stores 5, after which "" is returned
            ' for the rest of the day.
            Dim count As Integer = CountToday("siDate", "siCount")
            If count >= MaxReportsPerDay Then
                AddToLog("Отчёт о состоянии системы сегодня уже отправлялся.", True, True, True)
                Return ""
            End If
            SetCountToday("siDate", "siCount", count + 1)

            If String.IsNullOrEmpty(_KServerPass) Then SetKServerPass()
            ' The login result is not checked; if it fails, the sysinfo error field carries the
            ' problem into the report.
            KServerAuth(_Settings.KServerURL)

            Dim pkState As New PKState With {
                .DId = _distrID, .RegNumber = _Settings.RegNumber, .State = CStr(code), .IsTemp = _Settings.IsTemp,
                .PKSpace = GetAvailableSpace(_Settings.PathToPK), .BaseSpace = GetAvailableSpace(_Settings.PathToBase),
                .OperupSpace = GetAvailableSpace(_Settings.PathToOperup), .TempSpace = GetAvailableSpace(_Settings.PathToTemp)}
            Dim xml As String = ""
            Try
                ' An exception while reading sysinfo becomes the error field, so the report is
                ' still sent with whatever else was collected.
                pkState.SInfoErr = GetSysInfoXML(xml)
            Catch ex As Exception
                pkState.SInfoErr = ex.Message
            End Try
            GetSysInfoHTML(pkState)

            Dim answers As New List(Of String)
            ' The archive holds the state JSON, the raw XML and the HTML; the same in-memory
            ' stream is passed to each upload target that is configured.
            Using ms As New MemoryStream
                Using zip As New Ionic.Zip.ZipFile(System.Text.Encoding.UTF8)
                    zip.AddEntry("pkstate.json", JsonConvert.SerializeObject(pkState), System.Text.Encoding.UTF8)
                    zip.AddEntry("sysinfo.xml", xml, System.Text.Encoding.UTF8)
                    zip.AddEntry("sysinfo.html", If(pkState.Html, ""), System.Text.Encoding.UTF8)
                    zip.Save(ms)
                End Using
                If Not String.IsNullOrWhiteSpace(orsh) Then answers.Add(UploadToORS(ms, orsh, orsu, orsp, _Settings.RegNumber))
                ' The ASRP upload needs both the user and the password; the host-based upload
                ' needs only orsh.
                If Not String.IsNullOrWhiteSpace(asru) AndAlso Not String.IsNullOrWhiteSpace(asrp) Then answers.Add(UploadToASRP(ms, asru, asrp))
            End Using

            ' The replies are joined with spaces, so two replies "A" and "B" give "A B"; with no
            ' target configured the result is "".
            Dim result As String = String.Join(" ", answers)
            AddToLog($"Отчёт о состоянии системы отправлен. {result}", True, True, True)
            Return result
        Catch ex As Exception
            AddToLog($"ВНИМАНИЕ! Не удалось отправить отчёт о состоянии системы. {ex.Message}", True, True, True)
            ' The exception message is returned rather than thrown, so UpdateDB still sends its
            ' final notification with this text.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Задача регистрации с сервера: новый регистрационный файл в папку ПК, затем CloseToDo.
    ''' </summary>
    Friend Sub ToDoUpdReg()
        ' An empty answer means there is no pending task; a failed check is logged and the update
        ' result is unaffected.
        Dim resString As String
        Try
            Using w As New Net.WebClient With {.Proxy = _proxy, .Encoding = System.Text.Encoding.UTF8}
                resString = w.DownloadString(New Uri($"{_Settings.URL}/Client/CheckToDoUpdReg?id={_Settings.RegNumber}"))
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось проверить задачи. " & ex.Message, True, True, True)
            Return
        End Try
        If String.IsNullOrWhiteSpace(resString) Then Return

        ' An answer that does not parse as a task is logged with its raw text and nothing is
        ' downloaded.
        Dim td = TryCast(JSON_DeserializeToObject(resString, GetType(ToDoData)), ToDoData)
        If IsNothing(td) Then
            AddToLog("Внимание! Не удалось десериализировать ответ: " & resString, True, True, True)
            Return
        End If

        Try
            ' A missing program folder is raised as an exception so the catch below reports the
            ' task as failed to the server.
            If String.IsNullOrWhiteSpace(_Settings.PathToPK) OrElse Not Directory.Exists(_Settings.PathToPK) Then Throw New Exception("Не указан путь к ПК.")
            Using w As New Net.WebClient With {.Proxy = _proxy}
                ' Only the file-name part of P1 is used, so the registration file is always
                ' written directly into the program folder.
                w.DownloadFile(New Uri($"{_Settings.URL}/Client/UpdRegFile?id={td.Id}"), Path.Combine(_Settings.PathToPK, Path.GetFileName(td.P1)))
            End Using
            AddToLog($"Регистрационный файл {Path.GetFileName(td.P1)} обновлён.", True, True, True)
            ' The task is closed only after the file has been saved.
            Using w As New Net.WebClient With {.Proxy = _proxy}
                w.DownloadString(New Uri($"{_Settings.URL}/Client/CloseToDo?id={td.Id}"))
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось выполнить задачу. " & ex.Message, True, True, True)
            ' Any failure, including in the closing request after the file was saved, is reported
            ' with the exception message.
            FailToDo_Try(CStr(td.Id), ex.Message)
        End Try
    End Sub
#End Region

End Module
