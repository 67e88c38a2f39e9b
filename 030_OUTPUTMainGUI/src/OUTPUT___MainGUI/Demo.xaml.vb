' Demo window holding one clsMainGui instance that is created with the window. Its start button
' handler sets that instance's Connect property to True and then its Run property to True.
Imports System.Windows
Imports System.Windows.Controls


Namespace OUTPUT___MainGUI
Partial Public Class Demo
    Private mainWindow As New clsMainGui
    Public Sub New()


        InitializeComponent()

    End Sub

    Private Sub btnStartSingleMode_Click(sender As Object, e As RoutedEventArgs)
        mainWindow.Connect = True

        mainWindow.Run = True
    End Sub
End Class
End Namespace
