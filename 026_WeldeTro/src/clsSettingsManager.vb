' Keeps twenty untyped values, Property1 to Property20, in memory and writes them to or reads them
' from a settings file chosen from ThemeTitle, FileName and DataBaseFolder. Setting DoSave to True
' starts a 200 ms dispatcher timer whose tick saves once. Setting DoLoad to True loads either at
' once or after a background delay that is retried until Connect and Run are both set. Values move
' as a name-to-value dictionary that is built and applied by reflection. After each save or load,
' a low-priority background thread waits three seconds and then sets the trigger flag back to
' False, so the flag can fire again.
Imports System.IO
Imports WeldeTro.TB.String
Imports WeldeTro.TB.Math
Imports MAINInterface
Imports WeldeTro.TB.Misc

Public Class clsSettingsManager
    Inherits MAINInterface.TB.Projects.PluginManager.clsDspTemplate
    ''' <summary>
    ''' Created on first read through cFileIo, so an instance that never saves or loads never builds
    ''' one.
    ''' </summary>
    Private _cFileIo As clsFileIo = Nothing
    ''' <summary>
    ''' Serves only as a delay: DoWork sleeps, and the completion handler does the real load. When
    ''' the worker is started from a UI thread, completion is raised back on that thread, so
    ''' LoadFileNow then runs there.
    ''' </summary>
    Private WithEvents BWLoad As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Set only when LoadFile starts the worker, not on retries, so the ten-second retry window
    ''' counts from the first start.
    ''' </summary>
    Private DateStartBw As Date = Date.MinValue
    Private fMessageBoxError As New frmMessageBox
    ''' <summary>
    ''' Created lazily by SaveFile. Its Tick handler stops it first, so each start gives one save.
    ''' </summary>
    Private WithEvents TmrSave As System.Windows.Threading.DispatcherTimer
    Private ReadOnly Property cFileIo As clsFileIo
        Get
            If _cFileIo Is Nothing Then _cFileIo = New clsFileIo
            Return _cFileIo
        End Get
    End Property

    ''' <summary>
    ''' Property1 to Property20 all follow this pattern. The value is stored and a change is raised
    ''' when IsDifferent reports a difference, and IsDifferent always reports one while DoLoad is
    ''' True. An InvalidCastException still stores the value and raises the change. Any other
    ''' exception leaves the setter silently, and when it comes from IsDifferent the old value
    ''' stays.
    ''' </summary>
    Public Property Property1 As Object
        Get
            Return _Property1
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property1, value) Then
                    _Property1 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property1 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property1 As Object
    Public Property Property2 As Object
        Get
            Return _Property2
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property2, value) Then
                    _Property2 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property2 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property2 As Object
    Public Property Property3 As Object
        Get
            Return _Property3
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property3, value) Then
                    _Property3 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property3 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property3 As Object

    Public Property Property4 As Object
        Get
            Return _Property4
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property4, value) Then
                    _Property4 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property4 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property4 As Object

    Public Property Property5 As Object
        Get
            Return _Property5
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property5, value) Then
                    _Property5 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property5 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property5 As Object

    Public Property Property6 As Object
        Get
            Return _Property6
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property6, value) Then
                    _Property6 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property6 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property6 As Object
    Public Property Property7 As Object
        Get
            Return _Property7
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property7, value) Then
                    _Property7 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property7 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property7 As Object
    Public Property Property8 As Object
        Get
            Return _Property8
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property8, value) Then
                    _Property8 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property8 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property8 As Object
    Public Property Property9 As Object
        Get
            Return _Property9
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property9, value) Then
                    _Property9 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property9 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property9 As Object
    Public Property Property10 As Object
        Get
            Return _Property10
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property10, value) Then
                    _Property10 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property10 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property10 As Object
    Public Property Property11 As Object
        Get
            Return _Property11
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property11, value) Then
                    _Property11 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property11 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property11 As Object
    Public Property Property12 As Object
        Get
            Return _Property12
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property12, value) Then
                    _Property12 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property12 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property12 As Object
    Public Property Property13 As Object
        Get
            Return _Property13
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property13, value) Then
                    _Property13 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property13 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property13 As Object

    Public Property Property14 As Object
        Get
            Return _Property14
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property14, value) Then
                    _Property14 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property14 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property14 As Object

    Public Property Property15 As Object
        Get
            Return _Property15
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property15, value) Then
                    _Property15 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property15 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property15 As Object

    Public Property Property16 As Object
        Get
            Return _Property16
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property16, value) Then
                    _Property16 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property16 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property16 As Object

    Public Property Property17 As Object
        Get
            Return _Property17
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property17, value) Then
                    _Property17 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property17 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property17 As Object

    Public Property Property18 As Object
        Get
            Return _Property18
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property18, value) Then
                    _Property18 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property18 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property18 As Object

    Public Property Property19 As Object
        Get
            Return _Property19
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property19, value) Then
                    _Property19 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property19 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property19 As Object
    Public Property Property20 As Object
        Get
            Return _Property20
        End Get
        Set(value As Object)
            Try
                If IsDifferent(_Property20, value) Then
                    _Property20 = value
                    OnPropertyChanged(Guid)
                End If
            Catch ex As InvalidCastException
                _Property20 = value
                OnPropertyChanged(Guid)
            Catch ex As Exception
                'nop
            End Try
        End Set
    End Property
    Dim _Property20 As Object
    Private _LoadDelayMilliSeconds As Integer = 250
    Public Property LoadDelayMilliSeconds As Integer
        Get
            Return _LoadDelayMilliSeconds
        End Get
        Set(value As Integer)
            ' The value passes through modMath.myTrim with the bounds -1 and 50000 before the
            ' comparison. LoadFile loads at once, without the worker, for any stored value below
            ' 1.
            value = modMath.myTrim(value, -1, 50000)
            If _LoadDelayMilliSeconds <> value Then
                _LoadDelayMilliSeconds = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            MyBase.Connect = value
        End Set
    End Property
    Public Overrides Property DataBaseFolder As String
        Get
            Return MyBase.DataBaseFolder
        End Get
        Set(value As String)
            MyBase.DataBaseFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Decides whether a setter may store and announce a value. Both Nothing gives False, and
    ''' exactly one Nothing gives True. Values of different runtime types give True, so Integer 5
    ''' against Double 5.0 counts as changed. Same-typed values are compared with the late-bound
    ''' &lt;&gt; operator.
    ''' </summary>
    Private Function IsDifferent(ByVal V1 As Object, v2 As Object) As Boolean
        ' During a load and the three seconds after it, every assignment counts as a change, even
        ' to an equal value. SetPlugins therefore raises a change for each property it sets.
        If _DoLoad = True Then Return True
        If V1 Is Nothing And v2 Is Nothing Then Return False
        If V1 Is Nothing And v2 IsNot Nothing Then Return True
        If V1 IsNot Nothing And v2 Is Nothing Then Return True

        ''avoid stuck in reflection (does it work>?)
        Dim st = New StackTrace
        Dim mcount = st.GetFrames.Count
        ' Above 250 frames the setter keeps its old value and raises nothing, whatever the new
        ' value is.
        If mcount > 250 Then Return False

        If V1.GetType IsNot v2.GetType Then Return True
        Try
            ' For a type with no <> operator, the late-bound comparison throws, and the Catch
            ' counts that as different. Two separate objects of such a type are therefore always
            ' treated as changed.
            Return V1 <> v2
        Catch ex As Exception
            Return True
        End Try
    End Function




    ''' <summary>
    '''     filename with folder where information is stored
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            ' Only used by getfile when ThemeTitle is empty. SaveSetting and LoadSetting overwrite
            ' it with their file's full path and leave it that way.
            If _FileName <> value Then
                _FileName = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _FileName As String
    Public Property ThemeTitle As String
        Get
            Return _ThemeTitle
        End Get
        Set(value As String)
            ' Nothing becomes an empty string before TrimToChars, so the comparison and getfile
            ' never see Nothing. A non-empty title takes the place of FileName when the path is
            ' built.
            If value Is Nothing Then value = String.Empty
            value = TrimToChars(value)
            If _ThemeTitle <> value Then
                _ThemeTitle = value
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Private _DoLoad As Boolean
    Private _DoSave As Boolean
    Public Property DoLoad As Boolean
        Get
            Return _DoLoad
        End Get
        Set(value As Boolean)
            If _DoLoad <> value Then
                _DoLoad = value
                ' The load is started only on a change from False to True. While DoLoad stays
                ' True, for example during the three seconds before the switch-off thread resets
                ' it, setting it to True again does nothing.
                If _DoLoad = True Then LoadFile()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    Public Property DoSave As Boolean
        Get
            Return _DoSave
        End Get
        Set(value As Boolean)
            If _DoSave <> value Then
                _DoSave = value
                ' As with DoLoad, only a change from False to True starts a save. SaveFile only
                ' arms the timer, so the write happens on a later dispatcher tick.
                If _DoSave = True Then SaveFile()
                OnPropertyChanged(Guid)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The worker exists from construction on because LoadFile checks BWLoad.IsBusy. The save timer
    ''' waits for the first SaveFile.
    ''' </summary>
    Public Sub New()
        ClassDescription = "Manager settings on file"
        BWLoad = New System.ComponentModel.BackgroundWorker
    End Sub

    ''' <summary>
    ''' A DispatcherTimer ties itself to the dispatcher of the thread that creates it, so Tick, and
    ''' with it SaveFileThread, runs on that thread.
    ''' </summary>
    Private Sub SaveFile()
        If TmrSave Is Nothing Then
            TmrSave = New System.Windows.Threading.DispatcherTimer
            TmrSave.Interval = TimeSpan.FromMilliseconds(200)
        End If
        TmrSave.Start()
    End Sub
    Private Sub SaveFileThread()
        ' Without both Connect and Run nothing is written and no reset thread is started. DoSave
        ' is then set False at once, so a later DoSave = True starts a new save.
        If Not (Connect = True And Run = True) Then
            DoSave = False
            Exit Sub
        End If

        ' The file comes from getfile, and the current values come from GetPlugins, which reads
        ' them by reflection at this moment.
        cFileIo.Save(getfile, ThemeTitle, GetPlugins)
        ' DoSave goes back to False only after three seconds, and from this background thread, so
        ' that change is raised off the thread that did the save.
        Dim ts As New Threading.Thread(AddressOf SwitchSaveOffThread)
        ts.Priority = Threading.ThreadPriority.Lowest
        ts.IsBackground = True
        ts.Name = "ThSwitchOffSave" & Date.Now.Ticks.ToString
        ts.Start()
    End Sub
    Private Sub LoadFile()
        ' With a delay of 0 or -1, the load runs synchronously in the DoLoad setter, and Connect
        ' and Run are not checked.
        If _LoadDelayMilliSeconds < 1 Then
            If BWLoad.IsBusy Then Exit Sub
            LoadFileNow()
            Exit Sub
        End If
        If BWLoad.IsBusy Then Exit Sub

        ' Marks the start of the retry window that BWLoad_RunWorkerCompleted checks.
        DateStartBw = Date.Now
        BWLoad.RunWorkerAsync()
    End Sub
    Private Sub LoadFileNow()
        ' The dictionary starts with the current values, and Load receives it by reference.
        ' SetPlugins then writes back whatever the dictionary holds after Load. An entry left
        ' untouched just sets the property to its current value.
        Dim b = GetPlugins()
        cFileIo.Load(getfile, ThemeTitle, b)
        SetPlugins(b)
        ' Only this method starts the load switch-off thread. DoLoad returns to False only after a
        ' load has actually run.
        Dim ts As New Threading.Thread(AddressOf SwitchLoadOffThread)
        ts.Priority = Threading.ThreadPriority.Lowest
        ts.IsBackground = True
        ts.Name = "ThSwitchOffLoad" & Date.Now.Ticks.ToString
        ts.Start()
    End Sub
    Private Sub SwitchLoadOffThread()
        ' During these three seconds IsDifferent still sees _DoLoad as True, so every property
        ' assignment raises a change. The reset itself comes from this background thread.
        System.Threading.Thread.Sleep(3000)
        DoLoad = False
    End Sub
    Private Sub SwitchSaveOffThread()
        System.Threading.Thread.Sleep(3000)
        DoSave = False
    End Sub

    ''' <summary>
    ''' Takes every public property of the runtime type whose name begins with "Property" and keys
    ''' it by its exact name, such as "Property7". Values are copied as they are, including Nothing.
    ''' </summary>
    Private Function GetPlugins() As Dictionary(Of String, Object)
        Dim di As New Dictionary(Of String, Object)
        Dim pi = Me.GetType.GetProperties
        For Each p As Reflection.PropertyInfo In pi
            If p.Name.StartsWith("Property") Then
                di.Add(p.Name, p.GetValue(Me))
            End If
        Next
        Return di
    End Function
    ''' <summary>
    ''' Sets each property whose name is a key in the dictionary, walking GetProperties from its
    ''' last entry to its first. The match is by name alone, so any writable property named in the
    ''' dictionary is set, not only Property1 to Property20.
    ''' </summary>
    Private Function SetPlugins(di As Dictionary(Of String, Object)) As Object
        For index = Me.GetType.GetProperties.Count - 1 To 0 Step -1
            Dim pi = Me.GetType.GetProperties()(index)
            If di.ContainsKey(pi.Name) Then
                Dim StoredValue = di(pi.Name)
                Dim ApplyValue As Boolean = True
                ' A null or empty stored string is skipped, so it never clears a current value. A
                ' stored Nothing is not a String for TypeOf, so it is still applied.
                If TypeOf StoredValue Is String Then
                    If String.IsNullOrEmpty(CStr(StoredValue)) Then ApplyValue = False
                End If
                If ApplyValue = True Then pi.SetValue(Me, StoredValue)
            End If
        Next
        Return di
    End Function

    Dim _ThemeTitle As String = ""

    ''' <summary>
    ''' Picks the path in this order: ThemeTitle if it is set, otherwise FileName, otherwise
    ''' "SettingsManager.xml". For example, ThemeTitle "Weld" gives DataBaseFolder\Weld, while an
    ''' empty ThemeTitle and FileName "C:\s\a.xml" give C:\s\a.xml unchanged.
    ''' </summary>
    Private Function getfile() As IO.FileInfo
        Dim name As String
        name = _FileName
        If String.IsNullOrEmpty(_ThemeTitle) = False Then
            name = _ThemeTitle
        End If
        If String.IsNullOrEmpty(name) Then name = "SettingsManager.xml"
        ' A name with a drive colon is used as it is. Any other name is joined to DataBaseFolder.
        ' Path.Combine returns the second part unchanged when that part is rooted, so a path that
        ' starts with a backslash also keeps its own root.
        If name.Contains(":") = False Then
            name = IO.Path.Combine(DataBaseFolder, name)
        End If
        Return New FileInfo(name)
    End Function

    ''' <summary>
    ''' The worker only waits. Completion then either loads or starts the worker again.
    ''' </summary>
    Private Sub BWLoad_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWLoad.DoWork
        System.Threading.Thread.Sleep(_LoadDelayMilliSeconds)
    End Sub

    Private Sub BWLoad_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWLoad.RunWorkerCompleted
        ' The fields are checked here, not the Connect property. Once both are set, the load runs
        ' in the completion handler.
        If _Connect = True And _Run = True Then
            LoadFileNow()
            Exit Sub
        End If
        ' Until both are set, the worker restarts about once per delay. For a 250 ms delay that is
        ' roughly forty tries before the ten seconds from DateStartBw run out, and then no load
        ' happens.
        If Now.Subtract(DateStartBw).TotalSeconds < 10 Then
            If BWLoad.IsBusy = False Then BWLoad.RunWorkerAsync()
        End If
    End Sub


    ''' <summary>
    ''' ThemeTitle is cleared for the call so that getfile uses the given file, then restored. Each
    ''' switch raises a change. The result is 0 when the save was skipped or failed. Errors
    ''' also show a message box.
    ''' </summary>
    Public Overrides Function SaveSetting(ByRef fi As FileInfo, ByRef OptionalMessage As String) As Integer
        Dim old = ThemeTitle
        Dim result As Integer = 1
        ThemeTitle = ""
        ' fi is read before the Try, so a Nothing fi throws to the caller.
        FileName = fi.FullName
        Try
            ' result is set to 0 first, and SaveFileThread then runs anyway. Without Connect and
            ' Run it only resets DoSave. Here the save runs synchronously, not through the timer,
            ' and it still starts the DoSave switch-off thread.
            If Not (Connect = True And Run = True) Then result = 0
            SaveFileThread()
        Catch ex As Exception
            ex = ex
            System.Windows.MessageBox.Show("#Error in clsSettingsmanager: " & ex.Message)
            result = 0
        End Try
        ThemeTitle = old
        Return result
    End Function

    ''' <summary>
    ''' Clears and restores ThemeTitle as SaveSetting does, but loads at once through LoadFileNow.
    ''' There is no Connect or Run check and no delay. The result is 1 unless the load throws, and
    ''' then a message box is also shown.
    ''' </summary>
    Public Overrides Function LoadSetting(ByRef fi As FileInfo, ByRef OptionalMessage As String) As Integer
        Dim old = ThemeTitle
        Dim result As Integer = 1
        ThemeTitle = ""
        FileName = fi.FullName
        Try
            LoadFileNow()
        Catch ex As Exception
            ex = ex
            System.Windows.MessageBox.Show("#Error in clsSettingsmanager: " & ex.Message)
            result = 0
        End Try
        ThemeTitle = old
        Return result
    End Function

    ''' <summary>
    ''' Stopping the timer first makes each SaveFile call give a single write.
    ''' </summary>
    Private Sub TmrSave_Tick(sender As Object, e As EventArgs) Handles TmrSave.Tick
        TmrSave.Stop()
        SaveFileThread()

    End Sub
End Class
