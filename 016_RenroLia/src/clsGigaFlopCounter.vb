' Runs a five-second floating-point loop on one thread per logical processor and reports a scaled
' operation rate. Start creates and names the threads and starts the shared stopwatch. Each DoTest
' adds to the shared _Flops counter and removes its entry from LTh under SyncObject. The last
' thread to finish turns the count into the final figure and raises Finished once, on that worker
' thread.
Option Explicit On
Option Strict On

Public Class clsGigaFlopCounter
    Public Event Finished(ByVal Floating_Point_Operations_Per_Second As Long)
    Private LTh As New Dictionary(Of Integer, Threading.Thread)
    Public ReadOnly Property Floating_Point_Operations_Per_Second As Long
        Get
            SyncLock SyncObject
                Return _Flops
            End SyncLock
        End Get
    End Property
    Private _Flops As Long
    Private StartTime As Stopwatch
    Private Eventing As Boolean
    Private StartingUp As Boolean = False
    Private SyncObject As New Object
    Public ReadOnly Property IsRunning As Boolean
        Get
            ' After 30 seconds the thread table is emptied, so a run is reported finished even if
            ' entries remain.
            If StartTime IsNot Nothing AndAlso StartTime.Elapsed.TotalSeconds > 30 Then
                LTh.Clear()
            End If
            Return StartingUp Or LTh.Count > 0
        End Get
    End Property
    Public Sub Start()
        StartingUp = True
        Try
            Dim CoreCount As Integer = Environment.ProcessorCount

            LTh = New Dictionary(Of Integer, Threading.Thread)
            _Flops = 0
            For i As Integer = 0 To CoreCount - 1
                Dim TS As New Threading.ThreadStart(AddressOf DoTest)
                Dim Th As New Threading.Thread(TS)
                Th.Name = "GigaFlopCounter_" & i.ToString
                Th.Priority = Threading.ThreadPriority.AboveNormal
                LTh.Add(i, Th)
            Next
            StartTime = New Stopwatch
            StartTime.Start()
            Eventing = False
            For Each Key As String In LTh.Keys
                LTh(CInt(Key)).Start()
            Next

        Catch ex As Exception

        Finally
            StartingUp = False
        End Try
    End Sub
    Private Sub DoTest()
        Dim TesterValue As Double = 1.0
        Dim DoMult As Double = (100 / 15)

        ' The ID is read back from the "GigaFlopCounter_" name suffix set in Start, so the two
        ' must match.
        Dim ID As Integer = Integer.Parse(Threading.Thread.CurrentThread.Name.Substring("GigaFlopCounter_".Length))

        Do
            If StartTime.Elapsed.TotalMilliseconds >= 5000 Then
                Exit Do
            End If
            Try

                If DoMult > 1 Then
                    TesterValue /= DoMult
                Else
                    TesterValue *= DoMult
                End If
                ' DoMult flips between 100/15 and 15/100 on each pass. Interlocked keeps
                ' concurrent threads from losing increments to the shared counter.
                DoMult = 1 / DoMult
                Threading.Interlocked.Add(_Flops, 3L)
            Catch ex As Exception
                Stop
            End Try
        Loop
        SyncLock (SyncObject)
            LTh.Remove(ID)
            If LTh.Count = 0 Then
                ' For example, 1,000,000 counted over 5.0 s gives 1,000,000 / 5 * 750 =
                ' 150,000,000.
                _Flops = CLng(_Flops / StartTime.Elapsed.TotalSeconds * 750)
                If Not Eventing Then
                    Eventing = True
                    RaiseEvent Finished(_Flops)
                End If
            End If
        End SyncLock
    End Sub
End Class
