' Members of MELRADEXEnums that the file-IO service (016/017) names: trace arguments and the
' temporary-file masks.
' Trace arguments of MELRADEX_RoutinePush take its codes (-2 traced as the caller is, any other
' non-zero value traced); the numbers are ours.
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  ''' <summary>Trace argument of MELRADEX_RoutinePush (016 FileIOItem.WriteBlock).</summary>
  Public Enum StackFieldTypes As Integer
    stkIgnoreFields = -2
  End Enum

  ''' <summary>The module a routine belongs to, passed as MELRADEX_RoutinePush's trace argument (017 FileIOItem.ReadBlock): traced.</summary>
  Public Enum ModuleIDs As Integer
    FileIO = 1
  End Enum

  ''' <summary>
  ''' Names of temporary files, lower case, as Like masks (017's folder deletes and 009's rule
  ''' set): the masks that 009's RuleItem.TempFileMasks excludes.
  ''' </summary>
  Public Shared ReadOnly TemporaryFileMasks As String() = {"*.tmp", "~*.doc", "~$*.doc?", "~$*.xls?", "~$*.ppt?", "*.bak", "*.dwl"}
End Class
End Namespace
