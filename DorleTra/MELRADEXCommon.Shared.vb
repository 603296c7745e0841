' The status monitor (021) reaches the process-wide
' common instance and the assert helpers through the class (DorleTra.MELRADEXCommon.cMELRADEX);
' they are the MELRADEXCommonSource module's. NullDate and TraceFilters are the names it gives
' the unset date and RoutinePush's trace argument.
Partial Public Class MELRADEXCommon
    Public Shared Property cMELRADEX As MELRADEXCommon
        Get
            Return MELRADEXCommonSource.cMELRADEX
        End Get
        Set(value As MELRADEXCommon)
            MELRADEXCommonSource.cMELRADEX = value
        End Set
    End Property

    Public Shared Sub MELRADEX_AssertErrAttach(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "")
        MELRADEXCommonSource.MELRADEX_AssertErrAttach([Exception], [Desc], Suffix)
    End Sub

    Public Shared Sub MELRADEX_AssertNotify(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
        MELRADEXCommonSource.MELRADEX_AssertNotify([Exception], [Desc], Suffix, OptIcon)
    End Sub

    ''' <summary>A date that was never set.</summary>
    Public Shared ReadOnly NullDate As Date = Date.MinValue

    ''' <summary>Trace argument of MELRADEX_RoutinePush.</summary>
    Public Enum TraceFilters As Integer
        ''' <summary>Traced as the calling routine is (RoutinePush's default).</summary>
        TraceFilterDefault = -2
    End Enum
End Class
