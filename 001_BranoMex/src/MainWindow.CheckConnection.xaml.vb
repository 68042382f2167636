' Checks the configured server's web address when a button is clicked, authenticates, reads the
' server's state code and offers to switch it between user-service and maintenance modes through
' MahApps Metro dialogs. Every step reads the same setting, _Settings.KServerURL, and runs in a
' fixed order: address validation, then SetKServerPass, then KServerAuth, and only after
' successful authentication KServerGetState. Also defines a WPF value converter that negates
' Boolean bindings.
Imports System.ServiceProcess
Imports MahApps.Metro
Imports System.Text
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.IO
Imports Ionic.Zip
Imports System.Windows
Imports System.Windows.Data
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http


Partial Public Class MainWindow
    Inherits MetroWindow

    ''' <summary>
    ''' Async Sub event handler, so each dialog is awaited on the UI thread before the next step
    ''' runs.
    ''' </summary>
    Private Async Sub btnCheckConnection_Click(ByVal senderObject As Object, ByVal e As RoutedEventArgs)
        ' A missing, empty or whitespace-only address stops the handler before any server call.
        If String.IsNullOrWhiteSpace(_Settings.KServerURL) = True Then
            Await DialogManager.ShowMessageAsync(Me, "", "Для проверки связи с Кодекс-Сервером укажите его веб-адрес.")
            Exit Sub
        Else
            ' The match is case-insensitive because of ToLower, and it is a substring test, so any
            ' address containing this host name is rejected.
            If _Settings.KServerURL.ToLower.Contains("solratra.ru") Then
                Await DialogManager.ShowMessageAsync(Me, "", "Должен быть указан не сервер обновлений solratra.ru, а веб-адрес обновляемого Кодекс-Сервера.")
                Exit Sub
            Else
                ' Runs on every click, before authentication is attempted.
                SetKServerPass()

                ' KServerAuth returns a string code: "-1" means authentication failed and "err"
                ' means the server could not be reached. Any other value counts as success and
                ' leads on to the state query.
                Select Case KServerAuth(_Settings.KServerURL)
                    Case "-1"
                        Await DialogManager.ShowMessageAsync(Me, "Упс о_О", "На Кодекс-Сервере не пройдена авторизация, проверьте пароль!")
                    Case "err"
                        Await DialogManager.ShowMessageAsync(Me, "Упс о_О", "Кодекс-Сервер недоступен! Либо его адрес указан неверно, либо его служба остановлена." & Environment.NewLine & Environment.NewLine &
                                                                    "Для того чтобы во время обновления Кодекс-Сервер автоматически переводился из режима обслуживания пользователей в режим тех. обслуживания (и обратно), его служба должна быть запущена.")
                    Case Else
                        ' The state codes map as follows: "0" is maintenance mode, "1" is
                        ' switching to user service, "2" is switching to maintenance, "3" is user
                        ' service, and "err" means unreachable. Any other code matches no case and
                        ' shows nothing.
                        Select Case KServerGetState(_Settings.KServerURL)
                            Case "0"
                                Dim answer = Await DialogManager.ShowMessageAsync(Me, "Соединение установлено", "Сервер находится в режиме тех. обслуживания." & Environment.NewLine & Environment.NewLine &
                                                                              "Хотите перевести сервер в режим обслуживания пользователей (запустить)?",
                                                                              MessageDialogStyle.AffirmativeAndNegative,
                                                                              New MetroDialogSettings() With {.AffirmativeButtonText = "Да", .NegativeButtonText = "Нет", .AnimateShow = True, .ColorScheme = MetroDialogColorScheme.Theme})
                                ' Only the affirmative button triggers a change. A negative answer
                                ' leaves the server as it is.
                                Select Case answer
                                    Case MessageDialogResult.Affirmative
                                        ' Called without Await, and its return value is not used,
                                        ' so the user gets no confirmation dialog.
                                        KServerStart(_Settings.KServerURL)
                                    Case MessageDialogResult.Negative
                                        'nothing
                                End Select
                            Case "1"
                                Await DialogManager.ShowMessageAsync(Me, "Соединение установлено", "В данный момент сервер переводится в режим обслуживания пользователей (запускается).")
                            Case "2"
                                Await DialogManager.ShowMessageAsync(Me, "Соединение установлено", "В данный момент сервер переводится в режим тех. обслуживания.")
                            Case "3"
                                Dim answer = Await DialogManager.ShowMessageAsync(Me, "Соединение установлено", "Сервер находится в режиме обслуживания пользователей (запущен)." & Environment.NewLine & Environment.NewLine &
                                                                                 "Хотите перевести сервер в режим тех. обслуживания (приостановить)?",
                                                                                 MessageDialogStyle.AffirmativeAndNegative,
                                                                                 New MetroDialogSettings() With {.AffirmativeButtonText = "Да", .NegativeButtonText = "Нет", .AnimateShow = True, .ColorScheme = MetroDialogColorScheme.Theme})
                                Select Case answer
                                    Case MessageDialogResult.Affirmative
                                        ' Mirrors the "0" branch: a "Yes" answer moves a running
                                        ' server into maintenance mode.
                                        KServerStop(_Settings.KServerURL)
                                    Case MessageDialogResult.Negative
                                        'nothing
                                End Select
                            Case "err"
                                Await DialogManager.ShowMessageAsync(Me, "Упс ((", "Кодекс-Сервер недоступен!")
                        End Select
                End Select
            End If
        End If
    End Sub

End Class

''' <summary>
''' Lets XAML bind a property to the opposite of a Boolean source value.
''' </summary>
Public Class BoolInverterConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' True becomes False and False becomes True. Non-Boolean values such as Nothing pass
        ' through unchanged.
        If TypeOf value Is Boolean Then
            Return Not CBool(value)
        End If
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returns Nothing for every input, so the inversion is applied only from source to target.
        Return Nothing
    End Function
End Class
