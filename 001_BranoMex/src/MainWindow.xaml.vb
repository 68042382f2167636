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
    ''' WPF on .NET 4.0 has no folder picker, so the Windows Forms dialog is used. Cancelling leaves
    ''' PathToTemp unchanged.
    ''' </summary>
    Private Sub btnTempFolder_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim fbd As New FolderBrowserDialog
            fbd.Description = "Укажите временную папку, в которую будет производиться скачивание новых баз данных:"
            If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                _Settings.PathToTemp = fbd.SelectedPath
            End If
        Catch ex As Exception
            ' Any failure is shown to the user as the full exception text instead of being
            ' rethrown.
            DialogManager.ShowMessageAsync(Me, "", ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' PasswordBox.Password is not a dependency property and cannot be bound, so it is copied into
    ''' the settings when the box loses focus.
    ''' </summary>
    Private Sub TbProxyPassword_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        _Settings.ProxyPassword = Me.tbProxyPassword.Password
    End Sub

    ''' <summary>
    ''' Plays a one-second cue on alert1 when cbIgnoreAnnualUpd changes. The rotation runs 0 to 360
    ''' degrees in 0.5 s, then AutoReverse brings it back to 0 over another 0.5 s.
    ''' </summary>
    Private Sub CbIgnoreAnnualUpd_CheckedUnchecked(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim animation As New DoubleAnimation()
        animation.From = 0.0
        animation.To = 360.0
        animation.AutoReverse = True
        animation.Duration = TimeSpan.FromSeconds(0.5)

        ' A fresh RotateTransform replaces the previous one, so a click during a running animation
        ' restarts it from 0 degrees. CenterX and CenterY stay 0, so the shape turns about its
        ' top-left corner.
        Dim rt As New RotateTransform()
        alert1.RenderTransform = rt
        ' IsChecked is a nullable Boolean, so an indeterminate state takes the Else branch like
        ' unchecked.
        If Me.cbIgnoreAnnualUpd.IsChecked Then
            Me.alert1.Visibility = System.Windows.Visibility.Visible
            rt.BeginAnimation(RotateTransform.AngleProperty, animation)

            ' The colour is animated on a new brush that is set as Fill, not on the brush that
            ' held the previous colour. Without AutoReverse, the final colour is held once the
            ' animation ends.
            Dim newBrush As New SolidColorBrush()
            Dim ca As New ColorAnimation
            ca.From = Colors.White
            ca.To = Colors.Red
            ca.Duration = TimeSpan.FromSeconds(0.5)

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

    Friend WithEvents fly As MahApps.Metro.Controls.Flyout
    Friend WithEvents spFly As System.Windows.Controls.StackPanel
    Friend WithEvents rbNet1 As System.Windows.Controls.RadioButton
    Friend WithEvents rbNet2 As System.Windows.Controls.RadioButton
    Friend WithEvents lblProxyAddress As System.Windows.Controls.Label
    Friend WithEvents tbProxyAddress As System.Windows.Controls.TextBox
    Friend WithEvents lblProxyUserName As System.Windows.Controls.Label
    Friend WithEvents tbProxyUserName As System.Windows.Controls.TextBox
    Friend WithEvents lblProxyPassword As System.Windows.Controls.Label
    Friend WithEvents tbProxyPassword As System.Windows.Controls.PasswordBox
    Friend WithEvents tbURL As System.Windows.Controls.TextBox
    Friend WithEvents mainGrid As System.Windows.Controls.Grid
    Friend WithEvents grdRow01 As System.Windows.Controls.RowDefinition
    Friend WithEvents grdRow02 As System.Windows.Controls.RowDefinition
    Friend WithEvents grdRow03 As System.Windows.Controls.RowDefinition
    Friend WithEvents grdRow04 As System.Windows.Controls.RowDefinition
    Friend WithEvents grdRow05 As System.Windows.Controls.RowDefinition
    Friend WithEvents grdRow2 As System.Windows.Controls.RowDefinition
    Friend WithEvents grdRow3 As System.Windows.Controls.RowDefinition
    Friend WithEvents detectOptions As System.Windows.Documents.Hyperlink
    Friend WithEvents tbPathToPK As System.Windows.Controls.TextBox
    Friend WithEvents btnPKFolder As System.Windows.Controls.Button
    Friend WithEvents tbPathToBase As System.Windows.Controls.TextBox
    Friend WithEvents btnBaseFolder As System.Windows.Controls.Button
    Friend WithEvents tbPathToOperup As System.Windows.Controls.TextBox
    Friend WithEvents btnOperupFolder As System.Windows.Controls.Button
    Friend WithEvents tbRegNumber As System.Windows.Controls.TextBox
    Friend WithEvents btnRegFile As System.Windows.Controls.Button
    Friend WithEvents tbKServerAddress As System.Windows.Controls.TextBox
    Friend WithEvents btnCheckConnection As System.Windows.Controls.Button
    Friend WithEvents CheckConnectionIcon As System.Windows.Shapes.Rectangle
    Friend WithEvents gbPathToCopy As System.Windows.Controls.GroupBox
    Friend WithEvents rbCopyToCurrentFolder As System.Windows.Controls.RadioButton
    Friend WithEvents rbCopyToOtherFolder As System.Windows.Controls.RadioButton
    Friend WithEvents grdPathToTemp As System.Windows.Controls.Grid
    Friend WithEvents tbPathToTemp As System.Windows.Controls.TextBox
    Friend WithEvents btnTempFolder As System.Windows.Controls.Button
    Friend WithEvents cbCleanBaseFolder As System.Windows.Controls.CheckBox
    Friend WithEvents cbIgnoreAnnualUpd As System.Windows.Controls.CheckBox
    Friend WithEvents tbIgnoreAnnualUpd As System.Windows.Controls.TextBlock
    Friend WithEvents alert1 As System.Windows.Shapes.Rectangle
    Friend WithEvents cbStopAllServers As System.Windows.Controls.CheckBox
    Friend WithEvents logList As System.Windows.Controls.TextBox
    Friend WithEvents spProgress As System.Windows.Controls.StackPanel
    Friend WithEvents grdProgress As System.Windows.Controls.Grid
    Friend WithEvents ProgressBar As System.Windows.Controls.ProgressBar
    Friend WithEvents lblState As System.Windows.Controls.Label
    Friend WithEvents spMirror As System.Windows.Controls.StackPanel
    Friend WithEvents IndeterminateProgress As MahApps.Metro.Controls.MetroProgressBar
    Friend WithEvents btnMD5 As System.Windows.Controls.Button
    Friend WithEvents btnTimer As System.Windows.Controls.Button
    Friend WithEvents btnStart As System.Windows.Controls.Button
    Friend WithEvents btnTest As System.Windows.Controls.Button
    Friend WithEvents tbPKUpd As System.Windows.Controls.TextBlock
    Friend WithEvents pkUpdate As System.Windows.Documents.Hyperlink
End Class
