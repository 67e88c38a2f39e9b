' Records and replays plugin settings as snapshots of text entries of the form
' "key|Property=value", where the key is a plugin's Title, or its Guid when the Title is empty,
' with any "|" removed. The constructor loads two skip lists from config files beside the
' assembly, and each of the other three methods that touch plugins checks them before reading or
' writing a property by reflection. UpdateEventList lists the current readable values for display.
' AddPropertiesFromSettingsManager turns the writable values into a new snapshot that keeps only
' values differing from the latest recorded ones, which CurrentStateOfProperty supplies.
' LoadPropertiesToSettingsManager writes a snapshot's values back, or checks its event entries.
Imports System.IO

Imports MilaLia.TB.Controls
Imports System.Reflection
Imports WeldeTro
Imports MAINInterface.TB.Projects.PluginManager
Public Class clsPlayRecord
    ''' <summary>
    ''' Config file whose lines name plugin keys to skip entirely; the constructor creates it with a
    ''' default entry when it is absent.
    ''' </summary>
    Private fiDontUsePluginKey As System.IO.FileInfo
    ''' <summary>
    ''' Config file whose lines name properties to skip, either as a bare name or as "key|Name" to
    ''' skip it for one plugin only.
    ''' </summary>
    Private fiDontUsePropertyName As System.IO.FileInfo
    ''' <summary>
    ''' Filled only by the constructor; entries are trimmed, cut at the first "=", longer than one
    ''' character and unique.
    ''' </summary>
    Private DontUseListPluginKey As New List(Of String)
    Private DontUseListPropertyName As New List(Of String)

    ''' <summary>
    ''' Refills L with one item per non-null readable property of every plugin: SystemPlugin first,
    ''' then the plugin list, then the settings manager when it is set. The caller's collection is
    ''' cleared in place, so bound views see the change without a new instance.
    ''' </summary>
    Public Sub UpdateEventList(ByVal L As ObjectModel.ObservableCollection(Of clsEventItem))
        Dim GlobalConfigPlugins As New Generic.List(Of IBase)
        GlobalConfigPlugins.Add(Application.cStatic.SystemPlugin)
        For Each p As IBase In Application.cStatic.PluginList
            GlobalConfigPlugins.Add(p)
        Next
        If Application.cStatic.SettingsManager IsNot Nothing Then GlobalConfigPlugins.Add(Application.cStatic.SettingsManager)

        L.Clear()

        For Each pf As IBase In GlobalConfigPlugins
            Dim skey As String = pf.Title
            If String.IsNullOrEmpty(skey) Then
                skey = pf.Guid
            End If
            ' Removing "|" keeps the key from clashing with the separator between key and property
            ' name in skip entries and snapshot entries.
            skey = skey.Replace("|", "")

            'Skip this PluginKey?
            If Not Me.DontUseListPluginKey.Contains(skey) Then
                For Each pRead As Reflection.PropertyInfo In pf.GetType.GetProperties
                    ' Both skip forms are checked, so "Guid" hides the property on every plugin
                    ' while "Audio|Guid" would hide it on that one plugin only.
                    If pRead.CanRead And Not Me.DontUseListPropertyName.Contains(pRead.Name) And Not Me.DontUseListPropertyName.Contains(skey & "|" & pRead.Name) Then
                        Dim value As Object = pRead.GetValue(pf, Nothing)
                        ' A property whose value is Nothing produces no item.
                        If value IsNot Nothing Then
                            Dim sval As String = TypeToString(value)

                            Dim sDescription As String = pRead.Name & "=" & sval
                            L.Add(New clsEventItem With {.PluginKey = skey, .Title = pRead.Name, .ValueString = sval})
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' This overload asks the user before adding a snapshot when nothing has changed.
    ''' </summary>
    Public Function AddPropertiesFromSettingsManager(ByVal SnapshotList As ObjectModel.ObservableCollection(Of Snapshot), ByVal CurrentSelectedSnapshotIndex As Integer) As Boolean
        Return AddPropertiesFromSettingsManager(SnapshotList, CurrentSelectedSnapshotIndex, False)
    End Function
    ''' <summary>
    ''' Returns False only when nothing changed and the user declines. In every other case the
    ''' snapshot is inserted after the selected one, unless it ends up with no entries at all.
    ''' </summary>
    Public Function AddPropertiesFromSettingsManager(ByVal SnapshotList As ObjectModel.ObservableCollection(Of Snapshot), ByVal CurrentSelectedSnapshotIndex As Integer, ByVal SuppressWarningOnZeroItems As Boolean) As Boolean
        '####################################################
        'Parameter SuppressWarningOnZeroItems means if set true, this function will not ask if u want to add snapshot anyway.
        'This will be useful for collecting data which should not be blocked by above question.
        '####################################################

        Dim Successfully As Boolean = True
        ' Unlike the other two plugin methods, SystemPlugin is not added here, so its properties
        ' never go into a snapshot.
        Dim GlobalConfigPlugins As New Generic.List(Of IBase)
        For Each p As IBase In Application.cStatic.PluginList
            GlobalConfigPlugins.Add(p)
        Next
        If Application.cStatic.SettingsManager IsNot Nothing Then GlobalConfigPlugins.Add(Application.cStatic.SettingsManager)

        Dim SnapOnlyChanged As New Snapshot
        Dim SnapAllParameters As New Snapshot
        Dim SnapTitle As String = ""
        For Each pf As IBase In GlobalConfigPlugins
            Dim skey As String = pf.Title
            If String.IsNullOrEmpty(skey) Then
                skey = pf.Guid
            End If
            skey = skey.Replace("|", "")

            'Skip this PluginKey?
            If Not Me.DontUseListPluginKey.Contains(skey) Then
                For Each pRead As Reflection.PropertyInfo In pf.GetType.GetProperties
                    Try
                        ' Only properties that can be both read and written are captured, since
                        ' LoadPropertiesToSettingsManager writes entries back through the setter.
                        If pRead.CanRead And pRead.CanWrite And Not Me.DontUseListPropertyName.Contains(pRead.Name) And Not Me.DontUseListPropertyName.Contains(skey & "|" & pRead.Name) Then
                            Dim value As Object = pRead.GetValue(pf, Nothing)
                            If value IsNot Nothing Then
                                Dim sval As String = TypeToString(value)

                                ' Entry format that CurrentStateOfProperty and
                                ' LoadPropertiesToSettingsManager parse: key, "|", name, "=",
                                ' value.
                                Dim sDescription As String = skey & "|" & pRead.Name & "=" & sval
                                Dim SnapPropertyNameTranslated As String = pRead.Name
                                SnapPropertyNameTranslated = SnapshotToStringConverter.MyTranslation(pRead.Name)

                                'is property still in snapshot collection with the same value?
                                Dim ChangedOK As Boolean = True
                                ' With no snapshots yet, every property counts as changed.
                                If SnapshotList.Count > 0 Then
                                    Try
                                        ' Looks up the latest recorded value across all snapshots,
                                        ' not only the selected one. An empty result matches only
                                        ' an empty current value.
                                        Dim OldValue As String = Me.CurrentStateOfProperty(SnapshotList, skey, pRead.Name)
                                        If OldValue = sval Then
                                            'same value... skip it
                                            ChangedOK = False
                                        End If
                                    Catch ex As Exception
                                        ChangedOK = True
                                    End Try
                                End If

                                ' The title collects only changed values and uses the display form
                                ' of the name, so "MasterVolume" with value 5 adds "Master
                                ' Volume=5;".
                                If ChangedOK Then
                                    SnapTitle &= SnapPropertyNameTranslated & "=" & sval & ";"
                                    SnapOnlyChanged.PropList.Add(sDescription)
                                End If
                                ' Every captured entry is kept here as well, so the full set is
                                ' available when nothing changed and the user still wants a
                                ' snapshot.
                                SnapAllParameters.PropList.Add(sDescription)
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
        Next

        'Now check if any property is in snapshot at all
        If SnapOnlyChanged.PropList.Count = 0 Then
            ' When the warning is suppressed or answered Yes, the full parameter set becomes the
            ' snapshot and the title is set to a single quote character.
            If Not SuppressWarningOnZeroItems AndAlso System.Windows.MessageBox.Show("No items has changed, add snapshot anyway?", "Add snapshot", System.Windows.MessageBoxButton.YesNo) = System.Windows.MessageBoxResult.No Then
                'Don't add anything
                Successfully = False

                'Clear SnapAllParameters list
                SnapAllParameters.PropList.Clear()
            Else
                'Add all parameters
                SnapTitle = """"
            End If
        End If

        'Put together final list
        If SnapOnlyChanged.PropList.Count > 0 Then
            'only changed
            SnapAllParameters.PropList.Clear()
            For Each s As String In SnapOnlyChanged.PropList
                SnapAllParameters.PropList.Add(s)
            Next
        End If

        ' The list is empty when the user declined or when no plugin had a capturable property,
        ' and then nothing is inserted.
        If SnapAllParameters.PropList.Count > 0 Then
            'Now... just add it
            If SnapTitle.Length > 30 Then
                ' Caps the title at 30 characters: a 40-character title keeps its first 27
                ' characters and gains "...", giving 30.
                SnapTitle = SnapTitle.Substring(0, 27) & "..."
            End If
            SnapAllParameters.Title = MAINInterface.TB.String.modString.TrimEnd(SnapTitle, "; ", False)
            Try
                ' The index is the slot after the selected snapshot, capped at Count so that it
                ' appends past the end. With 3 items, selected index 4 inserts at 3, and -1 (no
                ' selection) inserts at 0. An index below -1 makes Insert throw, and the catch
                ' appends instead.
                SnapshotList.Insert(System.Math.Min(CurrentSelectedSnapshotIndex + 1, SnapshotList.Count - 1 + 1), SnapAllParameters)
            Catch ex As Exception
                'just add
                SnapshotList.Add(SnapAllParameters)
            End Try
        End If

        Return Successfully
    End Function
    ''' <summary>
    ''' Returns the value of the entry for the given key and name from the last snapshot that has
    ''' one, searching from the end of the list, or an empty string when there is none. Example: if
    ''' snapshot 0 holds "Audio|Volume=5" and snapshot 1 holds "Audio|Volume=7", the result is "7".
    ''' </summary>
    Public Function CurrentStateOfProperty(ByVal SnapshotList As ObjectModel.ObservableCollection(Of Snapshot),
                                           ByVal PluginKey As String, ByVal PropertyName As String) As String
        Dim Value As String = ""

        For I As Integer = SnapshotList.Count - 1 To 0 Step -1
            ' Checked before each older snapshot, so a match stops the search only after the whole
            ' current snapshot is scanned. A later entry in the same snapshot overrides an earlier
            ' one, and an empty recorded value does not stop the search.
            If Not String.IsNullOrEmpty(Value) Then Exit For

            Dim OldSnap As Snapshot = SnapshotList.Item(I)

            'iterate property list
            For Each p As String In OldSnap.PropList
                If Not String.IsNullOrEmpty(p) Then
                    If p.Contains("|") AndAlso p.Contains("=") Then
                        ' The key is the text before the first "|", and the value is everything
                        ' after the first "=" that follows it, so a value may itself contain "="
                        ' or "|".
                        Dim SPluginKey As String = p.Split("|")(0)
                        Dim SName As String = p.Substring(p.IndexOf("|") + "|".Length)

                        Dim SValue As String = SName.Substring(SName.IndexOf("=") + "=".Length)
                        SName = SName.Split("=")(0)

                        ' Key comparison here is exact and case-sensitive, unlike the relaxed
                        ' comparison in LoadPropertiesToSettingsManager.
                        If PluginKey = SPluginKey AndAlso SName = PropertyName Then
                            Value = SValue
                        End If
                    End If
                End If
            Next
        Next

        Return Value
    End Function
    ''' <summary>
    ''' Applies a snapshot's entries to the matching plugins by reflection. WaitingForEvent is set
    ''' True while a pause or message is active; otherwise only "#EVENT#" entries change it, and
    ''' with none it keeps the caller's value.
    ''' </summary>
    Public Sub LoadPropertiesToSettingsManager(ByVal Snapshot As Snapshot, ByRef WaitingForEvent As Boolean)
        Dim GlobalConfigPlugins As New Generic.List(Of IBase)
        GlobalConfigPlugins.Add(Application.cStatic.SystemPlugin)
        For Each p As IBase In Application.cStatic.PluginList
            GlobalConfigPlugins.Add(p)
        Next
        If Application.cStatic.SettingsManager IsNot Nothing Then GlobalConfigPlugins.Add(Application.cStatic.SettingsManager)

        ' Nothing is written while the system plugin reports a pause or an active message.
        If Not Application.cStatic.SystemPlugin.PauseActive And Not Application.cStatic.SystemPlugin.IsMessageActive Then
            'iterate all settings manager plugins
            For Each pf As IBase In GlobalConfigPlugins
                Dim skey As String = pf.Title
                If String.IsNullOrEmpty(skey) Then
                    skey = pf.Guid
                End If
                skey = skey.Replace("|", "")

                Dim SValue As String = ""
                Dim pWrite As Reflection.PropertyInfo = Nothing
                Dim oIs As Object
                Dim oToChange As Object = Nothing

                'Skip this PluginKey?
                If Not Me.DontUseListPluginKey.Contains(skey) Then
                    'iterate property list
                    For i As Integer = Snapshot.PropList.Count - 1 To 0 Step -1
                        ' The list is walked from last to first, so when a property appears twice,
                        ' the entry nearer the start is written last and stays.
                        Dim p As String = Snapshot.PropList.Item(i)
                        If Not String.IsNullOrEmpty(p) Then
                            If p.Contains("|") AndAlso p.Contains("=") Then
                                Dim SPluginKey As String = p.Split("|")(0)
                                ' Keys match ignoring case and spaces, so "Main Audio" matches
                                ' "mainaudio".
                                If skey.ToLower.Replace(" ", "") = SPluginKey.ToLower.Replace(" ", "") Then
                                    Dim SName As String = p.Substring(p.IndexOf("|") + "|".Length)

                                    'Check for Event Hook "#EVENT#"
                                    Dim SEvent As String = ""
                                    ' An entry such as "#EVENT#Volume=5" is split into SEvent
                                    ' "#EVENT#", which runs up to and including the second "#",
                                    ' and SName "Volume=5".
                                    If SName.StartsWith("#") Then
                                        'rotate last #;string#val1|val2 to val1|val2
                                        SEvent = SName.Substring(0, SName.IndexOf("#", 1) + "#".Length)
                                        SName = SName.Substring(SEvent.Length)
                                    End If

                                    If Not String.IsNullOrEmpty(SName) Then
                                        If SName.Contains("=") Then
                                            Try
                                                Dim FuncName As String = SName.Substring(0, SName.IndexOf("="))
                                                Dim FuncWert As String = SName.Substring(SName.IndexOf("=") + 1)
                                                FuncWert = FuncWert.Trim

                                                ' A name with no matching property leaves pWrite as
                                                ' Nothing, and the exception that follows skips the
                                                ' entry through the outer catch.
                                                pWrite = pf.GetType().GetProperty(FuncName)
                                                oIs = pWrite.GetValue(pf, Nothing)
                                                SValue = TypeToString(oIs)
                                                SValue = SValue.Trim

                                                ' StringToType receives the current value together
                                                ' with the text, and its result is written only for
                                                ' non-event entries.
                                                oToChange = StringToType(FuncWert, oIs)

                                                ' An event entry never writes. It only reports
                                                ' whether the current value still differs from the
                                                ' expected one, compared as trimmed strings, and the
                                                ' last event entry processed sets the final flag.
                                                If SEvent = "#EVENT#" Then
                                                    If ((FuncWert <> SValue)) Then
                                                        WaitingForEvent = True
                                                    Else
                                                        WaitingForEvent = False
                                                    End If
                                                Else
                                                    Try
                                                        ' A failing setter is ignored, and the remaining
                                                        ' entries are still applied.
                                                        pWrite.SetValue(pf, oToChange, Nothing)
                                                    Catch ex As Exception

                                                    End Try
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Else
            'Pause active... not set parameters
            WaitingForEvent = True
        End If

    End Sub

    Public Sub New()
        ' Both files sit beside the executing assembly, with names built from AppPath plus a fixed
        ' file name.
        fiDontUsePluginKey = New System.IO.FileInfo(MAINInterface.TB.SystemMain.modSystem.AppPath(System.Reflection.Assembly.GetExecutingAssembly()) & "Wizard_avoid_plugins.cfg")
        fiDontUsePropertyName = New System.IO.FileInfo(MAINInterface.TB.SystemMain.modSystem.AppPath(System.Reflection.Assembly.GetExecutingAssembly()) & "Wizard_avoid_properties.cfg")
        ' A missing file is created with defaults, one entry per line. A write failure is ignored,
        ' and the list for that file then stays empty.
        If Not fiDontUsePluginKey.Exists Then
            Try

                Dim sConfig As String = "clsMainConnector" & ";"
                My.Computer.FileSystem.WriteAllText(fiDontUsePluginKey.FullName, sConfig.Replace(";", vbNewLine), False)
            Catch ex As Exception

            End Try
            ' Refresh is needed because FileInfo caches Exists, and the read below depends on it.
            fiDontUsePluginKey.Refresh()
        End If
        If Not fiDontUsePropertyName.Exists Then
            Try

                ' The default property list hides descriptive members such as Guid and Title on
                ' every plugin.
                Dim sConfig As String = "ImageInfo" & ";"
                sConfig &= "ClassDescription" & ";"
                sConfig &= "DataBaseFolder" & ";"
                sConfig &= "Guid" & ";"
                sConfig &= "Title" & ";"
                sConfig &= "ClassName" & ";"
                sConfig &= "Icon64x64" & ";"
                sConfig &= "VendorInfo" & ";"
                My.Computer.FileSystem.WriteAllText(fiDontUsePropertyName.FullName, sConfig.Replace(";", vbNewLine), False)
            Catch ex As Exception

            End Try
            fiDontUsePropertyName.Refresh()
        End If

        Me.DontUseListPluginKey.Clear()
        Me.DontUseListPropertyName.Clear()
        If fiDontUsePluginKey.Exists Then
            ' Line endings are turned into CR before splitting, so files with CRLF, LF or CR lines
            ' parse alike. The empty pieces that CRLF leaves are dropped by the checks below.
            Dim s As String() = My.Computer.FileSystem.ReadAllText(fiDontUsePluginKey.FullName).Replace(vbLf, vbCr).Split(vbCr)
            For Each sm As String In s
                sm = sm.Trim
                ' Text from "=" onward is ignored, so a line such as "Name=anything" still yields
                ' "Name".
                If sm.Contains("=") Then
                    sm = sm.Substring(0, sm.IndexOf("="))
                End If
                ' Entries of one character or fewer, and repeats, are skipped.
                If Not String.IsNullOrEmpty(sm) AndAlso sm.Length > 1 AndAlso Not Me.DontUseListPluginKey.Contains(sm) Then
                    Me.DontUseListPluginKey.Add(sm)
                End If
            Next
        End If
        If fiDontUsePropertyName.Exists Then
            Dim s As String() = My.Computer.FileSystem.ReadAllText(fiDontUsePropertyName.FullName).Replace(vbLf, vbCr).Split(vbCr)
            For Each sm As String In s
                sm = sm.Trim
                If sm.Contains("=") Then
                    sm = sm.Substring(0, sm.IndexOf("="))
                End If
                If Not String.IsNullOrEmpty(sm) AndAlso sm.Length > 1 AndAlso Not Me.DontUseListPropertyName.Contains(sm) Then
                    Me.DontUseListPropertyName.Add(sm)
                End If
            Next
        End If
    End Sub
End Class
