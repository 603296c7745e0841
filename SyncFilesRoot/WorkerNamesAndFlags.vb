' The rule and job classes name SureSyncEnums' flag sets as their own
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
        ''' <summary>The FTP profile a root without one uses (FtpSettings.LoadProfile's profile 0).</summary>
        Friend Const ftpProfileNameDefault As String = "Default"
    End Module
End Namespace

Namespace SyncFilesRoot
    ''' <summary>The built-in rule definitions (RuleDefinitions' slots 1 to 15): a rule's Method
    ''' indexes them, so each takes the number of the same definition in the numbered set
    ''' (MELRADEXSyncRuleDefinitions, whose slots are MFTEnums.Rule_DefTypes: 1 Mirror, 2 MultiMirror,
    ''' 7 Skip, 8 Delete, 9 Move, 11 to 13 the restores), as RuleDefinitions' own slots 12 and 15 do.</summary>
    Friend Enum RuleNumbers As Short
        eSrcExists = 1
        eMultiNewer = 2
        eMultiNewer_eMultiOlder = 3
        eNewer = 4
        eNewer_eLarger = 5
        eNewerOrSame = 6
        eDstDel = 7
        eDstDel_eDstExists = 8
        eMove = 9
        eMove_eNoneDeleted = 10
        eMove_eNoneDeleted_eRestoreOrig = 11
        eMove_eRestoreOrig = 13
        eLarger = 14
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

Namespace SyncFilesRoot
    ''' <summary>Alert categories the worker names by queue event (on the common categories).</summary>
    Friend Class AlertEvents
        Friend Enum Evt_Queue As Short
            CancelManualByOperator = SPIBase.EventCategory.JobCancel
        End Enum
    End Class

    ''' <summary>Bits of Schedules.Flags that the worker tests under these names (value ours, past the 32-bit column's bits, which MFTEnums.Schedule_Flags and the SQL flags take).</summary>
    <Flags> Friend Enum SyncScheduleFlags As Long
        DisableContinuousLogging = &H2000000000L
    End Enum

    ''' <summary>The number of action paths a request to make a root's folder carries.</summary>
    Friend Enum ActionItemCodes As Integer
        CodeRetrieveFileInfos = 1
    End Enum

    ''' <summary>Bits of RootPaths.Flags that the worker tests under these names (values ours; see
    ''' SureSyncEnums.RootPathFlags: bits past 31 never match a row's 32-bit flags).</summary>
    <Flags> Friend Enum FTPFlags As Long
        UseEPSV = &H40000000L
    End Enum
    Friend Class FolderItem
        <Flags> Friend Enum FolderFlags As Long
            GetAllHashesOnScan = &H80000000L
        End Enum
    End Class
    <Flags> Friend Enum ScanRootOptions As Long
        NoByteCounters = &H4000000000000L
    End Enum
    Partial Friend Class RootPathItem
        <Flags> Friend Enum STSRootFlags As Long
            STSTreatAsHSMRoot = &H8000000000000L
        End Enum
    End Class

    ''' <summary>JobItem.LicServerFlags: the root path's server is this one, whose licence serves
    ''' (RootPathSet tests the value 1).</summary>
    Friend Enum RelationServerLicFlags As Integer
        LocalServerLicOK = 1
    End Enum

    ''' <summary>Options of a file action the worker tests: NR_HistoryDelete on the action's flags
    ''' (FileTaskRequest.FileActionsFlags), VC_UseBrokenLinkSSFlag on a VerifyCopy rule's flags
    ''' (values ours, past the bits those sets use).</summary>
    Friend Class FileActionObject
        <Flags> Friend Enum FileActionOption As Long
            NR_HistoryDelete = &H1000000L
            VC_UseBrokenLinkSSFlag = &H20000000000000L
        End Enum
    End Class

    ''' <summary>Rule errors a root's history records (bits of ActionPath.FileHistoryFlags that
    ''' set leaves free; values ours).</summary>
    Partial Friend Class FileHist
        <Flags> Friend Enum FileFlags As Long
            eIncludeRepError = &H800000L
            eExcludeRepError = &H1000000L
            eDiveRepError = &H2000000L
        End Enum
    End Class

    ''' <summary>Job option bits of a relation's flags (value ours, the next after
    ''' SureSyncEnums.RelationFlags').</summary>
    Friend Class SureSyncJobs
        <Flags> Friend Enum JobOptFlags As Long
            optRuleNoSubdirs = &H400L
        End Enum
    End Class

    ''' <summary>The options of a new database context (its deadlock priority argument).</summary>
    Friend Enum OpenContextFlagTypes As Integer
        None = 0
    End Enum

    ''' <summary>A rule's PermissionMask when it asks for no permissions.</summary>
    Friend Class CurrentUserSecurity
        Friend Enum SecurityAttrib As Integer
            [Nothing] = 0
        End Enum
    End Class

    ''' <summary>Groups of a journal event's USN reasons: a rename (old or new name) and a change
    ''' of times or attributes.</summary>
    <Flags> Friend Enum EnumMonReasons As Integer
        JrnlEventRenole = SPIEnums.USN_ReasonCodes.USN_REASON_RENAME_OLD_NAME Or SPIEnums.USN_ReasonCodes.USN_REASON_RENAME_NEW_NAME
        JrnlEventRetime = SPIEnums.USN_ReasonCodes.USN_REASON_BASIC_INFO_CHANGE
    End Enum
End Namespace

Namespace SyncFilesRoot
    Friend Module WorkerKeys
        ''' <summary>The Guid that a schedule's JobKey (a string in the model) holds; Guid.Empty when it holds none.</summary>
        Friend Function JobKeyGuid(ByVal JobKey As String) As Guid
            Return If(String.IsNullOrEmpty(JobKey), Guid.Empty, New Guid(JobKey))
        End Function
    End Module
End Namespace

Namespace SyncFilesRoot
    Friend Module WorkerProgram
        ''' <summary>This program's id (MELRADEXProgramIds), as the database's queries take it.</summary>
        Friend ReadOnly Property g_ProgId As Integer
            Get
                Return CInt(cSPI.MELRADEXProgramId)
            End Get
        End Property
    End Module
End Namespace

Namespace SyncFilesRoot
    Partial Friend Class RootPathItem
        ''' <summary>The root's path with its agent, as QualifiedRootPath gives it.</summary>
        ReadOnly Property FilePathItemSimple(ByVal SuppressLocal As Boolean) As String
            Get
                Return QualifiedRootPath(SuppressLocal)
            End Get
        End Property

        ''' <summary>The item is one of its job's roots, not a backup root.</summary>
        ReadOnly Property IsRoot As Boolean
            Get
                Return Not m_RootPathRow.IsBackupRoot
            End Get
        End Property
    End Class
End Namespace

Namespace SyncFilesRoot
    Partial Friend Class NodeItem
        ''' <summary>True when the current entry, a folder, was found on the root: its cache entry on that root is a directory.</summary>
        Friend Function DirFoundOnRoot(ByVal RootItem As RootPathItem) As Boolean
            Dim Entry As FileCacheEntry = If(RootItem.RootCacheEntry Is Nothing, Nothing, RootItem.RootCacheEntry.FileCacheEntry)
            Return Entry IsNot Nothing AndAlso Entry.Directory
        End Function

        ''' <summary>The FileActions rows of the files in this node's file list.</summary>
        Friend ReadOnly Property FileActions As List(Of SyncSQLDBLib.FileAction)
            Get
                SyncLock m_FileList
                    Return (From f In m_FileList.Values Where f.FileActionsRow IsNot Nothing Select f.FileActionsRow).ToList
                End SyncLock
            End Get
        End Property

        ''' <summary>The FileHistory rows that this node's file list holds, on every root.</summary>
        Friend ReadOnly Property FileHistories As List(Of SyncSQLDBLib.FileHistory)
            Get
                SyncLock m_FileList
                    Return (From f In m_FileList.Values, r In f.CacheByRoot, e In r.FileCacheEntries
                            Where e.FileHistoryRow IsNot Nothing Select e.FileHistoryRow).ToList
                End SyncLock
            End Get
        End Property
    End Class

    Partial Friend Class RootPathSet
        ''' <summary>The job's roots, for queries that join them by RootPathId.</summary>
        Friend ReadOnly Property RootPathQuery As IEnumerable(Of RootPathItem)
            Get
                Return RootPathDictionary.Values
            End Get
        End Property
    End Class
End Namespace
