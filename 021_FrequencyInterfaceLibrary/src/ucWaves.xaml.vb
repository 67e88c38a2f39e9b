' A WPF user control that drives a child element named Gen1, a waveform display, from four
' dependency properties: WaveForm, Run, AmplitudePercent and Frequency. Each property's static
' change callback casts the sender and forwards the values to an overridable instance handler,
' which pushes the setting to Gen1 or resizes ScaleableView. A Frequency change also selects a
' colour band, derives ItemCount and re-applies the waveform, because the Auto choice depends on
' Frequency. ItemCount reaches Gen1 only through a 10 ms DispatcherTimer that fires once, and
' Loaded replays every handler so that values which never changed still reach Gen1.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading

Public Class ucWaves
    Implements INotifyPropertyChanged
    Dim _Initialized As Boolean = False

    Private WithEvents Tmr As DispatcherTimer
    Private _PointIndex As Integer

#Region "PROPERTIES"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Only ItemCount raises this event; the dependency properties notify through WPF's own
    ''' property system.
    ''' </summary>
    Protected Sub RaisePropertyChanged(name As String) ' For "property changed" notifications. 
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Shared ReadOnly WaveFormProperty As DependencyProperty = DependencyProperty.Register("WaveForm", GetType(WaveFormEnum), GetType(ucWaves), New FrameworkPropertyMetadata(WaveFormEnum.Off, New PropertyChangedCallback(AddressOf OnWaveFormChanged)))
    Public Property WaveForm As WaveFormEnum
        Get
            Return Me.GetValue(WaveFormProperty)
        End Get
        Set(ByVal value As WaveFormEnum)
            Me.SetValue(WaveFormProperty, value)
        End Set
    End Property

    Private Shared Sub OnWaveFormChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim o As ucWaves = d
        Dim oldWaveForm As WaveFormEnum = e.OldValue
        Dim newWaveForm As WaveFormEnum = o.WaveForm
        o.OnWaveFormChanged(oldWaveForm, newWaveForm)
    End Sub

    ''' <summary>
    ''' Both arguments are ignored apart from newWaveForm. A Frequency of zero or below forces Off.
    ''' Auto becomes Rectangle below 60000, so Auto at 50000 gives Rectangle, while Auto at 70000 is
    ''' passed to Gen1 unchanged.
    ''' </summary>
    Protected Overridable Sub OnWaveFormChanged(oldWaveForm As WaveFormEnum, newWaveForm As WaveFormEnum)
        If Frequency > 0 Then
            If newWaveForm = WaveFormEnum.Auto And Frequency < 60000 Then
                Gen1.WaveForm = WaveFormEnum.Rectangle
            Else
                Gen1.WaveForm = newWaveForm
            End If
        Else
            Gen1.WaveForm = WaveFormEnum.Off
        End If
    End Sub

    Public Shared ReadOnly RunProperty As DependencyProperty = DependencyProperty.Register("Run", GetType(Boolean), GetType(ucWaves), New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnRunChanged)))
    Public Property Run As Boolean
        Get
            Return Me.GetValue(RunProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(RunProperty, value)
        End Set
    End Property

    Private Shared Sub OnRunChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim o As ucWaves = d
        Dim oldRun As Boolean = e.OldValue
        Dim newRun As Boolean = o.Run
        o.OnRunChanged(oldRun, newRun)
    End Sub

    Protected Overridable Sub OnRunChanged(oldRun As Boolean, newRun As Boolean)
        Gen1.Run = newRun
    End Sub

    Public Shared ReadOnly AmplitudePercentProperty As DependencyProperty = DependencyProperty.Register("AmplitudePercent", GetType(Double), GetType(ucWaves), New FrameworkPropertyMetadata(100.0, New PropertyChangedCallback(AddressOf OnAmplitudePercentChanged)))
    Public Property AmplitudePercent As Double
        Get
            Return Me.GetValue(AmplitudePercentProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(AmplitudePercentProperty, value)
        End Set
    End Property

    Private Shared Sub OnAmplitudePercentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim o As ucWaves = d
        Dim oldAmplitudePercent As Double = e.OldValue
        Dim newAmplitudePercent As Double = o.AmplitudePercent
        o.OnAmplitudePercentChanged(oldAmplitudePercent, newAmplitudePercent)
    End Sub

    ''' <summary>
    ''' Shrinks ScaleableView vertically by adding equal top and bottom margins. Each margin is half
    ''' the current rendered height times (100 - AmplitudePercent) / 100, so a height of 200 at 50
    ''' percent gives margins of 50 each. The rendered height is read only when this runs, so it is
    ''' zero before the first layout pass.
    ''' </summary>
    Protected Overridable Sub OnAmplitudePercentChanged(oldAmplitudePercent As Double, newAmplitudePercent As Double)
        Dim h As Double = LayoutRoot.RenderSize.Height / 2
        ScaleableView.Margin = New Thickness(0, h * ((100 - AmplitudePercent) / 100), 0, h * ((100 - AmplitudePercent) / 100))
    End Sub


    Public Shared ReadOnly FrequencyProperty As DependencyProperty = DependencyProperty.Register("Frequency", GetType(Double), GetType(ucWaves), New FrameworkPropertyMetadata(0.0, New PropertyChangedCallback(AddressOf OnFrequencyChanged)))
    Public Property Frequency As Double
        Get
            Return Me.GetValue(FrequencyProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(FrequencyProperty, value)
        End Set
    End Property

    Private Shared Sub OnFrequencyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim o As ucWaves = d
        Dim oldFrequency As Double = e.OldValue
        Dim newFrequency As Double = o.Frequency
        o.OnFrequencyChanged(oldFrequency, newFrequency)
    End Sub

    ''' <summary>
    ''' Picks a colour for each band: below 1000, below 10000, below 100000, below 3000000, or the
    ''' green default above that. It then maps frequency linearly to an item count and re-applies
    ''' the waveform.
    ''' </summary>
    Protected Overridable Sub OnFrequencyChanged(oldFrequency As Double, newFrequency As Double)
        Dim newWaveform As Integer = 4
        Dim ColLight As Color = Color.FromArgb(255, 0, 90, 0)
        Dim ColDark As Color = Color.FromArgb(255, 0, 255, 0)
        Dim oldlimited As Double = 1
        Dim uplimited As Double = 30000000
        If newFrequency < 1000 Then
            newWaveform = 1
            oldlimited = 1
            uplimited = 1000
            ColDark = Color.FromArgb(255, 0, 255, 255)
        ElseIf newFrequency < 10000 Then
            newWaveform = 2
            oldlimited = 1000
            uplimited = 10000
            ColDark = Color.FromArgb(255, 255, 255, 0)
        ElseIf newFrequency < 100000 Then
            newWaveform = 3
            oldlimited = 10000
            uplimited = 100000
            ColDark = Color.FromArgb(255, 180, 255, 180)
        ElseIf newFrequency < 3000000 Then
            newWaveform = 3
            oldlimited = 100000
            uplimited = 3000000
            ColDark = Color.FromArgb(255, 0, 255, 0)
        End If
        Dim min As Integer = 12
        Dim max As Integer = 2
        'Need to find equation of a line where frequency can be placed in then min/max limits.
        '     Y1 - Y2
        'Y = ---------- * X + Y2
        '     X1 - X2
        Dim Amount As Double = (((min - max) / (15000000 - 1)) * newFrequency) + max
        ' Clamps the count to the range 2 to 12, so any frequency above 15,000,000 gives 12 and
        ' negative frequencies give 2.
        Amount = Math.Min(min, Math.Max(max, Amount))
        ItemCount = Amount
        Gen1.ColDark = ColLight
        Gen1.ColLight = ColDark
        ' Re-runs the waveform rule because whether Auto becomes Rectangle depends on the new
        ' Frequency.
        OnWaveFormChanged(WaveForm, WaveForm)
        Dim running As Boolean = Gen1.Run
        ' Switches Gen1's Run off and then back to its previous value after the new settings are
        ' applied.
        Gen1.Run = False
        Gen1.Run = running
    End Sub

    Private _ItemCount As Integer = 6
    Public Property ItemCount As Integer
        Get
            Return _ItemCount
        End Get
        Set(value As Integer)
            ' Unchanged values are ignored. A changed value is not sent to Gen1 here; the timer
            ' delivers it on its next tick, sending whatever ItemCount holds at that moment.
            If _ItemCount <> value Then
                _ItemCount = value
                Tmr.Start()
                RaisePropertyChanged("ItemCount")
            End If
        End Set
    End Property
