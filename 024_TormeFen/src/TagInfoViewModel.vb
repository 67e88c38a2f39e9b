' A bindable tag with a caption and a selection state, plus a shared routine that saves a list of
' such tags. SaveTagList joins every caption into one string and writes it through clsXmlBuilder
' into db.cfg under the documents path. Both properties raise PropertyChanged only when the value
' actually changes.
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports TormeFen.TB.FileSystem
Imports TormeFen.TB.SystemMain

Public Class TagInfoViewModel
    Implements INotifyPropertyChanged

    Public Shared Sub SaveTagList(TagList As ObservableCollection(Of TagInfoViewModel))
        ' Any exception ends the save and is shown in a message box.
        Try
            'Save TagList
            Dim TagListString As New Text.StringBuilder
            For Each T As TagInfoViewModel In TagList
                ' Each caption is followed by a semicolon, including the last one, so captions A
                ' and B give "A;B;" and an empty list gives an empty string.
                TagListString.Append(T.Caption & ";")
            Next
            Dim TagListFI = New System.IO.FileInfo(IO.Path.Combine(DocumentPath, "db.cfg"))
            Dim xBuild As New clsXmlBuilder
            Dim PW As String = ""
            ' This is called on the file's directory before Modify writes the TagList value under
            ' the Database and Info names.
            CreateDirectories(TagListFI.Directory)
            xBuild.Modify(TagListFI.FullName, "Database",
                                                  "Info",
                                                  "TagList", TagListString.ToString)
        Catch ex As Exception
            System.Windows.MessageBox.Show("#Error while saving tag list: " & ex.Message)
        End Try
    End Sub

    Private _Caption As String = ""
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            If _Caption <> value Then
                _Caption = value
                RaisePropertyChanged("Caption")
            End If
        End Set
    End Property

    Private _IsSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected <> value Then
                _IsSelected = value
                RaisePropertyChanged("IsSelected")
            End If
        End Set
    End Property

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
