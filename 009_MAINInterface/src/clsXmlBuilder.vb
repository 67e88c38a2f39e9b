' Keeps a settings XML document in XmlDoc and reads and writes string values held as attributes at
' root/BaseKey/ControlName. Modify, ReadSingleValue and GetFullFile take a per-file event through
' TakeFile and set it again on exit. When XmlDoc is Nothing, each of them opens the file itself
' and releases it afterwards; otherwise it works on a session that a caller opened with
' StartSaveSettings or StartLoadSettings and closes with EndSaveSettings or EndLoadSettings. New
' files get a Settings root with a Header that SetModifyedFlag refreshes at most once per
' TimeForModificationSeconds. WriteControl and ReadControl keep WinForms control state under a
' Control element. Option Compare Text makes string = comparisons case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Klasse zum Dateien von XML Dateien
''' </summary>
''' <remarks></remarks>
Public Class clsXmlBuilder

    ''' <summary>
    ''' The open document. Nothing means no session is open, and the value methods use that test to
    ''' decide whether they load and release the file themselves.
    ''' </summary>
    Dim XmlDoc As XmlDocument
    ''' <summary>
    ''' Time of the last header refresh. It starts at the Date default, so the first SetModifyedFlag
    ''' call of an instance always passes the time check.
    ''' </summary>
    Dim OldModifyDate As Date

    ''' <summary>
    ''' Shared by all instances and threads: one event per file name. The Dictionary uses its
    ''' default comparer, so the keys are case-sensitive even under Option Compare Text, and entries
    ''' are never removed.
    ''' </summary>
    Public Shared _LMutexItems As Dictionary(Of String, Threading.ManualResetEvent) = Nothing
    ''' <summary>
    ''' Wait in milliseconds used by Modify. The read methods pass 10000 instead.
    ''' </summary>
    Private Shared MaximumLockerWaitTime As Integer = 30000

    Dim SystemGlobalizationNumberFormatInfo As New System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' Stays empty until StringToValue fills it from GetDecimalSeparator. A caller may preset it to
    ''' force a separator.
    ''' </summary>
    Public CurrencyDecimalSeparator As String = ""

    ''' <summary>
    ''' Zeit in Sekunden die vergehen muss um das Datum im Xml-Dokument zu ändern
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TimeForModificationSeconds As Integer = 30

    ''' <summary>
    ''' Gibt an ob bgeim lesen eines Parameters auch das Modify Datum geändert
    ''' werden soll
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SaveModifyFlagAfterReadSingleValue As Boolean = True

    ''' <summary>
    ''' Gibt die Codierung des xml-dokumentes an
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

    ''' <summary>
    ''' Liefert einen Mutex als Sperrobjekt zurück
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MutexWaiter(ByVal FileName As String) As Threading.ManualResetEvent

        ' Locking on the type object serializes creation across all instances, so two threads
        ' asking for the same file name always get the same event.
        SyncLock GetType(clsXmlBuilder)
            If _LMutexItems Is Nothing Then
                _LMutexItems = New Dictionary(Of String, Threading.ManualResetEvent)
            End If
            If _LMutexItems.ContainsKey(FileName) = False Then
                ' Created signaled, so the first TakeFile on a new file name passes at once.
                Dim LMutex As New Threading.ManualResetEvent(True)
                _LMutexItems.Add(FileName, LMutex)
            End If
            Return _LMutexItems.Item(FileName)
        End SyncLock

    End Function

    ''' <summary>
    ''' Takes the file's event: waits for it at most Timeout ms, then resets it. The wait and the
    ''' reset are one step, so two callers cannot both pass before either resets.
    ''' </summary>
    Private Shared Sub TakeFile(ByVal FileName As String, ByVal Timeout As Integer)
        Dim LWaiter As Threading.ManualResetEvent = MutexWaiter(FileName)
        ' A second caller for the same file blocks on this lock, not on WaitOne, until the first
        ' has reset the event.
        SyncLock LWaiter
            ' The wait result is not checked. After Timeout ms (30000 for Modify, 10000 for the
            ' reads) the caller goes on as if it held the file.
            LWaiter.WaitOne(Timeout)
            LWaiter.Reset()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads the file for a read. A load error clears XmlDoc before it reaches the caller, so
    ''' no half-loaded document is left open.
    ''' </summary>
    Private Sub LoadForReading(ByVal FileName As String)
        Try
            ' StartLoadSettings replaces XmlDoc only when the file exists. Its result is ignored
            ' because both callers check existence first.
            StartLoadSettings(FileName)
        Catch
            XmlDoc = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Methode zum schreiben der Xml-Datei starten
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartSaveSettings(ByVal FileName As String,
                                      ByVal OverWriteIfExisting As Boolean) As Boolean

        ' nächster darf erst nach Reset ausgeführt werden
        StartSaveSettings = False

        ' Nothing or an empty name returns False and leaves XmlDoc as it was.
        If String.IsNullOrEmpty(FileName) Then Exit Function

        Dim LFile As New FileInfo(FileName)
        ' The backup sits beside the file and carries the tick count, e.g. C:\cfg\app.xml gives
        ' C:\cfg\app_<ticks>.bak, so repeated calls do not collide.
        Dim LBakFile As New FileInfo(Path.Combine(LFile.Directory.FullName, Path.GetFileNameWithoutExtension(LFile.Name) & "_" & DateTime.Now.Ticks.ToString & ".bak"))

        ' Datei umbenennen und Backupdateinamen holen
        '-----------------------------------------------

        If OverWriteIfExisting Then
            ' Moving the old file aside makes the steps below create a fresh file. A failing move
            ' is not caught and leaves this method with an exception.
            If File.Exists(FileName) Then
                File.Move(LFile.FullName, LBakFile.FullName)
            End If
        End If

        ' CreateNewXmlFile fills XmlDoc through LoadXml, so a document object must exist before it
        ' runs.
        XmlDoc = New XmlDocument


        Try
            ' FileInfo caches its state, so it is refreshed to see the result of the move above.
            LFile.Refresh()
            If LFile.Exists = False Then
                ' Creation errors are swallowed. LFile.Exists then stays False and the method
                ' returns False.
                CreateNewXmlFile(LFile.FullName)
            End If
            ' A second refresh, so the load step below sees a file that was just created.
            LFile.Refresh()
        Catch ex As Exception

        End Try

        Try
            If LFile.Exists Then
                ' The document is loaded from disk even right after creation, so XmlDoc matches
                ' the file. A parse error leaves an empty document and a False result.
                XmlDoc.Load(LFile.FullName)
                StartSaveSettings = True
            End If
        Catch ex As Exception

        End Try

        '... Backupdatei löschen
        '----------------------------------
        If LBakFile.Exists Then
            ' On success the backup is dropped. On failure the old file is moved back under its
            ' own name.
            If StartSaveSettings Then
                ' Neue Datei konnte geschrieben werden- dann Backupdatei löschen
                Try
                    ' The backup goes to the Recycle Bin rather than being erased.
                    ' OnlyErrorDialogs may show a dialog if deletion fails, and any exception is
                    ' swallowed.
                    My.Computer.FileSystem.DeleteFile(LBakFile.FullName,
                                                      UIOption.OnlyErrorDialogs,
                                                      RecycleOption.SendToRecycleBin)
                Catch ex As Exception


                End Try

            Else
                ' Neue Datei konnte nicht geschrieben werden - dann Backupdatei wieder umbenennen
                Try
                    ' File.Move fails when a file already exists at the target, e.g. one created
                    ' but not loadable above. The backup then stays where it is, and the error is
                    ' swallowed.
                    File.Move(LBakFile.FullName, LFile.FullName)
                Catch ex As Exception


                End Try

            End If
        End If


    End Function

    ''' <summary>
    ''' Methode zum Datei laden
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartLoadSettings(ByVal FileName As String) As Boolean

        ' Returns False with XmlDoc unchanged for Nothing, an empty name or a missing file.
        If FileName Is Nothing OrElse
            FileName.Length = 0 Then Exit Function

        If File.Exists(FileName) = False Then Exit Function

        XmlDoc = New XmlDocument
        ' Parse errors are not caught here. XmlDoc then holds a new empty document, which
        ' LoadForReading clears.
        XmlDoc.Load(FileName)

        Return True

    End Function

    ''' <summary>
    ''' XML-Datei neu erstellen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateNewXmlFile(ByVal FileName As String)
        ' Code page 1200 is UTF-16 little-endian. Every other Encoding value, UTF-8 included, gets
        ' the ISO-8859-1 declaration.
        If Encoding.CodePage = 1200 Then
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If

        ' WriteHeader appends to the root, so it can only run after LoadXml has created Settings.
        WriteHeader()

        ' Save writes in the encoding named by the declaration. XmlDoc is left holding this new
        ' document.
        XmlDoc.Save(FileName)

    End Sub

    ''' <summary>
    ''' Kopfdaten explizit in das XML schreiben
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteHeader()

        With XmlDoc

            Dim LElementHeader As XmlElement

            Dim LDateElement As XmlElement

            LElementHeader = .CreateElement("Header")

            ' Date - Element schreiben

            LDateElement = .CreateElement("Date")
            ' Now.ToString uses the current culture, so the stored dates follow the locale of the
            ' machine that wrote them.
            AddAttribut(LDateElement, "Created", Now.ToString)
            AddAttribut(LDateElement, "Modified", Now.ToString)
            AddAttribut(LDateElement, "Accessed", Now.ToString)

            LElementHeader.AppendChild(LDateElement)

            If My.Computer IsNot Nothing Then

                ' Computername schreiben
                '-------------------------------
                LDateElement = .CreateElement("Computer_Name")
                AddAttribut(LDateElement, "Created", My.Computer.Name)
                AddAttribut(LDateElement, "Modified", My.Computer.Name)
                AddAttribut(LDateElement, "Accessed", My.Computer.Name)
                LElementHeader.AppendChild(LDateElement)

                ' Betriebssystem schreiben
                '---------------------------------
                LDateElement = .CreateElement("Operating_System")
                AddAttribut(LDateElement, "Created", My.Computer.Info.OSFullName)
                AddAttribut(LDateElement, "Modified", My.Computer.Info.OSFullName)
                AddAttribut(LDateElement, "Accessed", My.Computer.Info.OSFullName)
                LElementHeader.AppendChild(LDateElement)

                ' Versionsnummer
                '------------------------
                LDateElement = .CreateElement("Operating_Version")
                AddAttribut(LDateElement, "Created", My.Computer.Info.OSVersion)
                AddAttribut(LDateElement, "Modified", My.Computer.Info.OSVersion)
                AddAttribut(LDateElement, "Accessed", My.Computer.Info.OSVersion)
                LElementHeader.AppendChild(LDateElement)
            End If


            ' When no assembly info is available, the three Software_ entries are left out, and
            ' SetModifyedFlag skips them as well.
            Dim LAppInfo As ApplicationServices.AssemblyInfo = GetApplicationInfo()
            If LAppInfo IsNot Nothing Then
                ' Software name schreiben
                '------------------------
                LDateElement = .CreateElement("Software_Name")
                AddAttribut(LDateElement, "Created", LAppInfo.ProductName)
                AddAttribut(LDateElement, "Modified", LAppInfo.ProductName)
                AddAttribut(LDateElement, "Accessed", LAppInfo.ProductName)
                LElementHeader.AppendChild(LDateElement)

                ' Software Version schreiben
                '--------------------------------------
                LDateElement = .CreateElement("Software_Version")
                AddAttribut(LDateElement, "Created", LAppInfo.Version.ToString)
                AddAttribut(LDateElement, "Modified", LAppInfo.Version.ToString)
                AddAttribut(LDateElement, "Accessed", LAppInfo.Version.ToString)
                LElementHeader.AppendChild(LDateElement)

                ' Software Pfad schreiben
                '------------------------
                LDateElement = .CreateElement("Software_DirectoryPath")
                AddAttribut(LDateElement, "Created", LAppInfo.DirectoryPath)
                AddAttribut(LDateElement, "Modified", LAppInfo.DirectoryPath)
                AddAttribut(LDateElement, "Accessed", LAppInfo.DirectoryPath)
                LElementHeader.AppendChild(LDateElement)

            End If

            ' The Header is appended to the root, so in a new file it comes before any settings.
            .DocumentElement.AppendChild(LElementHeader)

        End With

    End Sub

    ''' <summary>
    ''' Versionsnummer der Anwendung holen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetApplicationInfo() As ApplicationServices.AssemblyInfo

        ' Standardbehandlung
        GetApplicationInfo = Nothing

        Try

            Dim LAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
            ' The info comes from the assembly that contains this class, so the name, version and
            ' path are those of that assembly. Any exception yields Nothing.
            GetApplicationInfo = New AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Neues Xml-Element hinzufügen
    ''' </summary>
    ''' <param name="XmlElement"></param>
    ''' <param name="Key"></param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Private Sub AddElement(ByVal XmlElement As XmlElement,
                           ByVal Key As String,
                           ByVal Value As String)

        ' The third argument of CreateNode is the namespace URI, so Value becomes the element's
        ' namespace. The element is appended as the last child of XmlElement.
        Dim LXmlElement As XmlNode = XmlDoc.CreateNode(XmlNodeType.Element,
                                                       Key,
                                                       Value)
        XmlElement.AppendChild(LXmlElement)

    End Sub

    ''' <summary>
    ''' Neues Xml-Attribut hinzufügen
    ''' </summary>
    ''' <param name="XmlElement"></param>
    ''' <param name="Key"></param>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Private Sub AddAttribut(ByVal XmlElement As XmlElement,
                            ByVal Key As String,
                            ByVal Value As String)

        Dim LXmlElement As XmlNode = XmlDoc.CreateNode(XmlNodeType.Element,
                                                       Key,
                                                       Value)

        ' SetAttribute adds the attribute or overwrites its value, so calling twice with the same
        ' Key keeps only the second value.
        XmlElement.SetAttribute(Key, Value)

    End Sub

    ''' <summary>
    ''' Bestimmten Wert hinzufügen oder überschreiben
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="BaseKey"></param>
    ''' <param name="ControlName"></param>
    ''' <param name="AttributName"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Modify(ByVal FileName As String,
                           ByVal BaseKey As String,
                           ByVal ControlName As String,
                           ByVal AttributName As String,
                           ByVal Value As String) As Boolean

        ' The file's event is taken before any work and is set again at the end. Every exception
        ' in between is caught, so the release is always reached.
        TakeFile(FileName, MaximumLockerWaitTime)

        ' Standardbehandlung
        Modify = False

        Try


            Dim LModifyAllwance As Boolean = True
            ' With no open session the file is opened here, without a backup, and created if
            ' missing. It is saved and closed at the end. Inside a caller's session the change
            ' stays in memory until that caller ends the session.
            If XmlDoc Is Nothing Then
                LModifyAllwance = False
                StartSaveSettings(FileName, False)
                ' True updates both Modified and Accessed in the header, subject to the time check
                ' in SetModifyedFlag.
                SetModifyedFlag(True)
            End If

            ' XML names cannot start with a digit, so "3D" is stored as "A3D". An empty BaseKey or
            ' ControlName gets no prefix; the lookup or the new element below then fails, the inner
            ' Try catches it and Modify returns False.
            If BaseKey.Length > 0 AndAlso TB.String.IsNumeric(BaseKey.Substring(0, 1)) Then BaseKey = "A" & BaseKey

            If ControlName.Length > 0 AndAlso TB.String.IsNumeric(ControlName.Substring(0, 1)) Then ControlName = "A" & ControlName

            ' ReadSingleValue applies the same mapping, so "Main Form" is stored and found as
            ' "Main_Form".
            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")

            With XmlDoc

                Try

                    ' Ein XML-Datei hat nur 1 Wurzelelement (root)
                    Dim ExistingNode As XmlNode = XmlDoc.DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")

                    ' When the lookup finds nothing, the BaseKey and ControlName elements are
                    ' reused or created and the attribute is set. Otherwise the attribute on the
                    ' found node is overwritten.
                    If ExistingNode Is Nothing Then
                        ' Control - Element schreiben
                        '---------------------------------------
                        Dim LElementBaseKey As XmlElement = .Item("Settings")
                        ' Item("Settings") yields the root only when it is named Settings. For any
                        ' other root name this is Nothing, the next access throws, and Modify
                        ' returns False.
                        LElementBaseKey = LElementBaseKey.Item(BaseKey)

                        If LElementBaseKey Is Nothing Then
                            ' A newly created element is not in the tree until the AppendChild
                            ' calls below.
                            LElementBaseKey = .CreateElement(BaseKey)
                        End If

                        Dim LElementControl As XmlElement = LElementBaseKey.Item(ControlName)

                        If LElementControl Is Nothing Then
                            LElementControl = .CreateElement(ControlName)
                        End If

                        ' Setting the attribute on a reused control element overwrites the old
                        ' value, so no duplicate attribute appears.
                        AddAttribut(LElementControl, AttributName, Value)
                        ' AppendChild on a node already in the tree moves it to the end of its
                        ' parent. Reused elements therefore change position rather than being
                        ' duplicated.
                        LElementBaseKey.AppendChild(LElementControl)
                        .DocumentElement.AppendChild(LElementBaseKey)

                        Modify = True

                    Else
                        ' GetNamedItem returns Nothing for a missing attribute. The resulting
                        ' exception is caught by the inner Catch, and Modify stays False.
                        ExistingNode.Attributes.GetNamedItem(AttributName).Value = Value
                        Modify = True

                    End If

                Catch ex As Exception

                End Try

            End With

            ' Only a document opened by this call is saved and cleared. A caller's session is left
            ' open.
            If LModifyAllwance = False Then
                EndSaveSettings(FileName)
            End If

        Catch ex As Exception

        End Try

        MutexWaiter(FileName).Set()


    End Function

    ''' <summary>
    ''' Gibt den gesamten Dateiinhalt als Liste zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFullFile(ByVal FileName As String) As List(Of String)

        ' Duplicates are kept. See the two-level walk in the overload below.
        Return GetFullFile(FileName, False)

    End Function

    ''' <summary>
    ''' Gibt den gesamten Dateiinhalt als Liste zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFullFile(ByVal FileName As String,
                                ByVal RemoveDoubleEntries As Boolean) As List(Of String)

        ' Takes the file for at most 10000 ms, like ReadSingleValue.
        TakeFile(FileName, 10000)

        GetFullFile = New List(Of String)
        Dim LItem As String
        Dim LItems As New Dictionary(Of String, Object)
        ' The session document is held aside because the load below replaces XmlDoc. It is put
        ' back after the walk, even when an exception occurred.
        Dim LPendingDoc As XmlDocument = XmlDoc

        Try


            ' A missing file yields an empty list.
            If File.Exists(FileName) = False Then Exit Try

            ' Always reloads from disk, so unsaved changes of an open session are not listed; the
            ' session's document is put back at the end.
            LoadForReading(FileName)
            ' False refreshes only Accessed. EndLoadSettings below writes that change back to
            ' disk.
            SetModifyedFlag(False)

            Dim LReturnValueWasFound As Boolean = False
            Dim LBaseKey As String = ""
            Dim LControl As String = ""
            Dim LParameter As String
            Dim LValue As String = ""

            With XmlDoc

                ' hole Listen aller Eintrage
                '----------------------------------
                Dim XmlNodeList As XmlNodeList = .GetElementsByTagName("*")
                ' Every element in document order, the root included, is visited, and each one
                ' reports the attributes of its children and grandchildren as
                ' "Parent;Child;Attribute;Value". For Settings>Control>btnOk with Use="True",
                ' visiting Settings yields "Control;btnOk;Use;True" through the grandchild loop,
                ' and visiting Control yields the same line again through the child loop. Each
                ' attribute two levels below a visited element thus appears twice unless
                ' RemoveDoubleEntries is set.
                Dim XmlNode As XmlNode

                ' gehe alle Einträge durch
                '----------------------------
                For Each XmlNode In XmlNodeList

                    LBaseKey = ""
                    LControl = ""
                    LParameter = ""
                    LValue = ""

                    ' über einzelne Subelemente des XML-Dokuments fahren
                    LItem = XmlNode.Name

                    ' ChildNodes also holds text and comment nodes. Their Attributes is Nothing,
                    ' so the Continue For checks skip them.
                    For Each ChildNode As XmlNode In XmlNode.ChildNodes

                        ' Basiswert ermitteln
                        LBaseKey = ChildNode.ParentNode.Name
                        ' Controlnamen ermitteln
                        LControl = ChildNode.Name

                        If ChildNode IsNot Nothing AndAlso ChildNode.ChildNodes IsNot Nothing Then
                            For Each ChildNode2 As XmlNode In ChildNode.ChildNodes
                                ' Basiswert ermitteln
                                LBaseKey = ChildNode2.ParentNode.Name
                                ' Controlnamen ermitteln
                                LControl = ChildNode2.Name

                                ' wenn alle 3 Werte gefüllt sind
                                ' dann diesen Eintrag zurückgeben
                                If ChildNode2.Attributes Is Nothing Then Continue For
                                For Each Attribut As XmlAttribute In ChildNode2.Attributes

                                    ' Parameter ermitteln
                                    LParameter = Attribut.Name
                                    ' Wert ermitteln
                                    LValue = Attribut.Value
                                    If LValue Is Nothing Then LValue = String.Empty

                                    ' Neuen Eintrag zurückgeben
                                    LItem = LBaseKey & ";" & LControl & ";" & LParameter & ";" & LValue

                                    ' Duplicates are recognized by the whole line. The same path
                                    ' with a different value is kept as a separate entry.
                                    If RemoveDoubleEntries Then
                                        If LItems.ContainsKey(LItem) = False Then
                                            GetFullFile.Add(LItem)
                                            LItems.Add(LItem, Nothing)
                                        End If

                                    Else
                                        GetFullFile.Add(LItem)
                                    End If
                                Next

                            Next
                        End If

                        If ChildNode.Attributes Is Nothing Then Continue For
                        For Each Attribut As XmlAttribute In ChildNode.Attributes
                            ' Parameter ermitteln
                            LParameter = Attribut.Name
                            ' Wert ermitteln
                            LValue = Attribut.Value
                            If LValue Is Nothing Then LValue = String.Empty

                            ' Neuen Eintrag zurückgeben
                            LItem = LBaseKey & ";" & LControl & ";" & LParameter & ";" & LValue

                            If RemoveDoubleEntries Then
                                If LItems.ContainsKey(LItem) = False Then
                                    GetFullFile.Add(LItem)
                                    LItems.Add(LItem, Nothing)
                                End If

                            Else
                                GetFullFile.Add(LItem)
                            End If


                        Next

                    Next
                Next

            End With

            ' Saves, unless the file is read-only, and clears XmlDoc before the session document
            ' is restored.
            EndLoadSettings(FileName)

        Catch ex As Exception

        End Try

        XmlDoc = LPendingDoc
        MutexWaiter(FileName).Set()


    End Function

    ''' <summary> 
    ''' Voreingestellte Funktion zum lesen ohne Flag
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="BaseKey"></param>
    ''' <param name="ControlName"></param>
    ''' <param name="AttributName"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadSingleValue(ByVal FileName As String,
                                    ByVal BaseKey As String,
                                    ByVal ControlName As String,
                                    ByVal AttributName As String,
                                    ByRef Value As String,
                                    ByVal DefaultValue As String) As Boolean


        ' Value is ByRef. On success it holds the stored text; on failure it is replaced by
        ' DefaultValue.
        ReadSingleValue = ReadSingleValue(FileName, BaseKey, ControlName, AttributName, Value)


        If ReadSingleValue = False Then
            Value = DefaultValue
        End If


    End Function

    ''' <summary> 
    ''' Gelesenen Wert auf Seite auslsen
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="BaseKey"></param>
    ''' <param name="ControlName"></param>
    ''' <param name="AttributName"></param>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadSingleValue(ByVal FileName As String,
                                    ByVal BaseKey As String,
                                    ByVal ControlName As String,
                                    ByVal AttributName As String,
                                    ByRef Value As String) As Boolean


        TakeFile(FileName, 10000)


        ' Standardbehandlung
        ReadSingleValue = False

        Try

            ' True means a caller's session is open. The read then sees that in-memory document,
            ' including unsaved changes.
            Dim OpenFlag As Boolean = True

            ' A missing file returns False even when a session document is open.
            If IO.File.Exists(FileName) = False Then
                Exit Try
            End If

            If XmlDoc Is Nothing Then
                OpenFlag = False

                LoadForReading(FileName)
                ' False refreshes only Accessed, subject to the time check.
                SetModifyedFlag(False)
            End If

            ' Matches the "A" prefix that Modify gives a BaseKey or ControlName starting with a digit.
            If BaseKey.Length > 0 AndAlso TB.String.IsNumeric(BaseKey.Substring(0, 1)) Then BaseKey = "A" & BaseKey
            If ControlName.Length > 0 AndAlso TB.String.IsNumeric(ControlName.Substring(0, 1)) Then ControlName = "A" & ControlName

            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")

            With XmlDoc

                Try

                    ' Ein XML-Datei hat nur 1 Wurzelelement (root)
                    Dim Node As XmlNode = XmlDoc.DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName)

                    If Node Is Nothing OrElse
                       Node.Attributes Is Nothing OrElse
                       Node.Attributes.Count = 0 Then

                        ReadSingleValue = False


                    ElseIf Node.Attributes(AttributName) Is Nothing Then
                        ReadSingleValue = False


                    Else
                        ' Value is assigned only here, on success.
                        Value = Node.Attributes(AttributName).Value
                        ReadSingleValue = True

                    End If

                Catch ex As Exception

                    ' HideError defaults to False, so the message is shown unless a caller sets
                    ' it.
                    If HideError = False Then
                        Dim LCallstack As New System.Text.StringBuilder

                        LCallstack.AppendLine("")
                        LCallstack.AppendLine("FileName: " & FileName & ", BaseKey: " & BaseKey & ", ControlName: " & ControlName & ", AttributName: " & AttributName & ", Value: " & Value)

                        ' Index 0 names this ReadSingleValue, and each higher index names the
                        ' caller one frame further up the stack.
                        For Index = 0 To 5
                            LCallstack.AppendLine(GetCallingMethodeString(Index))
                        Next
                        ' The message box is modal and shown while this file's event is still
                        ' reset, so other threads waiting on the same file wait until it is closed
                        ' or their timeout runs out.
                        MessageBox.Show(ex.Message & LCallstack.ToString)

                    End If


                End Try

            End With

            ' A document loaded here is released again. With SaveModifyFlagAfterReadSingleValue
            ' False it is not written back first.
            If OpenFlag = False Then
                If SaveModifyFlagAfterReadSingleValue Then
                    ' EndLoadSettings writes the refreshed Accessed values back, then clears
                    ' XmlDoc.
                    EndLoadSettings(FileName)
                Else
                    XmlDoc = Nothing
                End If

            End If
        Catch ex As Exception

        End Try


        ' Releases the file for the next TakeFile on it.
        MutexWaiter(FileName).Set()

    End Function

    ''' <summary>
    ''' modifydatum im Xml-Dokument setzen
    ''' </summary>
    ''' <param name="SaveFlag"></param>
    ''' <remarks></remarks>
    Private Sub SetModifyedFlag(ByVal SaveFlag As Boolean)

        Dim LNow As Date = Now

        ' With the default of 30 s, a call 10 s after the last refresh changes nothing, and one 40
        ' s after it proceeds. The check runs before the null tests, so a skipped call does not
        ' move OldModifyDate.
        If LNow.Subtract(OldModifyDate).TotalSeconds < TimeForModificationSeconds Then Exit Sub

        If XmlDoc Is Nothing Then Exit Sub

        With XmlDoc

            If .DocumentElement Is Nothing Then Exit Sub

            ' SaveFlag True updates Modified and Accessed; False updates Accessed only. Each
            ' attribute is written only where it exists, so a file without a Header is left
            ' untouched.
            Dim LNode As XmlNode = .DocumentElement.SelectSingleNode("/*/Header/Date")

            If SaveFlag AndAlso LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Modified") IsNot Nothing Then LNode.Attributes("Modified").Value = Now.ToString
            If LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Accessed") IsNot Nothing Then LNode.Attributes("Accessed").Value = Now.ToString()

            ' The same sources as in WriteHeader, so Created keeps the values of the machine that
            ' created the file while the other two follow the latest writer or reader.
            If My.Computer IsNot Nothing Then
                LNode = .DocumentElement.SelectSingleNode("/*/Header/Computer_Name")
                If SaveFlag AndAlso LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Modified") IsNot Nothing Then LNode.Attributes("Modified").Value = My.Computer.Name
                If LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Accessed") IsNot Nothing Then LNode.Attributes("Accessed").Value = My.Computer.Name

                LNode = .DocumentElement.SelectSingleNode("/*/Header/Operating_System")
                If SaveFlag AndAlso LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Modified") IsNot Nothing Then LNode.Attributes("Modified").Value = My.Computer.Info.OSFullName
                If LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Accessed") IsNot Nothing Then LNode.Attributes("Accessed").Value = My.Computer.Info.OSFullName

                LNode = .DocumentElement.SelectSingleNode("/*/Header/Operating_Version")
                If SaveFlag AndAlso LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Modified") IsNot Nothing Then LNode.Attributes("Modified").Value = My.Computer.Info.OSVersion
                If LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Accessed") IsNot Nothing Then LNode.Attributes("Accessed").Value = My.Computer.Info.OSVersion
            End If

            Dim LAppInfo As ApplicationServices.AssemblyInfo = GetApplicationInfo()

            If LAppInfo IsNot Nothing Then
                LNode = .DocumentElement.SelectSingleNode("/*/Header/Software_Name")
                If SaveFlag AndAlso LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Modified") IsNot Nothing Then LNode.Attributes("Modified").Value = LAppInfo.ProductName
                If LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Accessed") IsNot Nothing Then LNode.Attributes("Accessed").Value = LAppInfo.ProductName

                LNode = .DocumentElement.SelectSingleNode("/*/Header/Software_Version")
                If SaveFlag AndAlso LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Modified") IsNot Nothing Then LNode.Attributes("Modified").Value = LAppInfo.Version.ToString
                If LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Accessed") IsNot Nothing Then LNode.Attributes("Accessed").Value = LAppInfo.Version.ToString


                LNode = .DocumentElement.SelectSingleNode("/*/Header/Software_DirectoryPath")
                If SaveFlag AndAlso LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Modified") IsNot Nothing Then LNode.Attributes("Modified").Value = LAppInfo.DirectoryPath
                If LNode IsNot Nothing AndAlso LNode.Attributes.GetNamedItem("Accessed") IsNot Nothing Then LNode.Attributes("Accessed").Value = LAppInfo.DirectoryPath

            End If

        End With

        ' Reached only when a document with a root exists, and it is set even when no Header was
        ' found.
        OldModifyDate = LNow

    End Sub

    ''' <summary>
    ''' Alle Werte des übergeben Controls schreiben
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteControl(ByVal Ctl As Windows.Forms.Control) As Boolean

        Dim LUseControl As Boolean = True
        ' The test uses =, so under Option Compare Text any casing of NotUse stores Use="False".
        If Ctl.Tag IsNot Nothing AndAlso Ctl.Tag.ToString = "NotUse" Then LUseControl = False

        ' Needs an open session. With XmlDoc Nothing, SetModifyedFlag returns quietly and the
        ' access below throws.
        With XmlDoc

            SetModifyedFlag(True)

            ' The old element is removed first, so each write replaces the whole set of attributes
            ' and no stale one, such as an old Checked, remains.
            Dim Nodes As XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If Nodes IsNot Nothing Then
                Nodes.ParentNode.RemoveChild(Nodes)
                Nodes = Nothing
            End If

            Dim LElementBaseKey As XmlElement = .Item("Settings")
            ' The root must be named Settings, just as in Modify.
            LElementBaseKey = LElementBaseKey.Item("Control")

            If LElementBaseKey Is Nothing Then
                LElementBaseKey = .CreateElement("Control")
            End If

            ' Control - Element schreiben
            '---------------------------------------
            Dim LElementControl As XmlElement = .CreateElement(Ctl.Name)


            ' Booleans are stored as True or False via ToString. ReadControl reads them back with
            ' Convert.ToBoolean.
            AddAttribut(LElementControl, "Use", LUseControl.ToString)
            ' The full type name, e.g. System.Windows.Forms.TextBox.
            AddAttribut(LElementControl, "Type", Ctl.GetType.ToString)
            AddAttribut(LElementControl, "Text", Ctl.Text)
            AddAttribut(LElementControl, "Enabled", Ctl.Enabled.ToString)
            AddAttribut(LElementControl, "Visible", Ctl.Visible.ToString)

            ' Is compares exact types, so a class derived from one of these controls gets only the
            ' common attributes.
            If Ctl.GetType Is GetType(RadioButton) Then
                Dim RB As RadioButton = CType(Ctl, RadioButton)
                AddAttribut(LElementControl, "Checked", RB.Checked.ToString)
            End If

            If Ctl.GetType Is GetType(CheckBox) Then
                Dim RB As CheckBox = CType(Ctl, CheckBox)
                AddAttribut(LElementControl, "Checked", RB.Checked.ToString)
            End If
            If Ctl.GetType Is GetType(TrackBar) Then
                Dim RB As TrackBar = CType(Ctl, TrackBar)
                AddAttribut(LElementControl, "Value", RB.Value.ToString)
            End If

            If Ctl.GetType Is GetType(ComboBox) Then
                Dim RB As ComboBox = CType(Ctl, ComboBox)
                ' SelectedIndex is stored, -1 when nothing is selected. Restoring it picks the
                ' right item only if the items are in the same order.
                AddAttribut(LElementControl, "Value", RB.SelectedIndex.ToString)
            End If

            If Ctl.GetType Is GetType(ListBox) Then
                Dim RB As ListBox = CType(Ctl, ListBox)
                AddAttribut(LElementControl, "Value", RB.SelectedIndex.ToString)
            End If



            LElementBaseKey.AppendChild(LElementControl)
            ' Appending an existing Control element moves it to the end of the root rather than
            ' adding a second one.
            .DocumentElement.AppendChild(LElementBaseKey)

        End With

        ' Always True. Failures surface as exceptions.
        Return True

    End Function

    ''' <summary>
    ''' Alle Werte des über htagebenen  Controls lesen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadControl(ByVal Ctl As Windows.Forms.Control) As Boolean

        Dim LUseControl As Boolean = True


        ' Needs an open session, as WriteControl does.
        With XmlDoc

            ' False refreshes only Accessed.
            SetModifyedFlag(False)

            ' When no element exists for the control name, the control is left unchanged and the
            ' method still returns True.
            Dim Nodes As XmlNode = .DocumentElement.SelectSingleNode("/*/Control/" & Ctl.Name)
            If Nodes IsNot Nothing Then


                Try

                    ' A missing Use attribute makes GetNamedItem return Nothing, and the exception
                    ' is caught with the control unchanged.
                    LUseControl = Convert.ToBoolean(Nodes.Attributes.GetNamedItem("Use").Value)

                    ' A Tag equal to NOT_USE overrides the stored Use value and keeps every
                    ' setting out of the control.
                    If Ctl.Tag IsNot Nothing AndAlso Ctl.Tag.ToString = "NOT_USE" Then LUseControl = False

                    If LUseControl = True Then

                        ' Assignments run in order, and the first failure skips the rest. If index
                        ' 5 is stored for a ListBox that now has three items, Enabled has already
                        ' been applied but nothing after it is. Visible is not restored, and Text
                        ' only for a TextBox.
                        Ctl.Enabled = Convert.ToBoolean(Nodes.Attributes.GetNamedItem("Enabled").Value)
                        If Ctl.GetType Is GetType(ListBox) Then
                            Dim LList As ListBox = CType(Ctl, ListBox)
                            LList.SelectedIndex = Convert.ToInt32(Nodes.Attributes.GetNamedItem("Value").Value)
                        End If

                        If Ctl.GetType Is GetType(ComboBox) Then
                            Dim LCombo As ComboBox = CType(Ctl, ComboBox)
                            LCombo.SelectedIndex = Convert.ToInt32(Nodes.Attributes.GetNamedItem("Value").Value)
                        End If

                        If Ctl.GetType Is GetType(TextBox) Then
                            Dim LTextbox As TextBox = CType(Ctl, TextBox)
                            LTextbox.Text = Nodes.Attributes.GetNamedItem("Text").Value
                        End If

                        If Ctl.GetType Is GetType(RadioButton) Then
                            Dim LRadioButton As RadioButton = CType(Ctl, RadioButton)
                            LRadioButton.Checked = Convert.ToBoolean(Nodes.Attributes.GetNamedItem("Checked").Value)
                        End If

                        If Ctl.GetType Is GetType(CheckBox) Then
                            Dim LCheckbox As CheckBox = CType(Ctl, CheckBox)
                            LCheckbox.Checked = Convert.ToBoolean(Nodes.Attributes.GetNamedItem("Checked").Value)
                        End If

                        If Ctl.GetType Is GetType(TrackBar) Then
                            Dim LTrackBar As TrackBar = CType(Ctl, TrackBar)
                            ' A stored value outside Minimum..Maximum throws, and the exception is
                            ' caught.
                            LTrackBar.Value = Convert.ToInt32(Nodes.Attributes.GetNamedItem("Value").Value)
                        End If


                    End If

                Catch ex As Exception

                End Try

            End If
        End With

        Return True

    End Function

    ''' <summary>
    ''' Zahl in Single umformatieren
    ''' </summary>
    ''' <param name="Wort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StringToValue(ByVal Wort As String) As Single

        ' The separator is determined once per instance and kept for later calls.
        If CurrencyDecimalSeparator.Length = 0 Then
            CurrencyDecimalSeparator = GetDecimalSeparator()
        End If


        If Wort Is Nothing OrElse
            Wort.Length = 0 Then
            StringToValue = 0
        Else
            ' Both . and , become the local separator, so "1.5" and "1,5" both give 1.5. Under a
            ' comma culture "1.234,5" becomes "1,234,5", fails to convert, and gives 0. Nothing or
            ' empty input also gives 0.
            Wort = Wort.Replace(".", CurrencyDecimalSeparator)
            Wort = Wort.Replace(",", CurrencyDecimalSeparator)
            Try
                StringToValue = Convert.ToSingle(Wort)
            Catch ex As Exception
                StringToValue = 0
            End Try
        End If

    End Function

    Private Function GetDecimalSeparator() As String

        Dim LTest As Single = 1.1

        ' 1.1 formats as "1.1" or "1,1" depending on the current culture, and the character at
        ' index 1 is the decimal separator.
        Dim LValue As String = LTest.ToString


        Return LValue.Substring(1, 1)

    End Function

    ''' <summary>
    ''' Methode um zu speichern
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EndSaveSettings(ByVal FileName As String)

        ' A read-only file is skipped, whatever other flags it carries.
        If File.Exists(FileName) = False OrElse (New FileInfo(FileName).Attributes And FileAttributes.ReadOnly) <> FileAttributes.ReadOnly Then


            Dim LSaveFlag As Boolean
            ' Saving is retried for up to 500 ms, with a 1 ms pause after each failed attempt.
            Dim LStartTime As DateTime = DateTime.Now

            Dim Counter As Integer

            Do

                If DateTime.Now.Subtract(LStartTime).TotalMilliseconds > 500 Then Exit Do

                If LSaveFlag = True Then
                    Exit Do
                End If


                Try
                    XmlDoc.Save(FileName)
                    LSaveFlag = True
                Catch ex As Exception
                    Threading.Thread.Sleep(1)
                End Try

                Counter += 1
            Loop

            ' After the retries fail, a non-modal form shows the warning and a timer closes it
            ' after 20000 ms.
            If LSaveFlag = False Then


                Dim LForm As New Form
                Dim LLabel As New Label
                LLabel.AutoSize = True
                LLabel.Text = "#Warning (10989):clsXmlBuilder:EndSaveSettings: Could not save data in " & FileName
                LForm.Controls.Add(LLabel)
                LForm.AutoSizeMode = AutoSizeMode.GrowAndShrink
                LForm.ClientSize = LForm.GetPreferredSize(LLabel.ClientSize)

                ' Timer resolves to the Windows Forms timer. Its Tick runs on the message loop of
                ' this thread, and Tag carries the form for Tmr_Tick to close.
                Dim LTimer As New Timer
                LTimer.Interval = 20000
                LTimer.Tag = LForm
                AddHandler LTimer.Tick, AddressOf Tmr_Tick
                LTimer.Start()

                LForm.Show()

            End If
        End If


        ' XmlDoc is cleared in every case: after a save, when the file is read-only, or when
        ' saving failed. Unsaved changes are then gone.
        XmlDoc = Nothing


    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs)

        Try

            Dim Wecker As Timer = CType(sender, Timer)
            ' Stopped first so the form is closed only once.
            Wecker.Stop()

            Dim LForm As Form = CType(Wecker.Tag, Form)
            LForm.Close()
            LForm = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Gibt den Aktuell aufgerufenen Kontext zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethod(Optional ByVal index As Int32 = 0) As System.Reflection.MethodBase

        ' Frame 0 is this method and frame 1 is its direct caller. The offset of 2 makes index 0
        ' the caller's caller. Called through GetCallingMethodeString, index 0 is the method that
        ' called it.
        Dim stack As New Diagnostics.StackTrace()
        If index < 0 Then
            ' A negative index throws ArgumentException.
            Throw New ArgumentException("Index must not be a negative number.", "index")
        End If
        ' The stack must have more than 2 + index frames. Index 5 needs at least 8, otherwise an
        ' exception is thrown.
        If stack.GetFrames().Length <= 2 + index Then
            Throw New Exception("There aren't that much method calls.")
        End If
        Return stack.GetFrame(2 + index).GetMethod()


    End Function

    ''' <summary>
    ''' Gibt den Typnamen aus der Callstack History zurück
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCallingMethodeString(Optional Index As Integer = 0) As String

        Dim LMethodeInfo As System.Reflection.MethodBase = GetCallingMethod(Index)

        ' Returns the form Namespace.Type:Method.
        GetCallingMethodeString = LMethodeInfo.DeclaringType.UnderlyingSystemType.FullName & ":" & LMethodeInfo.Name

    End Function

    Public Sub EndLoadSettings(ByVal FileName As String)
        Dim Count As Integer = 0
