' Declares a late-bound COM interface to a shell folder object, whose members are invoked through
' IDispatch by their fixed dispatch IDs rather than by their order in the declaration.
Imports System.Runtime.InteropServices

Namespace TB.FileSystem.Shell32
    <ComImport()>
    <Guid("BBCBDE60-C3FF-11CE-8350-444553540000")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    <TypeLibType(TypeLibTypeFlags.FDispatchable Or TypeLibTypeFlags.FDual)>
    Public Interface ShellFolder
        <DispId(&H60020001)>
        ReadOnly Property Dummi1() As Object
        <DispId(&H60020002)>
        ReadOnly Property Dummi2() As Object
        <DispId(&H60020003)>
        ReadOnly Property ParentFolder() As ShellFolder
        ''' <summary>
        ''' Dispatch ID zero makes Title the default member of the dispatch interface.
        ''' </summary>
        <DispId(0)>
        ReadOnly Property Title() As String
        <DispId(&H60020008)>
        Sub CopyHere(<[In]()> vItem As Object, <[In]()> Optional vOptions As Object = Nothing)
        <DispId(&H60020009)>
        Function Dummi3(vItem As Object, iColumn As Integer) As String
        <DispId(&H60020007)>
        Sub MoveHere(vItem As Object, vOptions As Object)
        <DispId(&H60020006)>
        Sub Dummi4(bName As String, vOptions As Object)
        <DispId(&H60020004)>
        Function Items() As Object
    End Interface
End Namespace
