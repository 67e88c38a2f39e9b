' A WPF user control that works as a titled toggle button whose state lives in the IsChecked
' dependency property. The ToggleButton Checked and Unchecked handlers write that property, and
' its change callback copies the value back to chk1, raises CheckedChanged with Key, and restarts
' the "StoryboardFader" storyboard. A left mouse press on the control records its time and raises
' UserClicked. That timestamp decides whether unchecking animates at the earlier speed or jumps
' almost straight to the end. The IButton members add a dispatcher-driven favorite border and
' width-based sizing.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Namespace OUTPUT___MainGUI.Controls
Partial Public Class ucTitleCheckBox
    Implements OUTPUT___MainGUI.Interfaces.IButton

    ''' <summary>
    ''' Checked Changed
    ''' </summary>
    Public Event CheckedChanged(ByVal sender As ucTitleCheckBox, ByVal NewValue As Boolean, Key As String)

    ''' <summary>
    ''' Last mouse down
    ''' </summary>
    Private _UserMouseDownDate As Date = Date.Now.Subtract(TimeSpan.FromDays(1))


    ''' <summary>
    ''' Raised on every preview left mouse press anywhere in the control, before any child handles
    ''' the click.
    ''' </summary>
    Public Event UserClicked(sender As Object)

    ''' <summary>
    ''' Backing field for FavoriteSelected; the queued visibility update reads it when it runs.
    ''' </summary>
    Private _FavoriteSelected As Boolean

    Public Property FavoriteSelected As Boolean Implements OUTPUT___MainGUI.Interfaces.IButton.FavoriteSelected
        Get
            Return _FavoriteSelected
        End Get
        Set(value As Boolean)
            _FavoriteSelected = value
            ' BeginInvoke queues the visibility change on the UI thread, so the setter can be
            ' called from another thread. The border updates after the setter returns, and each
            ' queued update shows the field's value at the moment it runs.
            Me.Dispatcher.BeginInvoke(Sub()
                                          If _FavoriteSelected Then
                                              BorderOutFav.Visibility = Windows.Visibility.Visible
                                          Else
                                              BorderOutFav.Visibility = Windows.Visibility.Collapsed
                                          End If
                                      End Sub)
        End Set
    End Property

    Public Property KeyColor As Color
        Get
            Return GetValue(KeyColorProperty)
        End Get
        Set(ByVal value As Color)
            SetValue(KeyColorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly KeyColorProperty As DependencyProperty = DependencyProperty.Register("KeyColor", GetType(Color),
        GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(Color.FromArgb(255, 0, 200, 245)))

    Public Property IsChecked As Boolean
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shared callback required by the metadata; it forwards to the instance method, reading the
    ''' new value back from the property.
    ''' </summary>
    Private Shared Sub OnIsCheckedChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, ucTitleCheckBox).OnIsCheckedChanged(CType(e.OldValue, Boolean), CType(d, ucTitleCheckBox).IsChecked)
    End Sub

    ''' <summary>
    ''' WPF calls this only when the value really changes, so setting chk1 to the same value cannot
    ''' loop back here. The event fires before chk1 is synced and before the animation restarts.
    ''' </summary>
    Protected Overridable Sub OnIsCheckedChanged(ByVal oldIsChecked As Boolean, ByVal newIsChecked As Boolean)
        RaiseEvent CheckedChanged(Me, newIsChecked, Key)
        Me.chk1.IsChecked = newIsChecked
        Dim myStoryboard As Storyboard = CType(LayoutRoot.FindResource("StoryboardFader"), Storyboard)
        ' Stopping first makes Begin restart the fader from the start instead of layering on a
        ' running run.
        myStoryboard.Stop()
        If newIsChecked Then
            myStoryboard.SpeedRatio = 1
        Else
            ' An uncheck more than two seconds after the last mouse press, such as a ResetValue
            ' call, plays at 9999 times speed and lands on the final frame almost at once. An
            ' uncheck 0.5 s after a press keeps the previous ratio, which is 1 after any check.
            ' The initial timestamp is one day old, so an uncheck before any click is fast.
            If Date.Now.Subtract(_UserMouseDownDate).TotalSeconds > 2 Then
                myStoryboard.SpeedRatio = 9999
            End If
        End If
        myStoryboard.Begin()
    End Sub

    ''' <summary>
    ''' Default False with the change callback; setting the same value raises nothing.
    ''' </summary>
    Public Shared ReadOnly IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsCheckedChanged)))

    Public Property Title As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata("na"))

    Public Property ToolTipText As String
        Get
            Return GetValue(ToolTipTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ToolTipTextProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ToolTipTextProperty As DependencyProperty = DependencyProperty.Register("ToolTipText", GetType(String), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(Nothing))

    Public Property Key As String
        Get
            Return GetValue(KeyProperty)
        End Get
        Set(ByVal value As String)
            SetValue(KeyProperty, value)
        End Set
    End Property

    Public Shared ReadOnly KeyProperty As DependencyProperty = DependencyProperty.Register("Key", GetType(String), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata("na"))

    Public Property Icon As ImageSource
        Get
            Return GetValue(IconProperty)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(IconProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Default icon is the Home.png resource from the application assembly.
    ''' </summary>
    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(ImageSource), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(New Media.Imaging.BitmapImage(New Uri("/OUTPUT%20-%20MainGUI;component/Images/Home.png", UriKind.Relative))))

    Private Sub ToggleButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.IsChecked = True
    End Sub

    Private Sub ToggleButton_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.IsChecked = False
    End Sub

    Private Sub ucTitleCheckBox_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated

    End Sub

    Private Sub ucTitleCheckBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub ucTitleCheckBox_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        ' Timestamp read by OnIsCheckedChanged to tell user-driven unchecks from programmatic
        ' ones.
        _UserMouseDownDate = Date.Now
    End Sub

    Private Sub nudButton_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        RaiseEvent UserClicked(Me)
    End Sub

    ''' <summary>
    ''' AdminEdit
    ''' </summary>
    Public Property AdminEdit As Boolean Implements OUTPUT___MainGUI.Interfaces.IButton.AdminEdit

    Public Property Color As System.Windows.Media.Color Implements OUTPUT___MainGUI.Interfaces.IButton.Color

    Public Property GroupName As String Implements OUTPUT___MainGUI.Interfaces.IButton.GroupName

    Public Property GuiInfoObject As MAINInterface.TB.Projects.PluginManager.clsGuiInfo Implements OUTPUT___MainGUI.Interfaces.IButton.GuiInfoObject

    Public Property LanguageObject As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011 Implements OUTPUT___MainGUI.Interfaces.IButton.LanguageObject

    ''' <summary>
    ''' Goes through IsChecked, so CheckedChanged and the fader fire only if the control was
    ''' checked.
    ''' </summary>
    Public Sub ResetValue() Implements OUTPUT___MainGUI.Interfaces.IButton.ResetValue
        Me.IsChecked = False
    End Sub

    ''' <summary>
    ''' The getter always returns GroupName; values passed to the setter are discarded.
    ''' </summary>
    Public Property TextUntranslated As String Implements OUTPUT___MainGUI.Interfaces.IButton.TextUntranslated
        Get
            Return Me.GroupName
        End Get
        Set(value As String)

        End Set
    End Property

    Public Sub UpdateLayoutSize(Wi As Double) Implements OUTPUT___MainGUI.Interfaces.IButton.UpdateLayoutSize

        ' Thresholds are checked in ascending order, so the first matching band wins. For example,
        ' Wi = 1000 gives width 40 and font 9, and Wi = 1500 falls to Case Else with width 84.
        Select Case Wi
            Case Is < 900
                LayoutRoot.Width = 32
                txtTitle.FontSize = 8
            Case Is < 1100
                LayoutRoot.Width = 40
                txtTitle.FontSize = 9
            Case Is < 1500
                LayoutRoot.Width = 60
                txtTitle.FontSize = 11.5
            Case Else
                LayoutRoot.Width = 84
                txtTitle.FontSize = 11.5
        End Select

    End Sub
End Class
End Namespace