#End Region


    Public Sub New()
        InitializeComponent()
        Tmr = New DispatcherTimer
        ' A 10 ms interval; each tick stops the timer, so one start produces one delivery of
        ' ItemCount.
        Tmr.Interval = TimeSpan.FromMilliseconds(10)
    End Sub

    Private Sub GenerateWaves()
        Dim cols As Integer = 1
        Dim i As Integer
        GridChild.ColumnDefinitions.Clear()
        For i = GridChild.Children.Count - 1 To 1 Step -1
            GridChild.Children.RemoveAt(i)
        Next
        For i = 0 To cols - 1
            Dim ColDef As New ColumnDefinition
            ColDef.Width = New GridLength(1, GridUnitType.Star)
            GridChild.ColumnDefinitions.Add(ColDef)
            If i > 0 Then
                Dim Rectangle As New Rectangle
                Dim rectBrush As New VisualBrush(Gen1)
                Rectangle.Fill = rectBrush
                Rectangle.Margin = New Thickness(-1, 0, -1, 0)
                Grid.SetColumn(Rectangle, i)
                GridChild.Children.Add(Rectangle)
            End If
        Next
    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick
        ' Stops first so the timer fires once per start instead of repeating every 10 ms.
        Tmr.Stop()
        Gen1.ItemCount = ItemCount
    End Sub

    ''' <summary>
    ''' Property callbacks run only on changes, so properties left at their defaults would never
    ''' reach Gen1. This handler replays each handler with the current values, including the
    ''' amplitude margins once a height exists, then starts the timer so the initial ItemCount of 6
    ''' is delivered.
    ''' </summary>
    Private Sub ucWaves_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        OnWaveFormChanged(WaveForm, WaveForm)
        OnAmplitudePercentChanged(AmplitudePercent, AmplitudePercent)
        OnRunChanged(Run, Run)
        OnFrequencyChanged(Frequency, Frequency)
        Tmr.Start()
    End Sub
End Class
