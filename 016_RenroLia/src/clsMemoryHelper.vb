' Takes a snapshot of system memory figures from the Win32 GlobalMemoryStatusEx call and exposes
' its fields as shared read-only properties. The shared constructor fills the snapshot on first
' use. After that, every property returns the same snapshot until Refresh is called again.
Imports System.Runtime.InteropServices
Public Class clsMemoryHelper

#Region " Structs and Imports "
    ''' <summary>
    ''' Field order and sizes mirror the native MEMORYSTATUSEX: two 32-bit values followed by seven
    ''' 64-bit counts.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MemoryStatusEx
        Public Length As Integer
        Public MemoryLoad As Integer
        Public TotalPhys As Long
        Public AvailPhys As Long
        Public TotalPageFile As Long
        Public AvailPageFile As Long
        Public TotalVirtual As Long
        Public AvailVirtual As Long
        Public AvailExtendedVirtual As Long
    End Structure

    Private Declare Auto Function GlobalMemoryStatusEx Lib "kernel32.dll" (ByRef mse As MemoryStatusEx) As Integer
#End Region

#Region " Members "  
    Private Shared m_ms As MemoryStatusEx
#End Region

#Region " Methods "

    Shared Sub New()
        Refresh()
    End Sub

    Public Shared Sub Refresh()
        ' The API requires Length to hold the structure size before the call.
        m_ms.Length = Marshal.SizeOf(GetType(MemoryStatusEx))
        GlobalMemoryStatusEx(m_ms)
    End Sub
#End Region

    Public Shared ReadOnly Property MemoryLoad() As Integer
        Get
            ' A percentage from 0 to 100 of physical memory in use.
            Return m_ms.MemoryLoad
        End Get
    End Property

    Public Shared ReadOnly Property TotalPhysical() As Long
        Get
            ' Counts are in bytes.
            Return m_ms.TotalPhys
        End Get
    End Property

    Public Shared ReadOnly Property AvaliablePhysical() As Long
        Get
            Return m_ms.AvailPhys
        End Get
    End Property

    Public Shared ReadOnly Property TotalPageFile() As Long
        Get
            Return m_ms.TotalPageFile
        End Get
    End Property

    Public Shared ReadOnly Property AvailablePageFile() As Long
        Get
            Return m_ms.AvailPageFile
        End Get
    End Property

    Public Shared ReadOnly Property TotalVirtual() As Long
        Get
            Return m_ms.TotalVirtual
        End Get
    End Property

    Public Shared ReadOnly Property AvailableVirtual() As Long
        Get
            Return m_ms.AvailVirtual
        End Get
    End Property

End Class
