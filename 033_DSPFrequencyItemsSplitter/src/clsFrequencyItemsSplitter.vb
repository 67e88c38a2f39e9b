' Copies items from one input collection into up to three output collections, and Selector chooses
' which outputs receive them. Changes to the input or to Selector schedule a recalculation with
' Auto, which keeps the last changed channel, while assigning an output records that channel.
' Either way, a 10 ms timer then runs CalcNow once. CalcNow first removes from each output the
' items that are no longer in the input or whose channel is not selected. It then appends every
' input item missing from each selected output, in input order, so with Selector Disabled each
' output ends up holding all input items.
Imports System
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Windows.Threading
Imports Utils
Imports System.Reflection.Assembly
Imports FrequencyInterfaceLibrary
Imports MAINInterface.TB.Projects

Public Class clsFrequencyItemsSplitter
    Inherits PluginManager.clsDspTemplate

#Region "Classes"

#End Region

#Region "Variables Instance"

    ''' <summary>
    ''' Calc starts this timer and the tick stops it before a single CalcNow, so several changes
    ''' within 10 ms give one pass.
    ''' </summary>
    Private WithEvents TmrCalc As DispatcherTimer

    ''' <summary>
    ''' This field is updated only when an output is assigned. Input changes pass Auto, so they
    ''' never change which output Auto feeds. It starts at Disabled, which matches no channel.
    ''' </summary>
    Dim _LastSelectedChannel As SelectorEnum

    Dim _Selector As SelectorEnum
    Dim _CloneActive As Boolean
    ''' <summary>
    ''' The input is the only collection this class subscribes to. Outputs are not watched, so items
    ''' edited into them directly are reconciled only at the next scheduled pass.
    ''' </summary>
    Dim _FrequencyItemsIn As ObservableCollection(Of FrequencySet)
    Dim _FrequencyItemsOut1 As ObservableCollection(Of FrequencySet)
    Dim _FrequencyItemsOut2 As ObservableCollection(Of FrequencySet)
    Dim _FrequencyItemsOut3 As ObservableCollection(Of FrequencySet)

#End Region

