' Stores settings in an XML file whose root element holds a Header element with creation,
' modification and access stamps, followed by two-level sections where values are kept as
' attributes, so each value is addressed by section, item and attribute name. A caller can bracket
' its work with StartSaveSettings or StartLoadSettings and then EndSaveSettings or
' EndLoadSettings, all of which share the single XmlDoc field. Modify, ReadSingleValue and
' GetFullFile instead open and write back the file themselves when no document is open, and they
' take turns through a per-file ManualResetEvent held in a shared dictionary. WriteControl and
' ReadControl copy WinForms control state into and out of a Control section and need a document
' that is already open. SetModifyedFlag refreshes the header stamps, at most once per
' TimeForModificationSeconds.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.Xml
Imports System.Text

Public Class clsXmlBuilder
    ''' <summary>
    ''' Keyed by file path with the dictionary's default comparer, so paths that differ in case or
    ''' form get separate events. Each event starts signalled, which means the file is free.
    ''' </summary>
    Public Shared LMutexItems As New Dictionary(Of String, System.Threading.ManualResetEvent)

    ''' <summary>
    ''' Returns the one event for a path and creates it on first request. The SyncLock on the
    ''' dictionary keeps two threads from adding the same key at once, and no code here ever removes
    ''' an event.
    ''' </summary>
    Public Shared Function MutexWaiter(ByVal FileName As String) As System.Threading.ManualResetEvent
        SyncLock LMutexItems
            If LMutexItems.ContainsKey(FileName) = False Then
                Dim M As New System.Threading.ManualResetEvent(True)
                LMutexItems.Add(FileName, M)
            End If
            Return LMutexItems(FileName)
        End SyncLock
    End Function

    ''' <summary>
    ''' The open document shared by all instance methods. A Start method sets it and an End method
    ''' saves as needed and sets it back to Nothing; Modify, ReadSingleValue and GetFullFile test it
    ''' for Nothing to decide whether to open and close the file themselves.
    ''' </summary>
    Private XmlDoc As XmlDocument
    ''' <summary>
    ''' Time of this instance's last header refresh. It starts at Date.MinValue, so the first
    ''' SetModifyedFlag call always gets past the throttle.
    ''' </summary>
    Private OldModifyDate As Date
    Private SystemGlobalizationNumberFormatInfo As New System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' Empty until StringToValue first runs and fills it from the current culture. A caller may set
    ''' it beforehand to force a particular separator.
    ''' </summary>
    Public CurrencyDecimalSeparator As String = ""
    ''' <summary>
    ''' Minimum gap between header refreshes. With 30, a refresh 20 seconds after the last one is
    ''' skipped, while one 31 seconds after it runs.
    ''' </summary>
    Public Property TimeForModificationSeconds As Integer = 30
    ''' <summary>
    ''' When False, ReadSingleValue drops a document it opened without writing it, so the refreshed
    ''' Accessed stamp is not persisted.
    ''' </summary>
    Public Property SaveModifyFlagAfterReadSingleValue As Boolean = True
    ''' <summary>
    ''' Only read when a new file is created. Code page 1200 (UTF-16) gets a UTF-16 declaration,
    ''' every other encoding gets an ISO-8859-1 one, and XmlDocument.Save writes in the declared
    ''' encoding.
    ''' </summary>
    Public Property Encoding As Text.Encoding = Text.Encoding.GetEncoding("ISO-8859-1")
    ''' <summary>
    ''' True suppresses the diagnostic message box that ReadSingleValue shows when its XPath lookup
    ''' throws.
    ''' </summary>
    Public HideError As Boolean
     
    ''' <summary>
    ''' Opens a document for writing. With OverWriteIfExisting the old file is deleted first, so a
    ''' fresh file with a new header is created. The document is then loaded from disk even right
    ''' after creation. Returns False for an empty name, or when the file still does not exist after
    ''' the creation step.
    ''' </summary>
    Public Function StartSaveSettings(ByVal FileName As String, ByVal OverWriteIfExisting As Boolean) As Boolean
        If String.IsNullOrEmpty(FileName) = True Then Return False
        If OverWriteIfExisting = True AndAlso System.IO.File.Exists(FileName) = True Then System.IO.File.Delete(FileName)
        XmlDoc = New XmlDocument()
        If System.IO.File.Exists(FileName) = False Then
            CreateNewXmlFile(FileName)
        End If
        If System.IO.File.Exists(FileName) = False Then Return False
        XmlDoc.Load(FileName)
        Return True
    End Function

    ''' <summary>
    ''' Opens an existing file only. A missing file returns False and leaves XmlDoc unchanged, and
    ''' malformed XML makes Load throw to the caller.
    ''' </summary>
    Public Function StartLoadSettings(ByVal FileName As String) As Boolean
        If String.IsNullOrEmpty(FileName) = True Then Return False
        If System.IO.File.Exists(FileName) = False Then Return False
        XmlDoc = New XmlDocument()
        XmlDoc.Load(FileName)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the in-memory document with an empty Settings root plus a new header and saves it
    ''' to FileName. EndLoadSettings also calls this, which discards whatever document was loaded.
    ''' </summary>
    Private Sub CreateNewXmlFile(ByVal FileName As String)
        If Me.Encoding.CodePage = 1200 Then
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If
        WriteHeader()
        XmlDoc.Save(FileName)
    End Sub

    ''' <summary>
    ''' Builds the Header element. Each child gets Created, Modified and Accessed attributes that
    ''' all start with the same value; SetModifyedFlag later rewrites only Modified and Accessed, so
    ''' Created keeps its first value. The child names must match the XPath paths used in
    ''' SetModifyedFlag.
    ''' </summary>
    Private Sub WriteHeader()
        With XmlDoc
            Dim XmlHeader = .CreateElement("Header")
            Dim XmlElement As XmlElement
            XmlElement = .CreateElement("Date")
            ' Now.ToString uses the current culture, so stamps written under different cultures
            ' come out in different formats.
            Me.AddAttribut(XmlElement, "Created", Now.ToString)
            Me.AddAttribut(XmlElement, "Modified", Now.ToString)
            Me.AddAttribut(XmlElement, "Accessed", Now.ToString)
            XmlHeader.AppendChild(XmlElement)
            If My.Computer Is Nothing = False Then
                XmlElement = .CreateElement("Computer_Name")
                AddAttribut(XmlElement, "Created", My.Computer.Name)
                AddAttribut(XmlElement, "Modified", My.Computer.Name)
                AddAttribut(XmlElement, "Accessed", My.Computer.Name)
                XmlHeader.AppendChild(XmlElement)
                XmlElement = .CreateElement("Operating_System")
                AddAttribut(XmlElement, "Created", My.Computer.Info.OSFullName)
                AddAttribut(XmlElement, "Modified", My.Computer.Info.OSFullName)
                AddAttribut(XmlElement, "Accessed", My.Computer.Info.OSFullName)
                XmlHeader.AppendChild(XmlElement)
                XmlElement = .CreateElement("Operating_Version")
                AddAttribut(XmlElement, "Created", My.Computer.Info.OSVersion)
                AddAttribut(XmlElement, "Modified", My.Computer.Info.OSVersion)
                AddAttribut(XmlElement, "Accessed", My.Computer.Info.OSVersion)
                XmlHeader.AppendChild(XmlElement)
            End If
            Dim AssemblyInfo = GetApplicationInfo()
            If AssemblyInfo Is Nothing = False Then
                XmlElement = .CreateElement("Software_Name")
                AddAttribut(XmlElement, "Created", AssemblyInfo.ProductName)
                AddAttribut(XmlElement, "Modified", AssemblyInfo.ProductName)
                AddAttribut(XmlElement, "Accessed", AssemblyInfo.ProductName)
                XmlHeader.AppendChild(XmlElement)
                XmlElement = .CreateElement("Software_Version")
                AddAttribut(XmlElement, "Created", AssemblyInfo.Version.ToString)
                AddAttribut(XmlElement, "Modified", AssemblyInfo.Version.ToString)
                AddAttribut(XmlElement, "Accessed", AssemblyInfo.Version.ToString)
                XmlHeader.AppendChild(XmlElement)
                XmlElement = .CreateElement("Software_DirectoryPath")
                AddAttribut(XmlElement, "Created", AssemblyInfo.DirectoryPath)
                AddAttribut(XmlElement, "Modified", AssemblyInfo.DirectoryPath)
                AddAttribut(XmlElement, "Accessed", AssemblyInfo.DirectoryPath)
                XmlHeader.AppendChild(XmlElement)
            End If
            XmlDoc.DocumentElement.AppendChild(XmlHeader)
        End With
    End Sub

    ''' <summary>
    ''' Describes the assembly that contains this class, which is the entry application only when
    ''' this class is compiled into it. If any exception occurs the result is Nothing, and
    ''' WriteHeader and SetModifyedFlag then skip the Software_ elements.
    ''' </summary>
    Private Function GetApplicationInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Dim AssemblyInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = Nothing
        Try
            Dim CurrentAssembly = System.Reflection.Assembly.GetEntryAssembly()
            AssemblyInfo = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception

        End Try
        Return AssemblyInfo
    End Function

    ''' <summary>
    ''' Appends a child element named Key. Value is passed as the namespace URI, not as text
    ''' content.
    ''' </summary>
    Private Sub AddElement(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)
        Dim XN As XmlNode
        XN = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.AppendChild(XN)
    End Sub

    ''' <summary>
    ''' SetAttribute replaces an existing attribute of the same name, so repeated writes update the
    ''' value rather than adding a second one.
    ''' </summary>
    Private Sub AddAttribut(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)
        Dim XN As XmlNode
        XN = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.SetAttribute(Key, Value)
    End Sub

    ''' <summary>
    ''' Sets one attribute and creates the section and item elements when they are missing. With no
    ''' open document, the call opens or creates the file, stamps Modified and Accessed, and then
    ''' saves and closes it at the end. With an open document, the change stays in memory until the
    ''' caller's EndSaveSettings. Returns False after any swallowed exception, including an empty
    ''' BaseKey or ControlName, where Substring(0, 1) throws.
    ''' </summary>
    Public Function Modify(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByVal Value As String) As Boolean
        SyncLock MutexWaiter(FileName)
            ' The wait result is ignored, so after ten seconds the call goes on even if another
            ' call still holds the file. Reset then closes the gate for others until the Set
            ' below.
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock
        Dim Result As Boolean = False
        Try
            Dim OpenFlag = True
            If XmlDoc Is Nothing = True Then
                OpenFlag = False
                Me.StartSaveSettings(FileName, False)
                SetModifyedFlag(True)
            End If
            ' XML element names cannot start with a digit, so such names get an A prefix, and
            ' spaces then become underscores; for example, BaseKey "1 Main" becomes "A1_Main".
            ' ReadSingleValue applies the same mapping, so reads find the same element.
            If SELREREX.String.modString.IsNumeric(BaseKey.Substring(0, 1)) = True Then BaseKey = "A" & BaseKey
            If SELREREX.String.modString.IsNumeric(ControlName.Substring(0, 1)) = True Then ControlName = "A" & ControlName
            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")
            With XmlDoc
                Dim SN As XmlNode
                Dim XL, XL2 As XmlElement
                Try
                    SN = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")
                    If SN Is Nothing = True Then
                        ' Item returns the first child element with that name, or Nothing. When
                        ' the root is not named Settings, the next line therefore throws, and the
                        ' caught exception leaves Result False.
                        XL = .Item("Settings")
                        XL = XL.Item(BaseKey)
                        If XL Is Nothing = True Then XL = .CreateElement(BaseKey)
                        XL2 = XL.Item(ControlName)
                        If XL2 Is Nothing = True Then XL2 = .CreateElement(ControlName)
                        AddAttribut(XL2, AttributName, Value)
                        ' AppendChild on a node already in the tree first removes it, so existing
                        ' section and item elements move to the end of their parent instead of
                        ' being duplicated.
                        XL.AppendChild(XL2)
                        .DocumentElement.AppendChild(XL)
                        Result = True
                    Else
                        SN.Attributes.GetNamedItem(AttributName).Value = Value
                        Result = True
                    End If
                Catch ex As Exception

                End Try
            End With
            ' Only a document opened by this call is saved and closed here.
            If OpenFlag = False Then
                Me.EndSaveSettings(FileName)
            End If
        Catch ex As Exception

        End Try
        ' Set sits outside both Try blocks, so the gate reopens even when the work above failed.
        MutexWaiter(FileName).Set()
        Return Result
    End Function

    ''' <summary>
    ''' Lists the file with duplicate lines kept.
    ''' </summary>
    Public Function GetFullFile(ByVal FileName As String) As List(Of String)
        Return GetFullFile(FileName, False)
    End Function

    ''' <summary>
    ''' Flattens the document into lines of the form section;item;attribute;value. Every element is
    ''' visited, and the attributes of each child and grandchild are emitted with their parent's
    ''' name as the section, so an attribute three levels down appears twice: Settings/Header/Date
    ''' with Created=X yields "Header;Date;Created;X" once while visiting Settings and again while
    ''' visiting Header. RemoveDoubleEntries drops such repeats with a linear Contains check. A
    ''' missing file returns an empty list, and an exception stops the scan and returns the lines
    ''' gathered so far.
    ''' </summary>
    Public Function GetFullFile(ByVal FileName As String, ByVal RemoveDoubleEntries As Boolean) As List(Of String)
        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock
        Dim AllFileEntries As New List(Of String)
        Try
            If IO.File.Exists(FileName) = True Then
                ' An already open document is scanned as it is, whatever FileName names. Only a
                ' document opened here is closed at the end.
                Dim OpenFlag As Boolean = XmlDoc IsNot Nothing
                If OpenFlag = False Then StartLoadSettings(FileName)
                ' Only Accessed is refreshed, but EndLoadSettings writes the document back, so
                ' listing a file that this call opened also rewrites it.
                SetModifyedFlag(False)

                Dim BaseKey As String = ""
                Dim ControlName As String = ""
                Dim AttributName As String = ""
                Dim AttributValue As String = ""

                With XmlDoc
                    ' GetElementsByTagName("*") returns every element in document order, root
                    ' included, which is why the nested loops see each level more than once.
                    Dim XmlNodeList = .GetElementsByTagName("*")
                    For Each XmlNodeElement As XmlNode In XmlNodeList
                        BaseKey = ""
                        ControlName = ""
                        AttributName = ""
                        AttributValue = ""
                        ControlName = XmlNodeElement.Name
                        For Each XmlNodeItem As XmlNode In XmlNodeElement.ChildNodes
                            BaseKey = XmlNodeItem.ParentNode.Name
                            ControlName = XmlNodeItem.Name
                            If XmlNodeItem Is Nothing = False AndAlso XmlNodeItem.ChildNodes Is Nothing = False Then
                                For Each XmlNodeSubNode As XmlNode In XmlNodeItem.ChildNodes
                                    BaseKey = XmlNodeSubNode.ParentNode.Name
                                    ControlName = XmlNodeSubNode.Name
                                    For Each XAttributs As XmlAttribute In XmlNodeSubNode.Attributes
                                        AttributName = XAttributs.Name
                                        AttributValue = XAttributs.Value
                                        If AttributValue Is Nothing = True Then AttributValue = String.Empty
                                        Dim TextLine As String = String.Concat(BaseKey, ";", ControlName, ";", AttributName, ";", AttributValue)
                                        If RemoveDoubleEntries = True Then
                                            If AllFileEntries.Contains(TextLine) = False Then AllFileEntries.Add(TextLine)
                                        Else
                                            AllFileEntries.Add(TextLine)
                                        End If
                                    Next
                                Next
                            End If
                            ' Attributes of the child itself, reported with the visited element as
                            ' the section.
                            For Each XAttributs As XmlAttribute In XmlNodeItem.Attributes
                                AttributName = XAttributs.Name
                                AttributValue = XAttributs.Value
                                If AttributValue Is Nothing = True Then AttributValue = String.Empty
                                Dim TextLine As String = String.Concat(BaseKey, ";", ControlName, ";", AttributName, ";", AttributValue)
                                If RemoveDoubleEntries = True Then
                                    If AllFileEntries.Contains(TextLine) = False Then AllFileEntries.Add(TextLine)
                                Else
                                    AllFileEntries.Add(TextLine)
                                End If
                            Next
                        Next

                    Next
                End With
                ' Closing through EndLoadSettings writes the document back when the file is
                ' writable.
                If OpenFlag = False Then EndLoadSettings(FileName)
            End If
        Catch ex As Exception

        End Try
        MutexWaiter(FileName).Set()
        Return AllFileEntries
    End Function

    ''' <summary>
    ''' Same lookup as the five-argument version, but Value is set to DefaultValue whenever the
    ''' lookup fails, so the caller always gets a value.
    ''' </summary>
    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String, ByVal DefaultValue As String) As Boolean
        Dim Result = ReadSingleValue(FileName, BaseKey, ControlName, AttributName, Value)
        If Result = False Then
            Value = DefaultValue
        End If
        Return Result
    End Function

    Public Function ReadSingleValue(ByVal FileName As String, ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByRef Value As String) As Boolean
        SyncLock MutexWaiter(FileName)
            MutexWaiter(FileName).WaitOne(10000)
            MutexWaiter(FileName).Reset()
        End SyncLock
        Dim Result As Boolean = False
        Try
            Dim OpenFlag As Boolean = True
            If IO.File.Exists(FileName) = True Then

                If XmlDoc Is Nothing = True Then
                    OpenFlag = False
                    Me.StartLoadSettings(FileName)
                    SetModifyedFlag(False)
                End If
                If SELREREX.String.modString.IsNumeric(BaseKey.Substring(0, 1)) = True Then BaseKey = "A" & BaseKey
                If SELREREX.String.modString.IsNumeric(ControlName.Substring(0, 1)) = True Then ControlName = "A" & ControlName
                BaseKey = BaseKey.Replace(" ", "_")
                ControlName = ControlName.Replace(" ", "_")
                AttributName = AttributName.Replace(" ", "_")
                With XmlDoc
                    Dim SN As XmlNode
                    Try
                        ' Unlike Modify, no predicate is used here; the attribute is picked by
                        ' name from the first matching element. Names that are not valid XPath
                        ' steps make SelectSingleNode throw.
                        SN = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName)
                        If SN Is Nothing = False AndAlso SN.Attributes Is Nothing = False AndAlso SN.Attributes.Count > 0 Then
                            If SN.Attributes(AttributName) Is Nothing = False Then
                                Value = SN.Attributes(AttributName).Value
                                Result = True
                            End If
                        End If
                    Catch ex As Exception
                        If HideError = False Then
                            Dim SELREREX As New Text.StringBuilder
                            SELREREX.AppendLine("")
                            SELREREX.AppendLine("FileName: " & FileName & ", BaseKey: " & BaseKey & ", ControlName: " & ControlName & ", AttributName: " & AttributName & ", Value: " & Value)
                            ' Adds this method and up to five callers above it. If the stack is
                            ' shallower, GetCallingMethod throws; that exception skips the message
                            ' box and is swallowed by the outer Catch.
                            For i As Integer = 0 To 5
                                SELREREX.AppendLine(Me.GetCallingMethodeString(i))
                            Next
                            Windows.Forms.MessageBox.Show(SELREREX.ToString)
                        End If
                    End Try
                End With
                ' Only a document opened by this call is closed here. When
                ' SaveModifyFlagAfterReadSingleValue is False it is not written back first.
                If OpenFlag = False Then
                    If Me.SaveModifyFlagAfterReadSingleValue = True Then
                        Me.EndLoadSettings(FileName)
                    Else
                        XmlDoc = Nothing
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        MutexWaiter(FileName).Set()
        Return Result
    End Function

    ''' <summary>
    ''' Refreshes the header stamps in the open document: Accessed on every run, and Modified only
    ''' when SaveFlag is True. Only attributes that already exist are updated, and missing header
    ''' elements are not created. The change is made in memory, so the stamps reach disk only when
    ''' an End method saves.
    ''' </summary>
    Private Sub SetModifyedFlag(ByVal SaveFlag As Boolean)
        Dim NowDate = Now()
        Dim TS = NowDate.Subtract(Me.OldModifyDate)
        ' Within TimeForModificationSeconds of the last refresh, nothing is touched. OldModifyDate
        ' advances only at the end, so a call that exits because no document is open does not
        ' restart the interval.
        If TS.TotalSeconds < Me.TimeForModificationSeconds Then
            'Es ist noch zu früh, die Werte zu speichern
            Exit Sub
        End If
        If XmlDoc Is Nothing = True Then Exit Sub
        If XmlDoc.DocumentElement Is Nothing Then Exit Sub
        Dim XN As XmlNode

        Dim AssemblyInfo = GetApplicationInfo()

        XN = XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Date")
        If SaveFlag = True AndAlso XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Modified") Is Nothing = False Then XN.Attributes("Modified").Value = Now.ToString
        If XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Accessed") Is Nothing = False Then XN.Attributes("Accessed").Value = Now.ToString

        If My.Computer Is Nothing = False Then
            XN = XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Computer_Name")
            If SaveFlag = True AndAlso XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Modified") Is Nothing = False Then XN.Attributes("Modified").Value = My.Computer.Name
            If XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Accessed") Is Nothing = False Then XN.Attributes("Accessed").Value = My.Computer.Name

            XN = XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Operating_System")
            If SaveFlag = True AndAlso XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Modified") Is Nothing = False Then XN.Attributes("Modified").Value = My.Computer.Info.OSFullName
            If XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Accessed") Is Nothing = False Then XN.Attributes("Accessed").Value = My.Computer.Info.OSFullName

            XN = XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Operating_Version")
            If SaveFlag = True AndAlso XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Modified") Is Nothing = False Then XN.Attributes("Modified").Value = My.Computer.Info.OSVersion
            If XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Accessed") Is Nothing = False Then XN.Attributes("Accessed").Value = My.Computer.Info.OSVersion
        End If

        If AssemblyInfo Is Nothing = False Then
            XN = XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Software_Name")
            If SaveFlag = True AndAlso XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Modified") Is Nothing = False Then XN.Attributes("Modified").Value = AssemblyInfo.ProductName
            If XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Accessed") Is Nothing = False Then XN.Attributes("Accessed").Value = AssemblyInfo.ProductName

            XN = XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Software_Version")
            If SaveFlag = True AndAlso XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Modified") Is Nothing = False Then XN.Attributes("Modified").Value = AssemblyInfo.Version.ToString
            If XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Accessed") Is Nothing = False Then XN.Attributes("Accessed").Value = AssemblyInfo.Version.ToString

            XN = XmlDoc.DocumentElement.SelectSingleNode("/*/Header/Software_DirectoryPath")
            If SaveFlag = True AndAlso XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Modified") Is Nothing = False Then XN.Attributes("Modified").Value = AssemblyInfo.DirectoryPath
            If XN Is Nothing = False AndAlso XN.Attributes.GetNamedItem("Accessed") Is Nothing = False Then XN.Attributes("Accessed").Value = AssemblyInfo.DirectoryPath
        End If
        Me.OldModifyDate = NowDate
    End Sub


    ''' <summary>
    ''' Stores a control under /Settings/Control/&lt;control name&gt; in the open document.
    ''' StartSaveSettings must have been called first, and the change reaches disk only through
    ''' EndSaveSettings. The old element is removed and a new one built, so attributes from an
    ''' earlier write do not survive. Type-specific values are chosen by exact type, so a class
    ''' derived from CheckBox, for example, gets no Checked attribute. The result is always True;
    ''' errors, such as a control name that is not a valid XML name, propagate to the caller.
    ''' </summary>
    Public Function WriteControl(ByVal Ctl As Windows.Forms.Control) As Boolean
        Dim Xuse As Boolean = True
        ' Option Compare Text makes this comparison case-insensitive, so a Tag of "notuse" also
        ' stores Use as False.
        If Ctl.Tag Is Nothing = False AndAlso Ctl.Tag.ToString = "NotUse" Then Xuse = False

        With XmlDoc
            Dim XL As XmlElement
            Dim XN As XmlNode
            Dim RB As Windows.Forms.RadioButton, CHB As Windows.Forms.CheckBox, TrB As Windows.Forms.TrackBar
            Dim CMB As Windows.Forms.ComboBox, LB As Windows.Forms.ListBox
            SetModifyedFlag(True)
            ' The control's Name becomes both the XPath step and the element name, so it must be a
            ' valid XML name.
            XN = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If XN Is Nothing = False Then
                XN.ParentNode.RemoveChild(XN)
                XN = Nothing
            End If

            XL = .Item("Settings")
            XL = XL.Item("Control")
            If XL Is Nothing = True Then XL = .CreateElement("Control")
            Dim XE As XmlElement = .CreateElement(Ctl.Name)
            AddAttribut(XE, "Use", Xuse.ToString)
            AddAttribut(XE, "Type", Ctl.GetType.ToString)
            AddAttribut(XE, "Text", Ctl.Text)
            Me.AddAttribut(XE, "Enabled", Ctl.Enabled.ToString)
            Me.AddAttribut(XE, "Visible", Ctl.Visible.ToString)
            If Ctl.GetType Is GetType(Windows.Forms.RadioButton) Then
                RB = DirectCast(Ctl, Windows.Forms.RadioButton)
                Me.AddAttribut(XE, "Checked", RB.Checked.ToString)
            End If
            If Ctl.GetType Is GetType(Windows.Forms.CheckBox) Then
                CHB = DirectCast(Ctl, Windows.Forms.CheckBox)
                Me.AddAttribut(XE, "Checked", CHB.Checked.ToString)
            End If
            If Ctl.GetType Is GetType(Windows.Forms.TrackBar) Then
                TrB = DirectCast(Ctl, Windows.Forms.TrackBar)
                Me.AddAttribut(XE, "Value", TrB.Value.ToString)
            End If

            If Ctl.GetType Is GetType(Windows.Forms.ComboBox) Then
                CMB = DirectCast(Ctl, Windows.Forms.ComboBox)
                ' The selected index is stored rather than the item text, and -1 means no
                ' selection.
                Me.AddAttribut(XE, "Value", CMB.SelectedIndex.ToString)
            End If
            If Ctl.GetType Is GetType(Windows.Forms.ListBox) Then
                LB = DirectCast(Ctl, Windows.Forms.ListBox)
                Me.AddAttribut(XE, "Value", LB.SelectedIndex.ToString)
            End If

            XL.AppendChild(XE)
            ' Appending an existing Control element again moves it to the end of the root rather
            ' than adding a second one.
            .DocumentElement.AppendChild(XL)
        End With
        Return True
    End Function

    ''' <summary>
    ''' Restores a control from the open document, so a Start method must have been called first.
    ''' Restoring is turned off by Use being False in the file, or by a Tag of NOT_USE, which is
    ''' compared case-insensitively. Enabled is applied for every type, followed by one
    ''' type-specific value; Visible is never restored, and Text only for a TextBox. A missing
    ''' element leaves the control unchanged, a missing attribute or failing assignment silently
    ''' stops the remaining steps, and the result is always True.
    ''' </summary>
    Public Function ReadControl(ByVal Ctl As Windows.Forms.Control) As Boolean
        Dim Xuse As Boolean = True
        With XmlDoc
            Dim XN As XmlNode
            Dim LB As Windows.Forms.ListBox, CMB As Windows.Forms.ComboBox, SELREREX As Windows.Forms.TextBox, RB As Windows.Forms.RadioButton, CHB As Windows.Forms.CheckBox, TrB As Windows.Forms.TrackBar
            SetModifyedFlag(False)
            XN = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If XN Is Nothing = False Then
                Try
                    Xuse = Convert.ToBoolean(XN.Attributes.GetNamedItem("Use").Value)
                    If Ctl.Tag Is Nothing = False AndAlso Ctl.Tag.ToString = "NOT_USE" Then Xuse = False
                    If Xuse = True Then
                        Ctl.Enabled = Convert.ToBoolean(XN.Attributes.GetNamedItem("Enabled").Value)
                        If Ctl.GetType Is GetType(Windows.Forms.ListBox) Then
                            LB = DirectCast(Ctl, Windows.Forms.ListBox)
                            ' An index outside the list's range, such as a stored 5 with three
                            ' items, throws and is swallowed, leaving the earlier Enabled change
                            ' in place. A stored -1 clears the selection.
                            LB.SelectedIndex = Convert.ToInt32(XN.Attributes.GetNamedItem("Value").Value)
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.ComboBox) Then
                            CMB = DirectCast(Ctl, Windows.Forms.ComboBox)
                            CMB.SelectedIndex = Convert.ToInt32(XN.Attributes.GetNamedItem("Value").Value)
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.TextBox) Then
                            SELREREX = DirectCast(Ctl, Windows.Forms.TextBox)
                            SELREREX.Text = XN.Attributes.GetNamedItem("Text").Value
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.RadioButton) Then
                            RB = DirectCast(Ctl, Windows.Forms.RadioButton)
                            RB.Checked = Convert.ToBoolean(XN.Attributes.GetNamedItem("Checked").Value)
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.CheckBox) Then
                            CHB = DirectCast(Ctl, Windows.Forms.CheckBox)
                            CHB.Checked = Convert.ToBoolean(XN.Attributes.GetNamedItem("Checked").Value)
                        End If
                        If Ctl.GetType Is GetType(Windows.Forms.TrackBar) Then
                            TrB = DirectCast(Ctl, Windows.Forms.TrackBar)
                            TrB.Value = Convert.ToInt32(XN.Attributes.GetNamedItem("Value").Value)
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Parses a number written with either '.' or ',' by turning both into the current separator;
    ''' under a culture using ',', the text "1.5" becomes "1,5" and yields 1.5. Text holding both
    ''' marks, like "1,234.5", ends up with two separators and fails to parse. Such text returns 0,
    ''' as do empty and unparsable text.
    ''' </summary>
    Private Function StringToValue(ByVal Wort As String) As Single
        If CurrencyDecimalSeparator.Length = 0 Then CurrencyDecimalSeparator = Me.GetDecimalSeparator()
        If String.IsNullOrEmpty(Wort) Then Return 0
        Wort = Wort.Replace(".", CurrencyDecimalSeparator)
        Wort = Wort.Replace(",", CurrencyDecimalSeparator)
        Try
            Return Convert.ToSingle(Wort)
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Formats 1.1 with the current culture and takes the second character, giving "." for "1.1"
    ''' and "," for "1,1". This relies on the separator being a single character.
    ''' </summary>
    Private Function GetDecimalSeparator() As String
        Dim F As Single = 1.1
        Dim S As String = F.ToString
        Return S.Substring(1, 1)
    End Function

    ''' <summary>
    ''' Writes the open document unless the file exists and is read-only, then clears XmlDoc in
    ''' every case. A failed save, for example while another process holds the file, is retried
    ''' about every millisecond for up to 500 ms before a warning box appears. A read-only file is
    ''' skipped without any warning.
    ''' </summary>
    Public Sub EndSaveSettings(ByVal FileName As String)
        Dim IsSaved As Boolean
        Dim FI = New System.IO.FileInfo(FileName)
        If FI.Exists = False OrElse (FI.Attributes And IO.FileAttributes.ReadOnly) <> IO.FileAttributes.ReadOnly Then
            Dim T = Date.Now
            Dim N As Integer
            Do
                Dim X = Date.Now
                Dim TS = X.Subtract(T)
                If TS.TotalMilliseconds > 500 Then Exit Do
                If IsSaved = True Then Exit Do
                Try
                    XmlDoc.Save(FileName)
                    IsSaved = True
                Catch ex As Exception

                End Try
                N += 1
                System.Threading.Thread.Sleep(1)
            Loop
            If IsSaved = False Then
                Windows.Forms.MessageBox.Show("#Warning:clsXmlBuilder:EndSaveSettings: Could not save data in " & FileName)
            End If
        End If
        XmlDoc = Nothing
    End Sub

    ''' <summary>
    ''' NoOptimization keeps the JIT from inlining this method, which would shift the frame numbers.
    ''' Frame 0 is this method and frame 1 its caller, so index 0 returns frame 2, the caller's
    ''' caller. With four frames, index 2 throws because 4 &lt;= 4.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethod(Optional ByVal index As Integer = 0) As System.Reflection.MethodBase
        Dim stackTrace As New StackTrace()
        If index < 0 Then

            Throw New ArgumentException("Index must not be a negative number.", "index")
        End If
        If stackTrace.GetFrames().Length <= 2 + index Then

            Throw New Exception("There aren't that much method calls.")
        End If
        Return stackTrace.GetFrame(2 + index).GetMethod
    End Function

    ''' <summary>
    ''' Gives "Namespace.Type:Method" for the frame that GetCallingMethod picks. Because this method
    ''' is frame 1 there, index 0 names the method that called this one.
    ''' </summary>
    Public Function GetCallingMethodeString(Optional ByVal Index As Integer = 0) As String
        Dim M = Me.GetCallingMethod(Index)
        Return M.DeclaringType.UnderlyingSystemType.FullName & ":" & M.Name
    End Function

    ''' <summary>
    ''' Writes the document back and clears XmlDoc. The Exit Do after the Try ends the loop after
    ''' one pass, so a failed save is not retried and no warning is shown, unlike in
    ''' EndSaveSettings. If saving raises an XmlException, the file is replaced by a new empty
    ''' Settings document with a fresh header, and the loaded content is not written.
    ''' </summary>
    Public Sub EndLoadSettings(ByVal FileName As String)
        Dim I As Integer = 0
        Do
            Try
                Dim FI = New System.IO.FileInfo(FileName)
                ' Compares the whole attribute set with ReadOnly alone, so only a file whose
                ' attributes are exactly ReadOnly is skipped.
                If FI.Attributes <> IO.FileAttributes.ReadOnly Then
                    If I <= 1 Then
                        XmlDoc.Save(FileName)
                    End If
                End If
            Catch ex2 As XmlException
                Try
                    CreateNewXmlFile(FileName)
                    I += 1
                Catch exxk As Exception

                End Try
            Catch ex As Exception
                System.Threading.Thread.Sleep(1)
                I += 1
            End Try
            Exit Do
        Loop
        XmlDoc = Nothing
    End Sub

End Class
