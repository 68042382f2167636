' Two click handlers of the main window: one starts a database integrity check, the other detects
' settings from the installation folder. The check handler refuses to run while the update timer
' is on, then asks for confirmation before calling StartOrStop. The detect handler probes the
' configured folder for the Base and Operup subfolders, a registration number taken from a *.reg
' file name and a server address, stores them in _Settings, and then briefly flashes the four
' matching text boxes.
Imports System.IO
Imports System.IO.Compression
Imports BranoMex.Cross_platform
Imports System.IO.Directory
Imports System.Security.Cryptography
Imports Ionic.Zip
Imports MahApps.Metro.Controls.Dialogs
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Newtonsoft.Json
Imports System.ServiceProcess

Partial Public Class MainWindow
    Inherits MahApps.Metro.Controls.MetroWindow

    Private Async Sub btnMD5_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The update timer has to be switched off first; otherwise the handler only shows a
            ' warning and returns.
            If timerOn Then
                Await DialogManager.ShowMessageAsync(Me, "", "Во время проверки целостности баз данных таймер для запуска обновления должен находиться в выключенном состоянии!")
                Exit Sub


            End If

            Dim mySettings As MetroDialogSettings = New MetroDialogSettings()
            mySettings.AffirmativeButtonText = "Да"
            mySettings.NegativeButtonText = "Нет"
            mySettings.AnimateShow = True
            mySettings.ColorScheme = MetroDialogColorScheme.Theme
            If Await (DialogManager.ShowMessageAsync(Me, "", "Проверка целостности крупных файлов с применением алгоритма MD5 занимает длительное время и может влиять на производительность системы." + Environment.NewLine + Environment.NewLine + "Рекомендуем использовать эту функцию при возникновении ошибок в системе Кодекс/Техэксперт и подозрении на нарушенную структуру томов БД." + Environment.NewLine + Environment.NewLine + "Запустить проверку целостности БД?", MessageDialogStyle.AffirmativeAndNegative, mySettings)) = MessageDialogResult.Affirmative Then
                ' Only an affirmative answer starts the check. Choosing No or dismissing the
                ' dialog does nothing.
                StartOrStop(2, False)
            End If
        Catch ex As Exception
            ' An Async Sub cannot pass exceptions to its caller, so they are caught here and shown
            ' to the user.
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Async Sub detectOptions_Click(sender As Object, e As RoutedEventArgs)
        Try
            If String.IsNullOrWhiteSpace(_Settings.PathToPK) Then
                Await DialogManager.ShowMessageAsync(Me, "", "Для автоматического определения параметров необходимо указать путь к программному комплексу Кодекс/Техэксперт.")
                Exit Sub
            End If
            If Not Directory.Exists(_Settings.PathToPK) Then
                Await DialogManager.ShowMessageAsync(Me, "", "Укажите корректный путь к программному комплексу Кодекс/Техэксперт.")
                Exit Sub
            End If

            ' The four fields are cleared first so that values from an earlier detection do not
            ' survive. For example, if Operup is missing, PathToOperup stays empty.
            _Settings.PathToBase = ""
            _Settings.PathToOperup = ""
            _Settings.RegNumber = ""
            _Settings.KServerURL = ""

            If Directory.Exists(Path.Combine(_Settings.PathToPK, "Base")) Then
                _Settings.PathToBase = Path.Combine(_Settings.PathToPK, "Base")
            End If
            If Directory.Exists(Path.Combine(_Settings.PathToPK, "Operup")) Then
                _Settings.PathToOperup = Path.Combine(_Settings.PathToPK, "Operup")
            End If

            ' Only the top folder is searched. When there are several .reg files, only the first
            ' one GetFiles returns is used, and that order is not specified.
            Dim files As String() = Directory.GetFiles(_Settings.PathToPK, "*.reg", SearchOption.TopDirectoryOnly)
            If files.Length > 0 Then
                Dim regNumber As String = GetRegNumber(Path.GetFileName(files(0)))
                If Not String.IsNullOrWhiteSpace(regNumber) Then
                    _Settings.RegNumber = regNumber
                End If
            End If
            _Settings.KServerURL = GetKServerURL(_Settings.PathToPK)

            Dim mySolidColorBrush As SolidColorBrush = New SolidColorBrush()
            Dim colAnimation As ColorAnimation = New ColorAnimation()

            colAnimation.From = Colors.DarkGray
            colAnimation.To = Colors.White

            colAnimation.Duration = TimeSpan.FromSeconds(0.5)
            ' The four boxes share one brush, so a single animation fades them all from dark gray
            ' to white in half a second.
            tbPathToBase.Background = mySolidColorBrush
            tbPathToOperup.Background = mySolidColorBrush
            tbRegNumber.Background = mySolidColorBrush
            tbKServerAddress.Background = mySolidColorBrush
            mySolidColorBrush.BeginAnimation(SolidColorBrush.ColorProperty, colAnimation)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
