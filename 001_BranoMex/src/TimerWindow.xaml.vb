Imports System.Windows

''' <summary>
''' Время ежедневного запуска обновления (хранится в srvdata) и включение таймера окна-владельца.
''' </summary>
Public Class TimerWindow

    Private Sub TimerWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        cbHours.ItemsSource = Enumerable.Range(0, 24).ToList
        cbMinutes.ItemsSource = Enumerable.Range(0, 60).ToList
        ' A saved value outside these ranges matches no item and leaves the box empty.
        cbHours.SelectedItem = _Settings.StartHours
        cbMinutes.SelectedItem = _Settings.StartMinutes
    End Sub

    Private Sub BtnOn_Click(sender As Object, e As RoutedEventArgs)
        ' An empty box gives Nothing, which CInt saves as 0.
        _Settings.StartHours = CInt(cbHours.SelectedItem)
        _Settings.StartMinutes = CInt(cbMinutes.SelectedItem)
        ' This only sets the flag; MainWindow runs its checks and starts the timer after
        ' ShowDialog returns.
        DirectCast(Owner, MainWindow).timerOn = True
        Close()
    End Sub

End Class
