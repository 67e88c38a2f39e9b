' Declares the COM IDispatch interface for late-bound calls and type information. It is laid out
' as an IUnknown-based interface, so its four methods must stay in this order to match their
' vtable slots.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace TB.FileSystem.Shell32
	<Guid("00020400-0000-0000-c000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
	Public Interface IDispatch
		''' <summary>
		''' PreserveSig hands back the HRESULT as an Integer instead of throwing. GetTypeInfo lacks
		''' it, so a failure there raises an exception.
		''' </summary>
		<PreserveSig()>
		Function GetTypeInfoCount(<Out()> ByRef pctinfo As Integer) As Integer
		Function GetTypeInfo(<MarshalAs(UnmanagedType.U4)> iTInfo As Integer, <MarshalAs(UnmanagedType.U4)> lcid As Integer) As ITypeInfo

		<PreserveSig()>
		Function GetIDsOfNames(ByRef riid As Guid, rgsNames As String(), <MarshalAs(UnmanagedType.U4)> cNames As Integer, <MarshalAs(UnmanagedType.U4)> lcid As Integer, rgDispId As Integer()) As Integer

		<PreserveSig()>
		Function Invoke(dispIdMember As Integer,
				ByRef riid As Guid, <MarshalAs(UnmanagedType.U4)> lcid As Integer,
				<MarshalAs(UnmanagedType.U4)> dwFlags As Integer,
				ByRef pDispParams As ComTypes.DISPPARAMS, <Out()> pVarResult As Object(),
				ByRef pExcepInfo As ComTypes.EXCEPINFO, <Out()> pArgErr As IntPtr()) As Integer
	End Interface
End Namespace
