' Passes text through while honouring embedded pause commands: each item's text is split at
' KeyStart/KeyEnd markers, and the enclosed number is waited out in milliseconds. Parse copies
' incoming items into an internal queue under Lock/UnLock and starts a background worker if one is
' not already running. The worker takes the queued items, sends the text before each marker on
' through the base Parse, and sleeps in short chunks so that the shared cancel flag can stop it
' quickly. It then restarts itself while items remain. Clear sets the cancel flag, empties the
' queue and hides the progress grid.
Imports System.ComponentModel
Imports System.Threading
Imports AlteTro.TB.String
Imports AlteTro.TB.Math

Public Class ucPause
    Inherits ucKeyword

    Private _IKeyPluginIndex As Integer
    Private WithEvents BWWorker As New BackgroundWorker
    ''' <summary>
    ''' Queue shared between the caller's thread (Parse, Clear) and the worker thread. Every access
    ''' is wrapped in Lock/UnLock.
    ''' </summary>
    Dim _datas As New clsQueueItems

    Private _ManualEvent As New ManualResetEvent(True)
    Private _WaitTimeOut As Integer = 60000
    ''' <summary>
    ''' Long pauses are split into sleeps of this length, so a cancel is noticed within about 200
    ''' ms. Parse also reuses it as its count of 1 ms waits.
    ''' </summary>
    Private pauseChunkMilliseconds As Integer = 200
    Public Overrides Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
        ' After a cancel, waits for at most about 200 sleeps of 1 ms, until the worker stops or
        ' resets the flag at its end, so that the new items are not dropped by the old cancel.
        If _Cancelled Then
            For cnt As Integer = 0 To pauseChunkMilliseconds
                If Not BWWorker.IsBusy Then Exit For
                If Not _Cancelled Then Exit For
                Thread.Sleep(1)
            Next
        End If
        _Cancelled = False
        Lock()
        Dim itms = datas.GetAllItems(InOutEnum.Unknown, True)
        _datas.AddRange(itms.ToArray)
        _datas.Notes = datas.Notes
        _IKeyPluginIndex = IKeyPluginIndex
        UnLock()
        ' If the worker is already busy, the items stay queued, and RunWorkerCompleted starts
        ' another run.
        If Not BWWorker.IsBusy Then BWWorker.RunWorkerAsync()
    End Sub
    Private Sub BWWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWWorker.DoWork
        Dim itms = New List(Of clsQueueItem)
        Lock()
        itms = _datas.GetAllItems(InOutEnum.Unknown, True)
        UnLock()

        Dim idx As Integer
        For cnt As Integer = 0 To itms.Count - 1
            ' Runs on the worker thread, which the Progress setter handles through the dispatcher.
            ' With 3 items, the values are 0, 33.3 and 66.7, then 100 after the loop.
            Progress = (cnt / itms.Count) * 100
            Dim itm = itms(cnt)
            Dim a As String = itm.Text
            If _Cancelled Then Exit For
            While True
                If _Cancelled Then Exit While
                idx = 0
                Dim x = ExtractStringFromString(a, idx, KeyStart, KeyEnd, False)
                If Not String.IsNullOrEmpty(x) Then
                    ' Text before the first KeyStart is sent on at once as a copy of the item, and
                    ' the pause follows it.
                    Dim sendString = a.Substring(0, a.IndexOf(KeyStart, 0))

                    Dim q = New clsQueueItems
                    q.Notes = _datas.Notes
                    Dim dupe = itm.Clone
                    dupe.FromString(sendString, itm.Encoding)
                    q.Add(dupe)
                    MyBase.Parse(q, _IKeyPluginIndex, True)

                    Dim ms As Integer = myVal(x, True)

                    ms = myTrim(ms, 0, 99999)
                    ' With ms = 1050, the remainder of 50 ms is slept first, then the loop runs
                    ' for c = 200 to 1000, which is 5 chunks of 200 ms, for 1050 ms in total.
                    Dim ms_remainder As Integer = ms Mod pauseChunkMilliseconds
                    Thread.Sleep(ms_remainder)

                    If _Cancelled Then Exit While

                    For c As Integer = pauseChunkMilliseconds To ms - ms_remainder Step pauseChunkMilliseconds
                        Thread.Sleep(pauseChunkMilliseconds)
                        If _Cancelled Then Exit For
                    Next

                    ' Drops everything up to and including the KeyEnd, and the loop then searches
                    ' the remaining text for the next marker.
                    a = a.Substring(a.IndexOf(KeyEnd, idx) + KeyEnd.Length)
                    If String.IsNullOrEmpty(a) Then
                        itm = Nothing
                    Else
                        itm.FromString(a, itm.Encoding)
                    End If
                Else
                    ' When no marker is left, the remaining text is sent on with a fresh
                    ' DateOfEntry. If the text was used up, itm is Nothing and nothing is sent.
                    If itm IsNot Nothing Then
                        Dim nDatas As New clsQueueItems
                        nDatas.Notes = _datas.Notes
                        itm.DateOfEntry = Date.Now
                        nDatas.Add(itm)
                        MyBase.Parse(nDatas, _IKeyPluginIndex, False)
                    End If
                    Exit While
                End If
            End While
        Next
        ' Resets the shared flag here, which ends Parse's wait after a cancel.
        _Cancelled = False
        Progress = 100
    End Sub

    Private Sub BWWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWWorker.RunWorkerCompleted
        ' Picks up items that Parse queued while the worker was busy.
        If _datas.Count > 0 Then
            If Not BWWorker.IsBusy Then BWWorker.RunWorkerAsync()
        End If
    End Sub

    Public Overrides Sub Clear()
        _Cancelled = True
        Lock()
        _datas.Clear()
        UnLock()
        MyBase.Clear()
    End Sub

    Private Delegate Sub ParseDelegate(ByRef [Source] As String, ListIndex As Integer, ByRef AnyItemsFound As Boolean)
    ''' <summary>
    ''' SyncLock makes callers take turns. The event starts signalled, and WaitOne followed by Reset
    ''' claims it until UnLock signals it again. If WaitOne times out after _WaitTimeOut ms, it
    ''' returns false, and the caller still resets the event and goes on.
    ''' </summary>
    Public Sub Lock()
        SyncLock _ManualEvent
            _ManualEvent.WaitOne(_WaitTimeOut)
            _ManualEvent.Reset()
        End SyncLock
    End Sub

    Public Sub UnLock()
        _ManualEvent.Set()
    End Sub
End Class
