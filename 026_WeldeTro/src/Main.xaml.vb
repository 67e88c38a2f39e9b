' Saves and loads a dictionary of named values to and from an XML settings file through
' clsXmlBuilder, with each entry stored as a "Property" under "SettingsManager" and keyed by its
' dictionary key. Save and Load wrap their arguments in a FileArgs and hand it to SaveNow or
' LoadNow, which each build a fresh builder and keep it in _cXml. Load writes the values it reads
' back into the caller's dictionary, so that dictionary serves as both the list of keys and the
' result.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.CompilerServices
Imports System.IO
Imports MAIN___Interface
Imports WeldeTro.TB.Controls
Imports WeldeTro.TB.Controls.modControls

Public Class clsFileIo

    ''' <summary>
    ''' SendMessageEventHandler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="Command"></param>
    ''' <param name="Param1"></param>
    ''' <param name="Param2"></param>
    ''' <param name="Result"></param>
    Public Delegate Sub SendMessageEventHandler(ByVal sender As Object, ByVal Command As String, ByVal Param1 As Object, ByVal Param2 As Object, ByRef Result As Object)

    ''' <summary>
    ''' SendMessageEvent
    ''' </summary>
    Public Event SendMessage As SendMessageEventHandler

    ''' <summary>
    ''' _cXml
    ''' </summary>
    Private _cXml As clsXmlBuilder

    ''' <summary>
    ''' fMessageBox
    ''' </summary>
    Private fMessageBox As frmMessageBox

    ''' <summary>
    ''' LastMsg
    ''' </summary>
    Private LastMsg As Date = Date.Now

    ''' <summary>
    ''' Save
    ''' </summary>
    ''' <param name="fiDst"></param>
    ''' <param name="ThemeTitle"></param>
    ''' <param name="LPlugins"></param>
    Sub Save(ByVal fiDst As FileInfo, ByVal ThemeTitle As String, ByVal LPlugins As Dictionary(Of String, Object))
        Dim e As New FileArgs(fiDst, ThemeTitle, LPlugins)
        Me.SaveNow(e)
    End Sub

    Private Sub SaveNow(ByVal args As FileArgs)

        Dim fiDst As FileInfo = args.fiDst
        ' A new builder is made for every save, so the save never uses a builder left over from an
        ' earlier Load or Save.
        _cXml = New clsXmlBuilder

        ' These builder settings differ from LoadNow's, which uses 60 seconds and False.
        _cXml.TimeForModificationSeconds = 5
        _cXml.SaveModifyFlagAfterReadSingleValue = True

        ' Every Modify call below falls between StartSaveSettings and EndSaveSettings on the same
        ' path.
        _cXml.StartSaveSettings(fiDst.FullName, False)

        'show no msgbox :)
        _cXml.HideError = True

        Dim Property_Key As String
        For idx As Integer = 0 To args.LPlugins.Keys.Count - 1
            ' Keys are taken by index rather than with For Each, so LoadNow can assign values into
            ' the same dictionary inside its loop.
            Property_Key = args.LPlugins.Keys.ElementAtOrDefault(idx)
            Dim Property_Value As Object = args.LPlugins(Property_Key)
            If Property_Value Is Nothing Then Property_Value = String.Empty

            _cXml.Modify(fiDst.FullName, "SettingsManager", "Property", Property_Key, TypeToString(args.LPlugins(Property_Key)))
        Next

        _cXml.EndSaveSettings(fiDst.FullName)

        ' Refresh updates fiDst's cached state, such as Exists and Length, after the file is
        ' written.
        fiDst.Refresh()

    End Sub

    ''' <summary>
    ''' Load
    ''' </summary>
    ''' <param name="fiDst"></param>
    ''' <param name="ThemeTitle"></param>
    ''' <param name="LPlugins"></param>
    Sub Load(ByVal fiDst As FileInfo, ByVal ThemeTitle As String, ByVal LPlugins As Dictionary(Of String, Object))
        Dim e As New FileArgs(fiDst, ThemeTitle, LPlugins)
        Me.LoadNow(e)
    End Sub

    Private Sub LoadNow(ByVal args As FileArgs)

        Dim fiDst As FileInfo = args.fiDst

        ' If the file is missing, the dictionary is left exactly as the caller passed it.
        If fiDst.Exists Then

            _cXml = New clsXmlBuilder

            _cXml.TimeForModificationSeconds = 60
            _cXml.SaveModifyFlagAfterReadSingleValue = False

            _cXml.StartLoadSettings(fiDst.FullName)
            'show no msgbox :)
            _cXml.HideError = True

            Dim Property_Key As String
            For idx As Integer = 0 To args.LPlugins.Keys.Count - 1
                Property_Key = args.LPlugins.Keys.ElementAtOrDefault(idx)
                Dim Property_Value = args.LPlugins(Property_Key)
                If Property_Value Is Nothing Then Property_Value = String.Empty

                Dim stemp As String = ""
                ' ReadSingleValue fills stemp by reference and returns True on success; on False
                ' the entry keeps its current value.
                If _cXml.ReadSingleValue(fiDst.FullName, "SettingsManager", "Property", Property_Key, stemp, TypeToString(args.LPlugins(Property_Key))) Then
                    ' StringToType is given the current value alongside the text, and any
                    ' conversion error is swallowed, so that key keeps its previous value.
                    Try
                        Property_Value = StringToType(stemp, Property_Value)
                        args.LPlugins(Property_Key) = Property_Value
                    Catch ex As Exception

                    End Try
                End If

            Next

            _cXml.EndLoadSettings(fiDst.FullName)

            fiDst.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' FileArgs carries the file, the title and the dictionary from the public methods to SaveNow
    ''' or LoadNow.
    ''' </summary>
    Private Class FileArgs
        Inherits EventArgs
        Public fiDst As FileInfo
        Public LPlugins As Dictionary(Of String, Object)
        Public ThemeTitle As String
        Public Sub New(fiDst As FileInfo, ThemeTitle As String, LPlugins As Dictionary(Of String, Object))
            Me.fiDst = fiDst
            Me.LPlugins = LPlugins
            Me.ThemeTitle = ThemeTitle
        End Sub
    End Class

End Class
