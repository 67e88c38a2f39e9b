' Declares managed views of the Windows Shell automation objects so .NET code can call them
' through COM: a folder, its item collection, a single item, and the verbs that can be invoked on
' an item. The runtime ties each interface to its COM counterpart by the Guid attribute and calls
' members by vtable position. Member order and signatures must therefore stay exactly as declared.
' Navigation runs from Folder to FolderItems to FolderItem to FolderItemVerbs to FolderItemVerb,
' and several members return the minimal IDispatch declared here instead of a typed interface.
Imports System.Runtime.InteropServices

Namespace TB.FileSystem.Shell32
    ''' <summary>
    ''' This interface is declared IUnknown-based rather than dual, so its four methods occupy the
    ''' vtable slots directly after IUnknown's, in this order.
    ''' </summary>
    <Guid("00020400-0000-0000-c000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IDispatch
        ''' <summary>
        ''' PreserveSig hands back the HRESULT as the Integer result instead of turning a failure
        ''' code into an exception. GetTypeInfo below has no PreserveSig, so its failure is thrown.
        ''' </summary>
        <PreserveSig()> _
        Function GetTypeInfoCount(<Out()> ByRef pctinfo As Integer) As Integer
        Function GetTypeInfo(
            <MarshalAs(UnmanagedType.U4)> ByVal iTInfo As Integer,
            <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer
        ) As System.Runtime.InteropServices.ComTypes.ITypeInfo

        <PreserveSig()> _
        Function GetIDsOfNames(
            ByRef riid As Guid,
            ByVal rgsNames() As String,
            <MarshalAs(UnmanagedType.U4)> ByVal cNames As Integer,
            <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer,
            ByVal rgDispId() As Integer
        ) As Integer

        <PreserveSig()> _
        Function Invoke(
            ByVal dispIdMember As Integer,
            ByRef riid As Guid,
            <MarshalAs(UnmanagedType.U4)> ByVal lcid As Integer,
            <MarshalAs(UnmanagedType.U4)> ByVal dwFlags As Integer,
            ByRef pDispParams As System.Runtime.InteropServices.ComTypes.DISPPARAMS,
            <Out()> ByVal pVarResult() As Object,
            ByRef pExcepInfo As System.Runtime.InteropServices.ComTypes.EXCEPINFO,
            <Out()> ByVal pArgErr() As IntPtr
        ) As Integer
    End Interface


    ''' <summary>
    ''' Dual interface: members are called through their vtable slots. Inserting, removing or
    ''' reordering a member shifts every later slot and calls the wrong COM method.
    ''' </summary>
    <ComImport(), Guid("BBCBDE60-C3FF-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface Folder
        ReadOnly Property Title() As String
        ''' <summary>
        ''' Application and Parent come back as the bare IDispatch declared above, not as typed
        ''' shell interfaces.
        ''' </summary>
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property ParentFolder() As Folder
        Function Items() As FolderItems
        Function ParseName(ByVal bName As String) As FolderItem
        Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing)
        Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String
    End Interface

    <ComImport(), Guid("744129E0-CBE5-11CE-8350-444553540000"), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface FolderItems
        ReadOnly Property Count() As Integer
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        Function Item(ByVal index As Object) As FolderItem
        ''' <summary>
        ''' DispId -4 is the standard COM dispatch id for a collection's enumerator, returned here
        ''' as IEnumVARIANT. The Restricted and Hidden flags keep it out of normal member listings.
        ''' </summary>
        <DispId(-4), TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> _
        Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface

    <ComImport(), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("FAC32C80-CBE4-11CE-8350-444553540000")>
    Public Interface FolderItem
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        Property Name() As String
        ReadOnly Property Path() As String
        ReadOnly Property GetLink() As IDispatch
        ReadOnly Property GetFolder() As IDispatch
        ReadOnly Property IsLink() As Boolean
        ReadOnly Property IsFolder() As Boolean
        ReadOnly Property IsFileSystem() As Boolean
        ReadOnly Property IsBrowsable() As Boolean
        Property ModifyDate() As Date
        ReadOnly Property Size() As Integer
        ReadOnly Property Type() As String
        Function Verbs() As FolderItemVerbs
        Sub InvokeVerb(ByVal vVerb As Object)
    End Interface

    <ComImport(), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("1F8352C0-50B0-11CF-960C-0080C7F4EE85")>
    Public Interface FolderItemVerbs
        ReadOnly Property Count() As Integer
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        Function Item(ByVal index As Object) As FolderItemVerb
        <DispId(-4), TypeLibFunc(TypeLibFuncFlags.FRestricted Or TypeLibFuncFlags.FHidden)> _
        Function _NewEnum() As System.Runtime.InteropServices.ComTypes.IEnumVARIANT
    End Interface


    <ComImport(), TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("08EC3E00-50B0-11CF-960C-0080C7F4EE85")>
    Public Interface FolderItemVerb
        ReadOnly Property Application() As IDispatch
        ReadOnly Property Parent() As IDispatch
        ReadOnly Property Name() As String
        Sub DoIt()
    End Interface
End Namespace
