' Runs the main window's lifecycle. On load it wires the progress timer, fills a missing
' registration number from the registry and checks the proxy settings. It then either starts at
' once in /timer mode or checks for a newer client on a background task, installs it and hands
' over to UpApp.exe. Closing is refused while the start button reads "Отмена", and the start
' button asks for confirmation before calling StartOrStop(0, False).
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs


Partial Public Class MainWindow
    Inherits MahApps.Metro.Controls.MetroWindow

    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The timer is set up before any branch can reach StartOrStop, so it is ready whichever
        ' path the load takes.
        AddHandler _timer.Tick, AddressOf Timer_Tick
        _timer.Interval = New TimeSpan(0, 0, 0, 0, 300)     'Таймер обновления прогресбара в 0,3 сек

        ' The registry is searched only when the saved registration number is empty or whitespace.
        If String.IsNullOrWhiteSpace(_Settings.RegNumber) Then SearchInRegedit()

        ' If the proxy check fails, the configured proxy is shown and the flyout is opened, and
        ' neither the update check nor a start happens.
        If Not NetSettingsDetect() Then
            Await ShowMessageAsync("", $"ВНИМАНИЕ! Указан недопустимый адрес прокси-сервера: {_Settings.ProxyServer}.")

            fly.IsOpen = True
        Else
            If _isTimer Then

                StartOrStop(0, False)      'Если в параметрах запуска есть ключ /timer

            Else
                Try
                    ' The check runs on a thread-pool task to keep the UI responsive, and the
                    ' outer empty Catch means a failed check or dialog leaves the window idle.
                    If Await Task.Factory.StartNew(Function() IsNeedUpdClient()) Then
                        Await ShowMessageAsync("Вышла новая версия утилиты BranoMex!",
                                               "Мы автоматизировали и этот процесс - установка новой версии BranoMex выполняется автоматически." &
                                               Environment.NewLine & "Для завершения обновления утилиты будет произведён её перезапуск, после чего вы сможете приступить к обновлению баз данных Кодекс (Renlaro).")
                        progressWindow = Await ShowProgressAsync("Пожалуйста, подождите",
                                               "Загрузка и установка новой версии BranoMex...")
                        ' errStr stays empty on success. It holds the exception message so the
                        ' progress dialog can be closed before the error is shown.
                        Dim errStr As String = ""

                        Try
                            Await Task.Factory.StartNew(Sub() UpdateClient())
                        Catch ex As Exception
                            errStr = ex.Message
                        End Try

                        If Not IsNothing(progressWindow) AndAlso progressWindow.IsOpen Then
                            Await progressWindow.CloseAsync()
                        End If

                        If Not String.IsNullOrWhiteSpace(errStr) Then
                            Await ShowMessageAsync("Не удалось установить новую версию утилиты BranoMex", errStr)
                        Else
                            ' Shutdown returns to this handler, so UpApp.exe is still launched
                            ' after it and receives "BranoMex" to restart the utility.
                            Application.Current.Shutdown()
                            Process.Start(_appDirectory & "\UpApp.exe", "BranoMex")
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub


    Private Async Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            If btnStart.Content = "Отмена" Then
                ' Cancel must be set before the Await, because the Closing event returns to WPF at
                ' the first await and a later change would be ignored.
                e.Cancel = True

                Await ShowMessageAsync("Выполняется процесс",
                                       "Дождитесь завершения процесса или отмените его, прежде чем закрыть утилиту.")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Private Async Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click
        Dim answer = Await ShowMessageAsync("", "Запустить обновление баз данных?", MessageDialogStyle.AffirmativeAndNegative,
                                       New MetroDialogSettings With {.AffirmativeButtonText = "Да",
                                                                     .NegativeButtonText = "Нет",
                                                                         .AnimateShow = True,
                                                                         .ColorScheme = MetroDialogColorScheme.Theme})
        ' Only the affirmative answer starts the update, using the same call as the /timer path.
        If answer = MessageDialogResult.Affirmative Then StartOrStop(0, False)
    End Sub


End Class
