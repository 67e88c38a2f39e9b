' Connects a plugin input to a database search page and keeps its frequency selections, visible
' items, tag filter and device string in step with that page. Changes to Connect or Run restart a
' one-second timer, and only its tick builds the GUI and attaches the shared page view, so bursts
' of changes give one update. Page events flow back into this object's properties, and tag changes
' flow forward to start a new search. A shared language and a one-shot analyze flag link
' instances, and ConnectionStringHelper uses the language to pick and load a database file. WPF
' converters in the same file format frequencies, colours and visibility.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization
Imports INPUT___SimpleDatabase.TB.SystemMain
Imports MAINInterface.TB.Projects.PluginManager

''' <summary>
''' THIS IS A REFERENCE implementation of the clsSimpleDatabase Template
''' </summary>
''' <remarks></remarks>
Public Class clsSimpleDatabase
    Inherits clsInputTemplate


    ''' <summary>
    ''' Declared WithEvents, so assigning the shared page instance in UpdateConnectAndRunNow is what
    ''' hooks up its PropertyChanged and SearchFinished handlers below.
    ''' </summary>
    Private WithEvents PageDatabaseView As PageDatabaseView2014

    Public Sub New()
        MyBase.New

        'Please enter a description for this Output Change Item
        ClassDescription = "Read items from database"

        'Initialize the timer
        TmrConnectRun = New System.Windows.Threading.DispatcherTimer
        ' The one-second interval is a debounce window. Each Connect or Run change restarts it, so
        ' with Connect set at 0 s and Run at 0.4 s, UpdateConnectAndRunNow runs once at about 1.4
        ' s.
        TmrConnectRun.Interval = TimeSpan.FromMilliseconds(1000)
    End Sub

    Private WithEvents TmrConnectRun As System.Windows.Threading.DispatcherTimer

#Region "Language ------------------------------------------------------------"
    ''' <summary>
    ''' Shared so that ConnectionStringHelper.GetDatabaseFile can read the selected language without
    ''' a reference to any instance. The last Language assignment on any instance wins.
    ''' </summary>
    Public Shared LanguageItem As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
    Private WithEvents cLanguage As TB_Language_Editor.TB.SystemMain.Language.clsLanguage2011
    Public Property Language As TB_Language_Editor.TB.SystemMain.Language.ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As TB_Language_Editor.TB.SystemMain.Language.ILanguage)
            ' Reference comparison, so reassigning the same language object raises no
            ' notification.
            If Not value Is cLanguage Then
                cLanguage = value
                LanguageItem = cLanguage
                ' Notifications across this class pass the instance Guid rather than a property
                ' name, so listeners learn that this item changed, not which member did.
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property
    Private Sub cLanguage_LangageChanged(NewLanguage As TB_Language_Editor.TB.SystemMain.Language.clsWordItems) Handles cLanguage.LanguageChanged
        Call RefreshLanguage(False)
    End Sub
    Private Sub cLanguage_ReadKeys(ByRef KeyList As System.Collections.Generic.List(Of String)) Handles cLanguage.ReadKeys
        Call RefreshLanguage(True)
    End Sub
    Private Sub RefreshLanguage(Optional AutoGenerateIfNotAvailable As Boolean = True)
        If Not cLanguage Is Nothing Then
            If _Connect And Not _Window Is Nothing Then
            End If
        End If
    End Sub
#End Region

#Region "Properties"
    Private _DatabaseStringForDevice As String
    Public Property DatabaseStringForDevice As String
        Get
            Return _DatabaseStringForDevice
        End Get
        Set(value As String)
            ' The equality guard stops PageDatabaseView_PropertyChanged from raising a
            ' notification when the page echoes back the value it already holds.
            If _DatabaseStringForDevice <> value Then

                _DatabaseStringForDevice = value
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            If Not _IsBusy = value Then
                _IsBusy = value
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

#End Region

