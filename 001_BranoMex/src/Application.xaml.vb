' Starts the program in one of two modes chosen by the command line: an interactive window, or an
' unattended run when "start" or "START" is passed. Before either mode it forces Russian culture,
' opens a timestamped log file, claims a machine-wide mutex, loads settings and configures TLS for
' later web requests. In unattended mode it checks the network and config settings, then either
' starts the update process or, when another copy already holds the mutex, only sends logs and a
' report. Every path ends in Shutdown, and errors are logged and shown only in window mode.
Imports System.IO
Imports System.Net
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Builds a new AssemblyInfo on every read, taken from the running assembly.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property

    ''' <summary>
    ''' Named machine-wide mutex. It is kept in a field so that it lives, and stays owned by this
    ''' process, until the application exits.
    ''' </summary>
    Dim mut As Mutex

    ''' <summary>
    ''' Async Sub handler, so the Await on the update process finishes before the closing Shutdown
    ''' call runs.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup

        'устанавливаем шаблон региональных настроек (дата и число) - формат ru-RU по умолчанию
        Try
            ' Keeps the original culture before both thread cultures are switched. A failure here
            ' is ignored and startup continues.
            _defaultCulture = CultureInfo.CurrentCulture : Thread.CurrentThread.CurrentCulture = _ruCulture
            Thread.CurrentThread.CurrentUICulture = _ruCulture
        Catch ex As Exception
        End Try

        _appDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Each run gets its own log name, built from day.month.year hour-minute-second
        ' millisecond.
        _logFile = Path.Combine(_appDirectory,
                                "Logs",
                                $"{Date.Now.Day}.{Date.Now.Month}.{Date.Now.Year} {Date.Now.Hour}-{Date.Now.Minute}-{Date.Now.Second} {Date.Now.Millisecond}.log")

        _isTimer = e.Args.Contains("timer")
        ' The check is case-sensitive, so an argument such as "Start" still opens the window.
        _isGUI = Not e.Args.Contains("start") AndAlso Not e.Args.Contains("START")

        'проверяем в каталоге приложения папку Logs и создаём ее при отсутствии
        Try
            ' The Logs folder must exist before AddToLog writes anything. If it cannot be created,
            ' the error goes to the Windows Application event log and the program stops.
            Directory.CreateDirectory(Path.Combine(_appDirectory, "Logs"))
            AddToLog("Запуск BranoMex.", True, True, True)
        Catch ex As Exception
            If _isGUI Then
                Try
                    MsgBox(String.Format("Утилита должна иметь возможность создания файлов в папке {0}. {1}",
                                         Path.Combine(_appDirectory, "Logs"),
                                         Environment.NewLine + Environment.NewLine + ex.Message),
                           vbExclamation)
                Catch
                End Try
            End If
            Using Log As New System.Diagnostics.EventLog("Application")
                Log.Source = "Application"
                Log.WriteEntry($"BranoMex error: {ex.Message}", EventLogEntryType.Error)
            End Using
            Shutdown()
            Exit Sub
        End Try

        Try
            Dim createdNew As Boolean
            Try
                ' If the mutex cannot be created, createdNew stays False, so the run is treated as
                ' if another copy were running.
                mut = New Mutex(True, "Global\BranoMex", createdNew)
            Catch ex As Exception
                AddToLog(ex.Message, True, True, True)
            End Try

            ' Settings from the earlier version are brought over only once, because the flag is
            ' cleared and saved at once.
            If My.Settings.UpgradeRequired Then
                My.Settings.Upgrade() : My.Settings.UpgradeRequired = False : My.Settings.Save()
            End If

            ' Defaults are set before ConfigRead, and LoopProtection runs only after the config
            ' has been read.
            ConfigDefaults()

            ConfigRead()
            LoopProtection()

            Try
                'инициируем настройки протокола TLS 
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls
                ' Tls11 and Tls12 are added only when the enum defines values 768 and 3072. The
                ' raw value 12288 is added only when the enum has a member with it, so older
                ' frameworks still run with plain Tls.
                For Each enumValue As SecurityProtocolType In [Enum].GetValues(GetType(SecurityProtocolType))
                    If enumValue.GetHashCode = 768 Then ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls11
                    If enumValue.GetHashCode = 3072 Then ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
                    If enumValue.GetHashCode = 12288 Then ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or CType(12288, SecurityProtocolType)
                Next
            Catch ex As NotSupportedException
                AddToLog($"Внимание! Во время настройки протокола безопасности возникла ошибка. {ex.Message}", True, True, True)
            End Try
            ' A server certificate is accepted only when validation reports no policy errors.
            ServicePointManager.ServerCertificateValidationCallback = Function(sndr As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) sslPolicyErrors = Net.Security.SslPolicyErrors.None

            If _isGUI Then
                '1. вызываем GUI
                If Not createdNew Then Throw New Exception("ВНИМАНИЕ! Уже запущена другая копия утилиты.")
                ' Tooltips stay visible for 30000 ms. Exit Try skips every unattended step and
                ' goes straight to Shutdown once the modal window closes.
                ToolTipService.ShowDurationProperty.OverrideMetadata(GetType(UIElement), New FrameworkPropertyMetadata(30000))
                Dim mainWindow As New MainWindow : mainWindow.ShowDialog() : Exit Try
            End If

            '2. проверяем настройки связи и выходим из процесса при некорректных
            If Not NetSettingsDetect() Then Throw New OperationCanceledException($"ВНИМАНИЕ! Указан недопустимый адрес прокси-сервера: {_Settings.ProxyServer}.")

            ' An empty or whitespace result means the config is usable. Any other text is the
            ' reason it is not.
            Dim checkConfig As String = IsConfigValid(False)
            If Not String.IsNullOrWhiteSpace(checkConfig) Then
                Throw New OperationCanceledException($"ВНИМАНИЕ! Нерабочая конфигурация в Config.ini. {checkConfig}")
            End If

            '3. уже запущена другая копия утилиты: отправка отчётов и выход
            If Not createdNew Then
                AddToLog("ВНИМАНИЕ! Уже запущена другая копия утилиты.", True, True, True)
                Try : AddToLog($"Часовой пояс: {TimeZoneInfo.Local.DisplayName}.", True, True, True) : Catch ex As Exception : End Try
                ' The URL is trimmed and compared without regard to case against the two standard
                ' addresses. Any other value is only logged, not rejected.
                _Settings.URL = _Settings.URL.Trim
                If _Settings.URL.ToUpper <> "HTTP://SOLRATRA.RU" AndAlso _Settings.URL.ToUpper <> "HTTPS://SOLRATRA.RU" Then
                    AddToLog($"ВНИМАНИЕ! Указан нестандартный сервер обновлений: {_Settings.URL}.", True, True, True)
                End If
                AddToLog($"Версия утилиты BranoMex для Windows: {My.Application.Info.Version.Major}.{My.Application.Info.Version.Minor}.{My.Application.Info.Version.Build}.", True, True, True)
                'сразу отправляем лог Кодекс-Серверу
                ToDoKSLog()
                'отправляем отчёт на веб-сервер
                If Not String.IsNullOrWhiteSpace(_Settings.KServerURL) Then
                    ' The credentials start empty, so if GetReportAuth fails, HealthControl still
                    ' runs with whatever values are left.
                    Dim asrpUser As String = "", asrpPassword As String = "", orsHost As String = "", orsUser As String = "", orsPassword As String = ""
                    Try : GetReportAuth(asrpUser, asrpPassword, orsHost, orsUser, orsPassword) : Catch ex As Exception : AddToLog(ex.Message, True, True, True) : End Try
                    HealthControl(asrpUser, asrpPassword, 0, orsHost, orsUser, orsPassword)
                End If

                ' The empty message exits through the Catch without adding a blank log line, but
                ' "Процесс прерван." is still logged.
                Throw New OperationCanceledException("")
            End If

            '4. запуск обновления
            Await StartProcess(0, Nothing)
        Catch ex As Exception
            If ex.Message <> "" Then AddToLog(ex.Message, True, True, True)
            If _isGUI Then
                Try : MsgBox(ex.Message, vbExclamation) : Catch : End Try
            End If
            AddToLog("Процесс прерван.", True, True, True)
        End Try

        Shutdown()
    End Sub

End Class
