Imports System.Runtime.CompilerServices

' The older names under which the worker (009) calls routines of the
' common instance (its SPIStdBaseWLib object, cSPIW, is the same MELRADEXCommon); each hands on to
' the MELRADEX routine of the same job.
Namespace Global
''' <summary>
''' Each extension takes the common instance as its first argument, so a call such as
''' cSPIW.SPI_LogEvent(...) binds here and runs that same instance's MELRADEX routine with the
''' arguments in the same order.
''' </summary>
Public Module WorkerSPINames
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
        ' ptrBuffer stays ByRef, so the caller's own variable is what gets handed on to
        ' MELRADEX_MemoryFree.
        c.MELRADEX_MemoryFree(ptrBuffer)
    End Sub

    <Extension>
    Public Function SPI_MemoryReport(ByVal c As DorleTra.MELRADEXCommon) As String
        Return c.MELRADEX_MemoryReport()
    End Function

    ''' <summary>
    ''' The defaults are no verification, no expansion, no full path and UNC conversion on; each is
    ''' passed through unchanged.
    ''' </summary>
    <Extension>
    Public Sub SPI_SplitPath(ByVal c As DorleTra.MELRADEXCommon, ByVal Path As String, ByRef PathParts As DorleTra.MELRADEXCommon.MELRADEXPathParts,
                             Optional ByVal Options As DorleTra.MELRADEXCommon.PathPartFlags = DorleTra.MELRADEXCommon.PathPartFlags.DontVerify,
                             Optional ByVal Expand As Boolean = False, Optional ByVal FullPath As Boolean = False,
                             Optional ByVal ConvertToUNC As Boolean = True)
        c.MELRADEX_SplitPath(Path, PathParts, Options, Expand, FullPath, ConvertToUNC)
    End Sub
    ' The common instance's routines under the older names the worker calls them by.
    <Extension>
    Public Function SPIEnter(ByVal c As DorleTra.MELRADEXCommon, ByVal RoutineName As String, Optional ByVal Trace As DorleTra.MELRADEXCommon.EnterExitTraceLevels = DorleTra.MELRADEXCommon.EnterExitTraceLevels.Normal) As Int32
        ' The Int32 returned is the value SPIExit later takes back as RoutinePushLevel, so each
        ' SPIEnter call is paired with an SPIExit call carrying its result.
        Return c.MELRADEXEnter(RoutineName, Trace)
    End Function

    <Extension>
    Public Sub SPIExit(ByVal c As DorleTra.MELRADEXCommon, ByVal RoutinePushLevel As Int32)
        c.MELRADEXExit(RoutinePushLevel)
    End Sub

    <Extension>
    Public Sub SPI_ErrClear(ByVal c As DorleTra.MELRADEXCommon)
        c.MELRADEX_ErrClear()
    End Sub

    <Extension>
    Public Sub SPI_ErrRaise(ByVal c As DorleTra.MELRADEXCommon)
        c.MELRADEX_ErrRaise()
    End Sub

    <Extension>
    Public Function SPI_FormatByteCount(ByVal c As DorleTra.MELRADEXCommon, ByVal NumBytes As Long, Optional ByVal IsDir As Boolean = False, Optional ByVal IsDrive As Boolean = False, Optional ByVal ExplorerRules As Boolean = False) As String
        Return c.MELRADEX_FormatByteCount(NumBytes, IsDir, IsDrive, ExplorerRules)
    End Function

    <Extension>
    Public Function SPI_ByteCountToString(ByVal c As DorleTra.MELRADEXCommon, ByVal NumBytes As Decimal) As String
        Return c.MELRADEX_ByteCountToString(NumBytes)
    End Function

    <Extension>
    Public Function SPI_FormatDuration(ByVal c As DorleTra.MELRADEXCommon, ByVal Duration As Double, Optional ByVal ShowDays As Boolean = False, Optional ByVal ShowSeconds As Boolean = True, Optional ByVal ShowMilliSeconds As Boolean = False) As String
        Return c.MELRADEX_FormatDuration(Duration, ShowDays, ShowSeconds, ShowMilliSeconds)
    End Function

    <Extension>
    Public Function SPI_GetDirFromPath(ByVal c As DorleTra.MELRADEXCommon, ByVal Path As String, Optional ByVal BackSlashAtEnd As Boolean = False) As String
        Return c.MELRADEX_GetDirFromPath(Path, BackSlashAtEnd)
    End Function

    <Extension>
    Public Function SPI_GetFileFromPath(ByVal c As DorleTra.MELRADEXCommon, ByVal Path As String) As String
        Return c.MELRADEX_GetFileFromPath(Path)
    End Function

    <Extension>
    Public Function SPI_BackslashAtEnd(ByVal c As DorleTra.MELRADEXCommon, ByVal Path As String, Optional ByVal DirSep As String = "\") As String
        Return c.MELRADEX_BackslashAtEnd(Path, DirSep)
    End Function

    <Extension>
    Public Function SPI_NoBackslashAtEnd(ByVal c As DorleTra.MELRADEXCommon, ByVal Path As String, Optional ByVal RootDelimiter As String = "") As String
        Return c.MELRADEX_NoBackslashAtEnd(Path, RootDelimiter)
    End Function

    ''' <summary>
    ''' InputStr is ByRef, so the caller's string variable itself is passed on to
    ''' MELRADEX_ParseDelimitedString.
    ''' </summary>
    <Extension>
    Public Function SPI_ParseDelimitedString(ByVal c As DorleTra.MELRADEXCommon, ByRef InputStr As String, Optional ByVal Delimiter As String = ",") As String
        Return c.MELRADEX_ParseDelimitedString(InputStr, Delimiter)
    End Function

    ''' <summary>
    ''' This is not an extension: it and SPI_AssemblyFileVersion are called without an instance and
    ''' reach Shared members of MELRADEXCommon.
    ''' </summary>
    Public Function SPI_ProductVersion() As String
        Return DorleTra.MELRADEXCommon.MELRADEX_ProductVersion()
    End Function

    Public Function SPI_AssemblyFileVersion() As String
        Return DorleTra.MELRADEXCommon.MELRADEX_AssemblyFileVersion()
    End Function

    ''' <summary>The signature check under its older name, with the token as the worker writes it
    ''' (unsigned, the same 64 bits).</summary>
    Public Function SPI_MsgToken(ByVal Token As ULong, Optional ByVal RaiseError As Boolean = True) As Boolean
        ' GetBytes followed by ToInt64 at offset 0 reinterprets the same 64 bits with no range
        ' check. Values up to Long.MaxValue pass through unchanged, and ULong.MaxValue becomes -1,
        ' where a CLng conversion would overflow instead.
        Return MELRADEX_MsgToken(BitConverter.ToInt64(BitConverter.GetBytes(Token), 0), RaiseError)
    End Function

    ''' <summary>The worker's form of SPI_ErrAttach: without RaiseIt (the error is not raised).</summary>
    <Extension>
    Public Sub SPI_ErrAttach(ByVal c As DorleTra.MELRADEXCommon, ByVal Number As Int32, ByVal Desc As String, ByVal ClearIt As Boolean,
                             ByVal DLLErrorCode As Int32, ByVal AddToSaved As Boolean,
                             ByVal EventSeverity As DorleTra.MELRADEXCommon.EventSeverity,
                             ByVal EventCategory As DorleTra.MELRADEXCommon.EventCategory,
                             ByVal Exception As System.Exception, Optional ByVal Suffix As String = "")
        ' False is inserted as the fourth argument, RaiseIt, and every other argument keeps its
        ' order.
        c.MELRADEX_ErrAttach(Number, Desc, ClearIt, False, DLLErrorCode, AddToSaved, EventSeverity, EventCategory, Exception, Suffix)
    End Sub

    <Extension>
    Public Function SPI_ProductNameAndVersionFromId(ByVal c As DorleTra.MELRADEXCommon, ByVal ProductId As DorleTra.MELRADEXCommon.ProductIds) As String
        Return c.MELRADEX_ProductNameAndVersionFromId(ProductId)
    End Function

    <Extension>
    Public Function SPIErr_LastException(ByVal c As DorleTra.MELRADEXCommon) As DorleTra.MELRADEXException
        Return c.MELRADEXErr_LastException
    End Function

    ''' <summary>
    ''' This one extends the exception data rather than the common instance, so the data comes first
    ''' and the instance second.
    ''' </summary>
    <Extension>
    Public Function CreateSPIException(ByVal d As DorleTra.MELRADEXExceptionData, ByVal c As DorleTra.MELRADEXCommon) As DorleTra.MELRADEXException
        Return d.CreateMELRADEXException(c)
    End Function
