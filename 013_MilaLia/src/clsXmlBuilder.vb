' Stores settings in an XML file with a Settings root, a Header block of stamps, and
' BaseKey/ControlName elements whose attributes hold the values. A session loads the file into the
' shared XmlDoc through StartSaveSettings or StartLoadSettings. It is then read or changed through
' Modify, ReadSingleValue, WriteControl and ReadControl. It ends with EndSaveSettings or
' EndLoadSettings, which try to write the document back and then clear XmlDoc. Modify and
' ReadSingleValue open and close a session themselves when none is open, while WriteControl and
' ReadControl need one already open; per-file ManualResetEvent gates, shared by all instances,
' serialise Modify, ReadSingleValue and GetFullFile on the same file name. Option Compare Text
' makes string = comparisons here case-insensitive.
Option Compare Text
Imports System.Xml, System.IO, System.Text

Public Class clsXmlBuilder
    ''' <summary>
    ''' Document of the current session, Nothing between sessions; Modify and ReadSingleValue check
    ''' for Nothing to decide whether they must open and close the file themselves.
    ''' </summary>
    Private XmlDoc As XmlDocument
    ''' <summary>
    ''' Time of the last header refresh; it starts at Date.MinValue, so the first SetModifyedFlag
    ''' call always refreshes.
    ''' </summary>
    Private OldModifyDate As Date
    Private SystemGlobalizationNumberFormatInfo As Globalization.NumberFormatInfo = New Globalization.NumberFormatInfo
    ''' <summary>
    ''' Longest wait in milliseconds (30 s) that Modify blocks on a file's gate; GetFullFile and
    ''' ReadSingleValue use 10000 ms. WaitOne's result is not checked, so after a timeout the call
    ''' goes on regardless.
    ''' </summary>
    Private Shared MaximumLockerWaitTime As Integer = 30000 ' keep some seconds for the locker which prevents double load start.
    ''' <summary>
    ''' Decimal separator used by StringToValue; when left empty it is filled from the current
    ''' culture on first use.
    ''' </summary>
    Public CurrencyDecimalSeparator As String = ""
    Public HideError As Boolean
    ''' <summary>
    ''' Minimum seconds between two header refreshes by SetModifyedFlag; with 0 every call
    ''' refreshes.
    ''' </summary>
    Private _TimeForModificationSeconds As Integer = 30
    Property TimeForModificationSeconds As Integer
        Get
            Return _TimeForModificationSeconds
        End Get
        Set(value As Integer)
            _TimeForModificationSeconds = value
        End Set
    End Property

    Private _SaveModifyFlagAfterReadSingleValue As Boolean = True
    Property SaveModifyFlagAfterReadSingleValue As Boolean
        Get
            Return _SaveModifyFlagAfterReadSingleValue
        End Get
        Set(value As Boolean)
            _SaveModifyFlagAfterReadSingleValue = value
        End Set
    End Property
    ''' <summary>
    ''' Only the CodePage of this value is consulted, by CreateNewXmlFile: 1200 (UTF-16) gives a
    ''' UTF-16 declaration, any other value an ISO-8859-1 declaration. Loading an existing file
    ''' follows that file's own declaration.
    ''' </summary>
    Private _Encoding As Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
    Property Encoding() As Text.Encoding
        Get
            Return _Encoding
        End Get
        Set(value As Text.Encoding)
            _Encoding = value
        End Set
    End Property

    ''' <summary>
    ''' One gate event per file name, shared by all instances and never removed. Keys are compared
    ''' exactly, so two spellings of the same path get separate gates.
    ''' </summary>
    Public Shared _LMutexItems As Dictionary(Of String, System.Threading.ManualResetEvent) = Nothing ' Is partly untested. 
    ''' <summary>
    ''' Returns the gate for FileName, creating it signalled on first request so the first caller
    ''' passes at once. The class-wide SyncLock keeps two threads from adding the same key together.
    ''' </summary>
    Shared Function MutexWaiter(ByVal FileName As String) As System.Threading.ManualResetEvent
        SyncLock GetType(clsXmlBuilder)
        If _LMutexItems Is Nothing Then
            _LMutexItems = New Dictionary(Of String, Threading.ManualResetEvent)
        End If
        If _LMutexItems.ContainsKey(FileName) = False Then
            Dim NewMutex As New System.Threading.ManualResetEvent(True)
            _LMutexItems.Add(FileName, NewMutex)
        End If

        Return _LMutexItems.Item(FileName)
        End SyncLock
    End Function

    ''' <summary>
    ''' Opens a file for writing into XmlDoc and returns True only when the file was loaded; errors
    ''' while creating or loading are swallowed and give False.
    ''' </summary>
    Public Function StartSaveSettings(ByVal FileName As String, ByVal OverWriteIfExisting As Boolean) As Boolean
        Dim ret As Boolean = False
        If String.IsNullOrEmpty(FileName) = False Then
            Dim fInfo As New FileInfo(FileName)
            ' The ticks suffix makes the backup name unique per call. OverWriteIfExisting only has
            ' an effect when the file exists, and then the renamed original leaves room for a
            ' fresh file holding only a header.
            Dim NewFileInfo As New FileInfo(Path.Combine(fInfo.Directory.FullName, Path.GetFileNameWithoutExtension(fInfo.Name) & "_" & DateTime.Now.Ticks.ToString & ".bak"))
            If OverWriteIfExisting = True AndAlso File.Exists(FileName) Then
                File.Move(fInfo.FullName, NewFileInfo.FullName)
            End If
            XmlDoc = New XmlDocument
            ' Create File if not exist
            Try
                ' FileInfo caches its state, so Refresh is needed to see the move above and the
                ' creation below.
                fInfo.Refresh()
                If fInfo.Exists = False Then
                    CreateNewXmlFile(fInfo.FullName)
                End If
                fInfo.Refresh()
            Catch ex As Exception

            End Try

            'Load the Xml file
            Try
                If fInfo.Exists = True Then
                    XmlDoc.Load(fInfo.FullName)
                    ret = True
                End If
            Catch ex As Exception

            End Try
            ' The backup exists only if the old file was moved aside above. After a successful
            ' load it is sent to the recycle bin; after a failed one it is moved back so the old
            ' settings survive.
            If NewFileInfo.Exists = True Then
                If ret = True Then
                    Try
                        My.Computer.FileSystem.DeleteFile(NewFileInfo.FullName, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                    Catch ex As Exception
                        ex = ex
                    End Try
                Else
                    Try
                        File.Move(NewFileInfo.FullName, fInfo.FullName)
                    Catch ex As Exception
                        ex = ex
                    End Try
                End If
            End If

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Loads without creating anything and returns False for a missing or empty name or a missing
    ''' file. Load errors are not caught here and reach the caller, whose Try blocks absorb them.
    ''' </summary>
    Public Function StartLoadSettings(ByVal FileName As String) As Boolean
        If FileName Is Nothing OrElse FileName.Length = 0 OrElse File.Exists(FileName) = False Then
            Return False
        End If
        XmlDoc = New XmlDocument
        XmlDoc.Load(FileName)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the content of the existing XmlDoc with an empty Settings root plus header and
    ''' saves it, so XmlDoc must not be Nothing. The saved bytes follow the encoding named in the
    ''' declaration.
    ''' </summary>
    Private Sub CreateNewXmlFile(ByVal FileName As String)
        If Encoding.CodePage = 1200 Then
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If

        WriteHeader()
        XmlDoc.Save(FileName)
    End Sub

    ''' <summary>
    ''' Each header child carries Created, Modified and Accessed attributes, all set to the same
    ''' value here; SetModifyedFlag later refreshes Modified and Accessed, while Created keeps its
    ''' first value. Times come from Now.ToString, so their format follows the current culture.
    ''' </summary>
    Private Sub WriteHeader()
        With XmlDoc
            Dim Head As XmlElement = .CreateElement("Header")
            Dim Element As XmlElement
            Element = .CreateElement("Date")
            AddAttribut(Element, "Created", Now.ToString)
            AddAttribut(Element, "Modified", Now.ToString)
            AddAttribut(Element, "Accessed", Now.ToString)
            Head.AppendChild(Element)
            If My.Computer IsNot Nothing Then
                Element = .CreateElement("Computer_Name")
                AddAttribut(Element, "Created", My.Computer.Name)
                AddAttribut(Element, "Modified", My.Computer.Name)
                AddAttribut(Element, "Accessed", My.Computer.Name)
                Head.AppendChild(Element)

                Element = .CreateElement("Operating_System")
                AddAttribut(Element, "Created", My.Computer.Info.OSFullName)
                AddAttribut(Element, "Modified", My.Computer.Info.OSFullName)
                AddAttribut(Element, "Accessed", My.Computer.Info.OSFullName)
                Head.AppendChild(Element)

                Element = .CreateElement("Operating_Version")
                AddAttribut(Element, "Created", My.Computer.Info.OSVersion)
                AddAttribut(Element, "Modified", My.Computer.Info.OSVersion)
                AddAttribut(Element, "Accessed", My.Computer.Info.OSVersion)
                Head.AppendChild(Element)
            End If

            ' When the assembly data can't be read, the three Software_ entries are left out, and
            ' SetModifyedFlag later finds nothing to refresh for them.
            Dim AppInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = GetApplicationInfo()
            If AppInfo IsNot Nothing Then
                Element = .CreateElement("Software_Name")
                AddAttribut(Element, "Created", AppInfo.ProductName)
                AddAttribut(Element, "Modified", AppInfo.ProductName)
                AddAttribut(Element, "Accessed", AppInfo.ProductName)
                Head.AppendChild(Element)

                Element = .CreateElement("Software_Version")
                AddAttribut(Element, "Created", AppInfo.Version.ToString)
                AddAttribut(Element, "Modified", AppInfo.Version.ToString)
                AddAttribut(Element, "Accessed", AppInfo.Version.ToString)
                Head.AppendChild(Element)

                Element = .CreateElement("Software_DirectoryPath")
                AddAttribut(Element, "Created", AppInfo.DirectoryPath)
                AddAttribut(Element, "Modified", AppInfo.DirectoryPath)
                AddAttribut(Element, "Accessed", AppInfo.DirectoryPath)
                Head.AppendChild(Element)
            End If

            XmlDoc.DocumentElement.AppendChild(Head)
        End With
    End Sub

    ''' <summary>
    ''' Builds assembly data for the assembly that contains this class, not the entry assembly; any
    ''' exception yields Nothing.
    ''' </summary>
    Private Function GetApplicationInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        GetApplicationInfo = Nothing
        Try

            Reflection.Assembly.GetEntryAssembly()
            GetApplicationInfo = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception

        End Try

        Return GetApplicationInfo

    End Function


    Private Sub AddElement(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)
        Dim NewElement As XmlNode = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.AppendChild(NewElement)
    End Sub
    ''' <summary>
    ''' Only SetAttribute changes the document. It replaces an attribute of the same name, so
    ''' repeated calls overwrite rather than duplicate.
    ''' </summary>
    Private Sub AddAttribut(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)
        Dim NewElement As XmlNode = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.SetAttribute(Key, Value)

    End Sub

    ''' <summary>
    ''' Sets one attribute at Settings/BaseKey/ControlName, creating the elements when they are
    ''' missing, and returns True when the attribute was set. Without an open session it opens one
    ''' with StartSaveSettings, stamps Modified, and saves and closes at the end. Inside an open
    ''' session it only changes XmlDoc and leaves saving to the caller. An empty BaseKey or
    ''' ControlName throws in Substring; the exception is absorbed and the call returns False.
    ''' </summary>
    Public Function Modify(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByVal Value As String) As Boolean
        ' The SyncLock makes wait-then-reset one step, so only one thread passes an open gate; the
        ' gate is set again at the end whatever happened in between.
        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(MaximumLockerWaitTime)
            MutexWaiter(FileName).Reset()
        End SyncLock
        Dim RetValue As Boolean = False
        Try
            Dim _DoSaveSettigns As Boolean = True
            ' StartSaveSettings creates the file with a header when it is missing, so the lookup
            ' below always has a document.
            If XmlDoc Is Nothing Then
                _DoSaveSettigns = False
                StartSaveSettings(FileName, False)
                SetModifyedFlag(True)
            End If

            ' XML names can't start with a digit, so a leading digit gets an A prefix, and spaces
            ' become underscores. For example, BaseKey "2 Axis" is stored as A2_Axis. AttributName
            ' gets only the space replacement, and ReadSingleValue maps names the same way so
            ' lookups match.
            If MilaLia.TB.String.modString.IsNumeric(BaseKey.Substring(0, 1)) Then
                BaseKey = "A" & BaseKey
            End If
            If MilaLia.TB.String.modString.IsNumeric(ControlName.Substring(0, 1)) Then
                ControlName = "A" & ControlName
            End If
            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")
            With XmlDoc
                Try
                    ' Try to find part in DocumentElement
                    Dim ChildNode As XmlNode = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")
                    If ChildNode Is Nothing Then
                        ' This fallback needs the root to be named Settings; otherwise Parent is
                        ' Nothing, the exception is absorbed and False is returned.
                        Dim Parent As XmlElement = .Item("Settings")
                        Parent = Parent.Item(BaseKey)
                        If Parent Is Nothing Then
                            Parent = .CreateElement(BaseKey)
                        End If
                        Dim Element As XmlElement = Parent.Item(ControlName)
                        If Element Is Nothing Then
                            Element = .CreateElement(ControlName)
                        End If
                        AddAttribut(Element, AttributName, Value)
                        ' AppendChild on a node already in the tree moves it, so an existing
                        ' BaseKey element ends up as the root's last child instead of being
                        ' duplicated.
                        Parent.AppendChild(Element)
                        .DocumentElement.AppendChild(Parent)
                        RetValue = True
                    Else
                        ' If the found element lacks this attribute, GetNamedItem returns Nothing,
                        ' and the resulting exception leaves RetValue False.
                        ChildNode.Attributes.GetNamedItem(AttributName).Value = Value
                        RetValue = True
                    End If
                Catch ex As Exception
                End Try

            End With
            ' Saves only when this call opened the session itself.
            If _DoSaveSettigns = False Then
                EndSaveSettings(FileName)
            End If
        Catch ex As Exception
        End Try
        MutexWaiter(FileName).Set()
        Return RetValue
    End Function

    Public Function GetFullFile(ByVal FileName As String) As List(Of String)
        Return GetFullFile(FileName, False)
    End Function


    ''' <summary>
    ''' Reloads the file from disk into XmlDoc, replacing any open session, and lists entries as
    ''' "parent;element;attribute;value". Each element's children and grandchildren are visited, so
    ''' every attribute of a nested element is listed twice. For Settings/Header/Date with
    ''' Created="x", Settings yields "Header;Date;Created;x" through its grandchild loop, and Header
    ''' yields the same line through its child loop. Any exception ends the walk and returns the
    ''' lines collected so far.
    ''' </summary>
    Public Function GetFullFile(ByVal FileName As String, ByVal RemoveDoubleEntries As Boolean) As List(Of String)
        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock
        Dim _RetVal As New List(Of String)
        Dim _DoubleAvoider As New Dictionary(Of String, Object)
        Try
            If File.Exists(FileName) Then
                StartLoadSettings(FileName)
                SetModifyedFlag(False) ' Set for the operation that it was access from the operating system
                Dim _BaseKey As String = ""
                Dim _ControlName As String = ""
                Dim _AttributName As String = ""
                Dim _ControlValue As String = ""
                With XmlDoc
                    ' GetElementsByTagName("*") returns every element in document order, the root
                    ' included.
                    Dim _Nodes As XmlNodeList = .GetElementsByTagName("*")
                    For Each xNode As XmlNode In _Nodes
                        _BaseKey = ""
                        _ControlName = ""
                        _AttributName = ""
                        _ControlValue = ""
                        Dim _NodeName As String = xNode.Name
                        For Each Child As XmlNode In xNode.ChildNodes
                            _BaseKey = Child.ParentNode.Name
                            _ControlName = Child.Name
                            If Child IsNot Nothing AndAlso Child.ChildNodes IsNot Nothing Then
                                For Each Child2 As XmlNode In Child.ChildNodes
                                    _BaseKey = Child2.ParentNode.Name
                                    _ControlName = Child2.Name
                                    For Each Attribut As XmlAttribute In Child2.Attributes
                                        _AttributName = Attribut.Name
                                        _ControlValue = Attribut.Value
                                        If _ControlValue Is Nothing Then
                                            _ControlValue = String.Empty
                                        End If
                                        ' Fields are joined with ';' as they are, without
                                        ' escaping.
                                        Dim x As String = _BaseKey & ";" & _ControlName & ";" & _AttributName & ";" & _ControlValue
                                        If RemoveDoubleEntries Then
                                            ' The key is the whole line, so the same attribute
                                            ' with two different values is kept twice; only
                                            ' identical lines collapse.
                                            If _DoubleAvoider.ContainsKey(x) = False Then
                                                _RetVal.Add(x)
                                                _DoubleAvoider.Add(x, Nothing)
                                            End If
                                        Else
                                            _RetVal.Add(x)
                                        End If
                                    Next
                                Next
                            End If
                            For Each Attribut As XmlAttribute In Child.Attributes
                                _AttributName = Attribut.Name
                                _ControlValue = Attribut.Value
                                If _ControlValue Is Nothing Then
                                    _ControlValue = String.Empty
                                End If
                                Dim x As String = _BaseKey & ";" & _ControlName & ";" & _AttributName & ";" & _ControlValue
                                If RemoveDoubleEntries Then
                                    If _DoubleAvoider.ContainsKey(x) = False Then
                                        _RetVal.Add(x)
                                        _DoubleAvoider.Add(x, Nothing)
                                    End If
                                Else
                                    _RetVal.Add(x)
                                End If
                            Next

                        Next
                    Next
                End With
                ' Writes the reloaded document back, storing the refreshed Accessed stamps, and
                ' clears XmlDoc.
                EndLoadSettings(FileName)
            End If
        Catch ex As Exception
        End Try
        MutexWaiter(FileName).Set()
        Return _RetVal
    End Function

    ''' <summary>
    ''' Same lookup as below, but sets Value to DefaultValue whenever that lookup returns False: a
    ''' missing file, element or attribute, or an error.
    ''' </summary>
    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String, ByVal DefaultValue As String) As Boolean
        Dim RetVal As Boolean = ReadSingleValue(FileName, BaseKey, ControlName, AttributName, Value)
        If RetVal = False Then
            Value = DefaultValue
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads one attribute at Settings/BaseKey/ControlName after the same name mapping as Modify,
    ''' puts it in Value and returns True. Value stays untouched when nothing is found. Inside an
    ''' open session it reads XmlDoc as it stands, even if that differs from the file on disk; the
    ''' file must still exist.
    ''' </summary>
    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String) As Boolean
        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock

        Dim RetValue As Boolean = False
        Try
            Dim _DoSaveSettigns As Boolean = True
            ' A missing file returns False without touching XmlDoc or Value.
            If File.Exists(FileName) Then
                If XmlDoc Is Nothing Then
                    _DoSaveSettigns = False
                    StartLoadSettings(FileName)
                    SetModifyedFlag(False) ' Only Read Access
                End If

                If MilaLia.TB.String.modString.IsNumeric(BaseKey.Substring(0, 1)) Then
                    BaseKey = "A" & BaseKey
                End If
                ' Unlike BaseKey, an empty ControlName passes this test. The path then ends in
                ' '/', which is not a valid XPath, so the lookup throws and False is returned.
                If ControlName.Length > 0 AndAlso MilaLia.TB.String.modString.IsNumeric(ControlName.Substring(0, 1)) Then
                    ControlName = "A" & ControlName
                End If
                BaseKey = BaseKey.Replace(" ", "_")
                ControlName = ControlName.Replace(" ", "_")
                AttributName = AttributName.Replace(" ", "_")
                With XmlDoc
                    Try
                        Dim Child As XmlNode = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName)
                        ' Each condition guards the next, so a missing element or attribute leaves
                        ' RetValue False without throwing.
                        If Child IsNot Nothing AndAlso Child.Attributes IsNot Nothing AndAlso Child.Attributes.Count > 0 AndAlso Child.Attributes(AttributName) IsNot Nothing Then
                            Value = Child.Attributes(AttributName).Value
                            RetValue = True
                        End If
                    Catch ex As Exception
                        If HideError = False Then
                            Dim sb As New StringBuilder
                            sb.AppendLine("")
                            sb.AppendLine("FileName: " & FileName & ", BaseKey: " & BaseKey & ", ControlName: " & ControlName & ", AttributName: " & AttributName & ", Value: " & Value)
                            For n = 0 To 5
                                sb.AppendLine(GetCallingMethodeString(n))
                            Next
                        End If
                    End Try

                End With

                ' When True, a read that opened the file writes it back to store the Accessed
                ' stamp. When False, the document is released without writing it.
                If _DoSaveSettigns = False AndAlso SaveModifyFlagAfterReadSingleValue Then
                    EndLoadSettings(FileName)
                ElseIf _DoSaveSettigns = False Then
                    XmlDoc = Nothing
                End If
            End If
        Catch ex As Exception
            ' Don't show the Error because some times the error is intended
        End Try

        MutexWaiter(FileName).Set()

        Return RetValue
    End Function

    ''' <summary>
    ''' Refreshes the header stamps with fresh clock, computer and assembly values: Accessed always,
    ''' Modified only when SaveFlag is True. Calls within TimeForModificationSeconds of the last
    ''' refresh return early. With the default 30, a refresh at 10:00:00 makes a call at 10:00:20
    ''' return early, while one at 10:00:31 refreshes. Absent header elements or attributes are
    ''' skipped.
    ''' </summary>
    Private Sub SetModifyedFlag(ByVal SaveFlag As Boolean)
        ' Set Modified Flag
        Dim myNow As Date = Now
        If myNow.Subtract(OldModifyDate).TotalSeconds < TimeForModificationSeconds Then
            Exit Sub
        End If

        Dim _XmlDoc As XmlDocument = XmlDoc
        If _XmlDoc Is Nothing Then
            Exit Sub
        End If
        If _XmlDoc.DocumentElement Is Nothing Then
            Exit Sub
        End If

        Dim _Modify As XmlNode = _XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Date")
        If SaveFlag AndAlso _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Modified") IsNot Nothing Then _Modify.Attributes("Modified").Value = Now.ToString
        If _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Accessed") IsNot Nothing Then _Modify.Attributes("Accessed").Value = Now.ToString
        If My.Computer IsNot Nothing Then
            _Modify = _XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Computer_Name")
            If SaveFlag AndAlso _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Modified") IsNot Nothing Then _Modify.Attributes("Modified").Value = My.Computer.Name
            If _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Accessed") IsNot Nothing Then _Modify.Attributes("Accessed").Value = My.Computer.Name

            _Modify = _XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Operating_System")
            If SaveFlag AndAlso _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Modified") IsNot Nothing Then _Modify.Attributes("Modified").Value = My.Computer.Info.OSFullName
            If _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Accessed") IsNot Nothing Then _Modify.Attributes("Accessed").Value = My.Computer.Info.OSFullName

            _Modify = _XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Operating_Version")
            If SaveFlag AndAlso _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Modified") IsNot Nothing Then _Modify.Attributes("Modified").Value = My.Computer.Info.OSVersion
            If _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Accessed") IsNot Nothing Then _Modify.Attributes("Accessed").Value = My.Computer.Info.OSVersion
        End If

        Dim AppInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = GetApplicationInfo()
        If AppInfo IsNot Nothing Then
            _Modify = _XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Software_Name")
            If SaveFlag AndAlso _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Modified") IsNot Nothing Then _Modify.Attributes("Modified").Value = AppInfo.ProductName
            If _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Accessed") IsNot Nothing Then _Modify.Attributes("Accessed").Value = AppInfo.ProductName

            _Modify = _XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Software_Version")
            If SaveFlag AndAlso _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Modified") IsNot Nothing Then _Modify.Attributes("Modified").Value = AppInfo.Version.ToString
            If _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Accessed") IsNot Nothing Then _Modify.Attributes("Accessed").Value = AppInfo.Version.ToString
            _Modify = _XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Software_DirectoryPath")
            If SaveFlag AndAlso _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Modified") IsNot Nothing Then _Modify.Attributes("Modified").Value = AppInfo.DirectoryPath
            If _Modify IsNot Nothing AndAlso _Modify.Attributes.GetNamedItem("Accessed") IsNot Nothing Then _Modify.Attributes("Accessed").Value = AppInfo.DirectoryPath


        End If

        ' Set only after a real refresh, so calls made with no document open don't start the
        ' waiting period.
        OldModifyDate = myNow
    End Sub


    ''' <summary>
    ''' Stores a control under Settings/Control/&lt;control name&gt; in the open session, so
    ''' StartSaveSettings must come first and EndSaveSettings after. Any earlier entry for that name
    ''' is removed and rebuilt, so attributes from an earlier save don't linger. Type checks compare
    ''' exact types, so a class derived from CheckBox, for instance, gets only the common
    ''' attributes. Exceptions are not caught and reach the caller.
    ''' </summary>
    Public Function WriteControl(ByVal Ctl As Windows.Forms.Control) As Boolean
        Dim Use As Boolean = True
        ' Option Compare Text makes this test case-insensitive, so NotUse, NOTUSE and notuse all
        ' store Use=False.
        If Ctl.Tag IsNot Nothing AndAlso Ctl.Tag.ToString = "NotUse" Then Use = False
        With XmlDoc
            SetModifyedFlag(True)

            Dim xNode As XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If xNode IsNot Nothing Then
                xNode.ParentNode.RemoveChild(xNode)
                xNode = Nothing
            End If

            Dim Parent As XmlElement = .Item("Settings")
            ' An existing Control element is reused; appending it below moves it to the end of the
            ' root.
            Parent = Parent.Item("Control")
            If Parent Is Nothing Then
                Parent = .CreateElement("Control")
            End If


            Dim Element As XmlElement = .CreateElement(Ctl.Name)

            AddAttribut(Element, "Use", Use.ToString)
            AddAttribut(Element, "Type", Ctl.GetType.ToString)
            AddAttribut(Element, "Text", Ctl.Text)
            AddAttribut(Element, "Enabled", Ctl.Enabled.ToString)
            AddAttribut(Element, "Visible", Ctl.Visible.ToString)


            If Ctl.GetType Is GetType(Windows.Forms.RadioButton) Then
                Dim Cast As Windows.Forms.RadioButton = CType(Ctl, Windows.Forms.RadioButton)
                AddAttribut(Element, "Checked", Cast.Checked.ToString)
            End If
            If Ctl.GetType Is GetType(Windows.Forms.CheckBox) Then
                Dim Cast As Windows.Forms.CheckBox = CType(Ctl, Windows.Forms.CheckBox)
                AddAttribut(Element, "Checked", Cast.Checked.ToString)
            End If
            If Ctl.GetType Is GetType(Windows.Forms.TrackBar) Then
                Dim Cast As Windows.Forms.TrackBar = CType(Ctl, Windows.Forms.TrackBar)
                AddAttribut(Element, "Value", Cast.Value.ToString)
            End If


            If Ctl.GetType Is GetType(Windows.Forms.ComboBox) Then
                Dim Cast As Windows.Forms.ComboBox = CType(Ctl, Windows.Forms.ComboBox)
                ' List and combo boxes store the selected index, not the text; -1 means no
                ' selection.
                AddAttribut(Element, "Value", Cast.SelectedIndex.ToString)

            End If
            If Ctl.GetType Is GetType(Windows.Forms.ListBox) Then
                Dim Cast As Windows.Forms.ListBox = CType(Ctl, Windows.Forms.ListBox)
                AddAttribut(Element, "Value", Cast.SelectedIndex.ToString)


            End If
            Parent.AppendChild(Element)

            .DocumentElement.AppendChild(Parent)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Restores a control from the open session's Settings/Control entry: Enabled first, then the
    ''' value for its exact type, with Text applied only to a TextBox. A stored Use of False, or a
    ''' tag equal to NOT_USE in any case, leaves the control unchanged. A missing attribute, bad
    ''' number or out-of-range index throws and silently skips the remaining assignments. The result
    ''' is True in every case.
    ''' </summary>
    Public Function ReadControl(ByVal Ctl As Windows.Forms.Control) As Boolean
        Dim Use As Boolean = True
        With XmlDoc
            ' Only Accessed is refreshed, since reading doesn't change settings.
            SetModifyedFlag(False)
            Dim _Value As Boolean
            Dim xNode As XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If xNode IsNot Nothing Then
                Try
                    Use = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Use").Value)
                    If Ctl.Tag IsNot Nothing AndAlso Ctl.Tag.ToString = "NOT_USE" Then Use = False
                    If Use = True Then
                        _Value = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Enabled").Value)
                        Ctl.Enabled = _Value
                        If Ctl.GetType Is GetType(Windows.Forms.ListBox) Then
                            Dim cast As Windows.Forms.ListBox = CType(Ctl, Windows.Forms.ListBox)
                            cast.SelectedIndex = Convert.ToInt32(xNode.Attributes.GetNamedItem("Value").Value)
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.ComboBox) Then
                            Dim cast As Windows.Forms.ComboBox = CType(Ctl, Windows.Forms.ComboBox)
                            cast.SelectedIndex = Convert.ToInt32(xNode.Attributes.GetNamedItem("Value").Value)
                        End If

                        If Ctl.GetType Is GetType(Windows.Forms.TextBox) Then
                            Dim cast As Windows.Forms.TextBox = CType(Ctl, Windows.Forms.TextBox)
                            cast.Text = xNode.Attributes.GetNamedItem("Text").Value
                        End If

                        If Ctl.GetType Is GetType(Windows.Forms.RadioButton) Then
                            Dim cast As Windows.Forms.RadioButton = CType(Ctl, Windows.Forms.RadioButton)
                            cast.Checked = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Checked").Value)
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.CheckBox) Then
                            Dim cast As Windows.Forms.CheckBox = CType(Ctl, Windows.Forms.CheckBox)
                            cast.Checked = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Checked").Value)
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.TrackBar) Then
                            Dim cast As Windows.Forms.TrackBar = CType(Ctl, Windows.Forms.TrackBar)
                            cast.Value = Convert.ToInt32(xNode.Attributes.GetNamedItem("Value").Value)
                        End If
                    End If
                Catch ex As Exception
                End Try

            End If

        End With

        Return True
    End Function

    ''' <summary>
    ''' Parses text as Single in the current culture after turning both '.' and ',' into the decimal
    ''' separator, so "2.5" and "2,5" both give 2.5. Nothing, empty or unparsable text gives 0.
    ''' </summary>
    Private Function StringToValue(ByVal Wort As String) As Single
        Dim _RetValue As Single
        If CurrencyDecimalSeparator.Length = 0 Then
            CurrencyDecimalSeparator = GetDecimalSeparator()
        End If
        If Wort Is Nothing OrElse Wort.Length = 0 Then Return 0
        Wort = Wort.Replace(".", CurrencyDecimalSeparator)
        Wort = Wort.Replace(",", CurrencyDecimalSeparator)
        Try
            _RetValue = Convert.ToSingle(Wort)
        Catch ex As Exception
            _RetValue = 0
        End Try

        Return _RetValue
    End Function

    ''' <summary>
    ''' Formats 1.1 in the current culture and takes the character between the two digits, for
    ''' example "," from "1,1".
    ''' </summary>
    Private Function GetDecimalSeparator() As String
        Dim _Value As Single = 1.1
        Dim st As String = _Value.ToString()
        Return st.Substring(1, 1)
    End Function

    ''' <summary>
    ''' Writes XmlDoc to FileName unless the file exists with the read-only bit set, then ends the
    ''' session by clearing XmlDoc either way. Failed saves, such as a file held by another process,
    ''' are retried for about 500 ms with 1 ms pauses.
    ''' </summary>
    Public Sub EndSaveSettings(ByVal FileName As String)
        Dim fInfo As New FileInfo(FileName)
        Dim DoSave As Boolean
        Dim i As Integer
        If fInfo.Exists = False OrElse (fInfo.Attributes And FileAttributes.ReadOnly) <> FileAttributes.ReadOnly Then
            Dim startTime As DateTime = DateTime.Now

            While DoSave = False AndAlso DateTime.Now.Subtract(startTime).TotalMilliseconds <= 500
                Try
                    XmlDoc.Save(FileName)
                    DoSave = True
                Catch ex As Exception
                    Threading.Thread.Sleep(1)
                End Try
                i += 1
            End While
            ' After the retries fail, a non-modal window shows the warning, and a WinForms timer
            ' closes it after 20 s; such a timer only ticks on a thread that runs a message loop.
            If DoSave = False Then
                Dim t As New Windows.Forms.Form
                Dim l As New Windows.Forms.Label
                l.AutoSize = True
                l.Text = "#Warning (10989):clsXmlBuilder:EndSaveSettings: Could not save data in " & FileName
                t.Controls.Add(l)
                t.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
                t.ClientSize = t.GetPreferredSize(l.ClientSize)
                ' The form travels in the timer's Tag so Tmr_Tick can close it.
                Dim tmp As New Windows.Forms.Timer With {
                    .Interval = 20000,
                    .Tag = t
                }
                AddHandler tmp.Tick, AddressOf Tmr_Tick
                tmp.Start()
                t.Show()
            End If
        End If
        XmlDoc = Nothing
    End Sub
    ''' <summary>
    ''' Stops the timer first so it fires only once, then closes the form carried in its Tag; any
    ''' error there is ignored.
    ''' </summary>
    Private Sub Tmr_Tick(sender As Object, e As EventArgs)
        Try
            Dim T As Windows.Forms.Timer = CType(sender, Windows.Forms.Timer)
            T.Stop()
            CType(T.Tag, Windows.Forms.Form).Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' NoOptimization keeps this method from being inlined, so the frame offsets stay fixed. Frame
    ''' 0 is this method and frame 1 its caller, so index 0 returns frame 2, the caller's caller.
    ''' When ReadSingleValue calls GetCallingMethodeString(0), the frames are GetCallingMethod,
    ''' GetCallingMethodeString and ReadSingleValue, so ReadSingleValue is returned. It throws for a
    ''' negative index or a stack too short.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function GetCallingMethod(Optional index As Integer = 0) As Reflection.MethodBase
        ''' Inspired by http://msdn.microsoft.com/en-us/library/system.reflection.methodbase%28v=vs.71%29.aspx
        Dim stackTrace As New StackTrace()
        If index < 0 Then
            Throw New ArgumentException("Index must not be a negative number.", "index")
        End If
        If stackTrace.GetFrames().Length <= 2 + index Then
            Throw New Exception("There aren't that much method calls.")
        End If
        Return stackTrace.GetFrame(2 + index).GetMethod()
    End Function

    ''' <summary>
    ''' Formats the method as full type name, a colon and the method name. By the frame counting
    ''' above, Index 0 names the method that called this one.
    ''' </summary>
    Public Function GetCallingMethodeString(Optional Index As Integer = 0) As String
        ' Method information.
        Dim mb As System.Reflection.MethodBase = GetCallingMethod(Index)
        Return mb.DeclaringType.UnderlyingSystemType.FullName & ":" & mb.Name
    End Function
    ''' <summary>
    ''' Writes XmlDoc back after a load and ends the session by clearing XmlDoc. The save is skipped
    ''' when the file's attributes equal ReadOnly alone. An XmlException replaces the document with
    ''' a fresh empty settings file, which CreateNewXmlFile saves, and the save is tried again. Two
    ''' XmlExceptions in a row take the counter from 0 to 1 to 2, after which no further save is
    ''' tried. Any other exception ends the loop without saving.
    ''' </summary>
    Public Sub EndLoadSettings(ByVal FileName As String)
        Dim CreationCounter As Integer = 0
        Dim _TryAgain As Boolean = True
        While _TryAgain
            _TryAgain = False
            Try
                Dim fInfo As New FileInfo(FileName)
                If fInfo.Attributes <> FileAttributes.ReadOnly AndAlso CreationCounter <= 1 Then XmlDoc.Save(FileName)
            Catch ex As Xml.XmlException
                Try
                    CreateNewXmlFile(FileName)
                    CreationCounter += 1
                    _TryAgain = True
                Catch ex1 As Exception
                    CreationCounter += 1
                End Try

            Catch ex As Exception
                Threading.Thread.Sleep(1)
                CreationCounter = CreationCounter + 1
                _TryAgain = False
            End Try
        End While
        XmlDoc = Nothing
    End Sub

End Class
