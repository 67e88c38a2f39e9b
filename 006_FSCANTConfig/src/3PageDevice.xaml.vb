' Lets the user pick a device model from a fixed list, then writes three flags into
' DeviceConnection.xml in a sibling folder of DocumentPath before moving to the next page. Each
' DeviceItem carries a group Key from 0 to 3, and that Key alone decides which flag is set. The
' chosen item is kept in the shared SelectedDevice. LanguageItem builds a language entry, with an
' optional flag image, from a .lan file for the language page. IsZeroConverter maps an Integer 0
' to Visible for bindings.
Imports System.Windows
Imports System.Windows.Media.Imaging

Class _3PageDevice
    Public Shared SelectedDevice As DeviceItem

    Private Sub _3PageDevice_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'CCfg
        Dim fiCfg = _1PageLanguage.SelectedLanguageItem.fi
        If fiCfg IsNot Nothing AndAlso fiCfg.Exists Then
            Dim str As String = My.Computer.FileSystem.ReadAllText(fiCfg.FullName, System.Text.Encoding.Unicode)
            Dim idx As Integer = 0
            ' idx starts at 0 so the search begins at the top of the file; the result of the
            ' extraction replaces the title text.
            Dim spec As String = TB.[String].modString.ExtractStringFromString(str, idx, "Setup:DeviceTitle;Select device;;", ";")
            txtDeviceTitle.Text = spec
        End If

        ' Several models share a Key, so what Button_Click writes depends only on the Key, never
        ' on the title; Key 0 models get a not-supported prompt there.
        Dim items As New List(Of DeviceItem)
        Dim newItem As DeviceItem

        newItem = New DeviceItem() With {.Title = "F-SCAN COMPACT", .Key = 1, .ImageSource = New BitmapImage(New Uri("/Images/devices/1-Compact.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "F-SCAN MIN DEVICE", .Key = 1, .ImageSource = New BitmapImage(New Uri("/Images/devices/1-MinDevice.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "F-SCAN 3", .Key = 2, .ImageSource = New BitmapImage(New Uri("/Images/devices/2-F-SCAN3.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "F-SCAN 4", .Key = 2, .ImageSource = New BitmapImage(New Uri("/Images/devices/2-F-SCAN4.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "F-SCAN MOBILE", .Key = 2, .ImageSource = New BitmapImage(New Uri("/Images/devices/2-Mobile.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "REMOTE 2", .Key = 2, .ImageSource = New BitmapImage(New Uri("/Images/devices/2-Remote2.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "F-SCAN TOUCH", .Key = 3, .ImageSource = New BitmapImage(New Uri("/Images/devices/3-F-SCAN TOUCH.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "F-SCAN REMOTE", .Key = 0, .ImageSource = New BitmapImage(New Uri("/Images/devices/0-Remote.jpg", UriKind.Relative))}
        items.Add(newItem)
        newItem = New DeviceItem() With {.Title = "F-SCAN 2", .Key = 0, .ImageSource = New BitmapImage(New Uri("/Images/devices/0-LorsaTro2.jpg", UriKind.Relative))}
        items.Add(newItem)

        cmb1.ItemsSource = items

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' SelectedIndex is -1 when nothing is chosen; after OK the page goes on with
        ' SelectedDevice set to Nothing and the XML left untouched.
        If cmb1.SelectedIndex < 0 Then
            If MessageBox.Show("Do you want to proceed without selecting any device? sure?", _
                               "WARNING, no device selected", MessageBoxButton.OKCancel) = MessageBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        'CCfg
        Dim di = New IO.DirectoryInfo(TB.SystemMain.modSystem.DocumentPath)
        ' Same sibling folder the language page searches, so both pages resolve the same location.
        di = New IO.DirectoryInfo(IO.Path.Combine(di.Parent.FullName, "F-SCANT3 Main"))
        Dim fi = New IO.FileInfo(IO.Path.Combine(di.FullName, "DeviceConnection.xml"))
        TB.FileSystem.modFileSystem.CreateDirectories(fi.Directory)
        Dim objXml As New clsXmlBuilder
        Dim selecteditem = CType(cmb1.SelectedItem, DeviceItem)
        ' SelectedDevice is stored before the Key check, so cancelling the not-supported prompt
        ' still leaves it set, although nothing is written and no navigation happens.
        SelectedDevice = selecteditem
        If selecteditem IsNot Nothing Then
            ' Keys 1 to 3 each set exactly one of the three properties to "1": Key 1 writes 0,1,0,
            ' Key 2 writes 1,0,0 and Key 3 writes 0,0,1 for Property10, Property11, Property12.
            Select Case selecteditem.Key
                Case 0
                    'not supported now
                    If MessageBox.Show("This device is NOT SUPPORTED. Proceed anyway?", "WARNING", MessageBoxButton.OKCancel) = MessageBoxResult.Cancel Then
                        Exit Sub
                    End If
                    ' Reached only after OK; all three flags are cleared, just as for an unknown
                    ' Key.
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property10", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property11", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property12", "0")
                Case 1
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property10", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property11", "1") 'compact
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property12", "0")
                Case 2
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property10", "1") 'mobile
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property11", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property12", "0")
                Case 3
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property10", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property11", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property12", "1") 'device touch
                ' Any Key outside 0 to 3 clears all three flags without a prompt.
                Case Else
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property10", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property11", "0")
                    objXml.Modify(fi.FullName, "SettingsManager", "Property", "Property12", "0")
            End Select
        End If

        MainWindow.NavigationService.Navigate(New Uri("4PageFcode.xaml", UriKind.Relative))
    End Sub

End Class

''' <summary>
''' Bindable entry for the device list; each setter raises PropertyChanged only when the value
''' actually changes, so assigning the same value again does not refresh bindings.
''' </summary>
Public Class DeviceItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Public fi As IO.FileInfo

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Compared by reference, so a new image object showing the same picture still counts as a
    ''' change.
    ''' </summary>
    Private _Imagesource As System.Windows.Media.ImageSource = Nothing 'get set
    Public Property ImageSource As System.Windows.Media.ImageSource
        Get
            Return _Imagesource
        End Get
        Set(value As System.Windows.Media.ImageSource)
            If _Imagesource IsNot value Then
                _Imagesource = value
                RaisePropertyChanged("ImageSource")
            End If
        End Set
    End Property


    Private _Title As String = "" 'get set
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            ' VB's string <> treats Nothing and "" as equal, so switching between them raises no
            ' event.
            If _Title <> value Then
                _Title = value
                RaisePropertyChanged("Title")
            End If
        End Set
    End Property

    Private _Key As Integer = 0 'get set
    Public Property Key As Integer
        Get
            Return _Key
        End Get
        Set(value As Integer)
            If _Key <> value Then
                _Key = value
                RaisePropertyChanged("Key")
            End If
        End Set
    End Property

End Class


''' <summary>
''' Bindable entry for the language list, filled by Setupfi; fi keeps the .lan file so later pages
''' can read it and write language.ini beside it.
''' </summary>
Public Class LanguageItem
    Implements System.ComponentModel.INotifyPropertyChanged

    Public fi As System.IO.FileInfo

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _TwoLetterKey As String = ""
    Public Property TwoLetterKey As String
        Get
            Return _TwoLetterKey
        End Get
        Set(value As String)
            If _TwoLetterKey <> value Then
                _TwoLetterKey = value
                RaisePropertyChanged("TwoLetterKey")
            End If
        End Set
    End Property

    Private _Imagesource As System.Windows.Media.ImageSource = Nothing
    Public Property ImageSource As System.Windows.Media.ImageSource
        Get
            Return _Imagesource
        End Get
        Set(value As System.Windows.Media.ImageSource)
            If _Imagesource IsNot value Then
                _Imagesource = value
                RaisePropertyChanged("ImageSource")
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

    Public Sub New()
    End Sub

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    Public Sub Setupfi(fi As System.IO.FileInfo)
        Me.fi = fi
        ' The key is the first two characters of the file name, so de-Deutsch.lan gives key de and
        ' title de-Deutsch. A name shorter than two characters throws here, outside the Try, and
        ' reaches the caller's Catch.
        Dim strTwo = fi.Name.Substring(0, 2)

        Title = IO.Path.GetFileNameWithoutExtension(fi.Name)
        TwoLetterKey = strTwo.ToLower
        ' Any failure while finding or loading the flag leaves ImageSource as Nothing, and the
        ' item stays usable.
        Try
            Dim picfi As System.IO.FileInfo = Nothing
            Dim di = New IO.DirectoryInfo(TB.SystemMain.modSystem.AppPath & "images\flags")
            If di.Exists Then
                ' The loop does not stop at a match, so when several png files start with the key,
                ' the last one enumerated wins. Matching ignores case because both the file name
                ' and the key are lowercase.
                For Each _fi In di.GetFiles("*.png")
                    If _fi.Name.ToLower.StartsWith(TwoLetterKey) Then
                        picfi = _fi
                    End If
                Next

            End If
            If picfi IsNot Nothing Then
                ImageSource = New BitmapImage(New Uri(picfi.FullName, UriKind.Absolute))
            End If
        Catch ex As Exception

        End Try


    End Sub
End Class

''' <summary>
''' Turns a boxed Integer 0 into Visible and everything else into Collapsed, including Nothing,
''' other numbers and non-Integer zeros such as a Long 0.
''' </summary>
Public Class IsZeroConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type,
                            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) _
                        As Object Implements System.Windows.Data.IValueConverter.Convert

        If (value IsNot Nothing AndAlso TypeOf value Is Integer AndAlso CInt(value) = 0) Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type,
                                ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) _
                            As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        ' Conversion is one-way only; a binding that writes back through this converter gets this
        ' exception.
        Throw New NotImplementedException

    End Function
End Class
