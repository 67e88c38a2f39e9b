' Persists settings and Windows Forms control states in an XML file whose root is Settings, with a
' Header block of created/modified/accessed stamps and sections of elements that carry their data
' as attributes. Callers either open a document with StartSaveSettings or StartLoadSettings, work
' on it with WriteControl, ReadControl, Modify or ReadSingleValue, and finish with EndSaveSettings
' or EndLoadSettings. Alternatively they call Modify or ReadSingleValue alone, which then load the
' file and save or release it themselves. Modify, ReadSingleValue and GetFullFile serialize per
' file name through shared ManualResetEvents. SetModifyedFlag refreshes the Header stamps at most
' once per TimeForModificationSeconds. Option Compare Text makes the string "=" tests below, such
' as the Tag checks, case-insensitive.
Option Compare Text
Option Explicit On
Imports System.IO
Imports System.Xml
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Text
Imports System.Threading
Imports User_SQL_converter.TB.[String]

Public Class clsXmlBuilder

    ''' <summary>
    ''' Mutex to wait until free
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared LMutexItems As New Dictionary(Of String, ManualResetEvent)

    ''' <summary>
    ''' Return an maneulResetEvent for the FileName
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MutexWaiter(FileName As String) As System.Threading.ManualResetEvent
        ' The SyncLock on the shared dictionary lets concurrent callers get the same event for a
        ' file name. Keys use the dictionary's default case-sensitive comparer, so "a.xml" and
        ' "A.XML" get separate events. Entries are never removed.
        SyncLock LMutexItems
            If LMutexItems.ContainsKey(FileName) = False Then
                ' Created signaled, so the first caller for a file name does not wait.
                Dim MEh As New Threading.ManualResetEvent(True)
                LMutexItems.Add(FileName, MEh)
            End If
            Return LMutexItems(FileName)
        End SyncLock
    End Function

    ''' <summary>
    ''' The one document this instance works on. Nothing means no file is open. Modify and
    ''' ReadSingleValue use that state to decide whether to load the file and release it afterwards.
    ''' </summary>
    Private XmlDoc As XmlDocument
    ''' <summary>
    ''' Time of the last Header stamp update. It starts at DateTime.MinValue, so the first
    ''' SetModifyedFlag call with a loaded document always writes.
    ''' </summary>
    Private OldModifyDate As DateTime
    Private SystemGlobalizationNumberFormatInfo As New System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' Filled lazily by StringToValue from GetDecimalSeparator unless a caller sets it first.
    ''' </summary>
    Public CurrencyDecimalSeparator As String = ""
    ''' <summary>
    ''' When True, ReadSingleValue swallows XPath errors instead of showing a message box.
    ''' </summary>
    Public HideError As Boolean

    ''' <summary>
    ''' Nach dieser Zeit wird als Variante geändert
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TimeForModificationSeconds As Integer = 30
    ''' <summary>
    ''' Wenn Daten gelesen wurden immer ein Flag setzten
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SaveModifyFlagAfterReadSingleValue As Boolean = True
    ''' <summary>
    ''' Only consulted when a new file is created: code page 1200 (UTF-16) selects a UTF-16
    ''' declaration, and any other value selects ISO-8859-1. XmlDocument.Save then writes in the
    ''' encoding the declaration names.
    ''' </summary>
    Public Property Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

    ''' <summary>
    ''' Loads FileName into a new XmlDoc, creating it first with an empty Settings root and Header
    ''' if it does not exist. Returns False for a null or empty name, or when the file still does
    ''' not exist after the create attempt.
    ''' </summary>
    Public Function StartSaveSettings(ByVal FileName As String, OverWriteIfExisting As Boolean) As Boolean

        If FileName Is Nothing OrElse FileName.Length = 0 Then
            Return False
        End If

        If OverWriteIfExisting Then
            ' With OverWriteIfExisting the old file is deleted, so the next step always starts
            ' from a freshly created file.
            If File.Exists(FileName) Then File.Delete(FileName)
        End If

        XmlDoc = New XmlDocument
        ' XmlDoc must be assigned before this call, because CreateNewXmlFile builds its content in
        ' XmlDoc.
        If File.Exists(FileName) = False Then
            CreateNewXmlFile(FileName)
        End If

        If File.Exists(FileName) = False Then
            Return False
        End If
        XmlDoc.Load(FileName)

        Return True
    End Function

    ''' <summary>
    ''' Unlike StartSaveSettings this never creates a file. A missing file returns False and leaves
    ''' XmlDoc as it was.
    ''' </summary>
    Public Function StartLoadSettings(ByVal FileName As String) As Boolean
        If FileName Is Nothing OrElse FileName.Length = 0 Then
            Return False
        End If

        If File.Exists(FileName) = False Then
            Return False
        End If

        XmlDoc = New XmlDocument
        XmlDoc.Load(FileName)
        Return True
    End Function

    Private Sub CreateNewXmlFile(ByVal FileName As String)

        ' Replaces whatever XmlDoc holds with a root-only Settings document, appends the Header
        ' and writes it to FileName. EndLoadSettings also relies on this to overwrite a file with
        ' a blank document.
        If Encoding.CodePage = 1200 Then
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If

        WriteHeader()

        XmlDoc.Save(FileName)
    End Sub


    ''' <summary>
    ''' Adds a Header under the root with Date, computer, OS and software children. Each child gets
    ''' Created, Modified and Accessed attributes that start with the same value; SetModifyedFlag
    ''' later rewrites only Modified and Accessed.
    ''' </summary>
    Private Sub WriteHeader()

        With XmlDoc
            Dim XmlElementHeader As XmlElement
            Dim XmlElementMain As XmlElement
            Dim XmlElement As XmlElement

            XmlElementHeader = .CreateElement("Header")

            XmlElement = .CreateElement("Date")
            AddAttribut(XmlElement, "Created", Now().ToString)
            AddAttribut(XmlElement, "Modified", Now().ToString)
            AddAttribut(XmlElement, "Accessed", Now().ToString)
            XmlElementHeader.AppendChild(XmlElement)


            ' The computer elements are written only when My.Computer is available.
            ' SetModifyedFlag checks the same condition before touching them.
            If Not My.Computer Is Nothing Then
                XmlElement = .CreateElement("Computer_Name")
                AddAttribut(XmlElement, "Created", My.Computer.Name)
                AddAttribut(XmlElement, "Modified", My.Computer.Name)
                AddAttribut(XmlElement, "Accessed", My.Computer.Name)
                XmlElementHeader.AppendChild(XmlElement)

                XmlElement = .CreateElement("Operating_System")
                AddAttribut(XmlElement, "Created", My.Computer.Info.OSFullName)
                AddAttribut(XmlElement, "Modified", My.Computer.Info.OSFullName)
                AddAttribut(XmlElement, "Accessed", My.Computer.Info.OSFullName)
                XmlElementHeader.AppendChild(XmlElement)

                XmlElement = .CreateElement("Operating_Version")
                AddAttribut(XmlElement, "Created", My.Computer.Info.OSVersion)
                AddAttribut(XmlElement, "Modified", My.Computer.Info.OSVersion)
                AddAttribut(XmlElement, "Accessed", My.Computer.Info.OSVersion)
                XmlElementHeader.AppendChild(XmlElement)
            End If

            Dim XmlAppInfo As AssemblyInfo
            XmlAppInfo = GetApplicationInfo()
            ' When assembly info cannot be read, the software elements are left out. Later stamp
            ' updates then find no such nodes and skip them.
            If Not XmlAppInfo Is Nothing Then
                XmlElement = .CreateElement("Software_Name")
                AddAttribut(XmlElement, "Created", XmlAppInfo.ProductName)
                AddAttribut(XmlElement, "Modified", XmlAppInfo.ProductName)
                AddAttribut(XmlElement, "Accessed", XmlAppInfo.ProductName)
                XmlElementHeader.AppendChild(XmlElement)

                XmlElement = .CreateElement("Software_Version")
                AddAttribut(XmlElement, "Created", XmlAppInfo.Version.ToString)
                AddAttribut(XmlElement, "Modified", XmlAppInfo.Version.ToString)
                AddAttribut(XmlElement, "Accessed", XmlAppInfo.Version.ToString)
                XmlElementHeader.AppendChild(XmlElement)

                XmlElement = .CreateElement("Software_DirectoryPath")
                AddAttribut(XmlElement, "Created", XmlAppInfo.DirectoryPath)
                AddAttribut(XmlElement, "Modified", XmlAppInfo.DirectoryPath)
                AddAttribut(XmlElement, "Accessed", XmlAppInfo.DirectoryPath)
                XmlElementHeader.AppendChild(XmlElement)
            End If

            ' Requires a document element; CreateNewXmlFile guarantees one by loading <Settings/>
            ' first.
            .DocumentElement.AppendChild(XmlElementHeader)
        End With
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the info cannot be built, so header code can skip
    ''' the software entries.
    ''' </summary>
    Private Function GetApplicationInfo() As AssemblyInfo
        Dim AppInfo As AssemblyInfo = Nothing

        Try
            ' Liefert den Namen des Programms, falls es gestartet wurde
            Dim ASS As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
            ' Describes the assembly containing this class, not the entry assembly read on the
            ' line before.
            AppInfo = New AssemblyInfo(Reflection.Assembly.GetExecutingAssembly)

        Catch ex As Exception

        End Try

        Return AppInfo
    End Function

    ''' <summary>
    ''' Appends a child element named Key. Value goes into CreateNode's namespace URI parameter, not
    ''' into the element text.
    ''' </summary>
    Private Sub AddElement(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)

        Dim XmlNode As XmlNode


        XmlNode = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.AppendChild(XmlNode)

    End Sub

    ''' <summary>
    ''' Sets attribute Key to Value on XmlElement, replacing an existing attribute of that name. The
    ''' node created on the way is never attached.
    ''' </summary>
    Private Sub AddAttribut(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)

        Dim XmlNode As XmlNode


        XmlNode = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.SetAttribute(Key, Value)
    End Sub

    ''' <summary>
    ''' Sets attribute AttributName on /Settings/BaseKey/ControlName to Value, creating the section
    ''' and element as needed. If no document is open, it opens or creates the file, writes, saves
    ''' and releases it. If a document was already open, the change stays in memory until the caller
    ''' saves. Returns False when any step throws.
    ''' </summary>
    Public Function Modify(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByVal Value As String) As System.Boolean

        ' Waiting and resetting inside one SyncLock means two threads cannot both see the event
        ' signaled and proceed together. WaitOne gives up after 10 seconds and execution continues
        ' either way; the event is set again at the end of the method.
        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock

        Modify = False
        Try
            Dim WeareLoaded As Boolean = True
            If XmlDoc Is Nothing Then
                WeareLoaded = False
                Me.StartSaveSettings(FileName, False)
                ' Stamps both Modified and Accessed, subject to the TimeForModificationSeconds
                ' throttle.
                Me.SetModifyedFlag(True)
            End If

            ' XML element names cannot start with a digit, so "2Axis" becomes "A2Axis". An empty
            ' BaseKey makes Substring throw, and the outer Catch then returns False.
            If modString.IsNumeric(BaseKey.Substring(0, 1)) Then
                BaseKey = "A" & BaseKey
            End If
            ' Spaces are not allowed in element names. Because the same mapping is applied in
            ' ReadSingleValue, "My Form" is stored and looked up as "My_Form".
            BaseKey = BaseKey.Replace(" ", "_")

            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")

            Dim ParentNode As System.Xml.XmlElement
            Dim Node As System.Xml.XmlElement
            Dim BaseNode As System.Xml.XmlNode
            With Me.XmlDoc
                Try
                    ' The predicate matches a ControlName element whose child element Name has the
                    ' same text as its child element AttributName. When nothing matches, the
                    ' create branch below runs, and that branch also handles existing elements.
                    BaseNode = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")

                    If BaseNode Is Nothing Then

                        ' Uses the Item default property to get the first child element named
                        ' Settings. If the root has another name this is Nothing, the next line
                        ' throws, and the inner Catch leaves Modify False.
                        ParentNode = .Item("Settings")
                        ParentNode = ParentNode(BaseKey)
                        If ParentNode Is Nothing Then
                            ParentNode = .CreateElement(BaseKey)
                        End If

                        Node = ParentNode(ControlName)
                        If Node Is Nothing Then
                            Node = .CreateElement(ControlName)
                        End If

                        AddAttribut(Node, AttributName, Value)
                        ' If Node is already a child of ParentNode, AppendChild moves it to the
                        ' end instead of duplicating it. Re-running Modify on an existing element
                        ' therefore only reorders it.
                        ParentNode.AppendChild(Node)

                        ' Same as above for the section: an existing BaseKey element is moved to
                        ' the end of the root, and a new one is attached.
                        .DocumentElement.AppendChild(ParentNode)
                        Modify = True
                    Else
                        ' Reached only when the XPath predicate matched. If that element lacks the
                        ' attribute, GetNamedItem returns Nothing, the assignment throws, and
                        ' Modify stays False.
                        BaseNode.Attributes.GetNamedItem(AttributName).Value = Value
                        Modify = True
                    End If

                Catch ex As Exception

                End Try
            End With

            ' Saves and clears XmlDoc only when this call opened the document itself.
            If WeareLoaded = False Then
                Me.EndSaveSettings(FileName)
            End If

        Catch ex As Exception

        End Try

        MutexWaiter(FileName).Set()
    End Function

    ''' <summary>
    ''' Same as the two-argument overload with duplicates kept.
    ''' </summary>
    Public Function GetFullFile(FileName As String) As List(Of String)
        Return GetFullFile(FileName, False)
    End Function

    ''' <summary>
    ''' Returns every attribute in FileName as "Parent;Element;Attribute;Value" strings. The file is
    ''' read into a temporary document and then saved back through EndLoadSettings, which may
    ''' refresh the Accessed stamps. The instance's own open document is restored afterwards. A
    ''' missing file yields an empty list.
    ''' </summary>
    Public Function GetFullFile(FileName As String, RemoveDoubleEntries As Boolean) As List(Of String)

        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock

        Dim LRet As New List(Of String)
        ' Keeps the caller's open document, because StartLoadSettings and EndLoadSettings replace
        ' XmlDoc and then set it to Nothing.
        Dim PendingDoc As XmlDocument = XmlDoc


        Try
            If File.Exists(FileName) = True Then
                Me.StartLoadSettings(FileName)
                ' Refreshes only the Accessed stamps, and only if the throttle allows.
                ' EndLoadSettings below then writes them to the file.
                Me.SetModifyedFlag(False)

                Dim WeareLoaded As Boolean = False
                Dim ParentNodeElement As System.Xml.XmlElement
                Dim AttributKey As String
                Dim ControlName As String = ""
                Dim AttributName As String = ""
                Dim Value As String = ""
                With Me.XmlDoc

                    ' The "*" wildcard returns every element in document order, the root included,
                    ' so each element is visited as ParentNode once.
                    Dim ParentNodes As XmlNodeList = .GetElementsByTagName("*")
                    For Each ParentNode As XmlNode In ParentNodes

                        ControlName = ""
                        AttributName = ""
                        AttributKey = ""
                        Value = ""
                        Dim ChildNodeName As String = ParentNode.Name

                        ' Each attribute two levels below a visited element is reported here, and
                        ' again when its parent becomes ParentNode. For example,
                        ' Header/Date@Created produces "Header;Date;Created;v" both while visiting
                        ' Settings and while visiting Header.
                        For Each Control As XmlNode In ParentNode.ChildNodes

                            'Attributes
                            ControlName = Control.ParentNode.Name
                            AttributName = Control.Name
                            If Not Control Is Nothing AndAlso Not Control.ChildNodes Is Nothing Then
                                ' Inside this loop ControlName becomes the name of Control and
                                ' AttributName the grandchild's name. These values persist into
                                ' the loop over Control's own attributes that follows.
                                For Each Attribut As XmlNode In Control.ChildNodes
                                    'Attributes
                                    ControlName = Attribut.ParentNode.Name
                                    AttributName = Attribut.Name

                                    For Each AttributItem As XmlAttribute In Attribut.Attributes
                                        AttributKey = AttributItem.Name
                                        Value = AttributItem.Value
                                        If Value Is Nothing Then
                                            Value = String.Empty
                                        End If


                                        Dim key As String = ControlName & ";" & AttributName & ";" & AttributKey & ";" & Value

                                        ' List.Contains is a linear scan, so removing duplicates
                                        ' costs time proportional to the list size for each key.
                                        If RemoveDoubleEntries Then
                                            If LRet.Contains(key) = False Then
                                                LRet.Add(key)
                                            End If
                                        Else
                                            LRet.Add(key)
                                        End If

                                    Next

                                Next
                            End If

                            ' Reports Control's own attributes. When Control has no child nodes,
                            ' the key is the visited element's name plus Control's name; otherwise
                            ' it uses the names left by the last grandchild.
                            For Each Attribut As XmlAttribute In Control.Attributes
                                AttributKey = Attribut.Name
                                Value = Attribut.Value
                                If Value Is Nothing Then
                                    Value = String.Empty
                                End If

                                Dim key As String = ControlName & ";" & AttributName & ";" & AttributKey & ";" & Value

                                If RemoveDoubleEntries Then
                                    If LRet.Contains(key) = False Then
                                        LRet.Add(key)
                                    End If
                                Else
                                    LRet.Add(key)
                                End If
                            Next

                        Next

                    Next

                End With

                ' Saves the temporary document and clears XmlDoc. The next line restores the
                ' caller's document.
                Me.EndLoadSettings(FileName)
            End If
        Catch ex As Exception
        End Try

        XmlDoc = PendingDoc
        MutexWaiter(FileName).Set()

        Return LRet
    End Function


    ''' <summary>
    ''' On a False result Value receives DefaultValue. On a True result Value holds the stored text.
    ''' </summary>
    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String, ByVal DefaultValue As String) As System.Boolean
        ReadSingleValue = ReadSingleValue(FileName, BaseKey, ControlName, AttributName, Value)
        If ReadSingleValue = False Then
            Value = DefaultValue
        End If
    End Function

    ''' <summary>
    ''' Reads attribute AttributName from the first /Settings/BaseKey/ControlName element into
    ''' Value. Returns True only if that attribute exists; otherwise Value is left untouched. If no
    ''' document is open, the file is loaded here and either saved or dropped afterwards, as the
    ''' comment further down explains.
    ''' </summary>
    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String) As System.Boolean
        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock

        ReadSingleValue = False
        Try
            Dim WeareLoaded As Boolean = True
            ' A missing file returns False without loading anything, so the default overload
            ' supplies its default.
            If File.Exists(FileName) = True Then
                If XmlDoc Is Nothing Then
                    WeareLoaded = False
                    Me.StartLoadSettings(FileName)
                    Me.SetModifyedFlag(False)
                End If

                ' Applies the same name mapping as Modify, so values are found under the names
                ' Modify wrote.
                If modString.IsNumeric(BaseKey.Substring(0, 1)) Then
                    BaseKey = "A" & BaseKey
                End If
                BaseKey = BaseKey.Replace(" ", "_")
                ControlName = ControlName.Replace(" ", "_")
                AttributName = AttributName.Replace(" ", "_")

                Dim Node As System.Xml.XmlNode
                With Me.XmlDoc
                    Try
                        Node = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName)
                        ' Checking Count before Item returns False for an element that has no
                        ' attributes.
                        If Not Node Is Nothing AndAlso Not Node.Attributes Is Nothing AndAlso Node.Attributes.Count > 0 _
                            AndAlso Not Node.Attributes.Item(AttributName) Is Nothing Then
                            Value = Node.Attributes.Item(AttributName).Value
                            ReadSingleValue = True
                        End If
                    Catch ex As Exception
                        If Me.HideError = False Then
                            Dim sb As New StringBuilder
                            sb.AppendLine("")
                            sb.AppendLine("FileName: " & FileName & ", BaseKey: " & BaseKey & ", ControlName: " & ControlName & ", AttributName: " & AttributName & ", Value: " & Value)
                            Dim index As Integer = 0
                            Dim methode As System.Reflection.MethodBase
                            Do
                                ' GetCallingMethod skips its own frame and
                                ' GetCallingMethodeString's frame, so index 0 names
                                ' ReadSingleValue and indices 1 to 5 name its callers. On a
                                ' shallower stack GetCallingMethod throws, the outer Catch
                                ' swallows it, and no message appears.
                                sb.AppendLine(GetCallingMethodeString(index))
                                index += 1
                            Loop Until index > 5
                            ' The text shows the mapped names and the incoming Value, followed by
                            ' the six method names.
                            System.Windows.Forms.MessageBox.Show("#Error:clsXmlBuilder:ReadSingleValue: " & ex.Message & sb.ToString)


                        End If

                    End Try
                End With

                ' Saving here only records the Accessed stamp. If the file was loaded here and the
                ' flag is off, the document is released without saving.
                If WeareLoaded = False AndAlso Me.SaveModifyFlagAfterReadSingleValue Then
                    Me.EndLoadSettings(FileName)
                ElseIf WeareLoaded = False Then
                    Me.XmlDoc = Nothing
                End If
            End If

        Catch ex As Exception

        End Try

        MutexWaiter(FileName).Set()
    End Function

    ''' <summary>
    ''' Refreshes the Header stamps in XmlDoc. With SaveFlag the Modified and Accessed attributes
    ''' are rewritten; without it only Accessed is. Calls within TimeForModificationSeconds of the
    ''' last stamp are skipped: with the default of 30, calls at t=0 s, 20 s and 31 s stamp at 0 s
    ''' and 31 s only. Only nodes and attributes that already exist are touched.
    ''' </summary>
    Private Sub SetModifyedFlag(ByVal SaveFlag As Boolean)
        Dim NewModifyDate As DateTime = Now()
        ' Ist die Änderung bereits als solche gesetzt?
        If NewModifyDate.Subtract(Me.OldModifyDate).TotalSeconds < Me.TimeForModificationSeconds Then Exit Sub

        ' Returns before OldModifyDate is updated, so a call with no document does not start the
        ' throttle window.
        If Me.XmlDoc Is Nothing Then Exit Sub

        With Me.XmlDoc
            If .DocumentElement Is Nothing Then Exit Sub
            Dim XMLElement As System.Xml.XmlNode
            XMLElement = .DocumentElement.SelectSingleNode("/*/Header/Date")
            ' Both Attributes("Modified") and GetNamedItem throw or fail silently on missing
            ' attributes, which is why each write is guarded by an existence check first.
            If SaveFlag AndAlso XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Modified") Is Nothing = False Then
                XMLElement.Attributes("Modified").Value = Now.ToString
            End If
            If XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Accessed") Is Nothing = False Then
                XMLElement.Attributes("Accessed").Value = Now.ToString
            End If

            If Not My.Computer Is Nothing Then
                XMLElement = .DocumentElement.SelectSingleNode("/*/Header/Computer_Name")
                If SaveFlag AndAlso XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Modified") Is Nothing = False Then
                    XMLElement.Attributes("Modified").Value = My.Computer.Name
                End If
                If XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Accessed") Is Nothing = False Then
                    XMLElement.Attributes("Accessed").Value = My.Computer.Name
                End If

                XMLElement = .DocumentElement.SelectSingleNode("/*/Header/Operating_System")
                If SaveFlag AndAlso XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Modified") Is Nothing = False Then
                    XMLElement.Attributes("Modified").Value = My.Computer.Info.OSFullName
                End If
                If XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Accessed") Is Nothing = False Then
                    XMLElement.Attributes("Accessed").Value = My.Computer.Info.OSFullName
                End If

                XMLElement = .DocumentElement.SelectSingleNode("/*/Header/Operating_Version")
                If SaveFlag AndAlso XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Modified") Is Nothing = False Then
                    XMLElement.Attributes("Modified").Value = My.Computer.Info.OSVersion
                End If
                If XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Accessed") Is Nothing = False Then
                    XMLElement.Attributes("Accessed").Value = My.Computer.Info.OSVersion
                End If

            End If

            Dim XmlAppInfo As AssemblyInfo
            XmlAppInfo = GetApplicationInfo()
            If Not XmlAppInfo Is Nothing Then
                XMLElement = .DocumentElement.SelectSingleNode("/*/Header/Software_Name")
                If SaveFlag AndAlso XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Modified") Is Nothing = False Then
                    XMLElement.Attributes("Modified").Value = XmlAppInfo.ProductName
                End If
                If XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Accessed") Is Nothing = False Then
                    XMLElement.Attributes("Accessed").Value = XmlAppInfo.ProductName
                End If

                XMLElement = .DocumentElement.SelectSingleNode("/*/Header/Software_Version")
                If SaveFlag AndAlso XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Modified") Is Nothing = False Then
                    XMLElement.Attributes("Modified").Value = XmlAppInfo.Version.ToString
                End If
                If XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Accessed") Is Nothing = False Then
                    XMLElement.Attributes("Accessed").Value = XmlAppInfo.Version.ToString
                End If

                XMLElement = .DocumentElement.SelectSingleNode("/*/Header/Software_DirectoryPath")
                If SaveFlag AndAlso XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Modified") Is Nothing = False Then
                    XMLElement.Attributes("Modified").Value = XmlAppInfo.DirectoryPath
                End If
                If XMLElement Is Nothing = False AndAlso XMLElement.Attributes.GetNamedItem("Accessed") Is Nothing = False Then
                    XMLElement.Attributes("Accessed").Value = XmlAppInfo.DirectoryPath
                End If

            End If

        End With
        ' Starts the throttle window only after a successful update. The window is per instance,
        ' not per file.
        Me.OldModifyDate = NewModifyDate
    End Sub

    ''' <summary>
    ''' Replaces /Settings/Control/&lt;Ctl.Name&gt; in the open document with a fresh element
    ''' holding the control's state. It needs a document opened by StartSaveSettings or
    ''' StartLoadSettings and takes no per-file lock. Changes reach disk only through
    ''' EndSaveSettings or EndLoadSettings. Always returns True; errors propagate to the caller.
    ''' </summary>
    Public Function WriteControl(ByVal Ctl As System.Windows.Forms.Control) As System.Boolean

        Dim Use As Boolean = True
        ' A Tag of "NotUse" stores Use=False, which ReadControl later reads to skip restoring this
        ' control.
        If Not Ctl.Tag Is Nothing AndAlso Ctl.Tag.ToString = "NotUse" Then Use = False

        With Me.XmlDoc
            Dim ParentNode As System.Xml.XmlElement
            Dim XmlElement As System.Xml.XmlElement

            Me.SetModifyedFlag(True)

            Dim Node As System.Xml.XmlNode
            ' Removing the old element first keeps one element per control name, so repeated saves
            ' do not pile up entries.
            Node = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If Not Node Is Nothing Then
                Node.ParentNode.RemoveChild(Node)
                Node = Nothing
            End If

            ' Like Modify, this assumes the root is named Settings. A Control section is created
            ' only when none exists.
            ParentNode = .Item("Settings")
            ParentNode = ParentNode.Item("Control")
            If ParentNode Is Nothing Then
                ParentNode = .CreateElement("Control")
            End If
            XmlElement = .CreateElement(Ctl.Name)

            AddAttribut(XmlElement, "Use", Use.ToString)
            AddAttribut(XmlElement, "Type", Ctl.GetType.ToString)
            AddAttribut(XmlElement, "Text", Ctl.Text)
            AddAttribut(XmlElement, "Enabled", Ctl.Enabled.ToString)
            AddAttribut(XmlElement, "Visible", Ctl.Visible.ToString)

            ' GetType Is compares exact types, so subclasses of these controls store only the
            ' common attributes.
            If Ctl.GetType Is GetType(System.Windows.Forms.RadioButton) Then
                Dim Optconrol As System.Windows.Forms.RadioButton
                Optconrol = CType(Ctl, System.Windows.Forms.RadioButton)
                AddAttribut(XmlElement, "Checked", Optconrol.Checked.ToString)
            End If

            If Ctl.GetType Is GetType(System.Windows.Forms.CheckBox) Then
                Dim Chk As System.Windows.Forms.CheckBox
                Chk = CType(Ctl, System.Windows.Forms.CheckBox)
                AddAttribut(XmlElement, "Checked", Chk.Checked.ToString)
            End If

            If Ctl.GetType Is GetType(System.Windows.Forms.TrackBar) Then
                Dim track As System.Windows.Forms.TrackBar
                track = CType(Ctl, System.Windows.Forms.TrackBar)
                AddAttribut(XmlElement, "Value", track.Value.ToString)
            End If

            If Ctl.GetType Is GetType(System.Windows.Forms.ComboBox) Then
                Dim combo As System.Windows.Forms.ComboBox
                combo = CType(Ctl, System.Windows.Forms.ComboBox)
                ' SelectedIndex is stored instead of the item text. -1 means nothing was selected,
                ' and ReadControl assigns it back as-is.
                AddAttribut(XmlElement, "Value", combo.SelectedIndex.ToString)
            End If

            If Ctl.GetType Is GetType(System.Windows.Forms.ListBox) Then
                Dim List As System.Windows.Forms.ListBox
                List = CType(Ctl, System.Windows.Forms.ListBox)
                AddAttribut(XmlElement, "Value", List.SelectedIndex.ToString)
            End If

            ParentNode.AppendChild(XmlElement)
            ' Moves an existing Control section to the end of the root, or attaches a new one.
            .DocumentElement.AppendChild(ParentNode)

        End With


        Return True
    End Function


    ''' <summary>
    ''' Restores Ctl from its stored element in the open document, without the per-file lock.
    ''' Enabled is restored for all controls, the selection for exact ListBox, ComboBox and TrackBar
    ''' types, the text for TextBox, and Checked for RadioButton and CheckBox. Visible is stored but
    ''' not restored. Always returns True, even when the element is missing.
    ''' </summary>
    Public Function ReadControl(ByVal Ctl As System.Windows.Forms.Control) As System.Boolean
        Dim Use As Boolean = True
        With Me.XmlDoc
            Dim Node As System.Xml.XmlNode

            Me.SetModifyedFlag(False)

            Node = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If Not Node Is Nothing Then
                Try
                    Use = Convert.ToBoolean(Node.Attributes.GetNamedItem("Use").Value)
                    ' Checked here is "NOT_USE", while WriteControl checks "NotUse". A runtime Tag
                    ' can suppress restoring even when the stored Use is True.
                    If Not Ctl.Tag Is Nothing AndAlso Ctl.Tag.ToString = "NOT_USE" Then Use = False

                    If Use = True Then
                        ' A missing attribute or unconvertible text throws. The Catch then skips
                        ' the remaining assignments, but ones already made stay in effect.
                        Ctl.Enabled = Convert.ToBoolean(Node.Attributes.GetNamedItem("Enabled").Value)
                        If Ctl.GetType Is GetType(System.Windows.Forms.ListBox) Then
                            Dim List As System.Windows.Forms.ListBox
                            List = CType(Ctl, System.Windows.Forms.ListBox)
                            ' An index outside the current item range throws. This happens if the
                            ' list holds fewer items than when the control was saved.
                            List.SelectedIndex = Convert.ToInt32(Node.Attributes.GetNamedItem("Value").Value)
                        End If
                        If Ctl.GetType Is GetType(System.Windows.Forms.ComboBox) Then
                            Dim Combo As System.Windows.Forms.ComboBox
                            Combo = CType(Ctl, System.Windows.Forms.ComboBox)
                            Combo.SelectedIndex = Convert.ToInt32(Node.Attributes.GetNamedItem("Value").Value)
                        End If
                        If Ctl.GetType Is GetType(System.Windows.Forms.TextBox) Then
                            Dim text As System.Windows.Forms.TextBox
                            text = CType(Ctl, System.Windows.Forms.TextBox)
                            text.Text = Node.Attributes.GetNamedItem("Text").Value
                        End If

                        If Ctl.GetType Is GetType(System.Windows.Forms.RadioButton) Then
                            Dim opt As System.Windows.Forms.RadioButton
                            opt = CType(Ctl, System.Windows.Forms.RadioButton)
                            opt.Checked = Convert.ToBoolean(Node.Attributes.GetNamedItem("Checked").Value)
                        End If

                        If Ctl.GetType Is GetType(System.Windows.Forms.CheckBox) Then
                            Dim chk As System.Windows.Forms.CheckBox
                            chk = CType(Ctl, System.Windows.Forms.CheckBox)
                            chk.Checked = Convert.ToBoolean(Node.Attributes.GetNamedItem("Checked").Value)
                        End If


                        If Ctl.GetType Is GetType(System.Windows.Forms.TrackBar) Then
                            Dim track As System.Windows.Forms.TrackBar
                            track = CType(Ctl, System.Windows.Forms.TrackBar)
                            track.Value = Convert.ToInt32(Node.Attributes.GetNamedItem("Value").Value)
                        End If

                    End If

                Catch ex As Exception

                End Try
            End If

        End With

        Return True
    End Function

    ''' <summary>
    ''' Parses Wort as a Single under the current culture after replacing both "." and "," with that
    ''' culture's separator. With "," as separator, "1.5" becomes "1,5" and parses to 1.5. "1.234,5"
    ''' becomes "1,234,5", which has two separators, fails to parse and yields 0. Empty or Nothing
    ''' input also yields 0.
    ''' </summary>
    Private Function StringToValue(ByVal Wort As String) As Single
        Dim Ret As Single = 0
        'will differ from country to country
        'that is why the  format of the data for the program standard differs
        'from country to country
        ' this behaivor can cause problems whenever we change the computer
        ' to another country
        ' this is why you have to notice it at the install time
        If CurrencyDecimalSeparator.Length = 0 Then
            CurrencyDecimalSeparator = Me.GetDecimalSeparator
        End If
        '======================================================================


        If Wort Is Nothing OrElse Wort.Length = 0 Then
            Return 0
        End If
        Wort = Wort.Replace(".", CurrencyDecimalSeparator)
        Wort = Wort.Replace(",", CurrencyDecimalSeparator)
        Try
            Ret = Convert.ToSingle(Wort)
        Catch ex As Exception
            Ret = 0
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Derives the current culture's decimal separator by formatting 1.1: "1.1" gives "." and "1,1"
    ''' gives ",". Character 1 is always the separator because the integer part is a single digit.
    ''' </summary>
    Private Function GetDecimalSeparator() As String
        Dim A As Single = 1.1
        Dim s As String = A.ToString
        Return s.Substring(1, 1)
    End Function

    Public Sub EndSaveSettings(ByVal FileName As String)

        ' We have to look wheter this file is ReadOnly so we cant save it
        Dim Info As New IO.FileInfo(FileName)
        ' Only a file carrying the ReadOnly flag skips the save. Whether or not it saves, XmlDoc
        ' is cleared at the end, so the next call reloads the file.
        If Not Info.Exists OrElse (Info.Attributes And IO.FileAttributes.ReadOnly) = 0 Then
            ' We have tried that we become not an access violation exception
            ' if we save that file in the next moment the other uer close it
            ' this is a source of many problems if 2 programms acces at that 
            ' at the same time or if we close it to down or read it from a network
            ' for that reason it is recomended to saven it again if an acees can 
            '  occure
            Dim StartTime As DateTime = DateTime.Now
            ' Save is attempted repeatedly, about every millisecond, for up to 500 ms. Ready ends
            ' the loop after the first success.
            Dim Ready As Boolean
            Dim CTR As Integer
            Do
                If DateTime.Now.Subtract(StartTime).TotalMilliseconds > 500 Then Exit Do
                If Ready = True Then Exit Do

                Try
                    XmlDoc.Save(FileName)
                    Ready = True
                Catch ex As Exception
                End Try
                CTR += 1
                Thread.Sleep(1)
            Loop

            ' The warning appears only when every attempt failed. A read-only file is skipped
            ' above without any message.
            If Ready = False Then
                System.Windows.Forms.MessageBox.Show("#Warning:clsXmlBuilder:EndSaveSettings: Could not save data in " & FileName)
            End If
        End If
        XmlDoc = Nothing
    End Sub


    ''' <summary>
    ''' Get the currect methode which create them exception
    ''' </summary>
    ''' <param name="index">0 equals the calling methode 1 the methode which calls the calling methode</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function GetCallingMethod(Optional ByVal index As Integer = 0) As System.Reflection.MethodBase
        ' NoOptimization keeps this method from being inlined, which would shift the frame offsets
        ' used below.
        Dim Lst As New StackTrace()
        If index < 0 Then
            Throw New ArgumentException("Index must not be a negative number.", "index")
        End If
        ' Frame 0 is this method and frame 1 its caller, so 2 + index must exist. For example,
        ' index 0 requires at least three frames.
        If Lst.GetFrames.Length <= (2 + index) Then
            ' We expect to at least have our caller on the call stack.
            ' Anything smaller is an error.
            Throw New Exception("There aren't that much method calls.")
        End If

        ' As we need the caller's method we need to get the frame
        ' at (2 + index) equals the calling methods frame.
        Return Lst.GetFrame(2 + index).GetMethod()

    End Function

    ''' <summary>
    ''' Order: ClassName:Methodname
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCallingMethodeString(Optional ByVal Index As Integer = 0) As String
        Dim M As System.Reflection.MethodBase = GetCallingMethod(Index)
        ' Produces "Namespace.Class:Method". A frame without a declaring type would throw here.
        Dim Name As String = M.DeclaringType.UnderlyingSystemType.FullName & ":" & M.Name
        Return Name
    End Function

    ''' <summary>
    ''' Saves XmlDoc to FileName unless the file is read-only, then clears XmlDoc. If Save throws an
    ''' XmlException, the file is overwritten with a blank Settings document and a new header, and
    ''' the save is retried. Any other exception gives up after one millisecond. Either way the
    ''' method does not throw, and XmlDoc ends as Nothing.
    ''' </summary>
    Public Sub EndLoadSettings(ByVal FileName As String)
        Dim RetryCtr As Integer = 0

Retry:
        Try
            ' We have to look wheter this file is ReadOnly so we cant save it
            Dim Info As New IO.FileInfo(FileName)
            If Not Info.Exists OrElse (Info.Attributes And IO.FileAttributes.ReadOnly) = 0 Then
                ' RetryCtr limits saving to at most two attempts: the original try and one after
                ' recreating the file. A third pass through Retry only clears XmlDoc.
                If RetryCtr <= 1 Then
                    XmlDoc.Save(FileName)
                End If
            End If

        Catch eXmlException As System.Xml.XmlException
            Try
                ' CreateNewXmlFile loads a root-only document into XmlDoc, so the content that
                ' failed to save is discarded at this point.
                Me.CreateNewXmlFile(FileName)
                RetryCtr += 1
                GoTo Retry
            Catch ex As Exception
                RetryCtr += 1
            End Try
        Catch ex As Exception
            Thread.Sleep(1)
            RetryCtr += 1
        End Try
        ' The next operation must reopen the file; Modify and ReadSingleValue do so automatically
        ' when XmlDoc is Nothing.
        XmlDoc = Nothing
    End Sub



End Class
