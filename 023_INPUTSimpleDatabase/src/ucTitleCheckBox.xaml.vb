' A check-box tile whose title, description, key, icon, tooltip text and accent colour are
' dependency properties. IsChecked is the hub: the inner toggle handlers write it, and its change
' callback mirrors the value to chk1, raises CheckedChanged and replays a fade storyboard. The
' fade speed depends on how recently the user pressed the mouse on the control, which the preview
' handler records before the toggle happens.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class ucTitleCheckBox
    Inherits UserControl
    ''' <summary>
    ''' Carries the control, the new state and its Key, so one handler can serve many boxes.
    ''' </summary>
    Public Event CheckedChanged(sender As ucTitleCheckBox, NewValue As Boolean, Key As String)

#Region " Dependencies "

    ''' <summary>
    ''' The default accent is the opaque colour ARGB 255, 0, 200, 245.
    ''' </summary>
    Public Shared ReadOnly KeyColorProperty As DependencyProperty = DependencyProperty.Register("KeyColor", GetType(Color), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(Color.FromArgb(255, 0, 200, 245)))

    Public Property KeyColor As Color
        Get
            Return GetValue(KeyColorProperty)
        End Get
        Set(value As Color)
            SetValue(KeyColorProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' A change notifies the static callback, which forwards to the instance method.
    ''' </summary>
    Public Shared ReadOnly IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsCheckedChanged)))

    Public Property IsChecked As Boolean
        Get
            Return CType(GetValue(IsCheckedProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsCheckedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uc As ucTitleCheckBox = CType(d, ucTitleCheckBox)
        ' uc.IsChecked already holds the new value when the callback runs, so it equals
        ' e.NewValue.
        uc.OnIsCheckedChanged(CType(e.OldValue, Boolean), uc.IsChecked)
    End Sub

    Protected Overridable Sub OnIsCheckedChanged(oldIsChecked As Boolean, newIsChecked As Boolean)
        ' _MyLoaded is false until Loaded, so values set during construction or from markup raise
        ' no event. They still sync chk1 and the fader.
        If _MyLoaded Then
            RaiseEvent CheckedChanged(Me, newIsChecked, Key)
        End If

        ' Writing the same value back ends any round trip through ToggleButton_Checked or
        ' Unchecked. A dependency property raises no change callback when its value does not
        ' change.
        chk1.IsChecked = newIsChecked
        Dim StoryboardFader As Storyboard = DirectCast(LayoutRoot.FindResource("StoryboardFader"), Storyboard)

        ' Stopping first makes every change replay the fade from its beginning.
        StoryboardFader.Stop()
        If newIsChecked Then
            StoryboardFader.SpeedRatio = 1
        Else
            ' If the last press was 3 seconds ago, or never (the field starts a day back),
            ' unchecking uses 9999 and the fade ends almost at once. After a press 1 second ago,
            ' SpeedRatio keeps whatever value it had before.
            If Date.Now.Subtract(_UserMouseDownDate).TotalSeconds > 2 Then
                StoryboardFader.SpeedRatio = 9999
            Else
                'moet traag verdwijnen
            End If
        End If
        StoryboardFader.Begin()

    End Sub

#End Region

    ' Properties 
    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata("na"))

    Public Property Title As String
        Get
            Return CType(GetValue(TitleProperty), String)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata("na"))

    Public Property Description As String
        Get
            Return CStr(GetValue(DescriptionProperty))
        End Get
        Set(value As String)
            SetValue(DescriptionProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Nothing, with no change callback.
    ''' </summary>
    Public Shared ReadOnly ToolTipTextProperty As DependencyProperty = DependencyProperty.Register("ToolTipText", GetType(String), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(CType(Nothing, PropertyChangedCallback)))

    Public Property ToolTipText As String
        Get
            Return CStr(GetValue(ToolTipTextProperty))
        End Get
        Set(value As String)
            SetValue(ToolTipTextProperty, value)
        End Set
    End Property
    Public Shared ReadOnly KeyProperty As DependencyProperty = DependencyProperty.Register("Key", GetType(String), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata("na"))

    Public Property Key As String
        Get
            Return CStr(GetValue(KeyProperty))
        End Get
        Set(value As String)
            SetValue(KeyProperty, value)

        End Set
    End Property
    ''' <summary>
    ''' One BitmapImage from the assembly's Images/Home.png is the default for every instance that
    ''' sets no icon.
    ''' </summary>
    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(ImageSource), GetType(ucTitleCheckBox), New FrameworkPropertyMetadata(New Media.Imaging.BitmapImage(New Uri("/INPUT%20-%20SimpleDatabase;component/Images/Home.png", UriKind.Relative))))
    Public Property Icon As ImageSource
        Get
            Return CType(GetValue(IconProperty), ImageSource)
        End Get
        Set(value As ImageSource)
            SetValue(IconProperty, value)

        End Set
    End Property

    ''' <summary>
    ''' The inner button only writes IsChecked; all other effects come from the change callback.
    ''' </summary>
    Private Sub ToggleButton_Checked(sender As Object, e As RoutedEventArgs)
        IsChecked = True
    End Sub

    Private Sub ToggleButton_Unchecked(sender As Object, e As RoutedEventArgs)
        IsChecked = False
    End Sub

    ''' <summary>
    ''' Starts one day in the past, so a change made before any press counts as not user-driven.
    ''' </summary>
    Dim _UserMouseDownDate As Date = Date.Now.Subtract(TimeSpan.FromDays(1))
    Dim _MyLoaded As Boolean
    Private Sub ucTitleCheckBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _MyLoaded = True
    End Sub

    ''' <summary>
    ''' Preview events tunnel before the inner button handles the press, so the timestamp is set
    ''' before IsChecked changes.
    ''' </summary>
    Private Sub ucTitleCheckBox_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        _UserMouseDownDate = Date.Now
    End Sub
End Class
