Imports System.IO

Partial Module Cross_platform

#Region "Глобальные переменные"

    Friend _appDirectory As String
    ''' <summary>
    ''' Пароль для управления Кодекс-Сервера.
    ''' </summary>
    Friend _KServerPass As String
    ''' <summary>
    ''' Applied to each thread that runs the start or stop routines, so they run with the ru-RU
    ''' culture rather than the culture the thread already had.
    ''' </summary>
    Friend _ruCulture As New Globalization.CultureInfo("ru-RU")

#End Region

    ''' <summary>
    ''' Stops with an OperationCanceledException for conditions that prevent any check: an empty
    ''' folder, an error reply, or an empty reference list. Per-file mismatches are only logged and
    ''' set _hasError.
    ''' </summary>
    Public Sub CheckDB()
        Dim jsonResDeserialized As List(Of Tom)
        Dim resString As String = ""

        ' An empty folder ends the check before any request is sent to the service.
        If Directory.GetFiles(_Settings.PathToBase).Count < 1 Then
            Throw New OperationCanceledException("В папке с базами данных отсутствуют файлы.")
        End If

        _token.Token.ThrowIfCancellationRequested()

        ' The request carries the registration number and the three parts of _thisVersion, with
        ' checkdb sent as CStr(True) and lnx as CStr(False).
        AddToLog($"Запрос информации с сервера {_Settings.URL} для рег. № {_Settings.RegNumber}.", True, True, True)

        Using w As New Net.WebClient With {
            .Proxy = _proxy,
            .Encoding = System.Text.Encoding.UTF8
        }
            Dim data As New Specialized.NameValueCollection
            data.Add("id", _Settings.RegNumber)
            data.Add("major", CStr(_thisVersion.Major))
            data.Add("minor", CStr(_thisVersion.Minor))
            data.Add("build", CStr(_thisVersion.Build))
            data.Add("checkdb", CStr(True))
            data.Add("lnx", CStr(False))
            w.QueryString.Add(data)
            resString = w.DownloadString(New Uri(_Settings.URL & "/api/Values"))

            ' When the service sets an errMsg response header, the body is treated as the error
            ' text and becomes the exception message.
            If Not IsNothing(w.ResponseHeaders.Item("errMsg")) Then
                Throw New OperationCanceledException(resString)
            End If
        End Using

        jsonResDeserialized = DirectCast(JSON_DeserializeToObject(resString, GetType(List(Of Tom))), List(Of Tom))

        If IsNothing(jsonResDeserialized) OrElse jsonResDeserialized.Count < 1 Then
            Throw New OperationCanceledException("ВНИМАНИЕ! Не удалось получить информацию необходимую для проверки БД.")
        End If

        AddToLog("Выполняется проверка целостности БД.", True, True, True)

        _token.Token.ThrowIfCancellationRequested()

        ' For each file, the update number is checked first, then the size, then the hash, and the
        ' first mismatch skips the rest. The MD5 is therefore computed only for files whose number
        ' and size already match.
        For Each fname As String In Directory.GetFiles(_Settings.PathToBase)
            Dim unum As String = ""
            Dim tname As String = Path.GetFileName(fname)
            Dim curTom As Tom
            Dim tsize As Long
            Dim fhash As String

            GUIUpdate(New ProgressData With {.ProgressState = "Проверяется: " & tname})

            ' Files are matched to reference entries by file name only. A file with no entry is
            ' logged but does not set _hasError.
            curTom = jsonResDeserialized.FirstOrDefault(Function(t) t.FN = tname)

            If IsNothing(curTom) Then
                AddToLog($"{tname} > отсутствует в списке томов текущего обновления.", True, True, True)
                Continue For
            End If

            ' Failing to read the number throws and aborts the whole check. A blank number only
            ' flags the one file.
            Try
                unum = GetUpdateNumber(fname)
            Catch ex As Exception
                Throw New OperationCanceledException("Не удалось определить № обновления БД. " & ex.Message)
            End Try

            If String.IsNullOrWhiteSpace(unum) Then
                AddToLog($"{tname} > не удалось прочитать номер обновления!", True, True, True)
                _hasError = True
                Continue For

            ElseIf unum <> curTom.UN Then
                AddToLog($"{tname} > номер обновления ({unum}) не соответствует актуальному ({curTom.UN})!", True, True, True)
                _hasError = True
                Continue For
            End If

            tsize = New FileInfo(fname).Length

            If tsize <> curTom.FS Then
                AddToLog($"{tname} > размер не соответствует эталону!", True, True, True)
                _hasError = True
                Continue For
            End If

            fhash = GetMD5(fname)

            ' The reference hash is upper-cased before it is compared.
            If fhash <> curTom.FH.ToUpper Then
                AddToLog($"{tname} > содержимое не соответствует эталону!", True, True, True)
                _hasError = True
                Continue For
            End If

            AddToLog($"{tname} > соответствует эталону.", True, True, True)
            ' Cancellation is checked after each file that passes. Files that fail take the
            ' Continue For path and skip this check.
            _token.Token.ThrowIfCancellationRequested()

        Next

        ' A reference volume with no file in the folder is a warning as well.
        For Each curTom As Tom In jsonResDeserialized.Where(Function(t) Not File.Exists(Path.Combine(_Settings.PathToBase, t.FN)))
            AddToLog($"{curTom.FN} > отсутствует в папке с базами данных!", True, True, True)
            _hasError = True
        Next

        ' _hasError is only set in this method, never cleared, so a True value left from earlier
        ' work also produces the warning message.
        If _hasError Then
            _resultMsg = "Результат: В ходе проверки возникли предупреждения, см. подробности!"
        Else
            _resultMsg = "Результат: Целостность файлов в порядке."
        End If

    End Sub

    ''' <summary>
    ''' Обёртка для обработки исключений.
    ''' </summary>
    Friend Sub KodeksStart_withTryCatch()
        ' Each server handled here gets its own task, so several servers can start and wait at the
        ' same time.
        Dim tsk As New List(Of Task)

        ' The configured KServerURL is handled only when it is not blank.
        If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then

            tsk.Add(Task.Factory.StartNew(Sub()
                                              KServerCheckAndStart(_Settings.KServerURL)
                                          End Sub))
        End If

        If _Settings.StopAllServers Then

            ' With StopAllServers, every port returned by GetKServerPorts(True) is handled as a
            ' server on the local loopback address.
            For Each port In GetKServerPorts(True)
                tsk.Add(Task.Factory.StartNew(Sub()
                                                  Dim KServerUrl As String = "http://127.0.0.1:" & port.Local.Port
                                                  KServerCheckAndStart(KServerUrl)
                                              End Sub))
            Next
        End If

        ' The start tasks run at the same time. WaitAll rethrows any task's exception, including
        ' cancellation from the wait loops, wrapped in an AggregateException.
        Task.WaitAll(tsk.ToArray)

    End Sub

    ''' <summary>
    ''' Проверяет состояние Кодекс-Сервера и при необходимости переводит его в режим тех. обслуживания.
    ''' </summary>
    ''' <param name="url">Кодекс-Сервер доступен по url/serverstatus</param>
    Friend Sub KServerCheckAndStop(ByVal url As String)

        ' A failure to set the culture is logged and the method carries on.
        Try
            Threading.Thread.CurrentThread.CurrentCulture = _ruCulture
            Threading.Thread.CurrentThread.CurrentUICulture = _ruCulture
        Catch ex As Exception
            AddToLog(ex.Message, True, True, True)
        End Try

        ' The state text means: 0 is maintenance, 1 is starting, 2 is stopping, 3 is running, and
        ' err means the request failed. State 2 and any unexpected text match no case and fall
        ' through to waiting for state 0.
        Select Case KServerGetState(url)
            Case "0" ' Кодекс-Сервер остановлен, т.е. он уже переведён в режим тех. обслуживания, делать ничего не нужно.
                AddToLog($"Состояние Кодекс-Сервера {url} > тех. обслуживание.", True, True, True)
                Return
            Case "1" ' Кодекс-Сервер в процессе запуска. Ждём, когда запуск завершится, а затем переведём его в режим тех. обслуживания.
                AddToLog($"Состояние Кодекс-Сервера {url} > запускается. Ждём, когда он запустится, а потом переведём его в режим тех. обслуживания.", True, True, True)
                GUIUpdate(New ProgressData With {.ProgressState = "Запуск Кодекс-Сервера"})
                Select Case KServerWaitStarted(url)
                    Case "started" ' запущен, значит, можно переводить в режим тех. обслуживания.
                        AddToLog($"Состояние Кодекс-Сервера {url} > запущен.", True, True, True)

                        ' KServerStop returns sent as soon as the request succeeds. The actual
                        ' change is confirmed by the wait that follows.
                        If KServerStop(url) = "err" Then
                            AddToLog($"ВНИМАНИЕ! Не удалось перевести Кодекс-Сервер {url} в режим тех. обслуживания.", True, True, True)
                            Return
                        End If
                    Case "timeout"
                        AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свой запуск за отведённое время (timeout 100 минут).", True, True, True)
                        Return
                    Case "err" ' не удалось определить состояние; для преждевременного останова процесса запуска
                        AddToLog($"ВНИМАНИЕ! Не удалось определить состояние Кодекс-Сервера {url}.", True, True, True)
                        Return
                End Select
            Case "3" ' Кодекс-Сервер запущен, переведём его в режим тех. обслуживания.
                If KServerStop(url) = "err" Then
                    AddToLog($"ВНИМАНИЕ! Не удалось перевести Кодекс-Сервер {url} в режим тех. обслуживания.", True, True, True)
                    Return
                End If
            Case "err"
                AddToLog($"ВНИМАНИЕ! Не удалось перевести Кодекс-Сервер {url} в режим тех. обслуживания.", True, True, True)
                Return
        End Select

        AddToLog($"Перевод Кодекс-Сервера {url} в режим тех. обслуживания.", True, True, True)
        GUIUpdate(New ProgressData With {.ProgressState = "Остановка Кодекс-Сервера"})

        ' This wait can last about 100 minutes (6000 polls one second apart). Cancellation comes
        ' out of it as an OperationCanceledException.
        Select Case KServerWaitStopped(url)
            Case "stopped"
                AddToLog($"Состояние Кодекс-Сервера {url} > тех. обслуживание.", True, True, True)
            Case "timeout"
                AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свой перевод в режим тех. обслуживания за отведённое время (timeout 100 минут).", True, True, True)
            Case "err"
                AddToLog($"ВНИМАНИЕ! Не удалось определить состояние Кодекс-Сервера {url}.", True, True, True)
        End Select

    End Sub

    ''' <summary>
    ''' Проверяет состояние Кодекс-Сервера и при необходимости запускает его.
    ''' </summary>
    ''' <param name="url">Кодекс-Сервер доступен по url/serverstatus</param>
    Friend Sub KServerCheckAndStart(ByVal url As String)
        ' A failure to set the culture is logged and the method carries on.
        Try
            Threading.Thread.CurrentThread.CurrentCulture = _ruCulture
            Threading.Thread.CurrentThread.CurrentUICulture = _ruCulture
        Catch ex As Exception
            AddToLog(ex.Message, True, True, True)
        End Try

        ' This uses the same state codes as KServerCheckAndStop. State 1 has an empty case on
        ' purpose, so an already-starting server goes straight to the wait for state 3 without a
        ' new start request. Unexpected text also falls through to that wait.
        Select Case KServerGetState(url)
            Case "0" ' Кодекс-сервер остановлен, запустим его.
                If KServerStart(url) = "err" Then
                    AddToLog($"ВНИМАНИЕ! Не удалось запустить Кодекс-Сервер {url}.", True, True, True)
                    Return
                End If
            Case "1" ' Кодекс-Сервер в процессе запуска; ждём завершения запуска.
            Case "2" ' Кодекс-Сервер в процессе остановки; подождём, когда он остановится, а затем запустим его.
                AddToLog($"Состояние Кодекс-Сервера {url} > остановка. Ждём, когда он остановится, а потом запустим его.", True, True, True)
                GUIUpdate(New ProgressData With {.ProgressState = "Остановка Кодекс-Сервера"})
                ' A server that is stopping is started only after it reports state 0. A timeout or
                ' err here ends the method without sending a start request.
                Select Case KServerWaitStopped(url)
                    Case "stopped" ' остановлен; нужно запускать
                        AddToLog($"Состояние Кодекс-Сервера {url} > остановлен.", True, True, True)

                        If KServerStart(url) = "err" Then
                            AddToLog($"ВНИМАНИЕ! Не удалось запустить Кодекс-Сервер {url}.", True, True, True)
                            Return
                        End If
                    Case "timeout"
                        AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свою остановку за отведённое время (timeout 100 минут).", True, True, True)
                        Return
                    Case "err" ' не удалось определить состояние; для преждевременного останова процесса остановки
                        AddToLog($"ВНИМАНИЕ! Не удалось определить состояние Кодекс-Сервера {url}.", True, True, True)
                        Return
                End Select
            Case "3" ' Кодекс-Сервер запущен, делать ничего не нужно.
                AddToLog($"Состояние Кодекс-Сервера {url} > запущен.", True, True, True)
                Return
            Case "err" ' не удалось определить состояние; для преждевременного останова процесса работы программы
                AddToLog($"ВНИМАНИЕ! Не удалось запустить Кодекс-Сервер {url}.", True, True, True)
                Return
        End Select

        'и ждём его запуска

        AddToLog($"Запуск Кодекс-Сервера {url}.", True, True, True)
        GUIUpdate(New ProgressData With {.ProgressState = "Запуск Кодекс-Сервера"})

        ' Reached after a start request was sent, or when the server was already starting.
        Select Case KServerWaitStarted(url)
            Case "started"
                AddToLog($"Состояние Кодекс-Сервера {url} > запущен.", True, True, True)
            Case "timeout"
                AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} не подтвердил свой запуск за отведённое время (timeout 100 минут).", True, True, True)
            Case "err"
                AddToLog($"ВНИМАНИЕ! Кодекс-Сервер {url} недоступен, возможно, запуск не удался.", True, True, True)
        End Select

    End Sub

    ''' <summary>
    ''' Returns the raw body of url/serverstatus, so any text other than the known codes passes
    ''' through unchanged. Every exception, including connection failures, becomes err.
    ''' </summary>
    Friend Function KServerGetState(url As String) As String
        Try

            Using w As New Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
                Return w.DownloadString(New Uri(CombineUri(url, "serverstatus")))
            End Using
        Catch ex As Exception
            Return "err"
        End Try
    End Function

    ''' <summary>
    ''' Reduces the state for display: 1 and 2 both become 0, a refused connection becomes 4, and
    ''' any other failure returns the exception message instead of a code.
    ''' </summary>
    Friend Function KServerGetSimpleState(url As String) As String
        Dim res As String = ""

        Try
            Using w As New Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
                res = w.DownloadString(New Uri(CombineUri(url, "serverstatus")))
            End Using

            ' Example: a server that is starting (1) or stopping (2) is reported the same as a
            ' stopped one (0).
            If res = "1" OrElse res = "2" Then res = "0"
        Catch ex As Net.WebException
            If ex.Status = Net.WebExceptionStatus.ConnectFailure Then Return "4"
            res = ex.Message
        Catch ex As Exception
            res = ex.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Переводит Кодекс-Сервер в режим тех. обслуживания.
    ''' </summary>
    Friend Function KServerStop(url As String) As String
        Try

            Using w As New Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
                ' The password is escaped with Uri.EscapeDataString, so characters such as & or =
                ' keep their meaning inside the query value.
                w.DownloadString(New Uri(CombineUri(url, "serverstatus?action=stop&pass=" & Uri.EscapeDataString(_KServerPass))))
            End Using
        Catch ex As Exception
            Return "err"
        End Try

        ' The result sent only means the request completed without an exception. It does not say
        ' whether the server accepted the action.
        Return "sent"
    End Function

    ''' <summary>
    ''' Запускает Кодекс-Сервер.
    ''' </summary>
    Friend Function KServerStart(url As String) As String
        Try

            Using w As New Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
                ' The password is escaped in the same way as in KServerStop.
                w.DownloadString(New Uri(CombineUri(url, "serverstatus?action=start&pass=" & Uri.EscapeDataString(_KServerPass))))
            End Using
        Catch ex As Exception
            Return "err"
        End Try

        Return "sent"
    End Function

    ''' <summary>
    ''' Polls until state 3, stopping early on err. Any other state, including 0, keeps the loop
    ''' going until the limit.
    ''' </summary>
    Private Function KServerWaitStarted(ByVal url As String) As String

        ' 6000 iterations with a one-second sleep give about 100 minutes, plus the time each
        ' request takes. This matches the timeout text in the callers' log messages.
        For i = 1 To 6000

            Select Case KServerGetState(url)
                Case "3"
                    ' успешно запущен
                    Return "started"
                Case "err"
                    ' не удалось определить состояние; для преждевременного останова процесса запуска
                    Return "err"
            End Select

            Threading.Thread.Sleep(1000)
            ' Cancellation is checked once per poll, after the sleep. It throws out of the loop
            ' instead of returning a value.
            _token.Token.ThrowIfCancellationRequested()

        Next

        Return "timeout"
    End Function

    ''' <summary>
    ''' Polls until state 0, stopping early on err. Unlike KServerWaitStarted, it has no handling
    ''' for state 3, so a server that stays running keeps it polling until the limit.
    ''' </summary>
    Private Function KServerWaitStopped(url As String) As String
        For i = 1 To 6000

            Select Case KServerGetState(url)
                Case "0"
                    ' успешно остановлен
                    Return "stopped"
                Case "err"
                    ' не удалось определить состояние; для преждевременного останова процесса остановки
                    Return "err"
            End Select

            Threading.Thread.Sleep(1000)
            _token.Token.ThrowIfCancellationRequested()

        Next

        Return "timeout"
    End Function

    ''' <summary>
    ''' Sorts each reference volume by what is already on disk. A file with a different update
    ''' number, or one larger than expected, is deleted when isDel is set. A file of exactly the
    ''' expected size is marked IsUpdated. A smaller file records its current length when isAppend
    ''' is set. A missing file is left unchanged.
    ''' </summary>
    Private Sub AnalysisDB(ByVal toms As List(Of Tom), ByVal folderPath As String, ByVal isDel As Boolean, ByVal isAppend As Boolean, Optional IsTemp As Boolean = False)

        For Each t In toms

            ' IsTemp is only ever set to True here, never cleared.
            If IsTemp Then t.IsTemp = True

            Dim tomPath As String = Path.Combine(folderPath, t.FN)

            If File.Exists(tomPath) Then
                Dim fileUN As String = ""

                Try
                    fileUN = GetUpdateNumber(tomPath)
                Catch ex As Exception
                    Throw New OperationCanceledException("Не удалось определить № обновления БД. " & ex.Message)
                End Try

                ' Example: with FS = 1000 and a matching number, a 400-byte file gives CurrentSize
                ' = 400 when isAppend is set. A 1200-byte file is deleted when isDel is set.
                If Not String.Equals(fileUN, t.UN) Then
                    If isDel Then File.Delete(tomPath)
                Else
                    Dim tfi As New FileInfo(tomPath)
                    Dim tomSize As Long = tfi.Length

                    If tomSize = t.FS Then
                        t.IsUpdated = True
                        AddToLog($"{t.FN} > актуален.", True, True, True)
                    ElseIf tomSize > t.FS Then
                        If isDel Then File.Delete(tomPath)
                    Else
                        If isAppend Then t.CurrentSize = tomSize
                    End If
                End If

            End If

        Next

    End Sub

#Region "KS Log"

    ''' <summary>
    ''' Each failure is logged and ends the method. Only failures after the task has been parsed are
    ''' also reported to the service, and in that case the task is not closed.
    ''' </summary>
    Friend Sub ToDoKSLog()
        AddToLog("Проверка задач.", True, True, True)
        Dim td As ToDoData
        Dim resString As String

        Try

            Using w As New Net.WebClient With {
                .Proxy = _proxy,
                .Encoding = System.Text.Encoding.UTF8
            }
                Dim data As New Specialized.NameValueCollection
                data.Add("id", _Settings.RegNumber)
                w.QueryString.Add(data)
                resString = w.DownloadString(New Uri(_Settings.URL & "/Client/CheckToDoKSLog"))
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось проверить задачи. " & ex.Message, True, True, True)
            Return
        End Try

        ' A blank reply means there is no task, and nothing is logged.
        If String.IsNullOrWhiteSpace(resString) Then Return

        Try
            td = DirectCast(JSON_DeserializeToObject(resString, GetType(ToDoData)), ToDoData)
            ' A null result is turned into an exception so that it reaches the same log-and-return
            ' path as a parse failure.
            If IsNothing(td) Then Throw New Exception
        Catch ex As Exception
            AddToLog("Внимание! Не удалось десериализировать ответ: " & resString, True, True, True)
            Return
        End Try

        Dim copyPath As String = ""
        Try
            If String.IsNullOrWhiteSpace(_Settings.PathToPK) Then Throw New Exception("Не указан путь к ПК.")
            If Not Directory.Exists(Path.Combine(_Settings.PathToPK, "logs")) Then Throw New Exception("По указанному пути отсутствует папка logs.")

            ' A new GUID folder for each run keeps copies from different runs apart.
            copyPath = Path.Combine(_appDirectory, "Temp", Guid.NewGuid.ToString)
            Directory.CreateDirectory(copyPath)
            Dim tCount As Integer = 0
            ' td.P1 is converted with CDate and used as the earliest modification date. tCount is
            ' passed in and comes back as the number of files copied.
            CopyAll_DateFrom(Path.Combine(_Settings.PathToPK, "logs"), copyPath, CDate(td.P1), tCount)

            If tCount < 1 Then Throw New Exception("Нет файлов с запрошенной датой изменения.")

            Using ms As New IO.MemoryStream
                ' The archive is built entirely in memory, and the temporary folder is removed as
                ' soon as the zip exists, before the size check.
                CreateZip(copyPath, ms)

                Try
                    Directory.Delete(copyPath, True)
                Catch ex As Exception
                    AddToLog("Внимание! Не удалось удалить временный каталог. " & ex.Message, True, True, True)
                End Try

                ' The limit is 100 MB (100 × 1024 × 1024 bytes). Example: a 150 MB archive throws,
                ' the task is reported as failed, and nothing is uploaded.
                If ms.Length > 104857600 Then
                    Throw New Exception($"Размер сформированного архива - {Math.Round(ms.Length / 1024 / 1024)} МБ (превышает ограничение).")
                End If

                ' The task Id is sent with the upload, and the two empty strings are passed as
                ' they stand.
                UploadFile(ms, _Settings.URL & "/Client/UploadKSLog", "", "", CStr(td.Id))
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось выполнить задачу. " & ex.Message, True, True, True)
            ' The copies of a run that failed before zipping are removed as well.
            Try
                ' The Exists check is needed because the folder may already have been deleted
                ' after zipping, or may never have been created.
                If Directory.Exists(copyPath) Then Directory.Delete(copyPath, True)
            Catch exDel As Exception
                AddToLog("Внимание! Не удалось удалить временный каталог. " & exDel.Message, True, True, True)
            End Try
            ' The failure is reported with the exception message. The Return then skips CloseToDo,
            ' so a failed task is never closed from here.
            FailToDo_Try(CStr(td.Id), ex.Message)
            Return
        End Try

        Try

            Using w As New Net.WebClient With {
                .Proxy = _proxy,
                .Encoding = System.Text.Encoding.UTF8
            }
                ' The task is closed only after a successful upload. If closing fails, that is
                ' only logged.
                w.DownloadString(New Uri($"{_Settings.URL}/Client/CloseToDo?id={td.Id}"))
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось закрыть задачу на сервере. " & ex.Message, True, True, True)
        End Try

    End Sub

    ''' <summary>
    ''' Posts the task id and message as form values. Any error is only logged, so the call never
    ''' throws into the catch block that invokes it.
    ''' </summary>
    Friend Sub FailToDo_Try(ByVal toDoId As String, ByVal msg As String)

        Try

            Using w As New Net.WebClient With {
                .Proxy = _proxy,
                .Encoding = System.Text.Encoding.UTF8
            }
                Dim data As New Specialized.NameValueCollection
                data.Add("id", toDoId)
                data.Add("msg", msg)
                w.UploadValues(New Uri(_Settings.URL & "/Client/FailToDo"), data)
            End Using
        Catch ex As Exception
            AddToLog("Внимание! Не удалось информировать сервис о проблеме, которая возникла при выполнении задачи. " & ex.Message, True, True, True)
        End Try

    End Sub

#End Region

End Module