#Region "Gui related"
    Private WithEvents _Window As MainWindow

    Private _GuiInfoPanel As clsGuiInfo
    Public Property GuiInfoPanel As clsGuiInfo
        Get
            Return _GuiInfoPanel
        End Get
        Set(value As clsGuiInfo)
            ' A Nothing value is ignored and the old panel is kept, yet SetPanel still runs and
            ' the change notification is still raised.
            If Not value Is Nothing Then _GuiInfoPanel = value
            SetPanel()

            MyBase.OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private ReadOnly Property WindowInstance() As MainWindow
        Get
            ' The window is created lazily on first use. SetPanel, Connect and
            ' UpdateConnectAndRunNow all go through this property, so they share one window.
            If _Window Is Nothing Then
                _Window = New MainWindow
            End If
            Return _Window
        End Get
    End Property

    Private Sub SetPanel()
        If Not _GuiInfoPanel Is Nothing Then
            ' The window's layout root is handed to the panel only if the panel has no content
            ' yet, so content set elsewhere is not overwritten.
            If GuiInfoPanel.FrameWorkElementSource Is Nothing Then
                GuiInfoPanel.FrameWorkElementSource = WindowInstance.LayoutChildrenRoot
            End If
        End If
    End Sub
#End Region

#Region "Gui and internal"

    Public Overrides Property Run() As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            If Not _Run = value Then
                ' The timer is restarted before the notification is raised, so GUI setup happens
                ' later on the tick, not during this setter.
                _Run = value

                'Call the online function
                Call UpdateConnectAndRun()

                'Then raise the property changed
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Overrides Property Connect() As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            ' The base class stores the value. This override only adds making the layout visible
            ' and restarting the debounce timer, and it does so even when the value did not
            ' change.
            MyBase.Connect = value

            If _Connect Then
                'Set the Gui
                WindowInstance.LayoutChildrenRoot.Visibility = Visibility.Visible
            End If

            'Call the online function
            Call UpdateConnectAndRun()
        End Set
    End Property

    Private Sub UpdateConnectAndRun()
        'Start the timer
        TmrConnectRun.Stop()
        ' Stop followed by Start resets the interval countdown, which is what merges rapid Connect
        ' and Run changes into one tick.
        TmrConnectRun.Start()
    End Sub
    Private Sub UpdateConnectAndRunNow()
        ' Only when both flags are true is the GUI initialised and the page view attached.
        ' Otherwise the selection is dropped by writing the field directly, which raises no
        ' notification.
        If _Connect And _Run Then
            'Init the gui
            WindowInstance.InitGuiNow()

            PageDatabaseView = Application.PageDatabaseViewInstance

        Else
            If Not _Window Is Nothing Then
                Me._SelectedFrequencyItems = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Two null dictionaries count as equal and one null against one non-null does not. Otherwise
    ''' each key of Dic1 must exist in Dic2 with an equal value, so {"a":1} against {"a":1} gives
    ''' True and against {"a":2} gives False. Any exception during comparison yields False.
    ''' </summary>
    Private Function CompareNotes(ByVal Dic1 As Dictionary(Of String, Object), ByVal Dic2 As Dictionary(Of String, Object)) As Boolean
        Try
            If Dic1 Is Nothing And Dic2 Is Nothing Then Return True
            If Dic1 Is Nothing And Dic2 IsNot Nothing Then Return False
            If Dic1 IsNot Nothing And Dic2 Is Nothing Then Return False
            If Dic1.Count <> Dic2.Count Then Return False
            For Each Key In Dic1.Keys
                If Not Dic2.ContainsKey(Key) Then Return False
                If Dic2.Item(Key) <> Dic1.Item(Key) Then Return False
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub PageDatabaseView_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles PageDatabaseView.PropertyChanged
        ' This check stands apart from the If/ElseIf chain below, so it is tested for every event.
        If e.PropertyName = "VisibleFrequencyItems" Then
            VisibleFrequencyItems = PageDatabaseView.VisibleFrequencyItems
        End If

        If e.PropertyName = "SelectedFrequencyItems" Then
            ' With no selection yet, the page's collection instance is taken over. Once a
            ' selection exists, it is merged in place, so the same ObservableCollection stays
            ' bound and views see item add and remove events instead of a replaced collection.
            If SelectedFrequencyItems Is Nothing Then
                'No need to do something (just add)
                SelectedFrequencyItems = PageDatabaseView.SelectedFrequencyItems
            Else
                'Delete outdated frequencys
                Dim SelectedFrequencyItemsFromGui = SelectedFrequencyItems 'This is the one in the gui currently

                'This one is recently available
                Dim NewSelectedFrequencyItems = PageDatabaseView.SelectedFrequencyItems

                'Find elements to delete
                Dim Cnt = 0
                ' Removal pass: an old item survives only if the new list holds an item with the
                ' same frequency and equal notes.
                While Cnt <= SelectedFrequencyItemsFromGui.Count - 1
                    'Find element in new list
                    Dim ItemOld = SelectedFrequencyItemsFromGui(Cnt)

                    Dim FoundInNewList = False
                    For Each ItemNew In NewSelectedFrequencyItems
                        If ItemOld.Frequency = ItemNew.Frequency AndAlso CompareNotes(ItemOld.Notes, ItemNew.Notes) Then
                            'Aha, does exist
                            FoundInNewList = True
                            Exit For
                        End If
                    Next

                    If Not FoundInNewList Then
                        'Mark for deletion
                        SelectedFrequencyItemsFromGui.RemoveAt(Cnt)
                        ' After RemoveAt, the next item moves into slot Cnt, so the decrement
                        ' cancels the increment below and that slot is checked again. Example:
                        ' [100,200,300] against new [200,400] leaves [200].
                        Cnt -= 1
                    End If
                    Cnt += 1
                End While

                'Add new frequencys
                Cnt = 0
                While Cnt <= NewSelectedFrequencyItems.Count - 1
                    'Find element in gui list
                    Dim ItemNew = NewSelectedFrequencyItems(Cnt)

                    Dim FoundInGuiList = False
                    For Each ElementFromGuiList In SelectedFrequencyItemsFromGui
                        ' The addition pass matches on frequency alone, so a new item is added
                        ' only when no frequency-equal item remains. Continuing the example, 400
                        ' is appended, giving [200,400].
                        If ElementFromGuiList.Frequency = ItemNew.Frequency Then
                            'Aha, does exist
                            FoundInGuiList = True
                            Exit For
                        End If
                    Next

                    If Not FoundInGuiList Then
                        'Mark for addition
                        SelectedFrequencyItemsFromGui.Add(ItemNew)
                    End If
                    Cnt += 1
                End While

            End If
        ElseIf e.PropertyName = "DatabaseStringForDevice" Then
            DatabaseStringForDevice = PageDatabaseView.DatabaseStringForDevice
        ElseIf e.PropertyName = "SelectedTagItems" Then
            SelectedTagItems = PageDatabaseView.SelectedTagItems
        End If
    End Sub

    ''' <summary>
    ''' Shared backing field, so the analyze flag is common to all instances, while each instance
    ''' raises its own notification.
    ''' </summary>
    Public Shared _AnalyzeNow As Boolean

    Public Property AnalyzeNow() As Boolean
        Get
            Return _AnalyzeNow
        End Get
        Set(ByVal value As Boolean)
            If _AnalyzeNow = value Then
                'Do nothing
            Else
                _AnalyzeNow = value
                ' Analysis is started only on a change to True and only once the window exists.
                ' PageDatabaseView_SearchFinished sets it back to False, making it a one-shot
                ' trigger.
                If _AnalyzeNow Then
                    'Start analyze
                    If Not _Window Is Nothing Then
                        Call Application.PageSearchStartInstance.CheckStartAnalyze()
                    End If
                End If
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property


    Private _SelectedFrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    Public Property SelectedFrequencyItems() As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return _SelectedFrequencyItems
        End Get
        Set(ByVal value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If _SelectedFrequencyItems Is value Then
                'Do nothing
            Else
                _SelectedFrequencyItems = value
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Private _VisibleFrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    Public Property VisibleFrequencyItems() As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return _VisibleFrequencyItems
        End Get
        Set(ByVal value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If _VisibleFrequencyItems Is value Then
                'Do nothing
            Else
                _VisibleFrequencyItems = value
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    '######################################################################
    Public Shared SearchFrequencyItemsPublic As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    Private WithEvents _SearchFrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    Public Property SearchFrequencyItems() As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return _SearchFrequencyItems
        End Get
        Set(ByVal value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If _SearchFrequencyItems Is value Then
                'Do nothing
            Else
                _SearchFrequencyItems = value
                ' Mirrored into a shared field so that code without an instance reference can read
                ' the current search results.
                SearchFrequencyItemsPublic = _SearchFrequencyItems

                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Private _TresholdPercent As Double
    Public Property TresholdPercent() As Double
        Get
            Return _TresholdPercent
        End Get
        Set(ByVal value As Double)
            ' Unlike the other setters, this one has no equality check, so every assignment raises
            ' a notification.
            _TresholdPercent = value
            MyBase.OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Private _SelectedTagItems As String = ""
    Public Property SelectedTagItems() As String
        Get
            Return _SelectedTagItems
        End Get
        Set(ByVal value As String)
            If Not _SelectedTagItems = value Then
                _SelectedTagItems = value

                'Forward the change to the database (it will create a new query)
                Try
                    ' Before Connect and Run have both taken effect, PageDatabaseView can still be
                    ' Nothing. The exception that follows is swallowed, so the tag string is still
                    ' stored and announced, but no search starts.
                    PageDatabaseView.SelectedTagItems = _SelectedTagItems
                    ' A search is started only if none is running, so rapid tag changes do not
                    ' start overlapping searches.
                    If Not PageDatabaseView.SearchActive Then PageDatabaseView.StartSearch()
                Catch ex As Exception
                End Try

                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Private Sub PageDatabaseView_SearchFinished() Handles PageDatabaseView.SearchFinished
        If _AnalyzeNow Then
            AnalyzeNow = False 'One time search
        End If
    End Sub

#End Region

#Region "Communication (Reveiver, Eventgenerator)"
    Private Sub TmrConnectRun_Tick(sender As Object, e As EventArgs) Handles TmrConnectRun.Tick
        ' Stopping first makes the timer fire once per restart instead of every second.
        TmrConnectRun.Stop()
        Call UpdateConnectAndRunNow()
    End Sub

    Public Overrides Function ReceivingMessage(sender As Object, ByVal Command As String, ByVal Param1 As Object, ByVal Param2 As Object, ByRef Result As Object) As Integer
        ' Reacts only to the exact triple Command "SimpleDatabase", Param1 "Clear" and Param2 "1".
        ' Every message, handled or not, is still passed to the base class, whose return value is
        ' returned.
        If Command = "SimpleDatabase" AndAlso TypeOf Param1 Is String AndAlso Param1 = "Clear" AndAlso Param2 = "1" Then
            If Not PageDatabaseView Is Nothing Then
                PageDatabaseView.ClearSearchResult()
            End If
        End If

        Return MyBase.ReceivingMessage(sender, Command, Param1, Param2, Result)
    End Function
#End Region
End Class

#Region "Converters"

''' <summary>
''' Binding converter that shows a numeric Hz value as a kHz/MHz string and parses it back. A failed
''' conversion yields Nothing one way and 0.0 the other.
''' </summary>
Public Class FrequencyToStringConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' The value is narrowed to Single before formatting, so very large or very precise
            ' frequencies lose digits in the displayed text.
            Return MAINInterface.TB.Math.modMath.HzToKhzMhz(CSng(value), False)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Dim x As Double = TB.Math.modMath.kHzMhzToHz(value)
            Return x
        Catch ex As Exception
            Return 0.0
        End Try
    End Function
End Class
''' <summary>
''' Plain holder for the arguments of a converter call: culture, values, target type and parameter.
''' </summary>
Public Class clsAsyncConverter
    Public culture As CultureInfo
    Public values() As Object
    Public targetType As Type
    Public parameter As Object
