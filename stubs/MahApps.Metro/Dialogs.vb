' Stand-in for MahApps.Metro's dialogs (the library is not served here): a plain WPF message box
' and a small progress window, with only the members that BranoMex uses.
Imports System.Runtime.CompilerServices
Imports MahApps.Metro.Controls

Namespace MahApps.Metro.Controls.Dialogs

    Public Enum MessageDialogStyle
        Affirmative
        AffirmativeAndNegative
    End Enum

    Public Enum MessageDialogResult
        Negative
        Affirmative
    End Enum

    Public Enum MetroDialogColorScheme
        Theme
        Accented
        Inverted
    End Enum

    Public Class MetroDialogSettings
        Public Property AffirmativeButtonText As String = "OK"
        Public Property NegativeButtonText As String = "Cancel"
        Public Property AnimateShow As Boolean
        Public Property ColorScheme As MetroDialogColorScheme
    End Class

    ''' <summary>Closes the progress window that ShowProgressAsync opened.</summary>
    Public Class ProgressDialogController
        Private ReadOnly _window As Window

        Friend Sub New(window As Window)
            _window = window
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _window.IsVisible
            End Get
        End Property

        Public Function CloseAsync() As Task
            _window.Close()
            Return Task.FromResult(True)
        End Function
    End Class

    Public Module DialogManager

        <Extension>
        Public Function ShowMessageAsync(window As MetroWindow, title As String, message As String,
                                         Optional style As MessageDialogStyle = MessageDialogStyle.Affirmative,
                                         Optional settings As MetroDialogSettings = Nothing) As Task(Of MessageDialogResult)
            Dim buttons = If(style = MessageDialogStyle.AffirmativeAndNegative, MessageBoxButton.YesNo, MessageBoxButton.OK)
            ' This stub ignores settings and blocks on a system message box, then returns a
            ' finished task; MahApps.Metro shows an in-window dialog with the settings' button
            ' texts and completes the task on click.
            Dim answer = MessageBox.Show(window, message, title, buttons)
            Return Task.FromResult(If(answer = MessageBoxResult.Yes OrElse answer = MessageBoxResult.OK,
                                      MessageDialogResult.Affirmative, MessageDialogResult.Negative))
        End Function

        <Extension>
        Public Function ShowProgressAsync(window As MetroWindow, title As String, message As String,
                                          Optional isCancelable As Boolean = False,
                                          Optional settings As MetroDialogSettings = Nothing) As Task(Of ProgressDialogController)
            Dim progressWindow As New Window With {
                .Title = title, .Owner = window, .SizeToContent = SizeToContent.WidthAndHeight,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner, .ResizeMode = ResizeMode.NoResize,
                .Content = New StackPanel With {.Margin = New Thickness(20)}}
            Dim panel = DirectCast(progressWindow.Content, StackPanel)
            panel.Children.Add(New TextBlock With {.Text = message})
            panel.Children.Add(New ProgressBar With {.IsIndeterminate = True, .Height = 10, .Margin = New Thickness(0, 10, 0, 0)})
            ' A separate owned window replaces MahApps.Metro's in-window progress overlay, and
            ' isCancelable is ignored.
            progressWindow.Show()
            Return Task.FromResult(New ProgressDialogController(progressWindow))
        End Function

    End Module

End Namespace
