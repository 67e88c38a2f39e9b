''' <summary>
''' Keeps a time-ordered queue of byte entries, each tagged with a direction, that several threads
''' can fill and drain. Entries sit in a SortedList keyed by the tick count at insertion, so index 0
''' is the oldest and the last index the newest. Public accessors bracket their work with Lock and
''' UnLock, a gate built on a ManualResetEvent. Changed is raised after unlocking, and only when
''' something was added or removed. Clone, AddRange and Clear all go through GetAllItems and Add.
''' </summary>
Public Class clsQueueItems
    Private _L As New SortedList(Of Long, clsQueueItem)
    ''' <summary>
    ''' Starts signaled, meaning unlocked; Lock resets it and UnLock sets it. A thread already
    ''' holding the gate must not call Lock again, or it stalls for the whole timeout.
    ''' </summary>
    Private _ManualEvent As New Threading.ManualResetEvent(True)
    Private _LockSync As New Object
    Private _LocIndex As Integer = 0
    ''' <summary>
    ''' Milliseconds Lock waits on the gate before it goes on regardless.
    ''' </summary>
    Private _WaitTimeOut As Integer = 60000

    Public Event Changed(sender As clsQueueItems, Owner As Object)
    ''' <summary>
    ''' With Remove True the copied items are taken out of this queue; items of the other direction stay.
    ''' Copied items get new keys from the time of copying, while their DateOfEntry is kept.
    ''' </summary>
    Public Function Clone(Direction As InOutEnum, Remove As Boolean) As clsQueueItems
        Dim R As New clsQueueItems
        Dim Items = GetAllItems(Direction, Remove)
        R.AddRange(Items.ToArray)

        Return R
    End Function
    Public Property Owner As Object = Nothing
    Public Property Notes As New Dictionary(Of String, Object)
    ReadOnly Property LocIndex As Integer
        Get
            Return _LocIndex
        End Get
    End Property

    Private Sub RaiseChangedEventNow()

        RaiseEvent Changed(Me, Owner)
    End Sub
    ''' <summary>
    ''' Copies every entry of the other queue, of any direction, without removing them there; each
    ''' copy gets a fresh key in this queue.
    ''' </summary>
    Public Sub AddRange(items As clsQueueItems)
        If items Is Nothing Then Exit Sub

        Dim List = items.GetAllItems(InOutEnum.Unknown, False)
        For Each Item In List
            Add(Item)
        Next
    End Sub
    Public Sub AddRange(items() As clsQueueItem)
        If items Is Nothing Then Exit Sub
        For Each Item In items
            Add(Item)
        Next
    End Sub
    Public Sub Add(value As Byte(), Direction As InOutEnum, Encoding As System.Text.Encoding)
        Dim d As DateTime = Date.Now
        Dim it As New clsQueueItem With {.DateOfEntry = d, .Direction = Direction, .Value = value, .Encoding = Encoding}
        Add(it)
    End Sub
    Public Sub Add(item As clsQueueItem)
        Me.Lock()
        cL.value = True
        Dim d As DateTime = Date.Now
        ' Probes upward from the current tick count until a key is free. If ticks 1000 and 1001
        ' are taken, the item is stored at 1002. This keeps keys unique when several items arrive
        ' within one tick and preserves arrival order.
        Do
            If Not _L.ContainsKey(d.Ticks + _LocIndex) Then Exit Do
            _LocIndex += 1
        Loop
        _L.Add(d.Ticks + _LocIndex, item)
        _LocIndex = 0
        cL.value = False
        UnLock()
        ' Changed fires after UnLock, so a handler can call Count or GetFirstItem without stalling
        ' on the gate this call just held.
        RaiseChangedEventNow()
    End Sub
    Public Function GetFirstItem(ByRef DirectionResult As InOutEnum) As Byte()
        Return GetFirstItem(DirectionResult, False)
    End Function
    ''' <summary>
    ''' Reads the oldest entry; with RemoveFromList it is also dequeued and Changed fires. On an
    ''' empty queue it returns Nothing with DirectionResult set to Unknown.
    ''' </summary>
    Public Function GetFirstItem(ByRef DirectionResult As InOutEnum, RemoveFromList As Boolean) As Byte()
        Dim r As Byte() = Nothing
        DirectionResult = InOutEnum.Unknown
        Dim FireChanged As Boolean = False
        Lock()
        cL.value = True
        If _L.Count > 0 Then
            r = _L.Values(0).Value
            DirectionResult = _L.Values(0).Direction
            If RemoveFromList Then
                _L.RemoveAt(0)
                FireChanged = True
            End If
        End If
        cL.value = False
        UnLock()
        If FireChanged Then RaiseChangedEventNow()
        Return r
    End Function
    Public Function GetLastItem(ByRef DirectionResult As InOutEnum) As Byte()
        Return GetLastItem(DirectionResult, False)
    End Function
    ''' <summary>
    ''' Mirrors GetFirstItem, but for the newest entry, the one with the highest key.
    ''' </summary>
    Public Function GetLastItem(ByRef DirectionResult As InOutEnum, RemoveFromList As Boolean) As Byte()
        Dim r As Byte() = Nothing
        Dim FireChanged As Boolean = False
        Lock()
        cL.value = True
        DirectionResult = InOutEnum.Unknown
        If _L.Count > 0 Then
            r = _L.Values(_L.Count - 1).Value
            DirectionResult = _L.Values(_L.Count - 1).Direction
            If RemoveFromList Then
                _L.RemoveAt(_L.Count - 1)
                FireChanged = True
            End If
        End If
        cL.value = False
        UnLock()
        If FireChanged Then RaiseChangedEventNow()
        Return r
    End Function
    ''' <summary>
    ''' Matches directions exactly, so here an Unknown entry does not count for a request of another
    ''' direction, unlike in GetAllItems.
    ''' </summary>
    Public Function ContainsDirection(Direction As InOutEnum) As Boolean
        Dim r As Boolean = False

        Lock()
        cL.value = True
        Try
            If _L.Count > 0 Then
                For t = 0 To _L.Count - 1
                    If _L.Values(t).Direction = Direction Then
                        r = True
                        Exit For
                    End If
                Next

            End If
        Catch ex As Exception

        End Try
        cL.value = False
        UnLock()

        Return r
    End Function

    Private Class LockerClass
        Private Name As String = ""
        Private SyncIt As New Object
        Private _Value As Boolean
        Public Property value As Boolean
            Get
                Return _Value
            End Get
            Set(value As Boolean)
                If _Value = value Then Exit Property
                SyncLock SyncIt
                    _Value = value
                End SyncLock
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Set to True for the span a method holds the gate and back to False before UnLock; the setter
    ''' skips its SyncLock when the value is unchanged.
    ''' </summary>
    Dim cL As New LockerClass

    Public Sub Clear()
        GetAllItems(InOutEnum.Unknown, True)
    End Sub

    Public Sub Lock()

        ' The SyncLock makes wait-then-reset one step, so two threads cannot both see the event
        ' signaled and both enter.
        SyncLock _LockSync
            _ManualEvent.WaitOne(_WaitTimeOut)
            _ManualEvent.Reset()
        End SyncLock
    End Sub

    Public Sub UnLock()

        ' Signals the event; the thread waiting inside Lock, which holds _LockSync, passes and
        ' resets it.
        _ManualEvent.Set()
    End Sub
    ''' <summary>
    ''' Asking for direction A on a queue holding A, B and Unknown entries returns the A and Unknown
    ''' entries in key order. With RemoveFromList only those leave, and the B entry stays. Changed
    ''' fires only if at least one entry was removed.
    ''' </summary>
    Public Function GetAllItems(Direction As InOutEnum, RemoveFromList As Boolean) As List(Of clsQueueItem)
        Dim R As New List(Of clsQueueItem)
        Dim FireChanged As Boolean = False

        Lock()
        cL.value = True
        If _L.Count > 0 Then
            R = MergeListToOneList(Direction, RemoveFromList)
            If RemoveFromList Then
                ' Only the items returned for the requested direction are taken out.
                For Each k In _L.Where(Function(kv) R.Contains(kv.Value)).Select(Function(kv) kv.Key).ToList
                    _L.Remove(k)
                Next
                FireChanged = R.Count > 0
            End If
        End If

        cL.value = False
        UnLock()
        If FireChanged Then RaiseChangedEventNow()

        Return R
    End Function

    Private Function MergeListToOneList(Direction As InOutEnum, AsClone As Boolean) As List(Of clsQueueItem)
        Dim R As New List(Of clsQueueItem)
        Dim t As Integer
        Dim List As New List(Of Long)
        If _L IsNot Nothing Then
            For Each Key In _L.Keys
                List.Add(Key)
            Next

        Else
#If (Debug) Then
            Stop
#End If
        End If
        Do While t <= _L.Count - 1
            Try
                Dim key = _L.Keys(t)
                Dim aItem = _L.Item(key)

                ' An Unknown entry matches any request, and a request for Unknown matches every
                ' entry.
                If aItem.Direction = InOutEnum.Unknown Or
                Direction = InOutEnum.Unknown Or
                    aItem.Direction = Direction Then
                    R.Add(aItem)
                End If
            Catch ex As Exception

            End Try

            t += 1
        Loop
        Return R
    End Function
    ''' <summary>
    ''' Returns 0 for an empty queue, otherwise the entry count read under the gate.
    ''' </summary>
    ReadOnly Property Count As Integer
        Get
            Lock()
            cL.value = True
            Dim r As Integer
            If _L.Count > 0 Then
                r = _L.Count
            End If
            cL.value = False
            UnLock()
            Return r
        End Get
    End Property
End Class
