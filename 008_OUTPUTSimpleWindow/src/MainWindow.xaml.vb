' Hosts a WPF window with a center panel of demo grids, a bottom info panel and a toolbar of
' plugin buttons, and talks to the host only through the SendMessage event. AddNewPluginControl
' turns a clsGuiInfo into a ucItemButton, links the two through FrameWorkElementTarget and
' subscribes to the object's title and value events. Value changes are run on the UI thread and
' mapped to the checked state, while a toggle writes the matching option back into ValueText and
' notifies the host.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports MAINInterface.TB.Projects.PluginManager
Imports TB_Language_Editor.TB.SystemMain.Language
Partial Public Class MainWindow
    ''' <summary>
    ''' Result is ByRef so a handler can hand a value back to the raiser, as GETGROUPCOLOR does with
    ''' the group colour.
    ''' </summary>
    Public Event SendMessage(ByVal sender As Object, ByVal Command As String, ByVal Param1 As Object, ByVal Param2 As Object, ByRef Result As Object)
    Private WithEvents cLanguage As clsLanguage2011
    Public Property AdminEdit As Boolean
    ''' <summary>
    ''' The setter ignores re-assignment of the same instance; a new non-null language immediately
    ''' runs the change handler with its selected item, the same path the LanguageChanged event
    ''' takes.
    ''' </summary>
    Public Property LanguageSelected As ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As ILanguage)
            If cLanguage Is value = False Then
                cLanguage = value
                If cLanguage Is Nothing = False Then
                    cLang_LangageChanged(cLanguage.SelectedLanguageItem)
                End If
            End If
        End Set
    End Property
    Private Sub cLang_LangageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged

    End Sub

    ''' <summary>
    ''' Caps the grid at 450 wide. btnAnimate_Click walks ChildPanel assuming every child is a Grid,
    ''' so content should only enter it through here.
    ''' </summary>
    Public Sub AddControlCenter(Gd As Grid)
        Gd.MaxWidth = 450
        ChildPanel.Children.Add(Gd)
    End Sub

    Public Sub AddControlBottom(Gd As Grid)
        InfoPanel.Children.Add(Gd)
    End Sub

    Private Sub btnTest_Click(sender As Object, e As RoutedEventArgs) Handles btnTest.Click
        Dim Img As New Image
        Img.Source = New BitmapImage(New Uri("/OUTPUT%20-%20SimpleWindow;component/Images/Idea%20sharing.png", UriKind.Relative))

        Dim Gd As New Grid
        Gd.Children.Add(Img)
        AddControlCenter(Gd)
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Removes whatever the XAML placed in ChildPanel so the panel starts empty.
        ChildPanel.Children.Clear()
    End Sub

    Private Sub btnColor_Click(sender As Object, e As RoutedEventArgs) Handles btnColor.Click
        Dim newGrid As New Grid
        Dim newRect As New Rectangle
        newRect.Width = 250
        newRect.Height = 250
        ' Rnd gives a Single in [0,1), so each channel ends up 0 to 255 after CByte rounding, e.g.
        ' 0.5 * 255 = 127.5 rounds to 128; alpha 255 keeps it opaque.
        newRect.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, CByte(Rnd() * 255), CByte(Rnd() * 255), CByte(Rnd() * 255)))

        Dim newBar As New ProgressBar
        newBar.Height = 24
        newBar.VerticalAlignment = Windows.VerticalAlignment.Bottom

        newGrid.Children.Add(newRect)
        newGrid.Children.Add(newBar)

        ' A new bar starts in the toggle's current state so it matches the bars btnAnimate_Click
        ' already switched.
        newBar.IsIndeterminate = btnAnimate.IsChecked.Value
        AddControlCenter(newGrid)
    End Sub


    Private Sub btnAnimate_Click(sender As Object, e As RoutedEventArgs) Handles btnAnimate.Click
        ' The typed For Each casts each child to Grid and each grandchild to FrameworkElement; any
        ' other child type throws InvalidCastException.
        For Each newGrid As Grid In ChildPanel.Children
            For Each ChildControl As FrameworkElement In newGrid.Children
                If TypeOf ChildControl Is ProgressBar Then
                    DirectCast(ChildControl, ProgressBar).IsIndeterminate = btnAnimate.IsChecked.Value
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Hides the window instead of closing it
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Only a close while visible is cancelled: the window hides and the host gets Main/Exit. A
        ' close arriving while already hidden goes through and really closes the window.
        If Me.Visibility = Windows.Visibility.Visible Then
            Me.Visibility = Windows.Visibility.Hidden
            e.Cancel = True
            RaiseEvent SendMessage(Me, "Main", "Exit", Nothing, Nothing)
        End If
    End Sub
    Public Sub ClearButtons()
        MyToolbar1.Children.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing when gObject.Parent is Nothing; otherwise the parent must be an IBase, since
    ''' DirectCast throws on any other type.
    ''' </summary>
    Public Sub AddNewPluginControl(gObject As clsGuiInfo)
        Dim _parent As Object = gObject.Parent
        Dim NewControl As IButton = Nothing
        Dim Values As clsValueSettingsStringParser = Nothing

        If _parent IsNot Nothing Then
            Dim i As IBase = DirectCast(_parent, IBase)

            ' The host fills this through the ByRef Result of GETGROUPCOLOR. If no handler sets
            ' it, the button keeps the button's own default dark grey.
            Dim DefaultColor As System.Windows.Media.Color = System.Windows.Media.Color.FromArgb(&HFF, 50, 50, 50)
            'Defaultwert 
            RaiseEvent SendMessage(Me, "GETGROUPCOLOR", gObject, Nothing, DefaultColor)

            Dim ControlType As Integer = 0
            If gObject.ValueInfo IsNot Nothing Then
                If gObject.ValueInfo.SettingsAvailable Then
                    Values = New clsValueSettingsStringParser(gObject.ValueInfo.ValueSettingsString)
                    If Not Values.IsOptionList Then
                        Dim ValueRange = Values.Range
                    End If
                End If
            End If

            Select Case ControlType
                Case 0
                    Dim Tmp = New ucItemButton
                    NewControl = Tmp
                    Tmp.Style = Resources("DefaultStyle")

                    If gObject.ValueInfo IsNot Nothing Then
                        Values = New clsValueSettingsStringParser(gObject.ValueInfo.ValueSettingsString)
                        ' DefaultValue is true when the parsed default differs from zero by more
                        ' than 0.01, e.g. 1 gives True and 0 gives False; Checked needs the parsed
                        ' current value to be exactly 1.
                        Tmp.DefaultValue = Math.Abs(Values.Default) > 0.01
                        Tmp.Checked = Values.GetValue(gObject.ValueText) = 1
                    Else
                        ' Without ValueInfo the raw text decides: only "1" checks the button.
                        Tmp.Checked = gObject.ValueText = "1"
                    End If


                    ' This back-reference is how GuiObject_TitleChanged and
                    ' GuiObject_ValueChangedAsync find the button from the sender.
                    gObject.FrameWorkElementTarget = Tmp
                    AddHandler Tmp.CheckedChanged, AddressOf ucItemButton_CheckChanged
            End Select

            If NewControl IsNot Nothing Then

                If TypeOf gObject Is clsGuiInfo Then
                    'Child
                    Dim obj As IBase = DirectCast(gObject.Parent, IBase)
                    NewControl.GroupName = i.GroupName
                End If
                NewControl.Color = DefaultColor
                NewControl.LanguageObject = cLanguage
                NewControl.TextUntranslated = gObject.Title
                NewControl.AdminEdit = Me.AdminEdit
                NewControl.GuiInfoObject = gObject
                ' NaN lets WPF size the height to the content.
                CType(NewControl, FrameworkElement).Height = Double.NaN
                AddHandler NewControl.GuiInfoObject.TitleChanged, AddressOf GuiObject_TitleChanged
                AddHandler NewControl.GuiInfoObject.ValueChanged, AddressOf GuiObject_ValueChanged
                MyToolbar1.Children.Add(NewControl)
            End If
        End If
    End Sub


    Private Sub ucUpDownBox_ValueChanged(sender As Object, NewValue As Single)
        RaiseEvent SendMessage(Me, "ucButtonChanged", Nothing, Nothing, Nothing)
    End Sub


    Private Sub GuiObject_TitleChanged(sender As clsGuiInfo, NewTitle As String)
        If TypeOf sender.FrameWorkElementTarget Is ucItemButton Then
            DirectCast(sender.FrameWorkElementTarget, ucItemButton).TextUntranslated = NewTitle
        End If
    End Sub

    Private Sub GuiObject_ValueChanged(sender As clsGuiInfo, NewValue As String)
        ' The check lets ValueChanged arrive on any thread; Dispatcher.Invoke runs the update
        ' synchronously on the window's thread, where WPF controls must be touched.
        If Not Dispatcher.CheckAccess() Then
            Dim Delex As GuiDelegate = New GuiDelegate(AddressOf GuiObject_ValueChangedAsync)
            Me.Dispatcher.Invoke(Delex, sender, NewValue)
        Else
            GuiObject_ValueChangedAsync(sender, NewValue)
        End If
    End Sub

    Private Sub GuiObject_ValueChangedAsync(sender As clsGuiInfo, NewValue As String)
        If TypeOf sender.FrameWorkElementTarget Is ucItemButton Then
            Dim Target As ucItemButton = DirectCast(sender.FrameWorkElementTarget, ucItemButton)

            Dim guiObject As clsGuiInfo = Target.GuiInfoObject

            Dim l As New List(Of String)

            If guiObject IsNot Nothing Then
                If guiObject.ValueInfo IsNot Nothing Then
                    ' OptionList is read as off|on: with two or more entries the button is checked
                    ' only when NewValue equals the second, e.g. "Stop|Start" with "Start" checks
                    ' it. With fewer entries, or no ValueInfo, only "1" checks it.
                    l.AddRange(guiObject.ValueInfo.OptionList.Split("|"c))
                End If
            End If
            If l.Count > 1 Then
                If NewValue = l(1) Then
                    Target.Checked = True
                Else
                    Target.Checked = False
                End If
            Else
                If NewValue = "1" Then
                    Target.Checked = True
                Else
                    Target.Checked = False
                End If
            End If
        End If

    End Sub

    Private Delegate Sub GuiDelegate(sender As clsGuiInfo, NewValue As String)

    ''' <summary>
    ''' AddAsNewValue is the new checked state. With settings and at least two options, the host
    ''' first gets FRAMEWORK_CONTROL if the source is a FrameworkElement, then ValueText becomes
    ''' option 1 when checked or option 0 when not.
    ''' </summary>
    Private Sub ucItemButton_CheckChanged(sender As Object, AddAsNewValue As Boolean)
        Dim guiObject As clsGuiInfo = DirectCast(sender, ucItemButton).GuiInfoObject

        If guiObject IsNot Nothing Then
            'Start/Close
            If guiObject.ValueInfo IsNot Nothing Then
                If guiObject.ValueInfo.SettingsAvailable Then


                    Dim l As New List(Of String)
                    l.AddRange(guiObject.ValueInfo.OptionList.Split("|"c))
                    If l.Count > 1 Then
                        Dim doStartRead As Boolean = False
                        If TypeOf guiObject.FrameWorkElementSource Is FrameworkElement Then
                            RaiseEvent SendMessage(Me, "FRAMEWORK_CONTROL", guiObject.FrameWorkElementSource, AddAsNewValue, doStartRead)
                        End If

                        If AddAsNewValue Then
                            guiObject.ValueText = l(1)
                        Else
                            guiObject.ValueText = l(0)
                        End If
                    End If

                End If
            End If
        End If
        ' Raised on every toggle, even when there is no gui object or no value was written.
        RaiseEvent SendMessage(Me, "ucButtonChanged", Nothing, Nothing, Nothing)

    End Sub

End Class
