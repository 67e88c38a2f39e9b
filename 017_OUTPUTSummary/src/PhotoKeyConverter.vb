' Resolves a photo key to a WPF BitmapImage. The key is the BitmapDataString1 of a
' UserInfo2014ViewModelItem, or else the value itself. [#SYSTEM#] maps to a configuration image,
' and an existing database\photos\<key>.jpg under DocumentPath is loaded with
' LoadImageWithoutLock. Otherwise a male or female default picture is picked by Sex. targetType is
' ignored and ConvertBack throws, so the conversion is one-way.
Imports System.Globalization
Imports System.Windows.Data

Public Class PhotoKeyConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim PhotoKey As String = ""
        Dim IsMan = True
        If TypeOf (value) Is TormeFen.UserInfo2014ViewModelItem Then
            Dim uvmi As TormeFen.UserInfo2014ViewModelItem = value
            PhotoKey = uvmi.BitmapDataString1
            ' Sex equal to 2 selects the female default picture; any other value, and non-user
            ' input, keeps the male default.
            If uvmi.Sex = 2 Then
                IsMan = False
            End If
        Else
            ' Any other input is used directly as the key, converted implicitly to String.
            PhotoKey = value
        End If

        Dim fi As New System.IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "database\photos\" & PhotoKey & ".jpg")

        ' This key is checked before any file lookup, so it needs no photo file.
        If PhotoKey = "[#SYSTEM#]" Then
            Return New System.Windows.Media.Imaging.BitmapImage(MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri("/Images/Configuration.png"))
        Else
            Dim u As Uri
            Dim bi As System.Windows.Media.Imaging.BitmapImage = Nothing
            If fi.Exists Then
                bi = TB.Imaging.WPF.modImaging.LoadImageWithoutLock(fi)
            Else
                If IsMan Then
                    u = MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri("/Images/User_Man.png")
                Else
                    u = MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri("/Images/User_Women.png")
                End If
                bi = New System.Windows.Media.Imaging.BitmapImage(u)
            End If
            Return bi
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
