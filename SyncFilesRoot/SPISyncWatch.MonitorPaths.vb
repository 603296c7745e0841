' Sets up, tears down and consults directory change monitors for a sync watch job.
' UpdateMonitorPathList walks each initialized relation, each monitored root and each rule's
' subfolders. It builds a notify-flag set for each folder, queues it through AddFolderItem, then
' calls StartMonitoring. StartMonitorPath asks a root's monitor agent to watch one m_DirRecs
' record, while StopMonitorPath, RootPathWasDropped and RequestRetryOfNonMonitoredPaths handle
' monitors that are lost and retried. Incoming events are mapped back to a relation and a relative
' path through the m_DirRecs entry named by the monitor index, then judged by that relation's rule
' set. NextIntervalForSizeFilter and FindMonitorInterval scan m_Intervals to find when a file of a
' given size may next be handled.
Imports System.Data.SqlClient
Imports System.Threading
Imports SyncAsyncMsgsLib.SyncAsyncMsgs
Imports SyncCommonLib.SyncCommon
Imports SyncCommonLib.SyncCommon.BootAction
Imports SyncCommonLib.SyncCommon.ConflictStsTypes
Imports SyncCommonLib.SyncCommon.DelStsTypes
Imports SyncCommonLib.SyncCommon.IntervalTypes
Imports SyncCommonLib.SyncCommon.RunStatusCodes
Imports SyncCommonLib.SyncCommon.SyncStsTypes
Imports SyncCommonLib
Imports QuaroTo.SPIServerItem
Imports SPICommonLib.SPICommon
Imports SPICommonLib.SPICommon.NetworkTypes
Imports SPICommonLib.SPICommon.EventSeverity
Imports SPICommonLib.SPICommon.EventCategory
Imports SPICommonLib
Imports SPICommonLib.WindowsAPIs
Imports SPIEMailLib.SPIEMailLib
Imports SPIDBLib.SPIDBLib
Imports SPIAgentSetLib.SPIAgentItem
Imports SPIAgentSetLib.SPIAgentItem.USN_ReasonCodes
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports SyncObjSecurityLib
Imports QuaroTo
Imports SyncQMgrLib
Imports SyncWatchPairLib
Imports SyncDBLib
Imports SyncLicenseLib
Imports SyncLicenseLib.SyncLicense.LicPropNames
Imports SPIAgentSetLib

Namespace SyncFilesRoot
Partial Friend Class SPISyncWatch
    Implements IDisposable

#Region " Sync Watch: SPISA-SPISync Process Interface for handling Hub agent, commands and events to do a sync run. "

