' Manages plugin assemblies in a plugin folder and the plugins built from them. A scan of the
' folder and its direct subfolders loads assemblies and creates each public type that implements
' the input, DSP or output interface once, to read its descriptive data. Each such type is listed
' as available; a file that throws is listed as an error. Operating plugins are then started from
' an available entry by class name, through either the file loader or clsInitPlugins, and kept in
' a locked list. Their SendMessage events are passed to the host and to each operating plugin.
' Their PropertyChanged events are traced back through the call stack to a setter name and
' reported as SetPluginValue.
Imports System.IO

Imports MAINInterface.TB.Projects.PluginManager

Imports JalteRio.TB.Controls
Imports JalteRio.TB.FileSystem
Imports JalteRio.TB.SystemMain

''' <summary>
''' Owns the available, error and operating lists, the plugin selector form and the stack-reading
''' logger; Dispose stops and disposes the operating plugins.
''' </summary>
Public Class clsPiaPlugins
    Implements IDisposable

    ''' <summary>
    ''' Files whose scan threw, keyed by file name, so each file has at most one error entry.
    ''' </summary>
    Private _LErrorPluginInfos As New Collections.Generic.SortedList(Of String, PluginInfoStructure)
    ''' <summary>
    ''' Scanned plugins are keyed by type full name, "_" and a per-folder index, and entries from
    ''' clsInitPlugins by a tick-and-random key; SortedList.Add throws on a duplicate key.
    ''' </summary>
    Private _LAvailablePluginInfos As New Collections.Generic.SortedList(Of String, PluginInfoStructure)
    ''' <summary>
    ''' Running plugins; adding, removing and clearing are done under ListSyncerOperating.
    ''' </summary>
    Private _LOperatingPluginInfos As Collections.Generic.List(Of PluginInfoStructure)
    Private _cLog As MAINInterface.TB.SystemMain.clsLog
    Private fPlugins As frmPluginSelector
    Public Event SetPluginValue(ByVal ClassGuid As String, ByVal ClassName As String, ByVal PropName As String)
    ''' <summary>
    ''' cancel is ByRef so a handler can set it to True and stop AddNewOperatingPlugin before any
    ''' instance is created.
    ''' </summary>
    Public Event OperatingPluginLoading(ByVal PluginInfo As PluginInfoStructure, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByRef cancel As Boolean)
    ''' <summary>
    ''' Also raised with an empty PluginInfo and a total of -1 after a removal or a directory
    ''' refresh, so handlers must accept that form.
    ''' </summary>
    Public Event OperatingPluginLoaded(ByVal PluginInfo As PluginInfoStructure, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByVal Active As Boolean)
    Public Event AvailablePluginLoaded(ByVal PluginInfo As PluginInfoStructure, ByVal Active As Boolean)
    Public Event AvailablePluginsLoaded()
    ''' <summary>
    ''' Result is ByRef so the host and the plugins can answer a message.
    ''' </summary>
    Public Event ReceivingMessage(ByVal sender As Object, ByVal Command As String, ByVal Param1 As Object, ByVal Param2 As Object, ByRef Result As Object)
    Private WithEvents cInitPlugins As clsInitPlugins
    Dim fMessageBox As New frmMessageBox
    ''' <summary>
    ''' File names and type full names read from _NotLoadPluginList.txt; matching files or types are
    ''' skipped by the scan. Entries are added on each refresh and never removed here.
    ''' </summary>
    Dim LNotLoadPlugins As New List(Of String)
    ''' <summary>
    ''' -1 turns the stack depth limit off; a positive MaxStackDepth from application.ini replaces
    ''' it.
    ''' </summary>
    Dim MaxStackDepthAllowed As Integer = -1
    ''' <summary>
    ''' Property-change tracing is suppressed until this moment; after an overflow it is set three
    ''' seconds ahead.
    ''' </summary>
    Dim _LastOverFlowError As Date = DateTime.Now

    ''' <summary>
    ''' Stack index at which the last setter frame was found.
    ''' </summary>
    Dim _LastPropertyChangedIndexe As Integer
    Private ListSyncerAvailable As New Object
    Private ListSyncerOperating As New Object
    Dim cPropCache As New clsPropCache

    ''' <summary>
    ''' Plugin Guid to class name, filled by Prop_PropertyChanged so later "guid:property"
    ''' notifications can skip the stack walk.
    ''' </summary>
    Dim dicGuidClassname As New Dictionary(Of String, String)

    ''' <summary>
    ''' Read from application.ini; when True, "guid:property" notifications use the cached class
    ''' name instead of walking the stack.
    ''' </summary>
    Dim UseAdvancedEventCall As Boolean = True

    Public Sub ShowPluginInfo(ByVal PluginInfo As PluginInfoStructure)
        ' The selector list is rebuilt from the current available plugins before the chosen one is
        ' shown.
        fPlugins.ListPlugins(New List(Of PluginInfoStructure)(LAvailablePluginInfos.Values))
        fPlugins.ShowPlugInInfo(PluginInfo)
        fPlugins.Show()
    End Sub

    Public Property LAvailablePluginInfos As Collections.Generic.SortedList(Of String, PluginInfoStructure)
        Get
            Return _LAvailablePluginInfos
        End Get
        Set(ByVal value As Collections.Generic.SortedList(Of String, PluginInfoStructure))
            _LAvailablePluginInfos = value
        End Set
    End Property

    Public Property LErrorPluginInfos As Collections.Generic.SortedList(Of String, PluginInfoStructure)
        Get
            Return _LErrorPluginInfos
        End Get
        Set(ByVal value As Collections.Generic.SortedList(Of String, PluginInfoStructure))
            _LErrorPluginInfos = value
        End Set
    End Property

    Public Property LOperatingPluginInfos As Collections.Generic.List(Of PluginInfoStructure)
        Get
            Dim v As Collections.Generic.List(Of PluginInfoStructure) = Nothing

            SyncLock ListSyncerOperating
                ' Returns the live list, not a copy; the lock only guards reading and swapping the
                ' reference.
                v = _LOperatingPluginInfos
            End SyncLock

            Return v
        End Get
        Set(ByVal value As Collections.Generic.List(Of PluginInfoStructure))
            SyncLock ListSyncerOperating
                _LOperatingPluginInfos = value
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property AvailablePluginCount As Integer
        Get
            If _LAvailablePluginInfos Is Nothing Then Return 0
            Return _LAvailablePluginInfos.Count
        End Get
    End Property

    Public ReadOnly Property OperatingPluginCount As Integer
        Get
            If _LOperatingPluginInfos Is Nothing Then Return 0
            Return _LOperatingPluginInfos.Count
        End Get
    End Property

    ''' <summary>
    ''' Add a plugin by its type
    ''' </summary>
    ''' <param name="PluginClassType"></param>
    ''' <param name="TotalPluginCount"></param>
    ''' <remarks></remarks>
    Public Sub AddNewOperatingPlugin(ByVal PluginClassType As Type, ByVal TotalPluginCount As Integer)
        ' Type.ToString gives the namespace-qualified name, so the match compares full class
        ' names; a Nothing Guid makes a new one be generated later.
        AddNewOperatingPlugin(PluginClassType.ToString, Nothing, True, TotalPluginCount)
    End Sub

    ''' <summary>
    ''' Add a plugin by its classname and Guid
    ''' </summary>
    ''' <param name="PluginClassName"></param>
    ''' <param name="Guid"></param>
    ''' <param name="TotalPluginCount"></param>
    ''' <remarks></remarks>
    Public Sub AddNewOperatingPlugin(ByVal PluginClassName As String,
                                     ByVal Guid As String,
                                     ByVal UseAsync As Boolean,
                                     ByVal TotalPluginCount As Integer)

        ' Packing the values into one object lets the same worker serve as a
        ' ParameterizedThreadStart.
        Dim Args As New AsyncArgs
        Args.PluginClassName = PluginClassName
        Args.Guid = Guid
        Args.TotalPluginCount = TotalPluginCount

        UseAsync = False '//async loading seems to break down

        If UseAsync Then
            Dim tsa As New System.Threading.ParameterizedThreadStart(AddressOf AddNewOperatingPlugin_Asnc)
            Dim t As New System.Threading.Thread(tsa)
            t.Start(Args)
        Else
            ' Runs on the caller's thread, so the plugin is already in the operating list when
            ' this call returns.
            AddNewOperatingPlugin_Asnc(Args)
        End If
    End Sub

    ''' <summary>
    ''' Starts an operating copy of the first available plugin whose class name matches; nothing
    ''' happens when none matches.
    ''' </summary>
    Public Sub AddNewOperatingPlugin_Asnc(ByVal Args As Object)
        Dim AddArgs As AsyncArgs = CType(Args, AsyncArgs)
        Dim PluginClassName As String = AddArgs.PluginClassName
        Dim Guid As String = AddArgs.Guid
        Dim TotalPluginCount As Integer = AddArgs.TotalPluginCount

        ' Emptying the Guid-to-class-name cache makes Prop_PropertyChanged walk the stack again
        ' for each plugin after one is added.
        dicGuidClassname.Clear()

        For Each PluginIno As PluginInfoStructure In _LAvailablePluginInfos.Values
            If String.IsNullOrEmpty(PluginIno.ClassName) = False Then
                Dim Cn As String = PluginIno.ClassName
                ' A requested name without a dot is compared with the stored name's last segment:
                ' "Echo" matches a stored "Fx.Audio.Echo", while "Fx.Audio.Echo" must equal the
                ' full stored name.
                If PluginClassName.Contains(".") = False Then Cn = Cn.Substring(Cn.LastIndexOf(".") + 1)

                If Cn = PluginClassName Then
                    Dim _nPi As PluginInfoStructure
                    _nPi = New PluginInfoStructure

                    ' GetClonedInfos clears Plugin, so the available entry's instance reference is
                    ' copied back; for entries from the folder scan it is Nothing.
                    _nPi = PluginIno.GetClonedInfos
                    _nPi.Plugin = PluginIno.Plugin

                    AddNewOperatingPlugin(_nPi, Guid, TotalPluginCount)

                    ' Only the first matching entry is started.
                    Exit Sub
                End If
            End If
        Next
    End Sub

    Private Class AsyncArgs
        Inherits EventArgs
        Public PluginClassName As String
        Public Guid As String
        Public TotalPluginCount As Integer
    End Class

    ''' <summary>
    ''' Loads the assembly from its path and creates TypeName through its public constructor,
    ''' case-sensitively; Assembly.CreateInstance returns Nothing when the type is not found.
    ''' </summary>
    Public Shadows Function LoadPlugin(FilePath$, TypeName$) As Object
        Dim Obj As Object
        Dim Ass As System.Reflection.Assembly

        ''–> check assembly and type
        Ass = Reflection.Assembly.LoadFile(FilePath)

        ''–> try to load the assembly
        Obj = Ass.CreateInstance(TypeName, False, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance, Nothing, Nothing, Globalization.CultureInfo.InvariantCulture, Nothing)

        ''–> check loading status..
        Return Obj
    End Function

    ''' <summary>
    ''' A plugin's reference to another plugin's assembly resolves to that file in the plugin folder,
    ''' loaded as LoadPlugin loads it (the one already loaded from there), so objects handed between
    ''' plugins keep their types.
    ''' </summary>
    Private Function PluginAssemblyResolve(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
        Dim Name As String = New Reflection.AssemblyName(args.Name).Name
        For Each Ext As String In {".dll", ".exe"}
            ' Only the root of the plugin directory is searched; returning Nothing lets the normal
            ' resolve failure go on.
            Dim Fi As New FileInfo(Path.Combine(PluginDirectory.FullName, Name & Ext))
            If Fi.Exists Then Return Reflection.Assembly.LoadFile(Fi.FullName)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Add the new operating plugin by its plugin info set
    ''' </summary>
    ''' <param name="PluginInfo"></param>
    ''' <param name="TotalPluginCount"></param>
    ''' <remarks></remarks>
    Public Sub AddNewOperatingPlugin(ByRef PluginInfo As PluginInfoStructure,
                                     ByVal Guid As String,
                                     ByVal TotalPluginCount As Integer)


        ' Scans the folder on first use so an operating plugin can be added before any explicit
        ' refresh.
        If LAvailablePluginInfos.Count = 0 Then RefreshPluginInfosFromDirectory()

        Dim TimeStartLoad As Date = Now
        Dim cancel As Boolean = False
        ' A non-positive total falls back to the current operating count: with 3 running and 0
        ' passed, 3 is reported.
        If TotalPluginCount <= 0 Then TotalPluginCount = LOperatingPluginInfos.Count
        ' The count passed here is taken before the new plugin is added.
        RaiseEvent OperatingPluginLoading(PluginInfo, LOperatingPluginInfos.Count, TotalPluginCount, cancel)
        If cancel Then Exit Sub
        Dim IBase As IBase = Nothing

        ''–> use a wrapping try/catch/finally block to
        ''   recover assemblies/type instances loaded when an
        ''   error occured
        RefreshPiaPluginHandlers(PluginInfo, False)
        ' Without a file, clsInitPlugins creates the plugin and receives the Guid; with one, the
        ' class is created from that file and the Guid is assigned below.
        If PluginInfo.File Is Nothing Then
            IBase = cInitPlugins.AddNewOperatingPlugin(PluginInfo, Guid)
        Else
            ' CType throws when the created object does not implement IBase; a Nothing result from
            ' LoadPlugin means no plugin is added and no event is raised.
            IBase = CType(LoadPlugin(PluginInfo.File.FullName, PluginInfo.ClassName), IBase)
        End If

        If IBase IsNot Nothing Then
            ' Format "B" gives the Guid in braces, e.g. {…-…}.
            If String.IsNullOrEmpty(Guid) Then Guid = System.Guid.NewGuid().ToString("B")
            IBase.Guid = Guid

            ' Measured from before the OperatingPluginLoading event, so handler time is included.
            PluginInfo.TimeToLoadMs = Now.Subtract(TimeStartLoad).TotalMilliseconds
            ' ReadInfos overwrites class name, file, version and the other fields from the live
            ' instance.
            ReadInfos(PluginInfo, IBase)

            PluginInfo.Plugin = IBase
            SyncLock ListSyncerOperating
                _LOperatingPluginInfos.Add(PluginInfo)
            End SyncLock

            RaiseEvent OperatingPluginLoaded(PluginInfo, LOperatingPluginInfos.Count, TotalPluginCount, True)
        End If
        ' Attaches the handlers once an instance is held, so its events reach this manager.
        RefreshPiaPluginHandlers(PluginInfo, True)
    End Sub
    ''' <summary>
    ''' PluginInfo is ByRef because the structure is a value type; On Error Resume Next lets each
    ''' later field still be read when one getter throws, leaving the failed field unchanged.
    ''' </summary>
    Private Sub ReadInfos(ByRef PluginInfo As PluginInfoStructure, ByVal Plugin As IBase)
        On Error Resume Next
        PluginInfo.AboutInfo = Plugin.VendorInfo
        ' Active takes the plugin's Connect value.
        PluginInfo.Active = Plugin.Connect
        PluginInfo.ClassName = Plugin.ClassName
        PluginInfo.Description = Plugin.ClassDescription
        PluginInfo.Icon48x48 = Plugin.Icon64x64
        ' The assembly's CodeBase is a file URI; Uri.LocalPath turns it into a local path for
        ' FileInfo and the version lookup.
        PluginInfo.File = New IO.FileInfo(New Uri(Reflection.Assembly.GetAssembly(Plugin.GetType).CodeBase).LocalPath)
        PluginInfo.Version = System.Diagnostics.FileVersionInfo.GetVersionInfo(PluginInfo.File.FullName).FileVersion
    End Sub

    ''' <summary>
    ''' Detaches, stops, disconnects and disposes the first operating plugin with this Guid.
    ''' </summary>
    Public Sub RemoveOperatingPlugin(ByVal PluginGuid As String)
        SyncLock ListSyncerOperating
            For Each Op As PluginInfoStructure In _LOperatingPluginInfos
                If Op.Plugin Is Nothing = False AndAlso Op.Plugin.Guid = PluginGuid Then

                    RefreshPiaPluginHandlers(Op, False)
                    ' Removing inside For Each is only workable because the loop exits right
                    ' after; the List enumerator would throw on its next step.
                    _LOperatingPluginInfos.Remove(Op)
                    ' Op is a copy of the structure, so clearing Op.Plugin only affects the local
                    ' copy.
                    If Op.Plugin IsNot Nothing Then
                        Op.Plugin.Run = False
                        Op.Plugin.Connect = False
                        Op.Plugin.Dispose()
                        Op.Plugin = Nothing
                    End If
                    Exit For
                End If
            Next
        End SyncLock
        ' Raised even when no plugin matched the Guid.
        RaiseEvent OperatingPluginLoaded(Nothing, _LOperatingPluginInfos.Count, -1, False)
    End Sub

    ''' <summary>
    ''' Rebuilds the available and error lists from disk; operating plugins stay, but their handlers
    ''' are detached during the scan and attached again at the end.
    ''' </summary>
    Public Sub RefreshPluginInfosFromDirectory()
        RefreshPiaPluginHandlers(False)
        SyncLock ListSyncerAvailable
            _LAvailablePluginInfos.Clear()
            _LErrorPluginInfos.Clear()
        End SyncLock

        RaiseEvent OperatingPluginLoaded(Nothing, _LOperatingPluginInfos.Count, -1, True)

        ' The exclusion list lives in the plugin directory root and is written from an embedded
        ' resource when missing; a write failure is ignored and the list is then just not read.
        Dim LNotLoadPluginsFileInfo As New IO.FileInfo(System.IO.Path.Combine(PluginDirectory.FullName, "_NotLoadPluginList.txt"))
        If LNotLoadPluginsFileInfo.Exists = False Then
            Try
                My.Computer.FileSystem.WriteAllText(LNotLoadPluginsFileInfo.FullName, My.Resources.NotLoadPluginList, False, System.Text.Encoding.UTF8)
                ' FileInfo caches Exists, so Refresh is needed before the check below sees the new
                ' file.
                LNotLoadPluginsFileInfo.Refresh()
            Catch ex As Exception

            End Try
        End If

        If LNotLoadPluginsFileInfo.Exists Then
            Dim LNotLoadPluginsAll As String = My.Computer.FileSystem.ReadAllText(LNotLoadPluginsFileInfo.FullName, System.Text.Encoding.UTF8)
            For Each LNotLoadPlugin As String In LNotLoadPluginsAll.Split(vbCrLf)
                If String.IsNullOrEmpty(LNotLoadPlugin) = False Then
                    ' Trim strips spaces and leftover line-break characters from each entry.
                    LNotLoadPlugins.Add(LNotLoadPlugin.Trim)
                End If
            Next
        End If

        ' Root folder first, then each direct subfolder except those whose names start with "rem "
        ' in any case; "Rem Old" is skipped and deeper folders are never scanned.
        LoadAllPluginsInThisFolder(PluginDirectory)

        For Each FolderInfo As DirectoryInfo In PluginDirectory.GetDirectories
            If FolderInfo.Name.ToLower.StartsWith("rem ") = False Then
                LoadAllPluginsInThisFolder(FolderInfo)
            End If
        Next


        RefreshPiaPluginHandlers(True)
        RaiseEvent AvailablePluginsLoaded()
    End Sub
    ''' <summary>
    ''' Loaded assemblies by simple name; the first one seen for a name is kept.
    ''' </summary>
    Dim DicAss As New Dictionary(Of String, System.Reflection.Assembly)
    Private Sub LoadAllPluginsInThisFolder(ByVal di As System.IO.DirectoryInfo)
        Dim Plugin As IBase = Nothing
        Dim RH As System.Runtime.Remoting.ObjectHandle
        Dim Pluginstuctorer As PluginInfoStructure
        Pluginstuctorer = New PluginInfoStructure
        Dim Pia As Reflection.Assembly
        ' Classorder restarts at 0 for each folder, so the same type full name at the same index
        ' in two folders gives a duplicate key; Add then throws and the outer Catch lists that
        ' file as an error.
        Dim Classorder As Integer = 0

        Dim TimeStart As Date = Now
        Dim PiaType As PluginTypeEnum

        For Each PiaFile As FileInfo In di.GetFiles("*.*")
            Try
                ' Only file names containing a hyphen are examined, of any extension:
                ' "Audio-Echo.dll" is, "Helper.dll" is not; a hyphenated file that is not an
                ' assembly throws in LoadFrom and becomes an error entry.
                If PiaFile.Name.Contains("-") Then
                    If LNotLoadPlugins.Contains(PiaFile.Name) Then
                    Else
                        Pia = Reflection.Assembly.LoadFrom(PiaFile.FullName)

                        If Pia IsNot Nothing Then

                            If DicAss.ContainsKey(Pia.GetName.Name) = False Then
                                DicAss.Add(Pia.GetName.Name, Pia)
                            End If

                            ' GetTypes throws when a type cannot be loaded, which sends the whole
                            ' file to the error list.
                            For Each Type As Type In Pia.GetTypes
                                If Type.IsPublic Then
                                    ' Interfaces are compared by simple name only, and a type
                                    ' matching two of them gives one entry per matching interface.
                                    For Each [Interface] As Type In Type.GetInterfaces
                                        '//New syntax

                                        PiaType = PluginTypeEnum.None
                                        If [Interface].Name = GetType(IInput).Name Then PiaType = PluginTypeEnum.Input
                                        If [Interface].Name = GetType(IDsp).Name Then PiaType = PluginTypeEnum.Dsp
                                        If [Interface].Name = GetType(IOut).Name Then PiaType = PluginTypeEnum.Output

                                        ''–> apply pluginInterface-name (since 22.04.2008)
                                        If PiaType <> PluginTypeEnum.None Then
                                            TimeStart = Now
                                            ' Only a type whose instance was created here is listed.
                                            Dim InfoRead As Boolean = False
                                            Try
                                                If LNotLoadPlugins.Contains(Type.FullName) = False Then
                                                    ' Unwrap returns the created object; a type that is
                                                    ' not IBase makes CType throw, InfoRead stays False
                                                    ' and nothing is listed for it.
                                                    RH = Activator.CreateInstanceFrom(Type.Assembly.CodeBase, Type.FullName)
                                                    Plugin = CType(RH.Unwrap, IBase)
                                                    Pluginstuctorer = New PluginInfoStructure
                                                    ' Set as soon as the instance exists, so a later
                                                    ' throwing getter still lists the partly filled
                                                    ' entry; without AsseblyFullName its key starts with
                                                    ' "_".
                                                    InfoRead = True
                                                    Pluginstuctorer.PlugInType = PiaType
                                                    Pluginstuctorer.File = PiaFile '(Optional) parameter
                                                    Pluginstuctorer.Active = True   '(Optional) parameter
                                                    Pluginstuctorer.Icon48x48 = Plugin.Icon64x64
                                                    Pluginstuctorer.ClassName = Plugin.ClassName
                                                    Pluginstuctorer.Description = Plugin.ClassDescription
                                                    Pluginstuctorer.OrderIndex = Classorder
                                                    Pluginstuctorer.AboutInfo = Plugin.VendorInfo
                                                    Pluginstuctorer.AsseblyFullName = Type.FullName
                                                    Pluginstuctorer.AssemblyCodeBase = Type.Assembly.CodeBase

                                                    Dim Ass As String = Type.AssemblyQualifiedName

                                                    Ass = Ass.Substring(Ass.IndexOf("Version=") + "Version=".Length)
                                                    Ass = Ass.Substring(0, Ass.IndexOf(", "))

                                                    Pluginstuctorer.Version = Ass

                                                    Pluginstuctorer.TimeToLoadMs = Now.Subtract(TimeStart).TotalMilliseconds

                                                    TimeStart = Now
                                                    ' The instance only serves to read its data; the
                                                    ' time its disposal takes is stored as
                                                    ' TimeToUnLoadMs.
                                                    Plugin.Dispose()
                                                    Plugin = Nothing
                                                    Pluginstuctorer.TimeToUnLoadMs = Now.Subtract(TimeStart).TotalMilliseconds
                                                End If

                                            Catch ex As Exception
                                                If Plugin IsNot Nothing Then
                                                    ' Marks the instance's own title and description;
                                                    ' values already copied into the entry stay
                                                    ' unchanged.
                                                    Plugin.Title = "#ERR. " & Plugin.Title
                                                    Plugin.ClassDescription = "ERR." & ex.Message & " " & Plugin.ClassDescription
                                                End If
                                            End Try
                                            System.Threading.Thread.Sleep(10)
                                            If InfoRead Then
                                            _LAvailablePluginInfos.Add(Pluginstuctorer.AsseblyFullName & "_" & Classorder.ToString, Pluginstuctorer)
                                            Try
                                                ' Handler exceptions are swallowed so a failing
                                                ' subscriber cannot move the file into the error
                                                ' list.
                                                RaiseEvent AvailablePluginLoaded(Pluginstuctorer, False)
                                            Catch ex As Exception

                                            End Try

                                            ' The index only advances for listed entries, so keys
                                            ' within a folder stay consecutive.
                                            Classorder += 1
                                            End If

                                        End If

                                    Next

                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure for the file yields an inactive entry with no type and, when
                ' obtainable, the icon associated with the file; entries already listed from that
                ' file remain available.
                Pluginstuctorer = New PluginInfoStructure
                Pluginstuctorer.PlugInType = PluginTypeEnum.None
                Pluginstuctorer.File = PiaFile '(Optional) parameter
                Pluginstuctorer.Active = False   '(Optional) parameter
                Try
                    Pluginstuctorer.Icon48x48 = modFileSystem.ImageFromAssociatedFile(PiaFile)
                Catch ex2 As Exception

                End Try
                ' Only the first error per file name is kept.
                If _LErrorPluginInfos.ContainsKey(PiaFile.Name) = False Then
                    _LErrorPluginInfos.Add(PiaFile.Name, Pluginstuctorer)
                End If

            End Try
        Next

    End Sub


    Private Sub RefreshPiaPluginHandlers(ByVal PluginInfo As PluginInfoStructure, ByVal Add As Boolean)
        ' Entries without an instance have no events to attach.
        If PluginInfo.Plugin Is Nothing Then Exit Sub
        RefreshPiaPluginHandlers(PluginInfo.Plugin, Add)
    End Sub
    ''' <summary>
    ''' Removing a handler that is not attached has no effect, but adding twice would deliver each
    ''' event twice; callers detach before they attach.
    ''' </summary>
    Private Sub RefreshPiaPluginHandlers(ByVal IPlugin As IBase, ByVal Add As Boolean)
        If IPlugin Is Nothing Then Exit Sub
        If Add Then
            AddHandler IPlugin.PropertyChanged, AddressOf Prop_PropertyChanged
            AddHandler IPlugin.SendMessage, AddressOf Prop_SendMessage
        Else
            RemoveHandler IPlugin.PropertyChanged, AddressOf Prop_PropertyChanged
            RemoveHandler IPlugin.SendMessage, AddressOf Prop_SendMessage
        End If
    End Sub

    Private Sub RefreshPiaPluginHandlers(ByVal Add As Boolean)
        For Each PluginInfo As PluginInfoStructure In _LOperatingPluginInfos
            RefreshPiaPluginHandlers(PluginInfo, Add)
        Next
    End Sub

    ''' <summary>
    ''' The host sees the message first, then each operating plugin with an instance, the sender
    ''' included; Result is passed ByRef along, so later receivers see and can replace earlier
    ''' answers.
    ''' </summary>
    Private Sub Prop_SendMessage(ByVal sender As Object, ByVal Command As String, ByVal Param1 As Object, ByVal Param2 As Object, ByRef Result As Object)
        RaiseEvent ReceivingMessage(sender, Command, Param1, Param2, Result)

        For n As Integer = 0 To LOperatingPluginInfos.Count - 1
            Dim Plugin As PluginInfoStructure
            Plugin = LOperatingPluginInfos(n)
            If Plugin.Plugin IsNot Nothing Then
                Plugin.Plugin.ReceivingMessage(sender, Command, Param1, Param2, Result)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The main Handler for all plugins
    ''' </summary>
    ''' <param name="ClassGuid"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Private Sub Prop_PropertyChanged(ByVal ClassGuid As String)
        Dim Guid As String = ClassGuid
        Dim Detect As String = String.Empty
        Dim FinalKeywordFound As String = ""
        Dim ClassName As String = ""
        Dim CKhit As Integer
        Dim Tickle As String = String.Empty
        Dim PropKey As String = ":set_"
        Dim SF As StackTrace = Nothing
        ' True only while the cooldown set after an overflow runs; the initial value Now makes it
        ' False.
        Dim OverFlowError As Boolean = DateTime.Now.Subtract(_LastOverFlowError).TotalSeconds < 0

        If UseAdvancedEventCall Then

            If ClassGuid IsNot Nothing AndAlso ClassGuid.Contains(":") Then
                ' "{guid}:Gain" gives "Gain" here and "{guid}" below; any third part is dropped.
                FinalKeywordFound = ClassGuid.Split(":")(1)

                ClassGuid = ClassGuid.Split(":")(0)

                If dicGuidClassname.ContainsKey(ClassGuid) Then
                    ClassName = dicGuidClassname(ClassGuid)
                    ' An empty cached name is dropped so the next call walks the stack and stores
                    ' a name again.
                    If String.IsNullOrEmpty(ClassName) Then dicGuidClassname.Remove(ClassGuid)
                End If
            End If
        Else

            If ClassGuid.Contains(":") Then
                ' In this mode the property part is discarded and the stack is always walked.
                ClassGuid = ClassGuid.Split(":")(0)
            End If
        End If

        If String.IsNullOrEmpty(FinalKeywordFound) = False And String.IsNullOrEmpty(ClassName) = False Then

            RaiseEvent SetPluginValue(ClassGuid, ClassName, FinalKeywordFound)

        Else
            CKhit = 1
            ' The logger fills SF and returns a frame count; two are subtracted for the frames of
            ' this handling itself.
            Dim MaxDepth As Integer = _cLog.GetCalligMethodeCount(SF) - 2

            ' The depth limit applies only when configured positive; the cooldown aborts tracing
            ' regardless of depth.
            If (MaxStackDepthAllowed > 0 AndAlso MaxDepth > MaxStackDepthAllowed) Or OverFlowError Then
                Dim ErrOutput As String = "#Error [201]: Overflow procedure generated with a stackcount of: " & MaxDepth & "! Stopping execution manually now to avoid application crash. Application restart could be nessecary to proceed."
                ' Only a call over the limit restarts the three-second cooldown and reports
                ' "#Error" to the host; a call during the cooldown below the limit is only written
                ' to Debug.
                If MaxDepth > MaxStackDepthAllowed Then
                    _LastOverFlowError = DateTime.Now.Add(TimeSpan.FromSeconds(3))
                    RaiseEvent ReceivingMessage(Me, "#Error", ErrOutput, Nothing, Nothing)
                End If
                Debug.WriteLine(ErrOutput)

                Exit Sub
            End If

            ' Caps the walk at ten frames; with a reported depth of 4 only frames 1 to 4 are read.
            MaxDepth = Math.Min(10, MaxDepth)


            ' Detect starts empty, so the first pass only reads frame 1; each later pass checks
            ' the previous frame and stops at a setter frame outside MAINInterface or at this
            ' handler's own frame. Tickle keeps the last setter frame seen as a fallback.
            Do While CKhit <= MaxDepth
                Try
                    ' Exceptions from frame lookups are swallowed, so an index past the stack just
                    ' moves on.
                    If CheckProperty(Detect, PropKey) Then
                        _LastPropertyChangedIndexe = CKhit
                        Exit Do
                    Else
                        Detect = _cLog.GetCallingMethodeString(CKhit, SF)
                        If Detect.Contains(PropKey) Then

                            Tickle = Detect
                        End If
                    End If
                Catch ex As Exception
                End Try

                CKhit += 1
            Loop


            ' The last setter frame is used when the frame where the walk ended does not contain
            ' the key.
            If Detect.Contains(PropKey) = False And Tickle.Contains(PropKey) Then
                Detect = Tickle
            End If

            FinalKeywordFound = Detect
            If FinalKeywordFound.Contains(PropKey) Then
                Detect.Substring(Detect.LastIndexOf(":") + 1)
                ' Traced: "Fx.Echo:set_Gain" gives property "Gain"; the class name is
                ' "Echo:set_Gain" after the last dot and then "Echo" before the last colon.
                FinalKeywordFound = FinalKeywordFound.Substring(FinalKeywordFound.LastIndexOf(PropKey) + PropKey.Length)
                ClassName = Detect.Substring(Detect.LastIndexOf(".") + 1)
                ClassName = ClassName.Substring(0, ClassName.LastIndexOf(":") + 0)
                RaiseEvent SetPluginValue(ClassGuid, ClassName, FinalKeywordFound)
            End If
        End If
        ' The first name stored for a Guid stays; an empty one is stored too and dropped on the
        ' next advanced call.
        If dicGuidClassname.ContainsKey(ClassGuid) = False Then
            dicGuidClassname.Add(ClassGuid, ClassName)
        End If

    End Sub
    ''' <summary>
    ''' True for a setter frame outside the MAINInterface namespace, or for the handler's own frame,
    ''' which ends the walk.
    ''' </summary>
    Private Function CheckProperty(ByVal W As String, ByVal SetKey As String) As Boolean
        If W.Contains(SetKey) And W.StartsWith("MAINInterface") = False Then Return True
        If W.Contains("Prop_PropertyChanged") Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Reads the named public property of the first operating plugin with this Guid; Nothing when
    ''' no plugin or property matches.
    ''' </summary>
    Public Function GetPropertyValue(ByVal ClassGuid As String, ByVal PropName As String) As Object
        Dim Property1 As System.Reflection.PropertyInfo
        Dim ReturnValue As Object = Nothing


        For Each PluginInfo In LOperatingPluginInfos
            If PluginInfo.Plugin.Guid = ClassGuid Then

                ''–> try to find an apropriate member of plugin
                Property1 = PluginInfo.Plugin.GetType().GetProperty(PropName)
                If Not Property1 Is Nothing Then
                    ReturnValue = Property1.GetValue(PluginInfo.Plugin, Nothing)
                    Exit For
                End If
            End If
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The string is converted using the property's current value. If that value is Nothing or
    ''' StringToType throws, the property is set to its current value again.
    ''' </summary>
    Public Sub SetPropertyValueFromString(ByVal ClassGuid As String, ByVal PropName As String, ByVal Value As String)
        Dim Property1 As System.Reflection.PropertyInfo
        Dim ResObj As Object
        Dim LastValue As Object

        For Each PluginInfo In LOperatingPluginInfos
            If PluginInfo.Plugin.Guid = ClassGuid Then

                ''–> try to find an apropriate member of plugin
                Property1 = PluginInfo.Plugin.GetType().GetProperty(PropName)
                If Not Property1 Is Nothing Then
                    LastValue = Property1.GetValue(PluginInfo.Plugin, Nothing)
                    ResObj = LastValue
                    If LastValue IsNot Nothing Then
                        Try
                            ' StringToType receives the string and the current value; its result
                            ' becomes the new value.
                            ResObj = StringToType(Value, ResObj)

                        Catch ex As Exception

                        End Try
                    End If
                    Property1.SetValue(PluginInfo.Plugin, ResObj, Nothing)

                    Exit For
                End If
            End If
        Next

    End Sub
    Dim _PluginDirectory As DirectoryInfo
    ''' <summary>
    ''' Return or define the directory of the plugins.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PluginDirectory As DirectoryInfo
        Get
            Return _PluginDirectory
        End Get
        Set(ByVal value As DirectoryInfo)
            _PluginDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the property on the first operating plugin with this Guid. Infinite or NaN Single and
    ''' Double values are silently skipped. The first set of a plugin/property pair stores its
    ''' PropertyInfo in cPropCache; later sets use the cached one.
    ''' </summary>
    Public Sub SetPropertyValue(ByVal ClassGuid As String, ByVal PropName As String, ByVal ResObj As Object)
        Dim Property1 As System.Reflection.PropertyInfo
        Dim Pt As Object
        Dim Allowed As Boolean

        For Each PluginInfo In LOperatingPluginInfos
            If PluginInfo.Plugin.Guid = ClassGuid Then

                Pt = PluginInfo.Plugin

                ''–> try to find an apropriate member of plugin
                Property1 = Pt.GetType().GetProperty(PropName)
                If Not Property1 Is Nothing Then
                    Try

                        Allowed = True
                        If TypeOf ResObj Is Single Then
                            If Single.IsInfinity(ResObj) Then Allowed = False
                            If Single.IsNaN(ResObj) Then Allowed = False
                        End If
                        If TypeOf ResObj Is Double Then
                            If Double.IsInfinity(ResObj) Then Allowed = False
                            If Double.IsNaN(ResObj) Then Allowed = False
                        End If


                        If Allowed Then
                            Dim NewKey = cPropCache.GetKey(Pt, Property1)
                            Dim itm As CacheItem = cPropCache.GetItem(NewKey)
                            If itm Is Nothing Then
                                cPropCache.Add(NewKey, Pt, Pt.GetType, Property1)
                                Property1.SetValue(Pt, ResObj, Nothing)
                            Else
                                itm.PtToProperty.SetValue(Pt, ResObj, Nothing)
                            End If
                        End If


                    Catch ex As Exception
                        ' Only the message of the original exception is kept, together with the
                        ' Guid and property name.
                        Throw New Exception("Error in clsPiaPlugins:SetPropertyValue: " & ex.Message & vbNewLine & "ClassGuid: " & ClassGuid & vbNewLine & "PropName: " & PropName)
                    End Try
                    Exit For
                End If
            End If
        Next


    End Sub


    ''' <summary>
    ''' The plugin folder is AppPath\plugins\, else DocumentPath\_sys\plugins\ when that exists; if
    ''' the folder chosen still does not exist, its parent is used when that exists.
    ''' </summary>
    Sub New()

        Me.cInitPlugins = New clsInitPlugins

        Me._LAvailablePluginInfos = New System.Collections.Generic.SortedList(Of String, PluginInfoStructure)()
        Me._LErrorPluginInfos = New System.Collections.Generic.SortedList(Of String, PluginInfoStructure)()
        Me._LOperatingPluginInfos = New Collections.Generic.List(Of PluginInfoStructure)
        PluginDirectory = New DirectoryInfo(MAINInterface.TB.SystemMain.modSystem.AppPath & "plugins\")
        If PluginDirectory.Exists = False Then
            Dim Fi As New IO.DirectoryInfo(MAINInterface.TB.SystemMain.modSystem.DocumentPath & "_sys\plugins\")
            If Fi.Exists Then PluginDirectory = Fi


        End If


        If PluginDirectory.Exists = False Then
            If PluginDirectory.Parent.Exists Then PluginDirectory = PluginDirectory.Parent

        End If
        ' Registered for the whole AppDomain so plugin-to-plugin references resolve from the
        ' plugin folder.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf PluginAssemblyResolve

        ''–> create directories
        Try
            Dim fi2 As New System.IO.FileInfo(MAINInterface.TB.SystemMain.modSystem.AppPath & "application.ini")
            Dim CreateDirs As String = "0"

            ' Only "1" creates the directories; a read failure keeps "0".
            CreateDirs = IniFileReadSingleValue(fi2.FullName, "Error handling", "AllowCreateDirectories", CreateDirs)
            If CreateDirs = "1" Then CreateDirectories(PluginDirectory)

        Catch ex As Exception

        End Try

        Try
            Dim fi2 As New System.IO.FileInfo(MAINInterface.TB.SystemMain.modSystem.AppPath & "application.ini")

            ' A non-numeric value makes Integer.Parse throw; the Catch then also skips the next
            ' line, leaving UseAdvancedEventCall True.
            Dim tMaxStackDepth As Integer = Integer.Parse(IniFileReadSingleValue(fi2.FullName, "Application configuration", "MaxStackDepth", MaxStackDepthAllowed.ToString))

            If tMaxStackDepth > 0 Then MaxStackDepthAllowed = tMaxStackDepth
            UseAdvancedEventCall = IniFileReadSingleValue(fi2.FullName, "Application configuration", "UseAdvancedEventCall", "1") = "1"
        Catch ex As Exception

        End Try
        ' Prop_PropertyChanged relies on this logger for its stack walk.
        Me._cLog = New MAINInterface.TB.SystemMain.clsLog
        fPlugins = New frmPluginSelector
    End Sub


    ''' <summary>
    ''' Entries reported by clsInitPlugins get a key made of ticks and a random number, so the same
    ''' type reported twice gives two entries; Add errors are swallowed.
    ''' </summary>
    Private Sub cInitPlugins_AvailablePluginLoaded(ByVal PluginInfo As PluginInfoStructure, ByVal Active As Boolean) Handles cInitPlugins.AvailablePluginLoaded
        Dim Rnd1 As New System.Random(DateTime.Now.Millisecond)

        SyncLock ListSyncerAvailable
            Try

                Me._LAvailablePluginInfos.Add(PluginInfo.AsseblyFullName & "_Tick" & DateTime.Now.Ticks & "r" & Rnd1.NextDouble.ToString, PluginInfo)
            Catch ex As Exception
                ex = ex

            End Try
        End SyncLock

        RaiseEvent AvailablePluginLoaded(PluginInfo, True)
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Tells the logger the application is exiting before the plugins are shut down.
                If _cLog IsNot Nothing Then _cLog.IsExit = True
                If _LOperatingPluginInfos IsNot Nothing AndAlso _LOperatingPluginInfos.Count > 0 Then
                    ' Each plugin is stopped and disconnected before its Dispose, in list order.
                    For Each Plugin As PluginInfoStructure In _LOperatingPluginInfos
                        If Plugin.Plugin IsNot Nothing Then
                            Plugin.Plugin.Run = False
                            Plugin.Plugin.Connect = False
                            Plugin.Plugin.Dispose()
                        End If
                    Next
                    SyncLock ListSyncerOperating
                        _LOperatingPluginInfos.Clear()
                    End SyncLock

                End If
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region




    ''' <summary>
    ''' None marks error entries and interfaces that are not plugin interfaces.
    ''' </summary>
    Public Enum PluginTypeEnum
        None
        Input
        Dsp
        Output
    End Enum

    ''' <summary>
    ''' A value type: every assignment copies it, which is why methods that fill one take it ByRef.
    ''' </summary>
    Public Structure PluginInfoStructure
        ''' <summary>
        ''' Equality compares only the plugin Guids, so both entries need a Plugin instance.
        ''' </summary>
        Public Shared Operator =(ByVal O1 As PluginInfoStructure, ByVal O2 As PluginInfoStructure) As Boolean
            If O1.Plugin.Guid = O2.Plugin.Guid Then Return True
            Return False
        End Operator

        Public Shared Operator <>(ByVal O1 As PluginInfoStructure, ByVal O2 As PluginInfoStructure) As Boolean
            Return Not O1 = O2
        End Operator

        Public File As System.IO.FileInfo
        Public ClassName As String
        Public Description As String
        Public Icon48x48 As Drawing.Bitmap
        Public Active As Boolean
        Public OrderIndex As Integer
        Public AboutInfo As String
        Public AssemblyCodeBase As String
        Public AsseblyFullName As String
        Public Version As String
        Public TimeToLoadMs As Double
        Public TimeToUnLoadMs As Double
        Public PlugInType As PluginTypeEnum
        Public Dongle As DongleEnum
        Public Plugin As IBase


        ''' <summary>
        ''' Copies all fields, cloning the icon so each copy owns its bitmap; File is shared and
        ''' Plugin is left Nothing so the copy starts without an instance.
        ''' </summary>
        Public Function GetClonedInfos() As PluginInfoStructure
            Dim v As New PluginInfoStructure
            v.File = Me.File
            v.ClassName = Me.ClassName
            v.Description = Me.Description
            If Me.Icon48x48 IsNot Nothing Then v.Icon48x48 = CType(Me.Icon48x48.Clone, Drawing.Bitmap)
            v.Active = Me.Active
            v.OrderIndex = Me.OrderIndex
            v.AboutInfo = Me.AboutInfo
            v.AssemblyCodeBase = Me.AssemblyCodeBase
            v.AsseblyFullName = Me.AsseblyFullName
            v.Version = Me.Version
            v.TimeToLoadMs = Me.TimeToLoadMs
            v.TimeToUnLoadMs = Me.TimeToUnLoadMs
            v.PlugInType = Me.PlugInType
            v.Dongle = Me.Dongle
            v.Plugin = Nothing
            Return v
        End Function
    End Structure


End Class
