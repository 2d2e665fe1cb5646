Imports System.Runtime.InteropServices

Public Class MemoryStatus
    ''' <summary>
    ''' Field order and sizes follow the native structure. Eight Int32 fields make dwLength 32, and
    ''' it must be set before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class MEMORYSTATUS
        Public dwLength As Int32 'sizeof(MEMORYSTATUS)
        Public dwMemoryLoad As Int32 'percent of memory currently in use
        Public dwTotalPhys As Int32 'bytes of physical memory
        Public dwAvailPhys As Int32 'free physical memory
        Public dwTotalPageFile As Int32 'bytes of paging file
        Public dwAvailPageFile As Int32 'free bytes of paging file
        Public dwTotalVirtual As Int32 'user bytes of virtual address space
        Public dwAvailVirtual As Int32 'free user bytes in virtual address space
        Public Sub New()
            dwLength = Marshal.SizeOf(Me)
        End Sub
    End Class
    <DllImport("CoreDll.dll", EntryPoint:="GlobalMemoryStatus")> _
    Public Shared Sub GlobalMemoryStatus(ByVal lpBuffer As MEMORYSTATUS)
    End Sub
    ''' <summary>
    ''' Results are in pages. For example, 1024 RAM pages with a 4096-byte page size is 4 MB.
    ''' </summary>
    <DllImport("CoreDll.dll", EntryPoint:="GetSystemMemoryDivision")> _
    Public Shared Function GetSystemMemoryDivision(ByRef lpdwStorePages As Int32, ByRef lpdwRamPages As Int32, ByRef lpdwPageSize As Int32) As Int32
    End Function
End Class
