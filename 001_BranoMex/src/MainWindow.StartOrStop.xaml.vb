' Starts or cancels the main processing run from one entry point, chosen by the start button's
' current caption. Cancelling asks for confirmation and signals the shared cancellation token.
' Starting turns off the timer, checks the configuration and proxy settings, and can run CheckPK.
' It then locks the interface around the awaited StartProcess call.
Imports System.Windows
Imports MahApps.Metro.Controls.Dialogs

Partial Public Class MainWindow
    Inherits MahApps.Metro.Controls.MetroWindow

    Private Async Sub StartOrStop(ByVal operation As Byte, Optional ByVal isPK As Boolean = False)

        ' The caption works as the running-state flag: during a run it shows the cancel text.
        If btnStart.Content = "Отмена" Then
            Dim result = Await DialogManager.ShowMessageAsync(Me, "", "Остановить процесс?",
                                                              MessageDialogStyle.AffirmativeAndNegative,
                                                              New MetroDialogSettings With {
                                                              .AffirmativeButtonText = "Да",
                                                              .NegativeButtonText = "Нет",
                                                              .AnimateShow = True,
                                                              .ColorScheme = MetroDialogColorScheme.Theme
                                                              })

            If result <> MessageDialogResult.Affirmative Then Return

            ' Cancelling only signals the token; the awaited StartProcess in the start branch then
            ' returns.
            If Not IsNothing(_token) Then _token.Cancel()
        Else '===== Start =====
            ' A manual start turns off the timer-triggered launch.
            _timer.Stop()
            timerOn = False
            btnTimer.Style = CType(FindResource("btnTimerOff"), Style)
            btnTimer.ToolTip = "Включить запуск по таймеру..."
            btnStart.IsEnabled = True
            ' IsConfigValid returns an error message, and an empty or whitespace message means the
            ' configuration passed.
            Dim invalid = IsConfigValid(isPK)

            If Not String.IsNullOrWhiteSpace(invalid) Then
                Await DialogManager.ShowMessageAsync(Me, "", invalid)
                Return
            End If

            Try
                If Not NetSettingsDetect() Then
                    Await DialogManager.ShowMessageAsync(Me, "", String.Format("ВНИМАНИЕ! Указан недопустимый адрес прокси-сервера: {0}.", _Settings.ProxyServer))
                    ' Opens the settings flyout so the proxy address can be corrected.
                    fly.IsOpen = True
                    Return
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
                Return
            End Try

            If isPK AndAlso Not Await CheckPK() Then Return
            GUIActivate(False)
            Await StartProcess(operation, progress)
            GUIActivate(True)
        End If

    End Sub


End Class