End Module
End Namespace

Namespace Global.DorleTra
Partial Public Class MELRADEXCommon
    ''' <summary>The job status from which a job's processing is being cancelled (SyncStsTypes.Canceling).</summary>
    Public Enum SyncRunTypes As Integer
        ''' <summary>
        ''' The value equals SyncStsTypes.Canceling, so it compares equal to a job status that holds
        ''' that value.
        ''' </summary>
        SRT_Cancel_Job_Processing = PelneVex.SureSyncEnums.SyncStsTypes.Canceling
    End Enum

    ''' <summary>The log detail bit of security tracing (LogDetailLevels.SecurityDescriptors).</summary>
    <Flags> Public Enum TraceDetailLevels As Long
        ''' <summary>
        ''' The enum is Flags and of type Long, so this bit can be combined with and tested against
        ''' LogDetailLevels values.
        ''' </summary>
        SecurityTraceing = PelneVex.MELRADEXEnums.LogDetailLevels.SecurityDescriptors
    End Enum

    ''' <summary>The worker's name of ErrAttach's "no DLL error code" (DLLErrorCode -1).</summary>
    Public Enum EventError As Integer
        ''' <summary>
        ''' -1 is the same value SPI_ErrAttach in SPICommonSource uses as its default DLLErrorCode.
        ''' </summary>
        err_None = -1
    End Enum

    ''' <summary>The worker's form of MELRADEX_ErrAttach: without RaiseIt (the error is not raised).</summary>
    Public Sub MELRADEX_ErrAttach(ByVal Number As Int32, ByVal Desc As String, ByVal ClearIt As Boolean,
                                  ByVal DLLErrorCode As Int32, ByVal AddToSaved As Boolean,
                                  ByVal EventSeverity As EventSeverity, ByVal EventCategory As EventCategory,
                                  ByVal Exception As System.Exception, ByVal Suffix As String)
        ' This nine-argument overload differs in count from the ten-argument MELRADEX_ErrAttach,
        ' so this call resolves to that one, with RaiseIt fixed to False.
        MELRADEX_ErrAttach(Number, Desc, ClearIt, False, DLLErrorCode, AddToSaved, EventSeverity, EventCategory, Exception, Suffix)
    End Sub
End Class

Partial Public Class MELRADEXException
    ''' <summary>
    ''' Shared, so it can be called as MELRADEXException.SPI_ExceptionMessage(ex) for any exception,
    ''' with no instance.
    ''' </summary>
    Public Shared Function SPI_ExceptionMessage(ByVal ex As Exception) As String
        Return MELRADEX_ExceptionMessage(ex)
    End Function
End Class
End Namespace