3:
        Try
            ' A read-only file is not written, but XmlDoc is still cleared at the end.
            If File.Exists(FileName) = False OrElse (New FileInfo(FileName).Attributes And FileAttributes.ReadOnly) <> FileAttributes.ReadOnly Then
                If Count <= 1 Then
                    ' Count allows a save on the first pass and after one rebuild only.
                    XmlDoc.Save(FileName)
                End If
            End If
        Catch ex As XmlException

4:
            Try
                ' On an XmlException the file is rebuilt as an empty Settings document with a new
                ' header, which replaces XmlDoc and drops its contents, and the save is tried
                ' again. After a second rebuild Count reaches 2, and the jump back writes nothing
                ' more.
                CreateNewXmlFile(FileName)
                Count += 1
                GoTo 3
            Catch ex2 As Exception
                Count += 1
            End Try

        Catch ex As Exception
            ' Any other error ends the attempt after a 1 ms pause, without retrying.
            Threading.Thread.Sleep(1)
            Count += 1
        End Try
        ' XmlDoc is cleared on every path, so the session is closed even when nothing was saved.
        XmlDoc = Nothing
    End Sub

    ''' <summary>
    ''' When True, ReadSingleValue shows no message with the call context after a read error.
    ''' </summary>
    Public HideError As Boolean
End Class
