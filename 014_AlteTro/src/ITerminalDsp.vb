Public Interface ITerminalDsp : Inherits ITerminalBase
    ''' <summary>
    ''' datas is passed ByRef, so an implementation may replace the object the caller sees
    ''' afterwards.
    ''' </summary>
    Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems)
    Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems)
    ''' <summary>
    ''' Events carry the sender typed as ITerminalBase rather than as the display type.
    ''' </summary>
    Event SendToDevice(sender As ITerminalBase, datas As clsQueueItems) 'Mask sender as ITerminalBase to the queue and to remove from queue
    Event SendToUser(sender As ITerminalBase, datas As clsQueueItems) 'Mask sender as ITerminalBase to the queue and to remove from queue
    Property SelectionInfo As SelectionInfo
    Property Encoding As System.Text.Encoding
    Sub Clear()
End Interface
