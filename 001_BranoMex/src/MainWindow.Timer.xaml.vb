' Handles the timer button, which switches a scheduled start of the update run on or off. When the
' timer is active, a click asks for confirmation and stops _timer. When it is inactive, the
' settings are validated, the modal TimerWindow is shown over a blurred main window, and timerOn
' is read again after it closes. If timerOn is set, the proxy settings and the update server are
' checked before _timer is started. If a newer client version exists, it is installed and the
' utility restarted instead. timerOn is cleared on each path that does not start _timer.
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.Xml.Serialization
Imports Ionic.Zip
Imports System.Windows
Imports System.Windows.Threading
Imports System.Threading.Tasks
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits MetroWindow
#Region "Запуск по таймеру"
    Private Async Sub btnTimer_Click(sender As Object, e As RoutedEventArgs)
        ' Confirming restores the off style, the tooltip and the manual start button; answering No
        ' leaves the timer running.
        If timerOn Then
            Dim result As MessageDialogResult = Await DialogManager.ShowMessageAsync(Me, "", "Отменить запуск по таймеру?",
            MessageDialogStyle.AffirmativeAndNegative, New MetroDialogSettings() With {.AffirmativeButtonText = "Да", .NegativeButtonText = "Нет", .AnimateShow = True, .ColorScheme = MetroDialogColorScheme.Theme})
            If result = MessageDialogResult.Affirmative Then
                _timer.Stop()
                timerOn = False
                btnTimer.Style = FindResource("btnTimerOff")
                btnTimer.ToolTip = "Включить запуск по таймеру..."
                btnStart.IsEnabled = True
            End If
        Else
            'Проверяем настройки перед включением таймера.
            Dim errMsg As String = IsConfigValid(False)
            ' IsConfigValid returns blank text when the settings are usable; any other text is
            ' shown as the error and the timer stays off.
            If Not String.IsNullOrWhiteSpace(errMsg) Then
                Await DialogManager.ShowMessageAsync(Me, "", errMsg, MessageDialogStyle.Affirmative, Nothing)
            Else
                'На время показа экрана таймера ставим размытие.
                Dim blur = New Effects.BlurEffect
                ' A white mask at full opacity keeps the whole window visible while the radius-5
                ' blur softens it behind the modal timer screen.
                blur.Radius = 5
                Dim opacityMask = New SolidColorBrush(Colors.White)
                opacityMask.Opacity = 1
                Me.OpacityMask = opacityMask
                Me.Effect = blur

                'Показываем экран таймера.
                Dim timerDialog As New TimerWindow
                timerDialog.Owner = Me
                timerDialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                ' ShowDialog does not return until the timer screen closes, so timerOn is checked
                ' only after that.
                timerDialog.ShowDialog()

                'После закрытия экрана таймера - выключаем эффекты размытия фона.
                Me.Effect = Nothing
                Me.OpacityMask = Nothing

                'Если запуск по таймеру был включен на экране таймера...
                If timerOn Then
                    'Проверяем полноту настроек.
                    If Not NetSettingsDetect() Then
                        ' A failed network settings check clears the flag, reports the configured
                        ' proxy, opens the settings flyout and leaves the button in its off state.
                        timerOn = False

                        Await DialogManager.ShowMessageAsync(Me, "", String.Format("ВНИМАНИЕ! Указан недопустимый адрес прокси-сервера: {0}.", _Settings.ProxyServer) & Environment.NewLine & Environment.NewLine &
                                      "Прежде чем включить таймер, мы должны проверить соединение с сервером обновлений и актуальность версии BranoMex.", MessageDialogStyle.Affirmative, Nothing)

                        'Открываем окно настроек.
                        fly.IsOpen = True

                        Exit Sub
                    End If

                    'Проверяем соединение с сервером обновлений.
                    errMsg = ""
                    ' A non-blank errMsg from here on marks a failed server check, so it is reset
                    ' before the check.
                    Dim isNeedUpdate As Boolean = False

                    Try
                        progressWindow = Await DialogManager.ShowProgressAsync(Me, "Пожалуйста, подождите", "Проверка соединения с сервером обновлений...", False, Nothing)
                        ' The version check runs on a worker thread so the progress dialog keeps
                        ' updating; an exception disarms the timer and its message is shown below.
                        isNeedUpdate = Await Task.Factory.StartNew(Function() IsNeedUpdClient())
                    Catch ex As Exception
                        timerOn = False
                        errMsg = ex.Message
                    End Try
                    ' The progress dialog is closed only when it exists and is still open, whether
                    ' the check succeeded or failed.
                    If Not IsNothing(progressWindow) Then
                        If progressWindow.IsOpen Then
                            Await progressWindow.CloseAsync()
                        End If
                    End If

                    If Not String.IsNullOrWhiteSpace(errMsg) Then
                        Await DialogManager.ShowMessageAsync(Me, "Проверьте настройки подключения", "Прежде чем включить таймер, мы должны проверить соединение с сервером обновлений и актуальность версии BranoMex." & Environment.NewLine & Environment.NewLine & errMsg, MessageDialogStyle.Affirmative, Nothing)
                    Else
                        If isNeedUpdate Then
                            'Если вышла новая версия клиента - производим обновление.
                            timerOn = False
                            Await DialogManager.ShowMessageAsync(Me, "Вышла новая версия утилиты BranoMex!",
                                "Сейчас автоматически будет загружена и установлена новая версия BranoMex. Для завершения обновления утилиты будет произведён её перезапуск, после чего Вы сможете включить таймер для запуска обновления баз данных Кодекс (Техэсперт) в назначенное время.", MessageDialogStyle.Affirmative, Nothing)

                            progressWindow = Await DialogManager.ShowProgressAsync(Me, "Пожалуйста, подождите", "Загрузка и установка новой версии BranoMex...", False, Nothing)

                            Try
                                ' UpdateClient also runs off the UI thread; a failure keeps the
                                ' current version running and shows the error.
                                Await Task.Factory.StartNew(Sub() UpdateClient())
                            Catch ex As Exception
                                errMsg = ex.Message
                            End Try
                            If Not IsNothing(progressWindow) Then
                                If progressWindow.IsOpen Then
                                    Await progressWindow.CloseAsync()
                                End If
                            End If

                            If Not String.IsNullOrWhiteSpace(errMsg) Then
                                Await DialogManager.ShowMessageAsync(Me, "Не удалось установить новую версию утилиты BranoMex", errMsg, MessageDialogStyle.Affirmative, Nothing)
                            Else
                                'Перезапускаем утилиту.
                                Windows.Application.Current.Shutdown()
                                ' Shutdown is requested first, then UpApp.exe in the application
                                ' directory is started with the argument BranoMex.
                                Process.Start(_appDirectory & "\UpApp.exe", "BranoMex")
                            End If
                        Else
                            btnTimer.Style = FindResource("btnTimerOn")
                            Dim ts As New TimeSpan(_Settings.StartHours, _Settings.StartMinutes, 0)
                            ' Hours and minutes are padded to two digits, so StartHours 7 and
                            ' StartMinutes 5 give the tooltip time 07:05.
                            btnTimer.ToolTip = String.Format("Запуск будет произведён в {0:D2}:{1:D2}", ts.Hours, ts.Minutes)
                            ' Disabling btnStart blocks a manual start while the scheduled one is
                            ' pending; cancelling the timer above enables it again.
                            _timer.Start()
                            btnStart.IsEnabled = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub
#End Region

End Class
