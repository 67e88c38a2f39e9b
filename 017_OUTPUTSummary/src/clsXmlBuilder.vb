' Persists settings and Windows Forms control state in an XML file whose root is Settings, with a
' Header element recording creation, modification and access details, and reads them back as
' single values, control states or a flat list. One XmlDocument per instance is the shared state:
' StartSaveSettings or StartLoadSettings load it, Modify, ReadSingleValue, WriteControl and
' ReadControl work on it, and EndSaveSettings or EndLoadSettings write it to disk and set it to
' Nothing. Modify and ReadSingleValue open and close the file themselves when no document is
' loaded, so they work alone or between a Start and End call; WriteControl and ReadControl need a
' document already loaded. Access per file name is coordinated through shared ManualResetEvent
' objects that a caller resets on entry and sets on exit. Option Compare Text makes every = and <>
' string comparison here case-insensitive.
Option Compare Text

Imports System.Windows

Public Class clsXmlBuilder
	''' <summary>
	''' Single document shared by every method of an instance; Modify and ReadSingleValue take
	''' Nothing as the sign that they must open and close the file themselves.
	''' </summary>
	Private XmlDoc As System.Xml.XmlDocument
	''' <summary>
	''' Time of the last header refresh in SetModifyedFlag; it starts at DateTime.MinValue, so the
	''' first refresh on an instance always runs.
	''' </summary>
	Private OldModifyDate As DateTime
	Private SystemGlobalizationNumberFormatInfo As New System.Globalization.NumberFormatInfo
	''' <summary>
	''' Decimal separator used by StringToValue; empty means not determined yet, and the first call
	''' fills it from the current culture.
	''' </summary>
	Public CurrencyDecimalSeparator As String = ""
	''' <summary>
	''' When False, a failed lookup in ReadSingleValue shows a message box with the arguments and
	''' the calling methods.
	''' </summary>
	Public HideError As Boolean

    ''' <summary>
    ''' Minimum number of seconds between two header refreshes in SetModifyedFlag; calls that come
    ''' sooner leave the header untouched.
    ''' </summary>
    Private _TimeForModificationSeconds As Integer = 30
    Public Property TimeForModificationSeconds() As Integer
        Get
            Return _TimeForModificationSeconds
        End Get
        Set(ByVal value As Integer)
            _TimeForModificationSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' When True, ReadSingleValue writes the document back after a read it opened itself, which
    ''' saves the refreshed Accessed entries.
    ''' </summary>
    Private _SaveModifyFlagAfterReadSingleValue As Boolean = True
    Public Property SaveModifyFlagAfterReadSingleValue() As Boolean
        Get
            Return _SaveModifyFlagAfterReadSingleValue
        End Get
        Set(ByVal value As Boolean)
            _SaveModifyFlagAfterReadSingleValue = value
        End Set
    End Property

    ''' <summary>
    ''' Only its CodePage is inspected, in CreateNewXmlFile, to pick the declaration of a newly
    ''' created file.
    ''' </summary>
    Private _Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1") ' 1200 = unicode
    Public Property Encoding() As System.Text.Encoding
        Get
            Return _Encoding
        End Get
        Set(ByVal value As System.Text.Encoding)
            _Encoding = value
        End Set
    End Property

