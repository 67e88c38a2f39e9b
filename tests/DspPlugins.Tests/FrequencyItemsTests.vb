Imports System.Collections.ObjectModel
Imports FrequencyInterfaceLibrary
Imports DSP___FrequencyForwarder
Imports DSP___FrequencyItemsSplitter

Public Class FrequencyItemsTests

    Private Shared Function Items(ParamArray sets As FrequencySet()) As ObservableCollection(Of FrequencySet)
        Return New ObservableCollection(Of FrequencySet)(sets)
    End Function

    ''' <summary>
    ''' Forwarder: Run (with Connect on) syncs Out with In once, as the same instances, dropping
    ''' items gone from In (and unselected ones when OnlyForwardSelectedItems), then resets Run.
    ''' </summary>
    <Theory>
    <InlineData(True, "a,c")>
    <InlineData(False, "b,a,c")>
    Public Sub Forwarder_Run_SyncsOutWithIn(onlySelected As Boolean, expected As String)
        Dim a As New FrequencySet With {.IsSelected = True}, b As New FrequencySet, c As New FrequencySet With {.IsSelected = True}, x As New FrequencySet With {.IsSelected = True}
        Dim names As New Dictionary(Of FrequencySet, String) From {{a, "a"}, {b, "b"}, {c, "c"}, {x, "x"}}
        Dim f As New clsFrequencyForwarder With {.OnlyForwardSelectedItems = onlySelected, .FrequencyItemsIn = Items(a, b, c), .FrequencyItemsOut = Items(x, b), .Connect = True}
        f.Run = True
        Dim sw = Stopwatch.StartNew
        While f.Run AndAlso sw.ElapsedMilliseconds < 5000
            RunDispatcher(50)
        End While
        Assert.False(f.Run)
        Assert.Equal(expected, String.Join(",", f.FrequencyItemsOut.Select(Function(s) names(s))))
    End Sub

    ''' <summary>
    ''' Splitter Selector table: Disabled fills every output, a fixed channel only its own output
    ''' (whichever output was assigned last), Auto the output assigned last. A Selector change
    ''' recalculates by itself.
    ''' </summary>
    <Theory>
    <InlineData(SelectorEnum.Disabled, 1, "3,3,3")>
    <InlineData(SelectorEnum.Channel2, 1, "0,3,0")>
    <InlineData(SelectorEnum.Channel1, 3, "3,0,0")>
    <InlineData(SelectorEnum.Auto, 3, "0,0,3")>
    Public Sub Splitter_SelectorTable(selector As SelectorEnum, lastAssigned As Integer, expected As String)
        Dim input = Items(New FrequencySet, New FrequencySet, New FrequencySet)
        Dim s As New clsFrequencyItemsSplitter With {.FrequencyItemsIn = input}
        Select Case lastAssigned
            Case 1 : s.FrequencyItemsOut1 = Items()
            Case 3 : s.FrequencyItemsOut3 = Items()
        End Select
        RunDispatcher(150)
        s.Selector = selector
        RunDispatcher(150)
        Assert.Equal(expected, $"{s.FrequencyItemsOut1.Count},{s.FrequencyItemsOut2.Count},{s.FrequencyItemsOut3.Count}")
        For Each o In {s.FrequencyItemsOut1, s.FrequencyItemsOut2, s.FrequencyItemsOut3}
            If o.Count > 0 Then Assert.Equal(input, o)
        Next
    End Sub

    ''' <summary>
    ''' Merger: keeps items of the selected inputs (Disabled all, a fixed channel its own input, Auto
    ''' the input changed last), adds missing ones in the order In1, In2, In3 without duplicates.
    ''' </summary>
    <Theory>
    <InlineData(SelectorEnum.Disabled, "b,a,c,d")>
    <InlineData(SelectorEnum.Channel2, "b,c")>
    <InlineData(SelectorEnum.Auto, "d")>
    Public Sub Merger_SelectorTable(selector As SelectorEnum, expected As String)
        Dim a As New FrequencySet, b As New FrequencySet, c As New FrequencySet, d As New FrequencySet, x As New FrequencySet
        Dim names As New Dictionary(Of FrequencySet, String) From {{a, "a"}, {b, "b"}, {c, "c"}, {d, "d"}, {x, "x"}}
        Dim m As New clsFrequencyItemsMerger With {.Selector = selector, .FrequencyItemsOut = Items(x, b)}
        m.FrequencyItemsIn1 = Items(a, b)
        m.FrequencyItemsIn2 = Items(b, c)
        m.FrequencyItemsIn3 = Items(d)
        RunDispatcher(1000)
        Assert.Equal(expected, String.Join(",", m.FrequencyItemsOut.Select(Function(s) names(s))))
    End Sub
End Class
