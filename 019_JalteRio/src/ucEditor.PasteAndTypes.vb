' Handles two context-menu actions and declares the nested argument class, enums and delegate
' signatures of the editor. Paste reads clipboard text as "key:value" lines into a dictionary. It
' copies matching values by reflection onto the last selected paint plugin and onto its inner
' Plugin object, moves that plugin to the last mouse position and repaints. Save-as-bitmap
' temporarily enlarges the canvas to 4000 by 4000 and renders into an off-screen bitmap. It then
' offers a save dialog and restores the earlier size and zoom in Finally.
Imports System.ComponentModel
Imports MAINInterface.TB.Projects.PluginManager


Partial Public Class ucEditor
    Inherits System.Windows.Forms.UserControl

#Region "Contextmenu-Events"
    Private Sub PasteApply_Click(sender As Object, e As EventArgs) Handles PasteApplyToolStripMenuItem.Click
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim CopyStr As String = Clipboard.GetText

            Dim DataPluginDic As New Dictionary(Of String, String)
            ' Splitting on CR and LF separately leaves an empty item between each CRLF pair, and
            ' the empty check skips these. A line such as "Width:12" gives key "Width" and value
            ' "12". A non-empty line without a colon makes IndexOf return -1, so Substring throws
            ' and the outer Catch abandons the whole paste.
            For Each line As String In CopyStr.Split(ControlChars.CrLf.ToCharArray)
                line = line.Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, "")
                If Not String.IsNullOrEmpty(line) Then
                    MAINInterface.TB.Controls.AddToDic(DataPluginDic, line.Substring(0, line.IndexOf(":")), line.Substring(line.IndexOf(":") + 1))
                End If
            Next

            ' The paste target is always the plugin at _LastSelectedPluginIndex, not one chosen
            ' from the clipboard data.
            Dim SelPlugin As clsPaintPlugin = GetPaintPlugin(_LastSelectedPluginIndex)

            If Not String.IsNullOrEmpty(CopyStr) Then
                ' If the clipboard text lacks this key, Item throws and the outer Catch skips all
                ' pasting and the repositioning.
                Dim ClassName As String = DataPluginDic.Item("CurrP.Plugin.ClassName")

                'Paste Properties into the ClassType:
                Try
                    For Each pi As System.Reflection.PropertyInfo In SelPlugin.GetType.GetProperties
                        ' Properties whose names contain "guid", "path" or "plugin" in any case,
                        ' end with "Position", or equal "PublicProperties" keep their current
                        ' values.
                        If Not pi.Name.ToLower.Contains("guid") And Not pi.Name.EndsWith("Position") And
                            Not pi.Name.ToLower.Contains("guid") And
                            Not pi.Name.ToLower.Contains("path") And
                            Not pi.Name.ToLower.Contains("plugin") And
                            pi.Name <> "PublicProperties" Then
                            Try
                                ' A missing key or a failed conversion throws inside this
                                ' per-property Try, so only that property is skipped and the loop
                                ' goes on.
                                Dim s As String = DataPluginDic.Item(pi.Name)
                                Dim buff As Object = pi.GetValue(SelPlugin, Nothing)
                                buff = MAINInterface.TB.Controls.StringToType(s, buff)
                                pi.SetValue(SelPlugin, buff, Nothing)
                            Catch ex As Exception
                            End Try

                        End If
                    Next
                Catch ex As Exception
                End Try

                'Paste Properties(s) of the plugin class into the plugin class itself:
                Try
                    For Each pi As System.Reflection.PropertyInfo In SelPlugin.Plugin.GetType.GetProperties
                        If Not pi.Name.ToLower.Contains("guid") Then
                            Try
                                ' Keys for the inner plugin carry a "[plugin]" prefix, so a line
                                ' "[plugin]Gain:3" targets its Gain property. A Nothing result
                                ' from the conversion is not assigned.
                                Dim sTMP As String = DataPluginDic.Item("[plugin]" & pi.Name)
                                Dim buffTmp As Object = pi.GetValue(SelPlugin.Plugin, Nothing)
                                buffTmp = MAINInterface.TB.Controls.StringToType(sTMP, buffTmp)
                                If buffTmp IsNot Nothing Then pi.SetValue(SelPlugin.Plugin, buffTmp, Nothing)
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Catch ex As Exception
                End Try


            End If

            ' This runs even for empty clipboard text and places the plugin at the scaled last
            ' mouse position.
            SelPlugin.Position = MousePosScaled(_OldMousePos)
        Catch
        End Try
        ' Outside the Try, so the control is repainted whether or not the paste failed.
        RefreshUserControl()
    End Sub

    Private Sub SaveAsBitmapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsBitmapToolStripMenuItem.Click
        Dim TMP As Size = ClientSize
        Dim Alt As Size = Me.CanvasSize
        Dim AltZoom As Integer = Me.TrackBarZoomMain.Value
        Try

            Dim ScaleWidth As Single = 4000 / CanvasSize.Width
            Dim ScaleHeight As Single = 4000 / CanvasSize.Height
            ' The export size is fixed at 4000 by 4000 whatever the previous canvas size. The
            ' saved zoom value is written back right after.
            CanvasSize = New Size(4000, 4000)
            Me.TrackBarZoomMain.Value = AltZoom

            pic.ClientSize = CanvasSize
            Me.RefreshUserControlNow()

            ' Pumping the message queue lets pending layout and paint work finish before the
            ' off-screen render.
            For X As Integer = 0 To 10
                Application.DoEvents()
            Next

            ' The 24-bit format has no alpha channel, so the bitmap is cleared to white before
            ' drawing.
            Dim bmExport As New Bitmap(CanvasSize.Width, CanvasSize.Height, Imaging.PixelFormat.Format24bppRgb)

            Using gfx As Graphics = Graphics.FromImage(bmExport)
                gfx.Clear(Color.White)
                Me.RefreshUserControlNow(bmExport, gfx)
            End Using

            For X As Integer = 0 To 10
                Application.DoEvents()
            Next

            ' The dialog is created on first use and then kept in the field for later calls.
            If dlgbmSave Is Nothing Then
                dlgbmSave = New SaveFileDialog()
                dlgbmSave.Filter = "bmp|*.bmp"
                dlgbmSave.FilterIndex = 1
            End If

            If dlgbmSave.ShowDialog = Windows.Forms.DialogResult.OK Then
                bmExport.Save(dlgbmSave.FileName, Imaging.ImageFormat.Bmp)
            End If

        Catch ex As Exception
            ' Errors are reported through the OnError event rather than rethrown.
            RaiseEvent OnError(Me, ex)
        Finally
            ' This restores the canvas size saved at the start, also after an error.
            CanvasSize = Alt
            Me.TrackBarZoomMain.Value = AltZoom
            pic.ClientSize = TMP
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Bundles the same three values that LoadSettingFromFileDelegate takes as separate parameters,
    ''' so they can travel as one object.
    ''' </summary>
    Public Class ThreadLoadArgs
        Public fi As System.IO.FileInfo
        Public CreateNewPluginsAndConnectionsIfNeeded As Boolean
        Public SuppressConnectionDisconnector As Boolean

    End Class

    Public Enum FindFlag As Integer
        Guid = 0
        ClassName = 1
        PluginTitle = 2
    End Enum

    Public Enum QualityStyle As Integer
        Mixed = 0
        Quick = 1
        GoodQuality = 2
    End Enum

    Public Delegate Sub AvailablePluginLoadedEventHandler(ByVal Plugin As IBase, ByVal Active As Boolean, ByVal AssemblyCodeBase As String)
    Public Delegate Sub AvailablePluginsLoadedEventHandler()
    Public Delegate Sub ConnectionChangedEventHandler(ByVal Conn As Editor.PropertyConnection, ByVal Active As Boolean)
    Public Delegate Sub OnErrorEventHandler(ByVal sender As Object, ByVal ex As Exception)
    Public Delegate Sub OperatingPluginLoadedEventHandler(ByVal Plugin As IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByVal Active As Boolean)
    ''' <summary>
    ''' Because cancel is ByRef, a handler can set it to ask the raiser to stop.
    ''' </summary>
    Public Delegate Sub OperatingPluginLoadingEventHandler(ByVal Plugin As IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByRef cancel As Boolean)
    Public Delegate Sub PaintPropertyLoadedEventHandler(ByVal PaintProp As clsPaintPlugin, ByVal Active As Boolean)
    Public Delegate Sub PaintPropertySelectedEventHandler(ByVal PaintProp As clsPaintPlugin)
    ''' <summary>
    ''' Result is ByRef so a handler can return a value for the received command.
    ''' </summary>
    Public Delegate Sub ReceivingMessageEventHandler(ByVal sender As Object, ByVal Command As String, ByVal Param1 As Object, ByVal Param2 As Object, ByRef Result As Object)
    Public Delegate Sub SelectedConnectionChangedEventHandler(ByVal LastSelectedConnectionIndex As Integer)
    Public Delegate Sub SelectedPublicPropertyChangedEventHandler(ByVal ClassGuid As String, ByVal ClassName As String, ByVal PropName As String, ByVal StringValue As String)

#Region "Threadhandling"

    Private Delegate Sub NoArgDelegate()

    Private Delegate Sub FileArgsDelegate(ByVal fi As System.IO.FileInfo)

    Private Delegate Sub LoadSettingFromFileDelegate(ByVal fi As System.IO.FileInfo, ByVal CreateNewPluginsAndConnectionsIfNeeded As Boolean, ByVal SuppressConnectionDisconnector As Boolean)


#End Region

End Class
