' Keeps a settings XML file in one in-memory XmlDocument whose root element is Settings, holding a
' Header element with Created/Modified/Accessed stamps and, under each base key, one element per
' control whose values are attributes. StartSaveSettings or StartLoadSettings opens the document,
' WriteControl, ReadControl, Modify and ReadSingleValue work on it, and EndSaveSettings or
' EndLoadSettings writes it back and sets it to Nothing. Modify, ReadSingleValue and GetFullFile
' open and close the file themselves only when no document is open; an already open document is
' left to the caller to end. A shared ManualResetEvent per file name makes those three wait for
' one another across instances and threads. SetModifyedFlag refreshes the header stamps at most
' once per TimeForModificationSeconds.
Option Compare Text
Option Explicit On
Option Infer On
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading.Thread
Imports System.Xml
Imports FrequencyInterfaceLibrary.modHelpers
Imports INPUT___SimpleDatabase.modHelpers
Imports INPUT___SimpleDatabase.TB.Files.Routines
Imports INPUT___SimpleDatabase.TB.String.modString
Imports Interface___Main
Imports TB.ComputerDiagnostic
Imports System.Threading

''' <summary>
''' Each instance holds at most one open document, so Start and End calls must be paired on the same
''' instance before another file is opened.
''' </summary>
Public Class clsXmlBuilder

    ''' <summary>
    ''' Nothing means no document is open; Modify, ReadSingleValue and GetFullFile test this to
    ''' decide whether they must open and close the file themselves.
    ''' </summary>
    Private XmlDoc As xmlDocument
    ''' <summary>
    ''' Time of the last header stamp update. It starts at DateTime.MinValue, so the first
    ''' SetModifyedFlag call on an open document always updates.
    ''' </summary>
    Private OldModifyDate As DateTime
    Private SystemGlobalizationNumberFormatInfo As New NumberFormatInfo
    ''' <summary>
    ''' Empty means not yet known; StringToValue fills it from the current culture on first use.
    ''' </summary>
    Public CurrencyDecimalSeparator As String = ""
    ''' <summary>
    ''' When True, ReadSingleValue writes no debug log for a failed lookup.
    ''' </summary>
    Public HideError As Boolean
    ''' <summary>
    ''' Minimum gap between two header stamp updates by one instance.
    ''' </summary>
    Public Property TimeForModificationSeconds As Integer = 30
    ''' <summary>
    ''' When False, ReadSingleValue releases a document it opened itself without writing back the
    ''' Accessed stamp.
    ''' </summary>
    Public Property SaveModifyFlagAfterReadSingleValue As Boolean = True
    ''' <summary>
    ''' Only its CodePage is checked, in CreateNewXmlFile, to pick the declaration written into a
    ''' new file.
    ''' </summary>
    Public Property Encoding As Encoding = Encoding.GetEncoding("ISO-8859-1")
    ''' <summary>
    ''' Shared by all instances, so two builders using the same file name string wait on the same
    ''' event. Events are never removed.
    ''' </summary>
    Public Shared _LMutexItems As Dictionary(Of String, ManualResetEvent) = Nothing
    ''' <summary>
    ''' Timeout in milliseconds used by Modify through TakeWaiter.
    ''' </summary>
    Private Shared MaximumLockerWaitTime As Integer = 30000
    ''' <summary>
    ''' Guards creation of the dictionary and its entries.
    ''' </summary>
    Private Shared ReadOnly _LMutexItemsLock As New Object


#Region "MutexWaiter"


    ''' <summary>
    ''' Returns the one event for a file name, creating it on first request. Keys are compared as
    ''' exact strings, so "a.xml", "A.XML" and a full path to the same file get separate events.
    ''' </summary>
    Public Shared Function MutexWaiter(FileName As String) As ManualResetEvent
        SyncLock _LMutexItemsLock
            If _LMutexItems Is Nothing Then _LMutexItems = New Dictionary(Of String, ManualResetEvent)
            If _LMutexItems.ContainsKey(FileName) = False Then
                ' Created signalled, so the first caller for a file passes without waiting.
                Dim newMRE As New ManualResetEvent(True)
                _LMutexItems.Add(FileName, newMRE)
            End If
            Return _LMutexItems(FileName)
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits until the event is signalled and resets it in one step, so only one caller gets it.
    ''' Returns False when the timeout runs out first.
    ''' </summary>
    Private Shared Function TakeWaiter(Waiter As ManualResetEvent, Timeout As Integer) As Boolean
        ' The timeout covers all attempts together, not each wait.
        Dim sw = Stopwatch.StartNew()
        Do
            ' Example: with a 30000 ms timeout and 12000 ms already spent losing races, the next
            ' wait may last at most 18000 ms.
            Dim Remaining As Integer = Timeout - CInt(sw.ElapsedMilliseconds)
            If Remaining < 0 OrElse Waiter.WaitOne(Remaining) = False Then Return False
            ' Several waiters can wake on the same Set; inside the lock only the first still sees
            ' the event signalled and resets it, the others loop and wait again.
            SyncLock Waiter
                If Waiter.WaitOne(0) Then
                    Waiter.Reset()
                    Return True
                End If
            End SyncLock
        Loop
    End Function

#End Region


#Region "Start / End"


    ''' <summary>
    ''' Opens FileName for writing, creating it with an empty Settings skeleton if missing, and
    ''' returns True only when the document loaded. With OverWriteIfExisting the old file is first
    ''' moved aside, so the result starts from the skeleton.
    ''' </summary>
    Public Function StartSaveSettings(FileName As String, OverWriteIfExisting As Boolean) As Boolean
        Dim result As Boolean = False

        If String.IsNullOrEmpty(FileName) = False Then
            Dim FiXml As New IO.FileInfo(FileName)
            ' Backup name in the same folder, e.g. Settings.xml becomes Settings_<current
            ' ticks>.bak; the ticks keep names from colliding.
            Dim HelpFileInfo As New IO.FileInfo(IO.Path.Combine(FiXml.Directory.FullName, IO.Path.GetFileNameWithoutExtension(FiXml.Name) & "_" & DateTime.Now.Ticks.ToString & ".bak"))
            If OverWriteIfExisting = True Then
                If IO.File.Exists(FileName) = True Then
                    ' Not inside a Try, so a failing move reaches the caller.
                    IO.File.Move(FiXml.FullName, HelpFileInfo.FullName)
                End If
            End If
            ' A new document is set up before any create or load, so XmlDoc is never Nothing after
            ' this method, even when the result is False.
            XmlDoc = New xmlDocument
            Try
                ' FileInfo caches its state; Refresh makes Exists reflect the move and the
                ' creation.
                FiXml.Refresh()
                If FiXml.Exists = False Then
                    CreateNewXmlFile(FiXml.FullName)
                End If
                FiXml.Refresh()
            Catch ex As Exception
            End Try

            Try
                If FiXml.Exists Then
                    XmlDoc.Load(FiXml.FullName)
                    result = True
                End If
            Catch ex1 As Exception
            End Try

            ' After a good load the backup goes to the recycle bin; after a failed load it is
            ' moved back to restore the previous file. Errors in either step are swallowed.
            If HelpFileInfo.Exists Then
                If result Then
                    Try
                        My.Computer.FileSystem.DeleteFile(HelpFileInfo.FullName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    Catch ex As Exception
                        Dim debug_ex As Exception = ex
                        debug_ex = debug_ex
                    End Try
                Else
                    Try
                        IO.File.Move(HelpFileInfo.FullName, FiXml.FullName)
                    Catch ex As Exception
                        Dim debug_ex As Exception = ex
                        debug_ex = debug_ex
                    End Try
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns False for an empty name or a missing file. A file that is not valid XML makes Load
    ''' throw to the caller.
    ''' </summary>
    Public Function StartLoadSettings(FileName As String) As Boolean
        If (FileName Is Nothing) OrElse (FileName.Length = 0) Then
            Return False
        End If

        If IO.File.Exists(FileName) = False Then
            Return False
        Else
            ' XmlDoc is only assigned after Load succeeds, so a failed load leaves it Nothing,
            ' which the other methods read as no open document.
            XmlDoc = Nothing
            Dim LoadedDoc As New xmlDocument
            LoadedDoc.Load(FileName)
            XmlDoc = LoadedDoc
            Return True
        End If
    End Function

    ''' <summary>
    ''' Replaces XmlDoc with a Settings root and a fresh Header, then saves it to FileName. Any
    ''' content the document held before is lost.
    ''' </summary>
    Private Sub CreateNewXmlFile(FileName As String)
        ' Code page 1200 gets the UTF-16 declaration; any other Encoding gets the ISO-8859-1
        ' declaration.
        If Encoding.CodePage = 1200 Then
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If
        WriteHeader()
        XmlDoc.Save(FileName)
    End Sub

    ''' <summary>
    ''' Appends a Header element to the root. Each child carries the same value three times, as
    ''' Created, Modified and Accessed, so SetModifyedFlag can later rewrite the last two and leave
    ''' Created as it was.
    ''' </summary>
    Private Sub WriteHeader()
        With XmlDoc
            Dim XmlElement = .CreateElement("Header")

            ' Now.ToString uses the current culture, so the stamp format follows the machine
            ' settings.
            Dim xenFirst = .CreateElement("Date")
            AddAttribut(xenFirst, "Created", Now.ToString)
            AddAttribut(xenFirst, "Modified", Now.ToString)
            AddAttribut(xenFirst, "Accessed", Now.ToString)
            XmlElement.AppendChild(xenFirst)

            If My.Computer IsNot Nothing Then
                xenFirst = .CreateElement("Computer_Name")
                AddAttribut(xenFirst, "Created", My.Computer.Name)
                AddAttribut(xenFirst, "Modified", My.Computer.Name)
                AddAttribut(xenFirst, "Accessed", My.Computer.Name)
                XmlElement.AppendChild(xenFirst)

                xenFirst = .CreateElement("Operating_System")
                AddAttribut(xenFirst, "Created", My.Computer.Info.OSFullName)
                AddAttribut(xenFirst, "Modified", My.Computer.Info.OSFullName)
                AddAttribut(xenFirst, "Accessed", My.Computer.Info.OSFullName)
                XmlElement.AppendChild(xenFirst)

                xenFirst = .CreateElement("Operating_Version")
                AddAttribut(xenFirst, "Created", My.Computer.Info.OSVersion)
                AddAttribut(xenFirst, "Modified", My.Computer.Info.OSVersion)
                AddAttribut(xenFirst, "Accessed", My.Computer.Info.OSVersion)
                XmlElement.AppendChild(xenFirst)
            End If

            ' Applikation
            Dim AppInfo = GetApplicationInfo()
            ' Without assembly information the three Software_ entries are left out, and
            ' SetModifyedFlag then skips them too.
            If AppInfo IsNot Nothing Then
                xenFirst = .CreateElement("Software_Name")
                AddAttribut(xenFirst, "Created", AppInfo.ProductName)
                AddAttribut(xenFirst, "Modified", AppInfo.ProductName)
                AddAttribut(xenFirst, "Accessed", AppInfo.ProductName)
                XmlElement.AppendChild(xenFirst)

                xenFirst = .CreateElement("Software_Version")
                AddAttribut(xenFirst, "Created", AppInfo.Version.ToString)
                AddAttribut(xenFirst, "Modified", AppInfo.Version.ToString)
                AddAttribut(xenFirst, "Accessed", AppInfo.Version.ToString)
                XmlElement.AppendChild(xenFirst)

                xenFirst = .CreateElement("Software_DirectoryPath")
                AddAttribut(xenFirst, "Created", AppInfo.DirectoryPath)
                AddAttribut(xenFirst, "Modified", AppInfo.DirectoryPath)
                AddAttribut(xenFirst, "Accessed", AppInfo.DirectoryPath)
                XmlElement.AppendChild(xenFirst)
            End If

            ' Requires a root element, which CreateNewXmlFile loads just before calling this.
            .DocumentElement.AppendChild(XmlElement)
        End With
    End Sub

    ''' <summary>
    ''' Returns the assembly information of the assembly containing this class, or Nothing if it
    ''' cannot be read.
    ''' </summary>
    Private Function GetApplicationInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Dim Result As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = Nothing
        Try
            Dim aa As Assembly = Assembly.GetEntryAssembly
            Result = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
        Catch ex As Exception
        End Try
        Return Result
    End Function

    Private Sub AddElement(XmlElement As XmlElement, Key As String, Value As String)
        Dim xmln = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.AppendChild(xmln)
    End Sub

    ''' <summary>
    ''' Sets or overwrites the attribute Key on the element; SetAttribute replaces an existing value
    ''' instead of adding a second one.
    ''' </summary>
    Private Sub AddAttribut(XmlElement As XmlElement, Key As String, Value As String)
        Dim xmln = XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.SetAttribute(Key, Value)
    End Sub

#End Region


#Region "MODIFY"


    ''' <summary>
    ''' Writes one attribute value to /Settings/BaseKey/ControlName and returns True when it was
    ''' set. When a document is already open the change stays in memory and FileName only selects
    ''' the event to wait on; otherwise the file is opened, stamped as modified, saved and closed.
    ''' </summary>
    Public Function Modify(FileName As String, BaseKey As String, ControlName As String, AttributName As String, Value As String) As Boolean
        ' The event is claimed in one step. After the timeout the call returns False without
        ' touching the file.
        If TakeWaiter(MutexWaiter(FileName), MaximumLockerWaitTime) = False Then Return False
        ' An empty BaseKey or ControlName makes Substring throw; the outer Catch turns that into
        ' False and the event is still set again below.
        Dim retVal As Boolean = False
        Try
            ' ist  eine xml Variable bereits offen?
            Dim IsOpen As Boolean = True
            If XmlDoc Is Nothing Then
                IsOpen = False
                StartSaveSettings(FileName, False)
                SetModifyedFlag(True)
            End If

            ' hinzufügen von Attribut / Value in einer bestimmten Child
            If IsNumeric(BaseKey.Substring(0, 1)) Then
                BaseKey = "A" & BaseKey
            End If
            If IsNumeric(ControlName.Substring(0, 1)) Then
                ControlName = "A" & ControlName
            End If
            ' Names are made usable as XML element names: a leading digit gets "A" in front and
            ' spaces become underscores. Example: BaseKey "1 Main" and ControlName "Btn Ok" become
            ' "A1_Main" and "Btn_Ok".
            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")

            With XmlDoc
                Try
                    ' A match needs ControlName to have a child element Name whose text equals
                    ' that of a child element named AttributName; without one the code below
                    ' builds or reuses the elements and sets the attribute.
                    Dim value1 = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")
                    If value1 Is Nothing Then
                        ' So we have to add the Base/Text-Structure first
                        Dim XmlElementBasekey1 = .Item("Settings")
                        ' The root must be named Settings; with another root this lookup gives
                        ' Nothing, the next line throws and the inner Catch leaves the result
                        ' False.
                        XmlElementBasekey1 = XmlElementBasekey1.Item(BaseKey)
                        If XmlElementBasekey1 Is Nothing Then
                            XmlElementBasekey1 = .CreateElement(BaseKey)
                        End If
                        ' Reuses an existing control element, so other attributes already stored
                        ' on it are kept.
                        Dim XmlLanguageControl = XmlElementBasekey1.Item(ControlName)
                        If XmlLanguageControl Is Nothing Then
                            XmlLanguageControl = .CreateElement(ControlName)
                        End If
                        ' Then add the Attribut / Value
                        AddAttribut(XmlLanguageControl, AttributName, Value)
                        ' Adding it to the language
                        XmlElementBasekey1.AppendChild(XmlLanguageControl)
                        ' adding the Base/Text to the xml
                        .DocumentElement.AppendChild(XmlElementBasekey1)
                        retVal = True
                    Else
                        ' Throws when the node has no such attribute; the Catch below then leaves
                        ' the result False.
                        value1.Attributes.GetNamedItem(AttributName).Value = Value
                        retVal = True
                    End If
                Catch ex As Exception
                    Debug.WriteLine("Error while writing the file in XmlBuilder: " & ex.Message)
                End Try
            End With

            ' Only a document this call opened is saved and closed here; a document opened by the
            ' caller must be ended by the caller.
            If IsOpen = False Then
                EndSaveSettings(FileName)
            End If
        Catch ex As Exception
        End Try
        ' Reached after every outcome, since both Try blocks swallow their errors, so the event
        ' taken above is always released.
        MutexWaiter(FileName).Set()
        Return retVal
    End Function

#End Region


#Region "GetFullFile"

    ''' <summary>
    '''     Gibt die XML als string zurück
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    <SuppressMessage("ReSharper", "RedundantNameQualifier")>
    Public Function GetFullFile(FileName As String) As List(Of String)
        Return GetFullFile(FileName, False)
    End Function

    ''' <summary>
    ''' Lists every attribute as "parent;element;attribute;value". Each element is visited, its
    ''' child elements and their children are read, so an attribute two or more levels below the
    ''' root appears twice. Example: Created on Settings/Header/Date is produced once from Settings
    ''' and once from Header, both as "Header;Date;Created;&lt;value&gt;".
    ''' </summary>
    Public Function GetFullFile(FileName As String, RemoveDoubleEntries As Boolean) As List(Of String)
        ' The wait result is not checked: after 10 seconds the method goes on anyway, and the
        ' reset is a separate step from the wait.
        MutexWaiter(FileName).WaitOne(10000)
        MutexWaiter(FileName).Reset()
        Dim result As New List(Of String)
        ' Only the keys are used, as a set of lines already returned when RemoveDoubleEntries is
        ' True.
        Dim AddedEntries As New Dictionary(Of String, Object)
        ' ist  eine xml Variable bereits offen?
        Try
            If System.IO.File.Exists(FileName) Then
                ' A document opened by StartSaveSettings is listed as it stands and left open.
                Dim OpenFlag As Boolean = XmlDoc IsNot Nothing
                ' The return value is not checked; a missing file was excluded above, and a load
                ' failure lands in the outer Catch with an empty result.
                If OpenFlag = False Then Call StartLoadSettings(FileName)
                ' Updates only the Accessed stamps; for a document this call opened they are saved
                ' by EndLoadSettings below.
                SetModifyedFlag(False)

                Dim FoundFirst As Boolean = False

                Dim Key As String = ""
                Dim xIndex As String = ""
                Dim yIndex As String = ""
                Dim zIndex As String = ""
                Dim value As String = ""
                With XmlDoc
                    ' All elements in document order, the root included.
                    Dim hCollection = .GetElementsByTagName("*")

                    For Each zaehler In hCollection
                        Dim xNode As XmlNode : xNode = zaehler
                        xIndex = ""
                        yIndex = ""
                        zIndex = ""
                        value = ""
                        Key = xNode.Name
                        ' A text or comment child has no Attributes collection; looping over it
                        ' throws, the outer Catch swallows it and the lines gathered so far are
                        ' returned.
                        For Each yNode As XmlNode In xNode.ChildNodes
                            xIndex = yNode.ParentNode.Name
                            yIndex = yNode.Name
                            If yNode IsNot Nothing AndAlso yNode.ChildNodes IsNot Nothing Then
                                For Each znode As XmlNode In yNode.ChildNodes
                                    xIndex = znode.ParentNode.Name
                                    yIndex = znode.Name
                                    For Each aa As XmlAttribute In znode.Attributes
                                        zIndex = aa.Name
                                        value = aa.Value
                                        If value Is Nothing Then
                                            value = String.Empty
                                        End If
                                        ' Line for an attribute on a grandchild: the grandchild's
                                        ' parent, the grandchild and the attribute.
                                        Dim ResString = xIndex & ";" & yIndex & ";" & zIndex & ";" & value

                                        If RemoveDoubleEntries Then
                                            If AddedEntries.ContainsKey(ResString) = False Then
                                                result.Add(ResString)
                                                AddedEntries.Add(ResString, Nothing)
                                            End If
                                        Else
                                            result.Add(ResString)
                                        End If
                                    Next
                                Next
                            End If

                            ' Line for an attribute on the direct child, using the names left in
                            ' xIndex and yIndex for that child.
                            For Each aa As XmlAttribute In yNode.Attributes
                                zIndex = aa.Name
                                value = aa.Value
                                If value Is Nothing Then
                                    value = String.Empty
                                End If
                                Dim ResString = xIndex & ";" & yIndex & ";" & zIndex & ";" & value

                                If RemoveDoubleEntries Then
                                    If AddedEntries.ContainsKey(ResString) = False Then
                                        result.Add(ResString)
                                        AddedEntries.Add(ResString, Nothing)
                                    End If
                                Else
                                    result.Add(ResString)
                                End If
                            Next
                        Next
                    Next
                End With

                ' A document that was already open is left open and unsaved.
                If OpenFlag = False Then EndLoadSettings(FileName)
            End If
        Catch ex As Exception
        End Try
        ' Set after every outcome, including a swallowed error.
        MutexWaiter(FileName).Set()
        Return result
    End Function

#End Region


#Region "Read"


    ''' <summary>
    ''' Same as the overload below, but Value becomes DefaultValue whenever no value was found.
    ''' </summary>
    Public Function ReadSingleValue(FileName As String, BaseKey As String, ControlName As String, AttributName As String, ByRef Value As String, DefaultValue As String) As Boolean
        Dim retVal As Boolean = ReadSingleValue(FileName, BaseKey, ControlName, AttributName, Value)
        If retVal = False Then
            Value = DefaultValue
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Reads one attribute from /Settings/BaseKey/ControlName into Value and returns True only when
    ''' it exists. On False, Value keeps whatever the caller passed in.
    ''' </summary>
    Public Function ReadSingleValue(FileName As String, BaseKey As String, ControlName As String, AttributName As String, ByRef Value As String) As Boolean
        ' As in GetFullFile, the method continues after 10 seconds even if the event was not
        ' signalled.
        MutexWaiter(FileName).WaitOne(10000)
        MutexWaiter(FileName).Reset()
        Dim result As Boolean = False
        Try
            ' ist  eine xml Variable bereits offen?
            Dim IsOpen As Boolean = True
            ' The file must exist even when a document is already open; otherwise False is
            ' returned and nothing is read.
            If System.IO.File.Exists(FileName) Then
                If XmlDoc Is Nothing Then
                    IsOpen = False
                    StartLoadSettings(FileName)
                    SetModifyedFlag(False)
                End If

                ' finde den rechten wert
                If IsNumeric(BaseKey.Substring(0, 1)) Then
                    ' Same name mapping as Modify, so a key written there is found here; an empty
                    ' name makes Substring throw and the result is False.
                    BaseKey = "A" & BaseKey
                End If
                If IsNumeric(ControlName.Substring(0, 1)) Then
                    ControlName = "A" & ControlName
                End If
                BaseKey = BaseKey.Replace(" ", "_")
                ControlName = ControlName.Replace(" ", "_")
                AttributName = AttributName.Replace(" ", "_")

                ' valueWert
                With XmlDoc
                    Try
                        ' The first element at that path is taken; an element with no attributes
                        ' counts as not found.
                        Dim value1 As XmlNode = .DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName)
                        If value1 IsNot Nothing AndAlso value1.Attributes IsNot Nothing AndAlso value1.Attributes.Count > 0 Then
                            If value1.Attributes(AttributName) IsNot Nothing Then
                                Value = value1.Attributes(AttributName).Value
                                result = True
                            End If
                        Else
                            Debug.WriteLine("Fehler in clsXmlBuilder:XML:ReadSingleValue: XNode ist NOTHING für BaseKey: " & BaseKey & ", ControlName: " & ControlName)
                        End If
                    Catch ex As Exception
                        If HideError = False Then
                            Dim sb As New StringBuilder
                            sb.AppendLine("")
                            sb.AppendLine("FileName: " & FileName & ", BaseKey: " & BaseKey & ", ControlName: " & ControlName & ", AttributName: " & AttributName & ", Value: " & Value)
                            ' Adds the six calling methods to the log; GetCallingMethod throws
                            ' when the stack is too shallow, and that error ends in the outer
                            ' Catch.
                            For i As Integer = 0 To 5
                                sb.AppendLine(GetCallingMethodeString(i))
                            Next
                            Debug.WriteLine("Fehler in clsXmlBuilder:XML:ReadSingleValue: " & ex.Message & "Log: " & sb.ToString)
                        End If
                    End Try
                End With
                If IsOpen = False Then
                    ' The document is written back, saving the updated Accessed values, and then
                    ' cleared. With the flag False it is cleared without writing.
                    If SaveModifyFlagAfterReadSingleValue = True Then EndLoadSettings(FileName) Else XmlDoc = Nothing
                End If
            End If
        Catch ex As Exception
        End Try
        ' Released after every outcome, including swallowed errors.
        MutexWaiter(FileName).Set()
        Return result
    End Function

#End Region


#Region "Modify File Header"


    ''' <summary>
    ''' Refreshes the Header stamps of the open document: SaveFlag True rewrites Modified and
    ''' Accessed, False only Accessed. Only existing attributes are changed; missing entries are
    ''' never created.
    ''' </summary>
    Private Sub SetModifyedFlag(SaveFlag As Boolean)
        Dim MyNow As DateTime = Now
        ' Example with the default 30 s: an update at 10:00:00 blocks calls until 10:00:30, so one
        ' at 10:00:20 does nothing and one at 10:00:31 updates. The window is per instance, not
        ' per file.
        If MyNow.Subtract(OldModifyDate).TotalSeconds < TimeForModificationSeconds Then Exit Sub
        ' Without an open document the method returns before storing the time, so the next call
        ' can still update.
        If XmlDoc Is Nothing Then Exit Sub
        With XmlDoc
            If .DocumentElement Is Nothing Then Exit Sub
            Dim xenDate = .DocumentElement.SelectSingleNode("/*/Header/Date")
            If SaveFlag AndAlso xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Modified") IsNot Nothing Then xenDate.Attributes("Modified").Value = Now.ToString
            If xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Accessed") IsNot Nothing Then xenDate.Attributes("Accessed").Value = Now.ToString
            If My.Computer IsNot Nothing Then
                xenDate = .DocumentElement.SelectSingleNode("/*/Header/Computer_Name")
                If SaveFlag AndAlso xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Modified") IsNot Nothing Then xenDate.Attributes("Modified").Value = My.Computer.Name
                If xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Accessed") IsNot Nothing Then xenDate.Attributes("Accessed").Value = My.Computer.Name
                xenDate = .DocumentElement.SelectSingleNode("/*/Header/Operating_System")
                If SaveFlag AndAlso xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Modified") IsNot Nothing Then xenDate.Attributes("Modified").Value = My.Computer.Info.OSFullName
                If xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Accessed") IsNot Nothing Then xenDate.Attributes("Accessed").Value = My.Computer.Info.OSFullName
                xenDate = .DocumentElement.SelectSingleNode("/*/Header/Operating_Version")
                If SaveFlag AndAlso xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Modified") IsNot Nothing Then xenDate.Attributes("Modified").Value = My.Computer.Info.OSVersion
                If xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Accessed") IsNot Nothing Then xenDate.Attributes("Accessed").Value = My.Computer.Info.OSVersion
            End If
            ' Applikation
            Dim AppInfo = GetApplicationInfo()
            If AppInfo IsNot Nothing Then
                xenDate = .DocumentElement.SelectSingleNode("/*/Header/Software_Name")
                If SaveFlag AndAlso xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Modified") IsNot Nothing Then xenDate.Attributes("Modified").Value = AppInfo.ProductName
                If xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Accessed") IsNot Nothing Then xenDate.Attributes("Accessed").Value = AppInfo.ProductName
                xenDate = .DocumentElement.SelectSingleNode("/*/Header/Software_Version")
                If SaveFlag AndAlso xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Modified") IsNot Nothing Then xenDate.Attributes("Modified").Value = AppInfo.Version.ToString
                If xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Accessed") IsNot Nothing Then xenDate.Attributes("Accessed").Value = AppInfo.Version.ToString
                xenDate = .DocumentElement.SelectSingleNode("/*/Header/Software_DirectoryPath")
                If SaveFlag AndAlso xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Modified") IsNot Nothing Then xenDate.Attributes("Modified").Value = AppInfo.DirectoryPath
                If xenDate IsNot Nothing AndAlso xenDate.Attributes.GetNamedItem("Accessed") IsNot Nothing Then xenDate.Attributes("Accessed").Value = AppInfo.DirectoryPath
            End If
        End With
        ' Stored only after a completed update, so skipped calls do not extend the window.
        OldModifyDate = MyNow
    End Sub

#End Region


#Region "WriteData"


    ''' <summary>
    ''' Stores a Windows Forms control as an element under /Settings/Control, replacing any earlier
    ''' entry of the same name. Needs an open document with a Settings root.
    ''' </summary>
    Public Function WriteControl(Ctl As System.Windows.Forms.Control) As Boolean
        Dim UseControl As Boolean = True
        If Ctl.Tag IsNot Nothing Then
            ' Option Compare Text makes this test ignore case. The control is still stored; only
            ' its Use attribute becomes False.
            If Ctl.Tag.ToString = "NotUse" Then
                UseControl = False
            End If
        End If

        With XmlDoc
            ' Marks the document as modified, subject to the time window.
            SetModifyedFlag(True)
            ' The control name is used as the element name as it is, without the digit and space
            ' mapping of Modify.
            Dim XmlNode As XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If XmlNode IsNot Nothing Then
                XmlNode.ParentNode.RemoveChild(XmlNode)
                XmlNode = Nothing
            End If
            Dim XmlElement = .Item("Settings")
            ' Created only when missing; an existing Control element is reused and keeps its other
            ' entries.
            Dim PartElement = XmlElement.Item("Control") ' L1 - Node
            If PartElement Is Nothing Then
                PartElement = .CreateElement("Control")
            End If

            Dim Item1 As XmlElement = .CreateElement(Ctl.Name)

            AddAttribut(Item1, "Use", UseControl.ToString)
            AddAttribut(Item1, "Type", Ctl.GetType.ToString)
            AddAttribut(Item1, "Text", Ctl.Text)
            AddAttribut(Item1, "Enabled", Ctl.Enabled.ToString)
            AddAttribut(Item1, "Visible", Ctl.Visible.ToString)

            ' Exact type tests: a class derived from RadioButton, CheckBox, TrackBar, ComboBox or
            ' ListBox gets no Checked or Value attribute.
            If Ctl.[GetType]() Is GetType(System.Windows.Forms.RadioButton) Then
                Dim rb As System.Windows.Forms.RadioButton = CType(Ctl, System.Windows.Forms.RadioButton)
                AddAttribut(Item1, "Checked", rb.Checked.ToString)
            End If
            If Ctl.[GetType]() Is GetType(System.Windows.Forms.CheckBox) Then
                Dim rb As System.Windows.Forms.CheckBox = CType(Ctl, System.Windows.Forms.CheckBox)
                AddAttribut(Item1, "Checked", rb.Checked.ToString)
            End If
            If Ctl.[GetType]() Is GetType(System.Windows.Forms.TrackBar) Then
                Dim rb As System.Windows.Forms.TrackBar = CType(Ctl, System.Windows.Forms.TrackBar)
                AddAttribut(Item1, "Value", rb.Value.ToString)
            End If
            ' Value
            If Ctl.[GetType]() Is GetType(System.Windows.Forms.ComboBox) Then
                ' For ComboBox and ListBox the selected index is stored, -1 when nothing is
                ' selected.
                Dim rb As System.Windows.Forms.ComboBox = CType(Ctl, System.Windows.Forms.ComboBox)
                AddAttribut(Item1, "Value", rb.SelectedIndex.ToString)
            End If
            If Ctl.[GetType]() Is GetType(System.Windows.Forms.ListBox) Then
                Dim rb As System.Windows.Forms.ListBox = CType(Ctl, System.Windows.Forms.ListBox)
                AddAttribut(Item1, "Value", rb.SelectedIndex.ToString)
            End If

            PartElement.AppendChild(Item1)
            ' Appending an element already in the tree moves it, so an existing Control element
            ' ends up as the last child of the root.
            .DocumentElement.AppendChild(PartElement)
        End With
        Return True
    End Function

    ''' <summary>
    ''' Restores a control from its /Settings/Control entry; Enabled is set for every control and
    ''' the rest only for the types listed below. The result is always True.
    ''' </summary>
    Public Function ReadControl(ByVal Ctl As System.Windows.Forms.Control) As Boolean
        Dim UseControl As Boolean = True
        With XmlDoc
            ' Only the Accessed stamps are refreshed, subject to the time window.
            SetModifyedFlag(False)
            Dim xNode As XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If xNode IsNot Nothing Then
                Try
                    ' A missing attribute makes GetNamedItem return Nothing and the next access
                    ' throw; the Catch logs it, and steps already applied stay in effect.
                    UseControl = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Use").Value)
                    ' The tag checked here is NOT_USE, compared without case because of Option
                    ' Compare Text.
                    If Ctl.Tag IsNot Nothing Then
                        If Ctl.Tag.ToString = "NOT_USE" Then
                            UseControl = False
                        End If
                    End If
                    If UseControl Then
                        ' Visible is stored by WriteControl but not restored.
                        Ctl.Enabled = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Enabled").Value)
                        If Ctl.[GetType]() Is GetType(System.Windows.Forms.ListBox) Then
                            Dim rb As System.Windows.Forms.ListBox = CType(Ctl, System.Windows.Forms.ListBox)
                            ' Example: a stored Value of -1 clears the selection; a stored 5 on a
                            ' list with three items throws and is logged by the Catch.
                            rb.SelectedIndex = Convert.ToInt32(xNode.Attributes.GetNamedItem("Value").Value)
                        End If
                        If Ctl.[GetType]() Is GetType(System.Windows.Forms.ComboBox) Then
                            Dim rb As System.Windows.Forms.ComboBox = CType(Ctl, System.Windows.Forms.ComboBox)
                            rb.SelectedIndex = Convert.ToInt32(xNode.Attributes.GetNamedItem("Value").Value)
                        End If
                        If Ctl.[GetType]() Is GetType(System.Windows.Forms.TextBox) Then
                            Dim rb As System.Windows.Forms.TextBox = CType(Ctl, System.Windows.Forms.TextBox)
                            rb.Text = xNode.Attributes.GetNamedItem("Text").Value
                        End If
                        If Ctl.[GetType]() Is GetType(System.Windows.Forms.RadioButton) Then
                            Dim rb As System.Windows.Forms.RadioButton = CType(Ctl, System.Windows.Forms.RadioButton)
                            rb.Checked = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Checked").Value)
                        End If
                        If Ctl.[GetType]() Is GetType(System.Windows.Forms.CheckBox) Then
                            Dim rb As System.Windows.Forms.CheckBox = CType(Ctl, System.Windows.Forms.CheckBox)
                            rb.Checked = Convert.ToBoolean(xNode.Attributes.GetNamedItem("Checked").Value)
                        End If
                        If Ctl.[GetType]() Is GetType(System.Windows.Forms.TrackBar) Then
                            Dim rb As System.Windows.Forms.TrackBar = CType(Ctl, System.Windows.Forms.TrackBar)
                            rb.Value = Convert.ToInt32(xNode.Attributes.GetNamedItem("Value").Value)
                        End If
                    End If
                Catch ex As Exception
                    Debug.WriteLine("Error in clsXml:ReadControl: " & Ctl.Name & "; " & ex.Message)
                End Try
            End If
        End With
        Return True
    End Function

#End Region


#Region "Private"


    ''' <summary>
    ''' Converts a number in text to Single with either "." or "," as the decimal mark. Empty,
    ''' Nothing or unparsable input gives 0.
    ''' </summary>
    Private Function StringToValue(Wort As String) As Single
        If CurrencyDecimalSeparator.Length = 0 Then
            CurrencyDecimalSeparator = Me.GetDecimalSeparator
        End If

        If Wort Is Nothing OrElse Wort.Length = 0 Then
            Return 0.0F
        End If
        ' Normalize decimal separator in string
        Wort = Wort.Replace(".", CurrencyDecimalSeparator)
        ' Both marks map to the culture separator. Example with "," as separator: "2.5" becomes
        ' "2,5" and gives 2.5, while "1.234,5" becomes "1,234,5", fails to convert and gives 0.
        Wort = Wort.Replace(",", CurrencyDecimalSeparator)

        ' Return converted string value
        Try
            Return Convert.ToSingle(Wort)
        Catch
            Return 0.0F
        End Try
    End Function

    ''' <summary>
    ''' Formats 1.1 with the current culture and returns the character between the digits, e.g. ","
    ''' for "1,1".
    ''' </summary>
    Private Function GetDecimalSeparator() As String
        Dim x As Single = 1.1F
        Dim xString = x.ToString
        Return xString.Substring(1, 1)
    End Function

#End Region


#Region "EndSave / EndLoad"


    ''' <summary>
    ''' Saves the open document to FileName unless that file exists and is read-only, then sets
    ''' XmlDoc to Nothing in every case, so changes that were not saved are dropped.
    ''' </summary>
    Public Sub EndSaveSettings(FileName As String)
        Dim ok As Boolean
        Dim LoopCount As Integer

        If Not (IO.File.Exists(FileName) AndAlso New IO.FileInfo(FileName).IsReadOnly) Then
            Dim sckTime As DateTime = DateTime.Now

            Do
                ' Retries for about 500 ms, sleeping 1 ms after each failed Save, to get past a
                ' file another process holds open.
                If DateTime.Now.Subtract(sckTime).TotalMilliseconds > 500 Then Exit Do
                If ok Then Exit Do

                Try
                    ' With no document open this throws every time, so the loop runs out and the
                    ' warning below appears.
                    XmlDoc.Save(FileName)
                    ok = True
                Catch ex As Exception
                    Sleep(1)
                End Try
                LoopCount += 1
            Loop

            If ok = False Then
                ' Shows a non-modal warning instead of throwing. Form and timer run on the calling
                ' thread and need its message loop.
                Dim frm As New System.Windows.Forms.Form
                Dim Lbl As New System.Windows.Forms.Label
                Lbl.AutoSize = True
                Lbl.Text = "#Warning (10989):clsXmlBuilder:EndSaveSettings: Could not save data in " & FileName
                frm.Controls.Add(Lbl)

                frm.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
                frm.ClientSize = frm.GetPreferredSize(Lbl.ClientSize)
                Dim tmr As New Windows.Forms.Timer
                ' The timer keeps the form in its Tag so Tmr_Tick can close it after 20 seconds.
                tmr.Interval = 20000
                tmr.Tag = frm

                AddHandler tmr.Tick, AddressOf Tmr_Tick
                tmr.Start()
                frm.Show()
            End If
        End If

        XmlDoc = Nothing

    End Sub

    ''' <summary>
    ''' Stops the timer and closes the warning form stored in its Tag; errors are swallowed.
    ''' </summary>
    Private Sub Tmr_Tick(sender As Object, e As EventArgs)
        Try
            Dim tmr As Windows.Forms.Timer = CType(sender, Windows.Forms.Timer)
            tmr.Stop()
            Dim frm = CType(tmr.Tag, System.Windows.Forms.Form)
            frm.Close()
            frm = Nothing
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the method 2 + index frames up the stack: frame 0 is this method and frame 1 its
    ''' caller. Throws for a negative index or a stack that is too shallow.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethod(Optional ByVal index As Integer = 0) As MethodBase
        Dim st As New StackTrace()

        If index < 0 Then
            Throw New ArgumentException("Index must not be a negative number.", "index")
        End If

        If st.GetFrames.Length > 2 + index Then
            Return st.GetFrame(2 + index).GetMethod
        Else
            Throw New Exception("There aren't that much method calls.")
        End If
    End Function

    Public Function GetCallingMethodeString(Optional Index As Integer = 0) As String
        Dim MiMet As MethodBase = Me.GetCallingMethod(Index)
        ' Gives "Namespace.Type:Method" for the frame chosen by GetCallingMethod; index 0 is the
        ' method that called this one.
        Return MiMet.DeclaringType.UnderlyingSystemType.FullName & ":" & MiMet.Name
    End Function

    ''' <summary>
    ''' Saves the open document back to FileName and then sets XmlDoc to Nothing.
    ''' </summary>
    Public Sub EndLoadSettings(FileName As String)
        Dim CountFalse As Integer = 0

        Do
            Try
                ' Equality holds only when ReadOnly is the only attribute set; a file with
                ' ReadOnly plus any other attribute is still saved.
                If New IO.FileInfo(FileName).Attributes = IO.FileAttributes.ReadOnly Then
                    ' ignore
                ElseIf CountFalse <= 1 Then
                    XmlDoc.Save(FileName)
                End If
            Catch exXml As XmlException
                ' An XmlException from Save makes CreateNewXmlFile replace the document with an
                ' empty Settings skeleton and write it; the loop then saves that skeleton once
                ' more, as CountFalse is 1.
                Try
                    CreateNewXmlFile(FileName)
                    CountFalse += 1
                    Continue Do
                Catch ex As Exception
                    CountFalse += 1
                End Try
            Catch ex As Exception
                ' Any other error gets a single attempt; the loop ends after it.
                Sleep(1)
                CountFalse += 1
            End Try
            Exit Do
        Loop

        ' Cleared even when the save failed, so a later Start call opens the file afresh.
        XmlDoc = Nothing
    End Sub

#End Region


End Class
