''' <summary>
''' Sends queued text to the base keyword handler and, at each marker, repeats a command until the
''' device has returned enough bytes. Parse queues items into _datas behind the Lock/UnLock gate and
''' starts a BackgroundWorker, which restarts on completion while items remain. For each marker, the
''' worker first sends any text before the marker once. It then reads the marker content as either
''' "command|count|interval" or a plain count, and resends the command every interval ms (10 by
''' default). This continues until DataReceivedFromDevice has counted the expected bytes down to
''' zero, 10 seconds pass, or Clear cancels. Text after the last marker is sent without waiting.
''' </summary>
Public Class ucWaitLoop
    Inherits ucKeyword

    Dim _IKeyPluginIndex As Integer

    Private WithEvents BWWorker As New System.ComponentModel.BackgroundWorker
    Dim _datas As New clsQueueItems

    Dim _WaitForInputDataCount As Int32
    Private ReadOnly _WaitCountSync As New Object
    ''' <summary>
    ''' A separate object to SyncLock on, so concurrent Lock callers queue here while one waits on
    ''' the event.
    ''' </summary>
    Private ReadOnly _LockGate As New Object
    Dim _ManualEvent As New System.Threading.ManualResetEvent(True)
    Dim _WaitTimeOut As Int32 = 60000 'value used for the lock mechanism
    Private Delegate Sub ParseDelegate(ByRef Source As String, ListIndex As Int32, ByRef AnyItemsFound As Boolean)

    Public Overrides Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
        _Cancelled = False
        Lock()
        Dim ItemList = datas.GetAllItems(InOutEnum.Unknown, True)
        _datas.AddRange(ItemList.ToArray)
        _datas.Notes = datas.Notes
        _IKeyPluginIndex = IKeyPluginIndex
        UnLock()
        ' A worker that is already running has taken its items; new ones wait for the restart in
        ' RunWorkerCompleted.
        If BWWorker.IsBusy = False Then BWWorker.RunWorkerAsync()
    End Sub

    Private Sub BWWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWWorker.DoWork
        Dim ItemList As New List(Of clsQueueItem)
        Lock()
        ItemList = _datas.GetAllItems(InOutEnum.Unknown, True)
        UnLock()
        Dim iIndex As Int32

        For qi As Integer = 0 To ItemList.Count - 1
            Progress = (qi / ItemList.Count) * 100
            Dim QueueItem = ItemList.Item(qi)
            Dim inputString As String = QueueItem.Text
            If _Cancelled Then Exit For
            Do
                If _Cancelled Then Exit Do


                iIndex = 0
                Dim tmp As String = SELREREX.String.modString.ExtractStringFromString(inputString, iIndex, KeyStart, KeyEnd, False)
                If String.IsNullOrEmpty(tmp) = False Then
                    ' Despite its name, StrAfter holds the text in front of KeyStart; if the
                    ' marker has no "|" part, this is also the text that gets repeated.
                    Dim StrAfter As String = inputString.Substring(0, inputString.IndexOf(KeyStart, 0))
                    Dim tmpList As New clsQueueItems
                    With tmpList
                        .Notes = _datas.Notes
                        ' Empty leading text is not sent.
                        If String.IsNullOrEmpty(StrAfter) = False Then
                            Dim QueueItemCM As clsQueueItem = QueueItem.Clone
                            QueueItemCM.FromString(StrAfter, QueueItem.Encoding)
                            .Add(QueueItemCM)
                            MyBase.Parse(tmpList, _IKeyPluginIndex, True)
                        End If
                    End With

                    Dim waitfor_command As String = tmp
                    Dim waitfor As Int32

                    Dim repetitivetime As Int32 = 10 'by deault 10 milliseconds

                    ' "AT|4|100" gives command "AT", 4 bytes and 100 ms. "AT|4" has no third part,
                    ' so the exception is swallowed and the interval stays at 10 ms.
                    If tmp.Contains("|") Then
                        StrAfter = tmp.Split("|")(0)
                        waitfor = SELREREX.Math.modMath.myVal(tmp.Split("|")(1), True)
                        Try
                            repetitivetime = SELREREX.Math.modMath.myVal(tmp.Split("|")(2), True)
                        Catch ex As Exception
                        End Try
                    Else
                        waitfor = SELREREX.Math.modMath.myVal(tmp, True)
                    End If

                    'safety
                    waitfor = SELREREX.Math.modMath.myTrim(waitfor, 0, 99999)

                    SyncLock _WaitCountSync
                        _WaitForInputDataCount = waitfor
                    End SyncLock

                    Dim t1 = Now
                    ' Starting one day in the past makes the first resend go out immediately.
                    Dim tRepetetive As DateTime = Now.Subtract(TimeSpan.FromDays(1))
                    Do
                        If _WaitForInputDataCount <= 0 Then Exit Do
                        If Now.Subtract(t1).TotalSeconds > 10 Then Exit Do
                        ' Each resend clones the item with a new entry time, so the command goes
                        ' out again every repetitivetime ms while bytes are still expected.
                        If Now.Subtract(tRepetetive).TotalMilliseconds > repetitivetime Then
                            tRepetetive = Now
                            Dim tmpList2 As New clsQueueItems
                            With tmpList2
                                .Notes = _datas.Notes
                                Dim QueueItemCM As clsQueueItem = QueueItem.Clone
                                QueueItemCM.FromString(StrAfter, QueueItem.Encoding)
                                QueueItemCM.DateOfEntry = DateTime.Now
                                .Add(QueueItemCM)
                                MyBase.Parse(tmpList2, _IKeyPluginIndex, True)
                            End With
                        End If
                        System.Threading.Thread.Sleep(1)
                        If _Cancelled Then Exit Do
                    Loop

                    ' Processing resumes after KeyEnd; an empty remainder sets QueueItem to
                    ' Nothing, so the next pass sends nothing more.
                    inputString = inputString.Substring(inputString.IndexOf(KeyEnd, iIndex) + KeyEnd.Length)
                    If String.IsNullOrEmpty(inputString) Then
                        QueueItem = Nothing
                    Else
                        QueueItem.FromString(inputString, QueueItem.Encoding)
                    End If
                Else
                    ' Text with no marker left is sent once, with a fresh entry time and
                    ' AnyItemsFound set to False.
                    If QueueItem Is Nothing = False Then
                        Dim tmpList2 As New clsQueueItems
                        With tmpList2
                            .Notes = _datas.Notes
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
        If _datas.Count > 0 Then
            If BWWorker.IsBusy = False Then BWWorker.RunWorkerAsync()
        End If
    End Sub

    Public Overrides Sub DataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems)
        For Each clsq In datas.GetAllItems(InOutEnum.FromDevice, False)
            SyncLock _WaitCountSync
                ' Each byte received from the device counts against the expected total, and the
                ' count never drops below 0.
                _WaitForInputDataCount -= clsq.Value.Length
                If _WaitForInputDataCount < 0 Then _WaitForInputDataCount = 0
            End SyncLock
        Next
        MyBase.DataReceivedFromDevice(sender, datas)
    End Sub

    Public Overrides Sub Clear()
        ' The gate is taken before _Cancelled is set, so Clear first waits up to _WaitTimeOut for
        ' a Parse in progress to release it.
        Lock()
        _Cancelled = True
        _datas.Clear()
        UnLock()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' Waits up to _WaitTimeOut ms for the gate to open, then closes it again, whether or not the
    ''' wait succeeded.
    ''' </summary>
    Public Sub Lock()
        SyncLock _LockGate
            _ManualEvent.WaitOne(_WaitTimeOut)
            _ManualEvent.Reset()
        End SyncLock
    End Sub

    Public Sub UnLock()
        _ManualEvent.Set()
    End Sub

End Class
