' Runs one sync job and then closes it. Mainline first hooks this class's file-processing and
' lock-release callbacks into the agent set and queue manager. In relation mode it queues an
' initial scan for each relation and calls ProcessWork once. Otherwise it loops over the
' relations, takes a license for the local server where one is needed, and runs ProcessWork for
' each relation in turn; after each pass it saves counters and tables and clears the loaded
' history. In preview mode it then waits for the run-from-preview signal and runs a second pass.
' cSyncCommon.SyncStatus is the shared state that decides whether a relation is skipped, whether a
' pass repeats and whether the job ends.
Option Strict OFF
Option Explicit ON

Imports System.Data.SqlClient
Imports SPIDBLib
Imports SPICommonLib
Imports SPIAgentSetLib
Imports QuaroTo
Imports SyncFileTaskLib
Imports SyncAsyncMsgsLib
Imports SyncCommonLib
Imports SyncDBLib
Imports SyncObjSecurityLib
Imports SyncQMgrLib
Imports SyncUtilLib
Imports SPILicenseLib
Imports SPIEMailLib

Namespace SyncFilesRoot
Partial Friend Class SPISyncWatch
    Implements IDisposable

    'DESIGN params-----------------------------------

#Region "BUILDING A SUBFOLDER FOR CARTOON DAG-------------------------------------------------------------------------"
    'Recursive function to build a subfolder using variable length hierarchy of NodesTable parent nodes 
    Private Function BuildSubFolderFromNode(ByVal RelId As Integer, ByVal NodeId As Integer, ByVal NodesTable As DBTables.NodesDataTable) As String
        ' Builds the path by recursing to the parent first, so ancestor names come before this
        ' node's name, joined exactly as stored with no separator added. For example, node 5 named
        ' "Sub" with parent 3 named "Top", whose parent is 0, gives "TopSub". NodeId 0 ends the
        ' recursion with an empty string.
        Dim Node As DBTables.NodesRow
        If NodeId = 0 Then
            BuildSubFolderFromNode = ""
            Exit Function
        End If
        ' find the node in the table
        Node = NodesTable.FindByRelationIdNodeId(RelId, NodeId)
        ' A node missing from the in-memory table is loaded from the database into that same table
        ' and then looked up again, so the table fills up as a cache over repeated calls. Jet gets
        ' positional "?" parameters and other providers get named ones, with a 600-second command
        ' timeout.
        If Node Is Nothing Then
            cAdoNet.FillDataTable(If(cAdoNet.IsJet, "Select * From Nodes Where RelationId=?  and NodeId = ?", "Select * From Nodes Where RelationId=@RelationId  and NodeId = @NodeId"), Nothing, CommandType.Text, 600, New Object(1) {RelId, NodeId}, New String(1) {"@RelationId", "@NodeId"}, True, NodesTable, 0, Nothing, Nothing, False)
            Node = NodesTable.FindByRelationIdNodeId(RelId, NodeId)
            If Node Is Nothing Then
                ' A row still missing after the reload means the hierarchy cannot be completed, so
                ' the whole path build fails rather than returning a partial folder.
                Throw New Exception(String.Format("Unable to find NodesRow for NodeId={0}", NodeId))
            End If
        End If
        'recursively call this function to get the parent node name
        BuildSubFolderFromNode = BuildSubFolderFromNode(RelId, Node.ParentNodeId, NodesTable) & Node.NodeName

    End Function
#End Region

