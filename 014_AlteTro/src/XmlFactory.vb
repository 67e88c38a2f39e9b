' Edits an XML settings file through an in-memory document and writes it back on dispose, keeping
' a backup until the write succeeds. The constructor loads the existing file unless overwriting,
' moves it aside to a timestamped .bak and opens a fresh stream at the original path. Modify adds
' or updates attributes under Settings/BaseKey/ControlName, first building the root and a Header
' block when the document is empty. Dispose saves into the stream and closes it, then deletes the
' backup on success or moves it back over the target on any failure.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Reflection
Imports AlteTro.TB.String

''' <summary>
''' XmlFactory
''' </summary>
Public Class XmlFactory : Implements IDisposable

#Region "Properties"

    ''' <summary>
    ''' Only CodePage is read, to choose between a UTF-16 and an ISO-8859-1 declaration when a new
    ''' document is built.
    ''' </summary>
    Public Property Encoding() As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Public Property Overwrite() As Boolean
    ''' <summary>
    ''' Holds the whole settings tree between construction and Dispose; nothing reaches disk before
    ''' DisposeFileStream saves it.
    ''' </summary>
    Private XmlDoc As XmlDocument
    ''' <summary>
    ''' Set by BackupFile; DisposeFileStream later deletes or restores this file.
    ''' </summary>
    Public Property fiBackup() As FileInfo
    Private TargetPath As String
    Private disposedValue As Boolean

#End Region

