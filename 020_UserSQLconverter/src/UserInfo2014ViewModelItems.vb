' Keeps user profiles as bindable view models and stores each one in its own .ft3 file.
' UserInfo2014ViewModelItems owns the Users collection: LoadAllUsersFromDirectory builds one
' UserInfo2014ViewModelItem per file in the folder from GetDatabaseDirectory, Add hands out ids
' through an app setting, and Save stamps a few fields before the item writes itself. Each item
' reads and writes every public property by reflection through clsXmlBuilder under Base/User, and
' derives its file name from Id, LastName and FirstName, so a name change moves the file.
' TagInfoViewModel is a selectable caption, and SaveTagList stores a list of them as one
' semicolon-joined string in db.cfg. Every setter raises PropertyChanged only when the stored
' value actually changes.
Imports System.Collections.ObjectModel
Public Class TagInfoViewModel
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setters call this only after the backing field has changed, so bindings get no event when
    ''' the same value is assigned again.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
    End Sub
    Private _Caption As String = ""
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(ByVal value As String)
            ' VB's string <> treats Nothing and "" as equal, so assigning Nothing over "" stores
            ' nothing and raises no event.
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
        Set(ByVal value As Boolean)
            If _IsSelected <> value Then
                _IsSelected = value
                RaisePropertyChanged("IsSelected")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Captions are joined with a trailing separator: "Red" and "Blue" give "Red;Blue;", and an
    ''' empty list gives "". IsSelected is not stored. Any exception, whether from creating the
    ''' folder or from writing, is swallowed, so the caller gets no sign of failure.
    ''' </summary>
    Public Shared Sub SaveTagList(ByVal TagList As ObservableCollection(Of TagInfoViewModel))
        Try
            ' Now Tag List     
            Dim sbTags As New Text.StringBuilder
            For Each Tag In TagList
                sbTags.Append(Tag.Caption & ";")
            Next

            ' db.cfg lies directly in DocumentPath, not in the user database folder that
            ' GetDatabaseDirectory returns.
            Dim fiDataBaseSettingsBinaryFile As New IO.FileInfo(IO.Path.Combine(TB.SystemMain.modSystem.DocumentPath, "db.cfg"))
            Dim XmlBuilder As New clsXmlBuilder
            Dim tmp0 As String = ""

            ' Save to disk         
            TB.FileSystem.modFileSystem.CreateDirectories(fiDataBaseSettingsBinaryFile.Directory)
            ' The whole list is written as a single value under Database/Info, key TagList. The
            ' folder was created just before, so the write does not fail on a missing directory.
            XmlBuilder.Modify(fiDataBaseSettingsBinaryFile.FullName, "Database", "Info", "TagList", sbTags.ToString)
        Catch ex As Exception
        End Try
    End Sub
