''' <summary>
''' Opened by "Translate all" on PageTranslate (cShared.WndAutoAll): runs PageAutoTranslation over
''' every row of the selected language, from the first row on, in a window of its own. PageTranslate
''' creates it once and calls Show again on later clicks, so closing only hides it.
''' </summary>
Public Class WindowAutoTranslateAll
    Inherits System.Windows.Window

    Private ReadOnly ContentFrame As New System.Windows.Controls.Frame

    Public Sub New()
        Title = "Translate all"
        Width = 600
        Height = 500
        ContentFrame.NavigationUIVisibility = System.Windows.Navigation.NavigationUIVisibility.Hidden
        Content = ContentFrame
        ' -1 makes PageAutoTranslation start at row 0 instead of the selected row.
        cShared.FirstSelectedIndex = -1
        ContentFrame.Navigate(New PageAutoTranslation)
    End Sub

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        e.Cancel = True
        Hide()
    End Sub
End Class
