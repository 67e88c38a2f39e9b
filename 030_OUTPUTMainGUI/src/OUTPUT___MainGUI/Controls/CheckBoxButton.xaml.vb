' A WPF user control that shows one boolean setting as either a check box or a push-style toggle,
' and keeps the two in step. A click on either one writes the shared IsChecked value, which raises
' CheckedChanged and starts a short timer. When the timer fires it copies the value back to both
' controls. Color and FavoriteSelected update the screen through the dispatcher, and
' UpdateLayoutSize changes the size based on the width it is given.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports MAINInterface.My.Resources
Imports OUTPUT___MainGUI.Interfaces

Namespace OUTPUT___MainGUI.Controls
Public Class CheckBoxButton
    Implements IButton

    ''' <summary>
    ''' A one-shot timer that delays copying IsChecked to both check boxes; the IsChecked setter
    ''' starts it and its tick handler stops it.
    ''' </summary>
    Private WithEvents Tmr As New DispatcherTimer

    Public Event UserClicked(sender As Object)
    Public Event CheckedChanged(sender As Object, value As Boolean)
    Private Delegate Sub BoolDelegate(value As Boolean)

    Public Property TextUntranslated As String Implements IButton.TextUntranslated
    Public Property GroupName As String Implements IButton.GroupName

    Private _Color As Color
    ''' <summary>
    ''' The value is stored right away, but Col1 and Col2 are changed later through BeginInvoke, so
    ''' code on another thread can set it without touching the UI directly.
    ''' </summary>
    Public Property Color As Color Implements IButton.Color
        Get
            Return _Color
        End Get
        Set(value As Color)
            _Color = value
            Me.Dispatcher.BeginInvoke(
                New Action(Sub()
                               Col1.Color = _Color
                               Col2.Color = _Color
                           End Sub))
        End Set
    End Property
    Public Property GuiInfoObject As MAINInterface.TB.Projects.PluginManager.clsGuiInfo Implements IButton.GuiInfoObject
    Public Property LanguageObject As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011 Implements IButton.LanguageObject

    Public Property AdminEdit As Boolean Implements IButton.AdminEdit

    ''' <summary>
    ''' This sets chkButton, whose Checked/Unchecked handler passes the value on to IsChecked, so
    ''' CheckedChanged is raised only if the value really changes.
    ''' </summary>
    Public Sub ResetValue() Implements IButton.ResetValue
        chkButton.IsChecked = DefaultValue
    End Sub

    Dim _FavoriteSelected As Boolean
    Public Property FavoriteSelected As Boolean Implements IButton.FavoriteSelected
        Get
            Return _FavoriteSelected
        End Get
        Set(value As Boolean)
            _FavoriteSelected = value
            Me.Dispatcher.BeginInvoke(
                New Action(Sub()
                               If _FavoriteSelected Then
                                   BorderOutFav.Visibility = Visibility.Visible
                               Else
                                   BorderOutFav.Visibility = Visibility.Collapsed
                               End If
                           End Sub))
        End Set
    End Property
    Public Property DefaultValue As Boolean

    Dim _IsChecked As Boolean = False
    ''' <summary>
    ''' The equality exit is what ends the loop: when the tick writes back to the boxes, their
    ''' handlers assign the same value and stop here. Example: the user checks chkButton, IsChecked
    ''' becomes True and CheckedChanged(True) is raised; 100 ms later chkPush is set to True, its
    ''' handler assigns True, and the setter exits.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            If _IsChecked = value Then Exit Property
            _IsChecked = value
            RaiseEvent CheckedChanged(Me, _IsChecked)
            Tmr.Start()
        End Set
    End Property
    ''' <summary>
    ''' Each box is written only if it differs, which avoids extra Checked events, and each has its
    ''' own Try so that one box failing does not skip the other.
    ''' </summary>
    Private Sub SetChkButton(value As Boolean)
        Try
            If Not chkButton.IsChecked.Value = value Then chkButton.IsChecked = value
        Catch ex As Exception

        End Try

        Try
            If Not chkPush.IsChecked.Value = value Then chkPush.IsChecked = value
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The same text goes to both variants, so the title stays correct when SetAsPushButton
    ''' switches between them.
    ''' </summary>
    Public Property Title As String
        Get
            Return tblTitle.Text
        End Get
        Set(value As String)
            tblTitle.Text = value
            txtPush.Text = value
        End Set
    End Property

    Private Sub btnReset_Click(sender As Object, e As RoutedEventArgs)
        chkButton.IsChecked = DefaultValue
    End Sub

    Public Sub New()
        InitializeComponent()
        Tmr.Interval = TimeSpan.FromMilliseconds(100)
    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick
        Tmr.Stop()
        Dim d As New BoolDelegate(AddressOf SetChkButton)
        ' _IsChecked is read when the tick fires, so the boxes get the latest state even if it
        ' changed more than once during the interval.
        chkButton.Dispatcher.Invoke(d, _IsChecked)

    End Sub
    Private Sub chkButton_Checked1(sender As Object, e As RoutedEventArgs) Handles chkButton.Checked, chkButton.Unchecked
        IsChecked = chkButton.IsChecked.Value
    End Sub
    ''' <summary>
    ''' The title is hidden with opacity rather than collapsed, so it still takes up layout space
    ''' while txtPush shows the text in push mode.
    ''' </summary>
    Public Sub SetAsPushButton(value As Boolean)
        If value = True Then
            chkButton.Visibility = Visibility.Collapsed
            chkPush.Visibility = Visibility.Visible
            tblTitle.Opacity = 0
        Else
            chkButton.Visibility = Visibility.Visible
            chkPush.Visibility = Visibility.Collapsed
            tblTitle.Opacity = 1
        End If
    End Sub


    Private Sub chkPush_Checked(sender As Object, e As RoutedEventArgs) Handles chkPush.Checked, chkPush.Unchecked
        IsChecked = chkPush.IsChecked.Value
    End Sub

    Private Sub UpdateLayoutSize(ByVal Wi As Double) Implements IButton.UpdateLayoutSize
        ' Example: Wi = 750 is not below 600 but is below 900, which gives width 106 and fonts
        ' 9/10. At 1500 and above, only chkButton's font (14) differs from the band below.
        Select Case Wi
            Case Is < 600
                LayoutRoot.Margin = New Thickness(2, 2, 2, 4)
                LayoutRoot.Width = 96
                tblTitle.FontSize = 8
                chkButton.FontSize = 9
            Case Is < 900
                LayoutRoot.Margin = New Thickness(2, 6, 2, 8)
                LayoutRoot.Width = 106
                tblTitle.FontSize = 9
                chkButton.FontSize = 10
            Case Is < 1500
                LayoutRoot.Margin = New Thickness(2, 8, 2, 16)
                LayoutRoot.Width = 116
                tblTitle.FontSize = 11.5
                chkButton.FontSize = 12
            Case Else
                LayoutRoot.Margin = New Thickness(2, 8, 2, 16)
                LayoutRoot.Width = 116
                tblTitle.FontSize = 11.5
                chkButton.FontSize = 14
        End Select
    End Sub

    Private Sub CheckBoxButton_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    ''' <summary>
    ''' Because this is the tunnelling preview event, UserClicked is raised for a left press
    ''' anywhere in the control, before the inner check box handles that press.
    ''' </summary>
    Private Sub CheckBoxButton_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        RaiseEvent UserClicked(Me)
    End Sub
End Class
End Namespace
