' A clickable text control that passes its own dependency property values into named child
' elements, tblText and dseDropShadow, through change callbacks. That way the XAML-defined parts
' show the values set on the control. The mouse-button handler on the text opens UriSource with
' the system shell when it is an absolute URI, then reports success or failure through Navigated
' or NavigationFailed. LinkClicked is raised after that, whether or not navigation happened.
' IsEnabled is copied onto the base class and chooses between the Normal and Disabled visual
' states.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace OUTPUT___MainGUI.Controls
''' <summary>
''' Interaction logic for HyperlinkButton.xaml
''' </summary>
Public Partial Class HyperlinkButton

    Inherits System.Windows.Controls.UserControl

#Region " Properties"

    ''' <summary>
    ''' The text to display
    ''' </summary>
    Public Property Text As String
        Get
            ' GetValue returns Object, and the value is converted to the property's type
            ' implicitly, as in every getter below.
            Return GetValue(TextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Callbacks run only when the value changes, so the default "HyperlinkButton" is never pushed
    ''' into tblText by OnTextChanged. The text block keeps its XAML content until Text is first set
    ''' to a different value.
    ''' </summary>
    Public Shared ReadOnly TextProperty As _
        DependencyProperty = DependencyProperty.Register("Text" _
                                                         , GetType(String) _
                                                         , GetType(HyperlinkButton) _
                                                         , New PropertyMetadata("HyperlinkButton" _
                                                                                , New PropertyChangedCallback(AddressOf OnTextChanged)))

    Private Shared Sub OnTextChanged(ByVal sender As Object _
                                     , ByVal args As DependencyPropertyChangedEventArgs)
        Dim hlb As HyperlinkButton = CType(sender, HyperlinkButton)
        ' A Nothing value passes through CType as Nothing and clears the text block.
        hlb.tblText.Text = CType(args.NewValue, String)
    End Sub

    ''' <summary>
    ''' The font size to use
    ''' </summary>
    Public Property FontSize As Double
        Get
            Return GetValue(FontSizeProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(FontSizeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default must be the Double literal 12.0 because the registered type is Double; a default
    ''' of another type makes registration throw.
    ''' </summary>
    Public Shared ReadOnly FontSizeProperty As _
        DependencyProperty = DependencyProperty.Register("FontSize" _
                                                         , GetType(Double) _
                                                         , GetType(HyperlinkButton) _
                                                         , New PropertyMetadata(12.0 _
                                                                                , New PropertyChangedCallback(AddressOf OnFontSizeChanged)))

    Private Shared Sub OnFontSizeChanged(ByVal sender As Object _
                                         , ByVal args As DependencyPropertyChangedEventArgs)
        Dim hlb As HyperlinkButton = CType(sender, HyperlinkButton)
        hlb.tblText.FontSize = CType(args.NewValue, Double)
    End Sub

    ''' <summary>
    ''' The color of the text
    ''' </summary>
    Public Property Foreground As Brush
        Get
            Return GetValue(ForegroundProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(ForegroundProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default brush has alpha 255 and zero red, green and blue, so it is opaque black. This
    ''' one instance is the shared default for every HyperlinkButton.
    ''' </summary>
    Public Shared ReadOnly ForegroundProperty As _
        DependencyProperty = DependencyProperty.Register("Foreground" _
                                                         , GetType(Brush) _
                                                         , GetType(HyperlinkButton) _
                                                         , New PropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 0, 0, 0)) _
                                                                                , New PropertyChangedCallback(AddressOf OnForegroundChanged)))

    Private Shared Sub OnForegroundChanged(ByVal sender As Object _
                                         , ByVal args As DependencyPropertyChangedEventArgs)
        Dim hlb As HyperlinkButton = CType(sender, HyperlinkButton)
        hlb.tblText.Foreground = CType(args.NewValue, Brush)
    End Sub

    ''' <summary>
    ''' IsEnabled is registered separately from the inherited UIElement.IsEnabled, so setting it
    ''' alone does not disable the control until the callback copies it across.
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            Return GetValue(IsEnabledProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsEnabledProperty, value)
        End Set
    End Property

    Private Sub SetBaseEnabledState(ByVal isEnabled As Boolean)
        ' MyBase is required here, because an unqualified IsEnabled inside this class resolves to
        ' the property declared above, not the inherited one.
        MyBase.IsEnabled = isEnabled
    End Sub

    Public Shared ReadOnly IsEnabledProperty As _
        DependencyProperty = DependencyProperty.Register("IsEnabled" _
                                                         , GetType(Boolean) _
                                                         , GetType(HyperlinkButton) _
                                                         , New PropertyMetadata(True _
                                                                                , New PropertyChangedCallback(AddressOf OnIsEnabledChanged)))

    ''' <summary>
    ''' When IsEnabled changes call SetBaseEnabledState so that we can show the correct state
    ''' base.IsEnabled needs to be set, but doesnt trigger the visual state change when called via a CLR wrapper.
    ''' It has to be called directly
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    Private Shared Sub OnIsEnabledChanged(ByVal sender As Object _
                                         , ByVal args As DependencyPropertyChangedEventArgs)
        Dim hlb As HyperlinkButton = CType(sender, HyperlinkButton)
        hlb.SetBaseEnabledState(CType(args.NewValue, Boolean))
        ' The names "Normal" and "Disabled" must match visual states defined for the control. If a
        ' state is not found, GoToState returns False and the appearance stays as it was.
        VisualStateManager.GoToState(hlb, If(CType(args.NewValue, Boolean), "Normal", "Disabled"), True)
    End Sub


#End Region

#Region " Fired when the text is clicked"

    Private Sub tblText_MouseButtonDown(ByVal sender As Object _
                                        , ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If (UriSource IsNot Nothing AndAlso UriSource.IsAbsoluteUri) Then
            Try
                ' Any exception thrown while starting the process is caught and reported through
                ' NavigationFailed instead of reaching the caller. Navigated is raised only when
                ' Start returns without throwing.
                Process.Start(UriSource.AbsoluteUri)
                RaiseEvent Navigated(Me, UriSource)
            Catch ex As Exception
                RaiseEvent NavigationFailed(Me, UriSource, ex)
            End Try
        End If

        ' The MouseButtonEventArgs can be passed here because it derives from RoutedEventArgs.
        ' LinkClicked is a plain CLR event, so it reaches only direct subscribers and does not
        ' bubble.
        RaiseEvent LinkClicked(Me, e)

    End Sub

    Public Event LinkClicked As RoutedEventHandler

#End Region

    ''' <summary>
    ''' NavigationFailed is raised with the control, the URI that failed and the caught exception.
    ''' </summary>
    Public Event NavigationFailed As NavigationFailedDelegate
    Public Event Navigated As NavigatedDelegate

#Region " Properties"

    Public Property UriSource As Uri
        Get
            Return GetValue(UriSourceProperty)
        End Get
        Set(ByVal value As Uri)
            SetValue(UriSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' No default value is given, so UriSource starts as Nothing and clicks do not navigate until
    ''' it is set.
    ''' </summary>
    Public Shared ReadOnly UriSourceProperty As _
        DependencyProperty = DependencyProperty.Register("UriSource" _
                                                         , GetType(Uri) _
                                                         , GetType(HyperlinkButton) _
                                                         , New PropertyMetadata(New PropertyChangedCallback(AddressOf OnUriSourceChanged)))

    Private Shared Sub OnUriSourceChanged(ByVal sender As Object _
                                          , ByVal args As DependencyPropertyChangedEventArgs)
        Dim hlb As HyperlinkButton = CType(sender, HyperlinkButton)
    End Sub

    Public Property DropShadowColor As Color
        Get
            Return GetValue(DropShadowColorProperty)
        End Get
        Set(ByVal value As Color)
            SetValue(DropShadowColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default colour is fully opaque, and as with the other properties, the callback runs only
    ''' when the value changes.
    ''' </summary>
    Public Shared ReadOnly DropShadowColorProperty As _
        DependencyProperty = DependencyProperty.Register("DropShadowColor" _
                                                         , GetType(Color) _
                                                         , GetType(HyperlinkButton) _
                                                         , New PropertyMetadata(Color.FromArgb(255, 0, 226, 255) _
                                                                                , New PropertyChangedCallback(AddressOf OnDropShadowColorChanged)))

    Private Shared Sub OnDropShadowColorChanged(ByVal sender As Object _
                                                , ByVal args As DependencyPropertyChangedEventArgs)
        Dim hlb As HyperlinkButton = CType(sender, HyperlinkButton)
        ' The new colour is written straight to the drop shadow effect element defined in the
        ' control's XAML.
        hlb.dseDropShadow.Color = CType(args.NewValue, Color)
    End Sub

#End Region


End Class
End Namespace
