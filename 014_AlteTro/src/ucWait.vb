''' <summary>
''' Sends queued text to the base keyword handler, pausing at each marker until the device has
''' returned a given number of bytes. Parse copies incoming items into _datas behind the Lock/UnLock
''' gate and starts a BackgroundWorker. The worker takes the queued items and splits each one at the
''' markers. For each marker, it sends the text before it through the base Parse, sets
''' _WaitForInputDataCount from the marker's number, and polls until DataReceivedFromDevice has
''' counted that many bytes down to zero, 10 seconds pass, or Clear cancels. Text after the last
''' marker is sent without waiting. When the worker completes, it restarts while _datas still holds
''' items.
''' </summary>
Public Class ucWait
    Inherits ucKeyword


    Dim _IKeyPluginIndex As Integer

    Private WithEvents BWWorker As New System.ComponentModel.BackgroundWorker
    Dim _datas As New clsQueueItems

    ''' <summary>
    ''' The number of bytes still expected. The worker sets it and DataReceivedFromDevice lowers it,
    ''' never below 0; _WaitCountSync guards both.
    ''' </summary>
    Dim _WaitForInputDataCount As Int32
    Private ReadOnly _WaitCountSync As New Object
    ''' <summary>
    ''' The event starts signalled and acts as a gate: Lock waits for it, then resets it, and UnLock
    ''' sets it. If the gate stays closed for _WaitTimeOut ms, Lock goes ahead anyway.
    ''' </summary>
    Dim _ManualEvent As New System.Threading.ManualResetEvent(True)
    Dim _WaitTimeOut As Int32 = 60000
    Private Delegate Sub ParseDelegate(ByRef Source As String, ListIndex As Int32, ByRef AnyItemsFound As Boolean)

    Public Overrides Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
        ' Clearing the flag lets new work run after an earlier Clear.
        _Cancelled = False
        Lock()
        Dim ItemList = datas.GetAllItems(InOutEnum.Unknown, True)
        _datas.AddRange(ItemList.ToArray)
        _datas.Notes = datas.Notes
        _IKeyPluginIndex = IKeyPluginIndex
        UnLock()
        ' A worker that is already running has taken its items, so these wait for the restart in
        ' RunWorkerCompleted.
        RestartBworker()
    End Sub

    Private Sub RestartBworker()
        If BWWorker.IsBusy = False Then
            Try
                BWWorker.RunWorkerAsync()
            Catch ex As Exception
                Try
                Catch ex2 As Exception
                    BWWorker = Nothing
                    BWWorker = New System.ComponentModel.BackgroundWorker
                    BWWorker.RunWorkerAsync()
                End Try
            End Try
        End If
    End Sub

    Private Sub BWWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWWorker.DoWork

        Dim ItemList As New List(Of clsQueueItem)
        Lock()
        ItemList = _datas.GetAllItems(InOutEnum.Unknown, True)
        UnLock()

        Dim iIndex As Int32

        For qi As Integer = 0 To ItemList.Count - 1
            ' Percentage of items already started; with 4 items, qi = 1 gives 25.
            Progress = (qi / ItemList.Count) * 100
            Dim QueueItem = ItemList.Item(qi)
            Dim inputString As String = QueueItem.Text
            If _Cancelled Then Exit For
            Do
                If _Cancelled Then Exit Do


                iIndex = 0
                Dim tmp As String = SELREREX.String.modString.ExtractStringFromString(inputString, iIndex, KeyStart, KeyEnd, False)
                If String.IsNullOrEmpty(tmp) = False Then
                    ' Despite its name, StrAfter holds the text in front of KeyStart; it is sent
                    ' once before the wait.
                    Dim StrAfter As String = inputString.Substring(0, inputString.IndexOf(KeyStart, 0))
                    Dim waitfor As Int32 = SELREREX.Math.modMath.myVal(tmp, True)

                    'safety
                    waitfor = SELREREX.Math.modMath.myTrim(waitfor, 0, 99999)

                    SyncLock _WaitCountSync
                        _WaitForInputDataCount = waitfor
                    End SyncLock

                    Dim tmpList As New clsQueueItems
                    With tmpList
                        .Notes = _datas.Notes
                        Dim QueueItemCM As clsQueueItem = QueueItem.Clone
                        QueueItemCM.FromString(StrAfter, QueueItem.Encoding)
                        .Add(QueueItemCM)
                        MyBase.Parse(tmpList, _IKeyPluginIndex, True)
                    End With

                    ' The loop polls every millisecond. For example, a marker value of 5, followed
                    ' by replies of 3 and 2 bytes, takes the count from 5 to 2 to 0 and ends the
                    ' wait.
                    Dim t1 = Now
                    Do
                        If _WaitForInputDataCount <= 0 Then Exit Do
                        If Now.Subtract(t1).TotalSeconds > 10 Then Exit Do
                        System.Threading.Thread.Sleep(1)
                        If _Cancelled Then Exit Do
                    Loop

                    ' Processing resumes after KeyEnd, searching from the iIndex returned by the
                    ' extraction.
                    inputString = inputString.Substring(inputString.IndexOf(KeyEnd, iIndex) + KeyEnd.Length)
                    If String.IsNullOrEmpty(inputString) Then
                        ' With no text left, the next pass finds no marker and skips the final
                        ' send because QueueItem is Nothing.
                        QueueItem = Nothing
                    Else
                        ' The item itself is rewritten to hold the remaining text, which the next
                        ' pass searches for another marker.
                        QueueItem.FromString(inputString, QueueItem.Encoding)
                    End If
                Else
                    If QueueItem Is Nothing = False Then
                        Dim tmpList2 As New clsQueueItems
                        With tmpList2
                            .Notes = _datas.Notes
                            ' Text with no marker left is sent with a fresh entry time and
                            ' AnyItemsFound set to False.
                            QueueItem.DateOfEntry = DateTime.Now
                            .Add(QueueItem)
                            MyBase.Parse(tmpList2, _IKeyPluginIndex, False)
                        End With
                    End If
                    Exit Do
                End If
            Loop
        Next
        Progress = 100
    End Sub

    Private Sub BWWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWWorker.RunWorkerCompleted
        ' Picks up any items Parse added while the worker was busy.
        If _datas.Count > 0 Then RestartBworker()
    End Sub

    Public Overrides Sub DataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems)
        For Each clsq In datas.GetAllItems(InOutEnum.FromDevice, False)
            SyncLock _WaitCountSync
                ' Each byte received from the device counts against the expected total.
                _WaitForInputDataCount -= clsq.Value.Length
                If _WaitForInputDataCount < 0 Then _WaitForInputDataCount = 0
            End SyncLock
        Next
        MyBase.DataReceivedFromDevice(sender, datas)
    End Sub

    Public Overrides Sub Clear()
        ' Setting _Cancelled first makes the worker leave its loops at the next check, while
        ' _datas is emptied behind the gate.
        _Cancelled = True
        Lock()
        _datas.Clear()
        UnLock()
        MyBase.Clear()
    End Sub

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
