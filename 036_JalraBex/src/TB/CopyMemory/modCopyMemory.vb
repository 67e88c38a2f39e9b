Imports System.Runtime.InteropServices

Namespace TB.CopyMemory
Public Module modCopyMemory
    ''' <summary>
    ''' Wandelt einen Text in ein Exemplar einer Structure um with Hilfe von Runtime.InteropServices.Marshal
    ''' </summary>
    ''' <param name="InString">Input-Text</param>
    ''' <param name="InType">Typ der Structure</param>
    ''' <returns>Übersetzter Text als Struktur</returns>
    Private Function StringToStruct(ByVal InString As String, ByVal InType As System.Type) As Object
        Dim MyEncoder As System.Text.Encoding = System.Text.Encoding.Default
        Dim ByteString() As System.Byte = MyEncoder.GetBytes(InString)

        Return ByteToStruct(ByteString, InType)

    End Function
    ''' <summary>
    ''' Wandelt ein Exemplar einer Structure in einen Text um with Hilfe von Runtime.InteropServices.Marshal
    ''' </summary>
    ''' <param name="Struct">Struct</param>
    ''' <returns>Ausgabe-Text</returns>
    Private Function StructToString(ByVal Struct As Object) As String
        Dim ByteString() As System.Byte = StructToByte(Struct)
        Dim UniEncode As System.Text.Encoding = System.Text.Encoding.Default
        Dim OutString As String = UniEncode.GetString(ByteString)
        ' Padding and unused fixed-length fields marshal as NUL bytes; turning them into spaces
        ' keeps the text as long as Marshal.SizeOf(Struct).
        OutString = OutString.Replace(ControlChars.NullChar, " "c)

        Return OutString
    End Function

    ''' <summary>
    ''' Wandelt eine Structure in einen Byte-Arraya um with Hilfe von Runtime.InteropServices.Marshal
    ''' </summary>
    ''' <param name="Struct">Struct</param>
    ''' <returns>Byte-Array</returns>
    Private Function StructToByte(ByVal Struct As Object) As Byte()
        Dim iSize As Integer
        Dim intPtr As IntPtr
        Dim returnValue As Byte()

        iSize = Marshal.SizeOf(Struct)

        intPtr = Marshal.AllocHGlobal(iSize)
        ' The memory was just allocated, so there is no earlier structure there to release; that
        ' is why fDeleteOld is False.
        Marshal.StructureToPtr(Struct, intPtr, False)

        ReDim returnValue(iSize - 1)
        Marshal.Copy(intPtr, returnValue, 0, iSize)
        Marshal.FreeHGlobal(intPtr)

        Return returnValue
    End Function

    ''' <summary>
    ''' Wandelt einen Byte-Arraya in ein Struct um with Hilfe von Runtime.InteropServices.Marshal
    ''' </summary>
    ''' <param name="btData">Byte-Array (zu übersetzende Daten)</param>
    ''' <param name="StructureType">Typ der Structure (Type der Structure: GetType(MyStr))</param>
    ''' <param name="ibyteIndex">Byteposition, ab denen die Daten übersetzt werden sollen</param>
    ''' <returns>Übersetztes Struct</returns>
    Private Function ByteToStruct(ByVal btData() As Byte, ByVal StructureType As System.Type, Optional ByVal ibyteIndex As Integer = 0) As Object
        Dim ptrData As IntPtr
        Dim iSize As Integer
        Dim ret As Object

        iSize = Marshal.SizeOf(StructureType)

        ' Returns Nothing when the array is shorter than the structure instead of copying past its
        ' end.
        If iSize > btData.Length Then Return Nothing

        ptrData = Marshal.AllocHGlobal(iSize)
        Marshal.Copy(btData, ibyteIndex, ptrData, iSize)
        ret = Marshal.PtrToStructure(ptrData, StructureType)
        Marshal.FreeHGlobal(ptrData)

        Return ret
    End Function

End Module
End Namespace
