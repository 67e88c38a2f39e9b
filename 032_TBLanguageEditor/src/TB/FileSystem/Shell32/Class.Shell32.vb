' Declares a dual, dispatchable COM interface imported by its GUID. Calls on it go through
' IDispatch by the dispatch ID on each member, so declaration order need not follow the IDs.
Imports System.Runtime.InteropServices

Namespace TB.FileSystem.Shell32

    <ComImport(), TypeLibType(TypeLibTypeFlags.FDual Or TypeLibTypeFlags.FDispatchable), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface ShellFolder

        <DispId(1610743809)>
        ReadOnly Property Dummi1 As Object

        <DispId(1610743810)>
        ReadOnly Property Dummi2 As Object

        ''' <summary>
        ''' Returns the same interface type, so a caller can step upward folder by folder.
        ''' </summary>
        <DispId(1610743811)>
        ReadOnly Property ParentFolder As ShellFolder

        ''' <summary>
        ''' Dispatch ID 0 makes Title the default member of the dispatch interface.
        ''' </summary>
        <DispId(0)>
        ReadOnly Property Title As String

        ''' <summary>
        ''' Arguments are typed Object so they travel as VARIANTs; vOptions may be left out and then
        ''' defaults to Nothing.
        ''' </summary>
        <DispId(1610743816)>
        Sub CopyHere(<[In]()> vItem As Object, <[In]()> Optional vOptions As Object = Nothing)

        <DispId(1610743817)>
        Function Dummi3(vItem As Object, iColumn As Integer) As String

        ''' <summary>
        ''' Unlike CopyHere, both arguments must be supplied here.
        ''' </summary>
        <DispId(1610743815)>
        Sub MoveHere(vItem As Object, vOptions As Object)

        <DispId(1610743814)>
        Sub Dummi4(bName As String, vOptions As Object)

        <DispId(1610743812)>
        Function Items() As Object

    End Interface

End Namespace
