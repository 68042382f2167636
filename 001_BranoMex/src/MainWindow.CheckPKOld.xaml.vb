' Decides whether the Kodeks/Tekhekspert complex in the configured folder may be updated, and
' returns True only when the update should go ahead. It requires kserver.exe in that folder. It
' then asks the update server for the current version, sending the registration number and this
' utility's own version. Three response headers are stored in window fields that outlive the call.
' The server version is compared with the installed file's product version and the user is asked
' to confirm. Document bank compatibility and administrator rights are checked last, and each
' refusal shows a dialog and yields False.
Imports System.Net
Imports System.IO
Imports System.Windows.Threading
Imports System.ServiceProcess
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Ionic.Zip
Imports System.IO.File
Imports System.Threading.Tasks
Imports System.Text
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs


Partial Public Class MainWindow
    Inherits MahApps.Metro.Controls.MetroWindow

    Async Function CheckPKOld() As Task(Of Boolean)
        Dim response As String = ""
        Try
            ' A kserver file with no extension marks a Linux install, which only gets a message
            ' and then falls through to the final False.
            If File.Exists(Path.Combine(_Settings.PathToPK, "kserver")) Then
                Await DialogManager.ShowMessageAsync(Me, "", "Для обновления Linux-версии используйте BranoMex для Linux.")
            ElseIf File.Exists(Path.Combine(_Settings.PathToPK, "kserver.exe")) Then
                Dim wc As New Net.WebClient
                wc.Proxy = _proxy
                ' UTF-8 decoding is set so Russian error text in the response body displays
                ' correctly.
                wc.Encoding = System.Text.Encoding.UTF8
                Using (wc)
                    Dim reqpar As New Specialized.NameValueCollection()
                    reqpar.Add("id", _Settings.RegNumber)
                    ' The Integer version parts and the Boolean flag are implicitly converted to
                    ' strings by NameValueCollection.Add.
                    reqpar.Add("major", My.Application.Info.Version.Major)
                    reqpar.Add("minor", My.Application.Info.Version.Minor)
                    reqpar.Add("build", My.Application.Info.Version.Build)
                    reqpar.Add("checkpk", True)

                    wc.QueryString.Add(reqpar)
                    ' This is a blocking call, and network or HTTP failures throw into the Catch
                    ' at the bottom.
                    response = wc.DownloadString(New Uri(_Settings.URL & "/api/Values"))

                    ' Only the presence of errMsg matters, since its value is ignored; the body
                    ' itself is then treated as the message to show.
                    If NOT(IsNothing(wc.ResponseHeaders("errMsg"))) Then
                        Await DialogManager.ShowMessageAsync(Me, "", response)
                        Return False
                    End If
                    ' Each field is cleared before it is read, so a value left from an earlier
                    ' call cannot pass the empty check that follows.
                    _distrID = String.Empty
                    If NOT(IsNothing(wc.ResponseHeaders("did"))) Then
                        _distrID = wc.ResponseHeaders("did")
                    End If
                    If String.IsNullOrWhiteSpace(_distrID) Then
                        Await DialogManager.ShowMessageAsync(Me, "", "Http-заголовок 'did' не был доставлен.")
                        Return False
                    End If
                    _updNumber = String.Empty
                    If NOT(IsNothing(wc.ResponseHeaders("updN"))) Then
                        _updNumber = wc.ResponseHeaders("updN")
                    End If
                    If String.IsNullOrWhiteSpace(_updNumber) Then
                        Await DialogManager.ShowMessageAsync(Me, "", "Http-заголовок 'updN' не был доставлен.")
                        Return False
                    End If
                    strVerPK = String.Empty
                    If NOT(IsNothing(wc.ResponseHeaders("verPK"))) Then
                        strVerPK = wc.ResponseHeaders("verPK")
                    End If
                    If String.IsNullOrWhiteSpace(strVerPK) Then
                        Await DialogManager.ShowMessageAsync(Me, "", "Сервер не передал информацию о текущей версии программного комплекса.")
                        Return False
                    End If
                End Using

                If strVerPK.Length >= 7 AndAlso strVerPK.Length <= 15 Then
                    Dim verServer As Version = New Version(strVerPK)
                    If verServer < New Version("6.4.3.59") Then
                        Await DialogManager.ShowMessageAsync(Me, "", "Обновление ПК на версию ниже чем ""6.4.3.59"" больше не поддерживается.")
                    Else
                        ' The installed version comes from kserver.exe's ProductVersion, which
                        ' must also parse as a Version or the Catch handles it.
                        Dim verLib As Version = New Version(FileVersionInfo.GetVersionInfo(Path.Combine(_Settings.PathToPK, "kserver.exe")).ProductVersion)
                        ' Equal versions only remind the user about database updates and end in
                        ' False.
                        If verLib = verServer Then
                            Await DialogManager.ShowMessageAsync(Me, "Версия программного комплекса актуальна", "Не забудьте про обновление баз данных.")
                        Else
                            Dim res As MessageDialogResult
                            ' Both branches ask the same yes/no question, so a downgrade is
                            ' allowed if the user confirms; only the wording differs.
                            If verLib < verServer Then
                                res = Await DialogManager.ShowMessageAsync(Me,
                                   "", "Доступна новая версия программного комплекса Кодекс/Техэксперт: " & strVerPK & Environment.NewLine & Environment.NewLine & "Обновить ПК?",
                                        MessageDialogStyle.AffirmativeAndNegative, New MetroDialogSettings() With {.AffirmativeButtonText = "Да", .NegativeButtonText = "Нет", .AnimateShow = True, .ColorScheme = MetroDialogColorScheme.Theme})
                            Else
                                res = Await DialogManager.ShowMessageAsync(Me,
                                   "", "Внимание! Версия вашего программного комплекса Кодекс/Техэксперт свежее, чем стабильная версия на сервере обновлений: " & strVerPK & Environment.NewLine & Environment.NewLine & "Всё равно обновить ПК?",
                                        MessageDialogStyle.AffirmativeAndNegative, New MetroDialogSettings() With {.AffirmativeButtonText = "Да", .NegativeButtonText = "Нет", .AnimateShow = True, .ColorScheme = MetroDialogColorScheme.Theme})
                            End If
                            If res = MessageDialogResult.Affirmative Then
                                ' documentor.exe is preferred when both executables exist, and
                                ' documentor_t.exe is only the fallback.
                                If System.IO.File.Exists(IO.Path.Combine(_Settings.PathToPK, "KBDArm", "documentor.exe")) OrElse _
                                  System.IO.File.Exists(IO.Path.Combine(_Settings.PathToPK, "KBDArm", "documentor_t.exe")) Then
                                    Dim pathDoc As String
                                    If System.IO.File.Exists(IO.Path.Combine(_Settings.PathToPK, "KBDArm", "documentor.exe")) Then
                                        pathDoc = IO.Path.Combine(_Settings.PathToPK, "KBDArm", "documentor.exe")
                                    Else
                                        pathDoc = IO.Path.Combine(_Settings.PathToPK, "KBDArm", "documentor_t.exe")
                                    End If
                                    Dim verDocumentor As Version = New Version(FileVersionInfo.GetVersionInfo(pathDoc).ProductVersion)
                                    If verDocumentor < New Version("2.11.0.0") Then
                                        Await DialogManager.ShowMessageAsync(Me,
                                       "Обнаружена несовместимость:",
                                       String.Format("Установлена система ""Банк документов"" версии {0}.", verDocumentor) & Environment.NewLine & Environment.NewLine &
                                       "Для ПК версии 6.4.4+ требуется ""Банк документов"" версии 2.11+.")
                                        Return False
                                    End If
                                ElseIf IO.Directory.Exists(IO.Path.Combine(_Settings.PathToPK, "KBD")) Then
                                    Await DialogManager.ShowMessageAsync(Me,
                                           "Обнаружена несовместимость:",
                                           "Обновление ПК с ""KBD"", но без ""KBDArm"" пока не поддерживается.")
                                    Return False
                                End If
                                ' The rights check runs after the user confirms. Under UAC, a
                                ' non-elevated process is not reported as being in the
                                ' Administrator role even for an admin account.
                                Dim wi As WindowsIdentity = WindowsIdentity.GetCurrent()
                                Dim wp As WindowsPrincipal = New WindowsPrincipal(wi)

                                If Not wp.IsInRole(WindowsBuiltInRole.Administrator) Then
                                    Await DialogManager.ShowMessageAsync(Me,
                                           "", "Обновление программного комплекса требует повышенных привилегий!" & Environment.NewLine & Environment.NewLine & "Запустите утилиту правой кнопкой мыши, выбрав в контекстном меню «Запуск от имени администратора».")
                                    Return False
                                End If
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                Else
                    Await DialogManager.ShowMessageAsync(Me, "Неожиданный ответ от сервера при запросе актуальной версии ПК!", strVerPK)
                End If
            Else
                Await DialogManager.ShowMessageAsync(Me, "", "В указанной папке отсутствует программный комплекс Кодекс/Техэксперт.")
            End If
        Catch ex As Exception
            ' Any exception, including a parse or network failure, is shown in a plain message
            ' box, and then the final False is returned.
            MsgBox(ex.Message)
        End Try
        ' Every path that does not return True earlier ends here, including the Linux,
        ' unsupported-version, equal-version and missing-folder cases.
        Return False
    End Function

End Class
