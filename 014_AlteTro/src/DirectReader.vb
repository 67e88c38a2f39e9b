''' <summary>
''' Works as a pass-through terminal display plugin titled "Direct" behind ITerminalDsp. It offers
''' no grid, icon or toolbar, and its setting load, save and Clear members do nothing. Data from the
''' device or the user enters through OnDataReceivedFromDevice or OnDataReceivedFromUser, which only
''' re-raise it as the matching local event. SendToDevice and SendToUser are declared for the
''' interface but never raised here.
''' </summary>
Public Class DirectReader
    Implements AlteTro.ITerminalDsp
    Public Event DataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems)
    Public Event DataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems)

    ReadOnly Property Grid As System.Windows.Controls.Grid Implements ITerminalDsp.Grid
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property Icon As System.Windows.Media.ImageSource Implements ITerminalDsp.Icon
        Get
            Return Nothing
        End Get
    End Property

    Sub LoadSetting(fi As IO.FileInfo) Implements ITerminalDsp.LoadSetting

    End Sub

    Property PluginIndex As Integer Implements ITerminalDsp.PluginIndex
    ReadOnly Property PluginTitle As String Implements ITerminalDsp.PluginTitle
        Get
            Return "Direct"
        End Get
    End Property

    ReadOnly Property PublicToolbar As System.Windows.Controls.TabItem Implements ITerminalDsp.PublicToolbar
        Get
            Return Nothing
        End Get
    End Property

    Sub SaveSetting(fi As IO.FileInfo) Implements ITerminalDsp.SaveSetting

    End Sub

    Sub Clear() Implements ITerminalDsp.Clear

    End Sub

    Property Encoding As System.Text.Encoding Implements ITerminalDsp.Encoding

    Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice

    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser

    ''' <summary>
    ''' Because the queue travels ByRef through the event, a handler that assigns a new queue to
    ''' datas hands that queue back to the caller. Overridable lets a subclass handle the data
    ''' instead of only forwarding it.
    ''' </summary>
    Public Overridable Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        RaiseEvent DataReceivedFromDevice(sender, datas)
    End Sub

    Public Overridable Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
        RaiseEvent DataReceivedFromUser(sender, datas)
    End Sub

End Class
