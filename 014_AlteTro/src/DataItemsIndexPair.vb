''' <summary>
''' Holds a clsQueueItems instance and an integer plugin index together as public fields.
''' </summary>
Public Class DataItemsIndexPair

    Public Datas As clsQueueItems
    Public PluginIndex As Integer

    Public Sub New(ByVal Datas As clsQueueItems, ByVal PluginIndex As Integer)

        Me.Datas = Datas
        Me.PluginIndex = PluginIndex

    End Sub

End Class