End Class
''' <summary>
''' Maps a Double to a colour that runs from green for values at or below 1000 toward red as the
''' value grows. Anything that is not a finite Double gives Transparent.
''' </summary>
Public Class MatchColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim result = System.Windows.Media.Colors.Transparent

        If TypeOf value Is Double Then
            If Double.IsNaN(value) Or Double.IsInfinity(value) Then
                result = System.Windows.Media.Colors.Transparent
            Else

                If TypeOf value Is Double OrElse TypeOf value Is Single Then
                    ' Clamping to Integer.MaxValue keeps the CInt below from overflowing on very
                    ' large Doubles.
                    value = Math.Min(Integer.MaxValue, value)
                End If

                ' Worked values: 1000 gives 255 (pure green), 2000 gives 127.5, and 4000 gives
                ' 63.75. Zero divides to Infinity, which the clamp turns into 255, and negative
                ' values clamp to 0, which is pure red.
                Dim Ratio As Single = 1000 / CInt(value) * 255

                Ratio = Math.Max(0, Math.Min(255, Ratio))

                ' Red is the complement of green, so the two always sum to about 255. For 4000,
                ' green rounds to 64 and red to 191. Alpha is fixed at 255.
                Dim Redcomponent As Byte = 255 - Ratio
                result = System.Windows.Media.Color.FromArgb(255, Redcomponent, Ratio, 0)
            End If
        End If

        ' A System.Drawing.Color is built when the binding asks for one, so WinForms-style targets
        ' work as well as WPF brushes' Color.
        If targetType Is GetType(System.Drawing.Color) Then
            Return System.Drawing.Color.FromArgb(result.A, result.R, result.G, result.B)
        Else
            Return result
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

