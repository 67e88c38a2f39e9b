' A WPF toggle button control. A left click flips the Checked dependency property, which
' cross-fades the on and off images, restyles the title, updates the reset indicator and then
' raises CheckedChanged. The border color derives the gradient tones, and a fully transparent
' color hides the glass and text panels. The caption comes from the language object, looked up by
' TextUntranslated under a fixed key prefix, and a hidden measuring TextBox can derive the width
' from XSizeFactor. A parent IBase reached through GuiInfoObject drives enabled state and
' visibility, and a reset area raises ResetRequest so listeners can veto a return to DefaultValue.
#Region "Imports"

Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports MAINInterface.TB.Projects
Imports MAINInterface.TB.Projects.PluginManager
Imports OUTPUT___SimpleWindow.TB.SystemMain
Imports TB_Language_Editor.TB.SystemMain.Language
Imports System.Windows.Controls.Primitives
#End Region

<DefaultProperty("CheckedChanged")>
Public Class ucItemButton
    Inherits UserControl
    Implements IButton

#Region "Handling custom coloring"

    ''' <summary>
    ''' GroupName is only passed along with ResetRequest so that handlers can tell which group asks
    ''' for a reset, and its change callback does nothing.
    ''' </summary>
    Public Shared ReadOnly GroupNameProperty As DependencyProperty = DependencyProperty.Register(
        "GroupName", GetType(String), GetType(ucItemButton),
        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf OnGroupNameChange))

    ''' <summary>
    ''' Change callbacks run only on a real change, so this opaque dark gray default does not set
    ''' the gradient stops until Color is assigned.
    ''' </summary>
    Public Shared ReadOnly BorderColorProperty As DependencyProperty = DependencyProperty.Register(
        "BorderColor", GetType(Color), GetType(ucItemButton),
        New FrameworkPropertyMetadata(Color.FromArgb(&HFF, 50, 50, 50), FrameworkPropertyMetadataOptions.AffectsRender,
                                      AddressOf OnBorderColorChange))
    ''' <summary>
    ''' When False, ResetValue does nothing at all.
    ''' </summary>
    Public Shared ReadOnly SupportsResetProperty As DependencyProperty = DependencyProperty.Register(
        "SupportsReset", GetType(Boolean), GetType(ucItemButton), New FrameworkPropertyMetadata(True))
    ''' <summary>
    ''' DefaultValue is the state that ResetValue restores, and the reset indicator compares Checked
    ''' against it.
    ''' </summary>
    Public Shared ReadOnly DefaultValueProperty As DependencyProperty = DependencyProperty.Register(
        "DefaultValue", GetType(Boolean), GetType(ucItemButton), New FrameworkPropertyMetadata(False))
    Public Shared ReadOnly CheckedProperty As DependencyProperty = DependencyProperty.Register(
        "Checked", GetType(Boolean), GetType(ucItemButton), New FrameworkPropertyMetadata(False, AddressOf OnCheckedChanged))
    Public Shared ReadOnly TextUntranslatedProperty As DependencyProperty = DependencyProperty.Register(
        "TextUntranslated", GetType(String), GetType(ucItemButton),
        New FrameworkPropertyMetadata("", AddressOf OnTextUntranslatedChanged))
    Public Shared ReadOnly AdminEditProperty As DependencyProperty = DependencyProperty.Register(
        "AdminEdit", GetType(Boolean), GetType(ucItemButton), New FrameworkPropertyMetadata(False))
    ''' <summary>
    ''' RefreshLanguage writes the caption shown on the button here, and its change callback is
    ''' empty.
    ''' </summary>
    Public Shared ReadOnly TextTranslatedProperty As DependencyProperty = DependencyProperty.Register(
        "TextTranslated", GetType(String), GetType(ucItemButton),
        New FrameworkPropertyMetadata("", AddressOf OnTextTranslatedChanged))


    ''' <summary>
    ''' Raised only after the animation has started and the reset indicator is refreshed, carrying
    ''' the current Checked value.
    ''' </summary>
    Public Event CheckedChanged(sender As Object, NewValue As Boolean)
    Public Delegate Sub PropertyChangedCallback(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    ''' <summary>
    ''' Cancel is ByRef so a handler can veto the reset. The control then plays only the reset
    ''' animation and leaves Checked unchanged.
    ''' </summary>
    Delegate Sub ResetRequestEventHandler(sender As Object, GroupName As String, ByRef Cancel As Boolean)
    Public Event ResetRequest As ResetRequestEventHandler


#Region "GUI Enable"
    ''' <summary>
    ''' Used only to read calling method names off the stack in gObject_PropertyChanged.
    ''' </summary>
    Private cLog As New TB.SystemMain.clsLog

    ''' <summary>
    ''' Subscribes to the parent's PropertyChanged and applies its current Connect and Run state at
    ''' once. Removing the handler before adding it keeps a single subscription, because both Loaded
    ''' and the GuiInfoObject setter call this method for the same object.
    ''' </summary>
    Private Sub AddEnableFlag(gObject As clsGuiInfo)
        Dim oParentObject = gObject.Parent
        If Not oParentObject Is Nothing Then
            ' The parent is converted to IBase at run time, so a parent of another type makes this
            ' assignment throw.
            Dim EnableChangedObject As PluginManager.IBase = oParentObject
            RemoveHandler EnableChangedObject.PropertyChanged, AddressOf gObject_PropertyChanged
            AddHandler EnableChangedObject.PropertyChanged, AddressOf gObject_PropertyChanged
            SetConnect(EnableChangedObject.Connect)
            SetEnabled(EnableChangedObject.Run)
        End If
    End Sub
    ''' <summary>
    ''' Called on Unloaded and before GuiInfoObject is replaced, so the old parent no longer drives
    ''' this control.
    ''' </summary>
    Private Sub RemoveEnableFlag(gObject As clsGuiInfo)
        Dim oParentObject = gObject.Parent
        If Not oParentObject Is Nothing Then
            Dim EnableChangedObject As PluginManager.IBase = oParentObject
            RemoveHandler EnableChangedObject.PropertyChanged, AddressOf gObject_PropertyChanged
        End If
    End Sub
    ''' <summary>
    ''' BeginInvoke queues the change on the control's UI thread, so a PropertyChanged raised on
    ''' another thread can be handled, and the change applies asynchronously.
    ''' </summary>
    Private Sub SetEnabled(Value As Boolean)
        Me.Dispatcher.BeginInvoke(Sub() Me.IsEnabled = Value)
    End Sub

    ''' <summary>
    ''' Connect False collapses the whole control and True makes it visible again.
    ''' </summary>
    Private Sub SetConnect(Value As Boolean)
        Try
            Me.Dispatcher.BeginInvoke(Sub()
                                          If Value Then
                                              Me.Visibility = Windows.Visibility.Visible
                                          Else
                                              Me.Visibility = Windows.Visibility.Collapsed
                                          End If
                                      End Sub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The event carries only a class GUID, so the changed property is found by walking stack
    ''' frames 2 to 10 until one names a setter (":set_"). If none matches, the string from frame 10
    ''' remains and normally matches neither case below.
    ''' </summary>
    Private Sub gObject_PropertyChanged(ClassGUID As String)
        Dim MethodeString As String = ""
        For i As Integer = 2 To 10
            MethodeString = cLog.GetCallingMethodeString(i, Nothing)
            If MethodeString.ToLower.Contains(":set_") Then Exit For
        Next
        ' Searching the lowercased text but cutting the original keeps the property's own casing,
        ' which the case-sensitive Select Case needs. For example "…:set_Run" leaves "Run".
        If MethodeString.Contains("_") Then MethodeString = MethodeString.Substring(MethodeString.ToLower.LastIndexOf(":set_") + ":set_".Length)

        Select Case MethodeString
            Case "Run"
                Try
                    ' Re-reads the current value from the parent instead of trusting the event.
                    ' Exceptions are swallowed, so a failed cast leaves the state unchanged.
                    If _GuiInfoObject.Parent IsNot Nothing Then SetEnabled(CType(_GuiInfoObject.Parent, PluginManager.IBase).Run)
                Catch ex As Exception
                End Try

            Case "Connect"
                Try
                    If _GuiInfoObject.Parent IsNot Nothing Then SetConnect(CType(_GuiInfoObject.Parent, PluginManager.IBase).Connect)
                Catch ex As Exception
                End Try
        End Select

    End Sub

#End Region

    ''' <summary>
    ''' The IButton color is stored in BorderColorProperty, so setting it runs OnBorderColorChange.
    ''' </summary>
    Public Property Color As Color _
        Implements IButton.Color
        Get
            Return GetValue(BorderColorProperty)
        End Get
        Set(value As Color)
            SetValue(BorderColorProperty, value)
        End Set
    End Property
    Public Property GroupName As String _
        Implements IButton.GroupName
        Get
            Return GetValue(GroupNameProperty)
        End Get
        Set(value As String)
            SetValue(GroupNameProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Derives a lighter stop (+60) and a darker stop (-60) from the new color. For example,
    ''' (50,50,50) gives (110,110,110) and (0,0,0) once -10 is clamped to 0. Alpha 0 hides the glass
    ''' and text and makes the root transparent; any other alpha restores the fixed gray root.
    ''' </summary>
    Private Shared Sub OnBorderColorChange(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ucEditetItem As ucItemButton = CType(d, ucItemButton)
        Dim newBorderColor As Color = CType(e.NewValue, Color)
        ucEditetItem.Col1A.Color = AddLuminance(newBorderColor, 60)
        ucEditetItem.Col1B.Color = AddLuminance(newBorderColor, -60)
        If newBorderColor.A = 0 Then
            ucEditetItem.PanelGlass.Visibility = Visibility.Collapsed
            ucEditetItem.TextContentPanel.Visibility = Visibility.Collapsed
            ucEditetItem.LayoutRootColor.Color = Colors.Transparent
        Else
            ucEditetItem.PanelGlass.Visibility = Visibility.Visible
            ucEditetItem.TextContentPanel.Visibility = Visibility.Visible
            ucEditetItem.LayoutRootColor.Color = Color.FromArgb(&HFF, 79, 79, 79)
        End If

    End Sub
    Private Shared Sub OnGroupNameChange(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Shifts each RGB channel by Value, clamped to 0..255, and keeps alpha. For example,
    ''' (200,230,10) shifted by +60 gives (255,255,70).
    ''' </summary>
    Private Shared Function AddLuminance(Col As Color, Value As Integer) As Color
        Dim R As Integer = Math.Max(0, Math.Min(255, Col.R + Value))
        Dim G As Integer = Math.Max(0, Math.Min(255, Col.G + Value))
        Dim B As Integer = Math.Max(0, Math.Min(255, Col.B + Value))
        Return Color.FromArgb(Col.A, R, G, B)
    End Function

    ''' <summary>
    ''' -1 disables width scaling, and RefreshSize treats any value of 0 or less, or NaN, the same
    ''' way.
    ''' </summary>
    Private _XSizeFactor As Double = -1
    Public Property XSizeFactor As Double
        Get
            Return _XSizeFactor
        End Get
        Set(value As Double)
            _XSizeFactor = value
            RefreshSize()
        End Set
    End Property

    Public Property SupportsReset As Boolean
        Get
            Return GetValue(SupportsResetProperty)
        End Get
        Set(value As Boolean)
            SetValue(SupportsResetProperty, value)
        End Set
    End Property

    Public Property DefaultValue As Boolean
        Get
            Return GetValue(DefaultValueProperty)
        End Get
        Set(value As Boolean)
            SetValue(DefaultValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The indicator is active (red) only when Checked differs from DefaultValue.
    ''' </summary>
    Private Sub SetResetEnabled()
        SetResetEnabled(Not Checked = DefaultValue)
    End Sub

    ''' <summary>
    ''' The public overload lets callers force the indicator. Inactive is a gray fill with a light
    ''' stroke, and active is a red fill with a dark red stroke.
    ''' </summary>
    Public Sub SetResetEnabled(EnableReset As Boolean)
        If Not EnableReset Then
            Me.ResetColor.Fill = New SolidColorBrush(Colors.Gray)
            Me.ResetColor.Stroke = New SolidColorBrush(Color.FromArgb(&HFF, 200, 200, 200))
        Else
            Me.ResetColor.Fill = New SolidColorBrush(Colors.Red)
            Me.ResetColor.Stroke = New SolidColorBrush(Color.FromArgb(&HFF, 190, 0, 0))
        End If
    End Sub

#End Region

    Public Property Checked As Boolean
        Get
            Return GetValue(CheckedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckedProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Passes the old value from the event args and the current Checked as the new value.
    ''' </summary>
    Private Shared Sub OnCheckedChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, ucItemButton).OnCheckedChanged(CType(e.OldValue, Boolean), CType(d, ucItemButton).Checked)
    End Sub
    ''' <summary>
    ''' The guard runs the visuals and the event only on a real change. From here on oldChecked
    ''' holds the new state.
    ''' </summary>
    Protected Overridable Sub OnCheckedChanged(ByVal oldChecked As Boolean, ByVal newChecked As Boolean)
        If Not oldChecked = newChecked Then
            oldChecked = newChecked
            ' The checked look applies only when the color is not fully transparent, so a
            ' transparent button keeps the unchecked styling even while checked.
            If oldChecked And Color.A > 0 Then
                Me.BorderOnOffBackground.Opacity = 1
                txtTitle.Visibility = windows.Visibility.Collapsed
                TextShadow.Color = Colors.White
            Else
                Me.BorderOnOffBackground.Opacity = 0
                txtTitle.Visibility = windows.Visibility.Visible
                TextShadow.Color = Colors.Black
            End If

            ' Assigning ImgSrc to itself pushes the stored source into all three image elements if
            ' the glow image has none yet.
            If imgOnGlow.Source Is Nothing Then ImgSrc = ImgSrc


            ' Each storyboard child is cast to DoubleAnimation by the loops below, so any other
            ' child type would throw. Stop then Begin restarts the blend from the current values.
            Dim storyboardBlend As Storyboard = CType(Me.LayoutTextImage.Resources("storyboardBlend"), Storyboard)
            storyboardBlend.Stop()
            ' When checked, animations whose name contains "Off" fade to 0 and all others fade to
            ' 1, which shows the on images. Unchecking reverses this and dims the title to 0.75.
            If oldChecked Then
                For Each doubleAnimation As DoubleAnimation In storyboardBlend.Children
                    If doubleAnimation.Name.Contains("Off") Then
                        doubleAnimation.To = 0
                    Else
                        doubleAnimation.To = 1
                    End If
                Next
                txtTitle.Opacity = 1
            Else
                For Each doubleAnimation As DoubleAnimation In storyboardBlend.Children
                    If doubleAnimation.Name.Contains("Off") Then
                        doubleAnimation.To = 1
                    Else
                        doubleAnimation.To = 0
                    End If
                Next
                txtTitle.Opacity = 0.75
            End If
            storyboardBlend.Begin()

            ' The indicator is refreshed before CheckedChanged fires, so handlers see the updated
            ' state.
            SetResetEnabled()
            RaiseEvent CheckedChanged(Me, Checked)
        End If
    End Sub

    Private _ImageFile As FileInfo
    Private _ImgSrc As ImageSource

    ''' <summary>
    ''' True once any ImgSrc has been assigned, independent of ImageFile.
    ''' </summary>
    Public ReadOnly Property HasImage() As Boolean
        Get
            Return Not _ImgSrc Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' ImageFile is only stored and never loaded into ImgSrc here.
    ''' </summary>
    Public Property ImageFile As FileInfo
        Get
            Return _ImageFile
        End Get
        Set(value As FileInfo)
            _ImageFile = value
        End Set
    End Property

    ''' <summary>
    ''' One source feeds the off, on and glow images, and the blend storyboard decides which of them
    ''' is visible.
    ''' </summary>
    Public Property ImgSrc As ImageSource
        Get
            Return _ImgSrc
        End Get
        Set(value As ImageSource)
            _ImgSrc = value
            imgOff.Source = value
            imgOn.Source = value
            imgOnGlow.Source = value
        End Set
    End Property

    ''' <summary>
    ''' Attaches to the parent first, then translates the caption, then sizes, then syncs the
    ''' measuring box with the final caption and font.
    ''' </summary>
    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If _GuiInfoObject IsNot Nothing Then AddEnableFlag(_GuiInfoObject)
        RefreshLanguage()
        RefreshSize()
        InitializeTxtMeasure()
    End Sub

    Private Sub UserControl_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        If _GuiInfoObject IsNot Nothing Then RemoveEnableFlag(_GuiInfoObject)
    End Sub

    ''' <summary>
    ''' A hidden TextBox with the title's font and text, used by RefreshSize to measure the caption
    ''' width.
    ''' </summary>
    Private _txtMeasure As TextBox

    ''' <summary>
    ''' Created once and added as Hidden, not Collapsed, so it still takes part in layout and can be
    ''' measured. Each call re-copies the font settings and text from txtTitle so the measurement
    ''' matches the shown caption.
    ''' </summary>
    Private Sub InitializeTxtMeasure()
        If _txtMeasure Is Nothing Then
            _txtMeasure = New TextBox()
            _txtMeasure.Visibility = Visibility.Hidden
            LayoutTextImage.Children.Add(_txtMeasure)
        End If
        _txtMeasure.FontSize = txtTitle.FontSize
        _txtMeasure.FontFamily = txtTitle.FontFamily
        _txtMeasure.FontStyle = txtTitle.FontStyle
        _txtMeasure.FontWeight = txtTitle.FontWeight
        _txtMeasure.Text = txtTitle.Text
    End Sub

#Region "TextUntranslated"

    Public Property TextUntranslated As String _
        Implements IButton.TextUntranslated
        Get
            Return GetValue(TextUntranslatedProperty)
        End Get
        Set(value As String)
            SetValue(TextUntranslatedProperty, value)
        End Set
    End Property

    Private Shared Sub OnTextUntranslatedChanged(ByVal d As DependencyObject,
               ByVal e As DependencyPropertyChangedEventArgs)

        ' Forwards the old value from the event args and the current TextUntranslated to the
        ' instance handler.
        CType(d, ucItemButton).OnTextUntranslatedChanged(CType(e.OldValue, String), CType(d, ucItemButton).TextUntranslated)
    End Sub
    Protected Overridable Sub OnTextUntranslatedChanged(ByVal oldTextUntranslated As String, ByVal newTextUntranslated As String)
        RefreshLanguage()
    End Sub

#End Region

#Region "AdminEdit"

    Public Property AdminEdit As Boolean _
        Implements IButton.AdminEdit
        Get
            Return GetValue(AdminEditProperty)
        End Get
        Set(value As Boolean)
            SetValue(AdminEditProperty, value)
        End Set
    End Property

#End Region

#Region "TextTranslated"

    Public Property TextTranslated As String
        Get
            Return GetValue(TextTranslatedProperty)
        End Get
        Set(value As String)
            SetValue(TextTranslatedProperty, value)
        End Set
    End Property

    Private Shared Sub OnTextTranslatedChanged(ByVal d As DependencyObject,
           ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, ucItemButton).OnTextTranslatedChanged(CType(e.OldValue, String), CType(d, ucItemButton).TextTranslated)
    End Sub
    Protected Overridable Sub OnTextTranslatedChanged(ByVal oldTextTranslated As String, ByVal newTextTranslated As String)

    End Sub

#End Region

    Private _FontSize As Double
    ''' <summary>
    ''' Sets the font size on both the title and its shadow, then resyncs the measuring box.
    ''' </summary>
    Public Property FontSize1 As Double
        Get
            Return _FontSize
        End Get
        Set(value As Double)
            _FontSize = value
            txtTitle.FontSize = _FontSize
            txtTitleShadow.FontSize = _FontSize
            InitializeTxtMeasure()
            RefreshTextXScaling()
        End Set
    End Property

    ''' <summary>
    ''' Set by a reset click so that the mouse-up of the same click does not also toggle Checked.
    ''' </summary>
    Private _ResetActive As Boolean
    ''' <summary>
    ''' A left click anywhere on the control toggles Checked. The order is: preview down clears the
    ''' flag, the reset area may set it, and preview up consumes it instead of toggling.
    ''' </summary>
    Private Sub ucItemButton_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp
        If _ResetActive Then
            _ResetActive = False
        Else
            Checked = Not Checked
        End If
    End Sub

    Private Sub ucItemButton_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        RefreshTextXScaling()
    End Sub
    ''' <summary>
    ''' Pressed feedback: the light gradient stop becomes a fixed yellow until mouse-up.
    ''' </summary>
    Private Sub UserControl_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Col1A.Color = Color.FromArgb(&HFF, 255, 225, 0)
    End Sub
    ''' <summary>
    ''' Setting White and then back forces OnBorderColorChange to run, because its callback fires
    ''' only on a real change, which recomputes Col1A. If the color is already white, both
    ''' assignments are no-ops and the pressed tone stays.
    ''' </summary>
    Private Sub UserControl_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim currentColor As Color = Color
        Color = Colors.White
        Color = currentColor
    End Sub
    Private Sub UserControl_MouseEnter(sender As Object, e As MouseEventArgs)
        RectangleHover.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub UserControl_MouseLeave(sender As Object, e As MouseEventArgs)
        RectangleHover.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Sizes only while Width is unset (NaN), so an explicit Width wins and no further changes are
    ''' made once this method has set Width. With a positive factor it takes the caret's right edge
    ''' after the last character, scales it and clamps it to 15..9999. For example, 80 times a
    ''' factor of 1.2 gives 96.
    ''' </summary>
    Private Sub RefreshSize()
        If _txtMeasure Is Nothing Then InitializeTxtMeasure()
        If Not Double.IsNaN(Width) Then Return
        If Double.IsNaN(XSizeFactor) OrElse XSizeFactor <= 0 Then
            Width = Double.NaN
        Else
            _txtMeasure.UpdateLayout()
            Dim measureRect As Rect = _txtMeasure.GetRectFromCharacterIndex(_txtMeasure.Text.Length)
            ' An empty rectangle, for example before the box has been laid out, leaves the width
            ' unchanged.
            If measureRect.IsEmpty Then Return
            Dim xValue As Double = measureRect.Right
            xValue *= _XSizeFactor
            xValue = Math.Min(9999, xValue)
            xValue = Math.Max(15, xValue)
            ' Width is written only when it differs by more than one pixel, so sub-pixel
            ' measurement noise does not re-set it.
            If Double.IsNaN(Width) OrElse Math.Abs(Width - xValue) > 1 Then Width = xValue
        End If
    End Sub

    Private Sub RefreshTextXScaling()
    End Sub

    ''' <summary>
    ''' Starts with the checked background hidden, and computes the indicator from the defaults.
    ''' Checked False equals DefaultValue False, so the indicator is gray.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        BorderOnOffBackground.Opacity = 0
        SetResetEnabled()
    End Sub

    Private _GuiInfoObject As clsGuiInfo
    ''' <summary>
    ''' The setter detaches from the previous parent before attaching to the new one, and assigning
    ''' Nothing only detaches.
    ''' </summary>
    Public Property GuiInfoObject As clsGuiInfo _
        Implements IButton.GuiInfoObject
        Get
            Return _GuiInfoObject
        End Get
        Set(ByVal value As clsGuiInfo)
            If _GuiInfoObject IsNot Nothing Then RemoveEnableFlag(_GuiInfoObject)
            _GuiInfoObject = value
            If _GuiInfoObject IsNot Nothing AndAlso TypeOf _GuiInfoObject Is clsGuiInfo Then
                AddEnableFlag(_GuiInfoObject)
            End If
        End Set
    End Property


#Region "Handling Language"

    ''' <summary>
    ''' WithEvents binds the LanguageChanged and ReadKeys handlers automatically whenever a language
    ''' object is assigned.
    ''' </summary>
    Private WithEvents cLanguage As clsLanguage2011

    Public Property LanguageObject As clsLanguage2011 _
        Implements IButton.LanguageObject
        Get
            Return cLanguage
        End Get
        Set(value As clsLanguage2011)
            cLanguage = value
            RefreshLanguage()
        End Set
    End Property

    ''' <summary>
    ''' The caption key is "GUI function button " plus TextUntranslated; for example "Start" gives
    ''' "GUI function button Start". A failed or empty lookup falls back to the untranslated text. A
    ''' tooltip entry with empty text leaves the current tooltip as it is, and with no language
    ''' object neither tooltip nor measurement is updated.
    ''' </summary>
    Private Sub RefreshLanguage()
        Dim Text As String = "GUI function button " & TextUntranslated
        Dim TranslatedText As String = ""
        If Not cLanguage Is Nothing Then
            If cLanguage.GetWord(Text, TranslatedText, True) AndAlso Not String.IsNullOrEmpty(TranslatedText) Then
                TextTranslated = TranslatedText
            Else
                TextTranslated = TextUntranslated
            End If
            Text = "GUI function button Tooltip " & TextUntranslated
            ' If there is no entry, or the entry has no text, the caption is used as the tooltip.
            If cLanguage.GetWord(Text, TranslatedText, True) Then
                If Not String.IsNullOrEmpty(TranslatedText) Then
                    ToolTipService.SetToolTip(Me, TranslatedText)
                End If
            Else
                ToolTipService.SetToolTip(Me, TextTranslated)
            End If

            InitializeTxtMeasure()
            RefreshTextXScaling()
        Else
            TextTranslated = TextUntranslated
        End If

    End Sub
    ''' <summary>
    ''' A language switch re-runs both lookups so the caption and tooltip follow the new language.
    ''' </summary>
    Private Sub cLanguage_LangageChanged(ByVal NewLanguage As TB_Language_Editor.TB.SystemMain.Language.clsWordItems) Handles cLanguage.LanguageChanged

        RefreshLanguage()

    End Sub
    ''' <summary>
    ''' Reports only the caption key when keys are collected; the tooltip key is not added.
    ''' </summary>
    Private Sub cLanguage_ReadKeys(ByRef KeyList As System.Collections.Generic.List(Of String)) Handles cLanguage.ReadKeys
        KeyList.Add("GUI function button " & Me.TextUntranslated)

    End Sub

#End Region


    ''' <summary>
    ''' The BorderEnabled overlay is shown only while the control is disabled.
    ''' </summary>
    Private Sub UserControl_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged

        If Me.IsEnabled Then
            BorderEnabled.Visibility = Windows.Visibility.Collapsed
        Else
            BorderEnabled.Visibility = Windows.Visibility.Visible
        End If

    End Sub

#Region "Image handling"


    Private Sub btnChangeImage_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles btnChangeImage.MouseLeftButtonDown, btnChangeImage.PreviewMouseLeftButtonDown
        Dim img = _ImageFile
    End Sub

#End Region

#Region "Reset - handling"


    ''' <summary>
    ''' Listeners receive GroupName and may set Cancel. A cancelled reset still sets _ResetActive,
    ''' so the click does not toggle, and plays the reset animation without changing the value.
    ''' </summary>
    Private Sub ResetGrid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim Cancel As Boolean = False
        RaiseEvent ResetRequest(Me, GroupName, Cancel)
        If Cancel Then
            _ResetActive = True
            Dim storyboardReset As Storyboard = CType(Me.ResetGrid.Resources("storyboardReset"), Storyboard)
            storyboardReset.Stop()
            storyboardReset.Begin()
            Return
        Else
            ResetValue()
        End If

    End Sub

    ''' <summary>
    ''' When SupportsReset is False nothing happens and _ResetActive stays clear, so a click on the
    ''' reset area then toggles Checked like any other click. Otherwise the flag is set before
    ''' Checked changes, so the same click's mouse-up does not flip it back.
    ''' </summary>
    Public Sub ResetValue() Implements IButton.ResetValue
        If SupportsReset Then
            _ResetActive = True
            Checked = DefaultValue
            Dim storyboardReset As Storyboard = CType(Me.ResetGrid.Resources("storyboardReset"), Storyboard)
            storyboardReset.Stop()
            storyboardReset.Begin()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Clears any leftover flag at the start of each click, for example one left by a programmatic
    ''' ResetValue, so it cannot swallow the next toggle.
    ''' </summary>
    Private Sub ucItemButton_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        _ResetActive = False
    End Sub

End Class