#Region "Constructor"

    Public Sub New()
        ClassDescription = "split / clone frequency items"

        ' Inits
        TmrCalc = New DispatcherTimer
        TmrCalc.Interval = TimeSpan.FromMilliseconds(10)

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
                ' Auto keeps the last changed channel and only schedules a recalculation.
                Calc(SelectorEnum.Auto)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Property CloneActive As Boolean
        Get
            Return _CloneActive
        End Get
        Set(value As Boolean)
            If _CloneActive <> value Then
                _CloneActive = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Property FrequencyItemsIn As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItemsIn
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsIn IsNot value Then
                If _FrequencyItemsIn IsNot Nothing Then RemoveHandler _FrequencyItemsIn.CollectionChanged, AddressOf FrequencyItemsIn_CollectionChanged
                _FrequencyItemsIn = value
                ' The previous input is detached before the new one is attached, so only the
                ' current input's changes schedule passes.
                If _FrequencyItemsIn IsNot Nothing Then AddHandler _FrequencyItemsIn.CollectionChanged, AddressOf FrequencyItemsIn_CollectionChanged
                Calc(SelectorEnum.Auto)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any change in the input schedules a pass but leaves the last changed channel as it is.
    ''' </summary>
    Private Sub FrequencyItemsIn_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Calc(SelectorEnum.Auto)
    End Sub

    ''' <summary>
    ''' Output 1 is created lazily, so CalcNow and other readers never see Nothing, even after
    ''' Nothing is assigned.
    ''' </summary>
    Private ReadOnly Property FrequencyItemsOut1Instance As ObservableCollection(Of FrequencySet)
        Get
            If _FrequencyItemsOut1 Is Nothing Then
                _FrequencyItemsOut1 = New ObservableCollection(Of FrequencySet)
            End If
            Return _FrequencyItemsOut1
        End Get
    End Property
    Public Property FrequencyItemsOut1 As ObservableCollection(Of FrequencySet)
        Get
            Return FrequencyItemsOut1Instance
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsOut1 IsNot value Then
                _FrequencyItemsOut1 = value
                ' Assigning an output makes it the last changed channel, which GetIsSelected uses
                ' for Auto.
                Calc(SelectorEnum.Channel1)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private ReadOnly Property FrequencyItemsOut2Instance As ObservableCollection(Of FrequencySet)
        Get
            If _FrequencyItemsOut2 Is Nothing Then
                _FrequencyItemsOut2 = New ObservableCollection(Of FrequencySet)
            End If
            Return _FrequencyItemsOut2
        End Get
    End Property
    Public Property FrequencyItemsOut2 As ObservableCollection(Of FrequencySet)
        Get
            Return FrequencyItemsOut2Instance
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsOut2 IsNot value Then
                _FrequencyItemsOut2 = value
                Calc(SelectorEnum.Channel2)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property


    Private ReadOnly Property FrequencyItemsOut3Instance As ObservableCollection(Of FrequencySet)
        Get
            If _FrequencyItemsOut3 Is Nothing Then
                _FrequencyItemsOut3 = New ObservableCollection(Of FrequencySet)
            End If
            Return _FrequencyItemsOut3
        End Get
    End Property
    Public Property FrequencyItemsOut3 As ObservableCollection(Of FrequencySet)
        Get
            Return FrequencyItemsOut3Instance
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsOut3 IsNot value Then
                _FrequencyItemsOut3 = value
                Calc(SelectorEnum.Channel3)
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property
#End Region

#Region "Methods"

    Private Sub Calc(ByVal SelectorIndex As SelectorEnum)

        ' Auto (-1) and Disabled (0) are not above Disabled, so only Channel1 to Channel3 are
        ' stored.
        If (SelectorIndex > SelectorEnum.Disabled) Then
            _LastSelectedChannel = SelectorIndex
        End If

        TmrCalc.Start()
    End Sub

    ''' <summary>
    ''' Disabled selects all channels, a fixed channel only itself, Auto the last changed channel;
    ''' the default is False.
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


    ' this could be done better ( checks and properties)
    Private Sub CalcNow()

        ' Without an input nothing is changed: the outputs keep their current items until an input
        ' is assigned.
        If FrequencyItemsIn Is Nothing Then
        Else
            Dim StillAtList As Boolean
            Dim i As Integer = 0

            ' An index loop is used because RemoveAt shifts later items down; stepping i back and
            ' then forward re-checks the item now at slot i.
            While i <= FrequencyItemsOut1.Count - 1
                StillAtList = FrequencyItemsIn.Contains(FrequencyItemsOut1.Item(i))

                ' An item is removed when the input no longer contains it or channel 1 is not
                ' selected, so deselecting a channel empties its output on the next pass.
                If StillAtList = False OrElse GetIsSelected(SelectorEnum.Channel1) = False Then
                    FrequencyItemsOut1.RemoveAt(i)
                    i -= 1
                End If
                i += 1
            End While

            i = 0
            While i <= FrequencyItemsOut2.Count - 1
                StillAtList = FrequencyItemsIn.Contains(FrequencyItemsOut2.Item(i))

                If StillAtList = False OrElse GetIsSelected(SelectorEnum.Channel2) = False Then
                    FrequencyItemsOut2.RemoveAt(i)
                    i -= 1
                End If
                i += 1
            End While

            i = 0
            While i <= FrequencyItemsOut3.Count - 1
                StillAtList = FrequencyItemsIn.Contains(FrequencyItemsOut3.Item(i))

                If StillAtList = False OrElse GetIsSelected(SelectorEnum.Channel3) = False Then
                    FrequencyItemsOut3.RemoveAt(i)
                    i -= 1
                End If
                i += 1
            End While

            ' The second pass appends each input item to every selected output that lacks it.
            ' Example: with input [A,B,C], Selector Auto, and output 2 assigned last and holding
            ' [B], output 2 keeps B and gains A and C, giving [B,A,C], while outputs 1 and 3 are
            ' emptied.
            i = 0
            While i <= FrequencyItemsIn.Count - 1
                StillAtList = FrequencyItemsOut1.Contains(FrequencyItemsIn.Item(i))
                If StillAtList = False And GetIsSelected(SelectorEnum.Channel1) Then FrequencyItemsOut1.Add(FrequencyItemsIn.Item(i))

                StillAtList = FrequencyItemsOut2.Contains(FrequencyItemsIn.Item(i))
                If StillAtList = False And GetIsSelected(SelectorEnum.Channel2) Then FrequencyItemsOut2.Add(FrequencyItemsIn.Item(i))

                StillAtList = FrequencyItemsOut3.Contains(FrequencyItemsIn.Item(i))
                If StillAtList = False And GetIsSelected(SelectorEnum.Channel3) Then FrequencyItemsOut3.Add(FrequencyItemsIn.Item(i))
                i += 1
            End While
        End If

    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Stopping the timer first means it fires once per scheduling rather than every 10 ms.
    ''' </summary>
    Private Sub TmrCalc_Tick(sender As Object, e As EventArgs) Handles TmrCalc.Tick
        TmrCalc.Stop()
        CalcNow()
    End Sub

#End Region


End Class
