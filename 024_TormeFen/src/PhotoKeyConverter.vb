' Turns a bound value into a BitmapImage of a user's photo. A UserInfo2014ViewModelItem supplies
' the key from BitmapDataString1 and its Sex picks the fallback image; any other value is used as
' the key itself. The key names a .jpg under the document path's database\photos folder, a special
' system key returns the configuration icon, and a missing file falls back to a gendered default
' image.
Imports System.Globalization
Imports System.Windows.Media.Imaging

Public Class PhotoKeyConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim cObject As UserInfo2014ViewModelItem = Nothing
        Dim strKey As String = ""
        Dim bMale As Boolean = True
        If TypeOf value Is UserInfo2014ViewModelItem Then
            cObject = value
            strKey = cObject.BitmapDataString1
            ' Only Sex value 2 selects the female placeholder; any other value keeps the male
            ' default.
            If cObject.Sex = 2 Then
                bMale = False
            End If
        Else
            ' A plain value is assigned directly as the key, so binding the string "abc" looks for
            ' photos\abc.jpg.
            strKey = value
        End If

        Dim UserPhotoFile As New IO.FileInfo(TB.SystemMain.DocumentPath() & "database\photos\" & strKey & ".jpg")
        ' The system key is checked before the file's existence, so a photo file carrying that key
        ' is never shown.
        If strKey = "[#SYSTEM#]" Then ' Special Key für das System
            Return New BitmapImage(MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/Configuration.png"))
        Else
            Dim navUri As Uri
            Dim bmpImage As BitmapImage = Nothing
            If UserPhotoFile.Exists Then
                bmpImage = TB.Imaging.WPF.LoadImageWithoutLock(UserPhotoFile)
            Else
                If bMale Then
                    navUri = MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/User_Man.png")
                Else
                    navUri = MAINInterface.TB.Web.WPF.GetNavigationUri("/Images/User_Women.png")
                End If
                bmpImage = New BitmapImage(navUri)
            End If
            Return bmpImage
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
