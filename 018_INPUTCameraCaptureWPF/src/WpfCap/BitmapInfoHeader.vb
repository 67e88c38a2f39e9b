' Mirrors the Win32 BITMAPINFOHEADER layout field for field, packed to 2 bytes, so that it can be
' marshaled to or from unmanaged memory.
Imports System.Runtime.InteropServices

Namespace WpfCap
'' <summary>
'' BitmapInfoHeader Structure.
'' </summary>

    <StructLayout(LayoutKind.Sequential, Pack:=2), ComVisible(False)>
    Friend Structure BitmapInfoHeader
        ''' <summary>
        ''' Size holds the structure's byte size: nine Integers and two Shorts give 36 + 4 = 40.
        ''' </summary>
        Public Size As Integer
        Public Width As Integer
        Public Height As Integer
        Public Planes As Short
        Public BitCount As Short
        Public Compression As Integer
        Public ImageSize As Integer
        Public XPelsPerMeter As Integer
        Public YPelsPerMeter As Integer
        Public ColorsUsed As Integer
        Public ColorsImportant As Integer
    End Structure

End Namespace
