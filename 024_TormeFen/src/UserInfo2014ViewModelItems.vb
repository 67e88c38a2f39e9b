' Keeps the list of user records that the UI binds to in step with the .ft3 files in the database
' folder under the document path. LoadAllUsersFromDirectory rebuilds the list from disk. Add hands
' out Ids from a counter kept in the app settings. Save and SetPhotoKey stamp a record before
' writing it back. On load, a record stays in the list only when ActiveAdmin is set, and Save
' always sets that flag.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows

Public Class UserInfo2014ViewModelItems
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Bound by the UI. Replacing the whole collection raises a change notification, while adding
    ''' or removing items relies on the collection's own notifications.
    ''' </summary>
    Private _Users As New ObjectModel.ObservableCollection(Of UserInfo2014ViewModelItem)
    Public Property Users As ObjectModel.ObservableCollection(Of UserInfo2014ViewModelItem)
        Get
            Return Me._Users
        End Get
        Set(value As ObjectModel.ObservableCollection(Of UserInfo2014ViewModelItem))
            ' Assigning the same collection again raises no event.
            If (Me._Users Is value) Then Return
            Me._Users = value
            Me.RaisePropertyChanged("Users")
        End Set
    End Property

    Sub LoadAllUsersFromDirectory()
        Dim di = GetDatabaseDirectory()
        ' The list is rebuilt from scratch on each call, so items that were added in memory but
        ' never saved are dropped.
        Me.Users.Clear()
        ' Re-reads the folder state so that Exists reflects the current disk.
        di.Refresh()
        If di.Exists Then
            For Each FileIn As FileInfo In di.GetFiles
                Dim NewUser As New UserInfo2014ViewModelItem
                Try
                    ' Only .ft3 files are read; other files are left in place.
                    If FileIn.Extension = ".ft3" Then
                        NewUser.LoadNow(FileIn)
                        If NewUser.ActiveAdmin Then

                            ' Two files can carry the same Id. The record with the later file
                            ' creation time keeps the Id, and the other is given a fresh Id
                            ' through Add and saved, so neither record is lost.
                            Dim _OldUser = Me.Users.Where(Function(UsT) UsT.Id = NewUser.Id).FirstOrDefault
                            If _OldUser IsNot Nothing Then
                                ' Here the file just read is older than the listed one, so it is
                                ' the one that gets renumbered.
                                If _OldUser.fi.CreationTime > NewUser.fi.CreationTime Then
                                    ' NewUser already exists, but file is older
                                    ' So ADD one of those files to the default-location
                                    Me.Add(NewUser)
                                    NewUser.Save()

                                Else
                                    ' NewUser already exists, replace the older one
                                    ' And ADD the _OldUser to the Directory Load-All-Users (so the user can load it and restore it)
                                    Me.Users.Remove(_OldUser)
                                    Me.Users.Add(NewUser)
                                    ' Add gives the displaced record a new Id and puts it back in
                                    ' the list; saving writes it under that Id.
                                    Me.Add(_OldUser)
                                    _OldUser.Save()
                                End If
                            Else
                                Me.Users.Add(NewUser)
                            End If

                        Else
                            ' Records without ActiveAdmin are moved into a _backup subfolder of
                            ' the database folder, overwriting any file of the same name there.
                            Dim FiBackup As New IO.FileInfo(IO.Path.Combine(NewUser.fi.Directory.FullName & "\_backup", NewUser.fi.Name))
                            TB.FileSystem.modFileSystem.CreateDirectories(FiBackup.Directory)
                            My.Computer.FileSystem.MoveFile(NewUser.fi.FullName, FiBackup.FullName, True)
                        End If
                    End If
                Catch ex As Exception
                    ex = ex
                    ' A file that fails to load or be handled is moved to an _error subfolder. If
                    ' that move fails as well, the file stays where it is and the loop goes on.
                    Try
                        ' Version not supported
                        Dim FiBackup As New IO.FileInfo(IO.Path.Combine(NewUser.fi.Directory.FullName & "\_error", NewUser.fi.Name))
                        TB.FileSystem.modFileSystem.CreateDirectories(FiBackup.Directory)
                        My.Computer.FileSystem.MoveFile(NewUser.fi.FullName, FiBackup.FullName, True)

                    Catch exi As Exception

                    End Try
                End Try
            Next
        Else
            MessageBox.Show("#Error [87710]: Database not found")

        End If

    End Sub
    Shared Function GetDatabaseDirectory() As DirectoryInfo

        ' Makes sure the folder exists before it is returned.
        Dim diData As New IO.DirectoryInfo(TB.SystemMain.modSystem.DocumentPath() & "database\UserManager\")
        TB.FileSystem.modFileSystem.CreateDirectories(diData)

        Return diData
    End Function
    Function Add() As UserInfo2014ViewModelItem
        Return Add(Nothing)
    End Function
    ''' <summary>
    ''' Assigns a new Id to the given record, or to a new one, and adds it to Users if it is not
    ''' already there. The record is not saved here.
    ''' </summary>
    Function Add(NewUser As UserInfo2014ViewModelItem) As UserInfo2014ViewModelItem

        ' Adds a new User
        ' Give this user a uniqe ID first:
        If NewUser Is Nothing Then NewUser = New UserInfo2014ViewModelItem

        Dim iPasswordId As Int32 = CInt("0")
        Dim StoreId As String = "0"
        ' The counter persists across runs in the app settings. With no stored value it starts
        ' from zero.
        If AppSettings.TryToRestoreSetting("DatabaserUserId", StoreId) Then
            iPasswordId = CInt(TB.Math.modMath.myVal(StoreId) + 1)
        End If
        ' The Id is at least the current list size. For example, a stored counter of 7 with 3
        ' users gives 8, and no stored value with 5 users gives 5. The result is stored back as
        ' the new counter.
        iPasswordId = Math.Max(iPasswordId, Me.Users.Count)
        AppSettings.StoreSetting("DatabaserUserId", iPasswordId.ToString)
        ' Create a new user with that new ID

        NewUser.Id = iPasswordId

        ' Keeps an item that is already listed from appearing twice when only its Id is being
        ' renewed.
        If Not Me.Users.Contains(NewUser) Then
            Me.Users.Add(NewUser)
        End If
        Return NewUser

    End Function
    ''' <summary>
    ''' Matches on Id and returns the first record with that Id, or Nothing when none has it.
    ''' </summary>
    Function UserByNickName(Id As Integer) As UserInfo2014ViewModelItem
        Dim uInfos As UserInfo2014ViewModelItem = Nothing

        uInfos = Me.Users.Where(Function(it) it.Id = Id).FirstOrDefault

        Return uInfos
    End Function
    Function UserById(Id As Integer) As UserInfo2014ViewModelItem
        Dim uInfos As UserInfo2014ViewModelItem = Nothing

        uInfos = Me.Users.Where(Function(it) it.Id = Id).FirstOrDefault

        Return uInfos
    End Function

    ''' <summary>
    ''' Does nothing when the photo file is missing.
    ''' </summary>
    Sub SetPhotoKey(Item As UserInfo2014ViewModelItem, fiPhoto As FileInfo)
        If fiPhoto.Exists Then
            Dim bmpPhoto = TB.Imaging.modImaging.LoadBitmapWithoutLock(fiPhoto.FullName, True)
            ' Scales the image to fit within 480 by 480 while keeping its aspect ratio. The
            ' unscaled bitmap is disposed once the scaled copy exists.
            Dim siNewSize = TB.Imaging.modImaging.SizeInRectWithRatio(New System.Drawing.Size(480, 480), bmpPhoto.Size, False)
            Dim bmpLoaded = bmpPhoto
            bmpPhoto = TB.Imaging.modImaging.CreateReScaledImage(bmpLoaded, siNewSize, True)
            bmpLoaded.Dispose()
            ' The file name starts with the Id padded to five digits. For example, Id 42 gives
            ' "00042 - Last-First" before it is trimmed to characters allowed in file names.
            Dim Title = Item.Id.ToString("00000") & " - " & Item.LastName & "-" & Item.FirstName
            Title = TB.String.modString.TrimToChars(Title, TB.String.modString.TrimToCharsEnum.FileNameSimple)
            Dim diData = New IO.DirectoryInfo(TB.SystemMain.modSystem.DocumentPath() & "database\photos\")
            TB.FileSystem.modFileSystem.CreateDirectories(diData)
            Dim fiNewFile = New IO.FileInfo(IO.Path.Combine(diData.FullName, Title & ".jpg"))
            ' Bild AB-Speichern:

            Try
                TB.Imaging.modImaging.SaveJpg(fiNewFile.FullName, bmpPhoto, 80L)
            Catch ex As Exception
                ' A save failure is only shown to the user; the record is still updated and saved
                ' below.
                MessageBox.Show("#Error while saving new photo: " & ex.Message)
            End Try
            bmpPhoto.Dispose()

            ' The record keeps only the photo's title, not its path; the file itself lives in
            ' database\photos.
            Item.BitmapDataString1 = Title


            Me.Save(Item)


        End If
    End Sub
    ''' <summary>
    ''' Stamps the record and writes it. On Error Resume Next lets any failing step be skipped while
    ''' the remaining steps still run.
    ''' </summary>
    Sub Save(Item As UserInfo2014ViewModelItem)
        On Error Resume Next

        ' Without this flag, the loader would move the file to _backup on the next load.
        Item.ActiveAdmin = True


        ' An unset date equals Nothing, so the creation date is written once and then kept.
        If Item.DateCreated = Nothing Then Item.DateCreated = DateTime.Now()

        Item.DateModified = DateTime.Now

        Item.Title = "Private"

        Item.Save()

    End Sub

End Class
