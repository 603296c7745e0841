Imports System.Runtime.CompilerServices
Imports DorleTra

Namespace Global

''' <summary>
''' The older SPI names of the common instance and of its routines, still used by the database
''' libraries and the older code: each hands on to the MELRADEX routine of the same job.
''' </summary>
Public Module SPICommonSource

    ''' <summary>The process-wide common instance under its older name (the same object as cMELRADEX).</summary>
    Public Property cSPI As MELRADEXCommon
        Get
            ' cSPI reads and writes cMELRADEX directly, so assigning through either name replaces
            ' the instance seen through both.
            Return cMELRADEX
        End Get
        Set(value As MELRADEXCommon)
            cMELRADEX = value
        End Set
    End Property

    ''' <summary>
    ''' The Trace default of -2 is passed on as it is. The returned level is what SPI_RoutinePop
    ''' takes back, in the push-in-Try, pop-in-Finally pairing that WPFTheme uses with the MELRADEX
    ''' names.
    ''' </summary>
    <Extension>
    Public Function SPI_RoutinePush(ByVal c As MELRADEXCommon, ByVal RoutineName As String, Optional ByVal Trace As Int32 = -2) As Integer
        Return c.MELRADEX_RoutinePush(RoutineName, Trace)
    End Function

    <Extension>
    Public Sub SPI_RoutinePop(ByVal c As MELRADEXCommon, ByVal RoutinePushLevel As Int32)
        c.MELRADEX_RoutinePop(RoutinePushLevel)
    End Sub

    ''' <summary>
    ''' This extension returns the log of whatever instance it is called on; the parameterless
    ''' cSPILog below always uses cMELRADEX. The two differ only when c is not cMELRADEX.
    ''' </summary>
    <Extension>
    Public Function cSPILog(ByVal c As MELRADEXCommon) As MELRADEXLog
        Return c.cMELRADEXLog
    End Function

    Public ReadOnly Property IsSPICommonInitialized As Boolean
        Get
            ' Read-only under this name; only IsMELRADEXCommonInitialized is read here.
            Return IsMELRADEXCommonInitialized
        End Get
    End Property

    Public Property SPI_MsgEnabled As Boolean
        Get
            Return MELRADEX_MsgEnabled
        End Get
        Set(value As Boolean)
            MELRADEX_MsgEnabled = value
        End Set
    End Property

    ''' <summary>The common instance's log, as the worker names it without the instance.</summary>
    Public Function cSPILog() As MELRADEXLog
        ' cMELRADEX must already be set, because its log is read with no check.
        Return cMELRADEX.cMELRADEXLog
    End Function

    <Extension>
    Public Function SPI_GetLogonId(ByVal c As MELRADEXCommon) As String
        Return c.MELRADEX_GetLogonId()
    End Function

    <Extension>
    Public Function SPI_StringFromObj(ByVal c As MELRADEXCommon, ByVal ObjVal As Object) As String
        Return c.MELRADEX_StringFromObj(ObjVal)
    End Function

    <Extension>
    Public Function SPI_IsVista(ByVal c As MELRADEXCommon) As Boolean
        Return c.MELRADEX_IsVista()
    End Function

    <Extension>
    Public Function SPI_IsWin2003(ByVal c As MELRADEXCommon) As Boolean
        Return c.MELRADEX_IsWin2003()
    End Function

    <Extension>
    Public Function SPI_IsWinXP(ByVal c As MELRADEXCommon) As Boolean
        Return c.MELRADEX_IsWinXP()
    End Function

    <Extension>
    Public Sub SPI_Sleep(ByVal c As MELRADEXCommon, ByVal Duration As Int32, Optional ByVal ReturnOnAnyEvent As Boolean = False)
        c.MELRADEX_Sleep(Duration, ReturnOnAnyEvent)
    End Sub

    <Extension>
    Public Function SPI_TerminateProgram(ByVal c As MELRADEXCommon) As Boolean
        Return c.MELRADEX_TerminateProgram
    End Function

    ''' <summary>
    ''' Every argument is optional, with ClearIt True, RaiseIt False and DLLErrorCode -1, so
    ''' c.SPI_ErrAttach() alone attaches error 0 with empty text and does not raise it.
    ''' </summary>
    <Extension>
    Public Sub SPI_ErrAttach(ByVal c As MELRADEXCommon, Optional ByVal Number As Int32 = 0, Optional ByVal Desc As String = "", Optional ByVal ClearIt As Boolean = True,
                             Optional ByVal RaiseIt As Boolean = False, Optional ByVal DLLErrorCode As Int32 = -1, Optional ByVal AddToSaved As Boolean = False,
                             Optional ByVal EventSeverity As MELRADEXCommon.EventSeverity = MELRADEXCommon.EventSeverity.Event_None,
                             Optional ByVal EventCategory As MELRADEXCommon.EventCategory = MELRADEXCommon.EventCategory.None,
                             Optional ByVal Exception As System.Exception = Nothing, Optional ByVal Suffix As String = "")
        c.MELRADEX_ErrAttach(Number, Desc, ClearIt, RaiseIt, DLLErrorCode, AddToSaved, EventSeverity, EventCategory, Exception, Suffix)
    End Sub

    <Extension>
    Public Sub SPI_DebugNotify(ByVal c As MELRADEXCommon, Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical, Optional ByVal CallErrAttach As Boolean = True)
        c.MELRADEX_DebugNotify(OptMsg, OptIcon, CallErrAttach)
    End Sub

    ''' <summary>
    ''' The brackets only escape the names; callers can still pass the arguments by name as
    ''' Exception:= and Desc:=.
    ''' </summary>
    Public Sub SPI_AssertErrAttach(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "")
        MELRADEX_AssertErrAttach(Exception, Desc, Suffix)
    End Sub

    Public Sub SPI_AssertNotify(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
        MELRADEX_AssertNotify(Exception, Desc, Suffix, OptIcon)
    End Sub

    ''' <summary>
    ''' Inserts arrives as one String array, even with no inserts, and is handed on to MELRADEX_Msg
    ''' as that array.
    ''' </summary>
    Public Function SPI_Msg(ByVal MsgNumber As Integer, ByVal ParamArray Inserts() As String) As String
        Return MELRADEX_Msg(MsgNumber, Inserts)
    End Function

End Module

End Namespace

Partial Public Class MELRADEXCommon
    ''' <summary>
    ''' Shared, so it is called on the class without an instance.
    ''' </summary>
    Public Shared Function SPI_IntegersToLong(ByVal HighInt As Integer, ByVal LowInt As Integer) As Long
        Return MELRADEX_IntegersToLong(HighInt, LowInt)
    End Function

    ''' <summary>
    ''' HighInt and LowInt are ByRef outputs that MELRADEX_LongToIntegers is handed directly; the
    ''' input LongValue comes last.
    ''' </summary>
    Public Shared Sub SPI_LongToIntegers(ByRef HighInt As Integer, ByRef LowInt As Integer, ByVal LongValue As Long)
        MELRADEX_LongToIntegers(HighInt, LowInt, LongValue)
    End Sub
End Class
