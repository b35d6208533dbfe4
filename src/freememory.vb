' Fills a MEMORYSTATUS through the coredll GlobalMemoryStatus call and returns either the whole
' record or only its memory-load field.
Imports System.Runtime.InteropServices

Module freememory

    Public Structure MEMORYSTATUS
        Dim dwLength As Integer
        Dim dwMemoryLoad As Integer
        Dim dwTotalPhys As Integer
        Dim dwAvailPhys As Integer
        Dim dwTotalPageFile As Integer
        Dim dwAvailPageFile As Integer
        Dim dwTotalVirtual As Integer
        Dim dwAvailVirtual As Integer
    End Structure

    <DllImport("coredll.dll")> Private Function GlobalMemoryStatus( _
            ByRef ms As MEMORYSTATUS) As Integer
    End Function

    Function GetMemory() As MEMORYSTATUS
        Dim ms As MEMORYSTATUS

        ' dwLength must hold the structure size before the native call fills the rest; eight
        ' Integer fields give 32 bytes.
        ms.dwLength = Marshal.SizeOf(ms)
        GlobalMemoryStatus(ms)
        Return ms
    End Function

    Function GetMemoryLoad() As Integer
        Dim ms As MEMORYSTATUS = GetMemory()

        Return ms.dwMemoryLoad
    End Function

End Module
