' Computes the span between two frequencies and a per-step frequency, rounded up, that covers that
' span in a given number of steps. Input setters restart a 10 ms dispatcher timer instead of
' calculating at once, so a burst of changes produces one recalculation on the next quiet tick.
' The tick stops the timer and runs the calculation. The results are written through property
' setters that raise the change notification only when a value actually differs.
Imports System.Windows.Threading
Imports MAINInterface.TB.Projects

Public Class clsAdvCalcer
    Inherits PluginManager.clsDspTemplate
    Private WithEvents TmrCalc As New DispatcherTimer()
    Private _Frequency1 As Double
    Private _Frequency2 As Double
    Private _FrequencyDiff As Double
    Private _StepCount As Integer = 1
    Private _SingleStepFrequency As Double
    Private _AutoSingleStepFrequency As Double

    ''' <summary>
    ''' Turning the calculator on or off schedules a recalculation so the automatic value reflects
    ''' the new state.
    ''' </summary>
    Public Overrides Property Run() As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            MyBase.Run = value
            Calc()
        End Set
    End Property

    Public Property Frequency1 As Double
        Get
            Return _Frequency1
        End Get
        Set(value As Double)
            If _Frequency1 <> value Then
                _Frequency1 = value
                Calc()
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Property Frequency2 As Double
        Get
            Return _Frequency2
        End Get
        Set(value As Double)
            If _Frequency2 <> value Then
                _Frequency2 = value
                Calc()
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Property FrequencyDiff As Double
        Get
            Return _FrequencyDiff
        End Get
        Set(value As Double)
            If _FrequencyDiff <> value Then
                _FrequencyDiff = value
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Property StepCount As Integer
        Get
            Return _StepCount
        End Get
        Set(value As Integer)
            If _StepCount <> value Then
                _StepCount = value
                Calc()
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Property SingleStepFrequency As Double
        Get
            Return _SingleStepFrequency
        End Get
        Set(value As Double)
            If _SingleStepFrequency <> value Then
                _SingleStepFrequency = value
                Calc()
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Property AutoSingleStepFrequency As Double
        Get
            Return _AutoSingleStepFrequency
        End Get
        Set(value As Double)
            ' When _Run is false, the manual SingleStepFrequency replaces any computed value, so
            ' the output follows the manual setting.
            If Not _Run Then value = _SingleStepFrequency
            If _AutoSingleStepFrequency <> value Then
                _AutoSingleStepFrequency = value
                OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Restarting the timer postpones the calculation, and calls arriving within 10 ms of each
    ''' other collapse into a single run.
    ''' </summary>
    Private Sub Calc()
        TmrCalc.Stop()
        TmrCalc.Start()
    End Sub

    Private Sub CalcNow()
        ' Sorting the two inputs keeps the difference non-negative. For example, 100 and 40 give a
        ' FrequencyDiff of 60, and with StepCount 7 the result 60/7 ≈ 8.57 rounds up to 9.
        Dim lFrequency1 As Double, lFrequency2 As Double
        If Frequency1 < Frequency2 Then
            lFrequency1 = Frequency1
            lFrequency2 = Frequency2
        Else
            lFrequency2 = Frequency1
            lFrequency1 = Frequency2
        End If
        FrequencyDiff = lFrequency2 - lFrequency1
        ' A StepCount of zero or less skips this step and leaves the previous automatic value in
        ' place.
        If (StepCount > 0) Then AutoSingleStepFrequency = Math.Ceiling(FrequencyDiff / StepCount)
    End Sub
    Public Sub New()
        MyBase.ClassDescription = "Calculate the analyse step size"
        TmrCalc.Interval = TimeSpan.FromMilliseconds(10)
    End Sub

    Private Sub TmrCalc_Tick(sender As Object, e As EventArgs) Handles TmrCalc.Tick
        ' Stopping first makes each Calc call produce exactly one tick.
        TmrCalc.Stop()
        CalcNow()
    End Sub
End Class
