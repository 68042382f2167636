' Edits the update settings and runs the update process from the main window. Each click, key or
' focus handler writes straight into the shared _Settings object, and Initialized hooks its
' PropertyChanged to ConfigWrite, so every change is saved at once. A run, whether started by the
' timer or by the start button, calls GUIActivate(False) to lock the controls and show progress,
' awaits StartProcess, then calls GUIActivate(True). During the run, ProgressData reports come
' back through the progress field to ShowProgress. The proxy controls live in a template, so the
' proxy handlers can touch them only after SpFly_Loaded has linked them to the window fields.
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.ServiceProcess


Imports System.Windows.Forms
Imports Ionic.Zip
Imports Newtonsoft.Json

Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits MetroWindow

    ''' <summary>
    ''' Unlike SelectFolder, this picker does not open at the current path. On cancel, PathToTemp is
    ''' left unchanged.
    ''' </summary>
    Private Sub btnTempFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim fbd As New FolderBrowserDialog
            fbd.Description = "Укажите временную папку, в которую будет производиться скачивание новых баз данных:"
            If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                _Settings.PathToTemp = fbd.SelectedPath
            End If
        Catch ex As Exception
            ' The full exception text, including the stack trace, is shown in a Metro dialog
            ' rather than being rethrown.
            DialogManager.ShowMessageAsync(Me, "", ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' PasswordBox.Password is not a dependency property and cannot be data-bound, so it is copied
    ''' into the settings when the box loses focus.
    ''' </summary>
    Private Sub TbProxyPassword_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        _Settings.ProxyPassword = Me.tbProxyPassword.Password
    End Sub

    ''' <summary>
    ''' Animates the warning shape alert1. It spins from 0 to 360 degrees in 0.5 s and back again
    ''' (AutoReverse), while its fill fades white to red on check or red to white on uncheck.
    ''' </summary>
    Private Sub CbIgnoreAnnualUpd_CheckedUnchecked(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim animation As New DoubleAnimation()
        animation.From = 0.0
        animation.To = 360.0
        animation.AutoReverse = True
        animation.Duration = TimeSpan.FromSeconds(0.5)

        Dim rt As New RotateTransform()
        ' A new RotateTransform is assigned on every toggle, so each toggle restarts the spin from
        ' 0 degrees.
        alert1.RenderTransform = rt
        If Me.cbIgnoreAnnualUpd.IsChecked Then
            ' The shape is made visible only when the box is checked. Unchecking fades it back to
            ' white but leaves it visible.
            Me.alert1.Visibility = System.Windows.Visibility.Visible
            rt.BeginAnimation(RotateTransform.AngleProperty, animation)

            Dim newBrush As New SolidColorBrush()
            Dim ca As New ColorAnimation
            ca.From = Colors.White
            ca.To = Colors.Red
            ca.Duration = TimeSpan.FromSeconds(0.5)

            ' A new brush is created and animated each time instead of animating the existing
            ' Fill.
            Me.alert1.Fill = newBrush
            newBrush.BeginAnimation(SolidColorBrush.ColorProperty, ca)
        Else

            rt.BeginAnimation(RotateTransform.AngleProperty, animation)

            Dim newBrush As New SolidColorBrush()

            Dim ca As New ColorAnimation
            ca.From = Colors.Red
            ca.To = Colors.White
            ca.Duration = TimeSpan.FromSeconds(0.5)

            Me.alert1.Fill = newBrush
            newBrush.BeginAnimation(SolidColorBrush.ColorProperty, ca)
        End If
    End Sub

    Friend WithEvents spFly As System.Windows.Controls.StackPanel
    Friend WithEvents rbNet1 As System.Windows.Controls.RadioButton
    Friend WithEvents rbNet2 As System.Windows.Controls.RadioButton
    Friend WithEvents lblProxyAddress As System.Windows.Controls.Label
    Friend WithEvents tbProxyAddress As System.Windows.Controls.TextBox
    Friend WithEvents lblProxyUserName As System.Windows.Controls.Label
    Friend WithEvents tbProxyUserName As System.Windows.Controls.TextBox
    Friend WithEvents lblProxyPassword As System.Windows.Controls.Label
    Friend WithEvents tbProxyPassword As System.Windows.Controls.PasswordBox
    Friend WithEvents pkUpdate As System.Windows.Documents.Hyperlink
    ''' <summary>
    ''' Timer_Tick stops this timer for the length of a run and starts it again only while timerOn
    ''' is set.
    ''' </summary>
    Private _timer As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Запуск по таймеру включён; включает его TimerWindow.
    ''' </summary>
    Friend timerOn As Boolean
    Private progressWindow As ProgressDialogController
    Private strVerPK As String
    ''' <summary>
    ''' Передаёт окну прогресс и строки лога процесса, запущенного StartProcess.
    ''' </summary>
    Private progress As IProgress(Of ProgressData)
    ''' <summary>
    ''' День последнего запуска по таймеру: в день он запускает обновление один раз.
    ''' </summary>
    Private lastTimerStart As Date
    ''' <summary>
    ''' The original content of btnStart, kept so GUIActivate can restore it after showing the
    ''' cancel caption.
    ''' </summary>
    Private startCaption As Object

    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Points the XAML bindings of the window at the settings object.
        DataContext = _Settings
        ' Created on the UI thread, so reports raised by StartProcess are delivered back on that
        ' thread and can touch controls directly.
        progress = New System.Progress(Of ProgressData)(AddressOf ShowProgress)
        ' Всё, что пользователь меняет в окне, сразу сохраняется туда, откуда его читает запуск без окна.
        AddHandler _Settings.PropertyChanged, Sub() ConfigWrite()
        ' Must be read before GUIActivate(True), which overwrites the content with this saved
        ' value.
        startCaption = btnStart.Content
        GUIActivate(True)
    End Sub

    Private Sub ShowProgress(data As ProgressData)
        ' A report carries either a log line or a progress state. A log line is appended and the
        ' progress fields of that report are ignored.
        If data.LogLine IsNot Nothing Then
            logList.AppendText(data.LogLine & Environment.NewLine)
            logList.ScrollToEnd()
            Return
        End If
        ProgressBar.Value = data.ProgressAmount
        If String.IsNullOrEmpty(data.ProgressFileName) Then
            lblState.Content = data.ProgressState
        Else
            ' For example, file "base.zip", amount 42, speed 3.5 and residue "00:01:10" give
            ' "base.zip: 42%, 3.5 Мбит/с, осталось 00:01:10".
            lblState.Content = $"{data.ProgressFileName}: {data.ProgressAmount}%, {data.Speed} Мбит/с, осталось {data.ResidueTime}"
        End If
    End Sub

    ''' <summary>
    ''' False на время процесса: поля и кнопки заблокированы, btnStart отменяет процесс, виден прогресс и лог.
    ''' </summary>
    Private Sub GUIActivate(active As Boolean)
        ' These controls change settings or start other actions, so they are disabled for the
        ' whole run.
        For Each element As System.Windows.UIElement In New System.Windows.UIElement() {
            btnPKFolder, btnBaseFolder, btnOperupFolder, btnRegFile, btnCheckConnection, rbCopyToCurrentFolder, rbCopyToOtherFolder,
            btnTempFolder, cbCleanBaseFolder, cbIgnoreAnnualUpd, cbStopAllServers, btnMD5, btnTimer, btnTest}
            element.IsEnabled = active
        Next
        detectOptions.IsEnabled = active
        btnStart.Content = If(active, startCaption, "Отмена")
        ' The button stays enabled in both states because during a run it serves as the cancel
        ' button.
        btnStart.IsEnabled = True
        Dim progressVisibility = If(active, System.Windows.Visibility.Collapsed, System.Windows.Visibility.Visible)
        ProgressBar.Visibility = progressVisibility
        IndeterminateProgress.Visibility = progressVisibility
        lblState.Visibility = progressVisibility
        ' The log is cleared only when a run starts, so after the run it stays visible with the
        ' last run's lines.
        If Not active Then
            logList.Clear()
            logList.Height = 150
            logList.Visibility = System.Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' В StartHours:StartMinutes запускает обновление, один раз в день; таймер остаётся включённым.
    ''' </summary>
    Private Async Sub Timer_Tick(sender As Object, e As EventArgs)
        ' Example: with StartHours 3 and StartMinutes 30, the first tick at 03:30 passes. Later
        ' ticks in the same minute return because lastTimerStart already equals today.
        If Date.Now.Hour <> _Settings.StartHours OrElse Date.Now.Minute <> _Settings.StartMinutes OrElse lastTimerStart = Date.Today Then Return
        ' The day is marked before validation, so a run rejected for invalid settings is not
        ' retried until the next day.
        lastTimerStart = Date.Today
        _timer.Stop()
        ' IsConfigValid returns an error message, and an empty or blank result means the settings
        ' passed.
        Dim invalid As String = IsConfigValid(False)
        If Not String.IsNullOrWhiteSpace(invalid) Then
            AddToLog(invalid, True, False, False)
        ElseIf Not NetSettingsDetect() Then
            AddToLog($"ВНИМАНИЕ! Указан недопустимый адрес прокси-сервера: {_Settings.ProxyServer}.", True, False, False)
        Else
            GUIActivate(False)
            Await StartProcess(0, progress)
            ' The GUI is restored right after the awaited run, before the timer is restarted
            ' below.
            GUIActivate(True)
        End If
        If timerOn Then
            _timer.Start()
            ' GUIActivate(True) has just re-enabled btnStart, so it is disabled again while timer
            ' mode is on.
            btnStart.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Поля шаблона панели прокси появляются вместе с шаблоном: здесь они связываются с полями окна.
    ''' </summary>
    Private Sub SpFly_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The panel raising Loaded is the template instance, and its names are resolved through
        ' its own namescope.
        spFly = DirectCast(sender, System.Windows.Controls.StackPanel)
        rbNet1 = DirectCast(spFly.FindName("rbNet1"), System.Windows.Controls.RadioButton)
        rbNet2 = DirectCast(spFly.FindName("rbNet2"), System.Windows.Controls.RadioButton)
        lblProxyAddress = DirectCast(spFly.FindName("lblProxyAddress"), System.Windows.Controls.Label)
        tbProxyAddress = DirectCast(spFly.FindName("tbProxyAddress"), System.Windows.Controls.TextBox)
        lblProxyUserName = DirectCast(spFly.FindName("lblProxyUserName"), System.Windows.Controls.Label)
        tbProxyUserName = DirectCast(spFly.FindName("tbProxyUserName"), System.Windows.Controls.TextBox)
        lblProxyPassword = DirectCast(spFly.FindName("lblProxyPassword"), System.Windows.Controls.Label)
        tbProxyPassword = DirectCast(spFly.FindName("tbProxyPassword"), System.Windows.Controls.PasswordBox)

        tbProxyAddress.Text = _Settings.ProxyServer
        tbProxyUserName.Text = _Settings.ProxyUser
        tbProxyPassword.Password = _Settings.ProxyPassword
        ' Only a case-insensitive "manual" selects rbNet2. Any other value, including empty,
        ' selects rbNet1.
        If String.Equals(_Settings.ProxyMode, "manual", StringComparison.OrdinalIgnoreCase) Then rbNet2.IsChecked = True Else rbNet1.IsChecked = True
        ' Called directly so the enabled state of the fields is set from the loaded mode and
        ' ProxyMode is written back as "manual" or "auto".
        RbNet_Checked(sender, e)
    End Sub

    ''' <summary>
    ''' Режим прокси: поля прокси-сервера доступны только при подключении через прокси-сервер.
    ''' </summary>
    Private Sub RbNet_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        ' До загрузки шаблона поля ещё не связаны, а rbNet1 отмечен разметкой, а не настройкой.
        If spFly Is Nothing Then Return
        ' Only rbNet2 decides the mode: it is manual when rbNet2 is checked, and automatic
        ' otherwise.
        Dim manual As Boolean = rbNet2.IsChecked
        _Settings.ProxyMode = If(manual, "manual", "auto")
        tbProxyAddress.IsEnabled = manual
        tbProxyUserName.IsEnabled = manual
        tbProxyPassword.IsEnabled = manual
    End Sub

    Private Sub TbProxyAddress_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Every keystroke rewrites ProxyServer with surrounding spaces trimmed.
        _Settings.ProxyServer = tbProxyAddress.Text.Trim
    End Sub

    Private Sub TbUserNameProxy_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs)
        _Settings.ProxyUser = tbProxyUserName.Text.Trim
    End Sub

    ''' <summary>
    ''' Opens at the current path and returns it unchanged on cancel, so callers can assign the
    ''' result without checking.
    ''' </summary>
    Private Function SelectFolder(description As String, current As String) As String
        Using fbd As New FolderBrowserDialog With {.Description = description, .SelectedPath = current}
            If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then Return fbd.SelectedPath
        End Using
        Return current
    End Function

    Private Sub BtnPKFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        _Settings.PathToPK = SelectFolder("Укажите папку программного комплекса Кодекс/Техэксперт:", _Settings.PathToPK)
    End Sub

    Private Sub BtnBaseFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        _Settings.PathToBase = SelectFolder("Укажите папку с базами данных (Base):", _Settings.PathToBase)
    End Sub

    Private Sub BtnOperupFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        _Settings.PathToOperup = SelectFolder("Укажите папку томов оперативных обновлений (Operup):", _Settings.PathToOperup)
    End Sub

    ''' <summary>
    ''' Регистрационный номер из имени выбранного файла .reg.
    ''' </summary>
    Private Async Sub BtnRegFile_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim regNumber As String
        ' Opens the file dialog in the program folder, where the registration file is expected.
        Using ofd As New OpenFileDialog With {.Filter = "Регистрационный файл (*.reg)|*.reg", .InitialDirectory = _Settings.PathToPK}
            If ofd.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            ' The number is taken from the file name, not from the file's contents.
            regNumber = GetRegNumber(ofd.FileName)
        End Using
        ' A blank result leaves RegNumber unchanged and only informs the user.
        If String.IsNullOrWhiteSpace(regNumber) Then
            Await DialogManager.ShowMessageAsync(Me, "", "В имени выбранного файла нет регистрационного номера.")
        Else
            _Settings.RegNumber = regNumber
        End If
    End Sub

    Private Sub RbCopyToCurrentFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The current-folder option clears IsTemp, and the other-folder option below sets it.
        _Settings.IsTemp = False
    End Sub

    Private Sub RbCopyToOtherFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        _Settings.IsTemp = True
    End Sub

    Private Sub CbStopAllServers_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Copies the checkbox state into the settings on click.
        _Settings.StopAllServers = cbStopAllServers.IsChecked
    End Sub

    ''' <summary>
    ''' "Обновление баз из интернета": то же обновление, что и btnStart.
    ''' </summary>
    Private Sub BtnTest_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Forwards to the start handler with the same sender and arguments, so both buttons run
        ' the same update.
        btnStart_Click(sender, e)
    End Sub
End Class
