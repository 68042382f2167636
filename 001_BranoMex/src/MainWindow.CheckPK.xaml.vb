' Checks whether the configured installation folder can be updated and lets the user pick a target
' package version. CheckPK validates the folder contents, then queries the server's /api/Values
' endpoint for a package list and response headers. It opens UpdPKWindow over a blurred main
' window, confirms a reinstall or rollback, and requires administrator rights. On success it
' leaves _distrID, _updNumber and strVerPK set for later steps; every failure shows a message and
' returns False, and any exception is reported through MsgBox.
Imports MahApps.Metro.Controls.Dialogs
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Text
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects

Partial Public Class MainWindow
    Inherits MahApps.Metro.Controls.MetroWindow


    ''' <summary>
    ''' Returns True only after every check below passes, so the update should go ahead only on that
    ''' result.
    ''' </summary>
    Public Async Function CheckPK() As Task(Of Boolean)
        Try
            Dim res As String = ""
            ' A kserver file without the .exe extension is taken to mean a non-Windows
            ' installation, which this method refuses to handle.
            If File.Exists(Path.Combine(_Settings.PathToPK, "kserver")) Then
                Await DialogManager.ShowMessageAsync(Me, "", ($"Для обновления Linux-версии используйте BranoMex для Linux."))
                Return False
            End If
            ' kserver.exe marks a valid folder and is also the source of the installed version
            ' read further down.
            If Not File.Exists(Path.Combine(_Settings.PathToPK, "kserver.exe")) Then
                Await DialogManager.ShowMessageAsync(Me, "", ($"В указанной папке отсутствует программный комплекс Кодекс/Техэксперт."))
                Return False
            End If


            Using webClient As New WebClient
                ' UTF-8 decoding matters because the body may be an error text that is shown to
                ' the user as is.
                webClient.Proxy = _proxy
                webClient.Encoding = System.Text.Encoding.UTF8

                ' Values are added as strings, so the Version parts and the Boolean are converted
                ' implicitly and checkpk is sent as "True".
                Dim nameValueColl As New NameValueCollection

                nameValueColl.Add("id", _Settings.RegNumber)
                nameValueColl.Add("major", My.Application.Info.Version.Major)
                nameValueColl.Add("minor", My.Application.Info.Version.Minor)
                nameValueColl.Add("build", My.Application.Info.Version.Build)
                nameValueColl.Add("checkpk", True)

                webClient.QueryString.Add(nameValueColl)

                ' DownloadString blocks the calling thread until the server answers, or throws
                ' into the Catch below.
                res = webClient.DownloadString(New Uri((_Settings.URL + "/api/Values")))

                ' An errMsg header of any value means the body is an error text rather than JSON.
                If Not IsNothing(webClient.ResponseHeaders("errMsg")) Then
                    Await DialogManager.ShowMessageAsync(Me, "", res)
                    Return False
                End If
                ' Both fields are reset before they are read, so a failed check never leaves a
                ' value from an earlier run.
                _distrID = String.Empty
                If Not IsNothing(webClient.ResponseHeaders("did")) Then
                    _distrID = webClient.ResponseHeaders("did")
                End If
                ' A missing header and a blank one are treated the same way.
                If String.IsNullOrWhiteSpace(_distrID) Then
                    Await DialogManager.ShowMessageAsync(Me, "", ($"Информация о дистрибьюторе не получена, наиболее вероятная причина - на стороне клиента блокируется приём нестандартных http-заголовков."))
                    Return False
                End If

                _updNumber = String.Empty
                If Not IsNothing(webClient.ResponseHeaders("updN")) Then
                    _updNumber = webClient.ResponseHeaders("updN")
                End If
                If String.IsNullOrWhiteSpace(_updNumber) Then
                    Await DialogManager.ShowMessageAsync(Me, "", ($"Не определен текущий № обновления."))
                    Return False
                End If
            End Using

            ' The body is parsed after the Using block ends, and res still holds the downloaded
            ' text. An empty list is rejected just like a null one.
            Dim collPackages As List(Of Package) = JSON_DeserializeToObject(res, GetType(List(Of Package)))
            If IsNothing(collPackages) OrElse Not collPackages.Any Then
                Await DialogManager.ShowMessageAsync(Me, "", ($"ВНИМАНИЕ! Не удалось получить от сервера информацию о дистрибутивах ПК."))
                Return False
            End If

            Dim verInfo = FileVersionInfo.GetVersionInfo(Path.Combine(_Settings.PathToPK, "kserver.exe"))

            Dim VerCurrentPkConfigured As New Version(verInfo.ProductVersion)

            ' A KBD or KBDArm folder only triggers a compatibility warning, and the check
            ' continues.
            If Directory.Exists(Path.Combine(_Settings.PathToPK, "KBD")) OrElse Directory.Exists(Path.Combine(_Settings.PathToPK, "KBDArm")) Then
                Await DialogManager.ShowMessageAsync(Me, "", ($"ВНИМАНИЕ!" + Environment.NewLine + Environment.NewLine +
                                                              $"Ваш программный комплекс (ПК) содержит модуль «Кодекс: Банк документов» (КБД)." + Environment.NewLine + Environment.NewLine +
                                                              $"Убедитесь, что ваша версия КБД совместима с версией ПК, которую вы собираетесь установить."))

            End If


            ' The blur and the opaque mask dim the main window while the modal picker is open, and
            ' both are cleared as soon as ShowDialog returns.
            Dim blur = New BlurEffect()
            blur.Radius = 5
            Dim opaque = New SolidColorBrush(Colors.White)
            opaque.Opacity = 1
            Me.OpacityMask = opaque
            Me.Effect = blur
            Dim UpdPk = New UpdPKWindow(collPackages, VerCurrentPkConfigured)
            UpdPk.Owner = Me
            UpdPk.WindowStartupLocation = WindowStartupLocation.CenterOwner
            UpdPk.ShowDialog()
            Me.Effect = Nothing
            Me.OpacityMask = Nothing
            ' An empty selectedValue means the picker was closed without a choice.
            If String.IsNullOrEmpty(UpdPk.selectedValue) Then
                Return False
            End If
            ' strVerPK is a class field, kept for the update steps that follow a True result.
            strVerPK = UpdPk.selectedValue
            UpdPk = Nothing

            If VerCurrentPkConfigured = New Version(strVerPK) Then
                Dim answer = Await DialogManager.ShowMessageAsync(Me, "", "Переустановить текущую версию программного комплекса Кодекс/Техэксперт?" + Environment.NewLine + Environment.NewLine + "(текущая конфигурация будет сохранена)",
                                                         MessageDialogStyle.AffirmativeAndNegative, New MetroDialogSettings() With {.AffirmativeButtonText = " Переустановить ПК ", .NegativeButtonText = " Отменить ", .AnimateShow = True, .ColorScheme = MetroDialogColorScheme.Theme})
                If Not answer = MessageDialogResult.Affirmative Then Return False
            ElseIf VerCurrentPkConfigured > New Version(strVerPK) Then
                Dim answer = Await DialogManager.ShowMessageAsync(Me, "", ($"Внимание! Версия вашего программного комплекса Кодекс/Техэксперт свежее выбранной." +
                                                                   Environment.NewLine + Environment.NewLine + $"Обратная совместимость при откате к предыдущей версии не гарантирована. Возможно, придётся восстановить резервные копии пользовательских данных из папки «backup»." +
                                                                   Environment.NewLine + Environment.NewLine + $"Всё равно откатить ПК к предыдущей версии {strVerPK}?"),
                                                             MessageDialogStyle.AffirmativeAndNegative, New MetroDialogSettings() With {.AffirmativeButtonText = " Откатить ПК ", .NegativeButtonText = " Отменить ", .AnimateShow = True, .ColorScheme = MetroDialogColorScheme.Theme})
                If Not answer = MessageDialogResult.Affirmative Then Return False
            End If


            ' The administrator check runs last, so the user only sees it after choosing and
            ' confirming a version.
            Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim isAdmin As Boolean = New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)
            If Not isAdmin Then
                Await DialogManager.ShowMessageAsync(Me, "", ($"Обновление программного комплекса требует повышенных привилегий!" +
                                                         Environment.NewLine + Environment.NewLine + $"Запустите утилиту правой кнопкой мыши, выбрав в контекстном меню «Запуск от имени администратора»."))
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Any exception, including network and version-parsing failures, ends in a plain
            ' message box and a False result.
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

End Class
