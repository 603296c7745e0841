' Added by the worker helper: the rule and job classes name SureSyncEnums' flag sets as their own
' (RuleItem.RuleFlags, RuleDefinition.RuleFlags2, JobItem.JobFlags are SureSyncEnums.RuleFlags, ...).
Namespace SyncFilesRoot
    Partial Friend Class RuleItem
        Inherits SureSyncEnums
    End Class

    Partial Friend Class RuleDefinition
        Inherits SureSyncEnums
    End Class

    Partial Friend Class JobItem
        Inherits SureSyncEnums
    End Class
End Namespace

Namespace SyncFilesRoot
    ''' <summary>Time spans in seconds that the schedules use.</summary>
    Friend Module WorkerConstants
        Friend Const SecondsPerMinute As Integer = 60
        Friend Const SecondsPerDay As Integer = 86400
    End Module
End Namespace
