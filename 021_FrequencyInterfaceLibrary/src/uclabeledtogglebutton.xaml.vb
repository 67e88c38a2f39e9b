' A selectable tile that shows a numeric Value, an image, an active/inactive indicator, a
' selection frame and a marker shown when Value differs from DefaultValue. A change to the Value
' dependency property goes through the static callback to the instance OnValueChanged, which
' formats txt1 according to UnitString and refreshes the marker. UnitString and the constructor
' call OnValueChanged directly, so the text is rebuilt even when Value itself is unchanged. A
' press and release of the left button on Grid1 within 20 units toggles IsSelected, which raises
' SelectionChanged and PropertyChanged. A shared dictionary keyed by the bitmap's base URI caches
' the recoloured images that ConvertColor puts into Img3.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Partial Public Class ucLabeledToggleButton : Inherits UserControl : Implements INotifyPropertyChanged

    'static storage of the encountered imagessource and the colorchanged versions
    Public Shared dicConvertedImages As New Dictionary(Of String, ImageSource)

    ''' <summary>
    ''' Raised only from the IsSelected setter, only on a real change, and before PropertyChanged.
    ''' </summary>
    Public Event SelectionChanged(ByVal sender As Object, ByVal IsSelected As Boolean)

    ''' <summary>
    ''' Position relative to the control at button down, compared at button up to tell a click from
    ''' a drag.
    ''' </summary>
    Private _MousePos1 As Point

#Region "Notifying"
    'simplification for propertychangedevents
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
#End Region

#Region "UnitString"
    'simplification of the unit (display of a certain unit)
    Private _Unit As String = ""
    ''' <summary>
    ''' A value starting with "[" is a format marker such as [TIME] or [BOOL]: it is not shown as
    ''' unit text, but it changes how OnValueChanged renders the value.
    ''' </summary>
    Public Property UnitString As String
        Get
            Return _Unit
        End Get
        Set(value As String)
            If _Unit <> value Then
                _Unit = value

                'hide certain units
                If _Unit.StartsWith("[") Then
                    Me.txtUnit.Text = ""
                Else
                    Me.txtUnit.Text = _Unit
                End If

                'update time/bool display
                Me.OnValueChanged(Me.Value, Me.Value)

                RaisePropertyChanged("UnitString")
            End If

        End Set
    End Property
#End Region

#Region "ImageSource"
    Private _ImageSource As ImageSource = Nothing
    Public Property ImageSource As ImageSource
        Get
            Return _ImageSource
        End Get
        Set(value As ImageSource)
            ' The event fires only on change, but all three images are reassigned on every set,
            ' even when the source is the same.
            If _ImageSource IsNot value Then
                _ImageSource = value

                RaisePropertyChanged("ImageSource")
            End If
            'display the active image
            Me.Img1.ImageSource = Me._ImageSource
            Me.Img2.ImageSource = Me._ImageSource
            Me.Img3.ImageSource = Me._ImageSource
        End Set
    End Property
#End Region

#Region "Value"

    ''' <summary>
    ''' Default 0. WPF calls OnValueChanged only when the effective value changes, so setting Value
    ''' to 0.0 in the constructor triggers nothing.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(ucLabeledToggleButton), New FrameworkPropertyMetadata(CDbl(0), AddressOf OnValueChanged))

    Public Property Value() As Double
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim myDependencyObjectType = CType(d, ucLabeledToggleButton)
        Dim oldValue = e.OldValue
        ' Reads the new value back from the property instead of e.NewValue. Old is boxed and is
        ' converted to Double at the call.
        Dim newValue = myDependencyObjectType.Value

        myDependencyObjectType.OnValueChanged(oldValue, newValue)

    End Sub

    Protected Overridable Sub OnValueChanged(oldValue As Double, newValue As Double)
        'display conversion
        If _Unit = "[TIME]" Then
            Dim span = New TimeSpan(CLng(Me.Value))
            Me.txt1.Text = String.Format("{0:00}:{1:00}", Math.Floor(span.TotalMinutes), Math.Floor(span.Seconds))
        ElseIf _Unit = "[BOOL]" Then
            ' A fixed 0.01 threshold: 0.005 or any negative value shows OFF, and 1 shows ON.
            Me.txt1.Text = If(newValue > 0.01, "ON", "OFF")
        Else
            Me.txt1.Text = Me.Value.ToString()
        End If

        ' Keeps the R3 marker in step with every reformat of the value.
        UpdateDefaultSet()
    End Sub

#End Region

#Region "Active"
    Private _Active As Boolean = False
    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            ' R1 and R2 are switched only on a real change, so setting False while already False
            ' touches nothing.
            If _Active <> value Then
                _Active = value

                If _Active Then
                    Me.R1.Visibility = Windows.Visibility.Visible
                    Me.R2.Visibility = Windows.Visibility.Collapsed

                Else
                    Me.R1.Visibility = Windows.Visibility.Collapsed
                    Me.R2.Visibility = Windows.Visibility.Visible

                End If
                RaisePropertyChanged("Active")
            End If
        End Set
    End Property
#End Region

#Region "Selection Events"

    Private _IsSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            ' Only a change raises the events, but the frame and margin below are applied on every
            ' set. That is why the constructor's IsSelected = False still lays out the unselected
            ' look.
            If _IsSelected <> value Then
                _IsSelected = value
                RaiseEvent SelectionChanged(Me, _IsSelected)
                RaisePropertyChanged("IsSelected")
            End If

            If _IsSelected Then
                ' Selected moves the grid one unit right and down. Unselected puts the spare unit
                ' on the right and bottom, so the total margin stays 1 on each axis.
                Me.Border1.Visibility = Windows.Visibility.Visible
                'if selected => move the grid
                Me.Grid1.Margin = New Thickness(1, 1, 0, 0)
            Else
                Me.Border1.Visibility = Windows.Visibility.Collapsed
                Me.Grid1.Margin = New Thickness(0, 0, 1, 1)

            End If
        End Set
    End Property
