' Keeps an output collection of frequency sets in step with an input collection, optionally
' passing through only entries whose IsSelected is true. Setting Run to true while _Connect is
' true starts a 300 ms timer whose single tick rebuilds the output and resets Run to false.
' Replacing or editing the input sets DataHasChanged, and the output is created lazily.
Imports FrequencyInterfaceLibrary
Imports MAINInterface
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Threading

Public Class clsFrequencyForwarder
    Inherits SELREREX.Projects.PluginManager.clsDspTemplate

    Private WithEvents TmrStarter As DispatcherTimer
    Private _OnlyForwardSelectedItems As Boolean
    Private _DataHasChanged As Boolean
    Private _FrequencyItemsIn As ObservableCollection(Of FrequencySet)
    Private _FrequencyItemsOut As ObservableCollection(Of FrequencySet)

    Public Sub New()
        ClassDescription = "forward filtered frequencies by event"
        TmrStarter = New DispatcherTimer
        TmrStarter.Interval = TimeSpan.FromMilliseconds(300)
    End Sub

    Public Overrides Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            If _Run = value Then Exit Property
            _Run = value
            ' Equal values exit early, so a rebuild is scheduled only when Run changes to true
            ' while connected; setting it while disconnected only stores the flag.
            If _Connect = True And _Run = True Then TmrStarter.Start()
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property OnlyForwardSelectedItems As Boolean
        Get
            Return _OnlyForwardSelectedItems
        End Get
        Set
            If _OnlyForwardSelectedItems = Value Then Exit Property
            _OnlyForwardSelectedItems = Value
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property DataHasChanged As Boolean
        Get
            Return _DataHasChanged
        End Get
        Set
            If _DataHasChanged = Value Then Exit Property
            _DataHasChanged = Value
            OnPropertyChanged(Guid)
        End Set
    End Property

    Public Property FrequencyItemsIn As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsIn
        End Get
        Set
            If _FrequencyItemsIn Is Value Then Exit Property

            ' Moving the handler stops edits on a replaced collection from marking data as
            ' changed.
            If _FrequencyItemsIn IsNot Nothing Then RemoveHandler _FrequencyItemsIn.CollectionChanged, AddressOf FrequencyItemsIn_CollectionChanged

            _FrequencyItemsIn = Value

            If _FrequencyItemsIn IsNot Nothing Then AddHandler _FrequencyItemsIn.CollectionChanged, AddressOf FrequencyItemsIn_CollectionChanged
            DataHasChanged = True
            OnPropertyChanged(Guid)
        End Set
    End Property

    Private Sub FrequencyItemsIn_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        DataHasChanged = True
    End Sub

    Private ReadOnly Property FrequencyItemsOutInstance As ObservableCollection(Of FrequencySet)
        Get
            ' Because of lazy creation, FrequencyItemsOut never returns Nothing, even after
            ' Nothing was assigned to it.
            If _FrequencyItemsOut Is Nothing Then _FrequencyItemsOut = New ObservableCollection(Of FrequencySet)
            Return _FrequencyItemsOut
        End Get
    End Property

    Public Property FrequencyItemsOut As ObservableCollection(Of FrequencySet)
        Get
            Return FrequencyItemsOutInstance
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            _FrequencyItemsOut = value
            OnPropertyChanged(Guid)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the output in place in two passes, keeping existing entries and their order. For
    ''' example, with input {A selected, B unselected}, output {B, C} and OnlyForwardSelectedItems
    ''' on, C and B are removed and A is appended, giving {A}.
    ''' </summary>
    Private Sub CalcNow()
        'remove from out collection what should not be there
        Dim Cnt As Integer
        Dim FreqToCheck As FrequencySet

        ' The bound is re-read on every pass because removals shrink the collection.
        Do Until Cnt > FrequencyItemsOut.Count - 1
            FreqToCheck = FrequencyItemsOut.Item(Cnt)
            ' With no input collection, nothing is removed here and nothing is added below.
            If _FrequencyItemsIn Is Nothing = False Then
                If _FrequencyItemsIn.Contains(FreqToCheck) = False OrElse (FreqToCheck.IsSelected = False And _OnlyForwardSelectedItems = True) Then
                    _FrequencyItemsOut.Remove(FreqToCheck)
                    ' Stepping back keeps the index on the item that slid into the removed slot,
                    ' so that item is checked too.
                    Cnt -= 1
                End If
            End If
            Cnt += 1
        Loop

        'add to out collection what should be there
        If _FrequencyItemsIn Is Nothing = False Then
            For Each FreqToCheck In _FrequencyItemsIn
                If FrequencyItemsOut.Contains(FreqToCheck) = False Then
                    If FreqToCheck.IsSelected = True Or _OnlyForwardSelectedItems = False Then FrequencyItemsOut.Add(FreqToCheck)
                End If
            Next
        End If

        ' Assigning the same instance back raises the property change notification for listeners.
        FrequencyItemsOut = _FrequencyItemsOut
    End Sub

    Private Sub TmrStarter_Tick(sender As Object, e As EventArgs) Handles TmrStarter.Tick
        TmrStarter.Stop()
        CalcNow()
        ' Resetting Run lets the next change to true schedule another rebuild.
        Run = False
    End Sub

End Class
