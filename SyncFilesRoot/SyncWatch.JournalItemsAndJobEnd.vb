' Builds change-journal file task requests and manages the end of a job. CreateJrnlWorkItem turns
' one journal event into a FileTaskRequest with an action path for each root of the job, and only
' the triggering root gets the event's USN, FRN and time. NextIntervalForSizeFilter and
' FindMonitorInterval walk m_Intervals forward from the current time to find when a file of a
' given size may next be processed. ProcessRelationComplete drains task queues, saves queued
' journal items, checkpoints journals and closes the relation, all while holding
' cSyncCommon.LockTables. CancelJob stores the new status in cSyncCommon.SyncStatus from any
' thread, but only the main thread logs it and cancels the queue; ReleaseFileLock frees a task's
' lock and delayed scan.
Imports System.Data.SqlClient
Imports SPIStdBaseLib.SPIBase
Imports SPIStdEnumLib.SPIEnums
Imports SPIFileIOShared
Imports SPIFileIOShared.FileTaskRequest
Imports SPIStdBaseWLib.MachineName
Imports SPIStdEnumLib.MFTEnums
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SyncCommonLib
Imports SyncCommonLib.JobSetStatic
Imports SyncCommonLib.TaskRequest
Imports System.Threading
Imports SyncScheduling