''' <summary>
''' Write <see cref="Integer"/> values and more than zero becomes true, if the parameter "1" is set, then this is inverted
''' </summary>
''' <remarks></remarks>
Public Class MoreThenZeroConverter
    Implements IValueConverter

#Region "Converter"
    ''' <summary>
    ''' Strings are replaced by their length, so "" counts as 0 and "abc" as 3.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String Then
            value = value.ToString.Length
        End If

        Dim Show As Boolean
        ' CInt rounds first, so 0.3 becomes 0 and counts as not positive, while 0.6 becomes 1 and
        ' counts as positive.
        If CInt(value) > 0.0001 Then
            Show = True
        Else
            Show = False
        End If

        ' With parameter "1" the result is inverted. An empty string is then shown rather than
        ' collapsed.
        If parameter = "1" Then
            Show = Not Show
        End If

        If targetType Is GetType(Visibility) Then
            If Show Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            Return Show
        End If
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' ConvertBack runs the forward conversion again rather than reversing it.
        Return Convert(value, targetType, parameter, culture)
    End Function
#End Region

End Class

''' <summary>
''' Replaces missing values with defaults for the binding target: 0 for Integer, False for Boolean.
''' A Visibility target becomes Visible only for a Boolean True and Collapsed otherwise, including
''' for Nothing.
''' </summary>
Public Class NullableConverter
    Implements IValueConverter

#Region "Converter"
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim GoodValue As Object = value

        If targetType Is GetType(Integer) And value Is Nothing Then
            GoodValue = 0
        End If
        If TypeOf value Is Integer? Then
            'Nullable integer
            If value Is Nothing Then
                GoodValue = 0
            End If
            GoodValue = CType(value, Integer?).Value
        End If

        If targetType Is GetType(Boolean) And value Is Nothing Then
            GoodValue = False
        End If
        If TypeOf value Is Boolean? Then
            'Nullable boolean
            If value Is Nothing Then
                GoodValue = False
            End If
            GoodValue = CType(value, Boolean?).Value
        End If

        ' This check runs after the nullable handling, so a Nothing Boolean has already become
        ' False and ends up Collapsed.
        If targetType Is GetType(Visibility) Then
            If TypeOf GoodValue Is Boolean AndAlso CType(GoodValue, Boolean) = True Then
                GoodValue = Visibility.Visible
            Else
                GoodValue = Visibility.Collapsed
            End If
        End If

        Return GoodValue
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Convert(value, targetType, parameter, culture)
    End Function
#End Region

End Class
#End Region

''' <summary>
''' Finds the local database file, rewrites the Data Source path of the connection string named
''' EntityName to point at it, and appends a diagnostic report to a log file.
''' </summary>
Public Class ConnectionStringHelper

#Region "Search & load database file"
    ''' <summary>
    ''' Holds the search pattern until a file is found, then that file's full path. Stays "unknown"
    ''' only if Setup fails before the search.
    ''' </summary>
    Public DatabaseFilePath As String = "unknown"

    Public Sub Setup(ByVal EntityName As String, ByVal OriginalConnectionString As String)
        Dim strb As New Text.StringBuilder

        Try
            strb.AppendLine("Computer: " & My.Computer.Name & " (" & My.Computer.Info.OSFullName & ")")

            'Get file info
            Dim LookFor As String = ""
            Dim FileInfo = GetDatabaseFile(LookFor)
            strb.AppendLine("EntityName: " & EntityName)
            strb.AppendLine("Search in: " & LookFor)
            DatabaseFilePath = LookFor

            If Not FileInfo Is Nothing Then
                Dim ExtraText As String = " (Exists, " & TB.Math.modMath.BytesToKbMbGb(FileInfo.Length) & ")"
                If Not FileInfo.Exists Then
                    ExtraText = " (Not found)"
                End If

                strb.AppendLine("Databasefile: " & FileInfo.FullName & ExtraText)
                DatabaseFilePath = FileInfo.FullName

                'Parse the connection string manually, set manually the path and overwrite original
                Dim ProviderSearchString = "Data Source=" & Chr(34)
                ' Only an occurrence after index 0 is accepted. Provider is then moved past the
                ' opening quote, so Substring(0, Provider) keeps everything up to and including
                ' that quote.
                Dim Provider = OriginalConnectionString.IndexOf(ProviderSearchString)
                If Provider > 0 Then
                    Provider += ProviderSearchString.Length

                    'Search for the end (") after the server name, search after the data source name
                    Dim EndPos = OriginalConnectionString.IndexOf(""""c, Provider + 1)

                    ' The text between the opening quote and the next quote is replaced by the
                    ' found file path. Example: ...Data Source="old.sdf";... becomes ...Data
                    ' Source="<full path>";..., with the closing quote kept from EndPos onward.
                    Dim NewConnectionString As String =
                        OriginalConnectionString.Substring(0, Provider) & FileInfo.FullName &
                        OriginalConnectionString.Substring(EndPos)

                    'Overwrite in configuration
                    Try
                        Dim connectionStringSection As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
                        'make the collection ReadWrite
                        For Each FieldInfo In connectionStringSection.GetType().BaseType.GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
                            If FieldInfo.Name = "bReadOnly" Then
                                Dim Value As Boolean = FieldInfo.GetValue(connectionStringSection)
                                FieldInfo.SetValue(connectionStringSection, False)
                            End If
                        Next

                        'First remove to force the correct one
                        Dim item = ConfigurationManager.ConnectionStrings.Item(EntityName)
                        Dim item2 = ConfigurationManager.ConnectionStrings.Item(0)

                        ' Any existing entry with the same name is removed first, so the Add that
                        ' follows does not clash with a duplicate key.
                        If Not item Is Nothing Then
                            ConfigurationManager.ConnectionStrings.Remove(item)
                        End If

                        Dim ProviderName = "System.Data.EntityClient"
                        Dim ConnectionStringSetting As New ConnectionStringSettings(EntityName, NewConnectionString, ProviderName)
                        ConfigurationManager.ConnectionStrings.Add(ConnectionStringSetting)
                    Catch ex As Exception
                        ex = ex

                        ' Configuration errors are only written to the report. Setup continues and
                        ' the log is still written.
                        strb.AppendLine("#Error(1) writing data into configuration: " & ex.Message)
                        If ex.InnerException IsNot Nothing Then
                            strb.AppendLine("#Error(2) writing data into configuration: " & ex.InnerException.Message)

                        End If

                    End Try
                End If

            Else
                strb.AppendLine("#Error in getting database file. NOT FOUND")
            End If

        Catch ex As Exception
            strb.AppendLine("#Error: " & ex.Message)
        End Try

        'Write info to the log file
        Try
            Dim logfile As New IO.FileInfo(TB.SystemMain.modSystem.AppPath & "ConnectionStringHelper.log")
            strb.AppendLine("")
            If logfile.Exists Then
                ' Once the log is larger than 1 MiB (1048576 bytes) it is deleted and starts over.
                ' The report is then appended with a timestamp, and any write failure is ignored.
                If logfile.Length > 1048576 Then
                    'Delete
                    Try
                        logfile.Delete()
                    Catch ex As Exception
                    End Try
                End If
            End If
            My.Computer.FileSystem.WriteAllText(logfile.FullName, strb.ToString & " (" & Date.Now.ToString & ")" & vbCrLf, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first .sdf file found, or Nothing if there is none. LookForPath is an output
    ''' that describes where the search was made, for logging.
    ''' </summary>
    Public Function GetDatabaseFile(ByRef LookForPath As String) As IO.FileInfo
        'Get current language installed
        Dim Result As IO.FileInfo = Nothing
        Dim CurrentLanguage = "en"
        Try
            If Not clsSimpleDatabase.LanguageItem Is Nothing Then
                ' Only "de" switches the language. Any other selected language, or an error
                ' reading it, keeps "en".
                If clsSimpleDatabase.LanguageItem.SelectedLanguageItem.LanguageShortIndicator = "de" Then CurrentLanguage = "de"
            End If
        Catch ex As Exception
        End Try

        Dim DirPath As IO.DirectoryInfo

        'Use the user document folder
        DirPath = New IO.DirectoryInfo(TB.SystemMain.modSystem.DocumentPath)

        Dim MyFiles As New List(Of String)

        'Search for LOCAL database file
        LookForPath = DirPath.FullName & "..\database2013-" & CurrentLanguage & "*.sdf"
        If DirPath.Exists Then
            ' The documents folder is searched recursively for files for the current language
            ' only, for example database2013-de*.sdf.
            MyFiles.AddRange(My.Computer.FileSystem.GetFiles(DirPath.FullName, FileIO.SearchOption.SearchAllSubDirectories, "database2013-" & CurrentLanguage & "*.sdf"))
        End If

        'No files in directory found => search in the application folder
        If MyFiles.Count = 0 Then
            Dim AppDirPath As New IO.DirectoryInfo(TB.SystemMain.modSystem.AppPath)
            If AppDirPath.Exists Then
                ' The fallback search in the application folder drops the language suffix, so a
                ' file for any language can be picked here.
                MyFiles.AddRange(My.Computer.FileSystem.GetFiles(AppDirPath.FullName, FileIO.SearchOption.SearchAllSubDirectories, "database2013*.sdf"))
            End If
        End If

        If MyFiles.Count > 0 Then
            Result = New IO.FileInfo(MyFiles(0))
        End If

        Return Result
    End Function
#End Region

End Class
