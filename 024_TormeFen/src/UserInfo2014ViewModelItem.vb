' Holds one user's record as bindable properties and stores it in a per-user settings file inside
' a database directory. LoadNow and Save walk the public properties by reflection and read or
' write each one under the "Base"/"User" keys, so any public property added here is loaded and
' stored too. The frequency set list is the exception: it is loaded lazily from the same file the
' first time it is read, and it is written through its own Save call. The file name is built from
' Id, LastName and FirstName, so a save after any of these changes moves the record to a new path.
' The fi field links the two sides: LoadNow or Save must set it before the lazy load can find
' anything.
Imports System.ComponentModel
Imports TB.ComponentModel
Imports System.IO
Imports FrequencyInterfaceLibrary
Imports TB_Language_Editor
Imports System.Drawing.Printing
Imports System.Printing

''' <summary>
''' Each property setter raises PropertyChanged only when the value really changes, so bindings are
''' not refreshed by assignments that leave the value as it was.
''' </summary>
Public Class UserInfo2014ViewModelItem
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Current backing file of this record. It is Nothing until LoadNow or Save sets it, and the
    ''' FrequencyModels getter loads nothing while it is Nothing.
    ''' </summary>
    Public fi As FileInfo
    ''' <summary>
    ''' Reports a property by its name string, so each call must match the property name exactly or
    ''' bindings will not see the change.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    ''' <summary>
    ''' An auto-property with no change notification, but it is still public, so the reflection
    ''' loops in LoadNow and Save load and store it like the others.
    ''' </summary>
    Public Property LastSelectedApplicationIndex As Integer
    ''' <summary>
    ''' -1 marks a record without an assigned Id. GetFi formats it as "-00001", so a new record
    ''' should get its real Id before its first save.
    ''' </summary>
    Private _Id As Integer = -1
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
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
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing to a
            ' property that holds "" raises no notification and keeps the old value.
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
        Set(value As String)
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
        Set(value As String)
            If _LastName <> value Then
                _LastName = value
                RaisePropertyChanged("LastName")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Uses the full name whenever a first name exists and falls back to the nickname only when
    ''' FirstName is empty or Nothing.
    ''' </summary>
    Public Function GetName() As String
        Dim out As String = ""
        If Not String.IsNullOrEmpty(FirstName) Then
            ' No trim is done, so FirstName "Ann" with LastName "" gives "Ann " with a trailing
            ' space.
            out = FirstName + " " + LastName
        Else
            out = Nickname
        End If
        Return out
    End Function

    Private _Company As String = ""
    Public Property Company As String
        Get
            Return _Company
        End Get
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
            If _Email <> value Then
                _Email = value
                RaisePropertyChanged("Email")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both date defaults are taken when the object is created. Save does not update DateModified,
    ''' so callers must set it themselves if they need it current.
    ''' </summary>
    Private _DateCreated As Date = Date.Now
    Public Property DateCreated As Date
        Get
            Return _DateCreated
        End Get
        Set(value As Date)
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
        Set(value As Integer)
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
        Set(value As Boolean)
            If _Active <> value Then
                _Active = value
                RaisePropertyChanged("Active")
            End If
        End Set
    End Property

    Private _ActiveAdmin As Boolean = True
    Public Property ActiveAdmin As Boolean
        Get
            Return _ActiveAdmin
        End Get
        Set(value As Boolean)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As Date)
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
        Set(value As Integer)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
            If _State <> value Then
                _State = value
                RaisePropertyChanged("State")
            End If
        End Set
    End Property

    ''' <summary>
    ''' -1.0 is the value a coordinate keeps when none was ever set or loaded.
    ''' </summary>
    Private _GeoLatitude As Double = -1.0#
    Public Property GeoLatitude As Double
        Get
            Return _GeoLatitude
        End Get
        Set(value As Double)
            If _GeoLatitude <> value Then
                _GeoLatitude = value
                RaisePropertyChanged("GeoLatitude")
            End If
        End Set
    End Property

    Private _GeoLongitude As Double = -1.0#
    Public Property GeoLongitude As Double
        Get
            Return _GeoLongitude
        End Get
        Set(value As Double)
            If _GeoLongitude <> value Then
                _GeoLongitude = value
                RaisePropertyChanged("GeoLongitude")
            End If
        End Set
    End Property

    Private _GeoAltitude As Double = -1.0#
    Public Property GeoAltitude As Double
        Get
            Return _GeoAltitude
        End Get
        Set(value As Double)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
            If _Title <> value Then
                _Title = value
                RaisePropertyChanged("Title")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date.MinValue is the value a birthday keeps when none was ever set or loaded.
    ''' </summary>
    Private _Birthday As Date = Date.MinValue
    Public Property Birthday As Date
        Get
            Return _Birthday
        End Get
        Set(value As Date)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
            If _UserNote <> value Then
                _UserNote = value
                RaisePropertyChanged("UserNote")
            End If
        End Set
    End Property

    Private _BitmapDataString1 As String = ""
    Public Property BitmapDataString1 As String
        Get
            Return _BitmapDataString1
        End Get
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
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
        Set(value As String)
            If _BankInfo <> value Then
                _BankInfo = value
                RaisePropertyChanged("BankInfo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored like any other property, but Save recalculates it from the list before writing, and
    ''' the FrequencyModels setter resets it, so a loaded value is overwritten as soon as either
    ''' runs.
    ''' </summary>
    Private _FrequencyCount As Integer = 0
    Public Property FrequencyCount As Integer
        Get
            Return _FrequencyCount
        End Get
        Set(value As Integer)
            If _FrequencyCount <> value Then
                _FrequencyCount = value
                RaisePropertyChanged("FrequencyCount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set once the lazy load has been tried, so the file is read at most once per object. Nothing
    ''' resets it.
    ''' </summary>
    Dim _FrequencyModelsLoaded As Boolean = False
    ''' <summary>
    ''' Public field. Reading it directly skips the lazy load, which is why Save reads the property
    ''' first and uses the field after that.
    ''' </summary>
    Public _FrequencyModels As New SimpleDataViewModels
    Public Property FrequencyModels As SimpleDataViewModels
        Get
            ' Loads only when fi is known. The flag is set before LoadNow so a failing or
            ' re-entrant load is not repeated on each access.
            If Not _FrequencyModelsLoaded AndAlso _FrequencyModels IsNot Nothing AndAlso fi IsNot Nothing Then
                _FrequencyModelsLoaded = True
                _FrequencyModels.LoadNow(fi)
            End If
            Return _FrequencyModels
        End Get
        Set(value As SimpleDataViewModels)
            ' Compares by reference. Assigning a new list before the first read does not stop the
            ' lazy load: it then fills the new list from fi.
            If Not _FrequencyModels Is value Then
                _FrequencyModels = value
                ' Keeps FrequencyCount consistent with the list: a missing list or missing Items
                ' counts as 0.
                If _FrequencyModels IsNot Nothing AndAlso _FrequencyModels.Items IsNot Nothing Then
                    FrequencyCount = _FrequencyModels.Items.Count
                Else
                    FrequencyCount = 0
                End If

                RaisePropertyChanged("FrequencyModels")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads every stored property value from the given file into this object, and each setter
    ''' raises its own change event.
    ''' </summary>
    Public Sub LoadNow(fi As FileInfo)
        Dim sv As New clsXmlBuilder
        ' Set first so that a later read of FrequencyModels loads from this same file.
        Me.fi = fi
        sv.StartLoadSettings(fi.FullName)
        Try
            ' Each property's current value is turned into a string and passed as the fallback.
            ' When ReadSingleValue succeeds, the string it returns is converted back using the
            ' current value as the type template. Any exception ends the loop early and keeps the
            ' properties already set, but EndLoadSettings still runs.
            For Each pi As Reflection.PropertyInfo In Me.GetType().GetProperties
                ' Skipped because reading this property would start the lazy load. The list is
                ' loaded from the file by its own LoadNow.
                If pi.Name = "FrequencyModels" Then Continue For
                Dim o As Object = pi.GetValue(Me, Nothing)
                Dim s As String = TB.Controls.WPF.modControls.TypeToString(o)
                If sv.ReadSingleValue(fi.FullName, "Base", "User", pi.Name, s) Then
                    o = TB.Controls.WPF.modControls.StringToType(s, o)
                    pi.SetValue(Me, o, Nothing)
                End If
            Next
        Catch ex As Exception
        End Try
        ' Always paired with StartLoadSettings above, because the Try block swallows every error.
        sv.EndLoadSettings(fi.FullName)
    End Sub


    ''' <summary>
    ''' Saves to the path built from the current Id and names. When that path differs from the old
    ''' file, the old file is deleted and the record is written fresh instead of being moved.
    ''' </summary>
    Public Sub Save()
        If fi IsNot Nothing Then
            ' Refreshed so that Exists below reflects the disk now and not what was cached when fi
            ' was created.
            fi.Refresh()
        End If
        ' The frequency sets are read from the current file before it is removed or moved below.
        Dim LoadedSets As SimpleDataViewModels = FrequencyModels
        ' Example: Id 42, LastName "Smith", FirstName "Ann" gives "00042 - Smith - Ann.ft3";
        ' renaming the user gives a different c.
        Dim c As FileInfo = GetFi()
        ' A record that was never loaded or saved has no old file, so it simply takes the target
        ' path.
        If fi Is Nothing Then
            fi = c
        End If
        If fi.FullName <> c.FullName Then
            If fi.Exists Then
                Try
                    ' Tries the recycle bin first. If that throws, it falls back to a permanent
                    ' delete, and a failure there is ignored too, so the save goes on even if the
                    ' old file remains.
                    My.Computer.FileSystem.DeleteFile(fi.FullName,
                                                      Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                                                      Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                Catch ex As Exception
                    Try
                        fi.Delete()
                    Catch ex2 As Exception

                    End Try
                End Try
            End If
            ' Points fi at the target path, so Save(fi) below sees matching paths and does not try
            ' to move the deleted file.
            fi = c
            fi.Refresh()
        End If
        Save(fi)
    End Sub
    ''' <summary>
    ''' Brings the given file to the path GetFi expects, then rewrites it with every property and
    ''' the frequency sets. Nothing falls back to the expected path.
    ''' </summary>
    Public Sub Save(fi1 As FileInfo)

        If fi1 Is Nothing Then
            fi1 = GetFi()
        End If
        Dim fi2 As FileInfo = GetFi()
        ' When the paths differ the file is moved, so this overload keeps the old contents and
        ' does not delete them as Save() does.
        If fi1.FullName <> fi2.FullName Then
            fi1.MoveTo(fi2.FullName)
            fi2.Refresh()
        End If
        ' fi must point at the new path before the Using line, because the FrequencyModels getter
        ' loads from fi; it is read here, before the XmlFactory moves the file aside.
        fi = fi2
        Dim LoadedSets As SimpleDataViewModels = FrequencyModels
        Using sv As New XmlFactory(fi, True)
            ' Recalculated before the property loop so the stored FrequencyCount matches the list
            ' written in the same pass.
            If _FrequencyModels IsNot Nothing AndAlso _FrequencyModels.Items IsNot Nothing Then
                FrequencyCount = _FrequencyModels.Items.Count

            Else
                FrequencyCount = 0
            End If
            Try

                ' Each value goes through the same TypeToString conversion LoadNow reverses, under
                ' the same "Base"/"User" keys. An exception ends the loop early, and the Using
                ' block still disposes sv.
                For Each pi As Reflection.PropertyInfo In Me.GetType().GetProperties
                    ' The list was loaded from fi before the Using line.
                    If pi.Name = "FrequencyModels" Then
                        ' Written through the list's own Save into the same file and writer, not
                        ' stored as a single string value.
                        FrequencyModels.Save(fi, sv)
                        Continue For
                    End If
                    Dim o As Object = pi.GetValue(Me, Nothing)
                    Dim s As String = TB.Controls.WPF.modControls.TypeToString(o)
                    sv.Modify("Base", "User", pi.Name, s)
                Next
            Catch ex As Exception

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Builds the record path from Id, LastName and FirstName, so it changes whenever any of them
    ''' changes.
    ''' </summary>
    Private Function GetFi() As FileInfo
        Dim dir As DirectoryInfo = UserInfo2014ViewModelItems.GetDatabaseDirectory()
        ' Pads to five digits: Id 7 gives "00007". Larger Ids keep all their digits.
        Dim idText As String = Me.Id.ToString("00000")
        ' An empty FirstName leaves a trailing " - ", for example "00007 - Smith - ". The next
        ' line removes it.
        Dim f As String = idText + " - " + LastName + " - " + FirstName
        f = MAINInterface.TB.String.modString.TrimEnd(f, " - ", False)
        ' Filters the name with the FileNameSimple mode so it can be used as a file name.
        f = MAINInterface.TB.String.modString.TrimToChars(f, MAINInterface.TB.String.modString.TrimToCharsEnum.FileNameSimple)
        ' The ".ft3" extension is added after the name has been filtered.
        Dim o As New FileInfo(Path.Combine(dir.FullName, f + ".ft3"))
        Return o
    End Function
End Class