#End Region

#Region "DefaultValue"
    Private _DefaultValue As Double = 0.0
    'gets set after initialization and is used for nonadmin-accesses to set some values
    'if Value<>DefaultValue => yellow square changes its visiblity
    Public Property DefaultValue As Double
        Get
            Return _DefaultValue
        End Get
        Set(value As Double)
            If _DefaultValue <> value Then
                _DefaultValue = value
                UpdateDefaultSet()

                RaisePropertyChanged("DefaultValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exact Double comparison, so a value that differs from the default only by rounding still
    ''' shows R3.
    ''' </summary>
    Private Sub UpdateDefaultSet()
        'show a yellow fitting if not set to default
        If Me.Value = Me.DefaultValue Then
            Me.R3.Visibility = Windows.Visibility.Collapsed
        Else
            Me.R3.Visibility = Windows.Visibility.Visible
        End If
    End Sub

#End Region

#Region "Init"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        'set default
        Me.IsSelected = False
        Me.Value = 0.0
        Me.UnitString = ""
        ' Needed because setting Value to its default 0 raised no property callback, so txt1 would
        ' otherwise stay unformatted.
        Me.OnValueChanged(Me.Value, Me.Value)
        ' The field is already Nothing, so no event fires, but the setter still clears Img1, Img2
        ' and Img3.
        Me.ImageSource = Nothing

    End Sub

    Private Sub Grid1_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Grid1.MouseLeftButtonDown
        ' A press while the grid is disabled leaves the stored position unchanged.
        If Not Me.Grid1.IsEnabled Then Return
        _MousePos1 = e.GetPosition(Me)
    End Sub

    Private Sub Grid1_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Grid1.MouseLeftButtonUp
        If Not Me.Grid1.IsEnabled Then Return
        Dim pt = e.GetPosition(Me)
        ' Both axes must move less than 20 units. For example, a 25-unit horizontal drag does not
        ' toggle.
        If (Math.Abs(pt.X - _MousePos1.X) < 20) And (Math.Abs(pt.Y - _MousePos1.Y) < 20) Then
            Me.IsSelected = Not Me.IsSelected
        End If
    End Sub

    Private Sub ucLabeledToggleButton_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        If Me.IsEnabled Then
            LayoutRoot.Opacity = 1.0
        Else
            ' Dims the whole layout instead of hiding it while disabled.
            LayoutRoot.Opacity = 0.35
        End If
    End Sub
#End Region

#Region "Color Changer"
    Private Sub ConvertColor()

        ' The cast to BitmapFrame throws InvalidCastException for any other ImageSource type. The
        ' dictionary is shared, so each base URI is recoloured at most once across all instances.
        If _ImageSource IsNot Nothing Then
            'check whether in the dic or not
            If dicConvertedImages.ContainsKey(CType(_ImageSource, BitmapFrame).BaseUri.ToString) Then
                Me.Img3.ImageSource = dicConvertedImages.Item(CType(_ImageSource, BitmapFrame).BaseUri.ToString)
            Else
                'do the color conversion
                Dim Bi1 As BitmapFrame = CType(_ImageSource, BitmapFrame)
                Dim frame As BitmapFrame = Bi1.Decoder.Frames(0)
                ' The buffer holds 4 bytes per pixel for the first decoded frame, and the stride
                ' is width times 4.
                Dim pixels As Byte() = New Byte(frame.PixelWidth * frame.PixelHeight * 4 - 1) {}
                frame.CopyPixels(pixels, frame.PixelWidth * 4, 0)

                'iterate through the pixels
                For i As Integer = 0 To pixels.Length / 4 - 1
                    Dim R As Byte = pixels(i * 4 + 0)
                    Dim G As Byte = pixels(i * 4 + 1)
                    Dim B As Byte = pixels(i * 4 + 2)
                    Dim A As Byte = pixels(i * 4 + 3)

                    ' For any pixel whose first byte is below 128, the first three bytes become
                    ' 80, 40 and 0, and the fourth byte is kept. For example, 100,200,50,255
                    ' becomes 80,40,0,255, while 200,10,10,255 stays unchanged.
                    If (R < 128) Then
                        B = 0
                        G = 40
                        R = 80
                    End If

                    pixels(i * 4 + 3) = A
                    pixels(i * 4 + 2) = B
                    pixels(i * 4 + 1) = G
                    pixels(i * 4 + 0) = R
                Next

                'make a bitmap
                Dim newbmp As WriteableBitmap = New WriteableBitmap(
                    frame.PixelWidth, frame.PixelHeight, frame.DpiX, frame.DpiY,
                    PixelFormats.Pbgra32, Nothing)

                ' The recoloured bytes are written unchanged into a Pbgra32 bitmap of the same
                ' size and DPI, using the same stride.
                newbmp.WritePixels(
                    New Int32Rect(0, 0, frame.PixelWidth, frame.PixelHeight),
                    pixels, frame.PixelWidth * 4, 0)

                'display
                Me.Img3.ImageSource = newbmp

                'add to dic
                dicConvertedImages.Add(CType(_ImageSource, BitmapFrame).BaseUri.ToString, newbmp)
            End If
        Else
            ' Without a source image, the converted image is cleared too.
            Me.Img3.ImageSource = Nothing
        End If

    End Sub
#End Region

End Class
