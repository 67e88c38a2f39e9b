' Sets up the main window by loading its XAML-defined components.
Imports User_SQL_converter.TB.Imaging.WPF
Imports User_SQL_converter.TB.Web.WPF
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Xaml
Imports System.Windows.Markup
Imports System.Windows
Imports Windows.Data

Partial Public Class MainWindow

#Region "Opravitelné"

#End Region

#Region "Inicializačné premenné"


#End Region

#Region "GUI"
    Public Sub New()

        InitializeComponent()
        ' Setting DataContext to the window itself lets bindings in its XAML resolve against the
        ' window's own properties.
        DataContext = Me

    End Sub

#End Region

#Region "Delegates"

#End Region



End Class
