Imports System.IO

Public Interface IKeyword
    ''' <summary>
    ''' ListIndex travels with the parsed data so a handler can tell which entry produced it.
    ''' </summary>
    Event Parsed(sender As Object, datas As clsQueueItems, ListIndex As Integer)
    Sub DataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems)
    Property Active As Boolean
    Property Title As String
    Property Description As String
    ''' <summary>Start and end marks of the keyword in the outgoing text (e.g. "[PAUSE=" and "]").</summary>
    Property KeyStart As String
    Property KeyEnd As String
    ''' <summary>Progress of the running keyword in percent; 100 when idle.</summary>
    Property Progress As Double
    ''' <summary>
    ''' AnyItemsFound is an output flag set by the parser. datas is ByRef and may be replaced.
    ''' </summary>
    Sub Parse(ByRef datas As clsQueueItems, ByVal IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean)
    Sub Clear()
    Sub LoadSetting(fi As FileInfo)
    Sub SaveSetting(fi As FileInfo)
End Interface