#Region " Sync watch: Internal functions and data structures used by the events between SyncDir and the Agents "

    ''' <summary>
    ''' Register an event monitor on each of the defined monitor directories.
    ''' </summary>
    Private Sub UpdateMonitorPathList()

        Dim RelIdx, RootIdx, RuleIdx, i As Integer
        Dim Flags As USN_ReasonCodes
        Dim SubDir As String, SourceDir As String
        Dim Server As SPIServerItem

        Dim Routine As Integer

        Try
            ' Every routine here brackets its work with SPI_RoutinePush and SPI_RoutinePop, and
            ' the pop sits in Finally so it runs even when a step exits early or throws.
            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.UpdateMonitorPathList", -2)
            ' ReDim without Preserve discards whatever m_NewDirRecs held from an earlier build, so
            ' each call rebuilds the pending folder list from scratch.
            ReDim m_NewDirRecs(2)

            For RelIdx = 1 To RelSet.Count

                ' Empty relation slots and relations that are not yet initialized are skipped, so
                ' they get no monitors at all.
                If RelSet(RelIdx, False) Is Nothing Then Continue For
                Dim thisRel As SPIRelationItem = RelSet(RelIdx, False)
                If Not thisRel.Initialized Then Continue For

                For RootIdx = 1 To thisRel.Roots.Count

                    ' Only roots flagged MonitorDir are watched; the server item is looked up by
                    ' the root's server id before any folder of that root is queued.
                    If Not thisRel.Roots(RootIdx).MonitorDir Then Continue For
                    Server = ServerSet(thisRel.Roots(RootIdx).Server.ServerId)

                    ' A startup cancellation is checked before each root, after each folder is
                    ' queued and after each relation. A canceled job therefore returns before
                    ' StartMonitoring and leaves the list partly built.
                    If IsJobCanceling(SyncStsCanceledStartup) Then Return

                    For RuleIdx = 1 To thisRel.Rules.Count

                        ' Rules built from masks contribute no subfolders here; every other rule
                        ' method has each of its listed subfolders considered.
                        If thisRel.Rules(RuleIdx).Method = RuleMethods.RuleMethodBuildFromMasks Then Continue For

                        For i = 1 To thisRel.Rules(RuleIdx).FileMasks.SubDirCount
                            SubDir = thisRel.Rules(RuleIdx).FileMasks.SubDir(i, False, False)
                            ' Subfolder entries whose text starts with a dash are skipped and
                            ' never get a monitor.
                            If Left(SubDir, 1) = "-" Then
                                Continue For
                            End If

                            ' Each folder starts from the same base reason-code mask; the two
                            ' tests below can only add bits to it, never remove any.
                            Flags = &H8004B300

                            ' ... apply perm (CustomSuppl) if possible
                            If thisRel.Rules(RuleIdx).PermissionMask <> SPIRuleItem.PermissionMaskEnum.RuleCopyNoSecurity Then
                                ' Bit 11 is added for any rule whose permission mask is something
                                ' other than copying without security.
                                Flags = Flags Or 1 << 11
                            End If

                            ' ... process SecondsSinceCreation events
                            If (thisRel.Rules(RuleIdx).Flags And 128) <> 0 Then
                                ' When bit value 128 is set in the rule's flags, bits 1, 2, 5, 6
                                ' and 21 are added to the mask.
                                Flags = Flags Or 1 << 1 Or 1 << 2 Or 1 << 5 Or 1 << 6 Or 1 << 21
                            End If

                            ' The source form of the subfolder is fetched separately. If it holds
                            ' a wildcard, the folder is replaced by "\*", so for root "C:\Data"
                            ' the path queued is "C:\Data\*" rather than the literal subfolder.
                            SourceDir = thisRel.Rules(RuleIdx).FileMasks.SubDir(i, False, True)
                            If SourceDir.IndexOfAny("*?".ToCharArray) <> -1 Then
                                SubDir = "\*"
                            End If

                            AddFolderItem(RelIdx, thisRel.Roots(RootIdx).Path & SubDir, RootIdx, Flags, Server)
                            If IsJobCanceling(SyncStsCanceledStartup) Then Return
                        Next

                    Next

                Next
                If IsJobCanceling(SyncStsCanceledStartup) Then Return

            Next

            ' StartMonitoring runs only once every relation has been scanned without a
            ' cancellation.
            StartMonitoring()

        Catch ex As Exception
            ' Any failure while building the list cancels the whole job with the plain canceled
            ' status, not the startup one.
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
            SyncWatch.CancelJob(SyncStsCanceled)

        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Sub     ' UpdateMonitorPathList

    ''' <summary>
    ''' Set up to create a new server monitor on demand.
    ''' </summary>
    ''' <param name="RelIndex"></param>
    ''' <param name="RootIndex"></param>
    ''' <remarks></remarks>
    Public Sub RootPathWasDropped(ByRef RelIndex As Integer, ByRef RootIndex As Integer)

        Dim i As Integer
        Dim Routine As Integer = cSPI.SPI_RoutinePush("SPISyncWatch.RootPathWasDropped", -2)

        ' Every m_DirRecs entry that matches both the relation index and the root index is
        ' dropped, so one root with several subfolder monitors loses all of them.
        For i = 1 To UBound(m_DirRecs)

            With m_DirRecs(i)
                If .IdxRel = RelIndex Then
                    If .RootIndex = RootIndex Then
                        MonitorWasDropped(i, True, "", "")
                    End If
                End If
            End With

        Next

        ' After the drop, a retry alarm is requested so the root can be monitored again later.
        RequestRetryOfNonMonitoredPaths()
        cSPI.SPI_RoutinePop(Routine)
    End Sub

    Private Sub RequestRetryOfNonMonitoredPaths()

        Dim TimeToRetry As DateTime
        Dim RelIndx As Integer
        Dim PathIdx As Integer

        Try
            ' The retry time is PathRetryWait seconds from now, in UTC, and it is shared by every
            ' root checked below.
            TimeToRetry = DateTime.UtcNow.AddSeconds(PathRetryWait)
            For RelIndx = 1 To RelSet.Count
                If RelSet(RelIndx, False) IsNot Nothing Then
                    For PathIdx = 1 To RelSet(RelIndx, False).Roots.Count
                        With RelSet(RelIndx, False).Roots.item(PathIdx)
                            ' Only roots that are both invalid and not flagged MonitorDir count as
                            ' waiting. The first such root either finds an alarm already due at or
                            ' before the retry time or adds one, and then leaves that relation's
                            ' root loop.
                            If Not .IsValid AndAlso Not .MonitorDir Then
                                If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) <= TimeToRetry Then Exit For
                                AddAlarm(TimeToRetry, EnumTimerAlarms.AlarmMonitorRetry)
                                Exit For
                            End If
                        End With
                    Next
                End If
            Next
        Catch ex As Exception
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' For the given path, request to hub to set up an ENMASSE monitor 
    ''' to detect changes to the specific root-path.
    ''' </summary>
    ''' <param name="RootPathLen"></param>
    ''' <param name="Path"></param>
    ''' <param name="NotifyFlags"></param>
    ''' <param name="DoSubs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StartMonitorPath(ByVal MonIndex As Integer, _
                                      ByVal RootPathLen As Integer, _
                                      ByVal Path As String, _
                                      ByVal NotifyFlags As USN_ReasonCodes, _
                                      ByVal DoSubs As Boolean, _
                                      ByRef MonitorAgent As SPIAgentItem, _
                                      ByVal ServerItem As SPIServerItem, _
                                      ByVal RootIdx As Integer) As Integer

        Dim Routine As Integer
        Dim IsConnected As Boolean
        Dim AgentGuid As Guid
        Dim CreateErr As Integer
        Dim AgentItem As SPIAgentItem = Nothing

        Dim rtnId As Integer = 0

        Try
            '   ... Be sure all setup for the agentwatch are complete before accepting monitor requests from the agent
            WriteQueueCollectionLock.WaitOne()

            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.StartMonitorPath", -2)

            ' The data agent comes from the root named by RootIdx within the relation that owns
            ' record MonIndex; it is compared with the server the monitor is meant for.
            AgentItem = RelSet(m_DirRecs(MonIndex).IdxRel, False).Roots(RootIdx).Agent

            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("Agent={0}, Server={1}, Path={2}" & vbCrLf &
                                                     "Monitor Index={3}, RootPathLen={4}, RootIdx={5}" & vbCrLf &
                                                     "DoSubs={6}, NotifyFlags={7}",
                                                     AgentItem.AgentName, ServerItem.ServerName, Path, MonIndex, RootPathLen, RootIdx, DoSubs, NotifyFlags.ToString), True, True)
            End If

            ' When the data agent belongs to a different server, no monitor is set up. For a task
            ' group the job is canceled; otherwise the relation stops using the change journal,
            ' and the call returns 0.
            If AgentItem.ServerId <> ServerItem.ServerId Then

                '   Do we have an agent for this server?
                If SyncObjType = SyncObjectTypes.SyncFSTaskGroup Then

                    cSPI.SPI_ErrClear()
                    cSyncCommon.LogEvent(SvrtyCancel, AppEvtCatShutdown, SPIMsgManager.SPI_Msg(3544) _
                                                                         & SPI_Msg(3545), Path, False, AgentItem.AgentName, False, 0L, 0D, -1, False, True)
                    SyncWatch.CancelJob(SyncStsCanceled)
                    Exit Try
                End If
                RelSet(m_DirRecs(MonIndex).IdxRel, False).UseChangeJournal = False
                Exit Try
            End If

            cSPI.SPI_ErrClear()
            ' The monitor agent is cached on the root, so only the first call for that root
            ' chooses or attaches one; the choice is also handed back through the ByRef
            ' MonitorAgent.
            MonitorAgent = RelSet(m_DirRecs(MonIndex).IdxRel, False).Roots(RootIdx).MonitorAgent
            If MonitorAgent Is Nothing Then

                ' A server whose name equals the local agent's name, compared case-insensitively,
                ' reuses the local agent instead of attaching a new one.
                If ServerItem.ServerName.Equals(MonitorAgentSet.LocalAgent.AgentName, StringComparison.InvariantCultureIgnoreCase) Then
                    MonitorAgent = MonitorAgentSet.LocalAgent
                Else
                    MonitorAgent = MonitorAgentSet.AttachAgent(ServerItem.ServerName, ServerItem.AgentAccessName, _
                                                               ServerItem.PortNumber, ServerItem.ServerId, _
                                                               Guid.Empty, AgentGuid, True, ServerItem.AgentReg1, ServerItem.AgentReg2, _
                                                               AgentItem.AgentIndex, AgentItem)
                End If
                RelSet(m_DirRecs(MonIndex).IdxRel, False).Roots(RootIdx).MonitorAgent = MonitorAgent
            End If

            ' Even a cached agent is reconnected to the session here. If the logon still fails, an
            ' error description is set and the call returns 0, which invalidates the path below.
            MonitorAgentSet.ConnectAgentToSession(MonitorAgent, IsConnected, False, False, "")
            If Not MonitorAgent.LoggedOntoAgent Then
                cSyncCommon.LogEvent(SvrtyError, AppEvtCatSubLaunchShutDown, SPIMsgManager.SPI_Msg(348), Path, False, AgentItem.AgentName, False, 0L, 0D, -1, False, True)

                cSPI.SPIErr_Description = SPI_Msg(3547)
                Exit Try
            End If

            ' ... be sure the path still exists; it could have been removed between periodic checks

            Rel = RelSet(m_DirRecs(MonIndex).IdxRel, False)
            With RelSet(m_DirRecs(MonIndex).IdxRel, False).Roots.item(m_DirRecs(MonIndex).RootIndex)

                ' A missing folder is created through the root's agent when the relation lacks the
                ' subtree-exclude flag or the root asks for CreateRoot. Otherwise the job is
                ' canceled, because the requested subfolder cannot be watched.
                If Not .DirExists(Path) Then
                    If (RelSet(m_DirRecs(MonIndex).IdxRel, False).Flags And TMergedRelationFlags.fSubTreeExclude) = 0 OrElse .CreateRoot Then
                        Dim AgentInfo As SPIAgentItem = .Agent
                        If Not AgentInfo.SPIAgent_CreateDirectory(Path, "", CreateErr) Then
                            cSyncCommon.LogEvent(SvrtyWarning, AppEvtCatSubConflResolTODO, "Unable to create monitor subpath", Path, False, .Agent.AgentName, False, 0L, 0D, -1, False, True)
                            Exit Try
                        Else
                            cSyncCommon.LogEvent(SvrtyInformational, AppEvtCatSubConflResolTODO, "Created monitor subpath", Path, False, .Agent.AgentName, False, 0L, 0D, -1, False, True)
                        End If
                    Else
                        cSPI.SPI_ErrClear()

                        cSyncCommon.LogEvent(SvrtyCancel, AppEvtCatActiveCABCopyDest, String.Format("The subfolder '{0}' was specified to be monitored, but the " & _
                                                                                                     "folder does not exist and automatic folder creation " & _
                                                                                                     "was not requested. ", Path) & _
                                             "The job is being canceled. ", Path, False, .Agent.AgentName, False, 0L, 0D, -1, False, True)

                        CancelJob(SyncStsCanceledStartup)
                        Exit Try
                    End If
                End If

            End With

            Try
                ' Converting RootPathLen to Short throws for values above 32767. That exception
                ' lands in the catch below and is treated like any other monitor request failure.
                MonitorAgent.SPIAgent_MonitorDir(Path, MonIndex, m_DirRecs(MonIndex).MonGUID, NotifyFlags, DoSubs, CType(RootPathLen, Short))
                rtnId = MonIndex
                ' The last argument is the length of the part of the path below the root plus one.
                ' For Path "C:\Data\Sub" (11 characters) with RootPathLen 7 it is 5.
                MonitorAgent.AddMonitorId(m_DirRecs(MonIndex).IdxRel, MonIndex, m_DirRecs(MonIndex).MonGUID, Len(Path) - RootPathLen + 1)

            Catch ex As Exception
                SPIMsgManager.SPI_AssertErrAttach(ex, "", "")

                cSyncCommon.LogEvent(SvrtyWarning, AppEvtCatInboundConnection, SPIMsgManager.SPI_Msg(3902) & _
                                     SPIMsgManager.SPI_Msg(3903) & _
                                     SPIMsgManager.SPI_Msg(3904) & _
                                     SPIMsgManager.SPI_Msg(3905), Path, False, AgentItem.AgentName, True, 0L, 0D, -1, False, True)
                ' A refused monitor request returns -1 and only switches the root off the change
                ' journal; the path is not invalidated in this case.
                RelSet(m_DirRecs(MonIndex).IdxRel, False).Roots.item(RootIdx).UseChangeJournal = False
                rtnId = -1
            End Try

            '   The process for requesting monitoring as well as receiving monitoring requests
            '   is multi-threadable and must self-manage all data
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")

        Finally
            ' The mutex taken at the top is released here, on every exit path, so later monitor
            ' requests are not blocked.
            WriteQueueCollectionLock.ReleaseMutex()
            ' A result of 0 means an earlier step gave up. Unless startup is being canceled, the
            ' root is then marked invalid with False, unlike the periodic check, which passes
            ' True.
            If rtnId = 0 Then
                If Not IsJobCanceling(SyncStsCanceledStartup) Then
                    ' ... could not monitor the path that was requested. 
                    ' ... The path is then considered to be invalid
                    RelSet(m_DirRecs(MonIndex).IdxRel, False).InvalidatePath(RootIdx, False)
                End If
            End If
            cSPI.SPI_RoutinePop(Routine)
        End Try

        Return rtnId

    End Function

    Private Sub StopMonitorPath(ByVal WatchIndex As Integer, ByVal MonitorAgent As SPIAgentItem, Optional PathOffline As Boolean = False)

        Dim Routine As Integer
        Try
            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.StopMonitorPath", -2)

            ' For a path already offline the agent is not contacted; the stop request is sent only
            ' for a path that can still be reached.
            If PathOffline Then Exit Try

            ' The agent identifies the monitor by the record's index, its GUID and its path, all
            ' taken from the same m_DirRecs entry used when it was started.
            MonitorAgent.SPIAgent_MonitorDirStop(WatchIndex, m_DirRecs(WatchIndex).MonGUID, m_DirRecs(WatchIndex).Path)

        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try

    End Sub

    ''' <summary>
    ''' Build file mask from incoming string.
    ''' </summary>
    ''' <param name="EventPath"></param>
    ''' <remarks>File Source Name portion of file name (if any)</remarks>
    Private Sub BuildFMDest(ByRef EventPath As String, ByRef MonitorIndex As Integer, ByRef RuleNumber As Integer)

        Dim FindData As New SPIFindData   ' SPIRecv_FIND_DATA
        Dim StepFindData As SPIAgentItem.SPI_FIND_DATA_MEMBER = Nothing
        Dim ErrNum As Integer
        Dim Routine As Integer
        Dim SaveSyncRunMode As SyncRunModes

        Try

            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.BuildFMDest", -2)
            ' SyncRunMode is switched to PathRelSrc for the duration of the call and restored in
            ' Finally, so callers see their own mode again even after an exception.
            SaveSyncRunMode = SyncRunMode
            SyncRunMode = SyncRunModes.PathRelSrc
            m_FMDestCnt = 0

            ' The event path is appended to the monitored folder and then cut at the root length.
            ' For record path "C:\Data\Sub", root length 7 and event "a.txt", SubDir becomes
            ' "\Sub\a.txt".
            Dim FullPath As String = m_DirRecs(MonitorIndex).Path & "\" & EventPath
            Dim SubDir As String = Mid(FullPath, m_DirRecs(MonitorIndex).RootPathLen + 1)
            Dim CurrSubFolder As String = cSPI.SPI_GetDirFromPath(SubDir, False)

            Dim RelItem As SPIRelationItem = RelSet(m_DirRecs(MonitorIndex).IdxRel, False)
            Dim RuleSet As SPIRuleSet = RelItem.Rules

            If Len(CurrSubFolder) <> 0 Then
                ' A folder that the relation's rules reject ends the call before any find data is
                ' fetched; an event at the root itself, with no folder part, skips this test.
                If Not RuleSet.TestSubFolder(CurrSubFolder) Then Exit Try
            End If

            If Not MonitorAgentSet.LocalAgent.SPIAgent_MonitorGetFindData(cSPI.SPI_NoBackslashAtEnd(FullPath, ""), StepFindData, RelItem.Roots.item(m_DirRecs(MonitorIndex).RootIndex).Server.NetType, RelItem.Roots.item(m_DirRecs(MonitorIndex).RootIndex).Agent.AgentConnect.AgentId, ErrNum) Then
                ' Error 214 from the find-data request is not recorded as an error; any other
                ' failure is attached, and the call then ends quietly.
                If ErrNum <> 214 Then
                    cSPI.SPI_ErrClear()
                    cSPI.SPI_ErrAttach(0, "GetFindData failed.", True, False, ErrNum, False, 0, 0, Nothing, "")
                End If
                Exit Try
            End If

            ' The third argument is True only when the root's volume reports the UDF file system
            ' type.
            FindData.Attach(StepFindData, False, RelItem.Roots.item(m_DirRecs(MonitorIndex).RootIndex).Volume.FileSystemType = "UDF")

        Catch ex As Exception
            AssertDebugNotify(ex, "", MsgBoxStyle.OkOnly)

        Finally
            SyncRunMode = SaveSyncRunMode
            cSPI.SPI_RoutinePop(Routine)
        End Try

    End Sub

    ''' <summary>
    ''' Function to return index in source directory table
    ''' </summary>
    ''' <param name="MonID">Index to source directory table</param>
    ''' <returns>Index for the next Dir Rec</returns>
    ''' <remarks></remarks>
    Public Function DirRecStepIndex(ByVal MonID As Integer) As Integer
        ' Returns the relation index stored in the monitor record, the same value other routines
        ' here use to reach RelSet.
        Return m_DirRecs(MonID).IdxRel
    End Function

    ''' <summary>
    ''' Cleanup
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The public Dispose takes the non-finalizer path, which runs TerminateSyncWatch, and then
        ' stops the runtime from calling the finalizer.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            ' A call coming from finalization only logs a message and releases nothing.
            If FromFinalize Then
                cSPI.cSPILog.InsertMsg("SPISyncWatch.Finalize called", True, True)
                Exit Sub
            End If

            Dim Routine As Integer = cSPI.SPI_RoutinePush("SPISyncWatch.Dispose", -2)
            TerminateSyncWatch()
            cSPI.SPI_RoutinePop(Routine)

        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")

            cSPI.SPI_DebugNotify("", vbCritical, False)
        End Try

    End Sub     ' Dispose

    ''' <summary>
    ''' Terminate all activity and cleanup when quitting.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub TerminateSyncWatch()

        Dim Routine As Integer

        Try
            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.TerminateSyncWatch", -2)
            ' The event is set before anything else so the lock-testing thread can see that it
            ' must end.
            m_TestLocksEvent.Set()         ' set event to indicate thread ending
            ' Without a rescan timer nothing was ever started, so there is nothing to stop and the
            ' rest of the cleanup is skipped.
            If m_Timers(EnumTimers.DirChgRescanTimer) Is Nothing Then Exit Try
            StopMonitoring()

            '   Wait for thread to end (if it hasn't already) to update LastUsed times.
            If m_TestLocksThread IsNot Nothing Then
                ' The join waits at most 15 seconds; if the thread is still running after that,
                ' cleanup simply continues.
                m_TestLocksThread.Join(TimeSpan.FromSeconds(15))
            End If

            If m_NewDirRecs IsNot Nothing Then

                Dim dindex As Integer
                For dindex = 1 To UBound(m_NewDirRecs)
                    ' References in each pending record are cleared before the record is
                    ' overwritten with m_DirRecsX; index 0 is not touched.
                    m_NewDirRecs(dindex).ServerItem = Nothing
                    m_NewDirRecs(dindex).MonitorAgent = Nothing
                    m_NewDirRecs(dindex).Volume = Nothing
                    m_NewDirRecs(dindex) = m_DirRecsX
                Next dindex
            End If

            Dim timer As SPITimer
            ' Every timer present is stopped before it is disposed, and empty slots are passed
            ' over.
            For Each timer In m_Timers
                If timer Is Nothing Then Continue For
                timer.StopTimer()
                timer.Dispose()
                timer = Nothing
            Next timer

            cQueueMgr.CancelJob(False)

        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            ' Unlike the other routines here, termination logs the error and then rethrows it, so
            ' Dispose reports a failed shutdown.
            Throw
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try

    End Sub

    Friend Sub CheckAllRelationsForInvalidPaths()

        Dim RelIdx As Integer
        Dim RootIdx As Integer
        Dim Routine As Integer

        Try

            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.CheckAllRelationsForInvalidPaths", -2)
            For RelIdx = 1 To RelSet.Count
                If RelSet(RelIdx, False) IsNot Nothing Then
                    With RelSet(RelIdx, False)
                        For RootIdx = 1 To .Roots.Count
                            ' Only roots that asked to be invalidated are rechecked; passing True
                            ' requests the fuller check, not the plain invalidation used after a
                            ' failed monitor start.
                            If .Roots.item(RootIdx).InvalidateRequested Then
                                ' ... be sure all paths are still invalid before doing full archpath check
                                .InvalidatePath(RootIdx, True)
                            End If
                        Next
                    End With
                End If
            Next
        Catch ex As Exception
            SPIMsgManager.SPI_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cSPI.SPI_RoutinePop(Routine)
        End Try

    End Sub

