' Draws one bar whose filled lower part is animated to ValuePercent, and shows and toggles the
' selection of an attached FrequencySet. A change to ValuePercent restarts a storyboard whose four
' GridLengthAnimation children retarget two pairs of star-sized rows: the top rows get 100 minus
' the percent and the bottom rows get the percent. Changes to value, size or selection don't set
' visibilities directly; they start a short dispatcher timer whose tick lays out the parts and
' then decides on the selection marker, which a second one-second timer shows only if the set is
' still selected. The animation fields are filled in Loaded, so value changes before that skip the
' animation.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports FrequencyInterfaceLibrary

Public Class ucChartBar
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Loaded takes these from Storyboard1's children by position 0 to 3, so the XAML order must be
    ''' Top1, Top2, Bottom1, Bottom2.
    ''' </summary>
    Private AnimTop1 As GridLengthAnimation
    Private AnimTop2 As GridLengthAnimation
    Private AnimBottom1 As GridLengthAnimation
    Private AnimBottom2 As GridLengthAnimation

    Public Property Storyboard1 As Storyboard

    ''' <summary>
    ''' Drag-toggle guard: while True, the next MouseMove with the left button held may toggle
    ''' selection once. It is cleared by any press or toggle and set again on release or on a move
    ''' with the button up.
    ''' </summary>
    Private _AllowSelectedToggle As Boolean = True
    Private _SIndex As Integer

    Private WithEvents TmrSetupVisibilities As DispatcherTimer
    Private WithEvents TmrSetupVisibilities2 As DispatcherTimer

    ''' <summary>
    ''' PropertyChanged event of the interface <see cref="INotifyPropertyChanged"/>.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private WithEvents _FrequencySet As FrequencySet = Nothing
    Public Property FrequencySet As FrequencySet
        Get
            Return _FrequencySet
        End Get
        Set(value As FrequencySet)
            If _FrequencySet IsNot value Then
                _FrequencySet = value
                ' Replaying both property names after the swap reuses the change handler, so the
                ' marker timer restarts and the frequency text is refreshed, or cleared when the
                ' new set is Nothing.
                _FrequencySet_PropertyChanged(Nothing, New PropertyChangedEventArgs("IsSelected"))
                _FrequencySet_PropertyChanged(Nothing, New PropertyChangedEventArgs("Frequency"))
                RaisePropertyChanged("FrequencySet")
            End If
        End Set
    End Property

    Public Shared ReadOnly ColorTopProperty As DependencyProperty _
    = DependencyProperty.Register(name:="ColorTop",
                                  propertyType:=GetType(Color),
                                  ownerType:=GetType(ucChartBar),
                                  typeMetadata:=New FrameworkPropertyMetadata(Colors.LightBlue))
    Public Property ColorTop As Color
        Get
            Return GetValue(ColorTopProperty)
        End Get
        Set(value As Color)
            SetValue(ColorTopProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ColorBottomProperty As DependencyProperty _
    = DependencyProperty.Register(name:="ColorBottom",
                                  propertyType:=GetType(Color),
                                  ownerType:=GetType(ucChartBar),
                                  typeMetadata:=New FrameworkPropertyMetadata(Colors.Green))
    Public Property ColorBottom As Color
        Get
            Return GetValue(ColorBottomProperty)
        End Get
        Set(value As Color)
            SetValue(ColorBottomProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ValuePercentProperty As DependencyProperty _
    = DependencyProperty.Register(name:="ValuePercent",
                                  propertyType:=GetType(Double),
                                  ownerType:=GetType(ucChartBar),
                                  typeMetadata:=New FrameworkPropertyMetadata(0.0, New PropertyChangedCallback(AddressOf OnValuePercentChanged)))
    Public Property ValuePercent As Double
        Get
            Return GetValue(ValuePercentProperty)
        End Get
        Set(value As Double)
            SetValue(ValuePercentProperty, value)
        End Set
    End Property

    Private Shared Sub OnValuePercentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c As ucChartBar = CType(d, ucChartBar)
        ' The shared callback only casts the owner and forwards to the overridable instance
        ' method.
        c.OnValuePercentChanged(CDbl(e.OldValue), c.ValuePercent)
    End Sub
    Protected Overridable Sub OnValuePercentChanged(oldValuePercent As Double, newValuePercent As Double)
        StartAnimation()
    End Sub

    Private Sub StartAnimation()
        ' Example: ValuePercent 30 gives top rows 70* and bottom rows 30*, so the bottom part
        ' fills 30% of the height. Keeping the value within 0 to 100 keeps both lengths
        ' non-negative.
        Dim armoneg = 100 - ValuePercent
        Dim arpos = ValuePercent

        ' The marker is hidden while the bar moves; the timer tick decides later whether it shows
        ' again.
        Me.SelectedGrid.Visibility = Visibility.Collapsed

        If Not TmrSetupVisibilities.IsEnabled Then
            TmrSetupVisibilities.Start()
        End If

        ' Storyboard1 is Nothing until Loaded, so earlier changes only start the timer; Loaded
        ' calls this again to apply the current value.
        If Storyboard1 IsNot Nothing Then

            ' The storyboard is stopped before the To values change, so Begin runs the animations
            ' toward the new targets.
            Storyboard1.Stop()

            AnimTop1.[To] = New GridLength(armoneg, GridUnitType.Star)
            AnimTop2.[To] = New GridLength(armoneg, GridUnitType.Star)
            AnimBottom1.[To] = New GridLength(arpos, GridUnitType.Star)
            AnimBottom2.[To] = New GridLength(arpos, GridUnitType.Star)

            Storyboard1.Begin()

        End If

    End Sub

    Private Sub ucChartBar_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The storyboard must exist as a resource reachable from LayoutRoot, or FindResource
        ' throws.
        Me.Storyboard1 = CType(Me.LayoutRoot.FindResource("Storyboard1"), Storyboard)

        Me.AnimTop1 = CType(Me.Storyboard1.Children(0), GridLengthAnimation)
        Me.AnimTop2 = CType(Me.Storyboard1.Children(1), GridLengthAnimation)
        Me.AnimBottom1 = CType(Me.Storyboard1.Children(2), GridLengthAnimation)
        Me.AnimBottom2 = CType(Me.Storyboard1.Children(3), GridLengthAnimation)

        StartAnimation()
    End Sub

    Private Sub ucChartBar_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        If Not TmrSetupVisibilities.IsEnabled Then TmrSetupVisibilities.Start()
    End Sub

    Private Sub LayoutRoot_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' Clearing the guard stops the MouseMove events that follow this press from toggling the
        ' same bar a second time.
        _AllowSelectedToggle = False
        If FrequencySet IsNot Nothing Then
            FrequencySet.IsSelected = Not FrequencySet.IsSelected
        End If
    End Sub

    Private Sub _FrequencySet_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _FrequencySet.PropertyChanged
        If e.PropertyName = "IsSelected" Then
            If Not TmrSetupVisibilities.IsEnabled Then TmrSetupVisibilities.Start()
        End If
        If e.PropertyName = "Frequency" Then
            If _FrequencySet IsNot Nothing Then
                Me.txtFrequency.Text = _FrequencySet.Frequency.ToString
            Else
                Me.txtFrequency.Text = ""
            End If
        End If
    End Sub

    Private Sub LayoutRoot_MouseMove(sender As Object, e As Input.MouseEventArgs)
        ' Example: a press on bar A toggles A. Dragging onto bar B with the button held toggles B
        ' once, because B's guard is still True. Moving on within B changes nothing more.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            If _AllowSelectedToggle Then
                _AllowSelectedToggle = False
                If FrequencySet IsNot Nothing Then
                    FrequencySet.IsSelected = Not FrequencySet.IsSelected
                End If
            End If
        Else
            _AllowSelectedToggle = True
        End If
    End Sub

    Private Sub LayoutRoot_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        _AllowSelectedToggle = True
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SelectedGrid.Visibility = Visibility.Collapsed

        Me.RowDefTop1.Height = New GridLength(100, GridUnitType.Star)
        Me.RowDefBottom1.Height = New GridLength(0, GridUnitType.Star)
        Me.RowDefTop2.Height = New GridLength(100, GridUnitType.Star)
        Me.RowDefBottom2.Height = New GridLength(0, GridUnitType.Star)

        ' Callers start this timer only when it is not running, so a burst of events within the
        ' interval leads to one tick.
        Me.TmrSetupVisibilities = New DispatcherTimer
        Me.TmrSetupVisibilities.Interval = TimeSpan.FromMilliseconds(133)

        Me.TmrSetupVisibilities2 = New DispatcherTimer
        Me.TmrSetupVisibilities2.Interval = TimeSpan.FromMilliseconds(1000)
    End Sub


    Private Sub TmrSetupVisibilities_Tick(sender As Object, e As EventArgs) Handles TmrSetupVisibilities.Tick

        ' Each start gives one tick.
        Me.TmrSetupVisibilities.Stop()

        If 0 And (Me.RenderSize.Width > 10) Then ' Zwei Balken muss für überlagernden möglich sein sein.

            Me.BottomMaskGrid.Visibility = Visibility.Visible
            Me.GridForSmall.Visibility = Visibility.Collapsed
            Me.MaskGrid.Visibility = Visibility.Visible
            Me.BorderWide2.Visibility = Visibility.Visible

        Else

            Me.BottomMaskGrid.Visibility = Visibility.Collapsed
            Me.GridForSmall.Visibility = Visibility.Visible
            Me.MaskGrid.Visibility = Visibility.Collapsed
            Me.BorderWide2.Visibility = Visibility.Collapsed

        End If

        ' Bars wider than 16 pixels get a 2-pixel border; narrower bars get 0.5.
        If Me.RenderSize.Width > 16 Then
            Me.BorderWide2.BorderThickness = New Thickness(2.0)
        Else
            Me.BorderWide2.BorderThickness = New Thickness(0.5)
        End If


        SetSelectedGridVisibility()

    End Sub

    Private Sub SetSelectedGridVisibility()
        ' After the first tick, later runs of the timer wait 150 ms instead of 133.
        Me.TmrSetupVisibilities.Interval = TimeSpan.FromMilliseconds(150)

        If _FrequencySet IsNot Nothing Then
            If _FrequencySet.IsSelected Then
                ' Bars 5 pixels wide or less never show the marker. Wider selected bars show it
                ' only after the one-second delay of the second timer.
                If Me.RenderSize.Width > 5 Then
                    TmrSetupVisibilities2.Start()
                Else
                    Me.SelectedGrid.Visibility = Visibility.Collapsed
                End If
            Else
                Me.SelectedGrid.Visibility = Visibility.Collapsed
            End If
        Else
            Me.SelectedGrid.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub TmrSetupVisibilities2_Tick(sender As Object, e As EventArgs) Handles TmrSetupVisibilities2.Tick
        TmrSetupVisibilities2.Stop()
        ' The selection is checked again because it may have been cleared or the set replaced
        ' during the delay.
        If _FrequencySet IsNot Nothing AndAlso _FrequencySet.IsSelected Then
            Me.SelectedGrid.Visibility = Visibility.Visible
        End If
    End Sub

End Class
