' A WPF numeric up/down control: a text box with up and down buttons whose number is held in the
' Value dependency property, limited by Minimum and Maximum and stepped by Interval. The buttons,
' Enter and focus loss only rewrite or inspect the text and then call CheckRange, which restarts a
' 100 ms DispatcherTimer; when it fires, CheckRangeNow parses the text, limits it and writes
' Value. A Value change writes the text back, schedules another check and raises MainValueChanged.
' Changing Minimum or Maximum keeps Minimum not above Maximum and pulls out-of-range text and
' Value to the new limit. RecTyping is made visible on focus and key presses and hidden after a
' button step, Enter or focus loss.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Namespace OUTPUT___MainGUI.Controls
    Partial Public Class NummericUpDown
        Inherits UserControl


#Region "Procedures and Events"

        'Adding Event handler to be used as MainNUD.ValueChanged (we attach delegate so it can be used like a normal UIElement)
        Public Event MainValueChanged(ByVal sender As Object, ByVal value As Double)

        'Check Range every 0.1 sec when something is changed (NummericUpDowns)
        Private WithEvents TmrCheckRange As DispatcherTimer

#Region "Events for RecTyping outline visibillity"

#Region "VisibilityButtonDown"
        'Changing value to btnDown
        Private Sub btnDown_Click(sender As Object, e As RoutedEventArgs)
            'Make sure we can controll TextBox by Buttons
            Dim tmpResult As Double = Minimum 'since this is used only when we have Characters in textBox string
            ' TryParse overwrites tmpResult, so unparsable text goes to the Else branch. Steps
            ' stop at Minimum: with Minimum 0 and Interval 1, "5" becomes "4" and "0.5" becomes
            ' "0". Value itself changes only when the range check fires about 100 ms later.
            If Double.TryParse(txtValue.Text, tmpResult) Then
                If tmpResult - Interval <= Minimum Then
                    txtValue.Text = Minimum.ToString
                Else
                    txtValue.Text = (tmpResult - Interval).ToString
                End If
            Else
                txtValue.Text = Minimum.ToString
            End If

            'Check Range for txtValue
            CheckRange()

            RecTyping.Visibility = Visibility.Hidden
        End Sub
#End Region

#Region "VisibilityButtonUp"
        'Changing value to btnUp
        Private Sub btnUp_Click(sender As Object, e As RoutedEventArgs)
            'Make sure we can controll TextBox by Buttons
            Dim tmpResult As Double = Minimum
            If Double.TryParse(txtValue.Text, tmpResult) Then
                ' Steps stop at Maximum: with Maximum 100 and Interval 1, "99.5" becomes "100" and
                ' "50" becomes "51".
                If tmpResult + Interval >= Maximum Then
                    txtValue.Text = Maximum.ToString
                Else
                    txtValue.Text = (tmpResult + Interval).ToString
                End If
            Else
                ' Unparsable text becomes one step above Minimum, e.g. Minimum 0 and Interval 1
                ' give "1"; this branch does not compare with Maximum, so the later range check is
                ' what keeps it in range.
                txtValue.Text = (Minimum + Interval).ToString
            End If

            'Check Range for txtValue
            CheckRange()

            RecTyping.Visibility = Visibility.Hidden
        End Sub
#End Region

#Region "VisibilityKeyDown"
        'Taking control when pressing enter and removing focus
        Private Sub txtValue_KeyDown(sender As Object, e As KeyEventArgs)
            ' Any key shows the typing outline; only Enter commits the text.
            RecTyping.Visibility = Visibility.Visible

            If e.Key = Key.Enter Or e.Key = Key.Return Then
                ' The check is only scheduled, so Value is updated on a later timer tick, after
                ' focus has already moved. Marking the key handled keeps the Enter from being
                ' processed further up the element tree.
                CheckRange()
                RemoveFocus()
                RecTyping.Visibility = Visibility.Hidden
                e.Handled = True
            End If
        End Sub

        'Remove Focus by focusing main parent ()
        Private Sub RemoveFocus()
            ' Walks up the logical Parent chain from the text box and stops at the first parent
            ' that is a focusable IInputElement; if none is found, ele ends as the topmost element
            ' with no parent. That element then becomes the logically focused element of the text
            ' box's focus scope, so focus leaves the text box.
            Dim ele As FrameworkElement = txtValue

            While True
                If ele.Parent Is Nothing Then Exit While

                If TypeOf ele.Parent Is IInputElement Then
                    If DirectCast(ele.Parent, IInputElement).Focusable Then
                        ele = ele.Parent
                        Exit While
                    End If
                End If

                ele = ele.Parent
            End While

            Dim scope As DependencyObject = FocusManager.GetFocusScope(txtValue)
            FocusManager.SetFocusedElement(scope, ele)
        End Sub