#Region "Main----------------------------------------------------------------------------------------------"
    Overloads Sub Mainline()
        Const sMETHOD As String = "SPISyncWatch.Mainline"
        Dim step_sngRtn As Integer 'DEBUGSTACK
        Dim i As Integer
        Dim RelSrvrs As Boolean
        Dim HasRels As Boolean

        Dim j As Integer
        Dim k As Integer

        Const PRODID As Integer = 19

        Dim Rel As SPIRelationItem

        Dim SaveEnforceConstraints As Boolean
        Dim AgentMsg As SyncAsyncMsgs.AgentMsg_PreviewReady
        Dim AddrAgentMsg As IntPtr
        Try
            ' The token returned here is popped in the final Finally, so the debug routine stack
            ' stays balanced even when an exception escapes.
            step_sngRtn = cSPI.SPI_RoutinePush(sMETHOD, (-2))
            'DEBUGSTACK
            cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusUninitiolized

            ' Both callbacks are set before any ProcessWork call, so queued file work and lock
            ' releases can reach this class.
            MonitorAgentSet.ptrSPIAgentProcessFile = New SPIAgentItem.AgentProcessFile(AddressOf SPIAgentProcessFile)
            cQueueMgr.ptrReleaseFileLock = New TaskQueueManager.ReleaseFileLock(AddressOf ReleaseFileLock)

            'Can either be Sync by Relation for Server or Agent
            If SyncObjType = SyncAsyncMsgs.SyncObjectTypes.eRelation Then

                'Use Change Journal is ON and USN_ScanForAnyChanges
                Call SetChangeJournalUse()
                ' In relation mode every non-empty relation gets its scan task queued before work
                ' is processed once for all of them; this path does no license check and no
                ' preview loop.
                m_NeedReadJournal = True
                For i = 1 To RelSet.Count
                    If RelSet.Item(i, False) Is Nothing Then Continue For
                    GenerateNeededFullScan(RelSet.Item(i, False))
                Next i
                Call ProcessWork()

            Else
                ' Each pass runs every relation. The loop repeats only while the status ends the
                ' pass as Uninitialized, and only the preview case reaches the loop test, so a
                ' preview job normally runs one preview pass and one run-after-preview pass.
                Do

                    For j = 1 To RelSet.Count

                        If IsJobCanceling(SyncCommon.SyncStsTypes.eSyncStatusAbort) Then Exit For

                        Rel = RelSet.Item(j, True)

                        ' A cancel request while the status is already Abort or higher stops the
                        ' relation loop.
                        If IsJobCanceling(SyncCommon.SyncStsTypes.eSyncStatusCanceling) AndAlso cSyncCommon.SyncStatus >= SyncCommon.SyncStsTypes.eSyncStatusAbort Then Exit For

                        'SET DB Watch 
                        SaveDBTables()

                        ' An empty slot or a Canceling status skips this relation; NextRel then
                        ' resets Canceling so the following relations still run.
                        If (Rel Is Nothing) OrElse cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusCanceling Then GoTo NextRel

                        'process commands in RUN mode - can only have one run command per mainline loop
                        'Server command - first check if related to RelSrv that has AgentId 0 
                        RelSrvrs = False
                        ' RelSrvrs is set when any root is on the local server. HasRels is set
                        ' when any root belongs to a different agent than the local one. A license
                        ' is only taken when the local server is involved.
                        HasRels = False
                        For k = 1 To Rel.Roots.Count
                            If Rel.Roots(k).Server Is ServerSet.LocalServer Then
                                RelSrvrs = True
                            End If
                            If Rel.Roots(k).Agent IsNot AgentSet.LocalAgent Then
                                HasRels = True
                            End If
                        Next k
                        If RelSrvrs Then
                            'Don't have a license for Enterprise agent - then exit 
                            'This is for when you try to run something (includes a server) and you are not licensed.
                            If HasRels OrElse SyncObjType = SyncAsyncMsgs.SyncObjectTypes.eRelation Then
                                With ServerSet.LocalServer
                                    ' An agent-only server takes a workstation license and
                                    ' otherwise a server license. Once the check succeeds,
                                    ' eServerLicensed is set, so later relations and passes in
                                    ' this job skip the check.
                                    If CBool(.Flags And SPIServerItem.ServersFlags.eAgentOnlyRunning) Then

                                        If Not CBool(.Flags And SPIServerItem.ServersFlags.eServerLicensed) Then

                                            'For agent, check the number of workstation licenses
                                            Dim LicSummary As SPILicenseLib.SPILicense.SPI_LicenseSummary = cSyncLicense.cSPILicense.LicenseSummary(PRODID)
                                            With LicSummary
                                                ' Worked case: Workstations 10 and UsedWrksta 10
                                                ' become 11, which is more than 10, so a warning is
                                                ' logged and the relation is skipped. With
                                                ' UsedWrksta 9 it becomes 10, which passes, and the
                                                ' flag is set.
                                                .UsedWrksta = .UsedWrksta + 1
                                                If LicSummary.UsedWrksta > LicSummary.Workstations Then
                                                    cSyncCommon.LogEvent(SPICommon.EventSeverity.eWarning, SPICommon.EventCategory.eLicense, SPI_Msg(93), "", False, (ServerSet.LocalServer.ServerName), False, 0L, 0.0, -1, False, False)
                                                    ' The event is logged as a warning but counted in
                                                    ' the job progress as an error, unlike the
                                                    ' server-license branch below, which counts it as a
                                                    ' warning.
                                                    Progress.UpdateCountersByEvent(SPICommon.EventSeverity.eError, SPICommon.EventCategory.eLicense, False, MSPISyncProgress.ProgressTypes.eJob)
                                                    GoTo NextRel
                                                Else
                                                    ServerSet.LocalServer.Flags = ServerSet.LocalServer.Flags Or SPIServerItem.ServersFlags.eServerLicensed 'need to track this as we add RelGroups
                                                End If
                                            End With
                                        End If

                                    Else

                                        If Not CBool(.Flags And SPIServerItem.ServersFlags.eServerLicensed) Then
                                            Dim LicSummary As SPILicenseLib.SPILicense.SPI_LicenseSummary = cSyncLicense.cSPILicense.LicenseSummary(PRODID)
                                            With LicSummary
                                                .UsedServers = .UsedServers + 1
                                                If LicSummary.UsedServers > LicSummary.Servers Then
                                                    cSyncCommon.LogEvent(SPICommon.EventSeverity.eWarning, SPICommon.EventCategory.eLicense, SPI_Msg(93), "", False, (ServerSet.LocalServer.ServerName), False, 0L, 0.0, -1, False, False)
                                                    Progress.UpdateCountersByEvent(SPICommon.EventSeverity.eWarning, SPICommon.EventCategory.eLicense, False, MSPISyncProgress.ProgressTypes.eJob)
                                                    GoTo NextRel
                                                Else
                                                    ServerSet.LocalServer.Flags = ServerSet.LocalServer.Flags Or SPIServerItem.ServersFlags.eServerLicensed 'need to track this as we add RelGroups
                                                End If
                                            End With
                                        End If
                                    End If
                                End With
                            End If
                        End If

                        ' Checked again after licensing so no work starts on this relation once an
                        ' abort is requested.
                        If IsJobCanceling(SyncCommon.SyncStsTypes.eSyncStatusAbort) Then Exit For

                        Call SetChangeJournalUse()
                        m_NeedReadJournal = True
                        ' Journal use is re-evaluated and a journal read is forced for each
                        ' relation, and the relation is published in MSPIFileSync.Rel before
                        ' ProcessWork runs.
                        MSPIFileSync.Rel = Rel

                        ProcessWork()