Namespace SyncFilesRoot
Partial Friend Class SyncWatch


    ''' <summary>
    ''' Throws if Job or Job.Roots is missing; any error is attached and rethrown, and SPIExit
    ''' always runs in the Finally block.
    ''' </summary>
    Friend Function CreateJrnlWorkItem(ByVal Job As JobItem,
                                       ByVal TriggerRootPathId As Guid,
                                       ByVal Subfolder As String,
                                       ByVal FileName As String,
                                       ByVal IsFolder As Boolean,
                                       ByVal WhenToProcess As Date,
                                       ByVal EventTime As Date,
                                       ByVal MonReason As SPIEnums.USN_ReasonCodes,
                                       ByVal RetryReason As SPIBase.EventCategory,
                                       ByVal FRN As SPIFileIOShared.FRN,
                                       ByVal USN As Long,
                                       ByVal QID As Guid,
                                       ByVal FileLockHeld As Boolean,
                                       Optional RuleNumber As Integer = 0,
                                       Optional ByVal ScanReasonFlags As FileTaskRequest.RequestFlags = 0) As FileTaskRequest
        Const cProcName As String = "SyncWatch.CreateJrnlWorkItem"
        Dim SPIEnterId As Integer

        Try
            SPIEnterId = cSPI.SPIEnter(cProcName)

            ' Check input args for errors. 
            If Job Is Nothing Then
                Throw New ApplicationException("Missing Job reference")

            ElseIf Job.Roots Is Nothing Then
                Throw New ApplicationException("Missing Job.Roots reference")

            End If

            ' The request is sized to the number of root paths, and the loop below fills
            ' ActionPaths from index 0 in the dictionary's enumeration order.
            CreateJrnlWorkItem = New FileTaskRequest(Job.Roots.RootPathDictionary.Count)

            With CreateJrnlWorkItem
                .RequestId = Guid.NewGuid
                .AgentCompressLevel = Job.CompressLevel
                .BlocksTransmitted = 0
                .BytesCopied = 0
                .BytesTransmitted = 0
                ' When MonReason has several reason bits set, the first match in this order wins:
                ' rename-new, rename-old, create, delete, then write. For example, create plus
                ' rename-new gives RenameNewEvent, and a plain data change falls through to
                ' WriteEvent.
                If (MonReason And SPIEnums.USN_ReasonCodes.USN_REASON_RENAME_NEW_NAME) <> 0 Then
                    .ChangeEvent = SPIEnums.MonitorChangeEvents.RenameNewEvent
                ElseIf (MonReason And SPIEnums.USN_ReasonCodes.USN_REASON_RENAME_OLD_NAME) <> 0 Then
                    .ChangeEvent = SPIEnums.MonitorChangeEvents.RenameOldEvent
                ElseIf (MonReason And SPIEnums.USN_ReasonCodes.USN_REASON_FILE_CREATE) <> 0 Then
                    .ChangeEvent = SPIEnums.MonitorChangeEvents.CreateEvent
                ElseIf (MonReason And SPIEnums.USN_ReasonCodes.USN_REASON_FILE_DELETE) <> 0 Then
                    .ChangeEvent = SPIEnums.MonitorChangeEvents.DeleteEvent
                Else
                    .ChangeEvent = SPIEnums.MonitorChangeEvents.WriteEvent
                End If
                .ex = Nothing
                .EventTime = EventTime
                .FileAction = ActionRequests.GenericCopy
                .FileActnFlags = 0I
                .FileRetriesAllowed = Job.RetryFileCount
                .FileRetriesAttempted = 0
                .FileRetryDelay = Job.RetryFileWait
                .Flags = 0
                ' Only the ScanReasonFlags bits inside the &H1FF0000 mask are carried over, and
                ' any other caller bits are dropped.
                .Flags = .Flags Or (ScanReasonFlags And &H1FF0000)
                If FileLockHeld Then
                    .Flags = .Flags Or FileTaskRequest.RequestFlags.FileLockHeld
                End If
                .HasFtpActionPath = False
                .IdxRel = Job.RelIndex
                .IsFolder = IsFolder
                .JrnlItemNumber = 0
                .JrnlStartTime = DBDateZero
                .MaxDataBlocksize = 0
                .MaxNetLoad = 0
                .MonReason = MonReason
                ' The node key joins the relation index and the upper-cased subfolder, so RelIndex
                ' 3 with "data\sub\" gives "3|DATA\SUB\".
                .NodeItemId = Job.RelIndex & "|" & Subfolder.ToUpperInvariant
                .OpenRetriesAllowed = 0
                .OpenRetriesAttempted = 0
                .OpenRetryDelay = 0
                ' A file monitor retries opens without limit and with no delay, while other object
                ' types keep zero open retries.
                If Globals.SyncObjType = SyncObjectTypes.FileMonitor Then
                    .OpenRetriesAllowed = Integer.MaxValue
                    .OpenRetryDelay = 0
                End If
                .PeakBandwidth = 0
                .PrimaryFileName = FileName
                .QID = QID
                .RetryReason = RetryReason
                .RuleNum = RuleNumber
                .SourcePathIdx = -1
                .Subfolder = Subfolder
                .TaskFinishTime = DBDateZero
                .TaskQueueTime = Date.UtcNow
                .TaskStartTime = DBDateZero
                .ThreadPriority = Threading.ThreadPriority.Normal
                .TransmissionTime = 0.0R
                .WhenToProcess = WhenToProcess
            End With

            ' Starts at -1 so that the first root gets index 0 after the increment. IdxPath
            ' matches the position in ActionPaths.
            Dim RPIdx As Integer = -1
            With CreateJrnlWorkItem

                For Each RootPath As RootPathItem In Job.Roots.RootPathDictionary.Values
                    RPIdx += 1

                    With .ActionPaths(RPIdx)
                        .ActionResult = 0
                        .AgentTimeDiff = New TimeSpan(0)
                        ' Agent fields are filled only when the root has a communication service.
                        ' Otherwise the time difference stays zero and the names keep whatever the
                        ' new request held.
                        If Not RootPath.ComService Is Nothing Then
                            .ComServiceAccessName = RootPath.ComServiceName
                            .ComServerName = RootPath.ComService.ComServerName
                            .AgentTimeDiff = RootPath.ComService.ServerTimeDiff
                        End If
                        .ArchiveVersion = 0
                        .ArchiveVersionPrior = 0
                        .CopyStats = Nothing
                        .BytesDeleted = 0
                        .FileHistFlags = 0I
                        .FileName = FileName
                        .FRN = New SPIFileIOShared.FRN With {.FRN1 = 0, .FRN2 = 0}
                        .FtpProperties = RootPath.FTPInfo
                        .IdxPath = RPIdx
                        .IsFTP = RootPath.IsFtp
                        .IsSourcePath = False

                        .NewFileName = ""
                        .ResultEx = Nothing
                        .RootIndex = RootPath.RootIndex
                        .RootPath = RootPath.Path
                        If RootPath.Server Is Nothing Then
                            .ServerName = ""
                        Else
                            .ServerName = RootPath.Server.ServerName
                        End If
                        .SuperOpenParams = Nothing
                        .USN = 0
                        .USNDate = DBDateZero
                        .VolumeKey = RootPath.Volume.VolumeKey.ToUpperInvariant
                        ' Only the root whose id equals TriggerRootPathId gets the event's USN,
                        ' FRN and time, and becomes TriggerPathIdx. Every other root keeps a zero
                        ' FRN, a zero USN and DBDateZero. If no root matches, TriggerPathIdx is
                        ' not assigned here.
                        If RootPath.RootPathId = TriggerRootPathId Then
                            CreateJrnlWorkItem.TriggerPathIdx = RPIdx
                            .USN = USN
                            .USNDate = EventTime
                            .FRN = FRN
                        End If
                        .Flags = 0
                        .OpenFlags = 0
                        If RootPath.UseChangeJournal Then
                            .Flags = .Flags Or ActionPath.ActionPathFlags.W2kJrnlSupported
                        End If
                        ' The file-system comparison is exact and case-sensitive, so only "NTFS"
                        ' and "ReFS" mark the path as supporting super-open.
                        If RootPath.Volume.FileSystemType = "NTFS" OrElse
                                RootPath.Volume.FileSystemType = "ReFS" Then
                            .Flags = .Flags Or ActionPath.ActionPathFlags.SupportsSuperOpen
                        End If
                    End With
                Next

            End With

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "")
            Throw

        Finally
            cSPI.SPIExit(SPIEnterId)

        End Try

    End Function

    ''' <summary>
    ''' Returns the UTC time at which a file of FileSize may be processed, or DBDateZero if no
    ''' interval accepts it. It tests at most m_Intervals.Count candidates, starting from the local
    ''' time now.
    ''' </summary>
    Public Function NextIntervalForSizeFilter(ByVal FileSize As Long) As Date
        Const cProcName As String = "SyncWatch.NextIntervalForSizeFilter"

        Dim SPIEnterId As Integer
        Dim IntervalMatched As TInterval = Nothing
        Dim TestDate As Date = Now
        Dim TestDate1 As Date

        Try

            SPIEnterId = cSPI.SPIEnter(cProcName)
            ' Each pass either jumps TestDate to the next interval start or, if the current
            ' interval rejects the size, to that interval's end. A miss therefore still uses up
            ' one of the Count passes.
            For IdxInterval As Integer = 1 To m_Intervals.Count
                Dim IntervalForDay As TInterval
                Dim PrevInterval As TInterval = Nothing

                ' Method tries to handle all the special cases
                IntervalForDay = FindMonitorInterval(TestDate, PrevInterval, TestDate1)
                ' When TestDate lies outside every interval, it moves to the earliest upcoming
                ' start that FindMonitorInterval reported, and the next pass tests from there.
                If IntervalForDay Is Nothing Then
                    'Try Again
                    TestDate = TestDate1
                Else
                    With IntervalForDay
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("TestDate={0:yyyy-MM-dd HH:mm:ss}, IdxInterval={1}, " &
                                "FileSize={2:n0}, FilterFileSize={3:n0}, " &
                                "StartTime={4:n0}, EndTime={5:n0}", TestDate, IdxInterval,
                                                                FileSize, .FilterFileSize,
                                                                .StartTime, .EndTime))
                        End If

                        ' A non-negative FilterFileSize is a minimum and inclusive: with 1000, a
                        ' 1000-byte file matches. A negative value is an exclusive maximum of its
                        ' absolute size: with -1000, a 999-byte file matches and a 1000-byte file
                        ' does not.
                        If .FilterFileSize >= 0 Then
                            'If size must be > Filter Setting
                            If FileSize >= .FilterFileSize Then
                                IntervalMatched = IntervalForDay
                                Exit For

                            Else
                                GoTo ProcessNextInterval

                            End If

                        ElseIf FileSize < (.FilterFileSize * -1) Then
                            'If size must be less than this interval
                            IntervalMatched = IntervalForDay
                            Exit For

                        End If
' Both rejection paths reach this point, so TestDate moves to the current interval's end and the
' search resumes there.
ProcessNextInterval:
                        'Move to the next interval even if no match was found
                        'Important to  force us to Start Time if LessThan does not match
                        Dim NextTestDate As Date = TestDate.Date.AddSeconds(.EndTime)

                        ' EndTime is seconds past midnight. If that time is already behind
                        ' TestDate, as when the interval crosses midnight, the end is on the next
                        ' day. For example, TestDate 23:00 with EndTime 3600 gives 01:00 tomorrow.
                        If NextTestDate < TestDate Then
                            NextTestDate = NextTestDate.AddDays(1)
                        End If

                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg(String.Format("Skipping Interval={0} for TestDate={1:yyyy-MM-dd HH:mm:ss}. " &
                                                                 "Next TestDate={2:yyyy-MM-dd HH:mm:ss}", IdxInterval, TestDate, NextTestDate))
                        End If

                        TestDate = NextTestDate

                    End With

                End If

            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "")
            Throw

        Finally
            ' The result is set in Finally from IntervalMatched. When an exception is being
            ' rethrown, the caller still gets the exception and not this value.
            If IntervalMatched Is Nothing Then
                NextIntervalForSizeFilter = DBDateZero
            Else
                NextIntervalForSizeFilter = TestDate.ToUniversalTime
            End If

            cSPI.SPIExit(SPIEnterId)

        End Try

    End Function

    ''' <summary>
    ''' Returns the first interval in m_Intervals that contains TestDate, according to
    ''' TestIfInInterval. If none does, it returns Nothing, and NextIntervalDate and NextInterval
    ''' hold the earliest upcoming start over all intervals.
    ''' </summary>
    Private Function FindMonitorInterval(ByVal TestDate As Date,
                                         ByRef NextInterval As TInterval,
                                         ByRef NextIntervalDate As Date
                                         ) As TInterval
        Dim TestDay As Date = TestDate.Date
        Dim TestSeconds As Double = TestDate.TimeOfDay.TotalSeconds

        ' DBDateSafeMax is the starting value, so the first candidate start is always smaller and
        ' gets recorded.
        NextIntervalDate = DBDateSafeMax
        NextInterval = Nothing

        For Each IdxInterval As TInterval In m_Intervals
            If TestIfInInterval(IdxInterval, TestDate, TestSeconds) Then
                Return IdxInterval

            Else
                With IdxInterval
                    ' The weekday index runs from 1 to 7 with Sunday as 1, matching the Weekdays
                    ' flags of the interval. StartTime is seconds past midnight.
                    Dim IdxWeekday As Integer = Weekday(TestDay, FirstDayOfWeek.Sunday)
                    Dim TestDate1 As Date = TestDay.AddSeconds(.StartTime)

                    ' A start that is equal to or earlier than TestDate has passed for today, so
                    ' the search begins with tomorrow. For example, on Friday at 10:00 with
                    ' StartTime 08:00 and only Monday flagged, the candidates are Saturday, then
                    ' Sunday, then Monday 08:00.
                    If TestDate >= TestDate1 Then
                        IdxWeekday += 1
                        If IdxWeekday > 7 Then IdxWeekday = 1
                        TestDate1 = TestDate1.AddDays(1)
                    End If
                    Do Until .Weekdays(IdxWeekday) = 1
                        IdxWeekday += 1
                        If IdxWeekday > 7 Then IdxWeekday = 1
                        TestDate1 = TestDate1.AddDays(1)
                    Loop

                    ' TestDate1 now contains the smallest date for this interval
                    If TestDate1 < NextIntervalDate Then
                        NextIntervalDate = TestDate1
                        NextInterval = IdxInterval
                    End If
                End With
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Holds cSyncCommon.LockTables for the whole completion and releases it in Finally, including
    ''' on the early Preview exit.
    ''' </summary>
    Private Sub ProcessRelationComplete()
        Const cProcName As String = "SyncWatch.ProcessRelationComplete"
        Dim SPIEnterId As Integer

        Try
            SPIEnterId = cSPI.SPIEnter(cProcName)

            cSyncCommon.LockTables.WaitOne()

            If CurJobItem IsNot Nothing Then
                cSPI.cSPILog.InsertMsg(String.Format("Completing Job Index={0}, ID={1}, Name={2}",
                                                 CurJobItem.RelIndex, CurJobItem.RelationId, CurJobItem.Name))
            End If

            ' Completed tasks are processed first, so their results are recorded before the
            ' journal queue is saved and the cancel state is checked.
            cProgress.StartInitTask("Terminating job...")
            'Perform final file processing before cancel check
            SyncFiles.ProcessCompletedFileTasks("")

            'Now clean up the check point queue
            Try
                ' WriteQueueCollectionLock guards the queued journal items while they are saved
                ' and the flush state is reset. It is released even if saving throws.
                WriteQueueCollectionLock.WaitOne()
                SaveQueuedJrnlItems()
                m_TimeForNextJrnlWork = DBDateZero
                m_FlushingChangeJournal = False

            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw

            Finally
                WriteQueueCollectionLock.ReleaseMutex()

            End Try

            IsJobCanceling(SureSyncEnums.SyncStsTypes.SyncCompleted)
            ' Delayed requests are queued again only when the status is completed or higher. A
            ' lower status leaves them unretried.
            If cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.SyncCompleted Then
                cQueueMgr.QueueAllDelayedRequests()
            Else
                'No more Delayed retries will be tried
            End If

            ' Polls every 500 ms and processes finished tasks until the queue manager reports that
            ' all requests are complete. Only then is the queue cancelled and the change journals
            ' checkpointed.
            Do Until cQueueMgr.AllTaskRequestsComplete
                SyncFiles.ProcessCompletedFileTasks("")
                Thread.Sleep(500)
            Loop
            cQueueMgr.CancelJob(True)
            CheckpointChangeJournals(False)

            If Globals.SyncObjType <> SyncObjectTypes.FileMonitor Then
                'File Monitor determines its own retry settings
                ScanManager.ReportRetriesForNextSchedule()
            End If

            cProgress.NeedRetryCounts = True
            cProgress.ComputeNumQueuedForRetry()

            ' Preview returns here and keeps CurJobItem, the interval state and the event filter.
            ' Only real runs reset them below.
            If SyncRunMode = SureSyncEnums.SyncRunModes.Preview Then
                'Preview is a special case
                'Do not close relation
                Exit Sub
            Else
                'If there is a job item
                ' Unlock JobSet in case UI needs write lock
                If Globals.SyncObjType <> SyncObjectTypes.FileMonitor Then
                    'File Monitor leaves Job Set locked
                    'This allow none-UI sources to display (read) JobSet information
                    'While the AutoSync Service is active
                    If CurJobItem.Rules IsNot Nothing AndAlso CurJobItem.MigrateRuleIdx > 0 Then
                        ' For a migrate rule, the shares of the rule's source root are removed. If
                        ' that fails, an exception with the path is thrown before the relation is
                        ' closed.
                        Dim CurRuleItem As RuleItem = CurJobItem.Rules.FindRuleForRuleNumber(CurJobItem.MigrateRuleIdx)
                        If Not MigratePro.DeleteShares(CurRuleItem.RuleSourceRoot.Server, CurRuleItem.RuleSourceRoot.ComService,
                                                             CurRuleItem.RuleSourceRoot.PathFromRoot(True, True, False, False, 0)) Then
                            Throw New ApplicationException(String.Format(SPI_Msg(SPIE.MigrateErrShareClear), CurRuleItem.RuleSourceRoot.PathFromRoot(True, True, False, False, 0)))
                        End If

                    End If
                    ' Only non-monitor objects close the relation, while a file monitor keeps the
                    ' job set locked. CurJobItem and cRuleSet are cleared in both cases.
                    JobSet.CloseRelation(CurJobItem.RelIndex)

                End If

                'Completed Complete
                CurJobItem = Nothing
                cRuleSet = Nothing

            End If

            ' Resetting the interval state makes the next run initialize its intervals again.
            ActiveInterval = Nothing
            m_IntervalsInitialized = False

            ' We've completed this preview/run, don't do any more filtering of events
            cQueueMgr.ClearEventFilter()

            'If this was a OneTime Monitor that was waiting, cancel it
            If Globals.SyncObjType = SyncObjectTypes.FileMonitor AndAlso
              cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.SyncCompleted Then
                'Monitor is is waiting for changes and was scheduled for only one time
                'So mark that we are done with the file monitor
                cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.SyncCanceled)
            End If


        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.SPIExit(SPIEnterId)
            cSyncCommon.LockTables.ReleaseMutex()

        End Try

    End Sub

    ''' <summary>
    ''' SyncCanceledRelId is static, so it lasts across calls. It starts at -1, becomes 0 once the
    ''' status is completed or higher, and otherwise holds the relation id of the job being
    ''' cancelled.
    ''' </summary>
    Public Sub CancelJob(Optional ByVal CancelType As SureSyncEnums.SyncStsTypes =
                         SureSyncEnums.SyncStsTypes.SyncCanceled)
        Const cProcName As String = "SyncWatch.CancelJob"

        'We need an explicit static var decl since we are using a parameter
        Static SyncCanceledRelId As Integer = -1
        Dim SPIEnterId As Integer

        Try
            SPIEnterId = cSPI.SPIEnter(cProcName & " " & CancelType.ToString)

            ' A repeat call after a completed-or-higher cancel has been fully processed returns at
            ' once, so the status is not overwritten.
            If cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.SyncCompleted _
                    AndAlso SyncCanceledRelId = 0 Then
                Exit Sub
            End If
            ' The status is stored before the thread check, so a worker thread only flags the
            ' cancel. The logging and queue cancelling below run when the main thread calls this
            ' method.
            cSyncCommon.SyncStatus = CancelType

            If MainThreadId <> Thread.CurrentThread.ManagedThreadId Then
                'Termination must be processed by the Main Thread
                'Allow other thread to wait on Progress.CancelJob
                cSPI.cSPILog.InsertMsg("Cancel delayed until it can be processed by the Main Thread.")
                Exit Sub
            End If

            ' A completion for the same relation that was already cancelled is left for relation
            ' completion, which can restart it on a schedule.
            If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.SyncCompleted AndAlso
                                CurJobItem IsNot Nothing AndAlso CurJobItem.RelationId = SyncCanceledRelId Then
                'Allow Relation complete to restart them on a schedule
                Exit Sub
            End If

            Dim MsgSeverity As SPIBase.EventSeverity

            ' With no canceller recorded, "System" is used. In Preview, a Stop command for the
            ' preview job is also sent to the local service.
            If Len(CanceledBy) = 0 Then
                CanceledBy = "System"
                'Might have been canceled from UI or command line so tell service to run from user that started it
                'EventId is always -1 for AS and Archive Commands
                ' For MonCommands just let the monitor handle cancelling itself
                If SyncRunMode = SureSyncEnums.SyncRunModes.Preview Then
                    'Cancel was requested by the UI so pass it back to the service
                    ' so that only one central instance processes the request
                    ' If the canceler and the processor are the same, then  the UI 
                    ' does not need to wait for the service for a response
                    Dim CommandRequest As New SPIFileIOShared.CommandRequest
                    With CommandRequest
                        .CommandText = ""
                        .CommandType = SPIFileIOShared.CommandRequest.CommandTypes.Stop
                        .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID())
                        .FolderId = 0
                        .JobId = g_PreviewJobId
                        .PermissionsGranted = 0
                        .RelationId = 0
                        ServiceSet.LocalServiceItem.StatusSendCommand(CommandRequest)
                    End With
                End If
            End If

            ' Ensure that the CanceledFrom field is initialized here. 
            If Len(CanceledFrom) = 0 Then
                CanceledFrom = LocalMachine.ComputerName
            End If

            ' Warning is the default. An aborted relation raises it to Failure, or to Fatal for a
            ' file monitor.
            MsgSeverity = EventSeverity.Warning
            If JobSet.RelationAborted Then
                If SyncObjType <> SyncObjectTypes.FileMonitor Then
                    MsgSeverity = EventSeverity.Failure
                Else
                    MsgSeverity = EventSeverity.Fatal
                End If
            End If
            cSPI.SPI_ErrClear()
            ' A status equal to SyncCanceled is logged as a sync cancel request. Any other status
            ' is logged as a job cancel request, and only when a current job exists.
            If cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.SyncCanceled Then
                Dim EventMsg As String = $"{SyncObjTypeName} cancel requested by {CanceledBy} on {CanceledFrom}. "
                If Len(CancelComment) > 0 Then
                    EventMsg &= $"Cmt='{CancelComment}'"
                End If

                cSyncCommon.LogEvent(MsgSeverity, EventCategory.SyncCancelRequest, EventMsg)

            ElseIf CurJobItem IsNot Nothing Then
                Dim EventMsg As String = $"Job '{CurJobItem.Name}' cancel requested by {CanceledBy} on {CanceledFrom}. "
                If Len(CancelComment) > 0 Then
                    EventMsg &= $"Cmt='{CancelComment}'"
                End If

                cSyncCommon.LogEvent(MsgSeverity, EventCategory.JobCancelRequest, EventMsg)

            End If

            If cQueueMgr IsNot Nothing Then
                ' The queue manager is told whether this is a normal completion (True) or a cancel
                ' (False).
                cQueueMgr.CancelJob(cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.SyncCompleted)
            End If

            ' Set the event to make sure the main worker thread wakes up
            SignalWorkIsReady()

            If cSyncCommon.SyncStatus >= SureSyncEnums.SyncStsTypes.SyncCompleted Then
                SyncCanceledRelId = 0
            ElseIf CurJobItem IsNot Nothing Then
                SyncCanceledRelId = CurJobItem.RelationId
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw

        Finally
            cSPI.SPIExit(SPIEnterId)
        End Try

    End Sub

    ''' <summary>
    ''' Frees the file lock held for a finished task and releases any scan delayed for the same
    ''' path.
    ''' </summary>
    Private Sub ReleaseFileLock(ByVal ftRequest As FileTaskRequest)
        Const cProcName As String = "SyncWatch.ReleaseFileLock"
        Dim SPIEnterId As Integer

        Try
            SPIEnterId = cSPI.SPIEnter(cProcName)


            With ftRequest
                If g_LockingController IsNot Nothing Then
                    ' The lock name is the subfolder plus the file name. For the "*" file name, it
                    ' is the subfolder without its trailing backslash, so "A\B\" with "*" locks
                    ' "A\B".
                    Dim FileLockName As String = .Subfolder & .PrimaryFileName
                    If .PrimaryFileName = "*" Then
                        FileLockName = cSPI.SPI_NoBackslashAtEnd(.Subfolder)
                    End If
                    g_LockingController.LockRelease(JobSet(.IdxRel).RelationId,
                                                    FileLockName, False)
                End If
                ' The delayed scan is released with the upper-cased subfolder plus file name,
                ' whether or not a locking controller exists.
                ScanManager.ReleaseDelayedScan(JobSet(.IdxRel), (.Subfolder & .PrimaryFileName).ToUpperInvariant)
            End With

        Catch ex As Exception
            ' Unlike the other methods here, a failure is logged as a Fatal event with the path
            ' and is not rethrown.
            Dim SPIException As SPIException = New SPIException(cSPI, ex)
            SPIException.AddMessage(String.Format(SPI_Msg(SPIE.LockReleaseErr) & SPI_Msg(SPIE.SureSyncErrCont), ftRequest.Subfolder & ftRequest.PrimaryFileName))
            SPIException.EventSeverity = EventSeverity.Fatal

            cSyncCommon.LogEvent(SPIException, AgentDisplayName(ftRequest.ComServerName, ftRequest.ComServiceAccessName),
                                 ftRequest.Subfolder & ftRequest.PrimaryFileName, BytesTransmitted:=0,
                                 TransmissionTime:=0, IdxRel:=JobSet(ftRequest.IdxRel).RelationId, JobId:=New Guid,
                                 FolderId:=Nothing, LogId:=0, FullPath:=ftRequest.Subfolder & ftRequest.PrimaryFileName,
                                 AlertFilter:=AlertFilter_FilterTypes.ScanErrs
                                 )
        Finally
            cSPI.SPIExit(SPIEnterId)
        End Try

    End Sub

End Class
End Namespace
