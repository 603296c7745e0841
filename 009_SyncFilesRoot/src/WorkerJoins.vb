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

        ''' <summary>The callers' name of RelationId.</summary>
        ReadOnly Property RelItemId As Integer
            Get
                Return RelationId
            End Get
        End Property
    End Class

    ' The callers name the default properties of these classes Item.
    Partial Friend Class RootPathItem
        ReadOnly Property Item(ByVal SuppressLocal As Boolean) As String
            Get
                Return QualifiedRootPath(SuppressLocal)
            End Get
        End Property
    End Class

    Partial Friend Class JobItemsSet
        ReadOnly Property Item(ByVal Index As Integer, Optional ByVal InitNewRel As Boolean = False) As JobItem
            Get
                Return JobItem(Index, InitNewRel)
            End Get
        End Property
    End Class
End Namespace

Namespace SyncFilesRoot
    ''' <summary>Time spans in seconds that the schedules use.</summary>
    Friend Module WorkerConstants
        Friend Const SecondsPerMinute As Integer = 60
        Friend Const SecondsPerDay As Integer = 86400
    End Module
End Namespace

Namespace SyncFilesRoot
    ''' <summary>The built-in rule definitions (RuleDefinitions' slots 1 to 15), numbered in the order
    ''' in which InitRuleDefinition sets them up.</summary>
    Friend Enum RuleNumbers As Short
        eDstDel = 1
        eSrcExists
        eMultiNewer
        eMultiNewer_eMultiOlder
        eNewer
        eNewer_eLarger
        eNewerOrSame
        eDstDel_eDstExists
        eMove
        eMove_eNoneDeleted
        eMove_eNoneDeleted_eRestoreOrig
        eMove_eRestoreOrig
        eLarger
    End Enum
End Namespace

Namespace SyncFilesRoot
    ''' <summary>The licences a server's LicensedUse (its product flags) grants, under the worker's names.
    ''' The web licence has no product flag in the server set.</summary>
    <Flags> Friend Enum ServerLicensedUse As Integer
        ProLic = QuaroTo.MELRADEXServerItem.ProductFlags.SureSync
        ServerProLic = QuaroTo.MELRADEXServerItem.ProductFlags.SureSync
        ProArchiveLic = QuaroTo.MELRADEXServerItem.ProductFlags.ArchiveSource
        AgentProLic = QuaroTo.MELRADEXServerItem.ProductFlags.ComAgent
        SQLProtectLic = QuaroTo.MELRADEXServerItem.ProductFlags.SQLProtect
        ProWebLic = &H200
    End Enum
End Namespace

Namespace SyncFilesRoot
    ''' <summary>The log detail levels the worker tests, on the log's detail bits.</summary>
    <Flags> Friend Enum DetailLevels As Long
        DetailNone = 0
        DetailSecurityInAudit = PelneVex.MELRADEXEnums.LogDetailLevels.SecurityDescriptors
    End Enum
End Namespace