NextRel:
                        ' A cancel request while the status is Abort leaves the outer loop at
                        ' once, skipping the counter save, the history clearing and the preview
                        ' handshake.
                        If IsJobCanceling(SyncCommon.SyncStsTypes.eSyncStatusCanceling) AndAlso cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusAbort Then
                            'Force out of threads if Local Server is being closed
                            Exit Do
                        End If

                        ' Canceling applies to a single relation: resetting it lets the next
                        ' relation run and keeps the loop condition true.
                        If (cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusCanceling) Then
                            cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusUninitiolized
                        End If

                    Next
                    'save counters for header
                    MSPIFileSync.PreviewJobFiles = Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.eVersions) + Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.eFiles) + Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.ePurgeFiles) + Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.eDeletes)
                    ' The preview header totals are taken here. The file count just above sums
                    ' versions, files, purged files and deletes for the job, while bytes and
                    ' scanned files are taken as they stand.
                    MSPIFileSync.PreviewJobBytes = Progress.BytesCopied(MSPISyncProgress.ProgressTypes.eJob)
                    MSPIFileSync.PreviewJobScanFiles = Progress.FileCounts(MSPISyncProgress.ProgressTypes.eJob, SyncAsyncMsgs.AgentMsg_CounterIndexes.eScanFiles)

                    ' The tables are saved and the status is sent before the history tables are
                    ' cleared below.
                    SaveDBTables()
                    Progress.SendStatus()

                    'Need to reset to start again
                    'Clear All History loaded from DB
                    For i = 1 To RelSet.Count
                        ' Marking the history as not loaded makes the next pass load it again.
                        ' Constraints are off while the shared FileActions and FileHistory tables
                        ' are cleared, and the saved setting is restored afterwards; the clear
                        ' repeats for each non-empty relation.
                        Rel = RelSet.Item(i, False)
                        If Rel IsNot Nothing Then
                            Rel.AllHistoryLoaded = False
                            Rel.AllHistoryTry = True
                            SaveEnforceConstraints = cSyncDBAccess.Tables.EnforceConstraints
                            cSyncDBAccess.Tables.EnforceConstraints = False
                            cSyncDBAccess.Tables.FileActions.Clear()
                            cSyncDBAccess.Tables.FileHistory.Clear()
                            cSyncDBAccess.Tables.EnforceConstraints = SaveEnforceConstraints
                        End If
                    Next

                    'determine if need to clear SyncError
                    If cSyncCommon.SyncStatus < SyncCommon.SyncStsTypes.eSyncStatusAbort Then
                        ' A status below Abort is reset so the loop can run another pass, while
                        ' Abort or higher makes the loop test fail.
                        cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusUninitiolized
                    End If

                    ' Only a preview run goes on to a second pass, and every other mode ends the
                    ' loop after one pass.
                    Select Case SyncRunMode
                        Case SyncCommon.SyncRunModes.eDoPreview
                            If IsJobCanceling(SyncCommon.SyncStsTypes.eSyncStatusAbort) Then
                                Exit Do
                            End If

                            'Run From Preview
                            SyncRunMode = SyncCommon.SyncRunModes.eRunAfterPreview

                            ' The event is reset before the preview-ready message is sent, so a
                            ' signal that arrives in reply to this message is not wiped out by a
                            ' later reset.
                            RunFromPreviewEvent.Reset()

                            ' The message structure is marshalled into memory allocated through
                            ' cSPI, sent together with its size, and freed as soon as the send
                            ' returns.
                            AgentMsg.DBToken = GetNewTokenID()
                            AddrAgentMsg = cSPI.SPI_MemoryAllocate(Runtime.InteropServices.Marshal.SizeOf(AgentMsg))
                            Runtime.InteropServices.Marshal.StructureToPtr(AgentMsg, AddrAgentMsg, False)
                            cSyncAsyncMsgs.ASyncMsgSend(SyncAsyncMsgs.AgentMsg_RecType.msgPreviewReady, AddrAgentMsg, Guid.Empty, Nothing, cSyncCommon.ProgIdPreview, "", 0, 0, "", Runtime.InteropServices.Marshal.SizeOf(AgentMsg))
                            cSPI.SPI_MemoryFree(AddrAgentMsg)

                            If IsJobCanceling(SyncCommon.SyncStsTypes.eSyncStatusAbort) Then
                                Exit Do
                            End If

                            'need to add timer so it won't stall if Preview service is down
                            Progress.TimerPreview = New SPITimer(5000.0, SPITimer.TimerTypes.SyncProgressTimer)
                            Progress.TimerPreview.EventType = SPISyncProgress.EnumTimers.PingPreview
                            ' The timer runs with the PingPreview event type only while this
                            ' thread waits. WaitOne has no timeout, so the wait ends only when
                            ' RunFromPreviewEvent is set elsewhere.
                            Progress.TimerPreview.StartTimer(0.0)
                            RunFromPreviewEvent.WaitOne()
                            Progress.TimerPreview.StopTimer()

                            If IsJobCanceling(SyncCommon.SyncStsTypes.eSyncStatusCanceling) Then
                                Exit Do
                            End If

                            ' When the preview-based sync fails, the job is cancelled with Abort
                            ' status.
                            If Not SyncFiles.SyncUsingPreview() Then ' Because of Error Reporting we are going to stay in Sync
                                'Rollback
                                SyncWatch.CancelJob(SyncCommon.SyncStsTypes.eSyncStatusAbort)
                            End If

                        Case Else
                            Exit Do

                    End Select

                Loop While cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusUninitiolized

            End If

        Catch ex As Exception
            ' Any unhandled error is reported and the job is cancelled with Abort, so the
            ' close-out below still runs.
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
            'Rollback
            SyncWatch.CancelJob(SyncCommon.SyncStsTypes.eSyncStatusAbort)
        End Try

        Try
            ' Every ending except Abort is recorded as Canceled before the job is closed. Errors
            ' raised while closing are reported and not rethrown, and the routine pop always runs.
            If Not (cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusAbort) Then
                cSyncCommon.SyncStatus = SyncCommon.SyncStsTypes.eSyncStatusCanceled
            End If

            SyncFiles.SyncCloseJob()
        Catch ex As Exception
            cSPI.SPI_DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cSPI.SPI_RoutinePop(step_sngRtn)
        End Try

    End Sub
