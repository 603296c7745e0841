' Runs one schedule, real-time monitor or stand-alone job package as an ordered set of relations,
' from reading the schedule and relation rows through per-relation processing to the closing
' statistics and rescheduling. InitializeRelSet must run first: it reads the database, sets up
' logging and tracing, fills m_JobList (slot 0 unused, relations from slot 1) and m_RelationIds,
' and may run the start script. Callers then step through relations with NextRelationToProcess or
' the default JobItem property. Completed writes statistics, runs the end script, updates the
' schedule row and tears down through Destructor. Much shared state lives in globals such as
' cSyncCommon, cProgress and JobSet.
Imports System.Data.Entity.Core
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports SyncCommonLib
Imports SyncQMgrLib
Imports SyncSQLDBLib
Imports SyncLicenseLib
Imports SyncObjSecurityLib
Imports SPIComConfigLib
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdBaseWLib
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SPIStdEnumLib.SPIEnums
Imports SPIStdEnumLib.MFTEnums
Imports QuaroTo
Imports SPIComServiceSetLib
Imports System.Data
Imports System.Data.Entity
Imports WelreRix

Namespace SyncFilesRoot
''' <summary>
''' Holds the relation list for one run plus the byte counters that feed WriteStatistics. Dispose
''' resets a preview or test schedule row, calls Destructor and asks every journal-connected agent
''' to remove its job.
''' </summary>
Friend Class JobItemsSet
    Implements IDisposable

    Const ModuleName As String = "JobItemsSet"

    ''' <summary>
    ''' Describes a start or end script built by LoadScripts. Wait is in seconds and is set only for
    ''' the start script, as is IsStartScript. An end script therefore runs locally with no shell
    ''' timeout, and remotely it is sent as a plain script request rather than a start-script
    ''' request.
    ''' </summary>
    Private Class ScriptData
        Public Property Path As String
        Public Property Name As String
        Public Property Wait As Double
        Public Property IsRemote As Boolean
        Public Property IsStartScript As Boolean
    End Class

    ''' <summary>
    ''' Both stay Nothing when the schedule has no script text or the run mode blocks scripts, and
    ''' then RunStartScript and RunEndScript do nothing.
    ''' </summary>
    Private m_ScriptStart As ScriptData
    Private m_ScriptEnd As ScriptData

    ''' <summary>
    ''' Index 0 is a placeholder added by the constructor, so relation N lives at index N and
    ''' matches m_RelationIds(N - 1). A slot holds Nothing until its relation is loaded and again
    ''' after CloseRelation or Destructor. The JobItem property, CloseRelation and Destructor write
    ''' slots under LockJobList, while InitializeRelSet writes them under cSyncCommon.LockTables.
    ''' </summary>
    Private m_JobList As New List(Of JobItem)
    ''' <summary>
    ''' Zero-based relation ids in JobStep order. RelIndexFromRelationId and the JobItem property
    ''' translate between this list and the one-based m_JobList.
    ''' </summary>
    Private m_RelationIds As New List(Of Integer)

    ''' <summary>
    ''' Number of relations in the run. A nonzero value makes the next InitializeRelSet call run
    ''' Destructor first, and it also enables the cleanup block in Dispose. Completed and Destructor
    ''' set it back to 0.
    ''' </summary>
    Private m_NumRelItems As Integer
    Private m_Initialized As Boolean
    ''' <summary>
    ''' Copied from the schedule. Completed reads a negative value as a minimum error level and any
    ''' other value as a maximum error level for running the end script.
    ''' </summary>
    Private m_MaxErrorForScript As Integer
    ''' <summary>
    ''' One-based index of the relation being processed. The value -1 means InitializeRelSet has not
    ''' set it, and NextRelationToProcess throws in that state. The value 0 means the list has been
    ''' walked to its end.
    ''' </summary>
    Private m_ActiveRelIdx As Integer = -1
    ''' <summary>
    ''' Guards slot writes to m_JobList and the RelationNames entries made by the JobItem property.
    ''' InitializedJobs takes its snapshot under it.
    ''' </summary>
    Public LockJobList As New SPIMutexTraced("LockJobList")
    Public Name As String
    Public RelationAborted As Boolean
    Public DefFilterFileSize As Long ' this is the FilterFileSize from the schedule definition record
    Public PriorityDefs As PriorityDefinitions
    Public MonitorDefIndex As Integer
    Public FTPPathInJob As Boolean

    ''' <summary>
    ''' Of these counters, only NumFullScans and NumSubfolderScans are read in this class. They are
    ''' summed in the monitor's closing statistics.
    ''' </summary>
    Public NumJrnlProcessed As Integer
    Public NumJrnlSkipped As Integer
    Public NumFullScans As Integer
    Public NumSubfolderScans As Integer
    Public NumFolderScans As Integer
    Public NumFileRetriesQueued As Integer
    Public Property HasArchiveRoots As Boolean
    Public Property HasBackupRoots As Boolean


    ''' <summary>
    ''' Running byte totals that ProcessClosingLogEntries and LogBetweenIntervals pass to
    ''' WriteStatistics. LogBetweenIntervals zeroes them when ClearStats is True, so after such a
    ''' call they count only from that point on.
    ''' </summary>
    Public BytesDeleted As Long
    Public SourceBytes As Long
    Public SourceBytesForDelta As Long
    Public LocalDeltaBytes As Long
    Public DeltaModeBytes As Long
    Public BytesTransmitted As Long

    Public SchedServerName As String = ""
    Private _EOJAlertRecord As Alert
    Public Property EOJAlertRecord As Alert
        Get
            Return _EOJAlertRecord
        End Get
        Set(value As Alert)
            _EOJAlertRecord = value   ' we do not clone this as we normally will use a variable

        End Set
    End Property
    ''' <summary>
    ''' Maps relation id to display name. Each entry is set to "Unknown" before InitializeRelation
    ''' and replaced with the job's name only after a successful initialization, so a failed
    ''' relation keeps "Unknown". Destructor does not clear this dictionary.
    ''' </summary>
    Public RelationNames As New Dictionary(Of Integer, String)
    Private _SchedFlags As SchedulesFlags

    ''' <summary>
    ''' Assigning the flags also sets the global product id. The enterprise flag wins when both
    ''' edition flags are set. With neither flag set, the product id keeps whatever value it already
    ''' had.
    ''' </summary>
    Public Property SchedFlags As SchedulesFlags
        Get
            Return _SchedFlags
        End Get
        Set
            _SchedFlags = Value
            If _SchedFlags And SchedulesFlags.Flags_EnterpriseEdition Then
                cSPI.MELRADEX_ProductId = SPIBase.ProductIds.ProductId_SureSync_Ent
            ElseIf _SchedFlags And SchedulesFlags.Flags_AtlantaProEdition Then
                cSPI.MELRADEX_ProductId = SPIBase.ProductIds.ProductId_AtlantaPro_Ent
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tests one bit of SchedFlags. For example, flags holding only Flags_WriteFileStatistics give
    ''' True, and Flags_None gives False.
    ''' </summary>
    Public ReadOnly Property WriteFileStatistics As Boolean
        Get
            Return ((SchedFlags And SchedulesFlags.Flags_WriteFileStatistics) <> 0)
        End Get
    End Property

    Private m_EventId As Integer

    ''' <summary>
    ''' Each read increments the counter and returns the new value, starting at 1. Reading it from a
    ''' watch window or a log line therefore uses up an event number. WriteStatistics reads it once
    ''' per row, so EventNum runs 1, 2, 3 within one instance.
    ''' </summary>
    Public ReadOnly Property NextJobStatisticsEventId() As Integer
        Get
            m_EventId += 1
            Return m_EventId
        End Get
    End Property

    ''' <summary>
    ''' Passed through to SyncScheduling.RescheduleSQL by UpdateStatusAndReschedule, for the product
    ''' category whose schedules have SQL differential and log child rows.
    ''' </summary>
    Public Property ForceFullSQLBackup As Boolean


    ''' <summary>
    ''' Returns True only when it reaches its final steps. Any exception is logged as a job
    ''' initialization error and the result stays False. A failed job-package relation or a
    ''' monitored relation without monitored paths also returns False. JobRequestedTracing comes
    ''' back True when the schedule's trace flag started the log. With LoadRelation False the id
    ''' lists are filled but every m_JobList slot stays empty, to be loaded later through the
    ''' JobItem property.
    ''' </summary>
    Friend Function InitializeRelSet(ByVal Id As Integer, ByVal LoadRelation As Boolean, Optional ByRef JobRequestedTracing As Boolean = False) As Boolean
        ' A Static local in an instance method keeps its value for the life of this object. The
        ' initialization task and the monitor's schedule and desktop-folder setup therefore run on
        ' the first uninitialized call only, and nothing resets the flag.
        Static m_Initializing As Boolean
        Dim EnterId As Integer

        Try
            Dim Initialized As Boolean

            EnterId = cSPI.SPIEnter("JobItemsSet.InitializeRelSet")
            ' Initialized is copied before Destructor clears m_Initialized, so a re-initialization
            ' still takes the already-initialized branches. The monitor status check runs, while
            ' the start script, interval-end cancel and daily-termination setup are skipped.
            Initialized = m_Initialized
            JobRequestedTracing = False
            ' Trace and TestAndTrace both become Trace from here on. Forcing Initialized to False
            ' reruns the first-time setup without calling Destructor, so the relation already
            ' loaded in slot 1 is reused further down.
            If SyncRunMode = SyncRunModes.Trace OrElse SyncRunMode = SyncRunModes.TestAndTrace Then
                SyncRunMode = SyncRunModes.Trace
                Initialized = False
            ElseIf m_NumRelItems > 0 Then
                Destructor() ' release stuff so we can reinit the relationship more or less from scratch
            End If
            CurJobItem = Nothing

            ' One read-committed context serves every query in this method. Most reads use
            ' AsNoTracking, so the monitor status change below is written with a direct SQL UPDATE
            ' rather than SaveChanges.
            Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                If Not Initialized Then

                    ' The safe maximum date means no daily termination applies unless the
                    ' Flags_SchedLogic branch below sets a real time.
                    DailyTermTime = SPIBase.DBDateSafeMax
                    If Not m_Initializing Then

                        cProgress.StartInitTask(SPI_Msg(SyncFilesMsgId.StartInitTask_Job), True)

                        If SyncObjType = SyncObjectTypes.Monitor Then
                            Dim sched As Schedule

                            ' A monitor reads its schedule here for the locking, restore and mail
                            ' flags. A missing row throws an ApplicationException, whereas the
                            ' later lookups attach an SPI error and raise it.
                            sched = EntityHelper.ExecuteLinqQuery(Function() (From s In sdba.Schedules.AsNoTracking
                                                                              Where s.ScheduleId = cSyncCommon.ScheduleId
                                                                              Select s).FirstOrDefault,  ' there cannot be more than one refreshed on job defn # (at offset zero)
                                                                  "SchedulesRow")
                            If sched Is Nothing Then Throw New ApplicationException(String.Format(SPI_Msg(SyncFilesMsgId.ScheduleNoLongerExists), cSyncCommon.ScheduleId))
                            SchedFlags = sched.Flags
                            If SchedFlags And SchedulesFlags.Flags_Locking Then
                                ' A lock controller is created only when the schedule requests
                                ' locking, and the status package is flagged so progress clients
                                ' see it.
                                g_LockingController = New LockingController
                                cProgress.CurrentStatusFlags = cProgress.CurrentStatusFlags Or Global.MELRADEXFileIOShared.StatusPackage.StatusPkg_Flags.StatusPkg_Flags_Locking
                            End If

                            If SchedFlags And SchedulesFlags.Flags_SureSyncIsRestore Then cProgress.CurrentStatusFlags = cProgress.CurrentStatusFlags Or Global.MELRADEXFileIOShared.StatusPackage.StatusPkg_Flags.StatusPkg_Flags_Restore
                            Dim desktopfldr As DesktopFolder = EntityHelper.ExecuteLinqQuery(Of DesktopFolder)(Function() (From r In sdba.DesktopFolders.AsNoTracking Where r.DesktopFolderId = sched.DesktopFolderId Select r _
                                                                                                    ).FirstOrDefault, "DesktopFolderInfo")
                            ' The schedule's DesktopFolderId must match a folder row; otherwise
                            ' this dereference throws and initialization returns False through the
                            ' Catch.
                            DesktopFolderName = desktopfldr.FolderName
                            If (desktopfldr.Flags And DesktopFolderFlags.Flags_SendMailUponStart) Then cProgress.CurrentStatusFlags = cProgress.CurrentStatusFlags Or Global.MELRADEXFileIOShared.StatusPackage.StatusPkg_Flags.StatusPkg_Flags_MailStart
                            If (desktopfldr.Flags And DesktopFolderFlags.Flags_SendMAilUponStop) Then cProgress.CurrentStatusFlags = cProgress.CurrentStatusFlags Or Global.MELRADEXFileIOShared.StatusPackage.StatusPkg_Flags.StatusPkg_Flags_MailStop

                            ' now get messaging stuff
                            If Len(sched.Description) > 0 Then
                                ' Start and stop prompt messages are parsed from the schedule
                                ' description first. The desktop folder description is parsed only
                                ' when neither prompt was found there.
                                cProgress.CurrentStatus.JobStatus.ParseStartStopMessages(sched.Description)
                            End If
                            If Len(cProgress.CurrentStatus.JobStatus.PromptForStartMessage) = 0 AndAlso Len(cProgress.CurrentStatus.JobStatus.PromptForStopMessage) = 0 Then
                                cProgress.CurrentStatus.JobStatus.ParseStartStopMessages(desktopfldr.FolderDescription)
                            End If
                        End If
                        ' If we get here twice, we do not want to start the initialization task twice, so this setting is special.
                        m_Initializing = True
                    End If
                ElseIf SyncRunMode = SyncRunModes.Trace AndAlso SyncObjType = SyncObjectTypes.RTM_JobPackage Then
                    LogJobStart(Id)
                End If

                If SyncObjType = SyncObjectTypes.RTM_JobPackage Then
                    ' Read-only relations are excluded, so a read-only relation id is reported
                    ' with the job-no-longer-exists error, just like a missing one.
                    Dim relation As RelationJob = EntityHelper.ExecuteLinqQuery(Function() (From s In sdba.RelationJobs.AsNoTracking
                                                                                            Where s.RelationId = Id AndAlso (s.Flags And RelationJobFlags.RelJob_Flags_ReadOnly) = 0
                                                                                            Select s).FirstOrDefault,  ' there cannot be more than one refreshed on job defn # (at offset zero)
                                                     "JobsRow")
                    If relation Is Nothing Then
                        cSPI.SPI_ErrAttach(SyncWErrorMsgs.SyncW_ScheduleNoLongerExists, SPI_Msg(SyncFilesMsgId.JobNoLongerExists, {CStr(Id)}), False, SPIBase.EventError.err_None, False, SPIBase.EventSeverity.sev_None, SPIBase.EventCategory.evc_Internal)
                        cSPI.SPI_ErrRaise()
                    End If
                    Name = relation.RelationName
                    ServiceSet.TraceTitle = Name
                    cSPI.cSPILog.Title = Name
                    ' A stand-alone job package has no schedule row of its own, so flags and the
                    ' default filter size are reset rather than read.
                    SchedFlags = SchedulesFlags.Flags_None
                    DefFilterFileSize = 0
                    cSPI.cSPILog.InsertMsg("Initializing stand-alone Job=" & Name, True)
                    cSPI.cSPILog.InsertMsg("Starting Job: " & Name, True)
                Else
                    Dim sched As Schedule

                    sched = EntityHelper.ExecuteLinqQuery(Function() (From s In sdba.Schedules.AsNoTracking
                                                                      Where s.ScheduleId = cSyncCommon.ScheduleId
                                                                      Select s).FirstOrDefault,  ' there cannot be more than one refreshed on job defn # (at offset zero)
                                              "SchedulesRow")
                    ' A missing schedule row raises the SPI error, which the Catch below logs as
                    ' an initialization failure with a False result.
                    If sched Is Nothing Then
                        cSPI.SPI_ErrAttach(SyncWErrorMsgs.SyncW_ScheduleNoLongerExists, SPI_Msg(SyncFilesMsgId.ScheduleNoLongerExists, {CStr(cSyncCommon.ScheduleId)}), False, SPIBase.EventError.err_None, False, SPIBase.EventSeverity.sev_None, SPIBase.EventCategory.evc_Internal)
                        cSPI.SPI_ErrRaise()
                    End If
                    cSyncCommon.SchedLastStarted = sched.LastStarted
                    ' Behavior change. Prior to SureSync version 7, all E-mail was optionally sent at the start
                    '           and then optionally sent again at the end of the job. Now we are guaranteed to never send the first
                    '           so there is no possibility of a duplicate E-mail.
                    SchedPriorityIdx = sched.PriorityId
                    Name = sched.ScheduleName
                    ' OverrideSQLBkupType, when it is not -1, takes precedence over the schedule's
                    ' backup-type flags. For example, an override of SQLDiff turns the name
                    ' "Nightly" into "Nightly (SQL Differential)", and any override that is
                    ' neither differential nor log appends " (SQL Full)".
                    If sched.Flags And SchedulesFlags.Flags_CustomSQLBackup Then
                        If OverrideSQLBkupType <> -1 Then
                            If OverrideSQLBkupType = SQLBackupTypes.SQLDiff Then
                                Name &= " (SQL Differential)"
                            ElseIf OverrideSQLBkupType = SQLBackupTypes.TransactionLog Then
                                Name &= " (SQL Log)"
                            Else
                                Name &= " (SQL Full)"
                            End If
                        ElseIf sched.Flags And SchedulesFlags.Flags_SQLTransactionLogBkupType Then
                            Name &= " (SQL Log)"
                        ElseIf sched.Flags And SchedulesFlags.Flags_SQLDiffBkupType Then
                            Name &= " (SQL Differential)"
                        Else
                            Name &= " (SQL Full)"
                        End If

                    End If
                    ServiceSet.TraceTitle = Name
                    cSPI.cSPILog.Title = Name
                    SchedFlags = sched.Flags
                    m_MaxErrorForScript = sched.MaxErrorForScript
                    DefFilterFileSize = sched.FilterFileSize
                    ' Each logging flag only adds bits to ServiceSet.LogDetailLevel. No bits are
                    ' removed, so detail levels already present stay on, and the combined value is
                    ' then copied to the log.
                    If (sched.Flags And SchedulesFlags.Flags_LoggingDaemons) <> 0 Then ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or LogDetailLevels.logDeamon
                    If (sched.Flags And SchedulesFlags.Flags_LoggingDetail) <> 0 Then ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or LogDetailLevels.logService Or LogDetailLevels.logDetail Or LogDetailLevels.logWriteMsgs
                    If (sched.Flags And SchedulesFlags.Flags_LoggingQManager) <> 0 Then ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or LogDetailLevels.logQMgr
                    If (sched.Flags And SchedulesFlags.Flags_LoggingMemory) <> 0 Then
                        ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or LogDetailLevels.logMemory
                        cSPI.cSPILog.MemoryStatsStart()
                    End If
                    cSPI.cSPILog.DetailLevel = ServiceSet.LogDetailLevel

                    ' A custom log folder applies outside the prcat_MFT category when it is
                    ' non-empty, differs from the current folder ignoring case, and is not a bare
                    ' backslash.
                    If cSPI.ProductCategory <> SPIBase.ProductCategories.prcat_MFT AndAlso Len(sched.LogPath) > 0 AndAlso
                            sched.LogPath.ToUpperInvariant <> cSPI.cSPILog.LogFolder.ToUpperInvariant AndAlso sched.LogPath <> "\" Then
                        ' Both sides get a trailing backslash and are compared case-insensitively,
                        ' so "C:\Logs" and "c:\logs\" count as the same folder and do not restart
                        ' the log. An open log is stopped and restarted in the new folder, while a
                        ' closed log only has its folder changed.
                        If cSPI.cSPILog.LogIsOpen AndAlso Not cSPI.SPI_BackslashAtEnd(cSPI.cSPILog.LogFolder).Equals(cSPI.SPI_BackslashAtEnd(sched.LogPath), StringComparison.InvariantCultureIgnoreCase) Then
                            Dim PrevLogFolder As String = ""
                            PrevLogFolder = If(cSPI.cSPILog.LogFolder, "")
                            cSPI.cSPILog.LogStop()
                            cSPI.cSPILog.LogFolder = sched.LogPath
                            cSPI.cSPILog.LogStart()
                            cSPI.cSPILog.InsertMsg("Trace restarted because location changed from path=" & PrevLogFolder, True)
                        Else
                            cSPI.cSPILog.LogFolder = sched.LogPath
                        End If
                    End If

                    ' Zero or negative levels in the schedule leave the current global filter and
                    ' event-log level unchanged.
                    If sched.LoggingLevel > 0 Then cSyncCommon.LogEventFilter = sched.LoggingLevel
                    If sched.EventLogLevel > 0 Then cSyncCommon.NTLogLevel = sched.EventLogLevel
                    ' Flags_TraceRTLwContent only changes how job, I/O and journal tracing start,
                    ' and it has no effect unless one of those trace flags is also set.
                    ' Lock-driver tracing takes precedence over journal tracing when both flags
                    ' are set.
                    If sched.Flags And SchedulesFlags.Flags_TraceJob Then
                        JobRequestedTracing = True
                        If sched.Flags And SchedulesFlags.Flags_TraceRTLwContent Then
                            cSPI.cSPILog.LogStart(True, , 1000)
                        Else
                            cSPI.cSPILog.LogStart()
                        End If
                    End If
                    If sched.Flags And SchedulesFlags.Flags_TraceIOJob Then
                        If sched.Flags And SchedulesFlags.Flags_TraceRTLwContent Then
                            ServiceSet.TraceIOJob = SPIFileIOShared.RequestTrace.RequestTypes.traceTypeOnWithContentDumps
                        Else
                            ServiceSet.TraceIOJob = SPIFileIOShared.RequestTrace.RequestTypes.traceTypeOn
                        End If
                    End If
                    If sched.Flags And SchedulesFlags.Flags_TraceLockDriver Then
                        ServiceSet.TraceLockDriver = True
                    ElseIf sched.Flags And SchedulesFlags.Flags_TraceRTJ Then
                        If sched.Flags And SchedulesFlags.Flags_TraceRTLwContent Then
                            ServiceSet.TraceJrnlJob = SPIFileIOShared.RequestTrace.RequestTypes.traceTypeOnWithContentDumps
                        Else
                            ServiceSet.TraceJrnlJob = SPIFileIOShared.RequestTrace.RequestTypes.traceTypeOn
                        End If
                    End If
                    cSPI.cSPILog.InsertMsg("Command line: " & Command(), True)
                    ' RetryWait is in seconds, and zero becomes 300 seconds, the same unit the
                    ' retry logic in UpdateStatusAndReschedule uses with AddSeconds.
                    PathRetryWait = sched.RetryWait
                    If PathRetryWait = 0 Then PathRetryWait = 300
                    If SyncObjType = SyncObjectTypes.Monitor Then
                        cSPI.cSPILog.InsertMsg("Initializing Real-Time Monitor=" & Name, True)
                    Else
                        cSPI.cSPILog.InsertMsg("Initializing Schedule=" & Name, True)
                    End If

                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("PriorityId={0}, SchedFlags={1}", SchedPriorityIdx, SchedFlags), True)

                    If Initialized Then
                        If SyncObjType = SyncObjectTypes.Monitor Then
                            ' On a re-initialization, a monitor on Hold is returned to the queue
                            ' and cancelled as an operator cancel. A monitor between intervals is
                            ' switched to Busy with a direct UPDATE and the change is broadcast.
                            ' Any other status is left alone.
                            Select Case sched.Status

                                Case ScheduleStatus_Hold
                                    ReturnToQueue = True
                                    ReturnToQueueRetryReason = SPIBase.EventCategory.evc_Queue
                                    ReturnToQueueReason = String.Format(SPI_Msg(SyncQMgrMsgId.MonitorMarkedAsOnHoldStatus), SyncObjTypeName)
                                    cSyncWatch.CancelJob(SyncStsTypes.stsCanceled_Operator)

                                Case ScheduleStatus_BetweenIntervals
                                    sched.Status = ScheduleStatus_Busy
                                    cSPI.cSPILog.InsertMsg("Schedule/Real-Time Monitor Status=" & sched.Status, True)
                                    cSyncDBAccess.ExecuteSqlCommand(sdba, "Update Schedules Set Status=@P0 " _
                                           & "Where ScheduleId=@P1 ", sched.Status, sched.ScheduleId)
                                    cProgress.SendRecScheduleChanged(sched)
                            End Select
                        End If
                    Else
                        ' First-time setup only. For example, with a termination time of 18:00 and
                        ' initialization at 19:30, today's 18:00 has passed, so DailyTermTime
                        ' becomes tomorrow at 18:00. Initialization at 09:00 keeps today at 18:00.
                        CancelCopiesAtIntervalEnd = ((sched.Flags And SchedulesFlags.Flags_CancelAtIntervalEnd) <> 0)
                        If sched.Flags And SchedulesFlags.Flags_SchedLogic Then
                            Dim Today As Date
                            Today = DateAndTime.Today
                            DailyTermTime = Today.AddSeconds(sched.Terminate.TimeOfDay.TotalSeconds)
                            If DailyTermTime <= Now Then DailyTermTime = DailyTermTime.AddDays(1)
                        End If

                        If SyncObjType = SyncObjectTypes.Monitor Then
                            LogJobStart(-1)
                        End If
                    End If

                End If

                ' A zero ExecId stops initialization here. It is reported with the
                ' schedule-no-longer-exists message carrying the id passed in.
                If cSyncCommon.ExecId = 0 Then
                    cSPI.SPI_ErrAttach(SyncWErrorMsgs.SyncW_ScheduleNoLongerExists, SPI_Msg(SyncFilesMsgId.ScheduleNoLongerExists, {CStr(Id)}), False, SPIBase.EventError.err_None, False, SPIBase.EventSeverity.sev_None, SPIBase.EventCategory.evc_Internal)
                    cSPI.SPI_ErrRaise()
                End If

                ' at this point we initialize the progress monitor
                cProgress.StartJob()

                ' In trace mode the lists are not rebuilt: slot 1 from the earlier load becomes
                ' the current job and only the start is logged. Priority definitions, scripts and
                ' relation lists keep their earlier state.
                If SyncRunMode = SyncRunModes.Trace Then
                    CurJobItem = m_JobList(1)
                    m_ActiveRelIdx = 1
                    cSPI.cSPILog.InsertMsg("Starting Job: " & Name, True)
                    If SyncObjType = SyncObjectTypes.RTM_JobPackage Then
                        LogJobStart(CurJobItem.RelationId)
                    Else
                        LogJobStart(-1)
                    End If

                Else
                    ' The schedule's PriorityId is replaced by its index in the freshly loaded
                    ' definitions, so from here on SchedPriorityIdx holds an index, not an id.
                    PriorityDefs = New PriorityDefinitions
                    PriorityDefs.Initialize()
                    SchedPriorityIdx = PriorityDefs.IdToIndex(SchedPriorityIdx)

                    LoadScripts()

                    cProgress.StartInitTask(SPI_Msg(SyncFilesMsgId.LoadRelations), True)

                    Dim listJobDefns As List(Of JobDefinition) = Nothing
                    ' For example, job package Id 17 sets ScheduleId to -17 with an empty JobKey.
                    ' It gets exactly one slot after placeholder slot 0, and WriteStatistics later
                    ' stores the negative id as 0.
                    If SyncObjType = SyncObjectTypes.RTM_JobPackage Then
                        cSyncCommon.ScheduleId = 0 - Id  ' SchedulerService makes this a negative number that we detect during daily maintenance/in ExecRequests
                        cSyncCommon.JobKey = Guid.Empty
                        m_NumRelItems = 1
                        For J = 1 To m_NumRelItems
                            m_JobList.Add(Nothing)
                        Next
                        m_RelationIds.Add(Id)
                        RelationIdList.Add(Id)
                    Else
                        ' Id was sent to this routine to be the Id of the Schedule or one-off Job Package = to cSyncCommon.ScheduleId
                        cSyncCommon.ScheduleId = Id
                        EOJAlertRecord.ScheduleId = Id
                        m_ActiveRelIdx = 1

                        ' The schedule row is read again here to pick up its JobKey and scheduling
                        ' server; unlike the earlier lookups, this read is not checked for
                        ' Nothing.
                        Dim schedule As Schedule = EntityHelper.ExecuteLinqQuery(Function() (From pri In sdba.Schedules.AsNoTracking
                                                                                             Where pri.ScheduleId = cSyncCommon.ScheduleId
                                                                                             Select pri).FirstOrDefault,
                                                                                 "SchedulesRow")


                        cSyncCommon.JobKey = JobKeyGuid(schedule.JobKey)
                        SchedServerName = schedule.SchedServer

                        ' define all jobs in one job package
                        listJobDefns = EntityHelper.ExecuteLinqQuery(Of List(Of JobDefinition))(Function() (From j In sdba.JobDefinitions.AsNoTracking
                                                                                                            Where j.ScheduleId = cSyncCommon.ScheduleId
                                                                                                            Order By j.JobStep
                                                                                                            Select j).ToList, "JobDefinitionsRows")

                        ' The slot count equals the number of job definitions. A schedule with no
                        ' definitions gets no slots, so m_NumRelItems is 0 and the first
                        ' NextRelationToProcess call returns Nothing.
                        m_NumRelItems = listJobDefns.Count

                        For I = 1 To m_NumRelItems
                            m_JobList.Add(Nothing)
                        Next
                        ' Monitors add every relation to RelationIdList, while schedules add only
                        ' the first relation in JobStep order.
                        For Each JobDefinition As JobDefinition In listJobDefns
                            m_RelationIds.Add(JobDefinition.RelationId)
                            If SyncObjType = SyncObjectTypes.Monitor Then
                                RelationIdList.Add(JobDefinition.RelationId)
                            ElseIf RelationIdList.Count = 0 Then
                                RelationIdList.Add(JobDefinition.RelationId)
                            End If
                        Next
                    End If

                    ' this is the list of servers we likely will need to connect to for service configuration information
                    Dim FinalServerIdList As List(Of Integer) = EntityHelper.ExecuteLinqQuery(Of List(Of Integer))(Function() (From rp In sdba.RootPaths.AsNoTracking
                                                                                                                               Where m_RelationIds.Contains(rp.RelationId) AndAlso (rp.Flags And RootPathFlags.Flags_PrimarySource) = 0
                                                                                                                               Select rp.AgentId).Distinct.ToList, "AgentIdList")

                    For Each ServerId As Integer In FinalServerIdList
                        Dim ServerName As String
                        ServerName = ServerSet(ServerId).ServerName.ToUpperInvariant
                        If ServerName <> MachineName.LocalMachine.ComputerNameUpper AndAlso Not g_ServerNameList.Contains(ServerName) Then
                            g_ServerNameList.Add(ServerName)
                            ' Failed connections appear in Job restart because we no longer try to Find config for MFT Coms
                            ServiceSet.clsSPIComConfig.FindOrCreateServiceConfig(ServerName, "", AgentConfig_Flags.AgentFlags_Com, MFTEnums.BindingTypes.NetTCP, MFTEnums.EncryptionTypes.Transport, 0)
                        End If
                    Next
                    ' Once the name list holds any server, the local machine is added as well, so
                    ' it also gets a service config. When no name has been added, no config is
                    ' created for it.
                    If g_ServerNameList.Count > 0 AndAlso Not g_ServerNameList.Contains(MachineName.LocalMachine.ComputerNameUpper) Then
                        g_ServerNameList.Add(MachineName.LocalMachine.ComputerNameUpper)
                        ServiceSet.clsSPIComConfig.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerNameUpper, "", AgentConfig_Flags.AgentFlags_Com, MFTEnums.BindingTypes.NetTCP, MFTEnums.EncryptionTypes.Transport, 0)
                    End If

                    If SyncObjType = SyncObjectTypes.RTM_JobPackage Then

                        LogJobStart(Id)

                        If LoadRelation Then
                            m_ActiveRelIdx = 1
                            Dim JobItem As New JobItem
                            Using New SPIMutexWait(cSyncCommon.LockTables)
                                m_JobList(m_ActiveRelIdx) = JobItem
                                RelationNames(Id) = "Unknown"
                            End Using
                            ' For a job package, a failed relation ends initialization with False
                            ' and no current job, and m_Initialized is not set.
                            If Not JobItem.InitializeRelation(Me, Id, 1, AdjTime) Then
                                CurJobItem = Nothing
                                Return False
                            End If
                            Using New SPIMutexWait(cSyncCommon.LockTables)
                                RelationNames(Id) = JobItem.Name
                            End Using
                            CurJobItem = m_JobList(1)
                        End If
                    Else
                        Dim I As Integer = 1
                        For Each JobDefinition As JobDefinition In listJobDefns
                            Dim j As RelationJob = EntityHelper.ExecuteLinqQuery(Of RelationJob)(Function() (From pri In sdba.RelationJobs.AsNoTracking Where pri.RelationId = JobDefinition.RelationId AndAlso (pri.Flags And RelationJobFlags.RelJob_Flags_ReadOnly) = 0 Select pri).FirstOrDefault, "JobsRow")
                            ' A schedule logs its start once, before the first relation. The
                            ' relation id is attached only when the schedule has a single
                            ' relation; otherwise -1 is used.
                            If SyncObjType = SyncObjectTypes.Schedule AndAlso I = 1 Then
                                Dim RelIdToLog As Integer = -1
                                If listJobDefns.Count = 1 Then RelIdToLog = j.RelationId
                                LogJobStart(RelIdToLog)
                            End If
                            If LoadRelation Then
                                Dim JobItem As New JobItem
                                Using New SPIMutexWait(cSyncCommon.LockTables)
                                    m_JobList(I) = JobItem
                                    RelationNames(j.RelationId) = "Unknown"
                                End Using
                                ' For schedules and monitors, a failed relation is skipped. Its
                                ' slot keeps the JobItem, its name stays "Unknown", and loading
                                ' continues with the next index.
                                If Not JobItem.InitializeRelation(Me, j.RelationId, I, AdjTime) Then
                                    I += 1
                                    Continue For
                                End If
                                Using New SPIMutexWait(cSyncCommon.LockTables)
                                    RelationNames(j.RelationId) = JobItem.Name
                                End Using
                                ' A monitored relation with no monitored paths logs a critical
                                ' event and cancels the run as an operator cancel. It returns
                                ' before m_Initialized is set and before the start script can run.
                                If SyncObjType = SyncObjectTypes.Monitor AndAlso cSyncCommon.NumPathsMonitoredByRelation(RelationId:=j.RelationId) = 0 Then
                                    ' Relationship cannot be monitored
                                    cSPI.SPI_ErrClear()
                                    cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Critical, SPIBase.EventCategory.evc_RTMLackingMonitoredFolders, String.Format(SPI_Msg(SyncQMgrMsgId.NoMonitoredFolders), m_JobList(I).Name), , , True, , , , , m_JobList(I).RelationId, , , , , , , AlertFilter_FilterTypes.FilterType_Job)
                                    cSyncWatch.CancelJob(SyncStsTypes.stsCanceled_Operator)
                                    Return False ' do not come further down the code to mark any status as completed
                                End If
                            End If
                            I += 1
                        Next
                    End If

                End If

                ' Progress gets one step per relation, so a two-relation schedule shows two steps.
                cProgress.StepCount = m_NumRelItems    'setup the progress monitor with the appropriate number of steps

                cProgress.StartInitTask(SPI_Msg(SyncFilesMsgId.StartInitTask_Job), False)

                ' load all the filtering records for all the relationships we are going to process with this thread
                cSyncCommon.cAlertMessage.LoadAlertFilters(m_RelationIds)

                ' A TrialRun object exists only in Restore mode, and Destructor disposes it.
                If SyncRunMode = SyncRunModes.Restore Then
                    cTrialRun = New TrialRun
                End If
                ' The start script runs only on a first initialization and never here for
                ' monitors. Non-short-circuit And evaluates all three tests, which is harmless
                ' because none has side effects.
                If Not m_ScriptStart Is Nothing And Not Initialized And Not SyncObjType = SyncObjectTypes.Monitor Then
                    RunScript(m_ScriptStart)
                End If
                m_Initialized = True
                ' Assigning to the function name sets the return value to True, while the rest of
                ' the Using block still runs.
                InitializeRelSet = m_Initialized
                cProgress.BuildOfflinePathsMsg()

            End Using


        Catch ex As Exception
            ' Errors are attached and logged rather than rethrown, so callers see only the False
            ' result.
            SPI_AssertErrAttach(ex)
            cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Error, SPIBase.EventCategory.evc_Folder, String.Format(SPI_Msg(SyncFilesMsgId.JobInitError), SyncObjTypeName), , , , , , , , -1, , False, , , , , AlertFilter_FilterTypes.FilterType_Job)
        Finally
            cSPI.SPIExit(EnterId)
        End Try

    End Function

    ''' <summary>
    ''' Does nothing unless this run is a monitor. The new status goes to the schedule row and is
    ''' broadcast to clients.
    ''' </summary>
    Public Sub ChangeMonitorStatus(ByVal NewStatus As String)

        If SyncObjType = SyncObjectTypes.Monitor Then
            Dim EnterId As Integer
            Try
                EnterId = cSPI.SPIEnter("JobItemsSet.ChangeMonitorStatus")
                ' LockTables is held across the query, save and broadcast, and the Finally
                ' releases it.
                cSyncCommon.LockTables.WaitOne()


                Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                    ' This query is tracked (no AsNoTracking), so SaveChanges writes the Status
                    ' change. A missing row throws on the assignment, the Catch reports it, and
                    ' the status stays unchanged.
                    Dim schedule As Schedule = EntityHelper.ExecuteLinqQuery(Function() (From pri In sdba.Schedules
                                                                                         Where pri.ScheduleId = cSyncCommon.ScheduleId
                                                                                         Select pri).FirstOrDefault, "SchedulesRow")

                    schedule.Status = NewStatus
                    cSPI.cSPILog.InsertMsg("Schedule/Real-Time Monitor Status=" & schedule.Status, True)
                    cSyncDBAccess.SaveChanges(sdba)
                    cProgress.SendRecScheduleChanged(schedule)

                End Using

            Catch ex As Exception
                cSyncCommon.DebugNotify(ex)
            Finally
                cSPI.SPIExit(EnterId)
                cSyncCommon.LockTables.ReleaseMutex()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Connects to the scheduler servers before logging the start event. RelId -1 marks a start
    ''' that is not tied to one relation.
    ''' </summary>
    Private Sub LogJobStart(ByVal RelId As Integer)
        cProgress.ConnectToSchedulerServers(True)

        ' Ver joins SPI_ProductVersion with the file build number of the running assembly. An
        ' optional comment is appended after the process details.
        Dim JobStartMsg As String = $"'{Name}', by {UserIdStartingJob} on {MachineName.LocalMachine.ComputerName}. Process ID={WinAPIs.GetCurrentProcessId()}, OS={Environment.Version.Major}.{Environment.Version.Minor}, Ver={SPI_ProductVersion() & "." & FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileBuildPart}"
        If Len(JobStartComment) > 0 Then JobStartMsg &= String.Format(", Cmt='{0}'", JobStartComment)
        ' Preview runs log "Preview started"; every other mode uses the object type name, such as
        ' a schedule or monitor.
        If SyncRunMode = SyncRunModes.Preview Then
            cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_JobStart, "Preview started: " & JobStartMsg, Nothing, , True, MachineName.LocalMachine.ComputerName,,,, RelId)
        Else
            cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_JobStart, String.Format("{0} started: {1}", SyncObjTypeName, JobStartMsg), Nothing, , True, MachineName.LocalMachine.ComputerName,,,, RelId)
        End If
    End Sub

    ''' <summary>
    ''' Tears the run down in a fixed order: purge nodes, write the monitor's final interval, clear
    ''' preview rows, dispose jobs, run the end script, reschedule, and report completion to
    ''' progress. The closing log and Destructor run in the Finally, so they happen even when an
    ''' earlier step throws.
    ''' </summary>
    Public Sub Completed()
        Dim EnterId As Integer
        Try

            EnterId = cSPI.SPIEnter("JobItemsSet.Completed")
            CurJobItem = Nothing
            JobSet.PurgeObsoleteNodesForAllJobs(True)  ' this should eliminate more items from the list so our attached lists should be empty
            If SyncObjType = SyncObjectTypes.Monitor Then
                ' ClearStats False keeps the byte counters and relation statistics, so
                ' ProcessClosingLogEntries can still use them in the closing figures.
                If Not m_JobList(1) Is Nothing Then
                    Dim ClearStats As Boolean = False
                    LogBetweenIntervals(ClearStats)
                End If
            End If
            If SyncRunMode = SyncRunModes.Preview OrElse SyncRunMode = SyncRunModes.TestAndTrace OrElse SyncRunMode = SyncRunModes.Trace Then
                For Each item As JobItem In InitializedJobs
                    DeleteOldPreviewRecords(item.RelationId)
                Next
            End If

            If Not m_JobList Is Nothing Then
                ' InitializedJobs returns a snapshot list, so clearing m_JobList slots inside this
                ' loop does not disturb the enumeration. Each slot is found through the job's
                ' RelIndex. Slots holding uninitialized jobs are left for Destructor to dispose.
                For Each Job As JobItem In InitializedJobs
                    Job.Dispose()
                    m_JobList(Job.RelIndex) = Nothing
                Next
            End If
            ' With the count at zero, a later Dispose skips its block guarded by m_NumRelItems.
            m_NumRelItems = 0

            ' run end script
            If SyncObjType <> SyncObjectTypes.Monitor Then
                ' For example, m_MaxErrorForScript = -3 runs the end script only if
                ' MaxScriptErrorLevel is at least 3, while 2 runs it only if the level is at most
                ' 2. The level is then reset, so the next run starts clean.
                If m_MaxErrorForScript < 0 Then
                    If cSyncCommon.MaxScriptErrorLevel >= -m_MaxErrorForScript Then
                        RunEndScript()
                    End If
                Else
                    If cSyncCommon.MaxScriptErrorLevel <= m_MaxErrorForScript Then
                        RunEndScript()
                    End If
                End If
                cSyncCommon.MaxScriptErrorLevel = SPIBase.EventSeverity.sev_None
            End If

            ' Create a "log exit" record
            Dim NextExecution As Date = SPIBase.DBDateZero
            ' Job packages have no schedule row to update, so NextExecution stays DBDateZero for
            ' them.
            If SyncObjType <> SyncObjectTypes.RTM_JobPackage Then
                UpdateStatusAndReschedule(NextExecution)
            End If

            ' this call allows the passed-in relationship information to auto-complete, by specifying the number of items
            ' equal to the number we added when we started the relationship. All tasks should be 100% complete. Sending
            ' this item could cause the calling program to remove this relationship from the progress bar.
            cProgress.JobCompleted(NextExecution)

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            ' The inner Try ensures SPIExit runs even if the closing log or Destructor throws. The
            ' closing log runs before Destructor, which clears the schedule's busy state.
            Try
                ProcessClosingLogEntries()

                Destructor()
            Catch ex As Exception
                AssertDebugNotify(ex)
            Finally
                cSPI.SPIExit(EnterId)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Counts relations, not m_JobList entries, so it is one less than m_JobList.Count after a
    ''' first initialization.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_NumRelItems
        End Get
    End Property

    Public ReadOnly Property Initialized() As Boolean
        Get
            Return m_Initialized
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list under LockJobList holding only slots that are set, initialized, and have
    ''' Roots. Callers can therefore modify m_JobList while they iterate the result.
    ''' </summary>
    Public ReadOnly Property InitializedJobs As List(Of JobItem)
        Get
            Using New SPIMutexWait(LockJobList)
                InitializedJobs = (From j As JobItem In m_JobList Where j IsNot Nothing AndAlso j.Initialized AndAlso j.Roots IsNot Nothing Select j).ToList
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Returns the slot at Index, which may be Nothing. When the slot is empty, the set is
    ''' initialized and InitNewRel is True, the relation is loaded on demand. Index is one-based,
    ''' and 0 returns the placeholder.
    ''' </summary>
    Default Public ReadOnly Property JobItem(ByVal Index As Integer, Optional ByVal InitNewRel As Boolean = False) As JobItem
        Get

            If m_JobList(Index) Is Nothing AndAlso m_Initialized Then
                If InitNewRel Then
                    ' Index is one-based and m_RelationIds is zero-based, so index 2 reads
                    ' m_RelationIds(1).
                    Dim RelId As Integer = m_RelationIds(Index - 1)
                    Dim RelItem As New JobItem
                    Using New SPIMutexWait(LockJobList)
                        m_JobList(Index) = RelItem
                        ' Dictionary.Add requires the relation id not to be a key yet; otherwise
                        ' it throws an ArgumentException.
                        RelationNames.Add(RelId, "Unknown")
                    End Using
                    ' The name is replaced only on success. On failure the slot still holds the
                    ' new JobItem, and its name stays "Unknown".
                    If RelItem.InitializeRelation(Me, RelId, Index, AdjTime) Then
                        Using New SPIMutexWait(LockJobList)
                            RelationNames(RelId) = RelItem.Name
                        End Using
                    End If
                End If
            End If
            JobItem = m_JobList(Index)

        End Get

    End Property

    ''' <summary>
    ''' Filled by InitializeRelSet with every relation for a monitor, only the first for a schedule,
    ''' and the single id for a job package. Nothing in this class clears it.
    ''' </summary>
    Friend ReadOnly Property RelationIdList As New List(Of Integer)

    ''' <summary>
    ''' Adds placeholder slot 0 and prepares the end-of-job alert. A failure is attached and
    ''' rethrown, so no half-built set is returned.
    ''' </summary>
    Public Sub New()

        Dim EnterId As Integer

        Try
            EnterId = cSPI.SPIEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name)
            m_JobList.Add(Nothing) ' load job item zero
            ' The alert starts resolved with an empty message. ProcessClosingLogEntries appends
            ' statistics to Message and writes the alert only when Message is not empty.
            EOJAlertRecord = New Alert
            With EOJAlertRecord
                .AlertType = 10
                .DestRootId = 0
                .DisplayPath = ""
                .EventCategory = AlertEvents.Evt_Queue.CancelManualByOperator
                .EventSeverity = SPIBase.EventSeverity.sev_Info
                .EventTime = DateTime.UtcNow
                .FileName = ""
                .Flags = 0
                .IsResolved = True
                .LastError = 0
                .Message = ""
                .NodeId = 0
                .RelationId = 0
                .ReportTime = SPIBase.DBDateZero
                .ResolvedByUser = ""
                .ScheduleId = 0
                .SourceRootId = 0
            End With
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Each call closes the current relation and lazily loads the next one. For example, with slots
    ''' 0–2, a first call at index 1 closes 1 and returns slot 2. The next call closes 2, sets the
    ''' index to 0 and returns Nothing, and so do all later calls. Monitors and uninitialized sets
    ''' throw, and the Catch turns that into Nothing.
    ''' </summary>
    Public Function NextRelationToProcess() As JobItem
        Dim EnterId As Integer
        'zoek de volgende relatie die moet runnen en
        'return the selected relationship

        Try

            EnterId = cSPI.SPIEnter("JobItemsSet.NextRelationToProcess")

            If SyncObjType = SyncObjectTypes.Monitor Then
                Throw New ApplicationException("Routine invalid for a Real-Time Monitor.")
            End If
            If m_ActiveRelIdx = -1 Then
                Throw New ApplicationException("Job was not initialized.")
            End If

            ' deal with the end of the list
            If m_ActiveRelIdx >= m_JobList.Count Then
                m_ActiveRelIdx = 0
            End If

            If m_ActiveRelIdx > 0 Then
                ' The current relation is disposed before moving on, so only one relation is
                ' loaded at a time in this walk.
                CloseRelation(m_ActiveRelIdx)    ' unload object

                If m_ActiveRelIdx >= m_JobList.Count - 1 Then
                    ' bij het eind van de lijst terug gaan,
                    m_ActiveRelIdx = 0
                Else
                    m_ActiveRelIdx += 1
                    ' InitNewRel True loads the relation if its slot is empty, and the global rule
                    ' set follows the new current job.
                    CurJobItem = JobItem(m_ActiveRelIdx, True)
                    If Not CurJobItem Is Nothing Then
                        cRuleSet = CurJobItem.Rules
                    Else
                        Return Nothing
                    End If
                End If
            End If


            ' return the selected relationship
            If m_ActiveRelIdx <= 0 Then
                Return Nothing
            Else
                Return m_JobList(m_ActiveRelIdx)
            End If

        Catch ex As Exception
            AssertDebugNotify(ex)
            NextRelationToProcess = Nothing
        Finally
            cSPI.SPIExit(EnterId)
        End Try

    End Function

    ''' <summary>
    ''' Disposes and clears one slot, then disposes every server's VolumeSet so connection data is
    ''' rebuilt for the next relation. That step is skipped in trace mode, where slot 1 is reused.
    ''' </summary>
    Public Sub CloseRelation(ByVal Ordinal As Integer)
        ' bewaard dat we klaar is met dat relatie

        Dim EnterId As Integer

        Try
            EnterId = cSPI.SPIEnter("JobItemsSet.CloseRelation")
            CurJobItem = Nothing
            ' Dispose runs outside the lock, and only the slot clear is done under LockJobList.
            If Not m_JobList(Ordinal) Is Nothing Then
                m_JobList(Ordinal).Dispose()
            End If
            Using New SPIMutexWait(LockJobList)
                m_JobList(Ordinal) = Nothing
            End Using

            ' this basically uncaches all the network connection information we have that might be out of date and should be rebuilt
            If ServerSet IsNot Nothing AndAlso SyncRunMode <> SyncRunModes.Trace Then
                For Each server In ServerSet.Servers
                    If server.Volumes IsNot Nothing Then CType(server.Volumes, VolumeSet).Dispose() ' may not be any now, but there should be!
                Next
            End If

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes every loaded job, then clears slots 1 onward under LockJobList. Slot 0 and the list
    ''' length are kept. It also resets the schedule's busy state, clears the relation ids, disposes
    ''' the TrialRun and marks the set uninitialized. Errors are reported and do not propagate.
    ''' </summary>
    Private Sub Destructor()
        ' de objecten weer vrijgeven,

        Dim EnterId As Integer
        Dim item As JobItem
        Try
            EnterId = cSPI.SPIEnter("JobItemsSet.Destructor")
            CurJobItem = Nothing
            If Not m_JobList Is Nothing Then
                For Each item In m_JobList
                    If Not item Is Nothing Then
                        item.Dispose()
                    End If
                Next
            End If
            Using New SPIMutexWait(LockJobList)
                If Not m_JobList Is Nothing Then
                    For i As Integer = 1 To m_JobList.Count - 1
                        If Not m_JobList(i) Is Nothing Then
                            m_JobList(i) = Nothing
                        End If
                    Next
                End If
                m_NumRelItems = 0
                PriorityDefs = Nothing
                ' A monitor with an active interval runs its end script here, because Completed
                ' runs the end script only for non-monitors.
                If SyncObjType = SyncObjectTypes.Monitor AndAlso cSyncWatch.ActiveInterval IsNot Nothing Then RunEndScript()

                ' we have one schedule record that is running entitled Schedule.Status = "BUSY", so now we reset that indicator to some other value
                ' Fixed a bug with the heartbeat code where we use the incorrect variable for cSyncCommon.ScheduleId.
                If cSyncCommon.ScheduleId > 0 Then
                    Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        Dim schedule As Schedule = EntityHelper.ExecuteLinqQuery(Function() (From s In sdba.Schedules.AsNoTracking
                                                                                             Where s.ScheduleId = cSyncCommon.ScheduleId
                                                                                             Select s).FirstOrDefault,
                                                                                 "SchedulesRow")
                        ' Clients are notified only when the schedule row still exists and
                        ' ScheduleResetBusy returns True.
                        If schedule IsNot Nothing AndAlso New SPISyncBusy(cSyncCommon).ScheduleResetBusy(cSyncCommon.ScheduleId, True) Then
                            cProgress.SendRecScheduleChanged(schedule)
                        End If
                    End Using
                End If

                m_RelationIds.Clear()
                If Not cTrialRun Is Nothing Then
                    cTrialRun.Dispose()
                    cTrialRun = Nothing
                End If
                m_Initialized = False
            End Using
        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPIExit(EnterId)
        End Try

    End Sub

    ''' <summary>
    ''' Both wrappers do nothing when LoadScripts did not build the matching script.
    ''' </summary>
    Friend Sub RunStartScript()
        If Not m_ScriptStart Is Nothing Then RunScript(m_ScriptStart)
    End Sub
    Friend Sub RunEndScript()
        If Not m_ScriptEnd Is Nothing Then RunScript(m_ScriptEnd)
    End Sub

    ''' <summary>
    ''' Runs a script once, either on each agent named by a primary-source root in this run or
    ''' locally through Shell. Scripts are skipped in preview, restore and test-and-trace modes and
    ''' for job packages. Failures are logged, not thrown.
    ''' </summary>
    Private Sub RunScript(ByVal Script As ScriptData)
        Dim EnterId As Integer
        Dim Command As String, Parms As String
        Try
            EnterId = cSPI.SPIEnter("JobItemsSet.RunScript")

            ' The agent list is cloned once per call and then searched by upper-cased server name
            ' for each target.
            Dim ComServiceSet As List(Of ComServiceItem) = ServiceSet.CloneAgentList()

            ' this routine is only called for the start and end scripts of a job

            If Len(Trim(Script.Path)) = 0 Then
                cSPI.cSPILog.InsertMsg("No script defined: " & Script.Name, True)
            ElseIf SyncRunMode = SyncRunModes.Preview OrElse SyncRunMode = SyncRunModes.Restore OrElse SyncRunMode = SyncRunModes.TestAndTrace OrElse SyncObjType = SyncObjectTypes.RTM_JobPackage Then
                ' do nothing in this case
            ElseIf Script.IsRemote Then ' we just send these to the agents, and they do the work for us

                cProgress.StartInitTask(String.Format(SPI_Msg(SyncFilesMsgId.LoadRemoteExecuteScripts), Script.Name), False)
                ' The server list covers primary-source roots of every relation in m_RelationIds
                ' and is deduplicated by name. A server with no matching agent is only noted in an
                ' active log.
                Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    ' the user is saying run this against every agent that runs operations in this job package
                    Dim ServerNameList As List(Of String) = EntityHelper.ExecuteLinqQuery(Of List(Of String))(Function() (From rp In sdba.RootPaths.AsNoTracking
                                                                                                                         Join srv In sdba.Servers.AsNoTracking On rp.ServerId Equals srv.ServerId
                                                                                                                         Where m_RelationIds.Contains(rp.RelationId) AndAlso (rp.Flags And RootPathFlags.Flags_PrimarySource)
                                                                                                                         Select srv.ServerName).Distinct.ToList, "AgentNameList")
                    For Each ServerName As String In ServerNameList

                        ' we build the request here not in SendScriptRequest routine because we can send this to more than 1 agent
                        Dim ComServiceItem As ComServiceItem = Nothing
                        For Each item As ComServiceItem In ComServiceSet
                            If item.ComServerNameUpper = ServerName.ToUpperInvariant Then
                                ComServiceItem = item
                                Exit For
                            End If
                        Next
                        If ComServiceItem Is Nothing Then
                            ' There are normal error cases where this could occur. Do not log a SureSync type error or turn on tracing
                            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Failed to find ServerName={0}", ServerName), True)
                        Else
                            Try
                                Dim Request As New FileTaskRequest ' with version info in it
                                With Request
                                    .RequestId = Guid.NewGuid
                                    Dim AgentServer As SPIServerItem = ServerSet.FindServerByName(ComServiceItem.ComServerNameUpper)
                                    .FileAction = FileTaskRequest.ActionRequests.Request_Script
                                    ' The action is a plain script request unless IsStartScript is
                                    ' set, and then it becomes a start-script request.
                                    If Script.IsStartScript Then .FileAction = FileTaskRequest.ActionRequests.Request_StartScript
                                    .PrimaryFileName = Script.Path
                                    ' CLng rounds half to even, so a wait of 2.5 seconds is sent
                                    ' as 2 and 3.5 as 4.
                                    .BytesCopied = CLng(Script.Wait) ' Wait in seconds
                                    .ComServiceAccessName = ComServiceItem.AccessName
                                    .ComServerName = ComServiceItem.ComServerName
                                    .JobDisplayId = ServiceSet.JobDisplayId
                                    .AgentReg1 = AgentServer.AgentReg1S
                                    .AgentReg2 = AgentServer.AgentReg2S
                                End With
                                ' The agent returns the request object. Errors come back in
                                ' Request.ex instead of being thrown, and each agent has its own
                                ' Try, so one failing agent does not stop the others.
                                Request = ComServiceItem.FileIOFileTaskRequest(Request)

                                If Request.ex IsNot Nothing Then
                                    cSyncCommon.DebugNotify(Request.ex, String.Format(SPI_Msg(SyncFilesMsgId.LoadRemoteExecuteScriptError), Script.Name, ComServiceItem.DisplayName))
                                End If
                            Catch ex As Exception
                                cSyncCommon.DebugNotify(ex, String.Format(SPI_Msg(SyncFilesMsgId.LoadRemoteExecuteScriptError2), Script.Name, ComServiceItem.DisplayName))
                            End Try
                        End If
                    Next
                End Using
            Else ' local script

                Dim ShellWait As Boolean = True
                Dim ShellCode As Integer = -1

                'Note, first retrieve the command from the path, and replace environment variables
                Parms = Script.Path
                Command = cSPI.SPI_ParseDelimitedString(Parms, " ")

                Command = Environment.ExpandEnvironmentVariables(Command)
                Parms = Environment.ExpandEnvironmentVariables(Parms)

                'Second lets go to the directory when a full path was provided
                If Mid(Command, 2, 1) = ":" Then
                    ChDrive(Left(Command, 1))
                    ChDir(cSPI.SPI_GetDirFromPath(Command))
                End If

                'Third, we add the executable if it is a vbs script
                If Right(Command, 4).ToUpperInvariant = ".VBS" AndAlso Not Command.ToUpperInvariant.Contains("WSCRIPT.EXE") Then
                    Command = "WScript.exe """ & Command & """"
                Else
                    Command = """" & Command & """"
                End If

                ' Display the job start and end scripts
                cProgress.StartInitTask(String.Format(SPI_Msg(SyncFilesMsgId.LoadScript), Script.Name, Command), True)

                ' A start script with Wait 2.5 gets a 2500 ms Shell timeout. End scripts and zero
                ' waits keep -1, which Shell treats as no timeout, so with ShellWait True the call
                ' blocks until the script exits.
                If Script.IsStartScript AndAlso Script.Wait > 0 Then
                    ShellCode = CInt(Script.Wait * 1000) ' milliseconds
                End If

                Try
                    cSPI.cSPILog.InsertMsg("Executing script: " & Trim(Command & " " & Parms), True)
                    Shell(Command & " " & Parms, AppWinStyle.NormalNoFocus, ShellWait, ShellCode)
                Catch exs As Exception
                    SPI_AssertErrAttach(exs)

                    cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Exception, SPIBase.EventCategory.evc_ScriptFailure, SPI_Msg(SyncFilesMsgId.LoadScriptFailure, {Script.Name}), Nothing, Script.Path, , , , , , -1, , True, , , 0&, Script.Path, AlertFilter_FilterTypes.FilterType_Job)
                End Try
            End If
        Catch ex As Exception
            AssertDebugNotify(ex, SPI_Msg(SyncFilesMsgId.ScriptExecutionFailure))
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub


    ''' <summary>
    ''' Builds m_ScriptStart and m_ScriptEnd from the schedule row, but only in modes that may run
    ''' scripts and not for job packages. A missing schedule row raises the
    ''' schedule-no-longer-exists error.
    ''' </summary>
    Private Sub LoadScripts()
        Dim EnterId As Integer
        EnterId = cSPI.SPIEnter("JobItemsSet.LoadScripts")

        ' we need to prevent scripts from running in these modes
        If SyncRunMode <> SyncRunModes.Preview AndAlso SyncRunMode <> SyncRunModes.Restore AndAlso SyncRunMode <> SyncRunModes.TestAndTrace AndAlso SyncObjType <> SyncObjectTypes.RTM_JobPackage Then
            Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim schedule As Schedule
                Dim ScriptCmd As String

                schedule = EntityHelper.ExecuteLinqQuery(Function() (From pri In sdba.Schedules.AsNoTracking
                                                                          Where pri.ScheduleId = cSyncCommon.ScheduleId
                                                                          Select pri).FirstOrDefault,
                                                         "SchedulesRow")
                If schedule Is Nothing Then
                    cSPI.SPI_ErrAttach(SyncWErrorMsgs.SyncW_ScheduleNoLongerExists, SPI_Msg(SyncFilesMsgId.ScheduleNoLongerExists, {cSyncCommon.ScheduleId.ToString}), False, SPIBase.EventError.err_None, False, SPIBase.EventSeverity.sev_None, SPIBase.EventCategory.evc_Internal)
                    cSPI.SPI_ErrRaise()
                End If

                ' The text is trimmed, so whitespace-only script text counts as no script.
                ScriptCmd = Trim(schedule.ScriptOnStart)
                If Len(ScriptCmd) > 0 Then
                    m_ScriptStart = New ScriptData
                    m_ScriptStart.Path = ScriptCmd
                    m_ScriptStart.IsStartScript = True
                    ' Test next for remote execution
                    If schedule.Flags And SchedulesFlags.Flags_RemoteExecuteStartScript Then m_ScriptStart.IsRemote = True
                    If SyncObjType = SyncObjectTypes.Monitor Then
                        m_ScriptStart.Name = SPI_Msg(SyncFilesMsgId.ScriptDescriptionMonStart)
                    Else
                        m_ScriptStart.Name = "Start of " & SyncObjTypeName
                    End If
                    m_ScriptStart.Wait = schedule.ScriptWait
                End If
                ScriptCmd = Trim(schedule.ScriptOnFinish)
                If Len(ScriptCmd) > 0 Then
                    m_ScriptEnd = New ScriptData
                    m_ScriptEnd.Path = ScriptCmd
                    If schedule.Flags And SchedulesFlags.Flags_RemoteExecuteEndScript Then m_ScriptEnd.IsRemote = True
                    If SyncObjType = SyncObjectTypes.Monitor Then
                        m_ScriptEnd.Name = SPI_Msg(SyncFilesMsgId.ScriptDescriptionMonEnd)
                    Else
                        m_ScriptEnd.Name = "End of " & SyncObjTypeName
                    End If
                End If
            End Using
        End If
        cSPI.SPIExit(EnterId)
    End Sub

    ''' <summary>
    ''' Writes the end-of-run statistics, the completed or cancelled event, and the end-of-job
    ''' alert. Restore, normal and preview runs each build different messages. Exceptions are
    ''' reported with an exclamation notice and not rethrown.
    ''' </summary>
    Private Sub ProcessClosingLogEntries()
        Dim EnterId As Integer
        Dim ErrMsg As String
        Try
            EnterId = cSPI.SPIEnter("JobItemsSet.ProcessClosingLogEntries")
            Dim LogEventSeverity As SPIBase.EventSeverity
            LogEventSeverity = SPIBase.EventSeverity.sev_Info
            ' Outside monitors, an aborted relation raises the cancel event from Info to Warning.
            If SyncObjType <> SyncObjectTypes.Monitor Then
                If JobSet.RelationAborted Then
                    LogEventSeverity = SPIBase.EventSeverity.sev_Warning
                End If
            End If
            Dim JobStats As JobStatistics = cProgress.CurrentJobStatistics

            Dim ElapsedSeconds As Double = cProgress.JobDuration.TotalSeconds

            ' Restore runs log folder, file and warning counts as three statistics events, and
            ' they do not add to the alert message.
            If SyncRunMode = SyncRunModes.Restore Then
                ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsFolders) & SPI_Msg(SyncFilesMsgId.BackupStatsFolders2), JobStats.FoldersAdded.ToString("#,##0"), JobStats.FoldersAltered.ToString("#,##0"), JobStats.FoldersDeleted.ToString("#,##0"), JobStats.FoldersScanned.ToString("#,##0"))
                cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, ErrMsg,,,,,,,,)
                ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsFiles), cSPI.SPI_FormatByteCount(JobStats.BytesCopied), cSPI.SPI_FormatByteCount(BytesDeleted), JobStats.FilesAdded.ToString("#,##0"), JobStats.FilesReplaced.ToString("#,##0"), JobStats.FilesAltered.ToString("#,##0"), JobStats.FilesDeleted.ToString("#,##0"), JobStats.FilesScanned.ToString("#,##0"))
                cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, ErrMsg,,,,,,,,)
                ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsWarnings), SyncObjTypeName, JobStats.NumWarnings, JobStats.NumExceptions)
                cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, ErrMsg,,,,,,,,)

                If cSyncCommon.SyncStatus = SyncStsTypes.stsCanceled_Operator Then
                    If cProgress IsNot Nothing Then
                        cProgress.ForceAllStatus()
                        cProgress.StartInitTask(String.Format(SPI_Msg(SyncFilesMsgId.StartInitTask_JobTerminated), SyncObjTypeName), True)    ' starts off the bar
                    End If
                    ' An aborted relation logs the canceled message. Otherwise it is a manual
                    ' cancel: the abort and invalid-path markers are reset, and a blank canceller
                    ' or machine defaults to "System" and the local machine name.
                    If JobSet.RelationAborted Then
                        ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupCanceled) & SPI_Msg(SyncFilesMsgId.BackupDuration), SyncObjTypeName, JobSet.Name, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True))
                        cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_BackupCancel, ErrMsg,,, False,,, JobStats.BytesCopied, ElapsedSeconds)
                    Else
                        AnyRelationAborted = False
                        JobPathsInvalidated = 0
                        If Len(CanceledBy) = 0 Then CanceledBy = "System"
                        If Len(CanceledFrom) = 0 Then CanceledFrom = MachineName.LocalMachine.ComputerName
                        ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupCancelManual) & SPI_Msg(SyncFilesMsgId.BackupCanceledByCmt2), SyncObjTypeName, JobSet.Name, CanceledBy, CanceledFrom, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True))
                        If Len(CancelComment) > 0 Then ErrMsg &= String.Format("Cmt='{0}'", CancelComment)
                        cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(LogEventSeverity, SPIBase.EventCategory.evc_Queue, ErrMsg,,, False,,, JobStats.BytesCopied, ElapsedSeconds)
                    End If
                Else
                    If cProgress IsNot Nothing Then
                        cProgress.ForceAllStatus()
                        cProgress.StartInitTask(String.Format(SPI_Msg(SyncFilesMsgId.StartInitTask_JobCompleted), SyncObjTypeName), True)  ' fill the rest of the bar
                    End If

                    ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupComplete) & SPI_Msg(SyncFilesMsgId.BackupDuration), SyncObjTypeName, JobSet.Name, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True))
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_BackupOK, ErrMsg,,, False,,, JobStats.BytesCopied, ElapsedSeconds)
                End If
            ElseIf SyncRunMode <> SyncRunModes.Preview Then ' normal operations path
                ' Writes the job-level statistics row (RelItem Nothing, ForInterval False), which
                ' uses the job totals and job start time.
                JobSet.WriteStatistics(BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Nothing, False)
                ' Two line breaks separate new statistics from any message already in the alert.
                If Len(EOJAlertRecord.Message) > 0 Then EOJAlertRecord.Message &= vbCrLf & vbCrLf
                If SyncObjType = SyncObjectTypes.Monitor Then
                    EOJAlertRecord.Message &= String.Format("Statistics for Monitor: {0}", Name)
                ElseIf SyncObjType = SyncObjectTypes.Schedule Then
                    EOJAlertRecord.Message &= String.Format("Statistics for Schedule: {0}", Name)
                Else
                    EOJAlertRecord.Message &= String.Format("Statistics for Job: {0}", Name)
                End If

                ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.JobStatsFolders), SyncObjTypeName, JobStats.FoldersAdded, JobStats.FoldersAltered, JobStats.FoldersDeleted, JobStats.FoldersScanned)
                EOJAlertRecord.Message &= vbCrLf & ErrMsg
                cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, ErrMsg,,,,,,,,)
                ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.JobStatsFiles), SyncObjTypeName, cSPI.SPI_FormatByteCount(JobStats.BytesCopied), cSPI.SPI_FormatByteCount(BytesDeleted), JobStats.FilesAdded, JobStats.FilesReplaced, JobStats.FilesAltered, JobStats.FilesDeleted, JobStats.FilesScanned)
                EOJAlertRecord.Message &= vbCrLf & ErrMsg
                cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, ErrMsg,,,,,,,,)
                If SyncObjType = SyncObjectTypes.Monitor Then
                    ' Monitors add one more line with the sum of full and subfolder scans, for
                    ' example 3 full plus 4 subfolder scans reports 7.
                    ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsFullScan), SyncObjTypeName, NumFullScans + NumSubfolderScans)
                    EOJAlertRecord.Message &= vbCrLf & ErrMsg
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, ErrMsg,,,,,,,,)
                End If
                ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.JobStatsWarnings), SyncObjTypeName, JobStats.NumWarnings, JobStats.NumExceptions, cSPI.SPI_FormatByteCount(BytesTransmitted))
                EOJAlertRecord.Message &= vbCrLf & ErrMsg
                cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, ErrMsg,,,,,,,,)
                ' The totals are handed to cSyncCommon only when a server log agent exists and no
                ' new connection to it is required.
                If cSyncCommon.ServerLogAgent IsNot Nothing AndAlso Not cSyncCommon.MustConnectToServerLogAgent Then
                    cSyncCommon.JobStatistics = JobStats
                End If

                If cSyncCommon.SyncStatus = SyncStsTypes.stsCanceled_Operator Then
                    If JobSet.RelationAborted Then
                        ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupCanceled) & SPI_Msg(SyncFilesMsgId.BackupDuration), SyncObjTypeName, JobSet.Name, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True))
                        EOJAlertRecord.Message &= vbCrLf & ErrMsg
                        cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Queue, ErrMsg,,, False,,, JobStats.BytesCopied, ElapsedSeconds)
                    Else
                        AnyRelationAborted = False
                        JobPathsInvalidated = 0
                        If Len(CanceledBy) = 0 Then CanceledBy = "System"
                        If Len(CanceledFrom) = 0 Then CanceledFrom = MachineName.LocalMachine.ComputerName
                        ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupCancelManual) & SPI_Msg(SyncFilesMsgId.BackupCanceledByCmt2), SyncObjTypeName, JobSet.Name, CanceledBy, CanceledFrom, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True))
                        If Len(CancelComment) > 0 Then ErrMsg &= String.Format(" Cmt='{0}'", CancelComment)
                        EOJAlertRecord.Message &= vbCrLf & ErrMsg
                        cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(LogEventSeverity, SPIBase.EventCategory.evc_Queue, ErrMsg,,, False,,, JobStats.BytesCopied, ElapsedSeconds)
                    End If
                    cProgress.ForceAllStatus()
                    cProgress.StartInitTask("Job Canceled", True)    ' starts off the bar

                Else

                    ErrMsg = String.Format(SPI_Msg(SyncFilesMsgId.BackupComplete) & SPI_Msg(SyncFilesMsgId.BackupDuration), SyncObjTypeName, JobSet.Name, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True))

                    cProgress.ForceAllStatus()
                    cProgress.StartInitTask("Job Completed", True)  ' fill the rest of the bar
                    EOJAlertRecord.Message &= vbCrLf & ErrMsg
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_BackupOK, ErrMsg,,, False,,, JobStats.BytesCopied, ElapsedSeconds)
                End If
            Else ' preview mode, not a real run
                ' A preview with warnings logs them and then a cancel or completion event. A
                ' preview without warnings deletes all job log rows for this ExecId instead.
                If JobStats.NumWarnings > 0 Then
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Statistics, String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsWarnings), SyncObjTypeName, JobStats.NumWarnings, JobStats.NumExceptions))
                    If cSyncCommon.SyncStatus = SyncStsTypes.stsCanceled_Operator Then
                        If Len(CanceledBy) = 0 Then CanceledBy = "System"
                        If Len(CanceledFrom) = 0 Then CanceledFrom = MachineName.LocalMachine.ComputerName
                        Dim CancelMsg As String
                        CancelMsg = String.Format("Preview canceled: {0}, by {1} on {2}. Duration {3}. ", JobSet.Name, CanceledBy, CanceledFrom, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True))
                        If Len(CancelComment) > 0 Then CancelMsg &= String.Format("Cmt='{0}'", CancelComment)
                        cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_Queue, CancelMsg, , , , , , JobStats.BytesCopied, ElapsedSeconds)
                    Else
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_BackupOK, SPI_Msg(SyncFilesMsgId.PreviewCompleted, {JobSet.Name, cSPI.SPI_FormatDuration(ElapsedSeconds, False, True)}))
                    End If

                Else
                    Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' during any error free preview run we delete our logs from the EXECID retrieved from Scheduler service
                        cSyncDBAccess.ExecuteSqlCommand(sdba, "DELETE l FROM JobLogs as l " _
                             & "WHERE l.ExecId = @P0 ", cSyncCommon.ExecId)
                    End Using
                End If
            End If
            JobStats = Nothing


            ' Only a non-empty message produces an alert, stamped with the current UTC time.
            If Len(EOJAlertRecord.Message) > 0 Then
                EOJAlertRecord.EventTime = DateTime.UtcNow
                cSyncCommon.cAlertMessage.WriteAlert(AlertsRowOf(EOJAlertRecord))
            End If


        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one JobStatistics row and, when RelItem is given, updates that relation's last-run
    ''' fields, all under cSyncCommon.LockTables. Exits quietly when there is no ExecId or progress
    ''' object. Errors are reported and not rethrown.
    ''' </summary>
    Public Sub WriteStatistics(ByVal NumBytesDeleted As Long, ByVal BytesTransmitted As Long, ByVal SourceBytes As Long, ByVal DeltaBytes As Long, ByVal LocalDeltaBytes As Long, ByVal DeltaModeBytes As Long, ByVal RelItem As JobItem, Optional ByVal ForInterval As Boolean = False)

        Dim EnterId As Integer
        Try

            EnterId = cSPI.SPIEnter("JobItemsSet.WriteStatistics")
            ' The early Exit Sub lines still run the Finally, so the lock taken here is always
            ' released.
            cSyncCommon.LockTables.WaitOne()
            If cSyncCommon.ExecId = 0 Then Exit Sub
            If cProgress Is Nothing Then Exit Sub

            Dim JobStatistics As JobStatistics
            Dim StartTime As Date
            ' Job totals and the job start time are used only for a whole-job row. A relation row
            ' or interval row uses the relation statistics and the step start time.
            If RelItem Is Nothing AndAlso Not ForInterval Then
                JobStatistics = cProgress.CurrentJobStatistics
                StartTime = cProgress.JobStartTime
            Else
                JobStatistics = cProgress.CurrentRelationStatistics
                StartTime = cProgress.StepStartTime
            End If

            Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)


                If RelItem IsNot Nothing Then
                    ' This query is tracked, so the relation changes below are saved by the
                    ' SaveChanges at the end. A read-only or missing relation is simply not
                    ' updated.
                    Dim R As RelationJob = EntityHelper.ExecuteLinqQuery(Function() (From r1 In sdba.RelationJobs
                                                                                     Where r1.RelationId = RelItem.RelationId AndAlso (r1.Flags And RelationJobFlags.RelJob_Flags_ReadOnly) = 0
                                                                                     Select r1).FirstOrDefault, "RelationJobsRow")
                    If R IsNot Nothing Then
                        With R
                            .LastNumScanned = JobStatistics.FilesScanned + JobStatistics.FoldersScanned
                            ' LastNumScanned is always updated, while the other last-run fields
                            ' change only for monitors or while SyncStatus is below stsFinished.
                            If cSyncCommon.SyncStatus < SyncStsTypes.stsFinished Or SyncObjType = SyncObjectTypes.Monitor Then
                                .LastNumFiles = JobStatistics.FilesAdded + JobStatistics.FilesAltered + JobStatistics.FilesDeleted + JobStatistics.FilesReplaced + JobStatistics.FoldersAdded + JobStatistics.FoldersAltered + JobStatistics.FoldersDeleted
                                .LastDuration = cProgress.StepDuration.TotalSeconds
                                .LastCompleted = DateTime.UtcNow
                                If SyncObjType = SyncObjectTypes.Monitor Then
                                    .LastBytesPerSecond = 0
                                Else
                                    ' The +1 avoids division by zero. For example, 1,000,000 bytes
                                    ' over 9 seconds gives 100,000, and a zero duration gives the
                                    ' byte count itself.
                                    .LastBytesPerSecond = JobStatistics.BytesCopied / (.LastDuration + 1)
                                End If
                                .LastBlocksize = 64 * 1024

                                ' The last schedule id is recorded only for real schedules,
                                ' because job packages carry negative ids.
                                If cSyncCommon.ScheduleId > 0 Then
                                    .LastScheduleId = cSyncCommon.ScheduleId
                                End If
                            End If


                        End With
                    End If
                End If


                Dim DeltaEfficiency As Single
                ' For example, LocalDeltaBytes 1000, DeltaBytes 400 and DeltaModeBytes 2000 give
                ' 0.3. With DeltaModeBytes at 0 the efficiency stays 0.
                If DeltaModeBytes > 0 Then DeltaEfficiency = CDbl(LocalDeltaBytes - DeltaBytes) / CDbl(DeltaModeBytes)

                Dim Stats As New SyncSQLDBLib.JobStatistic
                With Stats
                    .BytesCopied = JobStatistics.BytesCopied
                    .BytesDeleted = NumBytesDeleted
                    .BytesTransmitted = BytesTransmitted
                    .CompletionTime = DateTime.UtcNow
                    .DeltaEfficiency = DeltaEfficiency
                    .Duration = cProgress.JobDuration.TotalSeconds
                    .EventNum = NextJobStatisticsEventId
                    .ExecId = cSyncCommon.ExecId
                    .FilesAdded = JobStatistics.FilesAdded
                    .FilesAltered = JobStatistics.FilesAltered
                    .FilesRemoved = JobStatistics.FilesDeleted
                    .FilesReplaced = JobStatistics.FilesReplaced
                    .FilesScanned = JobStatistics.FilesScanned
                    .Flags = 0
                    .FoldersAdded = JobStatistics.FoldersAdded
                    .FoldersAltered = JobStatistics.FoldersAltered
                    .FoldersRemoved = JobStatistics.FoldersDeleted
                    .FoldersScanned = JobStatistics.FoldersScanned
                    .LocalDeltaBytes = LocalDeltaBytes
                    ' The row's error count comes from the warning count.
                    .NumErrors = JobStatistics.NumWarnings
                    .NumExceptions = JobStatistics.NumExceptions

                    If RelItem Is Nothing Then
                        .RelationId = 0
                    Else
                        .RelationId = RelItem.RelationId
                    End If

                    .ScheduleId = cSyncCommon.ScheduleId
                    If .ScheduleId < 0 Then .ScheduleId = 0  ' job package running with no schedule maps to zero
                    .Server = MachineName.LocalMachine.ComputerName
                    .SourceBytes = SourceBytes
                    .SourceBytesForDelta = DeltaBytes
                    .StartTime = StartTime
                    .UserId = UserIdStartingJob
                    .RootNum = 0
                    .Subfolder = ""
                    .FileName = ""
                    .IsSource = False
                    .UsedDeltas = False
                    .FileAction = 0
                End With
                sdba.JobStatistics.Add(Stats)
                cSyncDBAccess.SaveChanges(sdba)
            End Using
        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
        Finally
            cSPI.SPIExit(EnterId)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Finishes the schedule row after a run: it sets the daily termination time, schedules a retry
    ''' after a failure, or sets the final status, statistics and next run. It then clears the
    ''' failure count and busy flags, saves, and broadcasts. NextExecution is left non-zero only by
    ''' the retry path.
    ''' </summary>
    Private Sub UpdateStatusAndReschedule(ByRef NextExecution As Date)
        ' this routine is called from Completed()
        Dim EnterId As Integer
        Dim EventSeverity As SPIBase.EventSeverity, EventCategory As SPIBase.EventCategory
        Dim ErrMsg As String = ""
        Try

            EnterId = cSPI.SPIEnter("JobItemsSet.UpdateStatusAndReschedule")
            ' The lock is released after the Try rather than in a Finally, which still covers the
            ' Catch path because the Catch does not rethrow.
            cSyncCommon.LockTables.WaitOne()
            NextExecution = SPIBase.DBDateZero

            Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

                Dim schedule As Schedule
                Dim schedDiff As Schedule = Nothing
                Dim schedLog As Schedule = Nothing

                ' This query is tracked, and psched below is the same object, so every change to
                ' psched is saved by SaveChanges.
                schedule = EntityHelper.ExecuteLinqQuery(Function() (From r In sdba.Schedules
                                                                     Where r.ScheduleId = cSyncCommon.ScheduleId
                                                                     Select r _
                                                                                                   ).FirstOrDefault, "SchedulesRow")

                If schedule Is Nothing Then
                    Throw New ApplicationException(String.Format(SPI_Msg(SyncFilesMsgId.ScheduleNoLongerExists), cSyncCommon.ScheduleId))
                End If

                ' A primary SQL backup schedule links to child records (differential and transaction log)
                If cSPI.ProductCategory = SPIBase.ProductCategories.prcat_AtlantaPro Then
                    Dim SQLSchedRows As List(Of Schedule) = EntityHelper.ExecuteLinqQuery(Of List(Of Schedule))(Function() (From r In sdba.Schedules
                                                                                                                            Where r.PrimaryScheduleId = schedule.ScheduleId
                                                                                                                            Select r).ToList, "SQLSchedRows")
                    For Each SQLSchedRow As Schedule In SQLSchedRows
                        If SQLSchedRow.Flags And SchedulesFlags.Flags_SQLLogRecord Then
                            schedLog = SQLSchedRow
                        ElseIf SQLSchedRow.Flags And SchedulesFlags.Flags_SQLFullDiffRecord Then
                            schedDiff = SQLSchedRow
                        End If
                    Next
                    If schedDiff Is Nothing OrElse schedLog Is Nothing Then
                        Throw New ApplicationException(String.Format(SPI_Msg(SyncFilesMsgId.SqlSchedNoPrimarySched), cSyncCommon.ScheduleId))
                    End If
                End If


                Dim psched As Schedule = schedule

                ' reset the dailyterm time to indefinite in case this job package is rerun
                DailyTermTime = SPIBase.DBDateSafeMax
                CancelCopiesAtIntervalEnd = ((psched.Flags And SchedulesFlags.Flags_CancelAtIntervalEnd) <> 0)

                ' PURPOSE of the logic here is to set up daily termination
                If psched.Flags And SchedulesFlags.Flags_SchedLogic Then
                    cSPI.cSPILog.InsertMsg("Using daily termination time.", True)
                    Dim Midnight As Date
                    Midnight = DateAndTime.Today
                    DailyTermTime = Midnight.AddSeconds(psched.Terminate.TimeOfDay.TotalSeconds)
                    If DailyTermTime <= Now Then DailyTermTime = DailyTermTime.AddDays(1)
                End If

                If psched.Repeat <> 0 Then
                    cSPI.cSPILog.InsertMsg("Repeating schedule.", True)

                    Dim NextReptitionAfterTermination As DateTime
                    ' RepeatUntil is in seconds from midnight and is compared with RunTime. For
                    ' example, RepeatUntil 3600 below the RunTime gives 01:00 on the day after
                    ' NextExecution. A zero RepeatUntil that is not below RunTime gives midnight
                    ' tonight. A larger value gives that time today. The earlier of this and
                    ' DailyTermTime wins.
                    If psched.RepeatUntil < psched.RunTime Then
                        NextReptitionAfterTermination = psched.NextExecution.Date.AddDays(1).AddSeconds(psched.RepeatUntil)
                    ElseIf psched.RepeatUntil = 0 Then
                        NextReptitionAfterTermination = DateAndTime.Today.AddDays(1)
                    Else
                        NextReptitionAfterTermination = DateAndTime.Today.AddSeconds(psched.RepeatUntil)
                    End If

                    If NextReptitionAfterTermination < DailyTermTime Then DailyTermTime = NextReptitionAfterTermination

                End If
                ' end of PURPOSE as described above.

                If AnyRelationAborted OrElse JobPathsInvalidated > 0 Then
                    ' Retries are skipped in preview and test-and-trace runs and after an operator
                    ' cancel, and they need RetryCount above FailCount.
                    If SyncRunMode <> SyncRunModes.Preview AndAlso SyncRunMode <> SyncRunModes.TestAndTrace AndAlso cSyncCommon.SyncStatus <> SyncStsTypes.stsCanceled_Operator Then
                        cSPI.cSPILog.InsertMsg("Job failure detected. AnyRelationAborted=" & AnyRelationAborted & ", JobPathsInvalidated=" & JobPathsInvalidated, True)
                        If psched.FailCount < psched.RetryCount AndAlso psched.RetryCount <> 0 Then
                            cSPI.cSPILog.InsertMsg("We have retries remaining.", True)
                            ' For example, RetryWait 60 with FailCount 1 and RetryCount 3
                            ' schedules a run 60 seconds from now. A zero RetryWait means 10
                            ' minutes, and a monitor that has failed more than 5 times always
                            ' waits 10 minutes.
                            If psched.RetryWait <> 0 Then
                                NextExecution = Now.AddSeconds(psched.RetryWait)
                            Else
                                NextExecution = Now.AddMinutes(10)
                            End If
                            If SyncObjType = SyncObjectTypes.Monitor AndAlso psched.FailCount > 5 Then
                                NextExecution = Now.AddMinutes(10)
                            End If
                            ' A retry is saved only when the schedule has no daily or repeat
                            ' limits, or when it falls before DailyTermTime. Exit Try then skips
                            ' the rest, so FailCount and the busy flags stay as set here.
                            If ((psched.Flags And SchedulesFlags.Flags_SchedLogic) = 0 AndAlso psched.Repeat = 0) OrElse NextExecution < DailyTermTime Then
                                Dim NewFailCount As Short = CShort(psched.FailCount + 1)
                                psched.Status = ScheduleStatus_Waiting
                                psched.NextExecution = NextExecution
                                psched.FailCount = NewFailCount
                                cSPI.cSPILog.InsertMsg("Schedule/Real-Time Monitor Status=" & psched.Status, True)
                                cSyncDBAccess.SaveChanges(sdba)
                                cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_JobRetry, SPI_Msg(SyncFilesMsgId.JobRetryScheduled, {psched.ScheduleName, psched.NextExecution.ToString, NewFailCount.ToString}))
                                cProgress.SendRecScheduleChanged(schedule)
                                Exit Try
                            End If
                        End If
                    End If
                End If

                ' Done is the default final status, and the monitor and run-once branches below
                ' override it.
                psched.Status = ScheduleStatus_Done
                If SyncRunMode = SyncRunModes.TestAndTrace OrElse SyncRunMode = SyncRunModes.Trace Then
                    SyncScheduling.Reschedule(EventSeverity, EventCategory, ErrMsg, schedule)
                End If

                ' A monitor stopped by system shutdown or an earlier failure is retried in 120
                ' seconds with a warning or error event. An operator cancel puts it on Hold, and
                ' any other stop retries in 120 seconds.
                If SyncObjType = SyncObjectTypes.Monitor Then
                    If SystemShutdown Then
                        cSPI.cSPILog.InsertMsg("Real-Time Monitor SystemShutdown = " & SystemShutdown, True)
                        psched.NextExecution = Now.AddSeconds(120)
                        psched.Status = ScheduleStatus_Waiting
                        EventSeverity = SPIBase.EventSeverity.sev_Warning
                        EventCategory = SPIBase.EventCategory.evc_BackupCancel
                        ErrMsg = "Terminating due to system shutdown. "
                    ElseIf RelationAborted Then
                        cSPI.cSPILog.InsertMsg("Real-Time Monitor was aborted. ", True)
                        psched.NextExecution = Now.AddSeconds(120)
                        psched.Status = ScheduleStatus_Waiting
                        EventSeverity = SPIBase.EventSeverity.sev_Error
                        EventCategory = SPIBase.EventCategory.evc_BackupCancel
                        ErrMsg = "Terminating due to earlier application failure. "
                    Else
                        psched.NextExecution = Now
                        If cSyncCommon.SyncStatus = SyncStsTypes.stsCanceled_Operator Then
                            cSPI.cSPILog.InsertMsg("Job Package canceling due to normal cancel behavior", True)
                            psched.Status = ScheduleStatus_Hold
                        Else
                            cSPI.cSPILog.InsertMsg("Job Package canceling for unknown reason. SyncStatus=" & cSyncCommon.SyncStatus.ToString, True)
                            psched.NextExecution = Now.AddSeconds(120)
                            psched.Status = ScheduleStatus_Waiting
                        End If
                    End If
                ElseIf (psched.Flags And SchedulesFlags.Flags_RunOnceAtInit) <> 0 Then
                    cSPI.cSPILog.InsertMsg("Job Package was originally on hold", True)
                    psched.Status = ScheduleStatus_Hold
                    psched.Flags = psched.Flags And Not SchedulesFlags.Flags_RunOnceAtInit
                End If

                ' Last-run statistics are stored only for real runs with no aborted relation and
                ' no invalidated paths.
                If SyncRunMode <> SyncRunModes.Preview AndAlso SyncRunMode <> SyncRunModes.TestAndTrace Then
                    If Not AnyRelationAborted AndAlso JobPathsInvalidated = 0 Then
                        Dim JobStats As JobStatistics = cProgress.CurrentJobStatistics
                        psched.LastNumFilesScanned = JobStats.FilesScanned + JobStats.FoldersScanned
                        psched.LastNumFiles = JobStats.FilesAdded + JobStats.FilesAltered + JobStats.FilesDeleted + JobStats.FilesReplaced + JobStats.FoldersAdded + JobStats.FoldersAltered + JobStats.FoldersDeleted
                        psched.LastCompleted = DateTime.UtcNow
                        psched.LastDuration = cProgress.JobDuration.TotalSeconds
                        psched.LastBytesPerSecond = JobStats.BytesCopied / (psched.LastDuration + 1)
                    End If

                    ' Only repeating or interval schedules are rescheduled, and monitors never are
                    ' here.
                    If psched.Repeat <> 0 OrElse psched.SchedInterval <> 0 Then
                        If SyncObjType <> SyncObjectTypes.Monitor Then
                            If cSPI.ProductCategory = SPIBase.ProductCategories.prcat_AtlantaPro Then
                                SyncScheduling.RescheduleSQL(EventSeverity, EventCategory, ErrMsg, schedule, schedLog, schedDiff, ForceFullSQLBackup)
                            Else
                                SyncScheduling.Reschedule(EventSeverity, EventCategory, ErrMsg, schedule)
                            End If
                        End If
                    End If
                End If

                ' Reset the failure count
                psched.FailCount = 0

                ' Here we shed the busy flag so the schedule does not stay busy due to errors
                psched.Flags = psched.Flags And Not (SchedulesFlags.Flags_RunOnceAtInitDone Or SchedulesFlags.Flags_SureSyncIsBusy)

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Updating: " & schedule.ToString), True)
                    If Not schedLog Is Nothing Then cSPI.cSPILog.InsertMsg(String.Format("Updating SQL Diff: " & schedLog.ToString), True)
                    If Not schedDiff Is Nothing Then cSPI.cSPILog.InsertMsg(String.Format("Updating SQL Log: " & schedDiff.ToString), True)
                End If
                ' The event is logged only when one of the branches above set a severity.
                cSyncDBAccess.SaveChanges(sdba)
                If EventSeverity <> SPIBase.EventSeverity.sev_None Then
                    cSPI.SPI_ErrClear()
                    cSyncCommon.LogEvent(EventSeverity, EventCategory, ErrMsg,,, False,,, 0, 0)
                End If
                ' send a message to any rtm or scheduling clients that the schedule has been updated
                cProgress.SendRecScheduleChanged(schedule)
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Error, SPIBase.EventCategory.evc_Internal, SPI_Msg(SyncFilesMsgId.BackupFailure),,, False,,, 0, 0)
        End Try
        cSPI.SPIExit(EnterId)

        cSyncCommon.LockTables.ReleaseMutex()

    End Sub





    ''' <summary>
    ''' Looks the relation up through the global JobSet, not Me. An unknown id maps to index 0 and
    ''' so returns the placeholder slot, which is Nothing.
    ''' </summary>
    Public Function JobItemForRelationId(ByVal RelationId As Integer) As JobItem
        ' this code assumes all jobs are initialized
        ' so that live Monitors are taken care of
        Return JobSet.JobItem(JobSet.RelIndexFromRelationId(RelationId))
    End Function

    ''' <summary>
    ''' Linear search. For example, with ids {42, 57}, the id 57 returns 2 and the id 99 returns 0.
    ''' </summary>
    Public Function RelIndexFromRelationId(ByVal RelationId As Integer) As Integer
        ' returns index to the JobSet list
        ' or 0 if no relationship with that id exists
        RelIndexFromRelationId = 0
        For I As Integer = 0 To m_RelationIds.Count - 1
            If m_RelationIds(I) = RelationId Then
                Return (I + 1)
            End If
        Next
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Calls the overload with False, meaning the call does not come from a finalizer, so the full
    ''' cleanup runs.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(FromFinalize As Boolean)

        Try
            If FromFinalize Then
                ' NOTE: DO NOT RESPOND TO OTHER MANAGED OBJECTS IN FINALIZE()
                ' IN OTHER WORDS DO NOT CALL OTHER CLASS OBJECTS DISPOSE()
                ' OR FINALIZE() FUNCTIONS BECAUSE THEY MAY ALREADY BE DISPOSED
                cSPI.cSPILog.InsertMsg("JobItemsSet.Finalize called", True)
            Else
                Dim EnterId As Integer

                EnterId = cSPI.SPIEnter("JobItemsSet.Dispose")
                ' This block runs only while relations are still counted, which is not the case
                ' after Completed.
                If m_NumRelItems > 0 Then
                    Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                        ' scan and file changes total over all the relations for this job
                        Dim R As JobStatistics = cProgress.CurrentJobStatistics

                        If cProgress IsNot Nothing Then
                            ' In test-and-trace or preview runs without warnings, the job log rows
                            ' for this ExecId are deleted.
                            If SyncRunMode = SyncRunModes.TestAndTrace OrElse SyncRunMode = SyncRunModes.Preview Then
                                If R.NumWarnings = 0 Then
                                    ' preview run we delete our logs from the EXECID
                                    cSyncDBAccess.ExecuteSqlCommand(sdba, "DELETE l FROM JobLogs as l " _
                                         & "WHERE l.ExecId =@P0 ", cSyncCommon.ExecId)
                                End If
                            End If
                        End If

                        If SyncRunMode = SyncRunModes.TestAndTrace OrElse SyncRunMode = SyncRunModes.Preview Then
                            ' In test-and-trace or preview runs, the schedule goes back to Waiting
                            ' with no busy process. A run-once-at-init schedule goes back to Hold,
                            ' and a run-once-done schedule goes to Done, each with its flag
                            ' cleared.
                            If SyncObjType = SyncObjectTypes.Schedule Then
                                Try
                                    cSyncCommon.LockTables.WaitOne()

                                    Dim schedule As Schedule = EntityHelper.ExecuteLinqQuery(Function() (From s In sdba.Schedules Where s.ScheduleId = cSyncCommon.ScheduleId Select s).FirstOrDefault, "SchedulesRow")
                                    If schedule Is Nothing Then Throw New ApplicationException($"ScheduleId {cSyncCommon.ScheduleId:n0} was not found.")

                                    With schedule
                                        .Status = ScheduleStatus_Waiting
                                        .BusyProcessId = 0
                                        If (.Flags And SchedulesFlags.Flags_RunOnceAtInit) Then
                                            .Status = ScheduleStatus_Hold
                                            .Flags = .Flags And Not SchedulesFlags.Flags_RunOnceAtInit
                                        ElseIf (.Flags And SchedulesFlags.Flags_RunOnceAtInitDone) Then
                                            .Status = ScheduleStatus_Done
                                            .Flags = .Flags And Not SchedulesFlags.Flags_RunOnceAtInitDone
                                        End If
                                        cSPI.cSPILog.InsertMsg("Schedule/Real-Time Monitor Status=" & .Status, True)
                                    End With
                                    cSyncDBAccess.SaveChanges(sdba)
                                    ' send a message to any rtm or scheduling clients that the schedule has been updated
                                    cProgress.SendRecScheduleChanged(schedule)
                                Catch ex As Exception
                                    SPI_AssertErrAttach(ex)
                                Finally
                                    cSyncCommon.LockTables.ReleaseMutex()
                                End Try
                            End If
                        End If

                    End Using

                End If
                ' Destructor and EndJournalJobs run on every explicit Dispose, whether or not the
                ' block above ran.
                Destructor()
                EndJournalJobs()
                ' Called to prevent the finalize code from being called after the Dispose() call explicitly
                GC.SuppressFinalize(Me)
                cSPI.SPIExit(EnterId)
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            DebugNotify("", EventLogEntryType.Error, False)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Sends a remove request to every agent with a connected journal, with all identifiers zeroed
    ''' except the job ids. When the cancel flags ask to keep locks, it returns before sending
    ''' anything.
    ''' </summary>
    Private Sub EndJournalJobs()
        ' Routine is called when we want to abort as it removes all remaining
        ' jobs with the service

        Dim EnterId As Integer
        Dim ComServiceSet As List(Of ComServiceItem)
        Try
            EnterId = cSPI.SPIEnter("JobItemsSet.EndJournalJobs")

            ComServiceSet = ServiceSet.CloneAgentList()
            If (CancelFlags And SPIFileIOShared.CommandRequest.CommandFlags.KeepLocks) <> 0 Then
                cSPI.cSPILog.InsertMsg("Preserving Locks - No EndJob will be sent. ", True)
                Return
            End If

            For Each ComServiceItem As ComServiceItem In ComServiceSet
                If ComServiceItem.JrnlConnected Then
                    Dim request As New Global.MELRADEXFileIOShared.RequestMonitor
                    request.RequestId = Guid.NewGuid
                    request.Flags = RequestMonitor.RequestFlags.Flags_None
                    request.JobDisplayId = ServiceSet.JobDisplayId
                    request.JobId = ServiceSet.JobId
                    request.RelationId = 0
                    request.RequestType = RequestMonitor.RequestTypes.requestcore_Remove
                    request.RootIndex = 0
                    request.RootPath = ""
                    request.Rules = Nothing
                    request.StartJournalId = 0
                    request.StartUSN = 0
                    request.StopUSN = 0
                    ' Each agent has its own Try, so one failed request is attached and the loop
                    ' continues with the next agent.
                    Try
                        JrnlMonRequest(ComServiceItem, request)
                    Catch ex As Exception
                        SPI_AssertErrAttach(ex)
                    End Try
                End If
            Next
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current interval's statistics row, restarts the interval clock, and logs folder,
    ''' file and error counts. ClearStats (True by default) then zeroes the byte counters and
    ''' relation statistics for the next interval.
    ''' </summary>
    Public Sub LogBetweenIntervals(Optional ByRef ClearStats As Boolean = True)
        Dim EnterId As Integer

        Try
            EnterId = cSPI.SPIEnter("JobItemsSet.LogBetweenIntervals")
            Dim JobStats As JobStatistics = cProgress.CurrentRelationStatistics

            Const ForInterval As Boolean = True
            ' ForInterval with no RelItem makes WriteStatistics use the relation statistics and
            ' the step start time.
            WriteStatistics(BytesDeleted, BytesTransmitted, SourceBytes, SourceBytesForDelta, LocalDeltaBytes, DeltaModeBytes, Nothing, ForInterval)
            ' the above writes the statistics for the interval into the statistics table
            cProgress.SetIntervalStartTime(DateTime.UtcNow)

            cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_IntervalStats, String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsBetweenFolders), JobStats.FoldersAdded.ToString("#,##0"), JobStats.FoldersAltered.ToString("#,##0"), JobStats.FoldersDeleted.ToString("#,##0"), JobStats.FoldersScanned.ToString("#,##0")))
            cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_IntervalStats,
                                        String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsBetweenFiles), cSPI.SPI_FormatByteCount(JobStats.BytesCopied), cSPI.SPI_FormatByteCount(BytesDeleted),
                                                JobStats.FilesAdded.ToString("#,##0"), JobStats.FilesReplaced.ToString("#,##0"), JobStats.FilesAltered.ToString("#,##0"), JobStats.FilesDeleted.ToString("#,##0"), JobStats.FilesScanned.ToString("#,##0")))
            cSyncCommon.LogEvent(SPIBase.EventSeverity.sev_Info, SPIBase.EventCategory.evc_IntervalStats,
                                        String.Format(SPI_Msg(SyncFilesMsgId.BackupStatsBetweenErrors), JobStats.NumWarnings.ToString("#,##0"), JobStats.NumExceptions.ToString("#,##0")))
            If ClearStats Then
                BytesDeleted = 0
                BytesTransmitted = 0
                SourceBytes = 0
                SourceBytesForDelta = 0
                LocalDeltaBytes = 0
                DeltaModeBytes = 0
                cProgress.ClearRelationStatistics()
            End If

            JobStats = Nothing

        Catch ex As Exception
            AssertDebugNotify(ex, , , , , MsgBoxStyle.Exclamation)
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes preview rows for every initialized job's relation while holding
    ''' cSyncCommon.LockTables, opening one context per relation.
    ''' </summary>
    Public Sub DeleteOldPreviewRecords(ByVal RelationId As Integer)
        Dim EnterId As Integer
        Try
            EnterId = cSPI.SPIEnter("JobItemsSet.DeleteOldPreviewRecords")
            cSyncCommon.LockTables.WaitOne()
            cProgress.StartInitTask(SPI_Msg(SyncFilesMsgId.DeleteOldPreviews), False)
            For Each RelItem In InitializedJobs
                Using sdba As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                    ' this code is not needed outside a preview job.
                    cSyncDBAccess.ExecuteSqlCommand(sdba, "Delete Previews where RelationId=@P0 ", RelItem.RelationId)
                End Using
            Next
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPIExit(EnterId)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to each initialized job. Jobs that are not initialized, or that have no roots, are
    ''' not purged.
    ''' </summary>
    Public Sub PurgeObsoleteNodesForAllJobs(ByVal PurgeAll As Boolean)
        For Each job In InitializedJobs
            job.PurgeObsoleteNodes(PurgeAll)
        Next
    End Sub

End Class
End Namespace
