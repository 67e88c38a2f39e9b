' When Bind is clicked, loads List.xml, resolved against the current directory, and sets it as the
' grid's data context.
Imports System.Windows
Imports System.Xml.Linq

Public Class DotNet_Framework

    Dim strXMLFileName As String
    Dim TrackList As XElement


    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

    End Sub


    Private Sub btnBind_Click(sender As Object, e As RoutedEventArgs) Handles btnBind.Click
        TrackList = XElement.Load("List.xml")
        dgv.DataContext = TrackList
    End Sub
End Class
