' A selectable, change-notifying holder for a list of frequency sets, plus helper functions for
' such lists. The helpers deep-copy a list, find the lowest and highest positive frequency and the
' smallest step between neighbours, and turn waveform text into WaveFormEnum. The collection
' overload of GetFreqencyRange gathers the frequencies into an array and passes the work to the
' array overload.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class FrequencyDatabaseItem
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Only the IsSelected and FrequencyItems setters raise PropertyChanged, so changing Notes or
    ''' replacing it notifies nobody.
    ''' </summary>
    Public Property Notes As New Dictionary(Of String, Object)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _IsSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            ' Setting the same value returns early, so bindings see no event for a redundant set.
            If _IsSelected = value Then Return
            _IsSelected = value
            RaisePropertyChanged("IsSelected")
        End Set
    End Property

    Private _FrequencyItems As ObservableCollection(Of FrequencySet) = Nothing
    Public Property FrequencyItems As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItems
        End Get
        Set(ByVal value As ObservableCollection(Of FrequencySet))
            ' This compares references, so a different collection with the same content still
            ' raises the event.
            If _FrequencyItems Is value Then Return
            _FrequencyItems = value
            RaisePropertyChanged("FrequencyItems")
        End Set
    End Property


End Class


Namespace Helper
    Public Module FrequencyHelper

        ''' <summary>
        ''' Each element is replaced by its Clone() in a new collection, and a Nothing Source gives
        ''' an empty collection rather than Nothing.
        ''' </summary>
        Public Function CloneCollection(ByVal Source As ObservableCollection(Of FrequencySet)) As ObservableCollection(Of FrequencySet)
            Dim result As New ObservableCollection(Of FrequencySet)
            If Not Source Is Nothing Then
                For Each f As FrequencySet In Source
                    result.Add(f.Clone())
                Next
            End If
            Return result
        End Function

        Public Sub GetFreqencyRange(ByVal Values As ObservableCollection(Of FrequencySet),
                                    ByRef MinimumResult As Double,
                                    ByRef MaximumResult As Double,
                                    ByRef SmallestDeltaResult As Double)
            Dim tmp As New List(Of Double)
            ' When Values is Nothing the array overload is not called, so the three ByRef results
            ' keep what the caller passed in and are not set to -1.
            If Not Values Is Nothing Then
                For Each v As FrequencySet In Values
                    If Not v Is Nothing Then
                        tmp.Add(v.Frequency)
                    End If
                Next
                GetFreqencyRange(tmp.ToArray, MinimumResult, MaximumResult, SmallestDeltaResult)
            End If
        End Sub


        Public Sub GetFreqencyRange(ByVal Values As Double(),
                                    ByRef MinimumResult As Double,
                                    ByRef MaximumResult As Double,
                                    ByRef SmallestDeltaResult As Double)
            ' ergibt max. min und kleinsten sinnvollen DELTA Wert

            MinimumResult = -1.0
            ' -1.0 means "none found yet" and stays the result when no value is positive.
            MaximumResult = -1.0
            SmallestDeltaResult = -1.0
            Dim delta As Double
            Dim oldValue As Double?
            oldValue = Nothing
            If Values Is Nothing Then Exit Sub
            For Each v As Double In Values
                ' Zero and negative values are skipped completely: they affect neither the range
                ' nor oldValue.
                If v > 0.0 Then
                    If MinimumResult = -1.0 Or MinimumResult > v Then
                        MinimumResult = v
                    End If
                    If MaximumResult = -1.0 Or MaximumResult < v Then
                        MaximumResult = v
                    End If
                    ' Deltas are taken between consecutive positive values in input order, not
                    ' sorted order. For 100, 300, 150 the deltas are 200 and 150, so the result is
                    ' 150, although 100 and 150 are only 50 apart.
                    If oldValue.HasValue = True Then
                        delta = Math.Abs(v - oldValue.Value)
                    End If
                    ' Equal neighbours give a delta of 0, which is ignored. For 100, 100, 250 the
                    ' smallest delta is 150.
                    If delta > 0.0 Then
                        If SmallestDeltaResult = -1.0 Or SmallestDeltaResult > delta Then
                            SmallestDeltaResult = delta
                        End If
                    End If
                    oldValue = v
                End If
            Next


        End Sub


        Public Function WaveFormFromString(ByVal WaveFormString As String) As WaveFormEnum
            Dim result As WaveFormEnum = WaveFormEnum.Auto
            Dim s As String
            s = WaveFormString.Trim.ToLower
            Dim c As Integer
            ' GetNames and GetValues both list the members in order of their values, so the same
            ' index pairs a name with its value.
            For c = 0 To [Enum].GetNames(GetType(WaveFormEnum)).Length - 1
                Dim n As String = [Enum].GetNames(GetType(WaveFormEnum))(c)
                If s = n.ToLower Then
                    result = [Enum].GetValues(GetType(WaveFormEnum))(c)
                End If
            Next
            ' Aliases are tried only when no enum name matched. Any other text stays Auto, and "
            ' SIN " trims and lowercases to "sin", which gives Sine.
            If result = WaveFormEnum.Auto Then
                If s = "sin" Then
                    result = WaveFormEnum.Sine
                End If
                If s = "sine" Then
                    result = WaveFormEnum.Sine
                End If
                If s = "sinus" Then
                    result = WaveFormEnum.Sine
                End If
                If s = "rect" Then
                    result = WaveFormEnum.Rectangle
                End If
                If s = "rec" Then
                    result = WaveFormEnum.Rectangle
                End If
                If s = "squ" Then
                    result = WaveFormEnum.Square
                End If
                If s = "carrier" Then
                    result = WaveFormEnum.Smart
                End If
                If s = "0" Then
                    result = WaveFormEnum.Off
                End If
            End If
            Return result

        End Function
    End Module

End Namespace
