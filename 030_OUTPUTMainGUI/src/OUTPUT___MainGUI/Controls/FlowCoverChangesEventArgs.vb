' Delegate that reports a flow cover index together with a clsGuiInfo element.
Namespace OUTPUT___MainGUI.Controls
    Public Delegate Sub FlowCoverIndexChangedDelegate(sender As Object, index As Integer, element As MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
End Namespace
