''' <summary>
''' Delegates that ucDevicePage hands to its dispatcher: LoadSettingsNow(obj) and
''' ucCom_ConnectionChanged(sender, PortName, IsConnected) re-run on the UI thread.
''' </summary>
Public Delegate Sub FileDelegate(fi As Object)
Public Delegate Sub ConnectionChangedDelegate(sender As ucDeviceComProperties, PortName As String, IsConnected As Boolean)
