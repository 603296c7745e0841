' Ends sync jobs: it finishes a relation, cancels a job, releases a monitored file lock and saves
' pending journal work, and it runs a background loop that retests file locks.
' ProcessRelationComplete does the ending in a set order. It flushes queue writes, drains journal
' items under WriteQueueCollectionLock, then polls until the queue manager has no active requests.
' After that it checkpoints journals, saves tables, logs queued retries and closes the relation.
' CancelJob and the loop share cSyncCommon.SyncStatus and cQueueMgr, and waiting threads are woken
' through events. m_DirRecs is indexed by IdxDirRec and links a lock request to its watched
' directory and monitor agent.
Imports SyncCommonLib.SyncCommon
Imports SyncAsyncMsgsLib.SyncAsyncMsgs
Imports SPICommonLib.SPICommon
Imports SPICommonLib.SPICommon.NetEnums
Imports SPICommonLib
Imports SPIDBLib
Imports SyncDBLib
Imports SyncDBLib.DBTables
Imports SPIAgentSetLib
Imports SPIAgentSetLib.SPIAgentItem
Imports SyncAsyncMsgsLib
Imports SyncFileTaskLib
Imports SyncFileTaskLib.FileTaskRequest
Imports SyncFileTaskLib.FileTaskRequest.ActionPath
Imports QuaroTo
Imports QuaroTo.SPIServerItem
Imports SPIEMailLib
Imports SyncObjSecurityLib.SyncObjSecurity
Imports SPILicenseLib.SPILicense
Imports System.Threading
Imports System.Runtime.InteropServices
Namespace SyncFilesRoot
Partial Friend Class SPISyncWatch
	Implements IDisposable
#Region "Private Declarations"

	Public Enum EnumTimerEvents As Integer
		TimerEvent = 1
		AlarmEvent = 2
	End Enum

    ''' <summary>
    ''' AlarmEnumCount has the same value as AlarmPingAgents, so it equals the highest alarm rather
    ''' than adding a fifth alarm; m_AlarmTimes is indexed by these values.
    ''' </summary>
    Enum EnumTimerAlarms
        AlarmIntervalStarts = 1
        AlarmIntervalEnds = 2
        AlarmMonitorRetry = 3
        AlarmPingAgents = 4
        AlarmEnumCount = 4
    End Enum

    ''' <summary>
    ''' One watched directory entry in m_DirRecs; ReleaseFileLock uses the length of Path to turn a
    ''' full file path into one relative to this directory.
    ''' </summary>
    Public Structure TDirRecs
        Dim Path As String  'used for Diagnostic displays
        Dim RootPathLen As Integer
        Dim IdxRel As Integer  'Index of Relation (used to check if still Auto Sync)
        Dim RootIndex As Integer  'index into Rel.Roots
        Dim DirWatchIdx As Integer
        Dim DoSubs As Boolean   'True means watch for events on subdirectories of this directory
        Dim RetryTime As DateTime  'used when subrecord is retried due to errors on previous events
        Dim NotifyFlags As SPIAgentSetLib.SPIAgentItem.USN_ReasonCodes
        Dim ServerItem As QuaroTo.SPIServerItem  'Pointer to Server Item
        Dim MonitorAgent As SPIAgentSetLib.SPIAgentItem
        Dim Volume As SPIVolumeInfo
        Dim MonGUID As System.Guid
    End Structure

