' Part of the Demo class that holds its shared state. This covers a start time, references to the
' plugin, the output object and the plugin's main form, two clsUnique instances and a dynamic
' button collection. A nested clsGUI describes one GUI: a name, a language code, a main object and
' a list of objects.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports MAINInterface.TB.Projects.PluginManager
Imports MAINInterface.TB.Projects.frmModule
Imports TB.DataBase
Imports TB.ErrorHandling
Imports TB.external
Imports TB.FileSystem
Imports TB.Language
Imports TB.SystemMain
Imports TB.dataView
Imports TB.Const
Imports VB = Microsoft.VisualBasic
Imports OUTPUT___MainGUI.Interfaces
Imports System.Windows.Threading

Namespace OUTPUT___MainGUI
Partial Public Class Demo
    Private cstartTime = Now()
    Private WithEvents cPlugin As clsPluginClass = Output.Plugin
    Public WithEvents cOutput As TB.TAP.Output.clsOutput = Output
    ''' <summary>
    ''' Set from cPlugin, so this must stay after cPlugin; field initialisers run in declaration
    ''' order.
    ''' </summary>
    Public WithEvents cMain As MAINInterface.TB.Projects.frmModule.frmModule = cPlugin.MainForm


    Private uniqueCR As New clsUnique
    Private uniqueDT As New clsUnique


    Private CButtons As New clsDynamicButtons


    Public Class clsGUI
        Property Name As String
        Property LanguageCode As String
        Property MainObject As DependencyObject
        Public ReadOnly Property Objects As New List(Of DependencyObject)
    End Class

End Class
End Namespace
