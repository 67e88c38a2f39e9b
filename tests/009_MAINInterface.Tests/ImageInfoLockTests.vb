Imports System.Threading

''' <summary>
''' clsImageInfo.Lock / Unlock: the lock a plugin takes around its frame (e.g. 019's editor while it
''' draws an image property).
''' </summary>
Public Class ImageInfoLockTests

    <Fact>
    Public Sub Lock_LetsOnlyOneOfSeveralCallersIn()
        For Round As Integer = 1 To 10
            Dim ii As New clsImageInfo
            Dim Entered As Integer = 0
            Dim Start As New Barrier(4)
            Dim Callers As New List(Of Thread)
            For n As Integer = 1 To 4
                Dim t As New Thread(Sub()
                                        Start.SignalAndWait()
                                        ii.Lock()
                                        Interlocked.Increment(Entered)
                                    End Sub)
                t.IsBackground = True
                Callers.Add(t)
                t.Start()
            Next
            Thread.Sleep(300)
            Assert.Equal(1, Entered)

            ' Each Unlock lets the next caller in.
            For n As Integer = 1 To 3
                ii.Unlock()
                Thread.Sleep(100)
            Next
            For Each t As Thread In Callers
                t.Join(10000)
            Next
            Assert.Equal(4, Entered)
        Next
    End Sub

End Class