#End Region
    ''' <summary>
    ''' Order matters: queue and journal items are written before waiting for requests, and the
    ''' relation is closed only after every request has finished and the tables are saved.
    ''' </summary>
    Private Sub ProcessRelationComplete()
        Dim ThisRoutine As Integer
        Try
            ThisRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.ProcessRelationComplete", TracingEnum.Tracing)
            If (Not Rel Is Nothing) Then
                cSPI.cSPILog.InsertMsg(String.Format("Completing Relation Index={0}, ID={1}, Name={2}", _
                                                     Rel.RelIndex, Rel.Id, Rel.Name), _
                                       True, True)
            End If
            Progress.StartInitTask("Waiting for active tasks to complete")
            'Write final db queue items for this relation.
            WriteQueueTableItems()
            ' The mutex keeps other writers off the queue collection while journal items are
            ' saved, and Finally releases it even when saving throws.
            Try
                WriteQueueCollectionLock.WaitOne()
                SaveQueuedJrnlItems()
                ' Resetting the next journal work time and the flushing flag leaves no journal
                ' flush pending for the next relation.
                m_TimeForNextJrnlWork = #1/1/1900#
                m_FlushingChangeJournal = False
            Catch ex As Exception
                SPI_AssertErrAttach(ex)
                Throw
            Finally
                WriteQueueCollectionLock.ReleaseMutex()
            End Try
            Call IsJobCanceling(SyncStsTypes.RunningAuto)
            'Wait for all Requests to complete.
            While cQueueMgr.AllRequestsComplete() = False
                SyncFiles.ProcessCompletedFileTasks("")
                cSPI.SPI_Sleep(500)
            End While
            cQueueMgr.CancelJob(True)

            CheckpointChangeJournals(False)
            'Write any jobs still in the DBQueueTable.
            SaveDBTables()

            ' Migrate link jobs skip the missed-file report and do not close the relation here.
            If SyncObjType <> SyncObjectTypes.ObjTypeMigrateLink Then
                'Write missing File Events to log.
                Dim MaxRunTime As DateTime = System.DateTime.UtcNow.AddDays(1)
                ' When some queue entries are not cached, the Queue table is refilled from the
                ' database for this relation; SQL Server takes named parameters, other providers
                ' take positional ones in the same order.
                If m_UncachedDBQueueEntries Then
                    Dim SQL As String
                    If cAdoNet.IsSqlServer Then
                        SQL = "Select * FROM Queue WHERE RelationId=@RelationId and QRunTime < @ReportDate "
                    Else
                        SQL = "Select * FROM Queue WHERE RelationId=? and QRunTime < ? "
                    End If
                    cAdoNet.FillDataTable(SQL, , CommandType.Text, 600, {Rel.Id, MaxRunTime}, {"@RelationId", "@ReportDate"}, True, cSyncDBAccess.Tables.Queue)
                End If
                For Each dr As QueueRow In cSyncDBAccess.Tables.Queue.Rows
                    With dr
                        If .EventType <> 0 Then
                            If .QRunTime < MaxRunTime Then
                                ' Roots is indexed from 1, so a root index of 0 or above Count is
                                ' skipped rather than read.
                                If .RootIdx > 0 AndAlso .RootIdx <= Rel.Roots.Count Then
                                    Dim FileSpec As String = .QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4
                                    'If the path is too long .QItemSubPath will == "*"
                                    If FileSpec.EndsWith("*") Then Continue For
                                    If FileSpec.EndsWith(".") Then Continue For 'This happens to open files with enough users.

                                    Dim ExtendedMsg As String = ""
                                    ' Only the recheck, file open and connection failed categories
                                    ' produce a log entry; other event types are left silent.
                                    Select Case CType(.EventType, SPICommonLib.SPICommon.EventCategory)
                                        Case EventCategory.ChangeTypeNeedsRecheck
                                            ExtendedMsg = "Source file changed during processing of an open file. "
                                        Case EventCategory.ChangeTypeFileOpen, EventCategory.ChangeTypeConnectionFailed
                                            ExtendedMsg = "File was opened by another user. "
                                        Case Else
                                    End Select
                                    If Len(ExtendedMsg) > 0 Then
                                        Dim rpi As SPIRootPathItem = Rel.Roots(.RootIdx)
                                        cSyncCommon.LogEvent(EventSeverity.Information, CType(.EventType, EventCategory), _
                                            ExtendedMsg & "File was not copied. Scheduled for retry on next scheduled run. ", _
                                            rpi.Path & FileSpec, False, rpi.Agent.AgentName, False, , , Rel.Id)
                                    End If
                                End If
                            End If
                        End If
                    End With
                Next
            End If

            'Update progress form with final results.
            Progress.NeedRetryCounts = True
            Progress.ComputeNumQueuedForRetry()

            ' Test mode returns before the relation is closed and its state cleared, but the
            ' Finally block still writes queue items.
            If SyncRunMode = SyncRunModes.TestMode Then Return   'Leave Relation open for further testing.
            If SyncObjType <> SyncObjectTypes.ObjTypeMigrateLink Then
                ' When a migrate rule is present, shares on that rule's source root path are
                ' deleted, and failure aborts completion with message 4373.
                If Not Rel.Rules Is Nothing AndAlso Rel.MigrateRuleIdx > 0 Then
                    If Not SPIMigratePro.DeleteShares(Rel.Roots(Rel.Rules(Rel.MigrateRuleIdx).iSourceRoot).Server, _
                        Rel.Roots(Rel.Rules(Rel.MigrateRuleIdx).iSourceRoot).Agent, _
                        Rel.Roots(Rel.Rules(Rel.MigrateRuleIdx).iSourceRoot).PathFromRoot(True, True)) Then
                        Throw New Exception(String.Format(SPI_Msg(4373), Rel.Roots(Rel.Rules(Rel.MigrateRuleIdx).iSourceRoot).PathFromRoot(True, True)))
                    End If
                End If
                RelSet.CloseRelation(Rel.RelIndex)
            End If
            ' Clears the per-relation state; ActiveInterval -1 marks that no interval is active.
            Rel = Nothing
            RuleSet = Nothing
            ActiveInterval = -1

            cQueueMgr.ClearEventFilter()

            ' For migrate link jobs still running automatically, completing the relation also
            ' cancels the whole job.
            If SyncObjType = SyncObjectTypes.ObjTypeMigrateLink Then
                If cSyncCommon.SyncStatus = SyncStsTypes.RunningAuto Then
                    SyncWatch.CancelJob(SyncStsTypes.Canceling)
                End If
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Runs on success, on error and on the test mode return, so queued table items are
            ' always written.
            WriteQueueTableItems()
            cSPI.SPI_RoutinePop(ThisRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the job status, tells the queue manager, saves tables and wakes threads that wait on
    ''' the events so they see the new status.
    ''' </summary>
    Public Sub CancelJob(Optional ByVal CancelType As SyncStsTypes = SyncStsTypes.Canceling)
        Dim ThisRoutine As Integer
        Try
            ThisRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.CancelJob " & CancelType.ToString(), TracingEnum.Tracing)
            ' Does nothing while the status is higher than RunningAuto.
            If cSyncCommon.SyncStatus > SyncStsTypes.RunningAuto Then Return
            cSyncCommon.SyncStatus = CancelType
            If cQueueMgr IsNot Nothing Then
                ' Passes True only when CancelType is RunningAuto; for example
                ' CancelJob(Canceling) passes False.
                cQueueMgr.CancelJob(cSyncCommon.SyncStatus = SyncStsTypes.RunningAuto)
            End If
            SaveDBTables()
            If SyncRunMode = SyncRunModes.RunFromPreview Then
                ' Preview runs also wait on RunFromPreviewEvent, so both events are set to release
                ' any waiting thread.
                RunFromPreviewEvent.Set()
            End If
            WorkIsReadyEvent.Set()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(ThisRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Failures are logged as events and never rethrown to the caller.
    ''' </summary>
    Private Sub ReleaseFileLock(ByVal ftRequest As FileTaskRequest)
        Dim MonIdx As Integer = -1
        Dim ThisRoutine As Integer
        Try
            ThisRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.ReleaseFileLock", TracingEnum.Tracing)
            ' While the job is canceling or terminating, the release is only logged.
            If cSyncCommon.SyncStatus = SyncStsTypes.Canceling OrElse cSyncCommon.SyncStatus = SyncStsTypes.Terminating Then
                cSPI.cSPILog.InsertMsg("Release of file lock ignored because program is terminating. " & vbCrLf & "Path=" & ftRequest.Subfolder & ftRequest.PrimaryFileName, True, True)
                Return
            End If
            ' A missing index throws here, and the Catch below logs it.
            If ftRequest.TriggerPathIdx < 0 Then
                Throw New ApplicationException("Missing trigger path index.")
            End If
            Dim TriggerPath As ActionPath = ftRequest.ActionPaths(ftRequest.TriggerPathIdx)
            With TriggerPath
                ' IdxDirRec 0 counts as unset, so valid directory records start at index 1.
                If .IdxDirRec = 0 Then
                    Throw New ApplicationException("Missing IdxDirRec value.")
                End If
                MonIdx = .IdxDirRec
                Dim LockPath As String = ""
                ' Mid is 1-based, so starting at the directory path length plus 2 drops that path
                ' and its separator; e.g. directory "C:\Data" (7) and full path "C:\Data\a\b.txt"
                ' give "a\b.txt".
                LockPath = Mid(RelSet(ftRequest.IdxRel, False).Roots(.RootIndex).Path & ftRequest.Subfolder & ftRequest.PrimaryFileName, Len(m_DirRecs(.IdxDirRec).Path) + 2)
                ' The agent reports failure by returning an exception, which is logged here
                ' without throwing.
                Dim LockErr As SPIException = MonitorAgentSet.LocalAgent.SPIAgent_ReleaseLock(LockPath, .IdxDirRec, True, ftRequest.MonFileId)
                If LockErr IsNot Nothing Then
                    LockErr.AddMessage(String.Format("Unable to unlock file. Path={0}. ", ftRequest.Subfolder & ftRequest.PrimaryFileName))
                    cSPI.cSPILog.InsertMsg(SPIException.SPI_ExceptionMessage(LockErr), True, True)
                End If
            End With
        Catch ex As Exception
            Dim spiEx As New SPIException(cSPI, ex)
            spiEx.AddMessage(String.Format("Unable to unlock file. Path={0}. ", ftRequest.Subfolder & ftRequest.PrimaryFileName))
            spiEx.EventSeverity = EventSeverity.Error
            Dim AgentName As String = ""
            ' MonIdx stays -1 when the failure came before the directory record was read, and the
            ' agent name is then left empty.
            If MonIdx >= 0 Then
                AgentName = m_DirRecs(MonIdx).MonitorAgent.AgentName
            End If
            cSyncCommon.LogEvent(spiEx, AgentName, ftRequest.Subfolder & ftRequest.PrimaryFileName, False, 0L, 0.0, RelSet(ftRequest.IdxRel, False).Id)
        Finally
            cSPI.SPI_RoutinePop(ThisRoutine)
        End Try
    End Sub

    Friend Function GetMonAgent(ByVal MonIdx As Integer) As SPIAgentSetLib.SPIAgentItem
        Return m_DirRecs(MonIdx).MonitorAgent
    End Function

    ''' <summary>
    ''' Pings the monitors only once the ping alarm time has passed.
    ''' </summary>
    Friend Sub PingIfNeeded()
        If m_AlarmTimes(EnumTimerAlarms.AlarmPingAgents) <= DateTime.UtcNow Then
            PingMonitors()
        End If
    End Sub

    Friend Function PreserveLockRequest(ByVal CompletedJrnlItem As FileTaskRequest) As Boolean
        Return False
    End Function

    Friend Sub RetryQueuedEvents(ByVal RelationId As Integer, ByVal FileKey As String)
        If Not MonitorAgentSet.IsFileLocking Then Return
    End Sub

    ''' <summary>
    ''' Drains every journal work item from the queue manager and writes any not yet in the queue
    ''' table to the database queue.
    ''' </summary>
    Private Sub SaveQueuedJrnlItems()
        Dim ThisRoutine As Integer
        Dim JrnlItem As FileTaskRequest
        Dim NextRunTime As DateTime
        Try
            ThisRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.SaveQueuedJrnlItems", TracingEnum.Tracing)
            Do
                ' Returns Nothing once no journal work remains, which ends the loop; NextRunTime
                ' is not used here.
                JrnlItem = cQueueMgr.GetJrnlWork(NextRunTime, True)
                If JrnlItem Is Nothing Then Exit Do
                ' Items already in the queue table are skipped so they are not added twice.
                If Not JrnlItem.InQueueTable Then
                    QueueRequestToDBQueue(JrnlItem, True, #1/1/1900#, False)
                End If
                cQueueMgr.ReleaseJrnlWorkItem(JrnlItem)
            Loop
            WriteQueueTableItems()
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(ThisRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Runs until the program terminates, asking the queue manager to unlock files whose close was
    ''' missed, using a separate clone of the agent set.
    ''' </summary>
    Private Sub TestLocksThread()
        Dim LockAgents As SPIAgentSetLib.SPIAgentSet = Nothing
        Dim ThisRoutine As Integer
        Dim NextTestTime As DateTime
        Dim WaitTime As TimeSpan
        Dim i As Integer
        Dim Connected As Boolean
        Try
            ThisRoutine = cSPI.SPI_RoutinePush("SPISyncWatch.TestLocksThread", TracingEnum.Tracing)
            ' The clone gives this thread its own agent connections and is disposed in Finally.
            LockAgents = AgentSet.Clone(cSPI, True, True, False)
            NextTestTime = #1/1/1900#
            Do While Not cSPI.SPI_TerminateProgram
                If TerminateProg Then Return
                ' Index 0 is skipped; a cloned agent is reconnected only when it is logged off
                ' while its counterpart in AgentSet is logged on.
                For i = 1 To LockAgents.Count() - 1
                    If LockAgents(i) IsNot Nothing AndAlso Not LockAgents(i).LoggedOntoAgent AndAlso AgentSet(i).LoggedOntoAgent Then
                        LockAgents.ConnectAgentToSession(LockAgents(i), Connected, False, True, "")
                    End If
                Next
                ' The wait is 10 minutes by default; when UnlockFilesMissingClose returns True it
                ' shrinks to the time left until 10 seconds from now, at least 1 ms.
                NextTestTime = DateTime.UtcNow.AddSeconds(10)
                WaitTime = TimeSpan.FromMinutes(10)
                If cQueueMgr.UnlockFilesMissingClose(LockAgents, Nothing, RelSet.PriorityDefs.EventDelay(PriorityIdx)) Then
                    WaitTime = NextTestTime - DateTime.UtcNow
                    If WaitTime.TotalMilliseconds < 1 Then
                        WaitTime = TimeSpan.FromMilliseconds(1)
                    End If
                End If
                ' A signal during a wait over 5 seconds shortens the wait to the time left until
                ' NextTestTime; e.g. a signal 2 minutes into a 10-minute wait gives 1 ms, so the
                ' next pass starts almost at once.
                Do
                    If TerminateProg Then Exit Do
                    If Not m_TestLocksEvent.WaitOne(WaitTime) Then Exit Do
                    m_TestLocksEvent.Reset()
                    If WaitTime.TotalSeconds > 5 Then
                        WaitTime = NextTestTime - DateTime.UtcNow
                        If WaitTime.TotalMilliseconds < 1 Then
                            WaitTime = TimeSpan.FromMilliseconds(1)
                        End If
                    End If
                Loop
                m_TestLocksEvent.Reset()
            Loop
        Catch ex As Exception
            ' Any exception ends the thread after the notice, and Finally still disposes the
            ' cloned agents.
            SPI_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            If LockAgents IsNot Nothing Then
                LockAgents.Dispose()
                LockAgents = Nothing
            End If
            cSPI.SPI_RoutinePop(ThisRoutine)
        End Try
    End Sub
End Class
End Namespace
