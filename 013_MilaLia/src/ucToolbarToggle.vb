Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Mini-toolbar button for one script, showing its icon and title. Checking it selects the script
''' (MainWindow keeps exactly one checked); a double click asks MainWindow to play it.
''' </summary>
Public Class ucToolbarToggle
    Inherits ToggleButton
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event RunRequest(ByVal sender As ucToolbarToggle)

    Private _Text As String = ""
    Public Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            If _Text = value Then Return
            _Text = value
            RaisePropertyChanged("Text")
        End Set
    End Property

    Private _Script As ScriptItem
    Public Property Script As ScriptItem
        Get
            Return _Script
        End Get
        Set(value As ScriptItem)
            _Script = value
            RaisePropertyChanged("Script")
        End Set
    End Property

    Private Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Rebuilds the content from the script's icon and the Text.
    ''' </summary>
    Public Sub UpdateIcon()
        Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim src As ImageSource = Nothing
        If _Script IsNot Nothing Then src = ImageStringToImageSource(_Script.IconString)
        If src IsNot Nothing Then
            sp.Children.Add(New Image With {.Source = src, .Width = 16, .Height = 16, .Margin = New Thickness(0, 0, 3, 0)})
        End If
        sp.Children.Add(New TextBlock With {.Text = _Text, .VerticalAlignment = VerticalAlignment.Center})
        Content = sp
    End Sub

    Protected Overrides Sub OnChecked(e As RoutedEventArgs)
        MyBase.OnChecked(e)
        RaisePropertyChanged("IsChecked")
    End Sub

    Protected Overrides Sub OnUnchecked(e As RoutedEventArgs)
        MyBase.OnUnchecked(e)
        RaisePropertyChanged("IsChecked")
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseButtonEventArgs)
        MyBase.OnMouseDoubleClick(e)
        RaiseEvent RunRequest(Me)
    End Sub

    ''' <summary>
    ''' Turns a Base64 image (as stored in ScriptItem.IconString) into an image source; Nothing for an
    ''' empty or unreadable string.
    ''' </summary>
    Public Shared Function ImageStringToImageSource(ByVal ImageString As String) As ImageSource
        If String.IsNullOrEmpty(ImageString) Then Return Nothing
        Try
            Dim bi As New BitmapImage
            Using ms As New IO.MemoryStream(Convert.FromBase64String(ImageString))
                bi.BeginInit()
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.StreamSource = ms
                bi.EndInit()
            End Using
            bi.Freeze()
            Return bi
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
