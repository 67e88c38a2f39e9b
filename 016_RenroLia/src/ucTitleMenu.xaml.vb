' Shows the executing assembly's file version, last write time and file name on three lines when
' the title menu loads, and exposes an IsUninstall dependency property that defaults to False.
Imports System.IO
Imports System.Reflection
Imports System.Windows

Public Class ucTitleMenu

#Region "Properties and events"

    Public Shared ReadOnly IsUninstallProperty As DependencyProperty = DependencyProperty.Register("IsUninstall", GetType(Boolean), GetType(ucTitleMenu), New FrameworkPropertyMetadata(False))
    Public Property IsUninstall As Boolean
        Get
            Return GetValue(IsUninstallProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsUninstallProperty, value)
        End Set
    End Property

#End Region

#Region "UC init"

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try

            ' CodeBase is a file URI, and LocalPath turns it into a file-system path for FileInfo;
            ' any failure leaves txtVersion with only the lines set so far.
            Dim urlLocation As Uri = New Uri(Assembly.GetExecutingAssembly.CodeBase)
            Dim fiFileInfo As New FileInfo(urlLocation.LocalPath)
            txtVersion.Text = FileVersionInfo.GetVersionInfo(fiFileInfo.FullName).FileVersion
            txtVersion.Text += vbCrLf & fiFileInfo.LastWriteTime.ToString
            txtVersion.Text += vbCrLf & fiFileInfo.Name
        Catch ex As Exception

        End Try

    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

#End Region

End Class
