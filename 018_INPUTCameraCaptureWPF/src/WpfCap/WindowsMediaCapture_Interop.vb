Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace WpfCap

#Region "Interfaces "

#Region "DirectShow Interfaces"

    ''' <summary>
    ''' The ICreateDevEnum interface is implemented by the System Device Enumerator object, a singleton object supplied by DirectShow. To get this object, call CoCreateInstance for the CLSID CLSID_SystemDeviceEnum.
    ''' http://msdn.microsoft.com/en-us/library/windows/desktop/dd377510(v=vs.85).aspx 
    ''' </summary>
    ''' <remarks></remarks>
    <ComImport, Guid("29840822-5B84-11D0-BD3B-00A0C911CE86"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface ICreateDevEnum
        ''' <summary>
        ''' PreserveSig returns the HRESULT. When a category has no devices, DirectShow returns
        ''' S_FALSE and enumMoniker stays Nothing.
        ''' </summary>
        <PreserveSig>
        Function CreateClassEnumerator(<[In]()> ByRef type As Guid, <Out()> ByRef enumMoniker As IEnumMoniker, <[In]()> ByVal flags As Integer) As Integer
    End Interface

    ''' <summary>
    ''' The IEnumPins enumerator is provided by most DirectShow filters. Use it to query which pins are available on a filter.
    ''' http://msdn.microsoft.com/en-us/library/windows/desktop/dd390412(v=vs.85).aspx
    ''' </summary>
    <ComImport(), Guid("56A86892-0AD4-11CE-B03A-0020AF0BA770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IEnumPins
        ''' <summary>
        ''' SizeParamIndex 0 ties the pins array length to cPins. pinsFetched reports how many
        ''' entries were filled, and S_FALSE means fewer than requested.
        ''' </summary>
        <PreserveSig>
        Function [Next](<[In]()> ByVal cPins As Integer, <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0)> ByVal pins() As IPin, <Out()> ByRef pinsFetched As Integer) As Integer
        <PreserveSig>
        Function Skip(<[In]()> ByVal cPins As Integer) As Integer
        <PreserveSig>
        Function Reset() As Integer
        <PreserveSig>
        Function Clone(<Out()> ByRef enumPins As IEnumPins) As Integer
    End Interface
#End Region

#End Region
End Namespace
