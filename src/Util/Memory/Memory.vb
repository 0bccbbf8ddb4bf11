Namespace Util.Memory
Module Memory


    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Public Sub GlobalMemoryStatus(ByRef ms As MEMORYSTATUS)

    End Sub



    ''' <summary>
    ''' Results are page counts. Multiply by lpdwPageSize to get bytes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("CoreDll.dll")> _
    Public Function GetSystemMemoryDivision(ByRef lpdwStorePages As UInteger, ByRef lpdwRamPages As UInteger, ByRef lpdwPageSize As UInteger) As Integer

    End Function

    ''' <summary>
    ''' Field order and 32-bit widths follow native MEMORYSTATUS. dwLength is the structure size, 8
    ''' fields x 4 = 32 bytes.
    ''' </summary>
    Public Structure MEMORYSTATUS
        Public dwLength As UInteger ' sizeof(MEMORYSTATUS)
        Public dwMemoryLoad As UInteger ' percent of memory currently in use
        Public dwTotalPhys As UInteger ' total physical memory
        Public dwAvailPhys As UInteger ' available physical memory
        Public dwTotalPageFile As UInteger ' bytes of paging file
        Public dwAvailPageFile As UInteger ' available bytes in paging file
        Public dwTotalVirtual As UInteger ' Total virtual memory
        Public dwAvailVirtual As UInteger ' available virtual memory
    End Structure
End Module

End Namespace
