' Stand-in for MahApps.Metro's window and controls (the library is not served here): plain WPF
' controls with only the members that BranoMex uses.
Namespace MahApps.Metro.Controls

    Public Enum Position
        Left
        Right
        Top
        Bottom
    End Enum

    Public Enum FlyoutTheme
        Adapt
        Inverse
        Dark
        Light
        Accent
    End Enum

    ''' <summary>A window that lays its flyouts over its content.</summary>
    Public Class MetroWindow
        Inherits Window

        Public Property ShowIconOnTitleBar As Boolean = True
        Public Property IsMaxRestoreButtonEnabled As Boolean = True
        Public Property Flyouts As FlyoutsControl

        Protected Overrides Sub OnInitialized(e As EventArgs)
            MyBase.OnInitialized(e)
            If Flyouts Is Nothing Then Return
            Dim host As New Grid
            Dim content As Object = Me.Content
            Me.Content = host
            If TypeOf content Is UIElement Then host.Children.Add(DirectCast(content, UIElement))
            host.Children.Add(Flyouts)
            If Not IsMaxRestoreButtonEnabled Then ResizeMode = ResizeMode.CanMinimize
        End Sub
    End Class

    Public Class FlyoutsControl
        Inherits ItemsControl
    End Class

    ''' <summary>A panel shown at one side of the window while IsOpen is True; its close button hides it.</summary>
    Public Class Flyout
        Inherits ContentControl

        Public Property Position As Position
        Public Property Theme As FlyoutTheme

        Public Sub New()
            Visibility = Visibility.Collapsed
            Dim panel As New FrameworkElementFactory(GetType(DockPanel))
            Dim closeButton As New FrameworkElementFactory(GetType(Button))
            closeButton.SetValue(DockPanel.DockProperty, Dock.Top)
            closeButton.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Right)
            closeButton.SetValue(ContentProperty, "✕")
            closeButton.AddHandler(Button.ClickEvent, New RoutedEventHandler(Sub() IsOpen = False))
            panel.AppendChild(closeButton)
            panel.AppendChild(New FrameworkElementFactory(GetType(ContentPresenter)))
            Template = New ControlTemplate(GetType(Flyout)) With {.VisualTree = panel}
        End Sub

        Public Property IsOpen As Boolean
            Get
                Return Visibility = Visibility.Visible
            End Get
            Set(value As Boolean)
                Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            End Set
        End Property
    End Class

    Public Class MetroProgressBar
        Inherits ProgressBar
    End Class

End Namespace
