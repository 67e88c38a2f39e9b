' Produces demonstration measure values for a list of FrequencySet entries. Either
' GetRandomFrequencies overload builds the one shared list, and a DispatcherTimer switched by Run
' periodically overwrites every entry's MeasureValuePercent. GetNextRandomMv mixes three on/off
' sine terms with random noise and scales the sum down for higher frequencies. Its counters are
' instance state shared by all calls, so each call advances the pattern for whichever frequency
' asks next.
Imports System.Collections.ObjectModel

Public Class RandomGen

    Private WithEvents TmrRandom As New Windows.Threading.DispatcherTimer
    Private LRandomDemo As ObservableCollection(Of FrequencySet)
    ''' <summary>
    ''' Setting False clears the list but keeps the instance, so the range overload rebuilds it on
    ''' its next call; True only starts the timer and creates no list.
    ''' </summary>
    Public Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            _Run = value
            If _Run = False Then
                If Not LRandomDemo Is Nothing Then
                    LRandomDemo.Clear()
                End If
            End If
            TmrRandom.IsEnabled = _Run
        End Set
    End Property

    Public Function GetRandomFrequencies(ByVal FMin As Double, ByVal FMax As Double, ByVal FDelta As Double) As ObservableCollection(Of FrequencySet)
        ' Builds only when no list exists or it is empty; otherwise the existing list is returned
        ' and the arguments are ignored. FMin 100, FMax 300 and FDelta 100 give entries at 100,
        ' 200 and 300.
        If (LRandomDemo Is Nothing) OrElse (LRandomDemo.Count = 0) Then
            If LRandomDemo Is Nothing Then
                LRandomDemo = New ObservableCollection(Of FrequencySet)
            End If
            LRandomDemo.Clear()
            Dim FStart As Double = FMin
            Dim FStop As Double = FMax
            Dim FStep As Double = FDelta
            For v As Double = FStart To FStop Step FStep
                Dim FreqSet As New FrequencySet
                FreqSet.Frequency = v
                FreqSet.MeasureValuePercent = GetNextRandomMv(FreqSet.Frequency)
                LRandomDemo.Add(FreqSet)
            Next

        End If
        Return LRandomDemo
    End Function


    Public Function GetRandomFrequencies(ByVal ItemCount As Integer) As ObservableCollection(Of FrequencySet)

        ' Builds only when no list exists at all, so a list emptied by Run = False is returned
        ' empty. ItemCount 3 gives 56000, 56100 and 56200.
        If LRandomDemo Is Nothing Then

            If LRandomDemo Is Nothing Then
                LRandomDemo = New ObservableCollection(Of FrequencySet)
            End If
            LRandomDemo.Clear()
            For v As Integer = 0 To ItemCount - 1
                Dim FreqSet As New FrequencySet
                FreqSet.Frequency = v * 100 + 56000
                FreqSet.MeasureValuePercent = GetNextRandomMv(FreqSet.Frequency)
                LRandomDemo.Add(FreqSet)
            Next
        End If
        Return LRandomDemo
    End Function

    Public Sub New()
        TmrRandom.Interval = TimeSpan.FromMilliseconds(3000)
    End Sub
    ''' <summary>
    ''' The first tick comes after the 3 s set in New; each tick then sets the next interval to 30 s
    ''' above 550 entries and 10 s otherwise.
    ''' </summary>
    Private Sub TmrRandom_Tick(sender As Object, e As EventArgs) Handles TmrRandom.Tick

        If LRandomDemo Is Nothing Then
            Exit Sub
        End If
        If LRandomDemo.Count > 550 Then
            TmrRandom.Interval = TimeSpan.FromMilliseconds(30000)
        Else
            TmrRandom.Interval = TimeSpan.FromMilliseconds(10000)
        End If

        For c As Integer = 0 To LRandomDemo.Count - 1
            Dim Item As FrequencySet

            Item = LRandomDemo(c)
            Item.MeasureValuePercent = GetNextRandomMv(Item.Frequency)

        Next c

    End Sub


    Private _RndIndex1 As Integer = 999
    Private _RndIndex1Max As Integer = 45
    Private _RndIndex2 As Integer
    Private _RndIndex3 As Integer

    Private _RndIndex11 As Integer = 999
    Private _RndIndex12 As Integer
    Private _RndIndex13 As Integer

    Private _RndIndex111 As Integer = 999
    Private _RndIndex112 As Integer
    Private _RndIndex113 As Integer
    Private k1Old As Integer
    Private k11Old As Integer
    Private k111Old As Integer
    Private _Run As Boolean

    Public Function GetNextRandomMv(ByVal Freq As Double) As Integer
        Dim result As Integer = 0
        Dim k1 As Integer = 0
        Dim k11 As Integer = 0
        Dim k111 As Integer = 0
        ' Each counter starts at 999, above its zero thresholds, so the first call switches every
        ' term on and draws new thresholds. A term is zero while its counter is at or below the
        ' first threshold and follows the sine above it. Once the counter passes the second
        ' threshold, it resets to 0 with fresh thresholds. For k1 the first threshold lies between
        ' 15 and 110, and the second up to 35 above it.
        If _RndIndex1 > _RndIndex2 Then
            k1 = CInt(Math.Abs(System.Math.Sin((DateTime.Now.Ticks / 200) + (_RndIndex1 / 5)) * _RndIndex1Max))

            If _RndIndex1 > _RndIndex3 Then
                _RndIndex1 = 0
                _RndIndex2 = (VBMath.Rnd * 95) + 15
                _RndIndex3 = (VBMath.Rnd * 35) + _RndIndex2
                ' The amplitude for the next cycle is 65 when the current second modulo 5 is 0 or
                ' 1, otherwise 45.
                If System.DateTime.Now.Second Mod 5 < 2 Then
                    _RndIndex1Max = 65
                Else
                    _RndIndex1Max = 45
                End If
            End If
        Else
            k1 = 0
        End If
        If _RndIndex11 > _RndIndex12 Then
            k11 = CInt(Math.Abs(System.Math.Sin((DateTime.Now.Ticks / 500) + (_RndIndex11 / 12)) * 16))

            If _RndIndex11 > _RndIndex13 Then
                _RndIndex11 = 0
                _RndIndex12 = (VBMath.Rnd * 120) + 10
                _RndIndex13 = (VBMath.Rnd * 100) + _RndIndex12
            End If
        Else
            k11 = 0
        End If
        If _RndIndex111 > _RndIndex112 Then
            k111 = CInt(Math.Abs(System.Math.Sin((DateTime.Now.Ticks / 1500) + (_RndIndex111 / 22)) * 7))

            If _RndIndex111 > _RndIndex113 Then
                _RndIndex111 = 0
                _RndIndex112 = (VBMath.Rnd * 30) + 10
                _RndIndex113 = (VBMath.Rnd * 150) + _RndIndex112
            End If
        Else
            k111 = 0
        End If
        ' Each term is averaged with its previous value to soften jumps, and the average is
        ' rounded back into an Integer.
        k1 = (k1 + k1Old) / 2
        k1Old = k1
        k11 = (k11 + k11Old) / 2
        k11Old = k11
        k111 = (k111 + k111Old) / 2
        k111Old = k111
        result = (VBMath.Rnd * 25) + k1 + k11 + k111
        Dim Ratio As Double
        ' For Freq 56000, Ratio is 0.066, so the value is multiplied by 0.934; higher frequencies
        ' give smaller values.
        Ratio = (Freq + 10000) / 1000000
        Ratio = MAINInterface.TB.Math.modMath.myTrim(Ratio, 0.0, 0.9)
        result = result * (1.0 - Ratio)
        result = MAINInterface.TB.Math.modMath.myTrim(result, 0, 100)
        _RndIndex1 += 1
        _RndIndex11 += 1
        _RndIndex111 += 1
        Return result
    End Function

End Class
