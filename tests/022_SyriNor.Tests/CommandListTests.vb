''' <summary>
''' modUserInterface keeps one command array per port; RemoveCommandFromList drops one entry by index.
''' The module is Friend and 022 is a WPF plugin, so it is reached by reflection.
''' </summary>
Public Class CommandListTests

    <Fact>
    Public Sub RemoveCommandFromList_DropsTheEntryAtTheIndexWhenAnEqualOneStandsEarlier()
        Dim m As Type = Assembly.Load("DSP - SyriNor").GetType("SyriNor.modUserInterface")
        Dim dicCom = CType(m.GetField("dicCom").GetValue(Nothing), Dictionary(Of Integer, String()))
        dicCom(7) = {"A", "B", "A", "C"}

        m.GetMethod("RemoveCommandFromList").Invoke(Nothing, New Object() {7, 2})

        Assert.Equal({"A", "B", "C"}, dicCom(7))
    End Sub
End Class