End Class
Public Class UserInfo2014ViewModelItems
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
    End Sub
    ''' <summary>
    ''' LoadAllUsersFromDirectory keeps this same instance and only calls Clear and Add on it, so
    ''' bindings to it stay attached. Assigning a different collection through the setter is
    ''' compared by reference and raises "Users".
    ''' </summary>
    Private _Users As New ObservableCollection(Of UserInfo2014ViewModelItem)
    Public Property Users As ObservableCollection(Of UserInfo2014ViewModelItem)
        Get
            Return _Users
        End Get
        Set(ByVal value As ObservableCollection(Of UserInfo2014ViewModelItem))
            If _Users IsNot value Then
                _Users = value
                RaisePropertyChanged("Users")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Users is cleared first, so an absent folder leaves the list empty rather than stale.
    ''' </summary>
    Public Sub LoadAllUsersFromDirectory()
        Dim diDatabase As IO.DirectoryInfo = GetDatabaseDirectory()
        Users.Clear()
        ' Refresh drops the DirectoryInfo's cached state, so Exists reflects the folder as it is
        ' now, after GetDatabaseDirectory may have just created it.
        diDatabase.Refresh()

        If diDatabase.Exists Then
            For Each fileFileInfo As IO.FileInfo In diDatabase.GetFiles()
                ' The comparison is case-sensitive, so a file ending in ".FT3" is skipped, as is
                ' every other extension.
                If fileFileInfo.Extension = ".ft3" Then
                    Dim Item As New User_SQL_converter.UserInfo2014ViewModelItem()
                    ' LoadNow also remembers the file in the item, so a later Save writes back to
                    ' it, or moves it if the name parts changed.
                    Item.LoadNow(fileFileInfo)
                    ' Profiles whose stored ActiveAdmin is False are read but left out of Users.
                    ' Save(Item) always sets it back to True.
                    If Item.ActiveAdmin Then
                        Users.Add(Item)
                    End If
                End If
            Next
        Else
            System.Windows.MessageBox.Show("#Error [87710]: Database not found")
        End If
    End Sub
    ''' <summary>
    ''' The folder sits under the parent of DocumentPath, beside the document folder rather than
    ''' inside it: the host's "F-SCANT3 Main\database\UserManager\", where the user manager (024) reads
    ''' its users. Every call creates it if it is missing, so callers may go straight to listing or
    ''' writing files.
    ''' </summary>
    Public Shared Function GetDatabaseDirectory() As IO.DirectoryInfo
        Dim diMainpath As New IO.DirectoryInfo(TB.SystemMain.modSystem.DocumentPath)
        ' Combine receives one already concatenated string, so it returns that string unchanged.
        ' DocumentPath must have a parent folder; for a drive root Parent is Nothing and this line
        ' throws.
        Dim diDatabase As IO.DirectoryInfo = New IO.DirectoryInfo(IO.Path.Combine(diMainpath.Parent.FullName & "\F-SCANT3 Main"))
        Dim diSaveDirectory As IO.DirectoryInfo = New IO.DirectoryInfo(diDatabase.FullName & "\database\UserManager\")
        TB.FileSystem.modFileSystem.CreateDirectories(diSaveDirectory)

        Return diSaveDirectory
    End Function
    ''' <summary>
    ''' Creates a new item and gives it the next id, the same as Add(Nothing).
    ''' </summary>
    Public Function Add() As UserInfo2014ViewModelItem
        Return Add(Nothing)
    End Function
    ''' <summary>
    ''' Add overwrites the Id of the item it is given, even one that already has an id, and adds the
    ''' item to Users only if that same instance is not already there. The class does not override
    ''' Equals, so Contains compares references. Nothing is written to disk here; the item's file is
    ''' created only when it is saved.
    ''' </summary>
    Public Function Add(ByVal NewUser As UserInfo2014ViewModelItem) As UserInfo2014ViewModelItem
        If NewUser Is Nothing Then
            NewUser = New UserInfo2014ViewModelItem
        End If
        ' MaxId stays 0 when no setting has been stored yet.
        Dim MaxId As Integer = "0"
        Dim DatabaseUserId As String = "0"
        ' With a stored "DatabaserUserId" of 12, MaxId becomes 13.
        If AppSettings.TryToRestoreSetting("DatabaserUserId", DatabaseUserId) Then MaxId = TB.Math.modMath.myVal(DatabaseUserId) + 1
        ' Users.Count is the lower bound: with no stored setting and 5 users the new id is Max(0,
        ' 5) = 5; with stored 12 and 5 users it stays 13.
        MaxId = Math.Max(MaxId, Users.Count)
        ' The id is stored before the item is used, so the next Add continues from it (14 after
        ' 13) even if this item is never saved.
        AppSettings.StoreSetting("DatabaserUserId", MaxId.ToString)
        NewUser.Id = MaxId
        If Not Users.Contains(NewUser) Then
            Users.Add(NewUser)
        End If
        Return NewUser
    End Function
    ''' <summary>
    ''' Returns the first entry in Users whose Id equals the argument, or Nothing when none matches,
    ''' exactly like UserById.
    ''' </summary>
    Public Function UserByNickName(Id As Integer) As UserInfo2014ViewModelItem
        Dim user As UserInfo2014ViewModelItem = Nothing
        Dim user2 As UserInfo2014ViewModelItem
        user2 = (From it In Users Where it.Id = Id).FirstOrDefault
        Return user2
    End Function
    ''' <summary>
    ''' FirstOrDefault gives Nothing when no user has this Id. If ids repeat, it returns the first
    ''' match in collection order.
    ''' </summary>
    Public Function UserById(Id As Integer) As UserInfo2014ViewModelItem
        Dim user As UserInfo2014ViewModelItem = Nothing
        Dim user2 As UserInfo2014ViewModelItem
        user2 = (From it In Users Where it.Id = Id).FirstOrDefault
        Return user2
    End Function
    ''' <summary>
    ''' Does nothing when the photo file does not exist. Otherwise it writes a rescaled JPEG copy
    ''' into the photos folder, records that copy's base name on the item and saves the item, so the
    ''' profile file is rewritten too.
    ''' </summary>
    Public Sub SetPhotoKey(ByVal Item As UserInfo2014ViewModelItem, ByVal fiPhoto As System.IO.FileInfo)
        If fiPhoto.Exists Then
            Dim bmp_Photo As Bitmap = TB.Imaging.modImaging.LoadBitmapWithoutLock(fiPhoto.FullName, True)

            ' The target size is derived from this 480 by 480 box and the photo's own size.
            Dim SizeMax = New System.Drawing.Size(480, 480)
            Dim bmp_Size As Size = TB.Imaging.modImaging.SizeInRectWithRatio(SizeMax, bmp_Photo.Size, False)
            ' The loaded bitmap is kept here so it can be disposed once bmp_Photo points at the
            ' rescaled one.
            Dim bmp_Loaded As Bitmap = bmp_Photo
            bmp_Photo = TB.Imaging.modImaging.CreateReScaledImage(bmp_Photo, bmp_Size, True)
            bmp_Loaded.Dispose()

            ' Id 7, LastName "Smith", FirstName "Ann" give "00007 - Smith-Ann". This separator
            ' differs from the profile file name, which uses " - " on both sides. An unassigned Id
            ' of -1 gives "-00001", and ids with more than five digits print in full.
            Dim Filename As String = Item.Id.ToString("00000") & " - " & Item.LastName & "-" & Item.FirstName
            Filename = TB.String.modString.TrimToChars(Filename, TB.String.modString.TrimToCharsEnum.FileNameSimple)

            ' Plain concatenation, so DocumentPath must end with a separator. Photos go under
            ' DocumentPath itself, not under the user database folder.
            Dim diPhotoDir As New IO.DirectoryInfo(TB.SystemMain.modSystem.DocumentPath & "database\photos\")
            Call TB.FileSystem.modFileSystem.CreateDirectories(diPhotoDir)
            ' With the name above, the result is DocumentPath\database\photos\00007 -
            ' Smith-Ann.jpg.
            Dim fiNewPhotoFile As New IO.FileInfo(IO.Path.Combine(diPhotoDir.FullName, Filename & ".jpg"))

            ' A failed save only shows a message. The key below is still stored and the item still
            ' saved, so BitmapDataString1 can name a file that was never written.
            Try
                TB.Imaging.modImaging.SaveJpg(fiNewPhotoFile.FullName, bmp_Photo, 80)
            Catch ex As Exception
                System.Windows.MessageBox.Show("#Error while saving new photo: " & ex.Message)
            End Try
            ' The rescaled bitmap is disposed whether the save worked or not.
            bmp_Photo.Dispose()


            ' Only the base name is stored, with no folder and no ".jpg", so whatever reads it
            ' must add both.
            Item.BitmapDataString1 = Filename
            Call Me.Save(Item)
        End If

    End Sub
    ''' <summary>
    ''' Each failing statement before Item.Save is skipped and the next one runs, while errors from
    ''' Item.Save reach the caller. Every save sets DateModified (and DateCreated when not set) to now, sets
    ''' ActiveAdmin so the profile is listed on the next load, and sets Title to "Private".
    ''' </summary>
    Public Sub Save(ByVal Item As UserInfo2014ViewModelItem)
        On Error Resume Next
        Item.ActiveAdmin = True
        ' For a Date, Nothing means Date.MinValue. New items start with Date.Now, so this applies
        ' only when a loaded or assigned value was MinValue.
        If Item.DateCreated = Nothing Then Item.DateCreated = Date.Now
        Item.DateModified = Date.Now
        Item.Title = "Private"

        On Error GoTo 0
        Item.Save()

    End Sub
End Class
''' <summary>
''' Every public property is saved and loaded by reflection under its own name. A new public
''' property therefore becomes a new key in the file automatically, and renaming a property means
''' older files no longer supply its value.
''' </summary>
Public Class UserInfo2014ViewModelItem
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This is the file the profile was last loaded from or saved to. Save() passes it on, so that
    ''' a change to Id or the names can move the old file instead of leaving it behind.
    ''' </summary>
    Public fi As IO.FileInfo
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' The Id stays -1 until Add assigns one, and GetFi then builds a name starting with "-00001".
    ''' </summary>
    Private _Id As Integer = -1
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            If _Id <> value Then
                _Id = value
                RaisePropertyChanged("Id")
            End If
        End Set
    End Property
    Private _Nickname As String = ""
    Public Property Nickname As String
        Get
            Return _Nickname
        End Get
        Set(ByVal value As String)
            If _Nickname <> value Then
                _Nickname = value
                RaisePropertyChanged("Nickname")
            End If
        End Set
    End Property
    Private _FirstName As String = ""
    Public Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(ByVal value As String)
            If _FirstName <> value Then
                _FirstName = value
                RaisePropertyChanged("FirstName")
            End If
        End Set
    End Property
    Private _LastName As String = ""
    Public Property LastName As String
        Get
            Return _LastName
        End Get
        Set(ByVal value As String)
            If _LastName <> value Then
                _LastName = value
                RaisePropertyChanged("LastName")
            End If
        End Set
    End Property

    Private _Company As String = ""
    Public Property Company As String
        Get
            Return _Company
        End Get
        Set(ByVal value As String)
            If _Company <> value Then
                _Company = value
                RaisePropertyChanged("Company")
            End If
        End Set
    End Property
    Private _Phone As String = ""
    Public Property Phone As String
        Get
            Return _Phone
        End Get
        Set(ByVal value As String)
            If _Phone <> value Then
                _Phone = value
                RaisePropertyChanged("Phone")
            End If
        End Set
    End Property
    Private _Email As String = ""
    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            If _Email <> value Then
                _Email = value
                RaisePropertyChanged("Email")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts at Date.Now when the object is built. LoadNow overwrites it only if the file has a
    ''' DateCreated key.
    ''' </summary>
    Private _DateCreated As Date = Date.Now
    Public Property DateCreated As Date
        Get
            Return _DateCreated
        End Get
        Set(ByVal value As Date)
            If _DateCreated <> value Then
                _DateCreated = value
                RaisePropertyChanged("DateCreated")
            End If
        End Set
    End Property
    Private _Permission As Integer = 100
    Public Property Permission As Integer
        Get
            Return _Permission
        End Get
        Set(ByVal value As Integer)
            If _Permission <> value Then
                _Permission = value
                RaisePropertyChanged("Permission")
            End If
        End Set
    End Property
    Private _Active As Boolean = True
    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            If _Active <> value Then
                _Active = value
                RaisePropertyChanged("Active")
            End If
        End Set
    End Property
    ''' <summary>
    ''' New profiles default to True, and LoadAllUsersFromDirectory lists only profiles whose stored
    ''' value is True.
    ''' </summary>
    Private _ActiveAdmin As Boolean = True
    Public Property ActiveAdmin As Boolean
        Get
            Return _ActiveAdmin
        End Get
        Set(ByVal value As Boolean)
            If _ActiveAdmin <> value Then
                _ActiveAdmin = value
                RaisePropertyChanged("ActiveAdmin")
            End If
        End Set
    End Property
    Private _Password As String = ""
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            If _Password <> value Then
                _Password = value
                RaisePropertyChanged("Password")
            End If
        End Set
    End Property
    Private _Categories As String = "default"
    Public Property Categories As String
        Get
            Return _Categories
        End Get
        Set(ByVal value As String)
            If _Categories <> value Then
                _Categories = value
                RaisePropertyChanged("Categories")
            End If
        End Set
    End Property
    Private _DateModified As Date = Date.Now
    Public Property DateModified As Date
        Get
            Return _DateModified
        End Get
        Set(ByVal value As Date)
            If _DateModified <> value Then
                _DateModified = value
                RaisePropertyChanged("DateModified")
            End If
        End Set
    End Property
    Private _Sex As Integer = 0
    Public Property Sex As Integer
        Get
            Return _Sex
        End Get
        Set(ByVal value As Integer)
            If _Sex <> value Then
                _Sex = value
                RaisePropertyChanged("Sex")
            End If
        End Set
    End Property
    Private _Language As String = "en"
    Public Property Language As String
        Get
            Return _Language
        End Get
        Set(ByVal value As String)
            If _Language <> value Then
                _Language = value
                RaisePropertyChanged("Language")
            End If
        End Set
    End Property
    Private _Streetname As String = ""
    Public Property Streetname As String
        Get
            Return _Streetname
        End Get
        Set(ByVal value As String)
            If _Streetname <> value Then
                _Streetname = value
                RaisePropertyChanged("Streetname")
            End If
        End Set
    End Property
    Private _Streetnumber As String = ""
    Public Property Streetnumber As String
        Get
            Return _Streetnumber
        End Get
        Set(ByVal value As String)
            If _Streetnumber <> value Then
                _Streetnumber = value
                RaisePropertyChanged("Streetnumber")
            End If
        End Set
    End Property
    Private _Zip As String = ""
    Public Property Zip As String
        Get
            Return _Zip
        End Get
        Set(ByVal value As String)
            If _Zip <> value Then
                _Zip = value
                RaisePropertyChanged("Zip")
            End If
        End Set
    End Property
    Private _City As String = ""
    Public Property City As String
        Get
            Return _City
        End Get
        Set(ByVal value As String)
            If _City <> value Then
                _City = value
                RaisePropertyChanged("City")
            End If
        End Set
    End Property
    Private _Country As String = ""
    Public Property Country As String
        Get
            Return _Country
        End Get
        Set(ByVal value As String)
            If _Country <> value Then
                _Country = value
                RaisePropertyChanged("Country")
            End If
        End Set
    End Property
    Private _Area As String = ""
    Public Property Area As String
        Get
            Return _Area
        End Get
        Set(ByVal value As String)
            If _Area <> value Then
                _Area = value
                RaisePropertyChanged("Area")
            End If
        End Set
    End Property
    Private _State As String = ""
    Public Property State As String
        Get
            Return _State
        End Get
        Set(ByVal value As String)
            If _State <> value Then
                _State = value
                RaisePropertyChanged("State")
            End If
        End Set
    End Property
    Private _GeoLatitude As Double = -1
    Public Property GeoLatitude As Double
        Get
            Return _GeoLatitude
        End Get
        Set(ByVal value As Double)
            If _GeoLatitude <> value Then
                _GeoLatitude = value
                RaisePropertyChanged("GeoLatitude")
            End If
        End Set
    End Property
    Private _GeoLongitude As Double = -1
    Public Property GeoLongitude As Double
        Get
            Return _GeoLongitude
        End Get
        Set(ByVal value As Double)
            If _GeoLongitude <> value Then
                _GeoLongitude = value
                RaisePropertyChanged("GeoLongitude")
            End If
        End Set
    End Property
    Private _GeoAltitude As Double = -1
    Public Property GeoAltitude As Double
        Get
            Return _GeoAltitude
        End Get
        Set(ByVal value As Double)
            If _GeoAltitude <> value Then
                _GeoAltitude = value
                RaisePropertyChanged("GeoAltitude")
            End If
        End Set
    End Property
    Private _IpAddress As String = ""
    Public Property IpAddress As String
        Get
            Return _IpAddress
        End Get
        Set(ByVal value As String)
            If _IpAddress <> value Then
                _IpAddress = value
                RaisePropertyChanged("IpAddress")
            End If
        End Set
    End Property
    Private _AddressPpend1 As String = ""
    Public Property AddressPpend1 As String
        Get
            Return _AddressPpend1
        End Get
        Set(ByVal value As String)
            If _AddressPpend1 <> value Then
                _AddressPpend1 = value
                RaisePropertyChanged("AddressPpend1")
            End If
        End Set
    End Property
    Private _AddressAppend2 As String = ""
    Public Property AddressAppend2 As String
        Get
            Return _AddressAppend2
        End Get
        Set(ByVal value As String)
            If _AddressAppend2 <> value Then
                _AddressAppend2 = value
                RaisePropertyChanged("AddressAppend2")
            End If
        End Set
    End Property
    Private _LocationNote As String = ""
    Public Property LocationNote As String
        Get
            Return _LocationNote
        End Get
        Set(ByVal value As String)
            If _LocationNote <> value Then
                _LocationNote = value
                RaisePropertyChanged("LocationNote")
            End If
        End Set
    End Property
    Private _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            If _Title <> value Then
                _Title = value
                RaisePropertyChanged("Title")
            End If
        End Set
    End Property
    ''' <summary>
    ''' MinValue stands for "no birthday" until a file or caller sets one.
    ''' </summary>
    Private _Birthday As Date = Date.MinValue
    Public Property Birthday As Date
        Get
            Return _Birthday
        End Get
        Set(ByVal value As Date)
            If _Birthday <> value Then
                _Birthday = value
                RaisePropertyChanged("Birthday")
            End If
        End Set
    End Property
    Private _Website As String = ""
    Public Property Website As String
        Get
            Return _Website
        End Get
        Set(ByVal value As String)
            If _Website <> value Then
                _Website = value
                RaisePropertyChanged("Website")
            End If
        End Set
    End Property
    Private _InstantMessenger As String = ""
    Public Property InstantMessenger As String
        Get
            Return _InstantMessenger
        End Get
        Set(ByVal value As String)
            If _InstantMessenger <> value Then
                _InstantMessenger = value
                RaisePropertyChanged("InstantMessenger")
            End If
        End Set
    End Property
    Private _UserNote As String = ""
    Public Property UserNote As String
        Get
            Return _UserNote
        End Get
        Set(ByVal value As String)
            If _UserNote <> value Then
                _UserNote = value
                RaisePropertyChanged("UserNote")
            End If
        End Set
    End Property
    ''' <summary>
    ''' SetPhotoKey stores the base name of the rescaled photo in this property.
    ''' </summary>
    Private _BitmapDataString1 As String = ""
    Public Property BitmapDataString1 As String
        Get
            Return _BitmapDataString1
        End Get
        Set(ByVal value As String)
            If _BitmapDataString1 <> value Then
                _BitmapDataString1 = value
                RaisePropertyChanged("BitmapDataString1")
            End If
        End Set
    End Property
    Private _BitmapDataString2 As String = ""
    Public Property BitmapDataString2 As String
        Get
            Return _BitmapDataString2
        End Get
        Set(ByVal value As String)
            If _BitmapDataString2 <> value Then
                _BitmapDataString2 = value
                RaisePropertyChanged("BitmapDataString2")
            End If
        End Set
    End Property
    Private _BitmapDataString3 As String = ""
    Public Property BitmapDataString3 As String
        Get
            Return _BitmapDataString3
        End Get
        Set(ByVal value As String)
            If _BitmapDataString3 <> value Then
                _BitmapDataString3 = value
                RaisePropertyChanged("BitmapDataString3")
            End If
        End Set
    End Property
    Private _Facebook As String = ""
    Public Property Facebook As String
        Get
            Return _Facebook
        End Get
        Set(ByVal value As String)
            If _Facebook <> value Then
                _Facebook = value
                RaisePropertyChanged("Facebook")
            End If
        End Set
    End Property
    Private _Skype As String = ""
    Public Property Skype As String
        Get
            Return _Skype
        End Get
        Set(ByVal value As String)
            If _Skype <> value Then
                _Skype = value
                RaisePropertyChanged("Skype")
            End If
        End Set
    End Property
    Private _CreditCard As String = ""
    Public Property CreditCard As String
        Get
            Return _CreditCard
        End Get
        Set(ByVal value As String)
            If _CreditCard <> value Then
                _CreditCard = value
                RaisePropertyChanged("CreditCard")
            End If
        End Set
    End Property
    Private _BankInfo As String = ""
    Public Property BankInfo As String
        Get
            Return _BankInfo
        End Get
        Set(ByVal value As String)
            If _BankInfo <> value Then
                _BankInfo = value
                RaisePropertyChanged("BankInfo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Skipped by the text conversion in LoadNow and Save. It reads and writes the same file
    ''' through its own LoadNow and Save instead.
    ''' </summary>
    Private _FrequencyModels As New SimpleDataViewModels
    Public Property FrequencyModels As SimpleDataViewModels
        Get
            Return _FrequencyModels
        End Get
        Set(ByVal value As SimpleDataViewModels)
            If _FrequencyModels IsNot value Then
                _FrequencyModels = value
                RaisePropertyChanged("FrequencyModels")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each property's current value is turned into text first and passed to ReadSingleValue. Only
    ''' when that call returns True is the text converted back, using the current value as the type
    ''' template, and assigned. Keys missing from the file therefore keep the constructor defaults.
    ''' An exception ends the loop silently, so later properties keep their defaults, and
    ''' EndLoadSettings still closes the session. StartLoadSettings runs outside the Try, so its
    ''' errors reach the caller.
    ''' </summary>
    Public Sub LoadNow(ByVal fi As System.IO.FileInfo)
        Dim XmlBuilder As New clsXmlBuilder

        Me.fi = fi

        XmlBuilder.StartLoadSettings(fi.FullName)
        Try
            For Each pi As Reflection.PropertyInfo In Me.GetType.GetProperties()
                If pi.Name = "FrequencyModels" Then
                    FrequencyModels.LoadNow(fi)
                Else
                    Dim Value As Object = pi.GetValue(Me, Nothing)
                    Dim strValue As String = TB.Controls.WPF.modControls.TypeToString(Value)
                    If XmlBuilder.ReadSingleValue(fi.FullName, "Base", "User", pi.Name, strValue) Then
                        Value = TB.Controls.WPF.modControls.StringToType(strValue, Value)
                        pi.SetValue(Me, Value, Nothing)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        XmlBuilder.EndLoadSettings(fi.FullName)
    End Sub
    ''' <summary>
    ''' Refresh updates the cached state of the known file. A new item from Add has no file yet, so
    ''' its path is built from the current Id and names.
    ''' </summary>
    Public Sub Save()
        If fi IsNot Nothing Then fi.Refresh()
        If fi Is Nothing Then fi = GetFi()
        Save(fi)
    End Sub
    ''' <summary>
    ''' The target path is always rebuilt from the current Id, LastName and FirstName. If the known
    ''' file has a different name it is moved first, so that a renamed profile ends up in a single
    ''' file. An exception inside the property loop stops writing, leaving the remaining keys
    ''' unwritten, and EndSaveSettings still runs.
    ''' </summary>
    Public Sub Save(ByVal fi1 As System.IO.FileInfo)
        If fi1 Is Nothing Then fi1 = GetFi()
        Dim fi2 As IO.FileInfo = GetFi()
        If fi1.FullName <> fi2.FullName Then
            ' Renaming Ann Smith (Id 7) to Jones moves "00007 - Smith - Ann.ft3" to "00007 - Jones
            ' - Ann.ft3". MoveTo throws when the source is missing or the target already exists.
            ' It runs outside the Try, so that error reaches the caller of Save.
            fi1.MoveTo(fi2.FullName)
            fi2.Refresh()
        End If
        ' From here on fi names the new path, so the next Save starts from it.
        fi = fi2

        Dim XmlBuilder As New clsXmlBuilder

        XmlBuilder.StartSaveSettings(fi.FullName, True)
        Try
            For Each pi As Reflection.PropertyInfo In Me.GetType.GetProperties()
                If pi.Name = "FrequencyModels" Then
                    ' FrequencyModels writes into the same file and the same open builder session
                    ' as the plain properties.
                    FrequencyModels.Save(fi, XmlBuilder)
                Else
                    Dim Value As Object = pi.GetValue(Me, Nothing)
                    Dim strValue As String = TB.Controls.WPF.modControls.TypeToString(Value)
                    XmlBuilder.Modify(fi.FullName, "Base", "User", pi.Name, strValue)
                End If
            Next
        Catch ex As Exception
        End Try
        XmlBuilder.EndSaveSettings(fi.FullName)
    End Sub

    ''' <summary>
    ''' Id 7, "Smith", "Ann" gives "00007 - Smith - Ann.ft3" in the user database folder.
    ''' </summary>
    Private Function GetFi() As IO.FileInfo
        Dim diSaveDirectory As IO.DirectoryInfo = UserInfo2014ViewModelItems.GetDatabaseDirectory()
        Dim Filename As String = Id.ToString("00000") & " - " & LastName & " - " & FirstName
        ' TrimEnd gets the " - " separator, which ends the name when FirstName is empty: Id 7,
        ' "Smith", "" builds "00007 - Smith - ".
        Filename = TB.String.modString.TrimEnd(Filename, " - ", False)
        Filename = TB.String.modString.TrimToChars(Filename, TB.String.modString.TrimToCharsEnum.FileNameSimple)
        ' The path is the profile's identity on disk, so two profiles with the same Id and names
        ' resolve to the same file.
        Dim fiNewDatabaseUserFile As New IO.FileInfo(IO.Path.Combine(diSaveDirectory.FullName, Filename & ".ft3"))
        Return fiNewDatabaseUserFile
    End Function
End Class
