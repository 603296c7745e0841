' The flag bits of the Schedules and RelationRoots rows
' that 027 SyncObjSecurityLib names as the rows' FlagsEnum.
Partial Public Class DBTables
    Partial Public Class SchedulesRow
        <Flags> Public Enum FlagsEnum As Integer
            ''' <summary>The schedule is deleted (kept as a row until purged).</summary>
            MaskDeleted = &H2
        End Enum
    End Class

    Partial Public Class RelationRootsRow
        <Flags> Public Enum FlagsEnum As Integer
            ''' <summary>The job is deleted (kept as a row until purged).</summary>
            MaskDeleted = &H2
        End Enum
    End Class
End Class