#Region "IDisposable"

    ''' <summary>
    ''' Only the first call does work, and disposedValue is set even when disposing is False, so no
    ''' later call can still save.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.DisposeFileStream()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub

#End Region

#Region "Init"

    Public Property FileStream() As FileStream

    ''' <summary>
    ''' Order matters: the file is loaded before BackupFile moves it away, and the stream is opened
    ''' afterwards, so OpenOrCreate makes a new empty file at the original path. With Overwrite
    ''' False, a missing or malformed file makes Load throw before any backup is made.
    ''' </summary>
    Public Sub New(ByVal fi As FileInfo, ByVal Overwrite As Boolean)

        Me.Overwrite = Overwrite
        Me.XmlDoc = New XmlDocument
        If Not OverWrite Then
            Me.XmlDoc.Load(fi.FullName)
        End If

        Me.TargetPath = fi.FullName
        Me.BackupFile(fi)
        Me.FileStream = File.Open(fi.FullName, FileMode.OpenOrCreate)

    End Sub

    Private Sub InitializeForSave()

        ' Replaces the document with an empty Settings root, which WriteHeader needs because it
        ' appends to DocumentElement.
        If Me.Encoding.CodePage = 1200 Then
            'UTF-16
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If

        Me.WriteHeader()

    End Sub

    ''' <summary>
    ''' Returns True when an attribute was written and False on any exception, which both Try blocks
    ''' swallow. The file on disk does not change until Dispose.
    ''' </summary>
    Public Function Modify(ByVal BaseKey As String, ByVal ControlName As String, ByVal AttributName As String, ByVal Value As String) As Boolean

        Dim _Ret As Boolean = False

        Try

            If Me.XmlDoc.DocumentElement Is Nothing Then
                InitializeForSave()
            End If

            ' XML names cannot start with a digit or contain spaces, so a BaseKey of "1 Port"
            ' becomes "A1_Port". An empty BaseKey or ControlName makes Substring throw, and Modify
            ' returns False.
            If modString.IsNumeric(BaseKey.Substring(0, 1)) Then
                BaseKey = "A" & BaseKey
            End If

            If modString.IsNumeric(ControlName.Substring(0, 1)) Then
                ControlName = "A" & ControlName
            End If

            BaseKey = BaseKey.Replace(" ", "_")
            ControlName = ControlName.Replace(" ", "_")
            AttributName = AttributName.Replace(" ", "_")


            Try

                'Check Attribut is avaiable
                Dim _Node As XmlNode = Me.XmlDoc.DocumentElement.SelectSingleNode("/*/" & BaseKey & "/" & ControlName & "[Name=" & AttributName & "]")

                ' With no match, the base and control elements are looked up by name (Item returns
                ' the first child with that name or Nothing), and each is created if it is absent.
                If _Node Is Nothing Then

                    Dim _XmlBase As XmlElement = Me.XmlDoc("Settings")
                    _XmlBase = _XmlBase.Item(BaseKey)
                    If _XmlBase Is Nothing Then
                        _XmlBase = Me.XmlDoc.CreateElement(BaseKey)
                    End If

                    Dim _XmlControl As XmlElement = _XmlBase.Item(ControlName)
                    If _XmlControl Is Nothing Then
                        _XmlControl = Me.XmlDoc.CreateElement(ControlName)
                    End If

                    ' SetAttribute overwrites an attribute of the same name, so repeating a key on
                    ' an existing control replaces its value.
                    Me.AddAttribut(_XmlControl, AttributName, Value)

                    ' AppendChild moves a node that is already in the tree, so existing base and
                    ' control elements move to the end of their parents and are not duplicated.
                    _XmlBase.AppendChild(_XmlControl)
                    Me.XmlDoc.DocumentElement.AppendChild(_XmlBase)
                    _Ret = True

                Else

                    ' GetNamedItem returns Nothing when the matched node lacks this attribute; the
                    ' exception that follows is swallowed, and Modify returns False.
                    _Node.Attributes.GetNamedItem(AttributName).Value = Value
                    _Ret = True

                End If

            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try

        Return _Ret

    End Function

    ''' <summary>
    ''' Builds the same empty Settings root with a header as InitializeForSave.
    ''' </summary>
    Private Sub CreateNewXmlFile(ByVal FileName As String)

        If Me.Encoding.CodePage = 1200 Then
            'UTF-16
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-16""?><Settings/>")
        Else
            Me.XmlDoc.LoadXml("<?xml version=""1.0"" encoding=""ISO-8859-1""?><Settings/>")
        End If

        Me.WriteHeader()

    End Sub

    ''' <summary>
    ''' Save and close are tried separately, so the stream is still closed when saving fails. A
    ''' failure in either step restores the backup; otherwise the backup is sent to the recycle bin.
    ''' With PreserveWhitespace False, Save indents the output.
    ''' </summary>
    Private Sub DisposeFileStream()

        Dim _RetValue As Boolean = True

        Try
            If Not Me.XmlDoc Is Nothing Then
                Me.XmlDoc.PreserveWhitespace = False
                Me.XmlDoc.Save(Me.FileStream)
            End If

        Catch ex As Exception
            _RetValue = False
        End Try

        Try
            If Not Me.FileStream Is Nothing Then
                Me.FileStream.Close()
                Me.FileStream.Dispose()
                Me.FileStream = Nothing
            End If


        Catch ex As Exception
            _RetValue = False
        End Try

        If _RetValue = False Then
            Me.RecoverFromBackup()
        Else
            Me.DeleteBackup()
        End If

    End Sub

    ''' <summary>
    ''' Each Header entry repeats one value in its Created, Modified and Accessed attributes. The
    ''' software entries are skipped when GetApplicationInfo returns Nothing.
    ''' </summary>
    Private Sub WriteHeader()

        With Me.XmlDoc

            Dim xmlElement As XmlElement = .CreateElement("Header")
            Dim xmlChild As XmlElement

            xmlChild = .CreateElement("Date")
            Me.AddAttribut(xmlChild, "Created", (Now.ToString))
            Me.AddAttribut(xmlChild, "Modified", (Now.ToString))
            Me.AddAttribut(xmlChild, "Accessed", (Now.ToString))
            xmlElement.AppendChild(xmlChild)

            If Not My.Computer Is Nothing Then

                xmlChild = .CreateElement("Computer_Name")
                Me.AddAttribut(xmlChild, "Created", My.Computer.Name)
                Me.AddAttribut(xmlChild, "Modified", My.Computer.Name)
                Me.AddAttribut(xmlChild, "Accessed", My.Computer.Name)
                xmlElement.AppendChild(xmlChild)

                xmlChild = .CreateElement("Operating_System")
                Me.AddAttribut(xmlChild, "Created", My.Computer.Info.OSFullName)
                Me.AddAttribut(xmlChild, "Modified", My.Computer.Info.OSFullName)
                Me.AddAttribut(xmlChild, "Accessed", My.Computer.Info.OSFullName)
                xmlElement.AppendChild(xmlChild)

                xmlChild = .CreateElement("Operating_Version")
                Me.AddAttribut(xmlChild, "Created", My.Computer.Info.OSVersion)
                Me.AddAttribut(xmlChild, "Modified", My.Computer.Info.OSVersion)
                Me.AddAttribut(xmlChild, "Accessed", My.Computer.Info.OSVersion)
                xmlElement.AppendChild(xmlChild)

            End If

            Dim AppInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = Me.GetApplicationInfo

            If Not AppInfo Is Nothing Then

                xmlChild = .CreateElement("Software_Name")
                Me.AddAttribut(xmlChild, "Created", AppInfo.ProductName)
                Me.AddAttribut(xmlChild, "Modified", AppInfo.ProductName)
                Me.AddAttribut(xmlChild, "Accessed", AppInfo.ProductName)
                xmlElement.AppendChild(xmlChild)

                xmlChild = .CreateElement("Software_Version")
                Me.AddAttribut(xmlChild, "Created", AppInfo.Version.ToString)
                Me.AddAttribut(xmlChild, "Modified", AppInfo.Version.ToString)
                Me.AddAttribut(xmlChild, "Accessed", AppInfo.Version.ToString)
                xmlElement.AppendChild(xmlChild)

                xmlChild = .CreateElement("Software_DirectoryPath")
                Me.AddAttribut(xmlChild, "Created", AppInfo.DirectoryPath)
                Me.AddAttribut(xmlChild, "Modified", AppInfo.DirectoryPath)
                Me.AddAttribut(xmlChild, "Accessed", AppInfo.DirectoryPath)
                xmlElement.AppendChild(xmlChild)

            End If

            .DocumentElement.AppendChild(xmlElement)

        End With

    End Sub

    Private Sub AddElement(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)
        Dim xmlNode As XmlNode = Me.XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.AppendChild(xmlNode)
    End Sub

    Private Sub AddAttribut(ByVal XmlElement As XmlElement, ByVal Key As String, ByVal Value As String)
        Dim xmlNode As XmlNode = Me.XmlDoc.CreateNode(XmlNodeType.Element, Key, Value)
        XmlElement.SetAttribute(Key, Value)
    End Sub

    ''' <summary>
    ''' Describes the assembly that contains this class, not the entry assembly; any failure yields
    ''' Nothing.
    ''' </summary>
    Private Function GetApplicationInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo

        Dim _Ret As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = Nothing

        Try

            Dim EntryAssembly As Assembly = Assembly.GetEntryAssembly()
            _Ret = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())

        Catch ex As Exception

        End Try

        Return _Ret

    End Function

    ''' <summary>
    ''' The backup name is the base name plus DateTime.Now.Ticks, so config.xml becomes
    ''' config_&lt;ticks&gt;.bak in the same folder. When the original does not exist, nothing is
    ''' moved, but fiBackup is still set.
    ''' </summary>
    Private Function BackupFile(ByVal fi As FileInfo) As FileInfo

        Me.fiBackup = New FileInfo(System.IO.Path.Combine(fi.Directory.FullName, IO.Path.GetFileNameWithoutExtension(fi.Name) & "_" & DateTime.Now.Ticks.ToString & ".bak"))

        If fi.Exists Then
            IO.File.Move(fi.FullName, Me.fiBackup.FullName)
        End If

        fi.Refresh()

        Return Me.fiBackup

    End Function

    Private Sub DeleteBackup()
        Try
            ' Errors, including a backup file that was never created, are swallowed.
            My.Computer.FileSystem.DeleteFile(Me.fiBackup.FullName, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin)
        Catch ex As Exception
            ex = ex
        End Try
    End Sub

    Private Sub RecoverFromBackup()
        Try
            ' The file written at the destination is removed first, since File.Move does not
            ' overwrite. Any remaining error is swallowed here.
            If IO.File.Exists(Me.fiBackup.FullName) Then
                IO.File.Delete(Me.TargetPath)
                IO.File.Move(Me.fiBackup.FullName, Me.TargetPath)
            End If
        Catch ex As Exception
            ex = ex
        End Try
    End Sub

#End Region

End Class
