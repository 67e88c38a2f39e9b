''' <summary>
''' Finds the connections whose source plugin has a given Guid, returning either their positions in
''' the list or the connections themselves, with both using the same match test.
''' </summary>
Public Class clsFindConnection
    Public Function GetPropertyConnectionIndexesByGuid(ClassGuid As String, LBaseConnections As List(Of JalteRio.Editor.PropertyConnection)) As List(Of Integer)
        Dim l As New List(Of Integer)

        ' Positions come back in ascending list order, ready for indexing into the same list.
        For c = 0 To LBaseConnections.Count - 1
            If ConnectionFromMatch(LBaseConnections(c), ClassGuid) Then
                l.Add(c)
            End If
        Next

        Return l
    End Function

    Private Delegate Function ConMatchDelegate(con As JalteRio.Editor.PropertyConnection, ClassGuid As String) As Boolean
    Public Function GetPropertyConnectionsByGuid(ClassGuid As String, LBaseConnections As List(Of JalteRio.Editor.PropertyConnection)) As List(Of JalteRio.Editor.PropertyConnection)
        Return LBaseConnections.FindAll(Function(con) ConnectionFromMatch(con, ClassGuid))
    End Function

    ''' <summary>
    ''' Only the source plugin's loaded Guid counts; a connection with no source plugin or no plugin
    ''' object never matches, and GuidFrom is not consulted.
    ''' </summary>
    Friend Function ConnectionFromMatch(con As JalteRio.Editor.PropertyConnection, ClassGuid As String) As Boolean
        If con Is Nothing Then Return False
        If con.PaintPluginFrom Is Nothing Then Return False
        If con.PaintPluginFrom.Plugin Is Nothing Then Return False
        If con.PaintPluginFrom.Plugin.Guid = ClassGuid Then Return True

        Return False
    End Function
End Class