#Region "Multithread"
    ''' <summary>
    ''' One event per file name, created lazily and never removed. Keys use the default Dictionary
    ''' comparer, which is ordinal and case-sensitive regardless of Option Compare Text, so two
    ''' spellings of the same path get separate events.
    ''' </summary>
    Public Shared _LMutexItems As System.Collections.Generic.Dictionary(Of String, Threading.ManualResetEvent) = Nothing
    ''' <summary>
    ''' Milliseconds Modify waits for another holder of the same file's event; the read methods wait
    ''' 10000. After the timeout the caller continues anyway.
    ''' </summary>
    Private Shared MaximumLockerWaitTime As Integer = 30000
    ''' <summary>
    ''' Returns the event for FileName, creating it in the signaled state so the first caller passes
    ''' at once. Callers SyncLock the event, wait on it, Reset it to hold off others and Set it
    ''' again when done; locking on the type object serializes creation of the dictionary and of its
    ''' entries.
    ''' </summary>
    Public Shared Function MutexWaiter(ByVal FileName As String) As Threading.ManualResetEvent
        SyncLock GetType(clsXmlBuilder)
            If _LMutexItems Is Nothing Then _LMutexItems = New System.Collections.Generic.Dictionary(Of String, Threading.ManualResetEvent)
            If Not _LMutexItems.ContainsKey(FileName) Then
                Dim MutexItem As New Threading.ManualResetEvent(True)
                _LMutexItems.Add(FileName, MutexItem)
            End If
            Return _LMutexItems(FileName)
        End SyncLock
    End Function
#End Region
    ''' <summary>
    ''' Datei aufmachen
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    Public Function StartSaveSettings(ByVal FileName As String, ByVal OverWriteIfExisting As Boolean) As Boolean
        ' Opens FileName for writing: with OverWriteIfExisting True an existing file is first
        ' renamed to a backup, a missing file is created with a fresh header, and the file is
        ' loaded into XmlDoc. Returns True only when the load succeeded; creation and load errors
        ' are swallowed, and a null or empty FileName returns False without touching XmlDoc.
        Dim FileExists As Boolean = False

        If String.IsNullOrEmpty(FileName) = False Then
            Dim Finfo As New System.IO.FileInfo(FileName)
            ' The backup keeps the folder and base name and appends the current tick count, e.g.
            ' Settings.xml becomes Settings_<ticks>.bak in the same folder, so repeated calls do
            ' not collide.
            Dim FinfoBak As New System.IO.FileInfo(System.IO.Path.Combine(Finfo.Directory.FullName, System.IO.Path.GetFileNameWithoutExtension(Finfo.Name) & "_" & Date.Now.Ticks.ToString & ".bak"))
            If OverWriteIfExisting = True Then
                If System.IO.File.Exists(FileName) Then
                    ' Renaming instead of deleting keeps the old content recoverable until the new
                    ' file has loaded; with the file gone, the code below creates a new one
                    ' holding only a header.
                    System.IO.File.Move(Finfo.FullName, FinfoBak.FullName)
                End If
            End If

            ' XmlDoc must be assigned before CreateNewXmlFile, which builds the new file inside
            ' this same document.
            XmlDoc = New System.Xml.XmlDocument
            Try
                ' Refresh makes Exists reflect the rename above; the second Refresh picks up the
                ' file just created.
                Finfo.Refresh()
                If Finfo.Exists = False Then
                    CreateNewXmlFile(Finfo.FullName)
                End If
                Finfo.Refresh()
            Catch ex As Exception

            End Try
            
            Try
                If Finfo.Exists Then
                    ' Load replaces whatever CreateNewXmlFile put into XmlDoc with the content as
                    ' saved on disk.
                    XmlDoc.Load(Finfo.FullName)
                    FileExists = True
                End If
            Catch ex As Exception

            End Try


            ' A backup exists only after a rename in this call. When the file loaded, the backup
            ' goes to the recycle bin; otherwise it is moved back to FileName.
            If FinfoBak.Exists = True Then

                If FileExists = True Then
                    Try

                        ' OnlyErrorDialogs means a failing delete can still show a system dialog;
                        ' an exception is caught and ignored.
                        My.Computer.FileSystem.DeleteFile(FinfoBak.FullName,
                                                          Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                                                          Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                    Catch ex As Exception

                        ex = ex
                    End Try
                Else
                    Try
                        System.IO.File.Move(FinfoBak.FullName, Finfo.FullName)
                    Catch ex As Exception

                        ex = ex
                    End Try
                End If

            End If


        End If

        Return FileExists
    End Function
    ''' <summary>
    ''' Dateiinhalt holen
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartLoadSettings(ByVal FileName As String) As Boolean
        ' Loads FileName into a new XmlDoc. Returns False for a null, empty or missing name and
        ' leaves XmlDoc unchanged then; a load error propagates, which is why GetFullFile and
        ' ReadSingleValue clear XmlDoc and rethrow around this call.
        If FileName Is Nothing OrElse FileName.Length = 0 Then
            Return False
        End If

        If System.IO.File.Exists(FileName) = False Then Return False
        XmlDoc = New System.Xml.XmlDocument
        XmlDoc.Load(FileName)
        Return True
    End Function
    ''' <summary>
    ''' Neue Datei anlegen
    ''' </summary>
    ''' <param name="FileName"></param>
    Private Sub CreateNewXmlFile(ByVal FileName As String)
        ' Code page 1200 selects a UTF-16 declaration, every other encoding an ISO-8859-1 one;
        ' XmlDocument.Save encodes the file according to this declaration. The root is an empty
        ' Settings element until the header is added.
        If Encoding.CodePage = 1200 Then ' unicode
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If
        WriteHeader()
        XmlDoc.Save(FileName)
    End Sub
    ''' <summary>
    ''' Standardheader
    ''' </summary>
    Private Sub WriteHeader()
        ' Builds one Header element with a child per item, each carrying Created, Modified and
        ' Accessed attributes that start with the same value; SetModifyedFlag later refreshes
        ' Modified and Accessed, while Created keeps its first value.
        With XmlDoc
            Dim LElm As System.Xml.XmlElement = .CreateElement("Header")
            Dim LElmSub As System.Xml.XmlElement


            LElmSub = .CreateElement("Date")
            AddAttribut(LElmSub, "Created", Now.ToString)
            AddAttribut(LElmSub, "Modified", Now.ToString)
            AddAttribut(LElmSub, "Accessed", Now.ToString)
            LElm.AppendChild(LElmSub)


            ' Computer and operating system entries are written only when My.Computer is
            ' available; SetModifyedFlag applies the same condition when refreshing them.
            If My.Computer IsNot Nothing Then
                LElmSub = .CreateElement("Computer_Name")
                AddAttribut(LElmSub, "Created", My.Computer.Name)
                AddAttribut(LElmSub, "Modified", My.Computer.Name)
                AddAttribut(LElmSub, "Accessed", My.Computer.Name)
                LElm.AppendChild(LElmSub)

                LElmSub = .CreateElement("Operating_System")
                AddAttribut(LElmSub, "Created", My.Computer.Info.OSFullName)
                AddAttribut(LElmSub, "Modified", My.Computer.Info.OSFullName)
                AddAttribut(LElmSub, "Accessed", My.Computer.Info.OSFullName)
                LElm.AppendChild(LElmSub)


                LElmSub = .CreateElement("Operating_Version")
                AddAttribut(LElmSub, "Created", My.Computer.Info.OSVersion)
                AddAttribut(LElmSub, "Modified", My.Computer.Info.OSVersion)
                AddAttribut(LElmSub, "Accessed", My.Computer.Info.OSVersion)
                LElm.AppendChild(LElmSub)
            End If

            ' Software entries are skipped when the assembly information cannot be read.
            Dim Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = GetApplicationInfo()
            If Info IsNot Nothing Then
                LElmSub = .CreateElement("Software_Name")
                AddAttribut(LElmSub, "Created", Info.ProductName)
                AddAttribut(LElmSub, "Modified", Info.ProductName)
                AddAttribut(LElmSub, "Accessed", Info.ProductName)
                LElm.AppendChild(LElmSub)

                LElmSub = .CreateElement("Software_Version")
                AddAttribut(LElmSub, "Created", Info.Version.ToString)
                AddAttribut(LElmSub, "Modified", Info.Version.ToString)
                AddAttribut(LElmSub, "Accessed", Info.Version.ToString)
                LElm.AppendChild(LElmSub)

                LElmSub = .CreateElement("Software_DirectoryPath")
                AddAttribut(LElmSub, "Created", Info.DirectoryPath)
                AddAttribut(LElmSub, "Modified", Info.DirectoryPath)
                AddAttribut(LElmSub, "Accessed", Info.DirectoryPath)
                LElm.AppendChild(LElmSub)
            End If

            ' Appended to the root, so in a new file Header is the first child of Settings.
            .DocumentElement.AppendChild(LElm)
        End With
    End Sub
    Private Function GetApplicationInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        ' Returns Nothing on any failure instead of throwing, so the header code can test for it.
        Dim Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = Nothing
        Try
            Dim oAsm As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
            ' The executing assembly replaces the entry assembly, so the details describe the
            ' assembly holding this class rather than the application that started it.
            oAsm = System.Reflection.Assembly.GetExecutingAssembly()
            Info = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(oAsm)
        Catch ex As Exception

        End Try
        Return Info
    End Function
    Private Sub AddElement(ByVal XmlElement As System.Xml.XmlElement, ByVal Key As String, ByVal Value As String)

        ' CreateNode takes its third argument as a namespace URI, so Value becomes the new child
        ' element's namespace, not its text.
        Dim LBaseNode As System.Xml.XmlNode = XmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Key, Value)
        XmlElement.AppendChild(LBaseNode)

    End Sub
    Private Sub AddAttribut(ByVal XmlElement As System.Xml.XmlElement, ByVal Key As String, ByVal Value As String)

        Dim LBaseNode As System.Xml.XmlNode = XmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Key, Value)
        ' SetAttribute adds the attribute or replaces its value if Key already exists, so writing
        ' the same attribute twice keeps one entry with the last value.
        XmlElement.SetAttribute(Key, Value)

    End Sub
    ''' <summary>
    ''' Einen eintrag in die XML datei schreiben
    ''' </summary>
    ''' <param name="FileName">Speicherpfad</param>
    ''' <param name="BaseKey">Basiselement (Oberster Knoten)</param>
    ''' <param name="ControlName">Objektnamen die man ablegen will</param>
    ''' <param name="AttributName">Zu Steuerndes Element</param>
    ''' <param name="Value">Wert des Elements</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Modify(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByVal Value As String) As Boolean
        ' Sets one attribute at Settings/BaseKey/ControlName, creating the elements as needed, and
        ' returns True when the value was set. With no document loaded it opens FileName itself,
        ' marks the header modified, then saves and releases the document; with a document already
        ' loaded the change stays in memory until the caller runs EndSaveSettings. Exceptions are
        ' swallowed and show only as a False result.
        Dim LWaiter As Threading.ManualResetEvent = MutexWaiter(FileName)
        SyncLock LWaiter
            ' Waits until the file's event is set or the timeout passes, then Reset makes later
            ' callers wait until the Set at the end; the SyncLock makes wait and Reset one step
            ' per event.
            LWaiter.WaitOne(MaximumLockerWaitTime)
            LWaiter.Reset()
        End SyncLock

        Dim ChangeOk As Boolean = False
        Try

            ' True means the caller owns the open document; False means this call opened it and
            ' has to save it.
            Dim haveToHopeForTheBest As Boolean = True
            If XmlDoc Is Nothing Then
                haveToHopeForTheBest = False
                StartSaveSettings(FileName, False)

                Call SetModifyedFlag(True)
            End If

            ' An XML name cannot start with a digit, so names beginning with one get an "A"
            ' prefix, and spaces become underscores. An empty BaseKey or ControlName gets no
            ' prefix; the lookup or element creation then fails, the inner Catch absorbs it and
            ' False is returned.
            If BaseKey.Length > 0 AndAlso SELREREX.String.modString.IsNumeric(BaseKey.Substring(0, 1)) Then BaseKey = "A" & BaseKey
            If ControlName.Length > 0 AndAlso SELREREX.String.modString.IsNumeric(ControlName.Substring(0, 1)) Then ControlName = "A" & ControlName

            ' All three names get underscores for spaces, e.g. "My Form" becomes My_Form;
            ' ReadSingleValue applies the same mapping, so reads find what this writes.
            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")

            With XmlDoc
                Try

                    ' The path starts at the root element whatever its name; only when this lookup
                    ' returns nothing is the element path built below.
                    Dim node As Xml.XmlNode = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")


                    If node Is Nothing Then
                        'must write new Node

                        Dim Settings As System.Xml.XmlElement = .Item("Settings")
                        ' Existing BaseKey and ControlName elements are reused, so repeated writes
                        ' add attributes to one element instead of creating duplicates.
                        Dim BaseElement As System.Xml.XmlElement = Settings.Item(BaseKey)
                        If BaseElement Is Nothing Then
                            BaseElement = .CreateElement(BaseKey)
                        End If

                        Dim ControlElement As System.Xml.XmlElement = BaseElement.Item(ControlName)
                        If ControlElement Is Nothing Then
                            ControlElement = .CreateElement(ControlName)
                        End If
                        AddAttribut(ControlElement, AttributName, Value)
                        ' AppendChild on a node that already has this parent moves it to the end
                        ' rather than copying it, so reused elements are reordered, not
                        ' duplicated.
                        BaseElement.AppendChild(ControlElement)
                        .DocumentElement.AppendChild(BaseElement)

                        ChangeOk = True
                    Else
                        ' If the found node lacks the attribute, GetNamedItem returns Nothing; the
                        ' resulting exception is caught and False is returned.
                        node.Attributes.GetNamedItem(AttributName).Value = Value
                        ChangeOk = True
                    End If

                Catch ex As Exception

                End Try

            End With

            ' Saves only a document this call opened; EndSaveSettings also sets XmlDoc to Nothing.
            If haveToHopeForTheBest = False Then
                Call EndSaveSettings(FileName)
            End If

        Catch ex As Exception
        End Try

        ' Set runs after both Catch blocks, so an exception never leaves other callers waiting out
        ' the full timeout.
        MutexWaiter(FileName).Set()

        Return ChangeOk

    End Function

    ''' <summary>
    ''' Same as the two-argument overload with duplicates kept.
    ''' </summary>
    Public Function GetFullFile(ByVal FileName As String) As List(Of String)
        Return GetFullFile(FileName, False)
    End Function

    ''' <summary>
    ''' Returns every attribute in the file as "parent;element;attribute;value", or an empty list
    ''' when the file is missing or cannot be read. It loads the file into XmlDoc, refreshes the
    ''' Accessed header entries, saves through EndLoadSettings and leaves XmlDoc as Nothing, so a
    ''' document opened earlier with StartSaveSettings is replaced and its unsaved changes are lost.
    ''' </summary>
    Public Function GetFullFile(ByVal FileName As String, ByVal RemoveDoubleEntries As Boolean) As List(Of String)
        Dim LWaiter As Threading.ManualResetEvent = MutexWaiter(FileName)
        SyncLock LWaiter
            LWaiter.WaitOne(10000)
            LWaiter.Reset()
        End SyncLock

        Dim LResult As New System.Collections.Generic.List(Of String)
        ' Holds each emitted line as a key for fast duplicate checks; the stored value is Nothing.
        Dim LHash As New System.Collections.Generic.Dictionary(Of String, Object)

        Try

            If System.IO.File.Exists(FileName) = True Then
                Try
                    Call StartLoadSettings(FileName)
                Catch
                    ' Clearing XmlDoc keeps a later Modify or ReadSingleValue from working on a
                    ' document left by an earlier call; the rethrow lands in the outer Catch,
                    ' which returns the empty list.
                    XmlDoc = Nothing
                    Throw
                End Try
                Call SetModifyedFlag(False)

                Dim LetzterAppName As String = ""
                Dim LetzterBaseElement As String = ""
                Dim LetzterControlName As String = ""

                ' GetElementsByTagName("*") yields every element in document order, root included.
                ' Each attribute is reached once from its grandparent through the grandchild loop
                ' and again from its parent through the LBase.Attributes loop, which is what
                ' RemoveDoubleEntries filters. Example: Settings/Control/btnOk with Use="True"
                ' gives Control;btnOk;Use;True both while visiting Settings and while visiting
                ' Control.
                Dim NodeList As System.Xml.XmlNodeList = XmlDoc.GetElementsByTagName("*")
                For Each LElement As System.Xml.XmlNode In NodeList
                    LetzterAppName = "" : LetzterBaseElement = "" : LetzterControlName = "" : LetzterControlName = ""

                    For Each LBase As System.Xml.XmlNode In LElement.ChildNodes ' ControlElement
                        LetzterAppName = LBase.ParentNode.Name
                        LetzterBaseElement = LBase.Name

                        If LBase IsNot Nothing AndAlso LBase.ChildNodes IsNot Nothing Then
                            For Each LAttributeElement As System.Xml.XmlNode In LBase.ChildNodes
                                ' Text and comment nodes have no attribute collection and are
                                ' skipped.
                                If LAttributeElement.Attributes Is Nothing Then Continue For

                                LetzterAppName = LAttributeElement.ParentNode.Name
                                LetzterBaseElement = LAttributeElement.Name

                                For Each LAttributeElement2 As System.Xml.XmlAttribute In LAttributeElement.Attributes

                                    LetzterControlName = LAttributeElement2.Name

                                    Dim LValue As String = LAttributeElement2.Value
                                    ' A null value is written as an empty string so each line
                                    ' always has four fields.
                                    If LValue Is Nothing Then LValue = String.Empty
                                    If RemoveDoubleEntries = True Then
                                        Dim SH As String = LetzterAppName & ";" & LetzterBaseElement & ";" & LetzterControlName & ";" & LValue
                                        If LHash.ContainsKey(SH) = False Then
                                            LResult.Add(SH)
                                            LHash.Add(SH, Nothing)
                                        End If
                                    Else
                                        LResult.Add(LetzterAppName & ";" & LetzterBaseElement & ";" & LetzterControlName & ";" & LValue)

                                    End If
                                Next

                            Next
                        End If


                        ' Skips text and comment children of LElement the same way.
                        If LBase.Attributes Is Nothing Then Continue For
                        For Each LAttributeElement As System.Xml.XmlAttribute In LBase.Attributes

                            LetzterControlName = LAttributeElement.Name

                            Dim LValue As String = LAttributeElement.Value
                            If LValue Is Nothing Then LValue = String.Empty
                            If RemoveDoubleEntries = True Then

                                Dim SH As String = LetzterAppName & ";" & LetzterBaseElement & ";" & LetzterControlName & ";" & LValue
                                If LHash.ContainsKey(SH) = False Then
                                    LResult.Add(SH)
                                    LHash.Add(SH, Nothing)
                                End If


                            Else
                                Dim SH As String = LetzterAppName & ";" & LetzterBaseElement & ";" & LetzterControlName & ";" & LValue
                                LResult.Add(SH)


                            End If
                        Next

                    Next
                Next

                ' Saves the refreshed Accessed entries back to the file and sets XmlDoc to
                ' Nothing.
                Call EndLoadSettings(FileName)
            End If


        Catch ex As Exception

        End Try
        ' Set runs even after an error, so the next caller on this file does not wait out its
        ' 10000 ms.
        MutexWaiter(FileName).Set()
        Return LResult
    End Function
    ''' <summary>
    ''' Wert aus XML lesen, falls nicht gefunden, dann übergebenen DefaultValue wiedergeben
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="BaseKey"></param>
    ''' <param name="ControlName"></param>
    ''' <param name="AttributName"></param>
    ''' <param name="Value"></param>
    ''' <param name="DefaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String, ByVal DefaultValue As String) As Boolean
        ' Value receives DefaultValue only when nothing was found; otherwise it holds the stored
        ' string.
        Dim Result As Boolean = ReadSingleValue(FileName, BaseKey, ControlName, AttributName, Value)
        If Result = False Then
            Value = DefaultValue
        End If
        Return Result
    End Function
    ''' <summary>
    '''<param name="FileName">Datei die gelesen werden soll</param>
    '''<param name="BaseKey">Basis conrol</param>
    '''<param name="ControlName">Control</param>
    '''<param name="AttributName">Attribut</param>
    '''<param name="Value">Value als string</param>
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String) As Boolean

        ' Reads attribute AttributName of Settings/BaseKey/ControlName into Value and returns True
        ' when it exists; Value is left unchanged otherwise. With a document already loaded the
        ' in-memory state is read, not the file; without one it loads FileName and afterwards
        ' saves and releases it or only releases it, depending on
        ' SaveModifyFlagAfterReadSingleValue. A missing file returns False without loading
        ' anything, and an empty BaseKey makes Substring throw into the outer Catch, also giving
        ' False.
        Dim LWaiter As Threading.ManualResetEvent = MutexWaiter(FileName)
        SyncLock LWaiter
            LWaiter.WaitOne(10000)
            LWaiter.Reset()
        End SyncLock
        Dim ValueFound As Boolean = False
        Try

            Dim haveToHopeForTheBest As Boolean = True
            If IO.File.Exists(FileName) = True Then

                If XmlDoc Is Nothing Then
                    haveToHopeForTheBest = False
                    Try
                        StartLoadSettings(FileName)
                    Catch
                        XmlDoc = Nothing
                        Throw
                    End Try
                    ' False refreshes only the Accessed entries of the header, and only when the
                    ' interval has passed.
                    Call SetModifyedFlag(False)
                End If
                ' BaseKey and ControlName get the same digit prefix as in Modify.
                If SELREREX.String.modString.IsNumeric(BaseKey.Substring(0, 1)) Then BaseKey = "A" & BaseKey
                If ControlName.Length > 0 AndAlso SELREREX.String.modString.IsNumeric(ControlName.Substring(0, 1)) Then ControlName = "A" & ControlName


                BaseKey = BaseKey.Replace(" ", "_")
                ControlName = ControlName.Replace(" ", "_")
                AttributName = AttributName.Replace(" ", "_")

                With XmlDoc
                    Try

                        ' Unlike Modify, no predicate is used: the first ControlName under the
                        ' first BaseKey in document order decides.
                        Dim node As System.Xml.XmlNode = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName)

                        ' Each guard turns a missing element, an element without attributes or a
                        ' missing attribute into a plain not-found result instead of an exception.
                        If node IsNot Nothing AndAlso node.Attributes IsNot Nothing AndAlso node.Attributes.Count > 0 AndAlso node.Attributes(AttributName) IsNot Nothing Then
                            Value = node.Attributes(AttributName).Value
                            ValueFound = True
                        End If
                    Catch ex As Exception
                        If HideError = False Then
                            Dim txt As New System.Text.StringBuilder
                            txt.AppendLine("")
                            txt.AppendLine("FileName: " & FileName & ", BaseKey: " & BaseKey & ", ControlName: " & ControlName & ", AttributName: " & AttributName & ", Value: " & Value)
                            ' Adds up to six calling methods, from the one that called
                            ' GetCallingMethodeString outward, to locate the failing caller.
                            For i As Integer = 0 To 5
                                txt.AppendLine(GetCallingMethodeString(i))
                            Next
                            System.Windows.Forms.MessageBox.Show(ex.Message & txt.ToString)
                        End If
                    End Try

                End With
                ' With SaveModifyFlagAfterReadSingleValue False, a document loaded here is
                ' released without being written back.
                If haveToHopeForTheBest = False AndAlso SaveModifyFlagAfterReadSingleValue = True Then
                    Call EndLoadSettings(FileName)
                ElseIf haveToHopeForTheBest = False Then
                    ' Released without saving, so the next call reloads the file instead of
                    ' reading this copy.
                    XmlDoc = Nothing
                End If


            End If

        Catch ex As Exception

        End Try

        ' Releases waiters on this file whether or not the read succeeded.
        MutexWaiter(FileName).Set()

        Return ValueFound
    End Function
    ''' <summary>
    ''' Speichern der Standardinfo
    ''' </summary>
    ''' <param name="SaveFlag">Gibt an ob gespeichen oder geladen wird</param>
    Private Sub SetModifyedFlag(ByVal SaveFlag As Boolean)
        ' Refreshes header entries to the current time, computer, operating system and software:
        ' SaveFlag True updates Modified and Accessed, False only Accessed, and only attributes
        ' already present are changed. Calls within TimeForModificationSeconds of the last refresh
        ' do nothing; with the default 30, after a refresh at second 0 a call at second 20 is a
        ' no-op while one at second 31 runs. The interval is tracked per instance, not per file.
        Dim NewModifyDate As Date = Now
        If NewModifyDate.Subtract(OldModifyDate).TotalSeconds >= TimeForModificationSeconds AndAlso XmlDoc IsNot Nothing Then
            With XmlDoc
                If .DocumentElement IsNot Nothing Then

                    Dim node As System.Xml.XmlNode = .DocumentElement.SelectSingleNode("/*/Header/Date")
                    If SaveFlag = True AndAlso node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Modified") IsNot Nothing Then
                        node.Attributes("Modified").Value = Now.ToString
                    End If
                    If node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Accessed") IsNot Nothing Then
                        node.Attributes("Accessed").Value = Now.ToString
                    End If

                    If My.Computer IsNot Nothing Then
                        node = .DocumentElement.SelectSingleNode("/*/Header/Computer_Name")
                        If SaveFlag = True AndAlso node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Modified") IsNot Nothing Then
                            node.Attributes("Modified").Value = My.Computer.Name
                        End If
                        If node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Accessed") IsNot Nothing Then
                            node.Attributes("Accessed").Value = My.Computer.Name
                        End If

                        node = .DocumentElement.SelectSingleNode("/*/Header/Operating_System")
                        If SaveFlag = True AndAlso node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Modified") IsNot Nothing Then
                            node.Attributes("Modified").Value = My.Computer.Info.OSFullName
                        End If
                        If node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Accessed") IsNot Nothing Then
                            node.Attributes("Accessed").Value = My.Computer.Info.OSFullName
                        End If

                        node = .DocumentElement.SelectSingleNode("/*/Header/Operating_Version")
                        If SaveFlag = True AndAlso node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Modified") IsNot Nothing Then
                            node.Attributes("Modified").Value = My.Computer.Info.OSVersion
                        End If
                        If node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Accessed") IsNot Nothing Then
                            node.Attributes("Accessed").Value = My.Computer.Info.OSVersion
                        End If

                    End If

                    Dim Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = GetApplicationInfo()
                    If Info IsNot Nothing Then
                        node = .DocumentElement.SelectSingleNode("/*/Header/Software_Name")
                        If SaveFlag = True AndAlso node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Modified") IsNot Nothing Then
                            node.Attributes("Modified").Value = Info.ProductName
                        End If
                        If node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Accessed") IsNot Nothing Then
                            node.Attributes("Accessed").Value = Info.ProductName
                        End If


                        node = .DocumentElement.SelectSingleNode("/*/Header/Software_Version")
                        If SaveFlag = True AndAlso node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Modified") IsNot Nothing Then
                            node.Attributes("Modified").Value = Info.Version.ToString
                        End If
                        If node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Accessed") IsNot Nothing Then
                            node.Attributes("Accessed").Value = Info.Version.ToString
                        End If

                        node = .DocumentElement.SelectSingleNode("/*/Header/Software_DirectoryPath")
                        If SaveFlag = True AndAlso node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Modified") IsNot Nothing Then
                            node.Attributes("Modified").Value = Info.DirectoryPath
                        End If
                        If node IsNot Nothing AndAlso node.Attributes.GetNamedItem("Accessed") IsNot Nothing Then
                            node.Attributes("Accessed").Value = Info.DirectoryPath
                        End If

                    End If

                    ' The timestamp advances only when the document had a root, so a call on an
                    ' empty document does not delay the next refresh.
                    OldModifyDate = NewModifyDate
                End If

            End With
        End If
    End Sub
    ''' <summary>
    ''' Steuerelement speichern
    ''' </summary>
    ''' <param name="Ctl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteControl(ByVal Ctl As Forms.Control) As Boolean
        ' Stores one Windows Forms control as Settings/Control/<control name> with Use, Type,
        ' Text, Enabled and Visible, plus Checked or Value for the types handled below. XmlDoc
        ' must already be loaded, e.g. by StartSaveSettings, or the DocumentElement access throws;
        ' nothing reaches disk until EndSaveSettings. The control name becomes the element name,
        ' so it has to be a valid XML name.
        Dim NotUse As Boolean = True
        ' Use is written as False when Tag is "NotUse" and True otherwise; Option Compare Text
        ' makes the match case-insensitive.
        If Ctl.Tag IsNot Nothing AndAlso Ctl.Tag.ToString = "NotUse" Then
            NotUse = False
        End If

        With XmlDoc
            ' Marks the header modified, subject to the TimeForModificationSeconds interval.
            Call SetModifyedFlag(True)
            ' Alten Knoten entfernen
            Dim node As System.Xml.XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            ' The old element is removed so the new one carries only current attributes; otherwise
            ' type-specific attributes from an earlier write would remain.
            If node IsNot Nothing Then
                node.ParentNode.RemoveChild(node)
                node = Nothing


            End If


            Dim Settings As System.Xml.XmlElement = .Item("Settings")
            Dim BaseElement As System.Xml.XmlElement = Settings.Item("Control")
            If BaseElement Is Nothing Then
                BaseElement = .CreateElement("Control")
            End If

            Dim ControlElement As System.Xml.XmlElement = .CreateElement(Ctl.Name)
            AddAttribut(ControlElement, "Use", NotUse.ToString)
            AddAttribut(ControlElement, "Type", Ctl.GetType.ToString)
            AddAttribut(ControlElement, "Text", Ctl.Text)
            AddAttribut(ControlElement, "Enabled", Ctl.Enabled.ToString)
            AddAttribut(ControlElement, "Visible", Ctl.Visible.ToString)

            ' Is GetType compares exact types, so a subclass of one of these controls stores only
            ' the common attributes.
            If Ctl.GetType Is GetType(System.Windows.Forms.RadioButton) Then
                Dim LRadiobox As System.Windows.Forms.RadioButton = CType(Ctl, System.Windows.Forms.RadioButton)
                AddAttribut(ControlElement, "Checked", LRadiobox.Checked.ToString)
            End If

            If Ctl.GetType Is GetType(System.Windows.Forms.CheckBox) Then
                Dim LRadiobox As System.Windows.Forms.CheckBox = CType(Ctl, System.Windows.Forms.CheckBox)
                AddAttribut(ControlElement, "Checked", LRadiobox.Checked.ToString)
            End If

            If Ctl.GetType Is GetType(System.Windows.Forms.TrackBar) Then
                Dim LTrackbar As System.Windows.Forms.TrackBar = CType(Ctl, System.Windows.Forms.TrackBar)
                AddAttribut(ControlElement, "Value", LTrackbar.Value.ToString)
            End If

            ' For list controls the selected index, not the item text, is stored; -1 means no
            ' selection.
            If Ctl.GetType Is GetType(System.Windows.Forms.ComboBox) Then
                Dim LCombobox As System.Windows.Forms.ComboBox = CType(Ctl, System.Windows.Forms.ComboBox)
                AddAttribut(ControlElement, "Value", LCombobox.SelectedIndex.ToString)
            End If
            If Ctl.GetType Is GetType(System.Windows.Forms.ListBox) Then
                Dim LListbox As System.Windows.Forms.ListBox = CType(Ctl, System.Windows.Forms.ListBox)
                AddAttribut(ControlElement, "Value", LListbox.SelectedIndex.ToString)
            End If

            BaseElement.AppendChild(ControlElement)
            ' Re-appending an existing Control element moves it to the end of Settings instead of
            ' duplicating it.
            .DocumentElement.AppendChild(BaseElement)
        End With


        Return True
    End Function
    ''' <summary>
    ''' Steuerelement lesen
    ''' </summary>
    ''' <param name="Ctl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadControl(ByVal Ctl As Forms.Control) As Boolean
        ' Restores a control from the Settings/Control/<name> element written by WriteControl;
        ' XmlDoc must already be loaded. Use False, or a Tag of "NOT_USE" in any letter case,
        ' skips restoring; Visible is never applied and Text only for a TextBox. Returns True
        ' whenever it completes, even when no element exists.
        Dim Show As Boolean = True

        With XmlDoc
            ' With False only the Accessed entries are refreshed.
            Call SetModifyedFlag(False)
            Dim CollectionNode As System.Xml.XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)

            If CollectionNode IsNot Nothing Then
                Try
                    ' A missing attribute makes GetNamedItem return Nothing and a bad value makes
                    ' Convert throw; either stops restoring this control at that step, leaving
                    ' earlier properties set and the error ignored.
                    Show = System.Convert.ToBoolean(CollectionNode.Attributes.GetNamedItem("Use").Value)
                    ' Zwang steuerelement ausblenden
                    If Ctl.Tag IsNot Nothing AndAlso Ctl.Tag.ToString = "NOT_USE" Then
                        Show = False
                    End If

                    If Show = True Then
                        Ctl.Enabled = System.Convert.ToBoolean(CollectionNode.Attributes.GetNamedItem("Enabled").Value)

                        If Ctl.GetType Is GetType(System.Windows.Forms.ListBox) Then
                            Dim LListbox As System.Windows.Forms.ListBox = CType(Ctl, System.Windows.Forms.ListBox)
                            ' The index must be in range for the items present, so the list has to
                            ' be filled before this call; -1 clears the selection.
                            LListbox.SelectedIndex = System.Convert.ToInt32(CollectionNode.Attributes.GetNamedItem("Value").Value)
                        End If

                        If Ctl.GetType Is GetType(System.Windows.Forms.ComboBox) Then
                            Dim LCombobox As System.Windows.Forms.ComboBox = CType(Ctl, System.Windows.Forms.ComboBox)
                            LCombobox.SelectedIndex = System.Convert.ToInt32(CollectionNode.Attributes.GetNamedItem("Value").Value)
                        End If

                        If Ctl.GetType Is GetType(System.Windows.Forms.TextBox) Then
                            CType(Ctl, System.Windows.Forms.TextBox).Text = CollectionNode.Attributes.GetNamedItem("Text").Value
                        End If

                        If Ctl.GetType Is GetType(System.Windows.Forms.RadioButton) Then
                            Dim LRadiobox As System.Windows.Forms.RadioButton = CType(Ctl, System.Windows.Forms.RadioButton)
                            LRadiobox.Checked = System.Convert.ToBoolean(CollectionNode.Attributes.GetNamedItem("Checked").Value)
                        End If

                        If Ctl.GetType Is GetType(System.Windows.Forms.CheckBox) Then
                            Dim LRadiobox As System.Windows.Forms.CheckBox = CType(Ctl, System.Windows.Forms.CheckBox)
                            LRadiobox.Checked = System.Convert.ToBoolean(CollectionNode.Attributes.GetNamedItem("Checked").Value)
                        End If

                        If Ctl.GetType Is GetType(System.Windows.Forms.TrackBar) Then
                            Dim LTrackbar As System.Windows.Forms.TrackBar = CType(Ctl, System.Windows.Forms.TrackBar)
                            ' A value outside Minimum..Maximum throws, and the Catch absorbs it.
                            LTrackbar.Value = System.Convert.ToInt32(CollectionNode.Attributes.GetNamedItem("Value").Value)
                        End If

                    End If
                Catch ex As Exception

                End Try
            End If

        End With


        Return True
    End Function
    ''' <summary>
    ''' Parses a number written with either '.' or ',' as decimal mark by mapping both to the
    ''' current culture's separator before converting; null, empty or unparsable input returns 0.
    ''' Example with separator ",": "1.5" becomes "1,5" and converts to 1.5.
    ''' </summary>
    Private Function StringToValue(ByVal Wort As String) As Single



        If CurrencyDecimalSeparator.Length = 0 Then
            CurrencyDecimalSeparator = GetDecimalSeparator()

        End If

        If Wort Is Nothing OrElse Wort.Length = 0 Then
            Return 0
        Else
            ' Einheitliches Trennzeichen, schonmal das "Punkt" entfernen
            Wort = Wort.Replace(".", CurrencyDecimalSeparator)
            Wort = Wort.Replace(",", CurrencyDecimalSeparator)
        End If

        Try
            Return System.Convert.ToSingle(Wort)
        Catch ex As Exception
            Return 0

        End Try

    End Function

    Private Function GetDecimalSeparator() As String
        ' Formats 1.1 with the current culture and takes the character between the digits, giving
        ' "." for "1.1" and "," for "1,1".
        Return CType(1.1, Single).ToString.Substring(1, 1)
    End Function
    ''' <summary>
    ''' Datei schließen
    ''' </summary>
    ''' <param name="FileName"></param>
    Public Sub EndSaveSettings(ByVal FileName As String)
        ' Writes XmlDoc to FileName, retrying for about 500 ms with 1 ms pauses, then sets XmlDoc
        ' to Nothing whether or not the save worked. If every attempt fails, a small window shows
        ' a warning for 20 seconds without blocking the caller.
        Dim FInfo As New System.IO.FileInfo(FileName)
        Dim SaveOK As Boolean
        Dim Count As Integer
        ' The whole attribute value is compared, so a file marked ReadOnly together with another
        ' flag such as Archive still goes through the save loop; only a file whose sole attribute
        ' is ReadOnly is skipped.
        If FInfo.Attributes <> IO.FileAttributes.ReadOnly Then

            Dim StartTime As Date = Date.Now
            Do
                If Date.Now.Subtract(StartTime).TotalMilliseconds > 500 Then Exit Do
                If SaveOK = True Then
                    Exit Do
                Else
                    Try
                        XmlDoc.Save(FileName)
                        SaveOK = True
                    Catch ex As Exception
                        Threading.Thread.Sleep(1)
                    End Try
                    Count += 1
                End If
            Loop
            If SaveOK = False Then
                Dim LForm As New System.Windows.Forms.Form
                Dim LLabel As New System.Windows.Forms.Label
                LLabel.AutoSize = True
                LLabel.Text = "#Warning (10989):clsXmlBuilder:EndSaveSettings: Could not save data in " & FileName
                LForm.Controls.Add(LLabel)
                LForm.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
                LForm.ClientSize = LForm.GetPreferredSize(LLabel.ClientSize)

                ' The timer carries the form in Tag so Tmr_Tick can close it; the 20000 ms
                ' interval sets how long the warning stays.
                Dim LTmr As New System.Windows.Forms.Timer With {
                        .Interval = 20000,
                        .Tag = LForm
                    }
                AddHandler LTmr.Tick, AddressOf Tmr_Tick
                LTmr.Start()

                LForm.Show()

            End If

        End If

        ' After this a write has to start again with StartSaveSettings, and Modify will open the
        ' file itself.
        XmlDoc = Nothing

    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs)
        ' Stopping before closing keeps the timer from firing again; any error while closing is
        ' ignored.
        Try
            Dim Tmr As System.Windows.Forms.Timer = CType(sender, System.Windows.Forms.Timer)
            Tmr.Stop()
            Dim LForm As System.Windows.Forms.Form = CType(Tmr.Tag, System.Windows.Forms.Form)
            LForm.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gibt den Namen der Methode zurück, welche die Methode aufgerufen hat, in der Get_Calling_Method() ausgeführt wurde.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethod(Optional ByVal index As Integer = 0) As System.Reflection.MethodBase
        ' Frame 0 is this method and frame 1 its caller, so index 0 returns the caller's caller;
        ' called through GetCallingMethodeString from ReadSingleValue, index 0 yields
        ' ReadSingleValue and each higher index one method further out. A stack too shallow for
        ' the index throws.
        Dim st As New System.Diagnostics.StackTrace

        If index < 0 Then
            Throw New ArgumentException("Index must not be a negative number.", "index")
        End If

        If st.GetFrames.Length <= 2 + index Then
            Throw New Exception("There aren't that much method calls.")
        End If

        Return st.GetFrame(2 + index).GetMethod()

    End Function
    Public Function GetCallingMethodeString(Optional ByVal Index As Integer = 0) As String
        Dim LMethodInfo As System.Reflection.MethodBase = GetCallingMethod(Index)
        ' Formats the method as full type name, a colon and the method name.
        Return LMethodInfo.DeclaringType.UnderlyingSystemType.FullName & ":" & LMethodInfo.Name
    End Function
    ''' <summary>
    ''' Datei schließen
    ''' </summary>
    ''' <param name="FileName"></param>
    Public Sub EndLoadSettings(ByVal FileName As String)
        ' Saves XmlDoc once unless the file's attributes are exactly ReadOnly, then sets XmlDoc to
        ' Nothing. On an XmlException the file is replaced by a new one holding only the header
        ' and the loop runs again, saving that new document, so the loaded content is not written
        ' in that case. Any other error, including XmlDoc being Nothing, ends the loop after a 1
        ' ms pause.
        Dim Count As Integer

        Do
            Try
                Dim FInfo As New System.IO.FileInfo(FileName)
                ' Count caps the saves at two: the first attempt and one after recreating the
                ' file.
                If FInfo.Attributes <> IO.FileAttributes.ReadOnly AndAlso Count <= 1 Then
                    XmlDoc.Save(FileName)
                End If
            Catch ex As System.Xml.XmlException
                Try
                    CreateNewXmlFile(FileName)
                    Count += 1
                    Continue Do
                Catch ex2 As Exception
                    Count += 1
                End Try
            Catch ex As Exception
                System.Threading.Thread.Sleep(1)
                Count += 1
            End Try
            Exit Do
        Loop

        XmlDoc = Nothing

    End Sub

End Class