#End Region

    Private Sub GenerateNeededFullScan(ByVal RelItem As SPIRelationItem)
        Const sMETHOD As String = "SPISyncWatch.GenerateNeededFullScan"
        Dim step_sngRtn As Integer

        Try
            step_sngRtn = cSPI.SPI_RoutinePush(sMETHOD, (-2))
            Dim MustScan As Boolean
            Dim ScanFlags As SyncFileTaskLib.FileTaskRequest.RequestFlags
            ' A root forces a full scan when it is not monitored now but was originally, or when
            ' it is a UNC path that is not an archive root.
            For RootNum As Integer = 1 To RelItem.Roots.Count
                With RelItem.Roots(RootNum)
                    If Not .MonitorDir AndAlso (.OriginalMonitorDir OrElse (Not .IsArchiveRoot AndAlso .RootPathParts.IsUNC)) Then
                        MustScan = True
                        Exit For
                    End If
                End With
            Next RootNum

            Dim NewTask As FileTaskRequest

            ' A forced scan or no change journal means a plain change scan. Otherwise the first
            ' matching case wins: first use, recover mode, a relation rule, then a user request,
            ' and only the rule case adds eMustScanRel.
            If MustScan OrElse (Not RelItem.UseChangeJournal) Then
                ScanFlags = FileTaskRequest.RequestFlags.eScanForAnyChanges
            Else
                If RelItem.FirstUse Then
                    ScanFlags = FileTaskRequest.RequestFlags.eFirstUse _
                        Or FileTaskRequest.RequestFlags.eSilencedConsole
                ElseIf SyncRunMode = SyncCommon.SyncRunModes.eRecover Then
                    ScanFlags = FileTaskRequest.RequestFlags.eScanForAnyChanges _
                        Or FileTaskRequest.RequestFlags.eSilencedConsole
                ElseIf RelItem.Rules.MustScanRelation Then
                    ScanFlags = FileTaskRequest.RequestFlags.eScanForAnyChanges _
                        Or FileTaskRequest.RequestFlags.eMustScanRel _
                        Or FileTaskRequest.RequestFlags.eSilencedConsole
                ElseIf RelItem.UserScanRequested Then
                    ScanFlags = FileTaskRequest.RequestFlags.eFirstUse
                End If

                ' ScanFlags starts at zero because it is a declared enum variable. For example,
                ' with the change journal on and none of the cases above true, it stays eNone and
                ' the first root with PathFirstUse switches it to a first-use change scan; with no
                ' such root, no task is queued.
                If ScanFlags = FileTaskRequest.RequestFlags.eNone Then
                    For RootNum As Integer = 1 To RelItem.Roots.Count
                        If RelItem.Roots(RootNum).PathFirstUse Then
                            ScanFlags = FileTaskRequest.RequestFlags.eScanForAnyChanges _
                                Or FileTaskRequest.RequestFlags.eFirstUse
                            Exit For
                        End If
                    Next RootNum
                End If
            End If

            If ScanFlags <> 0 Then
                ' Queues one directory-check work item for the relation root "\" with pattern "*",
                ' with a time window from a fixed start date up to now and a new Guid.
                NewTask = CreateJrnlWorkItem(RelItem, 1, "\", "*", False, #1/1/2002#, Date.UtcNow, SPIAgentItem.MonitorChangeEvents.eDirCreate Or SPIAgentItem.MonitorChangeEvents.eDirModified, SPIAgentItem.USN_ReasonCodes.USN_DirectoryCheck, 0, 0L, #1/1/1900#, System.Guid.NewGuid(), False, 0, 0, ScanFlags)
                QueueRequestToDBQueue(NewTask, True, #1/1/1900#, True, SPICommon.EventCategory.eGeneral)
            End If

        Catch ex As Exception
            ' Error context is attached and the exception is rethrown, so in relation mode
            ' Mainline's catch cancels the job with Abort.
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(step_sngRtn)
        End Try
    End Sub

End Class
End Namespace
