''' <summary>
''' The trace setting that the agent's routines pass to SPI_RoutinePush (its Trace argument).
''' </summary>
Public Enum SPI_LogPriority
    ''' <summary>Traced as the calling routine is (RoutinePush's default).</summary>
    LowLevelTest = DorleTra.MELRADEXCommon.TraceFilters.TraceFilterDefault
End Enum