#End Region

#End Region

#Region "Interval Dependancy Property"

        ' 1) Registering Dependency Property
        Public Shared ReadOnly IntervalProperty As DependencyProperty = DependencyProperty.Register("Interval",
          GetType(Double),
          GetType(NummericUpDown),
          New PropertyMetadata(CType(1.0, Double), New PropertyChangedCallback(AddressOf OnIntervalChanged)))

        ' 2) .NET Property wrapper

        Public Property Interval() As Double
            Get
                ' Interval defaults to 1 and is the amount the up and down buttons add or
                ' subtract.
                Return CType(GetValue(IntervalProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(IntervalProperty, value)
            End Set
        End Property

        ' 3) Property Changed callback

        Private Shared Sub OnIntervalChanged(ByVal sender As Object, ByVal args As DependencyPropertyChangedEventArgs)
            Dim obj As NummericUpDown = CType(sender, NummericUpDown)
        End Sub

#End Region

#Region "Value Dependancy Property"

        ' 1) Registering Dependency Property
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value",
          GetType(Double),
          GetType(NummericUpDown),
          New FrameworkPropertyMetadata(CType(0.0, Double), AddressOf OnValueChanged))

        ' 2) .NET Property wrapper
        Public Property Value() As Double
            Get
                ' Value defaults to 0; it is written by CheckRangeNow and by the Minimum and
                ' Maximum callbacks, not directly by the buttons or by typing.
                Return CType(GetValue(ValueProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property

        ' 3) Property Changed callback
        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim obj = CType(d, NummericUpDown)

            ' Passes the old value and the current Value to the overridable instance method, so a
            ' subclass can change what happens on each change.
            obj.OnValueChanged(CType(e.OldValue, Double), obj.Value)
        End Sub

        ' 4) Override the Property Changed Virtual method
        Protected Overridable Sub OnValueChanged(oldValue As Double,
          newValue As Double)

            ' Text is rebuilt with ToString in the current culture. The scheduled check reparses
            ' it; once the reparsed, limited number equals Value, CheckRangeNow changes nothing
            ' and the Value, text, check cycle stops. MainValueChanged is raised for every Value
            ' change, including those the range check makes.
            txtValue.Text = newValue.ToString

            'Check Range for txtValue
            CheckRange()

            'Notify datacontext that the value has changed (using Event Handler - MainNUD.Valuechanged)
            RaiseEvent MainValueChanged(Me, Value)

        End Sub
#End Region

#Region "Minimum Dependancy Property"

        ' 1) Registering Dependency Property
        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum",
          GetType(Double),
          GetType(NummericUpDown),
          New PropertyMetadata(CType(0.0, Double), New PropertyChangedCallback(AddressOf OnMinimumChanged)))

        ' 2) .NET Property wrapper
        Public Property Minimum() As Double
            Get
                Return CType(GetValue(MinimumProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        ' 3) Property Changed callback
        Private Shared Sub OnMinimumChanged(ByVal sender As Object, ByVal args As DependencyPropertyChangedEventArgs)
            Dim obj As NummericUpDown = CType(sender, NummericUpDown)
            Dim tmpResult As Double = 0.0

            ' Keeps Minimum not above Maximum: raising Minimum to 150 while Maximum is 100 sets
            ' Maximum to 150, and that nested callback does not change Minimum again because 150
            ' is not below it.
            If CDbl(args.NewValue) > obj.Maximum Then
                obj.Maximum = CDbl(args.NewValue)
            End If

            ' Text that parses below the new Minimum, or does not parse at all, is replaced by the
            ' new Minimum and Value is set to it; e.g. Minimum 0 to 10 with text "5" gives text
            ' "10" and Value 10. Text at or above the new Minimum is left alone.
            If Double.TryParse(obj.txtValue.Text, tmpResult) AndAlso tmpResult < CDbl(args.NewValue) Then
                obj.txtValue.Text = CDbl(args.NewValue).ToString
                obj.Value = CDbl(args.NewValue)
            ElseIf Not Double.TryParse(obj.txtValue.Text, tmpResult) Then
                obj.txtValue.Text = CDbl(args.NewValue).ToString
                obj.Value = CDbl(args.NewValue)
            End If
        End Sub
#End Region

#Region "Maximum Dependancy Property"

        ' 1) Registering Dependency Property
        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum",
          GetType(Double),
          GetType(NummericUpDown),
          New PropertyMetadata(CType(100.0, Double), New PropertyChangedCallback(AddressOf OnMaximumChanged)))

        ' 2) .NET Property wrapper
        Public Property Maximum() As Double
            Get
                Return CType(GetValue(MaximumProperty), Double)
            End Get
            Set(ByVal value As Double)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        ' 3) Property Changed callback
        Private Shared Sub OnMaximumChanged(ByVal sender As Object, ByVal args As DependencyPropertyChangedEventArgs)
            Dim obj As NummericUpDown = CType(sender, NummericUpDown)
            Dim tmpResult As Double = 0.0

            ' Mirror of the Minimum callback: a new Maximum below Minimum pulls Minimum down to
            ' it, and text above the new Maximum or unparsable is set to it, e.g. Maximum 100 to
            ' 50 with text "80" gives text "50" and Value 50.
            If CDbl(args.NewValue) < obj.Minimum Then
                obj.Minimum = CDbl(args.NewValue)
            End If

            If Double.TryParse(obj.txtValue.Text, tmpResult) AndAlso tmpResult > CDbl(args.NewValue) Then
                obj.txtValue.Text = CDbl(args.NewValue).ToString
                obj.Value = CDbl(args.NewValue)
            ElseIf Not Double.TryParse(obj.txtValue.Text, tmpResult) Then
                obj.txtValue.Text = CDbl(args.NewValue).ToString
                obj.Value = CDbl(args.NewValue)
            End If
        End Sub
#End Region

#Region "OtherH..."

        Private Sub txtValue_TextChanged(sender As Object, e As TextChangedEventArgs)
        End Sub

        'Check Range for TxtValue
        Private Sub CheckRange()
            ' Stop then Start restarts the 100 ms countdown, so calls made in quick succession,
            ' such as typing or repeated clicks, lead to a single CheckRangeNow after the last
            ' one.
            TmrCheckRange.Stop()
            TmrCheckRange.Start()
        End Sub
        Private Sub CheckRangeNow()
            Dim valX As Double
            ' Text containing a "z" in any case is read with kHzMhzToHz, other text with myVal;
            ' that number is then passed with Minimum and Maximum to myTrim.
            If txtValue.Text.ToLower.Contains("z") Then
                valX = TB.Math.modMath.kHzMhzToHz(txtValue.Text)
            Else
                valX = TB.Math.modMath.myVal(txtValue.Text, True)
            End If

            Dim valET As Double = TB.Math.modMath.myTrim(valX, Minimum, Maximum)
            ' If the result differs from Value, setting Value rewrites the text through
            ' OnValueChanged. If Value already matches but the parsed number differed from the
            ' result, only the text is corrected; when both match nothing happens, which ends the
            ' check cycle.
            If Not Value = valET Then
                Value = valET
            ElseIf Not valX = valET Then
                txtValue.Text = valET.ToString
            End If
        End Sub

#End Region

#Region "GotFocus and LostFocus highlights"
        ''' <summary>
        ''' GotFocus bubbles, so this also runs when the inner text box or a button gets focus.
        ''' </summary>
        Private Sub NummericUpDown_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
            RecTyping.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' Leaving the control schedules a range check, so typed text reaches Value even without
        ''' Enter.
        ''' </summary>
        Private Sub NummericUpDown_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus

            'Check Range for txtValue
            CheckRange()
            RecTyping.Visibility = Visibility.Hidden
        End Sub

#End Region

        Public Sub New()
            InitializeComponent()

            ' The timer is created after InitializeComponent and is only started by CheckRange;
            ' 100 ms is the delay after the last change before the text is checked.
            TmrCheckRange = New DispatcherTimer
            TmrCheckRange.Interval = TimeSpan.FromMilliseconds(100)
        End Sub

        Private Sub TmrCheckRange_Tick(sender As Object, e As EventArgs) Handles TmrCheckRange.Tick
            ' Stopping first makes each restart give exactly one tick rather than a repeating
            ' check.
            TmrCheckRange.Stop()
            CheckRangeNow()
        End Sub

#Region "Fixing Now when Longer Outside ToolBox.. then ToolBox Parent is to Long"

        Private Sub NummericUpDown_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
            Try
                ' A MinWidth above 500 is replaced by 80 on any size change; exceptions raised
                ' here are ignored.
                If MinWidth > 500 Then MinWidth = 80
            Catch ex As Exception
            End Try

        End Sub

#End Region

#End Region

    End Class
End Namespace
