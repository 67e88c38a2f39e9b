' RunningProcesses only initializes its designer-built components when it is constructed.
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Xml.XPath


Public Class RunningProcesses

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
