Imports System.Windows

''' <summary>
''' Дистрибутив программного комплекса, который предлагает сервер обновлений.
''' </summary>
Public Class Package
    Property Version As String
End Class

''' <summary>
''' Выбор версии программного комплекса; selectedValue пуст, если окно закрыто без выбора.
''' </summary>
Public Class UpdPKWindow

    Friend selectedValue As String

    Friend Sub New(packages As List(Of Package), currentVersion As Version)
        InitializeComponent()
        tbCurrentVersion.Text = $"Текущая версия: {currentVersion}"
        lbPackages.ItemsSource = packages
    End Sub

    Private Sub BtnSelect_Click(sender As Object, e As RoutedEventArgs)
        If lbPackages.SelectedItem Is Nothing Then Return
        selectedValue = DirectCast(lbPackages.SelectedItem, Package).Version
        Close()
    End Sub

End Class
