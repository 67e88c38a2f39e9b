' Converts between marshaled structures, byte arrays and ASCII strings by copying through a
' temporary unmanaged buffer. The string functions wrap the byte functions: StringToStruct encodes
' and then calls ByteToStruct, and StructToString calls StructToByte and then decodes.
Imports System.Text
Imports System.Runtime.InteropServices

Namespace TB.CopyMemory
Public Module modCopyMemory

    Private Function StringToStruct(ByVal InString As String, ByVal InType As Type) As Object
        Dim enc As Encoding = New ASCIIEncoding()

        '//Change the string into an array of bytes
        Dim B() As Byte = enc.GetBytes(InString)

        ' If the string encodes to fewer bytes than the structure's marshaled size, the result is
        ' Nothing.
        Return ByteToStruct(B, InType, 0)
    End Function

    Private Function StructToString(ByVal Struct As Object) As String
        Dim B() As Byte = StructToByte(Struct)

        Dim enc As Encoding = New ASCIIEncoding()
        Dim S As String = enc.GetString(B)
        '//Put the white space back in
        S = S.Replace(Chr(0), " "c)

        Return S
    End Function

    Private Function StructToByte(ByVal Struct As Object) As Byte()
        Dim iLength As Integer = Marshal.SizeOf(Struct)
        Dim Ptr As IntPtr = Marshal.AllocHGlobal(iLength)

        ' False is passed because the buffer was just allocated, so there is no old content to
        ' release.
        Marshal.StructureToPtr(Struct, Ptr, False)

        Dim Bytes(0 To iLength - 1) As Byte

        Marshal.Copy(Ptr, Bytes, 0, iLength)
        Marshal.FreeHGlobal(Ptr)

        Return Bytes
    End Function

    Private Function ByteToStruct(ByVal btData() As Byte, ByVal StructureType As Type, Optional ByVal ibyteIndex As Integer = 0) As Object
        Dim iSize As Integer = Marshal.SizeOf(StructureType)

        ' A buffer that is too short gives Nothing instead of an exception; for example, an 8-byte
        ' structure from 6 bytes gives Nothing.
        If iSize > btData.Length Then Return Nothing

        Dim Ptr As IntPtr = Marshal.AllocHGlobal(iSize)
        ' Copies exactly iSize bytes, starting at ibyteIndex.
        Marshal.Copy(btData, ibyteIndex, Ptr, iSize)
        Dim amspmData = Marshal.PtrToStructure(Ptr, StructureType)
        Marshal.FreeHGlobal(Ptr)
        Return amspmData
    End Function

End Module
End Namespace
