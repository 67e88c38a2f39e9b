' Merges up to three input collections of FrequencySet into one output collection, keeping the
' order of the items already in the output. Setting an input, or any change inside one, records
' that channel as the last changed one and starts a timer, and the timer's tick runs CalcNow once.
' CalcNow first removes output items that no selected input contains. It then appends items from
' each selected input in channel order 1, 2, 3, skipping items already present. Selector decides
' which inputs count, and with Auto the choice rests on the shared _LastSelectedChannel field.
Imports System
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Windows.Threading
Imports Utils
Imports System.Reflection.Assembly
Imports FrequencyInterfaceLibrary
Imports MAINInterface.TB.Projects

Public Class clsFrequencyItemsMerger
    Inherits PluginManager.clsDspTemplate

#Region "Classes"

#End Region

#Region "Variables Instance"

    ''' <summary>
    ''' Calc starts this timer and its Tick stops it before running CalcNow, so several changes made
    ''' within the 600 ms interval lead to a single merge.
    ''' </summary>
    Private WithEvents TmrCalc As DispatcherTimer

    ''' <summary>
    ''' Holds the channel from 1 to 3 that was most recently passed to Calc. It starts at Disabled
    ''' (0), which no channel matches, so with Auto no input is selected until an input is set or
    ''' changes.
    ''' </summary>
    Dim _LastSelectedChannel As SelectorEnum

    Dim _Selector As SelectorEnum
    Dim _FrequencyItemsIn1 As ObservableCollection(Of FrequencySet)
    Dim _FrequencyItemsIn2 As ObservableCollection(Of FrequencySet)
    Dim _FrequencyItemsIn3 As ObservableCollection(Of FrequencySet)
    ''' <summary>
    ''' Always read through FrequencyItemsOutInstance, which creates the collection on first use, so
    ''' CalcNow never sees Nothing here.
    ''' </summary>
    Dim _FrequencyItemsOut As ObservableCollection(Of FrequencySet)

#End Region

#Region "Constructor"

    Public Sub New()
        ClassDescription = "merge frequency items"

        ' Inits
        TmrCalc = New DispatcherTimer
        ' CalcNow runs on the dispatcher this long after Calc starts the timer, never
        ' synchronously inside a setter or change handler.
        TmrCalc.Interval = TimeSpan.FromMilliseconds(600)

    End Sub

#End Region

#Region "Properties"

    Public Property Selector As SelectorEnum
        Get
            Return _Selector
        End Get
        Set(value As SelectorEnum)
            If _Selector <> value Then
                _Selector = value
                ' Auto is not above Disabled, so the last changed channel is kept and only a
                ' recalculation is scheduled. For example, switching from Channel2 to Auto keeps
                ' whichever channel changed last.
                Calc(SelectorEnum.Auto)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Property FrequencyItemsIn1 As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsIn1
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsIn1 IsNot value Or True Then
                ' The old collection is detached first, so its later changes no longer trigger
                ' merges for channel 1.
                If _FrequencyItemsIn1 IsNot Nothing Then RemoveHandler _FrequencyItemsIn1.CollectionChanged, AddressOf FrequencyItemsIn1_CollectionChanged
                _FrequencyItemsIn1 = value
                If _FrequencyItemsIn1 IsNot Nothing Then AddHandler _FrequencyItemsIn1.CollectionChanged, AddressOf FrequencyItemsIn1_CollectionChanged
                ' Marks channel 1 as the last changed channel. GetIsSelected uses this when
                ' Selector is Auto.
                Calc(SelectorEnum.Channel1)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any add, remove, replace or reset in input 1 marks channel 1 as last changed and schedules a
    ''' merge.
    ''' </summary>
    Private Sub FrequencyItemsIn1_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Calc(SelectorEnum.Channel1)
    End Sub


    Public Property FrequencyItemsIn2 As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsIn2
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsIn2 IsNot value Or True Then
                If _FrequencyItemsIn2 IsNot Nothing Then RemoveHandler _FrequencyItemsIn2.CollectionChanged, AddressOf FrequencyItemsIn2_CollectionChanged
                _FrequencyItemsIn2 = value
                If _FrequencyItemsIn2 IsNot Nothing Then AddHandler _FrequencyItemsIn2.CollectionChanged, AddressOf FrequencyItemsIn2_CollectionChanged
                Calc(SelectorEnum.Channel2)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Private Sub FrequencyItemsIn2_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Calc(SelectorEnum.Channel2)
    End Sub


    Public Property FrequencyItemsIn3 As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsIn3
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsIn3 IsNot value Or True Then
                If _FrequencyItemsIn3 IsNot Nothing Then RemoveHandler _FrequencyItemsIn3.CollectionChanged, AddressOf FrequencyItemsIn3_CollectionChanged
                _FrequencyItemsIn3 = value
                If _FrequencyItemsIn3 IsNot Nothing Then AddHandler _FrequencyItemsIn3.CollectionChanged, AddressOf FrequencyItemsIn3_CollectionChanged
                Calc(SelectorEnum.Channel3)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    Private Sub FrequencyItemsIn3_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Calc(SelectorEnum.Channel3)
    End Sub


    ''' <summary>
    ''' The output is created lazily, so readers, including CalcNow, always get a collection, even
    ''' before one is assigned or after Nothing is assigned.
    ''' </summary>
    Private ReadOnly Property FrequencyItemsOutInstance As ObservableCollection(Of FrequencySet)
        Get
            If _FrequencyItemsOut Is Nothing Then
                _FrequencyItemsOut = New ObservableCollection(Of FrequencySet)
            End If
            Return _FrequencyItemsOut
        End Get
    End Property
    Public Property FrequencyItemsOut As ObservableCollection(Of FrequencySet)
        Get
            Return FrequencyItemsOutInstance
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsOut IsNot value Then
                _FrequencyItemsOut = value
                ' A newly assigned output is reconciled on the next tick: items absent from every
                ' selected input are removed and missing ones are appended.
                Calc(SelectorEnum.Auto)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property


#End Region

#Region "Methods"

    ''' <summary>
    ''' Disabled lets every channel through, a fixed channel only itself, Auto only the channel
    ''' changed last. Any other case falls through to the default False.
    ''' </summary>
    Private Function GetIsSelected(ByVal ch As SelectorEnum) As Boolean
        If _Selector = SelectorEnum.Disabled Then
            Return True
        ElseIf _Selector = ch Then
            Return True
        ElseIf _Selector = SelectorEnum.Auto And _LastSelectedChannel = ch Then
            Return True
        End If
    End Function

    Private Sub Calc(ByVal SelectorIndex As SelectorEnum)
        ' Only Channel1 to Channel3 are above Disabled, so Auto and Disabled leave the last
        ' changed channel as it was.
        If (SelectorIndex > SelectorEnum.Disabled) Then
            _LastSelectedChannel = SelectorIndex
        End If

        TmrCalc.Start()
    End Sub

    ' this could be done better ( checks and properties)
    Private Sub CalcNow()
        ' In pass one, the output is walked by index and an item is kept only if some selected
        ' input contains it.
        Dim i = 0

repeat:
        If i <= FrequencyItemsOut.Count - 1 Then
            Dim FreqItem As FrequencySet = FrequencyItemsOut.Item(i)
            Dim FoundInSelectedInput As Boolean = False

            ' Once one selected input holds the item, FoundInSelectedInput skips the checks for
            ' the later channels.
            If FoundInSelectedInput = False AndAlso GetIsSelected(SelectorEnum.Channel1) Then
                If _FrequencyItemsIn1 IsNot Nothing Then
                    If _FrequencyItemsIn1.Contains(FreqItem) Then
                        FoundInSelectedInput = True
                    End If
                End If
            End If

            If FoundInSelectedInput = False AndAlso GetIsSelected(SelectorEnum.Channel2) Then
                If _FrequencyItemsIn2 IsNot Nothing Then
                    If _FrequencyItemsIn2.Contains(FreqItem) Then
                        FoundInSelectedInput = True
                    End If
                End If
            End If

            If FoundInSelectedInput = False AndAlso GetIsSelected(SelectorEnum.Channel3) Then
                If _FrequencyItemsIn3 IsNot Nothing Then
                    If _FrequencyItemsIn3.Contains(FreqItem) Then
                        FoundInSelectedInput = True
                    End If
                End If
            End If

            ' After RemoveAt the next item shifts into slot i, so i is stepped back and the
            ' following increment re-examines that slot. Example: with output [A,B,C], Selector
            ' Channel2 and input 2 [B,D], A and C are removed, leaving [B].
            If FoundInSelectedInput = False Then
                FrequencyItemsOut.RemoveAt(i)
                i -= 1
            End If

            i += 1
            GoTo repeat
        End If

        ' add items
        If _FrequencyItemsIn1 IsNot Nothing AndAlso GetIsSelected(SelectorEnum.Channel1) Then
            For Each item In _FrequencyItemsIn1
                If Not FrequencyItemsOut.Contains(item) Then
                    FrequencyItemsOut.Add(item)
                End If
            Next
        End If
        If _FrequencyItemsIn2 IsNot Nothing AndAlso GetIsSelected(SelectorEnum.Channel2) Then
            For Each item In _FrequencyItemsIn2
                If Not FrequencyItemsOut.Contains(item) Then
                    FrequencyItemsOut.Add(item)
                End If
            Next
        End If
        If _FrequencyItemsIn3 IsNot Nothing AndAlso GetIsSelected(SelectorEnum.Channel3) Then
            For Each item In _FrequencyItemsIn3
                If Not FrequencyItemsOut.Contains(item) Then
                    FrequencyItemsOut.Add(item)
                End If
            Next
        End If

    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Stopping the timer first makes each tick run CalcNow once instead of repeating every 600 ms.
    ''' </summary>
    Private Sub TmrCalc_Tick(sender As Object, e As EventArgs) Handles TmrCalc.Tick
        TmrCalc.Stop()
        CalcNow()
    End Sub

#End Region


End Class
