Public Class clsPluginFinder

    ''' <summary>
    ''' Predicate for List.Find. It is False for a plugin that is not loaded or has an empty Guid.
    ''' The comparison is ordinal and case-sensitive.
    ''' </summary>
    Friend Function FirstNameMatch(PaintPlugin As clsPaintPlugin, PaintPluginGuid As String) As Boolean
        If PaintPlugin.Plugin Is Nothing Then Return False
        If String.IsNullOrEmpty(PaintPlugin.Plugin.Guid) Then Return False

        Return PaintPlugin.Plugin.Guid.Equals(PaintPluginGuid)
    End Function

    ''' <summary>
    ''' Loaded plugin Guids are checked first. The fallback search also matches the RecommendedGuid
    ''' of entries with no loaded Plugin.
    ''' </summary>
    Public Function GetPaintPluginByGuid(PaintPluginGuid As String, LPaintPlugins As List(Of clsPaintPlugin)) As clsPaintPlugin
        Dim temp As New PredicateWrapper(Of clsPaintPlugin, String)(PaintPluginGuid, AddressOf FirstNameMatch)
        Dim cPP As clsPaintPlugin = LPaintPlugins.Find(temp)
        If cPP Is Nothing Then
            cPP = GetPaintPlugin(ucEditor.FindFlag.Guid, PaintPluginGuid, LPaintPlugins)
        End If

        Return cPP
    End Function

    ''' <summary>
    ''' Returns a paint plugin by its internal index
    ''' </summary>
    ''' <param name="Index">The internal index to identify the paint plugin</param>
    Public Function GetPaintPlugin(Index As Integer, LPaintPlugins As List(Of clsPaintPlugin)) As clsPaintPlugin
        Dim cP As clsPaintPlugin = Nothing
        ' An out-of-range index returns Nothing instead of throwing.
        Try
            cP = LPaintPlugins(Index)
        Catch ex As Exception

        End Try

        Return cP
    End Function

    ''' <summary>
    ''' Returns a paint plugin object by a keyword which validity is to be set by the flag
    ''' </summary>
    ''' <param name="Flag">Flag which contains the valid property which should be searched i.e. classname, guid, title</param>
    ''' <param name="Keyword">The keyword by which the paint object should be found, i.e. for classname this could be "System.SETUP01"</param>
    Public Function GetPaintPlugin(Flag As ucEditor.FindFlag, Keyword As String, LPaintPlugins As List(Of clsPaintPlugin)) As clsPaintPlugin
        Dim cPP As clsPaintPlugin = Nothing

        For p = 0 To LPaintPlugins.Count - 1
            Dim cP As clsPaintPlugin = LPaintPlugins(p)

            Select Case Flag
                Case ucEditor.FindFlag.ClassName
                    Dim cT As String = cP.PluginClassName
                    ' A keyword without a dot is compared only with the last segment of the class
                    ' name, so "SETUP01" matches "System.SETUP01".
                    If Not Keyword.Contains(".") Then
                        cT = cT.Substring(cT.LastIndexOf(".") + 1)
                    End If

                    If cT = Keyword Then cPP = cP
                Case ucEditor.FindFlag.PluginTitle
                    ' Entries without a loaded plugin never match by title.
                    If cP.Plugin IsNot Nothing Then
                        Dim cT As String = cP.Plugin.Title
                        If cT = Keyword Then cPP = cP
                    End If
                Case ucEditor.FindFlag.Guid
                    Dim cT As String
                    If Not cP.Plugin Is Nothing Then
                        cT = cP.Plugin.Guid
                    Else
                        cT = cP.RecommendedGuid
                    End If

                    If cT = Keyword Then cPP = cP
            End Select

            ' The search stops at the first hit, so the earliest entry in the list wins when keys
            ' are duplicated.
            If cPP IsNot Nothing Then Exit For
        Next

        Return cPP
    End Function
End Class
