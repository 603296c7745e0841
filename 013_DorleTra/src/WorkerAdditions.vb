Imports System.Runtime.CompilerServices

' Added by the worker helper (009): the older names under which the worker calls the Windows
' routines of the common instance (its SPIStdBaseWLib object, cSPIW, is the same MELRADEXCommon);
' each hands on to the MELRADEX routine of the same job.
Namespace Global
Public Module SPIBaseWNames
    <Extension>
    Public Sub SPI_LogEvent(ByVal c As DorleTra.MELRADEXCommon, ByVal LogMessage As String, ByVal EventType As EventLogEntryType, Optional ByVal EventID As Int32 = 0)
        c.MELRADEX_LogEvent(LogMessage, EventType, EventID)
    End Sub

    <Extension>
    Public Function SPI_MemoryAllocate(ByVal c As DorleTra.MELRADEXCommon, ByVal BytesNeeded As Integer) As IntPtr
        Return c.MELRADEX_MemoryAllocate(BytesNeeded)
    End Function

    <Extension>
    Public Sub SPI_MemoryFree(ByVal c As DorleTra.MELRADEXCommon, ByRef ptrBuffer As IntPtr)
        c.MELRADEX_MemoryFree(ptrBuffer)
    End Sub

    <Extension>
    Public Function SPI_MemoryReport(ByVal c As DorleTra.MELRADEXCommon) As String
        Return c.MELRADEX_MemoryReport()
    End Function

    <Extension>
    Public Sub SPI_SplitPath(ByVal c As DorleTra.MELRADEXCommon, ByVal Path As String, ByRef PathParts As DorleTra.MELRADEXCommon.MELRADEXPathParts,
                             Optional ByVal Options As DorleTra.MELRADEXCommon.PathPartFlags = DorleTra.MELRADEXCommon.PathPartFlags.DontVerify,
                             Optional ByVal Expand As Boolean = False, Optional ByVal FullPath As Boolean = False,
                             Optional ByVal ConvertToUNC As Boolean = True)
        c.MELRADEX_SplitPath(Path, PathParts, Options, Expand, FullPath, ConvertToUNC)
    End Sub
End Module
End Namespace
