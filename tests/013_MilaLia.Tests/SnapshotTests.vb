''' <summary>
''' Snapshot (013): one script step; its property lines are stored as one text and merged by suffix.
''' </summary>
Public Class SnapshotTests

    <Fact>
    Public Sub PropListToString_JoinsWithSemicolonAndEscapesSemicolonsInItems()
        Dim sn As New Snapshot
        sn.PropList.Add("DSP - Timer|Interval=12:30")
        sn.PropList.Add("Files|Path=C:\a;b")
        Assert.Equal("DSP - Timer|Interval=12:30;Files|Path=C:\a%3Bb;", sn.PropListToString())
    End Sub

    <Fact>
    Public Sub PropListFromString_RestoresItemsAndDropsEmptyOnes()
        Dim sn As New Snapshot
        sn.PropList.Add("old=1")
        sn.PropListFromString("A|x=1;;; ;B|y=x%3By;")
        Assert.Equal(New String() {"A|x=1", "B|y=x;y"}, sn.PropList.ToArray())
    End Sub

    <Fact>
    Public Sub PropListSetter_MergesValuesBySuffixIgnoringCase()
        Dim sn As New Snapshot
        Dim original = sn.PropList
        original.Add("Filter|Cutoff=100")
        original.Add("Filter|Gain=3")

        sn.PropList = New ObservableCollection(Of String) From {"cutoff=200", "Q=7"}

        ' The same collection is kept: matched captions take the new value, unmatched ones go,
        ' new captions are appended.
        Assert.Same(original, sn.PropList)
        Assert.Equal(New String() {"Filter|Cutoff=200", "Q=7"}, sn.PropList.ToArray())
    End Sub

    <Fact>
    Public Sub PropListSetter_WithoutAnyMatch_TakesTheNewList()
        Dim sn As New Snapshot
        sn.PropList.Add("A|x=1")
        Dim replacement As New ObservableCollection(Of String) From {"B|y=2"}
        sn.PropList = replacement
        Assert.Same(replacement, sn.PropList)
    End Sub

End Class
