' Handles the program's network transfers. It fetches system-information reports from the server
' at _Settings.KServerURL as XML or HTML. It posts zipped report streams as hand-built
' multipart/form-data bodies to three kinds of receivers. It also downloads update files with
' resume. Download and ReDownload call each other: each failure Download recognises ends in
' ReDownload, which records the disconnect in _connCtrl, may wait or switch server through
' ChangeDBServer, and then calls Download again, which resumes from the file's current length on
' disk. Progress, speed and remaining time are kept in module-level fields, and the two
' stopwatches are always started and stopped together.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports MahApps.Metro.Controls.Dialogs
Imports Newtonsoft.Json

Partial Module Cross_platform

    ''' <summary>
    ''' Remaining time as the string form of a TimeSpan. Download recalculates it on each buffer
    ''' once the file stopwatch has run, and the same value goes into the speed report and the log
    ''' entries.
    ''' </summary>
    Friend _residueTime As String
    ''' <summary>
    ''' Set the first time the overall download passes the threshold in Download, so the speed
    ''' report is posted and logged once; nothing here clears it.
    ''' </summary>
    Friend _isReportedSpeed As Boolean
    ''' <summary>
    ''' Bytes received across all downloads; each buffer written adds to it, and _totalBytes minus
    ''' this value is the remaining byte count shown in progress and used for the remaining time.
    ''' </summary>
    Friend _totalDownloaded As Long
    ''' <summary>
    ''' Base URI that Download combines with each tom.FN; the two fields below are the user name and
    ''' password passed to NewRequest for those downloads.
    ''' </summary>
    Friend _URIBase As String
    Friend _UserNameToBase As String
    Friend _PasswordToBase As String
    ''' <summary>
    ''' Cookie container given to both sysinfo requests, so the XML and HTML requests use the same
    ''' cookie set.
    ''' </summary>
    Private _cookiesKS As CookieContainer


    ''' <summary>
    ''' Requests the XML system-info report and returns it through resultXML. The return value is
    ''' error text, or an empty string on success. A refused connection and a second authorization
    ''' failure are logged and thrown instead, while other errors only come back as their message.
    ''' </summary>
    Private Function GetSysInfoXML(ByRef resultXML As String, Optional userName As String = "", Optional password As String = "") As String

        Try
            Dim subURL = "sysinfo/si_save_request?type=xml&include=(about)(licenses)(registration)(operupdates)(products)"
            ' The timeout is 30 * 60 * 1000 = 1,800,000 ms, that is thirty minutes, and the range
            ' start 0 requests the whole response.
            Dim request As HttpWebRequest = NewRequest(CombineUri(_Settings.KServerURL, subURL), 0, userName, password, False, 30 * 60 * 1000)
            request.CookieContainer = _cookiesKS
            Using response = DirectCast(request.GetResponse(), HttpWebResponse)

                Using sr As New StreamReader(response.GetResponseStream(), Encoding.UTF8)

                    resultXML = sr.ReadToEnd()
                End Using
            End Using
        Catch e As WebException
            ' A refused connection is not returned as text: it is logged with all three flags set
            ' and raised as a new Exception, so the caller must handle it.
            If e.Status = WebExceptionStatus.ConnectFailure Then
                AddToLog("ВНИМАНИЕ! Не удалось проверить работоспособность системы Юрист/Норматив - невозможно соединиться с Юрист-Сервером. Обратитесь в тех. поддержку.", True, True, True)
                Throw New Exception("Не удалось сформировать (ИС недоступна)")
            End If
            If e.Status = WebExceptionStatus.ProtocolError Then
                ' Status 401 and 403 take the same authorization path.
                If (CType(e.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized) OrElse (CType(e.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden) Then
                    ' An empty userName marks the first attempt, so the method calls itself once
                    ' with the fixed user name and password. On that second call userName is no
                    ' longer empty, so another 401/403 falls into the Else branch and the
                    ' recursion goes only one level deep.
                    If userName = "" Then
                        Return GetSysInfoXML(resultXML, "<SYSINFO_USER>", "<SYSINFO_PASSWORD>") 'ЭТО ШАМАНСТВО!!
                    Else
                        ' The log text walks the user through allowing the sysinfo directory
                        ' without a password for the utility's IP on the server's admin page.
                        AddToLog("ВНИМАНИЕ! Не удалось проверить работоспособность системы Юрист/Норматив из-за установленной авторизации на виртуальном каталоге sysinfo. Для того чтобы эта ошибка не повторялась, проделайте следующие действия:" & vbCrLf & "- зайдите на страницу администрирования системы: " & _Settings.KServerURL & "/admin;" & vbCrLf & "- перейдите по ссылке «Каталоги»;" & vbCrLf & "- выберите каталог /sysinfo/;" & vbCrLf & "- нажмите кнопку «Ограничения по IP»;" & vbCrLf & "- нажмите кнопку «Добавить»;" & vbCrLf & "- в поле «IP» введите: 127.0.0.1 (если утилита запускается на компьютере с Юрист-Сервером), либо укажите ip-адрес того компьютера, на котором запускается утилита;" & vbCrLf & "- в поле «Доступ» выберите «Не требуется пароль»;" & vbCrLf & "- завершив ввод, нажмите кнопку «Установить».", True, True, True)
                        Throw New Exception("Не удалось сформировать (авторизация)")
                    End If
                End If
            End If
            ' Any other WebException, including a ProtocolError with another status code, returns
            ' its message as the result and leaves resultXML unchanged.
            Return e.Message
        Catch ex As Exception
            Return ex.Message
        End Try

        ' Reached only after a successful read, so an empty return means success.
        Return ""
    End Function

    ''' <summary>
    ''' Sends the same request as GetSysInfoXML but for the HTML report, and never throws from the
    ''' request. The page goes to pkState.Html, any failure text goes to pkState.HtmlErr, and every
    ''' path returns an empty string.
    ''' </summary>
    Private Function GetSysInfoHTML(ByRef pkState As PKState, Optional userName As String = "", Optional password As String = "") As String

        Try
            Dim subURL = "sysinfo/si_save_request?type=html"
            Dim request As HttpWebRequest = NewRequest(CombineUri(_Settings.KServerURL, subURL), 0, userName, password, False, 30 * 60 * 1000)
            request.CookieContainer = _cookiesKS
            Using response = DirectCast(request.GetResponse(), HttpWebResponse)

                Using sr As New StreamReader(response.GetResponseStream(), Encoding.UTF8)

                    pkState.Html = sr.ReadToEnd()
                End Using
            End Using
        Catch e As WebException
            If e.Status = WebExceptionStatus.ConnectFailure Then
                ' Unlike the XML variant, a refused connection is recorded in pkState rather than
                ' logged and thrown.
                pkState.HtmlErr = "Не удалось сформировать (ИС недоступна)"
                Return ""
            End If
            If e.Status = WebExceptionStatus.ProtocolError Then
                If (CType(e.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized) OrElse (CType(e.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden) Then
                    ' Same one-level retry with the fixed credentials as in GetSysInfoXML; a
                    ' second 401/403 stores an authorization error instead.
                    If userName = "" Then
                        Return GetSysInfoHTML(pkState, "<SYSINFO_USER>", "<SYSINFO_PASSWORD>") 'ЭТО ШАМАНСТВО!!
                    Else
                        pkState.HtmlErr = "Не удалось сформировать (авторизация)"
                        Return ""
                    End If
                End If
            End If
            ' Other web errors keep their library message in HtmlErr.
            pkState.HtmlErr = e.Message
        Catch ex As Exception
            pkState.HtmlErr = ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Posts the zipped report in ms to the reports service as a multipart form with login,
    ''' password, specialistId and the file. It returns either the raw response text or, when that
    ''' parses as a list of SysInfoUploadResult, the first item's info. Unlike the other two upload
    ''' methods, it disposes ms after copying it, so the caller must not reuse the stream.
    ''' </summary>
    Private Function UploadToASRP(ms As MemoryStream, asru As String, asrp As String) As String
        Dim resultText As String = ""

        ' The "N" format gives the GUID as 32 hex digits without hyphens. This bare value goes
        ' into the Content-Type header below.
        Dim boundary As String = String.Format("{0:N}", Guid.NewGuid())
        ' Fixed endpoint with a 900,000 ms (fifteen-minute) timeout; the Referer names the upload
        ' page of the same service.
        Dim request As HttpWebRequest = NewRequest("https://reports.vendor.example/?module=uploadReports&action=uploadFiles", 0, "", "", True, 900000)
        request.Method = "POST"
        request.Referer = "https://reports.vendor.example/?module=uploadReports"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.KeepAlive = True

        ' In the body, each part delimiter is the header boundary with two leading hyphens, and
        ' the closing delimiter also gets two trailing hyphens, as multipart/form-data requires;
        ' the header above keeps the bare value.
        boundary = "--" & boundary

        Dim sb As New StringBuilder()
        sb.AppendLine(boundary)
        sb.AppendLine("Content-Disposition: form-data; name='login'")
        sb.AppendLine()
        sb.AppendLine(asru)
        sb.AppendLine(boundary)
        sb.AppendLine("Content-Disposition: form-data; name='password'")
        sb.AppendLine()
        sb.AppendLine(asrp)
        sb.AppendLine(boundary)
        sb.AppendLine("Content-Disposition: form-data; name='specialistId'")
        sb.AppendLine()
        ' specialistId is always sent as the literal text undefined.
        sb.AppendLine("undefined")
        sb.AppendLine(boundary)
        sb.AppendLine("Content-Disposition: form-data; name='reports[]'; filename='report'")
        sb.AppendLine("Content-Type: application/x-zip-compressed")
        ' The blank line ends the file part's headers; the zip bytes follow this text directly in
        ' the request stream.
        sb.AppendLine()
        Using stream As Stream = request.GetRequestStream()
            ' The text is encoded once for the bytes and once for the count; both give the same
            ' UTF-8 length, so the whole preamble is written.
            stream.Write(Text.Encoding.UTF8.GetBytes(sb.ToString()), 0, Text.Encoding.UTF8.GetByteCount(sb.ToString()))
            ' MemoryStream.WriteTo copies the stream's entire contents whatever its Position, so a
            ' stream left at its end after being filled is still sent in full.
            ms.WriteTo(stream)
            ms.Dispose()
            ' Closing delimiter: a new line ends the file bytes, then the boundary followed by two
            ' hyphens.
            Dim buffer() = System.Text.Encoding.UTF8.GetBytes(Environment.NewLine & boundary & "--" & Environment.NewLine)
            stream.Write(buffer, 0, buffer.Length)
        End Using


        Using response = DirectCast(request.GetResponse(), HttpWebResponse)

            Using sr As New StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                resultText = sr.ReadToEnd()
                Try
                    ' If deserializing throws, or the list is empty so First throws, the empty
                    ' Catch leaves resultText as the raw body.
                    Dim uploadResult = CType(JSON_DeserializeToObject(resultText, GetType(List(Of SysInfoUploadResult))), List(Of SysInfoUploadResult))
                    If Not IsNothing(uploadResult) Then
                        If Not IsNothing(uploadResult.First()) Then
                            If Not IsNothing(uploadResult.First().info) Then
                                If Not String.IsNullOrWhiteSpace(uploadResult.First().info) Then
                                    ' Any info starting with the success phrase is cut down to
                                    ' that phrase, so extra text after it is dropped. Other
                                    ' non-blank info is returned as is, and blank info keeps the
                                    ' raw body.
                                    If uploadResult.First().info.StartsWith("Отчёт отправлен") Then
                                        resultText = "Отчёт отправлен"
                                    Else
                                        resultText = uploadResult.First().info
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            End Using
        End Using

        Return resultText
    End Function

    ''' <summary>
    ''' Posts ms as a single file part to the URL orsh, passing orsu and orsp to NewRequest, and
    ''' returns the response body unparsed; ms is left open. The file name is built from regNumber,
    ''' e.g. 123 gives report_123.zip.
    ''' </summary>
    Private Function UploadToORS(ms As MemoryStream, orsh As String, orsu As String, orsp As String, regNumber As String) As String
        Dim resultText As String = ""

        Dim boundary As String = String.Format("{0:N}", Guid.NewGuid())
        ' Same fifteen-minute timeout as the other uploads, but the URL and credentials come from
        ' the caller.
        Dim request As HttpWebRequest = NewRequest(orsh, 0, orsu, orsp, True, 900000)
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.KeepAlive = True

        boundary = "--" & boundary

        Dim sb As New StringBuilder()
        sb.AppendLine(boundary)
        sb.AppendLine(String.Format("Content-Disposition: form-data; name=file; filename=report_{0}.zip", regNumber))
        sb.AppendLine("Content-Type: application/x-zip-compressed")
        sb.AppendLine()
        ' Same write order as UploadToASRP: preamble, then the whole MemoryStream, then the
        ' closing delimiter.
        Using stream As Stream = request.GetRequestStream()
            stream.Write(Text.Encoding.UTF8.GetBytes(sb.ToString()), 0, Text.Encoding.UTF8.GetByteCount(sb.ToString()))
            ms.WriteTo(stream)
            Dim buffer() = System.Text.Encoding.UTF8.GetBytes(Environment.NewLine & boundary & "--" & Environment.NewLine)
            stream.Write(buffer, 0, buffer.Length)
        End Using


        Using response = DirectCast(request.GetResponse(), HttpWebResponse)

            Using sr As New StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                resultText = sr.ReadToEnd()

            End Using
        End Using

        Return resultText
    End Function

    ''' <summary>
    ''' Same transfer as UploadToORS, with an id field sent before the file part; the response body
    ''' is returned unparsed and ms is left open.
    ''' </summary>
    Private Function UploadFile(ms As MemoryStream, host As String, orsu As String, orsp As String, id As String) As String
        Dim resultText As String = ""

        Dim boundary As String = String.Format("{0:N}", Guid.NewGuid())
        Dim request As HttpWebRequest = NewRequest(host, 0, orsu, orsp, True, 900000)
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.KeepAlive = True

        boundary = "--" & boundary

        Dim sb As New StringBuilder()
        sb.AppendLine(boundary)
        sb.AppendLine("Content-Disposition: form-data; name=id")
        sb.AppendLine()
        ' id is written as given, so an empty id still sends an empty field.
        sb.AppendLine(id)
        sb.AppendLine(boundary)
        ' The filename here comes from the boundary variable, which by this point already includes
        ' its two leading hyphens.
        sb.AppendLine(String.Format("Content-Disposition: form-data; name=file; filename={0}", boundary))
        sb.AppendLine("Content-Type: application/x-zip-compressed")
        sb.AppendLine()
        Using stream As Stream = request.GetRequestStream()
            stream.Write(Text.Encoding.UTF8.GetBytes(sb.ToString()), 0, Text.Encoding.UTF8.GetByteCount(sb.ToString()))
            ms.WriteTo(stream)
            Dim buffer() = System.Text.Encoding.UTF8.GetBytes(Environment.NewLine & boundary & "--" & Environment.NewLine)
            stream.Write(buffer, 0, buffer.Length)
        End Using

        Using response = DirectCast(request.GetResponse(), HttpWebResponse)

            Using sr As New StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
                resultText = sr.ReadToEnd()

            End Using
        End Using

        Return resultText
    End Function

#Region "Copying"

    ''' <summary>
    ''' Waits the given number of seconds one second at a time and checks the shared cancellation
    ''' token after each, so cancelling takes effect within about a second instead of after the
    ''' whole delay. Zero or negative seconds returns at once without a check.
    ''' </summary>
    Private Sub Sleep(seconds As Integer)
        For i As Integer = 1 To seconds
            Thread.Sleep(1000) ' Не вызывает сбоя, если поток прерывается.
            _token.Token.ThrowIfCancellationRequested()
        Next i
    End Sub

    ''' <summary>
    ''' Maps the count of consecutive empty attempts to a wait in seconds: 2 gives 10, 3 gives 60,
    ''' anything else 300. ReDownload calls it only for counts 2 to 4, so 300 is used for a count of
    ''' 4.
    ''' </summary>
    Private Function GetDelay(counter As Byte) As Integer
        Select Case counter
            Case 2
                Return 10

            Case 3
                Return 60
        End Select
        Return 300
    End Function

    ''' <summary>
    ''' Stopwatch.Start resumes rather than resets, so the per-file time adds up over retries,
    ''' matching BytesAllAttempts in the speed formula. Download always calls DownloadStopped before
    ''' calling ReDownload, so retry waits are not counted.
    ''' </summary>
    Friend Sub DownloadStarted()
        _durationFileDownload.Start()
        _durationAllDownload.Start()
    End Sub

    Friend Sub DownloadStopped()
        _durationFileDownload.Stop()
        _durationAllDownload.Stop()
    End Sub

    ''' <summary>
    ''' Downloads tom.FN from _URIBase into destPath, resuming from the file's current length. On
    ''' success it stamps the file with tom.DM and logs its size and speed. Each recognised failure
    ''' and each short file end in ReDownload, which calls this method again, so one file's retries
    ''' form a chain of nested calls limited by the disconnect count there. isDB turns on a check of
    ''' the first block of a fresh download.
    ''' </summary>
    Friend Sub Download(tom As Tom, destPath As String, isDB As Boolean)
        Dim startedBytes As Long = 0
        Dim downloadedBytes As Long = 0
        Dim bytesDownloaded As Integer

        Try
            ' With 1,000,000 bytes already on disk, startedBytes is 1,000,000, the request starts
            ' there and the file is later opened for append.
            If File.Exists(destPath) Then startedBytes = New FileInfo(destPath).Length()
            DownloadStarted()

            '\\ Производим Put в HTTP-запросе Range со значением длины уже скачанной части файла, чтобы начать закачку с разрыва
            Using response As HttpWebResponse = DirectCast(NewRequest(CombineUri(_URIBase, tom.FN), startedBytes, _UserNameToBase, _PasswordToBase, True, 100000).GetResponse(), HttpWebResponse)
                bytesDownloaded = 0

                '\\ Буфер - 65 Кбайт, чтобы вмещаться в Socket.Receive
                Dim bufferIO = New Byte(65536) {}

                ' Initial progress shows 0% for this file and the remaining bytes over all files.
                If _isGUI Then GUIUpdate(New ProgressData() With {.ProgressAmount = 0, .ProgressFileName = tom.FN, .ProgressState = "Coping", .ResidueBytes = _totalBytes - _totalDownloaded})

                Using rsrc As Stream = response.GetResponseStream()
                    bytesDownloaded = rsrc.Read(bufferIO, 0, bufferIO.Length)

                    ' An empty first read counts as an attempt that received nothing, so it raises
                    ' NullTrySequentially in ReDownload. The response is closed before the retry.
                    If bytesDownloaded <= 0 Then
                        DownloadStopped()
                        response.Close()
                        ReDownload(0, "NullData", tom, destPath, isDB)
                        Return
                    End If

                    ' The content check runs only for a database file started from byte 0, and
                    ' only until one file passes, because passing sets IsValidDB. A resumed
                    ' request starts mid-file and has no header to test.
                    If isDB AndAlso startedBytes = 0 AndAlso _connCtrl.IsValidDB = False Then
                        'Если идёт докачка - не проверяем
                        If Not Encoding.ASCII.GetString(bufferIO).StartsWith("DB") Then
                            AddToLog(String.Format("При запросе файла {0} получено несоответствующее содержимое, возможно, это связано с тем, что доступ к раздающему обновление серверу запрещён посредником (например, прокси-сервером).", tom.FN), True, True, True)
                            ' Wrong content is raised as a ConnectFailure WebException, so the
                            ' handler below treats it like an unreachable server, which ReDownload
                            ' answers by changing server.
                            Throw New WebException("", WebExceptionStatus.ConnectFailure)

                        Else
                            ' The value is bytes 33 and 34 read as a little-endian 16-bit number:
                            ' for example 16 at byte 33 and 2 at byte 34 give 2*256+16 = 528. It
                            ' is turned into a string for the comparison and the log.
                            Dim serverUN As String = bufferIO(34) * 256 + bufferIO(33)
                            If serverUN <> tom.UN Then
                                ' A mismatch sets the error flags and returns before any local
                                ' file is opened, and it does not retry, so this file is skipped.
                                _hasError = True
                                _notError = False
                                AddToLog(String.Format("{0} > файл на сервере (обн. № {1}) не соответствует требуемому (обн. № {2}).", tom.FN, serverUN, tom.UN), True, True, True)
                                DownloadStopped()
                                Return
                            Else
                                _connCtrl.IsValidDB = True
                            End If
                        End If
                    End If

                    ' Append keeps the bytes from earlier attempts when resuming; Create truncates
                    ' any existing file when starting from zero.
                    Dim fm As FileMode = IIf(startedBytes > 0, FileMode.Append, FileMode.Create)

                    Using localStream = New FileStream(destPath, fm, FileAccess.Write, FileShare.ReadWrite)
                        While bytesDownloaded > 0
                            ' Checked before each write, so a cancelled download stops between
                            ' buffers; the OperationCanceledException is not caught in this method
                            ' and reaches the caller.
                            _token.Token.ThrowIfCancellationRequested()

                            localStream.Write(bufferIO, 0, bytesDownloaded)

                            downloadedBytes += bytesDownloaded
                            ' BytesAllAttempts counts this file's bytes over every retry, while
                            ' downloadedBytes counts only this attempt and tells ReDownload
                            ' whether the attempt received anything.
                            _connCtrl.BytesAllAttempts = _connCtrl.BytesAllAttempts + bytesDownloaded
                            _totalDownloaded += bytesDownloaded

                            Dim residueBytes As Long
                            residueBytes = _totalBytes - _totalDownloaded

                            Dim speed As Decimal
                            If _durationFileDownload.Elapsed.TotalSeconds > 0 Then
                                ' Speed is the bytes of all attempts divided by the per-file
                                ' stopwatch seconds, and remaining time is remaining bytes divided
                                ' by that speed. Example: 20,971,520 bytes in 16 s is 1,310,720
                                ' B/s, which converts to 10 Mbit/s, and 131,072,000 remaining
                                ' bytes give 100 s, shown as 00:01:40.
                                speed = _connCtrl.BytesAllAttempts / _durationFileDownload.Elapsed.TotalSeconds
                                _residueTime = (TimeSpan.FromSeconds(Math.Round(residueBytes / speed, 0))).ToString()
                                speed = Math.Round((speed / 1024) / 1024 * 8, 1) 'Скорость в Мбит/сек
                            End If

                            ' The percentage includes the resumed part: (startedBytes +
                            ' downloadedBytes) / tom.FS * 100. For example, 1,000,000 + 500,000 of
                            ' 3,000,000 gives 50.
                            If _isGUI Then GUIUpdate(New ProgressData() With {.ProgressAmount = CInt(((startedBytes + downloadedBytes) / CDbl(tom.FS)) * 100), .ProgressFileName = tom.FN, .ProgressState = "Coping",
                                                     .Speed = speed, .ResidueBytes = residueBytes, .ResidueTime = _residueTime})

                            ' The threshold is 50 * 1024 * 1000 = 51,200,000 bytes overall. The
                            ' flag is set before posting, so the report is sent at most once even
                            ' if posting fails.
                            If _totalDownloaded > 50 * 1024 * 1000 AndAlso Not _isReportedSpeed Then
                                _isReportedSpeed = True
                                Try
                                    Using wc = New WebClient()
                                        wc.Proxy = _proxy
                                        wc.Encoding = Encoding.UTF8
                                        Dim postData As New Specialized.NameValueCollection
                                        postData.Add("client", _strGUID)
                                        ' Average speed is overall kilobytes divided by the
                                        ' overall stopwatch seconds, while the other values are
                                        ' sent in kilobytes.
                                        postData.Add("averageSpeed", Math.Round(_totalDownloaded / 1024 / _durationAllDownload.Elapsed.TotalSeconds))
                                        postData.Add("len", Math.Round(_totalDownloaded / 1024))
                                        postData.Add("residue", Math.Round((_totalBytes - _totalDownloaded) / 1024))
                                        postData.Add("residueTime", _residueTime)
                                        ' The post is started asynchronously, and the empty Catch
                                        ' ignores any exception raised while starting it, so the
                                        ' download carries on.
                                        wc.UploadValuesAsync(New Uri(_Settings.URL & "/Client/Report"), postData)
                                    End Using
                                Catch
                                End Try
                                AddToLog(String.Format("Примерное время скачивания {0} на скорости {1} Мбит/сек.", _residueTime, speed), True, True, True)
                            End If

                            '\\ продолжить чтение
                            bytesDownloaded = rsrc.Read(bufferIO, 0, bufferIO.Length)
                        End While
                    End Using
                End Using
            End Using

            ' Stopped before the length check, because the Else branch may go straight into
            ' ReDownload and its waits.
            DownloadStopped()

            '\\ продолжить грузить, пока не будет скачано потребное кол-во
            If New FileInfo(destPath).Length >= tom.FS Then

                ' Reaching tom.FS counts as complete, and the file's modification time is set to
                ' tom.DM.
                File.SetLastWriteTime(destPath, tom.DM)

                ' Adds a summary of recovered disconnects to the success message.
                If _connCtrl.DisconnectTotal > 0 Then _connCtrl.Msg = String.Format(" Восстановлены разрывы соединения: {0}.", _connCtrl.GetDisconnects())

                Dim msg = ""
                ' When the bytes counted over all attempts equal tom.FS, the whole file came over
                ' the network. Otherwise part of it already existed, and the message shows how
                ' much was added out of the total.
                If tom.FS = _connCtrl.BytesAllAttempts Then
                    msg = String.Format("{0} > загружен новый ({1:N0} КБ) - {2} Мбит/с.{3}", tom.FN, Math.Round(_connCtrl.BytesAllAttempts / 1024), Math.Round(_connCtrl.BytesAllAttempts / 1024 / 1024 * 8 / _durationFileDownload.Elapsed.TotalSeconds, 1), _connCtrl.Msg)
                Else
                    msg = String.Format("{0} > загружен новый (докачано {1:N0} КБ из {2:N0} КБ) - {3} Мбит/с.{4}", tom.FN, Math.Round(_connCtrl.BytesAllAttempts / 1024), Math.Round(tom.FS / 1024), Math.Round(_connCtrl.BytesAllAttempts / 1024 / 1024 * 8 / _durationFileDownload.Elapsed.TotalSeconds, 1), _connCtrl.Msg)
                End If

                ' A file longer than tom.FS still counts as complete but gets a warning about
                ' possible damage.
                If New FileInfo(destPath).Length > tom.FS Then msg += " Внимание! Возможно, файл повреждён, рекомендуем проверить целостность БД."

                AddToLog(msg, True, True, False)
                ' The first entry has no remaining time and the second adds it; the two calls
                ' differ in their last three flags.
                AddToLog(String.Format("{0} Осталось скачивать {1}.", msg, _residueTime), False, False, True)

            Else
                ' The stream ended without an error but the file is still short. Passing
                ' downloadedBytes lets ReDownload reset the empty-attempt count if this attempt
                ' received data.
                ReDownload(downloadedBytes, "NullData", tom, destPath, isDB)
            End If

        Catch ex As IOException
            DownloadStopped()

            ' Premature end and unexpected EOF are recognised by message text in English or
            ' Russian only; messages in any other language fall through to the later branches.
            If ex.Message.StartsWith("The response ended prematurely") OrElse ex.Message.StartsWith("Ответ закончился преждевременно") Then
                AddToLog("Восстановление после ошибки: ResponseEndedPrematurely.", True, True, True)
                ReDownload(downloadedBytes, "ResponseEndedPrematurely", tom, destPath, isDB)

            ElseIf ex.Message.StartsWith("Unexpected EOF or 0 bytes") OrElse ex.Message.StartsWith("Неожиданный EOF или 0 байт") Then
                AddToLog("Восстановление после ошибки: UnexpectedEOF.", True, True, True)
                ReDownload(downloadedBytes, "UnexpectedEOF", tom, destPath, isDB)

            ElseIf ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is SocketException Then
                Dim exc = CType(ex.InnerException, SocketException)
                ' 10054 and 10053 are the Windows socket codes for a connection reset by the peer
                ' and one aborted by the host, while 104 and 110 are the Linux codes for reset and
                ' timed out. Any other socket code is logged and rethrown.
                If exc.ErrorCode = 10054 Then
                    ReDownload(downloadedBytes, "ConnectionReset", tom, destPath, isDB)
                ElseIf exc.ErrorCode = 10053 Then
                    ReDownload(downloadedBytes, "ConnectionReset", tom, destPath, isDB)
                ElseIf exc.ErrorCode = 104 Then
                    ReDownload(downloadedBytes, "ConnectionReset104", tom, destPath, isDB)
                ElseIf exc.ErrorCode = 110 Then
                    ReDownload(downloadedBytes, "ConnectionTimedOut", tom, destPath, isDB)
                Else
                    AddToLog(String.Format("SocketException error code: {0}.", exc.ErrorCode), True, True, True)
                    Throw
                End If
            Else
                ' An IOException without a known message or socket cause is not retried.
                Throw
            End If

        Catch ex As WebException
            DownloadStopped()

            ' Each listed status goes to ReDownload under its own reason name, and that name
            ' decides there whether the server is changed or a delay is applied.
            If ex.Status = WebExceptionStatus.ConnectFailure Then
                ReDownload(downloadedBytes, "ConnectFailure", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ConnectionClosed Then
                ReDownload(downloadedBytes, "ConnectionClosed", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.KeepAliveFailure Then
                ReDownload(downloadedBytes, "KeepAliveFailure", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ReceiveFailure Then
                ReDownload(downloadedBytes, "ReceiveFailure", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.RequestCanceled Then
                ReDownload(downloadedBytes, "RequestCanceled", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.SendFailure Then
                ReDownload(downloadedBytes, "SendFailure", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.Timeout Then
                ReDownload(downloadedBytes, "Timeout", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.NameResolutionFailure Then
                ReDownload(downloadedBytes, "NameResolutionFailure", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.InternalServerError Then
                ReDownload(downloadedBytes, "InternalServerError", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.BadGateway Then
                ReDownload(downloadedBytes, "BadGateway", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.GatewayTimeout Then
                ReDownload(downloadedBytes, "GatewayTimeout", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Unauthorized Then
                ReDownload(downloadedBytes, "Unauthorized", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.Forbidden Then
                ReDownload(downloadedBytes, "Forbidden", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.ServiceUnavailable Then
                ReDownload(downloadedBytes, "ServiceUnavailable", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.NotFound Then
                ' Not found is also logged with the file name before retrying, which changes the
                ' server.
                AddToLog(tom.FN & " > " & ex.Message, True, True, True)
                ReDownload(downloadedBytes, "NotFound", tom, destPath, isDB)

            ElseIf ex.Status = WebExceptionStatus.ProtocolError AndAlso CType(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.RequestedRangeNotSatisfiable Then
                ' A 416 answers a Range start at or past the end of the server's file. It ends the
                ' download with OperationCanceledException instead of retrying.
                Throw New OperationCanceledException(tom.FN & " > " & ex.Message)

            ElseIf ex.Message.Contains("No route to host") Then
                ' No route to host is matched by message text because it has no status of its own
                ' in this chain.
                ReDownload(downloadedBytes, "NoRouteToHost", tom, destPath, isDB)

            Else
                ' Any other web error is rethrown to the caller without a retry.
                Throw
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Records the reason, then either changes server or waits according to the run of empty
    ''' attempts, and finally calls Download again. The 251st disconnect throws
    ''' OperationCanceledException with the disconnect summary instead.
    ''' </summary>
    Private Sub ReDownload(downloadedBytes As Long, why As String, tom As Tom, destPath As String, isDB As Boolean)

        _connCtrl.AddDisconnect(why)
        _connCtrl.DisconnectTotal += 1
        If _connCtrl.DisconnectTotal > 250 Then
            Throw New OperationCanceledException(String.Format("Превышено допустимое количество разрывов соединения для одного файла: {0}.", _connCtrl.GetDisconnects()))
        End If

        ' These reasons point at the server rather than the line, so ChangeDBServer runs at once,
        ' with no wait and no change to NullTrySequentially.
        If why = "ConnectFailure" OrElse why = "Unauthorized" OrElse why = "Forbidden" OrElse why = "ServiceUnavailable" OrElse why = "NotFound" OrElse why = "InternalServerError" OrElse why = "NoRouteToHost" Then
            ChangeDBServer()
        Else
            ' An attempt that received any bytes resets the count of consecutive empty attempts;
            ' an empty attempt raises it.
            If downloadedBytes > 0 Then
                _connCtrl.NullTrySequentially = 0
            Else
                _connCtrl.NullTrySequentially += 1
            End If

            ' Trace of consecutive empty attempts: the first retries at once, the second waits 10
            ' s, the third 60 s, the fourth 300 s, and the fifth and later change server with no
            ' wait. The count stays above 4 until an attempt receives data.
            If _connCtrl.NullTrySequentially > 1 AndAlso _connCtrl.NullTrySequentially < 5 Then
                AddToLog(String.Format("Неполадки с соединением ({0}), следующая попытка через {1} секунд.", why, GetDelay(_connCtrl.NullTrySequentially)), True, True, True)
                Sleep(GetDelay(_connCtrl.NullTrySequentially))
                AddToLog("Продолжаем.", True, True, True)
            ElseIf _connCtrl.NullTrySequentially > 4 Then
                ChangeDBServer()
            End If
        End If

        ' The retry reads the file length again, so bytes written by the failed attempt are kept
        ' and the new request resumes after them.
        Download(tom, destPath, isDB)
    End Sub

#End Region


End Module
