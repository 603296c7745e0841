' The SQL Server enums that 010 FenraLia (MELRADEXSql) takes
' and returns. Values follow the callers: backup types 0/1/2 as ActionPath.SQLBackupFileTypes
' (Full_0, Differential_1, Log_2), which 016 hands to DoRestore unchanged; authentication 2 is the
' code whose login and password are passed on (009 JobItem: "Only when SQLAuthType is 2").
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  Public Enum SQL_BackupTypes As Integer
    Full = 0
    Diifferential = 1
    Log = 2
  End Enum

  Public Enum SQL_DBAuthenticationCodes As Integer
    WindowsAuthentication = 1
    SQLServerAuthentication = 2
    ' 009's names (the worker)
    MixedAuthentication = 3
    Nohing = 0
    SPISQLDBAuthentication_DBOnly = SQLServerAuthentication
  End Enum

  ''' <summary>How DoRestore leaves the database (see MELRADEXSql.RestoreRecoveryStates).</summary>
  Public Enum SQL_RecoveryStates As Integer
    NoRecoveryState = 0
    RestoringState = 1
    StandByState = 2
    ' 016's names (FileTask's restore), joined to the states above by their descriptions: ready
    ' to use (recovered), restoring (no recovery), and read-only with the uncommitted
    ' transactions undone (rolled back).
    leave_recovered = NoRecoveryState
    leave_norecovery = RestoringState
    leave_rolledback = StandByState
  End Enum
End Class
End Namespace
