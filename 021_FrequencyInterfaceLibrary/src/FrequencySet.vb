' Holds the settings of one frequency entry as bindable properties: frequency, power, duration,
' waveform, wobble, measure value and state flags. Each setter stores the value and raises
' PropertyChanged only when it differs from the stored one, so repeated assignments of the same
' value stay silent. Clone copies all of these plus the Notes entries into a new instance. The =
' operator compares only the output parameters and ignores the flags, MeasureValuePercent and
' Notes.
Imports System.ComponentModel

Public Class FrequencySet
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Extra values keyed by name; the measure-value export writes the ContactivityValuePercent key
    ''' as CV when present.
    ''' </summary>
    Public Property Notes As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Used by every setter; the argument must match the property name exactly for bindings to
    ''' refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(name As String) ' For "property changed" notifications. 
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Each property is copied through its setter, so the new instance raises PropertyChanged for
    ''' values that differ from its defaults, while nothing is subscribed to it yet. Notes entries
    ''' are added one by one through AddToDic into the clone's own dictionary.
    ''' </summary>
    Public Function Clone() As FrequencySet
        Dim n As FrequencySet = New FrequencySet
        n.EnvelopeActive = EnvelopeActive
        n.Frequency = Frequency
        n.IsEditing = IsEditing
        n.IsRunning = IsRunning
        n.IsSelected = IsSelected
        n.IsProtected = IsProtected
        n.IsVisible = IsVisible
        n.MeasureValuePercent = MeasureValuePercent
        n.PowerPercent = PowerPercent
        n.Time = Time
        n.WaveForm = WaveForm
        n.WobblePercent = WobblePercent
        If Not Notes Is Nothing Then
            For Each tk As String In Notes.Keys
                MAINInterface.TB.Controls.modControls.AddToDic(n.Notes, tk, Notes(tk))
            Next
        End If
        Return n
    End Function

    ''' <summary>
    ''' Defaults to True, unlike the other flags, which start False.
    ''' </summary>
    Private _IsVisible As Boolean = True
    Public Property IsVisible As Boolean
        Get
            Return _IsVisible
        End Get
        Set(value As Boolean)
            If _IsVisible <> value Then
                _IsVisible = value
                RaisePropertyChanged("IsVisible")
            End If
        End Set
    End Property

    Private _IsEditing As Boolean = False
    Public Property IsEditing As Boolean
        Get
            Return _IsEditing
        End Get
        Set(value As Boolean)
            If _IsEditing <> value Then
                _IsEditing = value
                RaisePropertyChanged("IsEditing")
            End If
        End Set
    End Property

    Private _IsSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected <> value Then
                _IsSelected = value
                RaisePropertyChanged("IsSelected")
            End If
        End Set
    End Property

    Private _IsRunning As Boolean = False
    Public Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
        Set(value As Boolean)
            If _IsRunning <> value Then
                _IsRunning = value
                RaisePropertyChanged("IsRunning")
            End If
        End Set
    End Property

    Private _Frequency As Double = 0
    Public Property Frequency As Double
        Get
            Return _Frequency
        End Get
        Set(value As Double)
            ' Rounding happens before the comparison, so setting 440.0000004 while 440.0 is stored
            ' changes nothing and raises no event.
            value = Math.Round(value, 6)
            If _Frequency <> value Then
                _Frequency = value
                RaisePropertyChanged("Frequency")
            End If
        End Set
    End Property

    Private _WobblePercent As Double = 0
    Public Property WobblePercent As Double
        Get
            Return _WobblePercent
        End Get
        Set(value As Double)
            If _WobblePercent <> value Then
                _WobblePercent = value
                RaisePropertyChanged("WobblePercent")
            End If
        End Set
    End Property

    Private _EnvelopeActive As Boolean = False
    Public Property EnvelopeActive As Boolean
        Get
            Return _EnvelopeActive
        End Get
        Set(value As Boolean)
            If _EnvelopeActive <> value Then
                _EnvelopeActive = value
                RaisePropertyChanged("EnvelopeActive")
            End If
        End Set
    End Property

    Private _PowerPercent As Double = 60 ' volume
    Public Property PowerPercent As Double
        Get
            Return _PowerPercent
        End Get
        Set(value As Double)
            If _PowerPercent <> value Then
                _PowerPercent = value
                RaisePropertyChanged("PowerPercent")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Duration in ticks of 100 ns; the default of three minutes is 1,800,000,000 ticks, which
    ''' ToString shows as 00:03:00.
    ''' </summary>
    Private _Time As Long = TimeSpan.FromMinutes(3).Ticks
    Public Property Time As Long
        Get
            Return _Time
        End Get
        Set(value As Long)
            If _Time <> value Then
                _Time = value
                RaisePropertyChanged("Time")
            End If
        End Set
    End Property

    Private _WaveForm As WaveFormEnum = WaveFormEnum.Auto
    Public Property WaveForm As WaveFormEnum
        Get
            Return _WaveForm
        End Get
        Set(value As WaveFormEnum)
            If _WaveForm <> value Then
                _WaveForm = value
                RaisePropertyChanged("WaveForm")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not part of equality, yet it is the value the measure-value export writes as MV next to the
    ''' frequency.
    ''' </summary>
    Private _MeasureValuePercent As Double = 0
    Public Property MeasureValuePercent As Double
        Get
            Return _MeasureValuePercent
        End Get
        Set(value As Double)
            If _MeasureValuePercent <> value Then
                _MeasureValuePercent = value
                RaisePropertyChanged("MeasureValuePercent")
            End If
        End Set
    End Property

    Private _IsProtected As Boolean
    Public Property IsProtected As Boolean
        Get
            Return _IsProtected
        End Get
        Set(value As Boolean)
            If _IsProtected <> value Then
                _IsProtected = value
                RaisePropertyChanged("IsProtected")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Delegates to the overloaded =, so the same subset of properties decides inequality.
    ''' </summary>
    Public Shared Operator <>(ByVal obj1 As FrequencySet, ByVal obj2 As FrequencySet) As Boolean
        Return Not (obj1 = obj2)
    End Operator

    ''' <summary>
    ''' Both Nothing counts as equal, and exactly one Nothing as unequal. The null checks use Is
    ''' rather than =, which would call this operator again. Two sets with the same frequency,
    ''' power, time, waveform, wobble and envelope flag are equal even if IsSelected or
    ''' MeasureValuePercent differ.
    ''' </summary>
    Public Shared Operator =(ByVal obj1 As FrequencySet, ByVal obj2 As FrequencySet) As Boolean
        Dim Rtn As Boolean = True
        If Not obj1 Is Nothing And obj2 Is Nothing Then
            Rtn = False
        End If
        If obj1 Is Nothing And Not obj2 Is Nothing Then
            Rtn = False
        End If
        If Rtn = True Then
            If Not obj1 Is Nothing And Not obj2 Is Nothing Then
                If Not obj1.EnvelopeActive = obj2.EnvelopeActive Then Rtn = False
                If Not obj1.Frequency = obj2.Frequency Then Rtn = False
                If Not obj1.PowerPercent = obj2.PowerPercent Then Rtn = False
                If Not obj1.Time = obj2.Time Then Rtn = False
                If Not obj1.WaveForm = obj2.WaveForm Then Rtn = False
                If Not obj1.WobblePercent = obj2.WobblePercent Then Rtn = False
            End If
        End If
        Return Rtn
    End Operator

    ''' <summary>
    ''' One-line summary with power, wobble and measure value at one decimal in the current culture;
    ''' EnvelopeActive, IsEditing, IsRunning, IsProtected, IsVisible and Notes are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "FREQUENCY: " & Frequency.ToString & ", POWER: " & PowerPercent.ToString("0.0") & ", TIME: " & TimeSpan.FromTicks(Time).ToString & ", WAVEFORM: " & WaveForm.ToString & ", WOBBLE: " & WobblePercent.ToString("0.0") & ", MV: " & MeasureValuePercent.ToString("0.0") & ", SELECTED: " & IsSelected.ToString
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
