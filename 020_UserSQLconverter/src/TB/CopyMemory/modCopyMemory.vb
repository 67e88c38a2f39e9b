' Converts between structures and raw bytes or ASCII text by marshaling through a temporary block
' of unmanaged memory. The string helpers add ASCII encoding on top of StructToByte and
' ByteToStruct, which each allocate exactly Marshal.SizeOf bytes, copy, and free the block.
Imports System.Runtime.InteropServices
Imports System.Text


Namespace TB.CopyMemory
Public Module modCopyMemory


    Private Function StringToStruct(ByVal InString As String, ByVal InType As Type) As Object
        Dim myByteArray() As Byte, myEncode As ASCIIEncoding = New ASCIIEncoding
        myByteArray = myEncode.GetBytes(InString)
        Return (ByteToStruct(myByteArray, InType))
    End Function


    Private Function StructToString(ByVal Struct As Object) As String
        Dim myByteArray() As Byte, myAsciiString As String, myEncode As ASCIIEncoding = New ASCIIEncoding
        myByteArray = StructToByte(Struct)
        myAsciiString = myEncode.GetString(myByteArray)
        ' NUL padding bytes become spaces, so the text displays cleanly but cannot be turned back
        ' into the same bytes.
        myAsciiString = myAsciiString.Replace(Chr(0), " "c)
        Return myAsciiString
    End Function


    Private Function StructToByte(ByVal Struct As Object) As Byte()
        Dim iLength As Integer, ptr As IntPtr
        Dim myByteArray() As Byte
        iLength = Marshal.SizeOf(Struct)
        ptr = Marshal.AllocHGlobal(iLength)
        ' False because the freshly allocated block holds no earlier structure that would need
        ' freeing first.
        Marshal.StructureToPtr(Struct, ptr, False)
        ReDim myByteArray(iLength - 1)
        Marshal.Copy(ptr, myByteArray, 0, iLength)
        Marshal.FreeHGlobal(ptr)
        Return myByteArray
    End Function


    Private Function ByteToStruct(ByVal btData() As Byte, ByVal StructureType As Type, Optional ByVal ibyteIndex As Integer = 0) As Object
        Dim iLength As Integer, ptr As IntPtr, Struct As Object
        iLength = Marshal.SizeOf(StructureType)
        ' Input shorter than the structure returns Nothing, e.g. an 8-byte array for a 12-byte
        ' type.
        If iLength > btData.Length Then Return Nothing
        ptr = Marshal.AllocHGlobal(iLength)
        Marshal.Copy(btData, ibyteIndex, ptr, iLength)
        Struct = Marshal.PtrToStructure(ptr, StructureType)
        Marshal.FreeHGlobal(ptr)
        Return Struct
    End Function


End Module
End Namespace
