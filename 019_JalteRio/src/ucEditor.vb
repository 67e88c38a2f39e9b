' Declares the controls, editor state and outgoing events of a Windows Forms user control that
' holds paint plugins and the property connections between them. This part contains only
' declarations: menu items, timers, labels and dialogs are wired as WithEvents fields, so handler
' methods elsewhere in the partial class can bind to them with Handles clauses. Plain fields keep
' selection indices, mouse positions, grid size, fonts, brushes and display flags across those
' handlers. Public events let the hosting form react to errors, messages, loading, selection and
' connection changes.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports MAINInterface
Imports MAINInterface.TB
Imports System.Threading
Imports JalteRio.Editor
Imports JalteRio.TB.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ucEditor
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Friend scope lets other code in the same assembly reach these items, and WithEvents makes
    ''' any Handles clause follow the item assigned to the field.
    ''' </summary>
    Friend WithEvents ClearAllPluginsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAsDefaultToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadDefaultToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SnapToGridToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ResnapToGridToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EnabledToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CleanUnusedOrBadConnectionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' These are Windows Forms timers, so their Tick events run on the UI thread and handlers may
    ''' touch controls without marshalling.
    ''' </summary>
    Friend WithEvents TimerStartFocus As System.Windows.Forms.Timer
    Friend WithEvents lblLocked As System.Windows.Forms.Label
    Friend WithEvents TimerMouseMove As System.Windows.Forms.Timer
    Friend WithEvents CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblPicFocus As System.Windows.Forms.Label
    Friend WithEvents TimerPicFocus As System.Windows.Forms.Timer
    Friend WithEvents LoadPropertyValuesFromToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileDialog2 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveSettingAndPropertyValuesAsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DublicateCurrentSelectedPluginToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents INPUTToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DSPToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OUTPUTToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ErrorToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UnknownPluginToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RecentToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ResetZoomToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToClipboardToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteApplyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveAsBitmapToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' A public field rather than a property, so setting it raises no notification and runs no code
    ''' at the moment of assignment.
    ''' </summary>
    Public AutoRefreshView As Boolean
    Private _LPaintPlugins As List(Of clsPaintPlugin)
    Private _CurrentMousePos As Drawing.Point
    Private _OldMousePos As Drawing.Point
    Private _OldMouseButton As Windows.Forms.MouseButtons
    Private _ObjectMovingPaintProp As clsPaintPlugin
    ''' <summary>
    ''' Integer fields start at 0, which is also a valid first list index, so 0 alone does not mark
    ''' an empty selection.
    ''' </summary>
    Private _ObjectMovingIndex As Integer
    Private _LastSelectedPluginIndex As Integer
    Private _LastSelectedConnectionIndex As Integer
    Private _ObjectsCountHoricontalVertical As Integer
    ''' <summary>
    ''' SizeF allows fractional grid spacing in each direction.
    ''' </summary>
    Private _Grid As SizeF
    Private _CurrentConnection As PropertyConnection
    Private _cArrow As clsArrow
    <ThreadStatic()> Private _LConnections As List(Of PropertyConnection)
    Private _SelectedPublicPropertyIndexWithoutFilter As Integer
    Private _cXml As clsXmlBuilder
    ''' <summary>
    ''' Font and SolidBrush instances hold GDI+ resources until disposed.
    ''' </summary>
    Private _Fnt As Font
    Private _FntSmall As Font
    Private _LBaseProperties As List(Of String)
    Private _strMainConnector As String
    Private _MainConnector As MAINInterface.TB.Projects.PluginManager.IBase
    Private _OperatingPluginCount As Integer
    Private _SnapToGridActive As Boolean
    Private _ZoomDoubleClickDate As DateTime
    Private fMessageBox As frmMessageBox
    Private _SeeErrorAgain As Boolean
    ''' <summary>
    ''' Assigning a new form instance to this WithEvents field moves any Handles bindings to that
    ''' instance and drops those on the old one.
    ''' </summary>
    Private WithEvents fConnections As frmConnections
    Private cPluginFinder As clsPluginFinder
    Private cFindConnection As clsFindConnection
    Private _MeasurePropertyProcessingTime As Boolean
    Private ListIsUpdating As Boolean
    ''' <summary>
    ''' Typed as Object, so any reference type can be stored here, and until assignment it is
    ''' Nothing.
    ''' </summary>
    Private ListSyncer As Object
    Private _UseThreading As Boolean
    Private _MeasureConnectionHandlingIndex As Integer
    ''' <summary>
    ''' FileInfo entries describe paths only, so a listed file may no longer exist when it is read.
    ''' </summary>
    Private LRecent As List(Of System.IO.FileInfo)
    Private PropBrush1 As SolidBrush
    Private PropBrush2 As SolidBrush
    Private cPropCache As clsPropCache
    Private _DrawPropertyNames As Boolean
    Private _DrawLines As Boolean
    Private _DrawValues As Boolean


    ''' <summary>
    ''' These events use delegate types from the imported namespaces, and RaiseEvent on any of them
    ''' does nothing when no handler is attached.
    ''' </summary>
    Public Event OnError As OnErrorEventHandler
    Public Event ReceivingMessage As ReceivingMessageEventHandler
    Public Event ConnectionChanged As ConnectionChangedEventHandler
    Public Event PaintPropertyLoaded As PaintPropertyLoadedEventHandler
    Public Event PaintPropertySelected As PaintPropertySelectedEventHandler
    Public Event AvailablePluginLoaded As AvailablePluginLoadedEventHandler
    Public Event AvailablePluginsLoaded As AvailablePluginsLoadedEventHandler
    Public Event OperatingPluginLoading As OperatingPluginLoadingEventHandler
    Public Event OperatingPluginLoaded As OperatingPluginLoadedEventHandler
    Public Event SelectedPublicPropertyChanged As SelectedPublicPropertyChangedEventHandler
    Public Event SelectedConnectionChanged As SelectedConnectionChangedEventHandler
    ''' <summary>With UseMonitorProperty: every value a connection writes (from node, to node, value).</summary>
    Public Event onMonitorValue(ByVal sender As Object, ByVal FromGuid As String, ByVal FromProperty As String, ByVal FromShowTitle As String, ByVal FromTitle As String, ByVal ToGuid As String, ByVal ToProperty As String, ByVal ToShowTitle As String, ByVal ToTitle As String, ByVal Value As Object)


    Private _ExtendedViewMode As Boolean
    Private _ShowGuiObjects As Boolean
    Private _ShowImages As Boolean

    Private _Quality As QualityStyle

    Private _SelectedPaintPluginIndex As Integer
    ''' <summary>
    ''' Public and Nothing until assigned, so readers must allow for no file having been loaded.
    ''' </summary>
    Public LastLoadedFile As System.IO.FileInfo
    Private _PauseStart As DateTime
    Private _Pause As Boolean
    ''' <summary>
    ''' Without WithEvents this dialog's events cannot be bound by Handles clauses, only by
    ''' AddHandler.
    ''' </summary>
    Private dlgbmSave As SaveFileDialog
End Class
