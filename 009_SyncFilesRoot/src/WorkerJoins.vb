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

Namespace SyncFilesRoot
    Friend Module WorkerQueryHelpers
        ''' <summary>The first row of a query, or Nothing when it has none.</summary>
        Friend Function LinqFirst(Of T)(ByVal Query As IQueryable(Of T)) As T
            Return Query.FirstOrDefault()
        End Function
    End Module

    ''' <summary>The SQL backup kinds a job can be told to take (numbered as ActionPath.SQLBackupFileTypes).</summary>
    Friend Enum SQLBackupTypes As Integer
        SQLDiff = 1
        TransactionLog = 2
    End Enum

    ''' <summary>The worker's names of bits of a job's relation flags (SureSyncEnums.RelationFlags);
    ''' those without a bit there take the next free ones.</summary>
    <Flags> Friend Enum JobObjFlags As Long
        NTFS_CHANGE_JOURNAL = SureSyncEnums.RelationFlags.UsesChangeJournal
    End Enum
    <Flags> Friend Enum SJFlagsEnum As Long
        JobSyncDeleteDestOnly = &H400L
        JobCopyNoCreateFolderUntilNeeded = &H800L
    End Enum
    <Flags> Friend Enum SyncRelationFlags As Long
        Advanced = &H1000L
        DisableContinuousLogging = &H2000L
    End Enum

    ''' <summary>Bits of a desktop folder's Flags that the worker tests.</summary>
    <Flags> Friend Enum DesktopFolderFlags As Integer
        Flags_SendMailUponStart = &H1
        Flags_SendMAilUponStop = &H2
    End Enum
    <Flags> Friend Enum FolderFlags As Integer
        PromptStart = &H4
        PromptStop = &H8
    End Enum
End Namespace

Namespace SyncFilesRoot
    Friend Module WorkerAlertRows
        ''' <summary>The end-of-job alert (the model's Alert) as a row of the alert table, which
        ''' AlertMessage.WriteAlert files: the same columns, the id given there.</summary>
        Friend Function AlertsRowOf(ByVal AlertRecord As SyncSQLDBLib.Alert) As SyncDBLib.DBTables.AlertsRow
            Dim Row As SyncDBLib.DBTables.AlertsRow = cSyncCommon.cSyncDBAccess.Tables.Alerts.NewAlertsRow
            With AlertRecord
                Row.AlertType = .AlertType
                Row.DestRootId = .DestRootId
                Row.DisplayPath = .DisplayPath
                Row.EventCategory = .EventCategory
                Row.EventSeverity = .EventSeverity
                Row.EventTime = .EventTime
                Row.FileName = .FileName
                Row.Flags = .Flags
                Row.IsResolved = .IsResolved
                Row.LastError = .LastError
                Row.Message = .Message
                Row.NodeId = .NodeId
                Row.RelationId = .RelationId
                Row.ReportTime = .ReportTime
                Row.ResolvedByUser = .ResolvedByUser
                Row.ScheduleId = .ScheduleId
                Row.SourceRootId = .SourceRootId
            End With
            Return Row
        End Function
    End Module
End Namespace
