' The names under which the file-IO service (016/017) passes
' MELRADEX_RoutinePush its trace argument, the overloads for the named arguments they use
' (LogLevel:=, Module_:= with Type:=, and a LogDetailLevels value wider than Int32), and the
' log detail bits they test. The numbers are ours: each trace argument takes one of RoutinePush's
' codes (-2 traced as the caller is, 0 not traced, any other value traced); each detail bit is
' the LogDetailLevels bit of the same detail.
Partial Public Class MELRADEXCommon
    ''' <summary>Ten seconds in milliseconds (MELRADEX_Sleep's unit).</summary>
    Public Const Milliseconds10Seconds As Integer = 10000

    ''' <summary>Trace argument of MELRADEX_RoutinePush (FileTask.AttributesAndRemove).</summary>
    Public Enum MELRADEXErr_StackDetailLevel As Integer
        eOnlyIfHistoryOnStack = -2
    End Enum

    ''' <summary>Trace argument of MELRADEX_RoutinePush (FileIOItem).</summary>
    Public Enum MELRADEX_RoutineType As Integer
        StandardLogThreshold = -2
    End Enum

    ''' <summary>Trace argument of MELRADEX_RoutinePush and a log detail bit (FileIOItem.GetSecurity).</summary>
    Public Enum MELRADEXLogLevels As Integer
        DefaultForRoutine = -2
        Detail = PelneVex.MELRADEXEnums.LogDetailLevels.logDetail
    End Enum

    ''' <summary>Trace argument of MELRADEX_RoutinePush (017 FileIOItem.CloseAndWait): always traced.</summary>
    Public Enum DebugLevel As Integer
        DebugAll = 1
    End Enum

    ''' <summary>Type argument of MELRADEX_RoutinePush (SPIEFSStream).</summary>
    <Flags> Public Enum LogAttr As Integer
        None = 0
        NoTrace = 1
        NoLogTaskId = 2
    End Enum

    ''' <summary>Trace argument of MELRADEX_RoutinePush (FileTask.ForwardAndSql).</summary>
    Public Enum LogLevelsEnum As Integer
        ProcessFlow = -2
    End Enum

    ''' <summary>Trace argument of MELRADEX_RoutinePush (FileIOService.ProcessRequests): enter and exit are traced.</summary>
    Public Enum EventLogEntryTrace As Integer
        EnterExit = 1
    End Enum

    ''' <summary>Trace argument of MELRADEX_RoutinePush (FileIOService.QueueRequests).</summary>
    Public Enum MELRADEXLogFlags As Integer
        Normal = -2
    End Enum

    ''' <summary>LogLevel argument of MELRADEX_RoutinePush (FileTask.FileOpenCloseRead).</summary>
    Public Enum MELRADEXParmLogLevel As Integer
        LogDefault = -2
    End Enum

    ''' <summary>Log detail bit of the file-IO service's status dumps (FileIOService.StatusAndEvents).</summary>
    Public Enum MsgDetailLevels As Integer
        MsgDetail_FileIOService = PelneVex.MELRADEXEnums.LogDetailLevels.IODetail
    End Enum

    ''' <summary>Log detail bit of the stream and security-descriptor traces (017 FileIOItem.SetSecurity).</summary>
    Public Enum MELRADEXLogTypes As Integer
        MELRADEX_LOG_DEBUG_STREAMS = PelneVex.MELRADEXEnums.LogDetailLevels.IODetail
    End Enum

    ''' <summary>MELRADEX_RoutinePush with its trace argument named LogLevel.</summary>
    Public Function MELRADEX_RoutinePush(ByVal RoutineName As String, ByVal LogLevel As MELRADEXParmLogLevel) As Integer
        Return MELRADEX_RoutinePush(RoutineName, CInt(LogLevel))
    End Function

    ''' <summary>
    ''' MELRADEX_RoutinePush with the routine named Module_ and its attributes: NoTrace pushes the
    ''' routine untraced; otherwise it is traced as the caller is.
    ''' </summary>
    Public Function MELRADEX_RoutinePush(ByVal Module_ As String, ByVal Type As LogAttr) As Integer
        Return MELRADEX_RoutinePush(Module_, If((Type And LogAttr.NoTrace) <> 0, 0, -2))
    End Function

    ''' <summary>MELRADEX_RoutinePush with the routine named Module_, traced as the caller is.</summary>
    Public Function MELRADEX_RoutinePush(ByVal Module_ As String) As Integer
        Return MELRADEX_RoutinePush(Module_, -2)
    End Function

    ''' <summary>
    ''' MELRADEX_RoutinePush with log detail bits as its trace argument: like any other non-zero
    ''' argument they trace the routine, also where the bits lie above Int32's.
    ''' </summary>
    Public Function MELRADEX_RoutinePush(ByVal RoutineName As String, ByVal Trace As PelneVex.MELRADEXEnums.LogDetailLevels) As Integer
        If Trace >= Int32.MinValue AndAlso Trace <= Int32.MaxValue Then Return MELRADEX_RoutinePush(RoutineName, CInt(Trace))
        Return MELRADEX_RoutinePush(RoutineName, 1)
    End Function
End Class
