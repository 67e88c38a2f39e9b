' Declares a late-bound view of the Shell Folder object. Because it is IDispatch-only, each call
' is dispatched by the DispId on its member rather than by vtable slot, so the order of members
' here carries no meaning.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace TB.FileSystem.Shell32

#Region "(Interfaces)"

    ''' <summary>
    ''' Represent shell32 ShellFolder.
    ''' </summary>
    <Guid("BBCBDE60-C3FF-11CE-8350-444553540000"),
    ComImport(),
    TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable),
    InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface ShellFolder
        <DispId(1610743816)>
        Sub CopyHere(<[In]()> ByVal vItem As Object, <[In]()> Optional ByVal vOptions As Object = Nothing)
        <DispId(1610743817)>
        Function Dummi3(ByVal vItem As Object, ByVal iColumn As Integer) As String
        <DispId(1610743815)>
        Sub MoveHere(ByVal vItem As Object, ByVal vOptions As Object)
        <DispId(1610743814)>
        Sub Dummi4(ByVal bName As String, ByVal vOptions As Object)

        <DispId(1610743809)>
        ReadOnly Property Dummi1() As Object
        <DispId(1610743810)>
        ReadOnly Property Dummi2() As Object
        ''' <summary>
        ''' ParentFolder returns this same late-bound type, so callers can walk up folders without
        ''' switching to the dual Folder interface.
        ''' </summary>
        <DispId(1610743811)>
        ReadOnly Property ParentFolder() As ShellFolder
        <DispId(1610743812)>
        Function Items() As Object
        ''' <summary>
        ''' DispId 0 is the COM default member, so a late-bound read of the object's value yields
        ''' Title.
        ''' </summary>
        <DispId(0)>
        ReadOnly Property Title() As String
    End Interface

#End Region ' (Interfaces)

End Namespace