#End Region

#Region " Sync watch: Event processing "

    ''' <summary>
    ''' Call to notify SPISync code of occurence, even if there is no rule entry applied for this file.
    ''' There are two possible role for this function.
    ''' (1)  In a standalone SyncWatch scenario where SyncWatch is watching real-time events, deciding what
    '''     to do, and creating work to do in effect, this method will be used to DECIDE what to do.
    ''' (2)  In a SyncWatch used in a normal SyncFiles environment, where SyncFiles did a rescan and has
    '''     decided what to do, this method is used to confirm that decision.
    ''' </summary>
    ''' <param name="MonId"></param>
    ''' <param name="EventPath"></param>
    ''' <param name="FileAttr"></param>
    ''' <param name="FileModDate"></param>
    ''' <returns>True if this file should be copied to the destination.</returns>
    Public Function SPIAgentProcessFile(ByVal MonId As Integer,
                                        ByVal EventPath As String,
                                        ByVal FileAttr As Integer,
                                        ByVal FileModDate As Long) As Boolean

        ' ... Place call data into structure

        Dim RuleIdx As Integer
        Dim FileCopyToDest As Boolean       ' ... used as temp transfer for input,output 
        Dim RuleIgnoreNow As Boolean        ' ... used as temp transfer for output
        Dim SkipTimeTesting As Boolean
        Dim newgraceperiod As Date
        Dim Routine As Integer
        Dim SourceDir As String
        Dim SourceSubDir As String
        Dim SourceFile As String
        Dim FindData As New SPIFindData   'SPIRecv_FIND_DATA
        Dim FileCopyMsgText As String

        ' Paths containing the temporary-file marker or a colon are rejected before any lookup, so
        ' they are never copied.
        If EventPath.Contains("~~SureSync.tmp") OrElse EventPath.Contains(":") Then Return False

        Try

            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.SPIAgentProcessFile", -2)
            ' The source path is the event path made relative to the root. For record path
            ' "C:\Data\Sub", root length 7 and event "a.txt", it is "\Sub\a.txt".
            SourceDir = Mid(m_DirRecs(MonId).Path & "\" & EventPath, m_DirRecs(MonId).RootPathLen + 1)
            SourceSubDir = cSPI.SPI_GetDirFromPath(SourceDir, True)
            SourceFile = cSPI.SPI_GetFileFromPath(SourceDir)

            ' Only the attributes and the modified time are filled in, so the rule set judges the
            ' file on those two values, the upper-cased name and the lower-cased folder.
            FindData.Attributes = FileAttr
            FindData.ftModified = FileModDate

            FileCopyToDest = RelSet(m_DirRecs(MonId).IdxRel, False).Rules.ProcessFile(FindData, UCase(SourceFile), RuleIgnoreNow, SkipTimeTesting, RuleIdx, ArchInternalTypes.ArchInternalNoRule, SourceSubDir.ToLower, newgraceperiod, True)

            '   File to destination. Ensure this detail was set by the last rules check
            If FileCopyToDest AndAlso RuleIdx <> 0 AndAlso Not RelSet(m_DirRecs(MonId).IdxRel, False).Rules.Item(RuleIdx).MultiWayRule Then
                ' A copy decision from a rule that is not multi-way is withdrawn, so only
                ' multi-way rules, or the no-rule case, can report True.
                FileCopyToDest = False
            End If

            If cSPI.cSPILog.LogIsActive Then
                FileCopyMsgText = "No Rule Applies"

                If RuleIdx > 0 Then
                    FileCopyMsgText = RelSet(m_DirRecs(MonId).IdxRel, False).Rules.Item(RuleIdx).Method.ToString
                End If
                cSPI.cSPILog.InsertMsg(String.Format("SPIAgentProcessFile={0} for {1}, FileAttr={2}, FileModDate={3}, RuleMethod={4}",
                                                     FileCopyToDest.ToString,
                                                     RelSet(m_DirRecs(MonId).IdxRel, False).Roots.Item(m_DirRecs(MonId).RootIndex)(False) & SourceDir,
                                                     FindData.Attributes.ToString,
                                                     Date.FromFileTime(FindData.ftModified),
                                                     FileCopyMsgText), True, True)
            End If

        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")

        Finally

            cSPI.SPI_RoutinePop(Routine)
        End Try

        ' An exception during evaluation is attached, and the call returns whatever FileCopyToDest
        ' held at that moment, False unless the rule set had already answered.
        Return FileCopyToDest

    End Function   ' SPIAgentProcessFile

    Public Function NextIntervalForSizeFilter(ByVal FileSize As Long) As DateTime

        Dim Routine As Integer

        '   Find earliest interval that this date falls into based
        '   either upon the intervals in the original list of monitors,
        '   or in the weekdays listed in any rules listed.
        '       This is used in two ways:
        '           1.  Creation of an instance of a FILE entity to track when this file
        '               will be due for copy.
        '           2.  Creation of a MONITORING entity to define the next monitoring
        '               period.
        '
        '   Since FILE instances do not apply for compare folders, the interval for
        '   monitoring for a compare folder needs to be determined from the difference 
        '   between the specified monIntervals and the attached rule's weekdays.

        Dim IntervalCandidate As Integer = -1
        ' The search starts at local time now; it moves forward either to the next interval start
        ' or to the end of an interval whose size filter the file fails.
        Dim RunDateTime As DateTime = Now        ' starting cycle date and time

        Try
            Routine = cSPI.SPI_RoutinePush("SPISyncWatch.NextIntervalForSizeFilter", -2)
            Dim IdxInterval As Integer
            Dim NextIntervalDate As DateTime
            Dim i As Integer
            Dim IntervalStartCycle As Integer = -1
            Do
                i = FindMonitorInterval(RunDateTime, IdxInterval, NextIntervalDate)
                Select Case i
                    ' When no interval contains RunDateTime, the clock jumps to the earliest
                    ' upcoming interval start and the search repeats.
                    Case 0
                        RunDateTime = NextIntervalDate

                    Case Else

                        ' The first interval found is remembered. Seeing it again means every
                        ' interval was tried without a size match, so the search stops with no
                        ' candidate.
                        If IntervalStartCycle < 0 Then
                            IntervalStartCycle = i
                        ElseIf i = IntervalStartCycle Then
                            IntervalCandidate = 0
                            Exit Do
                        End If

                        With m_Intervals(i)

                            ' A filter of zero or more is a minimum size, and a negative filter is
                            ' an exclusive maximum given by its magnitude. With 1000, a 2000-byte
                            ' file matches; with -1000, a 500-byte file matches.
                            If .FilterFileSize >= 0 Then
                                If FileSize < .FilterFileSize Then GoTo NextInterval
                                IntervalCandidate = i
                                Exit Do
                            Else
                                If FileSize < (.FilterFileSize * -1) Then
                                    IntervalCandidate = i
                                    Exit Do
                                End If
                            End If

NextInterval:
                            ' A failed size test moves the clock to that interval's end time on
                            ' the same day, so the next pass looks for the interval after it.
                            RunDateTime = RunDateTime.Date.AddSeconds(.EndTime)
                        End With
                End Select
            Loop

        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex, "", "")
            Throw

        Finally
            ' The answer is that interval's start time on the day reached, converted to UTC. When
            ' no candidate was found, the fixed 1900 date tells callers the file can never be
            ' copied in time.
            If IntervalCandidate > 0 Then
                NextIntervalForSizeFilter = RunDateTime.Date.AddSeconds(m_Intervals(IntervalCandidate).StartTime).ToUniversalTime
            Else
                NextIntervalForSizeFilter = #1/1/1900#  ' if end of loop reached with no interval found, file will never start in time to be copied
            End If
            cSPI.SPI_RoutinePop(Routine)
        End Try
    End Function

    Private Function FindMonitorInterval(ByVal TestDate As Date, ByRef IdxNextInterval As Integer, ByRef NextIntervalDate As DateTime) As Integer

        ' on return, 
        '   ... index to the monitor interval 
        '   ... NextIntervalDate will contain the starting date to start this interval.

        Dim i, TestWeekday As Integer
        Dim TestOfDayDate As Date
        Dim TestTime As Double

        ' The test moment is split into its date and its seconds past midnight; interval start and
        ' end times are stored as seconds from midnight.
        TestOfDayDate = TestDate.Date
        TestTime = TestDate.TimeOfDay.TotalSeconds

        ' The 2099 date is a ceiling, so any real upcoming start replaces it. If no interval
        ' contains TestDate, the function returns 0.
        NextIntervalDate = #1/1/2099#

        '   See if any interval startup time falls after a daily start time (TodayStart)
        For i = 1 To UBound(m_Intervals)

            ' The first interval, in index order, that contains TestDate is returned at once;
            ' intervals after it are not examined for an upcoming start.
            If TestIfInInterval(i, TestDate, TestTime) Then
                FindMonitorInterval = i
                Exit For
            End If

            With m_Intervals(i)
                ' Weekday numbering starts with Sunday as 1. A start time already passed today
                ' moves the candidate to tomorrow before the enabled-day search begins.
                TestWeekday = Weekday(TestOfDayDate, FirstDayOfWeek.Sunday)

                Dim NextInterval As DateTime = TestOfDayDate.AddSeconds(.StartTime)
                If TestDate >= NextInterval Then
                    TestWeekday += 1
                    If TestWeekday > 7 Then TestWeekday = 1
                    NextInterval = NextInterval.AddDays(1)
                End If

                ' Days advance until one whose Weekdays entry is 1. On a Wednesday at 10:00, with
                ' an 8:00 start enabled only on Friday, this steps from Thursday to Friday 8:00.
                Do While .Weekdays(TestWeekday) <> 1
                    TestWeekday += 1
                    If TestWeekday > 7 Then TestWeekday = 1
                    NextInterval = NextInterval.AddDays(1)
                Loop

                ' The earliest upcoming start over all intervals checked is kept, together with
                ' its index, for the caller to jump to.
                If NextInterval < NextIntervalDate Then
                    NextIntervalDate = NextInterval
                    IdxNextInterval = i
                End If

            End With
        Next

    End Function        ' FindMonitorInterval

#End Region     ' Sync Watch: event processing

#End Region     ' SPISyncWatch

End Class   ' SPISyncWatch

End Namespace
