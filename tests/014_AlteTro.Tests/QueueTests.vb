' Exercises the queue item's text form and the queue's split by direction. A clsQueueItem is
' written by ToString and read back by FromString, while clsQueueItems.GetAllItems hands out the
' items of one direction, either removing them or leaving them in place. The last test calls Add
' from several threads at once and counts what arrives.
Imports System.Text

''' <summary>clsQueueItem text form and clsQueueItems direction handling.</summary>
Public Class QueueTests

    <Fact>
    Public Sub QueueItem_ToStringAndFromString_RoundTrip()
        Dim q As New clsQueueItem With {.Encoding = Encoding.UTF8, .Direction = InOutEnum.FromDevice}
        q.Value = Encoding.UTF8.GetBytes("a, b=ü")
        Dim s As String = q.ToString
        ' The data text is written last, as is; the round trip still holds with ", " and "="
        ' inside it.
        Assert.Equal("ENC=65001, DIR=1, DATA=a, b=ü", s)
        Dim r As New clsQueueItem
        r.FromString(s)
        Assert.Equal(65001, r.Encoding.CodePage)
        Assert.Equal(InOutEnum.FromDevice, r.Direction)
        Assert.Equal(q.Value, r.Value)
    End Sub

    <Fact>
    Public Sub QueueItems_TakingOneDirectionLeavesTheOther()
        Dim items As New clsQueueItems
        items.Add(Encoding.ASCII.GetBytes("out"), InOutEnum.ToDevice, Encoding.ASCII)
        items.Add(Encoding.ASCII.GetBytes("in"), InOutEnum.FromDevice, Encoding.ASCII)
        ' With True the returned items are removed, so only the ToDevice item stays counted.
        Dim taken = items.GetAllItems(InOutEnum.FromDevice, True)
        Assert.Equal({"in"}, taken.Select(Function(i) i.Text).ToArray)
        Assert.Equal(1, items.Count)
        Assert.Equal({"out"}, items.GetAllItems(InOutEnum.ToDevice, False).Select(Function(i) i.Text).ToArray)
    End Sub

    <Fact>
    Public Sub QueueItem_FromStringWithoutEncoding_IsAscii()
        Dim q As New clsQueueItem
        ' With Nothing as encoding the text is stored as ASCII bytes, "AB" giving 65 and 66.
        q.FromString("AB", Nothing)
        Assert.Equal(New Byte() {65, 66}, q.Value)
        Assert.Equal(Encoding.ASCII.CodePage, q.Encoding.CodePage)
    End Sub

    <Fact>
    Public Sub QueueItems_AddFromSeveralThreads_KeepsEveryItem()
        Dim items As New clsQueueItems
        Dim errors As Integer = 0
        Dim threads As New List(Of Threading.Thread)
        ' Eight threads add 2000 items each, so 16000 must arrive; an exception inside a thread
        ' would otherwise be lost, so it is counted with Interlocked and checked after Join.
        For t As Integer = 0 To 7
            threads.Add(New Threading.Thread(Sub()
                                                 Try
                                                     For i As Integer = 1 To 2000
                                                         items.Add(New Byte() {1}, InOutEnum.FromDevice, Encoding.ASCII)
                                                     Next
                                                 Catch
                                                     Threading.Interlocked.Increment(errors)
                                                 End Try
                                             End Sub))
        Next
        threads.ForEach(Sub(th) th.Start())
        threads.ForEach(Sub(th) th.Join())
        Assert.Equal(0, errors)
        Assert.Equal(16000, items.Count)
    End Sub

End Class
