' The flag bits and the action that the licence library (025) reads when it counts licences
' from these rows. The configuration program that sets them is not in the repo; the values are
' bits that no other flag of the same column in the repo uses.
Partial Public Class DBTables
    Partial Public Class SchedulesRow
        <Flags> Public Enum ScheduleFlags As Integer
            OneTime = &H100000
            LocalBest = &H200000
            ArchiveSource = &H400000
        End Enum
    End Class

    Partial Public Class RelationRootsRow
        <Flags> Public Enum RelationRootFlags As Integer
            TemporarilySkipped = &H100000
        End Enum
    End Class

    Partial Public Class RootPathsRow
        <Flags> Public Enum RootPathFlags As Integer
            IncludeSubs = &H100000
        End Enum
    End Class

    Partial Public Class RelationRulePathsRow
        <Flags> Public Enum PathFlags As Integer
            RuleBaseVariable = &H100000
        End Enum

        ''' <summary>RelationRulePaths.Action.</summary>
        Public Enum ActionType As Byte
            ArchiveSource = 10
        End Enum
    End Class
End Class
