' Supplies WPF value converters that turn booleans, visibilities, strings, numbers and enums into
' Visibility, row-details modes or booleans, plus a writer for XML settings files.
' BoolToVisConverter reduces every input to a boolean in one shared function, and
' BoolNotVisConverter reuses that function with inversion forced on. XmlFactory works in three
' steps. The constructor loads the existing file unless overwriting, moves it aside as a
' timestamped .bak and opens a fresh stream on the original path. Modify edits the in-memory
' document, and Dispose writes it to the stream, then either deletes the backup or restores it if
' saving or closing failed.
Imports FrequencyInterfaceLibrary.SimpleDatabase
Imports FrequencyInterfaceLibrary.Enumerations
Imports System.IO
Imports FrequencyInterfaceLibrary.WaveGen.Functions
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data


Public Class BoolToVisConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    ''' <summary>
    ''' Uses the same mapping as Convert, so a Visibility bound back to a bool source becomes True
    ''' only for Visible.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    ''' <summary>
    ''' Reduces value to a boolean in stages, then shapes it for targetType. Example: an Integer 3
    ''' bound to Visibility passes the numeric test, parses to 3, becomes True and returns Visible;
    ''' with parameter "1" it becomes False and returns Collapsed. A target type other than Boolean,
    ''' Boolean?, Visibility or DataGridRowDetailsVisibilityMode gets Collapsed.
    ''' </summary>
    Public Shared Function BoolVisibilityConverter(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object


        ' value can be bool/bool? or Visibility/Visibility?
        If Not value Is Nothing Then
            If TypeOf (value) Is Visibility Then
                ' Visible is the only state counted as True; Hidden and Collapsed both map to
                ' False.
                If CByte(value) = Visibility.Visible Then
                    value = True
                Else
                    value = False
                End If
            End If

            ' Value is possibly an enum - convert
            ' to an underlying integer value
            If value.GetType().IsEnum Then
                ' Get the underlying type of the enum
                Dim enumType As Type = [Enum].GetUnderlyingType(value.GetType())

                ' Enums are narrowed to their underlying integer so the numeric test below treats
                ' a zero member as False and any other member as True.
                If (enumType Is GetType(Byte)) Then
                    value = CByte(value)
                End If
                If (enumType Is GetType(Int16)) Then
                    value = CType(value, Int16)
                End If

                If (enumType Is GetType(Int32)) Then
                    value = CType(value, Int32)
                End If
                If (enumType Is GetType(Int64)) Then
                    value = CType(value, Int64)
                End If
            End If
        End If

        If TypeOf (value) Is Nullable(Of Boolean) Then
            If value Is Nothing Then
                value = False
            Else
                value = CBool(value)
            End If
        End If

        ' Any non-empty string counts as True, including "False" or "0", because only the length
        ' is checked.
        If TypeOf (value) Is String Then
            Dim valString As String = CStr(value)
            If valString.Length > 0 Then
                value = True
            Else
                value = False
            End If
        End If

        Dim NumValue As Double
        ' Booleans are excluded because they would otherwise pass the numeric check. The number is
        ' re-parsed from its text; if parsing fails, NumValue stays 0 and the result is False.
        If Not TypeOf (value) Is Boolean AndAlso Information.IsNumeric(value) Then
            Dim valText As String = CStr(value)


            Double.TryParse(valText, NumValue)
            If NumValue = 0 Then
                value = False
            Else
                value = True
            End If
        End If


        ' A parameter of "1" inverts the boolean before it is mapped; any other parameter leaves
        ' it as is.
        If parameter = "1" Then
            ' invert
            If TypeOf (value) Is Boolean Then
                value = Not CBool(value)
            End If

            If TypeOf (value) Is Visibility Then
                If CByte(value) = Visibility.Visible Then
                    value = Visibility.Collapsed
                Else
                    value = Visibility.Visible
                End If
            End If
        End If

        '      value is now a boolean

        ' normal case - map bool to visibility
        If targetType Is GetType(Boolean?) Then targetType = GetType(Boolean)
        ' True maps to VisibleWhenSelected rather than Visible, so details appear only for the
        ' selected row.
        If targetType Is GetType(DataGridRowDetailsVisibilityMode) Then
            Dim visiblevalue As DataGridRowDetailsVisibilityMode
            If CBool(value) Then
                visiblevalue = DataGridRowDetailsVisibilityMode.VisibleWhenSelected
            Else
                visiblevalue = DataGridRowDetailsVisibilityMode.Collapsed
            End If

            Return visiblevalue
        ElseIf targetType Is GetType(Visibility) Then
            Dim visiblevalue As Visibility
            If CBool(value) Then
                visiblevalue = Visibility.Visible
            Else
                visiblevalue = Visibility.Collapsed
            End If

            Return visiblevalue
        ElseIf targetType Is GetType(Boolean) Then
            ' Leftover values that are neither boolean, string nor number count as True when
            ' present and False when Nothing.
            If TypeOf value Is Boolean Then
                If CBool(value) Then
                    Return True
                Else
                    Return False
                End If
            Else
                If value Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If

        ' don't know what to do with this conversion
        Return Visibility.Collapsed

    End Function
End Class

Public Class BoolNotVisConverter
    Implements System.Windows.Data.IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Ignores the caller's parameter and always passes "1", so every conversion is the inverse
        ' of BoolToVisConverter's.
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture)
    End Function


End Class

Public Class XmlFactory
    Implements IDisposable

    ''' <summary>
    ''' Only chooses the XML declaration written for a new document: Unicode writes UTF-16, and any
    ''' other encoding writes ISO-8859-1.
    ''' </summary>
    Public Property Encoding As Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
    Public Property Overwrite As Boolean

    ''' <summary>
    ''' In-memory document that Modify edits; it reaches disk only when the object is disposed.
    ''' </summary>
    Private XmlDoc As Xml.XmlDocument

    ''' <summary>
    ''' Backup path is set by the constructor even when no original file existed, in which case
    ''' nothing is moved there.
    ''' </summary>
    Public Property fiBackup As FileInfo
    Private TargetPath As String

    Private disposedValue As Boolean

    ''' <summary>
    ''' disposedValue keeps the save-and-close step from running a second time when Dispose is
    ''' called again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                DisposeFileStream()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Public Property FileStream As FileStream

    ''' <summary>
    ''' Order matters here. The existing file must be loaded before BackupFile moves it away, and
    ''' the stream is opened afterwards on the now vacant path, so an existing file is rewritten
    ''' from scratch. With Overwrite True nothing is loaded, and Modify later builds a new Settings
    ''' document. A missing file with Overwrite False makes Load throw before any backup is taken.
    ''' </summary>
    Sub New(fi As FileInfo, Overwrite As Boolean)
        Me.Overwrite = Overwrite
        XmlDoc = New Xml.XmlDocument
        If Overwrite = False Then
            XmlDoc.Load(fi.FullName)
        End If
        TargetPath = fi.FullName
        BackupFile(fi)

        Me.FileStream = System.IO.File.Open(fi.FullName, FileMode.OpenOrCreate)
    End Sub

    ''' <summary>
    ''' Builds an empty Settings root with a declaration matching Encoding, then adds the Header
    ''' block; Modify calls it when the document has no root yet.
    ''' </summary>
    Private Sub InitializeForSave()
        If Me.Encoding.CodePage = Encoding.Unicode.CodePage Then    ' Unicode (code page 1200)
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If
        WriteHeader()
    End Sub

    ''' <summary>
    ''' Returns True when the attribute was written and False on any exception, including an empty
    ''' BaseKey or ControlName, which fails at Substring. Example: BaseKey "1 Main" and ControlName
    ''' "Slider A" become "A1_Main" and "Slider_A", since element names may not start with a digit
    ''' or contain spaces.
    ''' </summary>
    Public Function Modify(ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByVal Value As String) As Boolean

        Modify = False

        Try
            'Header of Xml File writen then proceed
            If XmlDoc.DocumentElement Is Nothing Then
                Me.InitializeForSave()
            End If

            If TB.String.modString.IsNumeric(BaseKey.Substring(0, 1)) Then BaseKey = "A" & BaseKey
            If TB.String.modString.IsNumeric(ControlName.Substring(0, 1)) Then ControlName = "A" & ControlName

            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")

            Try
                ' The lookup filters on a child element called Name that equals a child element
                ' named by AttributName; when it finds nothing, the fallback below still reuses
                ' existing elements.
                Dim xmlNode As Xml.XmlNode = Me.XmlDoc.DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")
                If xmlNode Is Nothing Then

                    ' Walks Settings, then BaseKey, then ControlName, creating each missing level.
                    ' A root not named Settings leaves this Nothing, and the resulting exception
                    ' is caught, so Modify returns False.
                    Dim XmlBaseElementKey As Xml.XmlElement = Me.XmlDoc("Settings")
                    XmlBaseElementKey = XmlBaseElementKey(BaseKey)
                    If XmlBaseElementKey Is Nothing Then
                        XmlBaseElementKey = Me.XmlDoc.CreateElement(BaseKey)
                    End If

                    Dim XmlElement As Xml.XmlElement = XmlBaseElementKey.Item(ControlName)
                    If XmlElement Is Nothing Then
                        XmlElement = Me.XmlDoc.CreateElement(ControlName)
                    End If

                    AddAttribut(XmlElement, AttributName, Value)

                    ' AppendChild moves an element that is already in the tree to the end of its
                    ' parent instead of duplicating it, so existing keys are reordered rather than
                    ' copied.
                    XmlBaseElementKey.AppendChild(XmlElement)
                    Me.XmlDoc.DocumentElement.AppendChild(XmlBaseElementKey)

                    Modify = True
                Else
                    ' Throws when the found node lacks the attribute; the inner Catch logs it and
                    ' Modify returns False.
                    xmlNode.Attributes.GetNamedItem(AttributName).Value = Value
                    Modify = True

                End If

            Catch ex As Exception
                Debug.WriteLine("Error while writing the file in XmlBuilder: " & ex.Message)
            End Try

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Builds the same Settings skeleton and header as InitializeForSave.
    ''' </summary>
    Private Sub CreateNewXmlFile(ByVal FileName As String)
        If Me.Encoding.CodePage = Encoding.Unicode.CodePage Then    ' Unicode (code page 1200)
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If
        WriteHeader()
    End Sub

    ''' <summary>
    ''' Saves first, then closes, recording either failure. Any failure restores the original file
    ''' from the backup; otherwise the backup is removed.
    ''' </summary>
    Private Sub DisposeFileStream()

        Dim bSuccessfulDispose As Boolean = True

        Try
            If Me.XmlDoc IsNot Nothing Then
                Me.XmlDoc.PreserveWhitespace = False
                Me.XmlDoc.Save(Me.FileStream)
            End If
        Catch ex As Exception
            bSuccessfulDispose = False
        End Try

        Try
            If Me.FileStream IsNot Nothing Then
                Me.FileStream.Close()
                Me.FileStream.Dispose()
                Me.FileStream = Nothing
            End If
        Catch ex As Exception
            bSuccessfulDispose = False
        End Try

        If Not bSuccessfulDispose Then
            RecoverFromBackup()
        Else
            DeleteBackup()
        End If


    End Sub

    ''' <summary>
    ''' Adds a Header under the root with the creation time and, when available, the machine,
    ''' operating system and software details. Each entry carries Created, Modified and Accessed
    ''' attributes set to the same value. It needs a root element, so it runs only after LoadXml.
    ''' </summary>
    Private Sub WriteHeader()
        With Me.XmlDoc
            Dim xmlHeaderElement As Xml.XmlElement = .CreateElement("Header")

            ' Erstelle Datum wann die Datei zu letzt modifiziert wurde
            Dim xmlDateElement As Xml.XmlElement = .CreateElement("Date")
            AddAttribut(xmlDateElement, "Created", Now.ToString)
            AddAttribut(xmlDateElement, "Modified", Now.ToString)
            AddAttribut(xmlDateElement, "Accessed", Now.ToString)
            xmlHeaderElement.AppendChild(xmlDateElement)

            'Erstelle Informationen zu dem erstellen Rechner
            If My.Computer IsNot Nothing Then
                xmlDateElement = .CreateElement("Computer_Name")
                AddAttribut(xmlDateElement, "Created", My.Computer.Name)
                AddAttribut(xmlDateElement, "Modified", My.Computer.Name)
                AddAttribut(xmlDateElement, "Accessed", My.Computer.Name)
                xmlHeaderElement.AppendChild(xmlDateElement)

                xmlDateElement = .CreateElement("Operating_System")
                AddAttribut(xmlDateElement, "Created", My.Computer.Info.OSFullName)
                AddAttribut(xmlDateElement, "Modified", My.Computer.Info.OSFullName)
                AddAttribut(xmlDateElement, "Accessed", My.Computer.Info.OSFullName)
                xmlHeaderElement.AppendChild(xmlDateElement)

                xmlDateElement = .CreateElement("Operating_Version")
                AddAttribut(xmlDateElement, "Created", My.Computer.Info.OSVersion)
                AddAttribut(xmlDateElement, "Modified", My.Computer.Info.OSVersion)
                AddAttribut(xmlDateElement, "Accessed", My.Computer.Info.OSVersion)
                xmlHeaderElement.AppendChild(xmlDateElement)

            End If

            'Erstelle Informationen über die erstellende Software
            Dim ai As ApplicationServices.AssemblyInfo = GetApplicationInfo()
            If ai IsNot Nothing Then

                xmlDateElement = .CreateElement("Software_Name")
                AddAttribut(xmlDateElement, "Created", ai.ProductName)
                AddAttribut(xmlDateElement, "Modified", ai.ProductName)
                AddAttribut(xmlDateElement, "Accessed", ai.ProductName)
                xmlHeaderElement.AppendChild(xmlDateElement)

                xmlDateElement = .CreateElement("Software_Version")
                AddAttribut(xmlDateElement, "Created", ai.Version.ToString)
                AddAttribut(xmlDateElement, "Modified", ai.Version.ToString)
                AddAttribut(xmlDateElement, "Accessed", ai.Version.ToString)
                xmlHeaderElement.AppendChild(xmlDateElement)

                xmlDateElement = .CreateElement("Software_DirectoryPath")
                AddAttribut(xmlDateElement, "Created", ai.DirectoryPath)
                AddAttribut(xmlDateElement, "Modified", ai.DirectoryPath)
                AddAttribut(xmlDateElement, "Accessed", ai.DirectoryPath)
                xmlHeaderElement.AppendChild(xmlDateElement)

            End If

            .DocumentElement.AppendChild(xmlHeaderElement)
        End With
    End Sub

    ''' <summary>
    ''' The Value string is passed to CreateNode as the namespace URI, not as text content.
    ''' </summary>
    Private Sub AddElement(XmlElement As Xml.XmlElement, Key As String, Value As String)
        Dim xmlKey As Xml.XmlNode = Me.XmlDoc.CreateNode(Xml.XmlNodeType.Element, Key, Value)
        XmlElement.AppendChild(xmlKey)
    End Sub

    ''' <summary>
    ''' Stores Value as an attribute named Key on XmlElement, overwriting an existing attribute of
    ''' that name.
    ''' </summary>
    Private Sub AddAttribut(XmlElement As Xml.XmlElement, Key As String, Value As String)
        Dim xmlKey As Xml.XmlNode = Me.XmlDoc.CreateNode(Xml.XmlNodeType.Element, Key, Value)
        XmlElement.SetAttribute(Key, Value)
    End Sub

    ''' <summary>
    ''' Describes the assembly that contains this code, not the entry assembly. Any failure yields
    ''' Nothing, and WriteHeader then omits the software details.
    ''' </summary>
    Private Function GetApplicationInfo() As ApplicationServices.AssemblyInfo
        Dim ai As ApplicationServices.AssemblyInfo = Nothing
        Try
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
            ai = New ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
        End Try
        Return ai
    End Function

    ''' <summary>
    ''' Example: settings.xml becomes settings_ followed by the current tick count and .bak, in the
    ''' same directory. Refresh updates fi so it reports that the original no longer exists.
    ''' </summary>
    Private Function BackupFile(ByVal fi As FileInfo) As FileInfo

        fiBackup = New FileInfo(IO.Path.Combine(fi.Directory.FullName, System.IO.Path.GetFileNameWithoutExtension(fi.Name) & "_" & Date.Now.Ticks.ToString & ".bak"))

        If fi.Exists Then
            System.IO.File.Move(fi.FullName, fiBackup.FullName)
        End If

        fi.Refresh()

        Return fiBackup

    End Function

    Private Sub DeleteBackup()

        Try
            ' Sends the backup to the Recycle Bin, showing only error dialogs; a missing backup or
            ' any other failure is ignored.
            My.Computer.FileSystem.DeleteFile(Me.fiBackup.FullName, FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the possibly half-written target with the backup. When no backup exists, the target
    ''' is left as written.
    ''' </summary>
    Private Sub RecoverFromBackup()

        Try
            If System.IO.File.Exists(fiBackup.FullName) Then
                System.IO.File.Delete(TargetPath)
                System.IO.File.Move(fiBackup.FullName, TargetPath)
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
