Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO

''' <summary>
''' One wizard script: title, description, icon (a Base64 PNG) and its steps (snapshots), read from and
''' written to a ".scr" file in the Scripts folder. The file is XML:
''' &lt;Script Title="" Description="" Icon=""&gt; with one &lt;Snapshot Title="" Description=""
''' DateTime=""&gt; element per step, whose text is the step's Snapshot.PropListToString
''' ("Key|Prop=Value;...", ";" inside an item escaped as "%3B").
''' Each step's Id is its 0-based row, the number a GoTo step names.
''' </summary>
Public Class ScriptItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            If _Title = value Then Return
            _Title = value
            SaveNeeded = True
            RaisePropertyChanged("Title")
        End Set
    End Property

    Private _Description As String = ""
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If _Description = value Then Return
            _Description = value
            SaveNeeded = True
            RaisePropertyChanged("Description")
        End Set
    End Property

    Private _IconString As String = ""
    ''' <summary>
    ''' The script icon as a Base64 PNG; empty means no icon.
    ''' </summary>
    Public Property IconString As String
        Get
            Return _IconString
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            If _IconString = value Then Return
            _IconString = value
            SaveNeeded = True
            RaisePropertyChanged("IconString")
        End Set
    End Property

    Private WithEvents _SnapshotItems As New ObservableCollection(Of Snapshot)
    Public ReadOnly Property SnapshotItems As ObservableCollection(Of Snapshot)
        Get
            Return _SnapshotItems
        End Get
    End Property

    Private _SnapshotIndex As Integer = -1
    ''' <summary>
    ''' The current step; -1 means the script has not started, so the next play tick runs step 0.
    ''' </summary>
    Public Property SnapshotIndex As Integer
        Get
            Return _SnapshotIndex
        End Get
        Set(value As Integer)
            If _SnapshotIndex = value Then Return
            _SnapshotIndex = value
            RaisePropertyChanged("SnapshotIndex")
        End Set
    End Property

    Private _File As FileInfo
    Public Property File As FileInfo
        Get
            Return _File
        End Get
        Set(value As FileInfo)
            _File = value
            RaisePropertyChanged("File")
        End Set
    End Property

    Private _SaveNeeded As Boolean
    ''' <summary>
    ''' True after any edit of the script or its steps since the last load or save.
    ''' </summary>
    Public Property SaveNeeded As Boolean
        Get
            Return _SaveNeeded
        End Get
        Set(value As Boolean)
            If _SaveNeeded = value Then Return
            _SaveNeeded = value
            RaisePropertyChanged("SaveNeeded")
        End Set
    End Property

    ''' <summary>
    ''' Reads a script file. Returns False (and leaves the script as it was) when the file is missing
    ''' or is not a script.
    ''' </summary>
    Public Function LoadFromFile(ByVal fi As FileInfo) As Boolean
        Try
            If fi Is Nothing OrElse Not fi.Exists Then Return False
            Dim doc As XDocument = XDocument.Load(fi.FullName)
            Dim xScript As XElement = doc.Root
            If xScript Is Nothing OrElse xScript.Name.LocalName <> "Script" Then Return False

            Dim LSnapshots As New List(Of Snapshot)
            For Each xSnap As XElement In xScript.Elements("Snapshot")
                Dim sn As New Snapshot
                sn.Title = CStr(xSnap.Attribute("Title"))
                sn.Description = CStr(xSnap.Attribute("Description"))
                Dim dt As DateTime
                If DateTime.TryParse(CStr(xSnap.Attribute("DateTime")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, dt) Then sn.DateTime = dt
                sn.PropListFromString(xSnap.Value)
                LSnapshots.Add(sn)
            Next

            Title = CStr(xScript.Attribute("Title"))
            If String.IsNullOrEmpty(Title) Then Title = Path.GetFileNameWithoutExtension(fi.Name)
            Description = CStr(xScript.Attribute("Description"))
            IconString = CStr(xScript.Attribute("Icon"))
            _SnapshotItems.Clear()
            For Each sn As Snapshot In LSnapshots
                _SnapshotItems.Add(sn)
            Next
            File = fi
            SnapshotIndex = -1
            SaveNeeded = False
            Return True
        Catch ex As Exception
            Debug.Print("ScriptItem.LoadFromFile " & fi.FullName & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the script to its File; False when it has none or writing fails.
    ''' </summary>
    Public Function SaveToFile() As Boolean
        If _File Is Nothing Then Return False
        Return SaveToFile(_File)
    End Function

    ''' <summary>
    ''' Writes the script to fi (creating its folder) and makes fi the script's File.
    ''' </summary>
    Public Function SaveToFile(ByVal fi As FileInfo) As Boolean
        Try
            Dim xScript As New XElement("Script",
                                        New XAttribute("Title", If(_Title, "")),
                                        New XAttribute("Description", If(_Description, "")),
                                        New XAttribute("Icon", If(_IconString, "")))
            For Each sn As Snapshot In _SnapshotItems
                xScript.Add(New XElement("Snapshot",
                                         New XAttribute("Title", If(sn.Title, "")),
                                         New XAttribute("Description", If(sn.Description, "")),
                                         New XAttribute("DateTime", sn.DateTime.ToString("o", Globalization.CultureInfo.InvariantCulture)),
                                         sn.PropListToString()))
            Next
            If Not fi.Directory.Exists Then fi.Directory.Create()
            Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing), xScript)
            doc.Save(fi.FullName)
            fi.Refresh()
            File = fi
            SaveNeeded = False
            Return True
        Catch ex As Exception
            Debug.Print("ScriptItem.SaveToFile " & fi.FullName & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the script's file, if it has one.
    ''' </summary>
    Public Sub Delete()
        If _File IsNot Nothing Then
            _File.Refresh()
            If _File.Exists Then _File.Delete()
        End If
    End Sub

    Private Sub _SnapshotItems_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _SnapshotItems.CollectionChanged
        If e.OldItems IsNot Nothing Then
            For Each sn As Snapshot In e.OldItems
                RemoveHandler sn.PropertyChanged, AddressOf Snapshot_PropertyChanged
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each sn As Snapshot In e.NewItems
                AddHandler sn.PropertyChanged, AddressOf Snapshot_PropertyChanged
            Next
        End If
        For i As Integer = 0 To _SnapshotItems.Count - 1
            _SnapshotItems(i).Id = i
        Next
        SaveNeeded = True
    End Sub

    Private Sub Snapshot_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Title", "Description", "PropList"
                SaveNeeded = True
        End Select
    End Sub

End Class
