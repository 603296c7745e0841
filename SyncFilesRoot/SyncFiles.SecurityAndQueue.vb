' Decides whether a file's security descriptor must be rewritten on a destination root, loads
' descriptors from find data, and hands file task requests to the queue manager while draining
' finished work. CompareSecurity reads the descriptors cached in each root's RootFileHist, which
' LoadSecurity fills, and marks destination history flags when they differ. QueueFileTaskRequest
' turns off delta copying when a service falls short, waits up to ten minutes for queue room while
' calling ProcessCompletedFileTasks, then attaches translated descriptors for archive rules. State
' is shared through module members such as CurJobItem, SourceRootPathForFile, ActnRuleItem and
' cQueueMgr.
Imports QuaroTo
Imports SPIComConfigLib
Imports SPIFileIOShared
Imports SPIStdEnumLib
Imports System.Security.AccessControl
Imports SyncSQLDBLib
Imports SyncCommonLib
Imports SPIStdBaseLib
Imports SPIComServiceSetLib

Namespace SyncFilesRoot

Partial Module SyncFiles
    ''' <summary>Compare source and destination security</summary>
    ''' <param name="DestRoot">Root path destination item</param>
    ''' <param name="TriggerRequest">Request that triggered the comparison</param>
    ''' <returns>True = Security matches or needs no comparison</returns>
    Private Function CompareSecurity(DestRoot As RootPathItem, TriggerRequest As SPIFileIOShared.FileTaskRequest) As Boolean
        Dim Success As Boolean
        Dim idxDebugTrace As Integer
        Dim ActionPath As SPIFileIOShared.ActionPath
        Dim PermissionMask As RuleItem.PermissionMaskEnum
        Dim SecInfo1 As WinAPIs.SECURITY_INFORMATION
        Dim NumItemsMapped As Integer
        Dim HasUSN As Boolean
        Dim OLESecurity As CommonSecurityDescriptor = Nothing
        Dim IDSPISD1 As SPISecurityDescriptor

        ' Success is set True only right before an Exit Try, and at every point where an exception
        ' can arise it is still False, so a caught exception always makes the function return
        ' False.
        Success = False
        Try
            idxDebugTrace = cSPI.SPIEnter("SyncFiles.CompareSecurity", SPIBase.EnterExitTraceLevels.Normal)

            ' One path flagged with a USN is enough to treat the whole trigger as journal-driven.
            For Each ActionPath In TriggerRequest.ActionPaths
                If ActionPath.USN Then
                    HasUSN = True
                    Exit For
                End If
            Next

            ' For a journal-driven trigger other than a folder scan, the comparison runs only if
            ' the monitor reason carries the security-change or file-create bit. A reason holding
            ' neither bit returns True here without looking at any descriptor.
            If HasUSN AndAlso Not TriggerRequest.IsFolderScan Then
                If (TriggerRequest.MonReason And WinAPIs.EnumMonitorReasons.USN_REASON_SECURITY_CHANGE) = 0 AndAlso _
                    (TriggerRequest.MonReason And WinAPIs.EnumMonitorReasons.USN_REASON_FILE_CREATE) = 0 Then
                    cSPI.cSPILog.InsertMsg("Security Not compared because of lack of USN_REASON_SECURITY_CHANGE And USN_REASON_FILE_CREATE flags. ", True, True)
                    Success = True
                    Exit Try
                End If
            End If

            ' The recency shortcut applies only when neither side is an archive root. Both access
            ' dates must be at or before ScanSecurDate; if either is later, the comparison goes
            ' on.
            If Not SourceRootPathForFile.IsArchiveRoot AndAlso Not DestRoot.IsArchiveRoot Then

                'Skip the comparison when neither side changed since the last security scan
                If SourceRootPathForFile.RootFileHist.AccessDate <= Globals.CurJobItem.ScanSecurDate AndAlso _
                    DestRoot.RootFileHist.AccessDate <= Globals.CurJobItem.ScanSecurDate Then
                    cSPI.cSPILog.InsertMsg("Security Not compared because of no recent change. " & vbCrLf & _
                                           "UTC Rel.ScanSecurDate=" & Globals.CurJobItem.ScanSecurDate.ToString & _
                                           ", UTC Source AccessDate=" & SourceRootPathForFile.RootFileHist.ModificationDate.ToString & _
                                           ", UTC Dest AccessDate=" & DestRoot.RootFileHist.ModificationDate.ToString & _
                                           ", Root=" & DestRoot.DisplayName & ", RootPathId=" & DestRoot.RootPathId.ToString, True, True)
                    Success = True
                    Exit Try
                End If
            End If

            'Use the source root security descriptor as the reference
            OLESecurity = SourceRootPathForFile.RootFileHist.SecurityDescriptor
            ' Without a source descriptor there is nothing to compare against, so it counts as a
            ' match and no destination flag is set.
            If OLESecurity Is Nothing Then
                Success = True
                Exit Try
            End If

            ' The rule's mask decides which parts of the descriptor are compared; an archive root
            ' on either side replaces it with the copy-all value.
            PermissionMask = ActnRuleItem.PermissionMask
            If SourceRootPathForFile.IsArchiveRoot OrElse DestRoot.IsArchiveRoot Then
                'Archives always include the full security information
                PermissionMask = RuleItem.PermissionMaskEnum.RuleCopyAllSecurityObj
            End If

            ' SecInfo1 gathers the SECURITY_INFORMATION bits selected by the mask: auditing adds
            ' the SACL bit, owner the owner bit, permissions the DACL bit. A mask holding only the
            ' permissions bit yields DACL_SECURITY_INFORMATION alone.
            SecInfo1 = 0
            If PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing Then SecInfo1 = WinAPIs.SECURITY_INFORMATION.AUDIT_SECURITY_INFORMATION Or SecInfo1
            If PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner Then SecInfo1 = WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or SecInfo1
            If PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions Then SecInfo1 = WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or SecInfo1

            ' For archive backup and restore rules the source descriptor is translated between the
            ' destination and source services, and the translated copy replaces OLESecurity for
            ' the comparison below.
            If ActnRuleItem.Method = SureSyncEnums.RuleMethods.BackupToArchive OrElse _
               ActnRuleItem.Method = SureSyncEnums.RuleMethods.RestoreFromArchive Then
                Dim OLESecurity2 As CommonSecurityDescriptor
                Dim Flags As SPIEnums.SIDTransform_Flags

                OLESecurity2 = Nothing
                ' Verification, transformation and error reporting are all requested; Flags is
                ' read back after a failed call to tell which side failed verification.
                Flags = SPIEnums.SIDTransform_Flags.Verify_Security Or SPIEnums.SIDTransform_Flags.Transform_Security _
                  Or SPIEnums.SIDTransform_Flags.Return_Errors

                If MigratePro.TranslateSecurity( _
                      DestRoot.ComService, DestRoot.Server, _
                      SourceRootPathForFile.ComService, SourceRootPathForFile.Server, ActnRuleItem, _
                      OLESecurity, OLESecurity2, NumItemsMapped, Flags) = True Then

                    OLESecurity = OLESecurity2

                Else

                    ' A failed destination verification marks the descriptor for writing to the
                    ' destination and returns False. Any other failure throws, which the Catch
                    ' reports, so False is returned then as well. Either way the later comparison
                    ' is skipped.
                    If (Flags And SPIEnums.SIDTransform_Flags.Dest_Verify_Failed) <> 0 Then
                        Success = False 'Security change will be made and saved
                        DestRoot.RootFileHist.Flags = DestRoot.RootFileHist.Flags Or SPIFileIOShared.ActionPath.FileHistoryFlags.FileSecurityDestination
                    Else
                        Throw New Exception(SPI_Msg(4340)) 'Both sides failed verification
                    End If
                    Exit Try
                End If
            End If

            ' This check comes after the translation step, so archive verification still runs even
            ' when no security parts are selected.
            If SecInfo1 = 0 Then
                Success = True
                Exit Try
            End If

            ' A destination with no cached descriptor counts as different, but no history flag is
            ' set on this path; only the log line in Finally records it.
            If DestRoot.RootFileHist.SecurityDescriptor Is Nothing Then
                Success = False
                Exit Try
            End If

            ' SecInfo1 is set on the wrapper around the destination descriptor before comparing,
            ' which carries the selected parts into CompareSecurity.
            IDSPISD1 = New SPISecurityDescriptor
            IDSPISD1.SecurityDescriptor = DestRoot.RootFileHist.SecurityDescriptor

            IDSPISD1.SecInfo = SecInfo1
            ' Both descriptors are dumped only when the log's detail level includes the
            ' TraceSecurity bit.
            If cSPI.cSPILog.DetailLevel And SPIEnums.SPILog_DetailLevel.TraceSecurity Then
                cSPI.cSPILog.InsertMsg("Source SD: ", True, True)
                cSPI.cSPILog.InsertMsg(SPISecurityDescriptor.TraceSecurityDescriptor(OLESecurity), True, True)
                cSPI.cSPILog.InsertMsg("Destination SD: ", True, True)
                cSPI.cSPILog.InsertMsg(SPISecurityDescriptor.TraceSecurityDescriptor(IDSPISD1.SecurityDescriptor), True, True)
            End If
            Success = IDSPISD1.CompareSecurity(OLESecurity)

            ' On a mismatch each selected part sets its own destination flag: permissions set
            ' FileSecurityDestination, auditing FileAuditDestination and owner
            ' FileSecurityUnknDestination. A mask with only owner selected therefore sets only
            ' FileSecurityUnknDestination.
            If Not Success Then
                If (PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) Then
                    DestRoot.RootFileHist.Flags = DestRoot.RootFileHist.Flags Or SPIFileIOShared.ActionPath.FileHistoryFlags.FileSecurityDestination
                End If
                If (PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) Then
                    DestRoot.RootFileHist.Flags = DestRoot.RootFileHist.Flags Or SPIFileIOShared.ActionPath.FileHistoryFlags.FileAuditDestination
                End If
                If (PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) Then
                    DestRoot.RootFileHist.Flags = DestRoot.RootFileHist.Flags Or SPIFileIOShared.ActionPath.FileHistoryFlags.FileSecurityUnknDestination
                End If
            End If

        Catch ex As Exception
            ' The exception is reported and not rethrown, so the caller receives False instead of
            ' an exception.
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
        Finally
            ' This log line appears for every False result, including a missing destination
            ' descriptor, a failed verification and a caught exception, not only for real
            ' differences.
            If Not Success AndAlso cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Security values differ. ", True, True)
            cSPI.SPIExit(idxDebugTrace)
        End Try

        Return Success

    End Function

    ''' <summary>
    ''' Reads the find data for a root's current item with the requested SECURITY_INFORMATION and
    ''' caches the result as a CommonSecurityDescriptor on RootFileHist. Returns False when the find
    ''' fails or reports a security error, and True otherwise, even when no security bytes came
    ''' back. Exceptions are rethrown after notification.
    ''' </summary>
    Private Function LoadSecurity(RootItem As RootPathItem, SecurityFlags As WinAPIs.SECURITY_INFORMATION) As Boolean
        Dim Success As Boolean
        Dim idxDebugTrace As Integer
        Dim FileFind As SPIFindDataMember = Nothing
        Dim SDPath As String = ""

        Try
            idxDebugTrace = cSPI.SPIEnter("SyncFiles.LoadSecurity")

            ' Archive roots point at the archive file built from the root path, the job
            ' subdirectory, the current file name and the selected archive version and type; other
            ' roots use the item's path from the root with any trailing backslash removed.
            If RootItem.IsArchiveRoot Then
                SDPath = RootItem.Path & Globals.CurJobItem.SubDir & Globals.ArchiveBuildName(Globals.ActnFileName, RootItem.RootFileHist.ArchiveSelVer, RootItem.RootFileHist.ArchiveType)
            Else
                SDPath = cSPI.SPI_NoBackslashAtEnd(RootItem.PathFromRoot(True, True, False), "")
            End If

            ' using SPIFindDataMember
            Dim FindResult As Integer = RootItem.GetFindData(SDPath, FileFind, True, SecurityFlags)
            ' A nonzero FindResult is a failure code; it is attached to the error state, possibly
            ' logged, and the function returns False.
            If FindResult Then
                cSPI.SPI_ErrClear()
                cSPI.SPI_ErrAttach(0, "", False, FindResult)
                'Only log events the first time.  This filters out subsequent transitional merge errors
                If SyncObjType <> SPIEnums.SyncObjectTypes.Merge Then
                    ' Not-found codes are logged as major warnings; any other code is logged as a
                    ' major error carrying the folder id and the service-prefixed path used for
                    ' alert filtering.
                    Select Case FindResult
                        Case 2, 3 'File or path not found
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Warning_Major, SPIBase.EventCategory.Operation_Warning, _
                                    SPI_Msg(514), Nothing, SDPath, False, RootItem.ComServiceName, False, 0, 0.0, _
                                    CurJobItem.RelationId, False, True, Nothing, RootItem.RootPathId)
                        Case Else
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Error_Major, SPIBase.EventCategory.Operation_Warning, _
                                    SPI_Msg(514), Nothing, SDPath, False, RootItem.ComServiceName, False, 0, 0.0, _
                                    CurJobItem.RelationId, False, True, Nothing, RootItem.RootPathId, _
                                    CurJobItem.CurrentNodeItem.FolderId, _
                                    "[" & RootItem.ComService.DisplayName(False) & "]" & SDPath, MFTEnums.AlertFilter_FilterTypes.LookupTable)
                    End Select
                End If
                Exit Try
            End If

            ' The find itself succeeded here, so FindResult is zero and the attached error carries
            ' no code; the function still returns False.
            If FileFind.SecurityError Then
                cSPI.SPI_ErrClear()
                cSPI.SPI_ErrAttach(0, "", False, FindResult)
                Exit Try
            End If

            ' The directory attribute decides whether a container descriptor is built, and the
            ' second argument marks it as not a directory-service object. With no security bytes,
            ' RootFileHist keeps whatever descriptor it held before.
            If Not FileFind.Security Is Nothing Then
                RootItem.RootFileHist.SecurityDescriptor = _
                  New CommonSecurityDescriptor((FileFind.dwFileAttributes And WinAPIs.FileAttributes.Directory) <> 0, _
                                               False, _
                                               FileFind.Security, 0)
            End If

            Success = True

        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(idxDebugTrace)
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Prepares a file task request and passes it to cQueueMgr. It first clears delta transfer
    ''' where a service falls short, pauses the current job's scan, then, unless ForceQueue is set,
    ''' waits up to ten minutes for queue room while processing completed tasks. For archive rules
    ''' it writes translated source security into each destination path before queuing. Finally
    ''' restores the saved CurJobItem and resumes the scan on every exit.
    ''' </summary>
    Private Sub QueueFileTaskRequest(request As SPIFileIOShared.FileTaskRequest, _
        Optional ForceQueue As Boolean = False)

        Dim idxDebugTrace As Integer
        ' CurJobItem is captured because it is reassigned below from the request's relation index
        ' and must be restored when the call ends.
        Dim SaveCurJob As JobItem = CurJobItem

        Dim MyRequest As SPIFileIOShared.FileTaskRequest
        Dim MinRDCVersion As Integer
        Dim MinMinRDCVersion As Integer
        Dim CurRDCVersion As Integer
        Dim CurMinRDCVersion As Integer
        Dim AgentVersion As Integer
        Dim ActionPath As SPIFileIOShared.ActionPath
        Dim MyComService As ComServiceItem
        Dim MyRuleItem As RuleItem
        Dim SDPath As SPIFileIOShared.ActionPath

        Try
            idxDebugTrace = cSPI.SPIEnter("SyncFiles.QueueFileTaskRequest ForceQueue=" & ForceQueue)
            MyRequest = request

            ' Delta eligibility is only checked for copy actions other than Synchronize.
            If MyRequest.IsCopyAction AndAlso _
                MyRequest.FileAction <> FileTaskRequest.ActionRequests.Synchronize Then

                'Set flag to turn off delta if a remote computer does not have the right version.
                MinRDCVersion = -1
                MinMinRDCVersion = -1
                ' AgentVersion is the lowest agent version accepted; any service below it turns
                ' deltas off for the whole request.
                AgentVersion = cSPI.BytesToInt(New Byte() {7, 2, 7, 10})
                ' Each FileCopy path that asks for delta data, or is the source, contributes its
                ' service's RDC versions. MinRDCVersion tracks the lowest current version,
                ' MinMinRDCVersion the highest required minimum. For example (current 3, minimum
                ' 1) then (2, 3): MinRDCVersion drops to 2, MinMinRDCVersion rises to 3, and since
                ' 2 is below 3, MinRDCVersion becomes 0.
                For Each ActionPath In MyRequest.ActionPaths
                    If ActionPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.FileCopy Then
                        If (ActionPath.OpenFlags And SPIFileRequest.SPI_File_Request_Flags.DeltaData) <> 0 OrElse ActionPath.IsSourcePath Then

                            MyComService = ServiceSet.FindServiceByComputerName(ActionPath.ComServerName)

                            CurRDCVersion = MyComService.RDCVersion
                            CurMinRDCVersion = MyComService.MinimumRDCVersion

                            ' The first contributing path seeds both trackers, replacing the -1
                            ' start values.
                            If MinRDCVersion < 0 Then
                                MinRDCVersion = CurRDCVersion
                                MinMinRDCVersion = CurMinRDCVersion
                            End If

                            If MyComService.AgentVersion < AgentVersion Then
                                ' A zero AgentVersion means the service reported none, which gets
                                ' its own log message.
                                If MyComService.AgentVersion = 0 Then
                                    cSPI.cSPILog.InsertMsg("Deltas suppressed because Agent Version Is Not available.", True)
                                Else
                                    cSPI.cSPILog.InsertMsg( _
                                      String.Format("Deltas suppressed because AgentVersion={0} Is Not supported on {1}.", MyComService.FileSvcDLLVersion, MyComService.DisplayName(False)), True)
                                End If
                                MinRDCVersion = 0
                                Exit For
                            End If

                            If CurRDCVersion = 0 Then
                                cSPI.cSPILog.InsertMsg("Deltas suppressed because RDC Is Not available on all paths.", True)
                                MinRDCVersion = 0
                                Exit For
                            End If

                            If CurRDCVersion < MinRDCVersion Then
                                MinRDCVersion = CurRDCVersion
                            End If

                            If CurRDCVersion < MinMinRDCVersion Then
                                cSPI.cSPILog.InsertMsg("Deltas suppressed because RDC Is Not of the sufficient version on all paths.", True)
                                MinRDCVersion = 0
                                Exit For
                            End If

                            If CurMinRDCVersion > MinMinRDCVersion Then
                                MinMinRDCVersion = CurMinRDCVersion
                                If MinRDCVersion < MinMinRDCVersion Then
                                    MinRDCVersion = 0
                                    cSPI.cSPILog.InsertMsg("Deltas suppressed because RDC Is Not of the sufficient version on all paths.", True)
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next

                ' Zero is the shared signal from every suppressing branch; it clears DeltaData on
                ' every FileCopy path, not only those checked above. If no path contributed,
                ' MinRDCVersion stays -1 and the flags are left unchanged.
                If MinRDCVersion = 0 Then
                    For Each SDPath In MyRequest.ActionPaths
                        If SDPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.FileCopy Then
                            SDPath.OpenFlags = SDPath.OpenFlags And Not SPIFileRequest.SPI_File_Request_Flags.DeltaData
                        End If
                    Next
                End If
            End If


            MyRequest = Nothing

            If SaveCurJob IsNot Nothing Then
                ' The scan is paused while this call may block, and ScanResume in Finally balances
                ' it.
                SaveCurJob.ScanPause()
            End If

            If Not ForceQueue Then

                ' Being Static, StartingCopyDelay persists across calls, so a delayed copy pushes
                ' the next copy at least one second later.
                Static StartingCopyDelay As DateTime = SPIBase.DBDateZero
                Dim bNotifyInitializingDelay As Boolean
                Dim DelayEndingDateTime As DateTime
                Dim DelayRequest As Boolean
                Dim DelayFileCopy As Boolean
                Dim TriggerRemoteAgentReady As Boolean

                ' The wait is capped at ten minutes; after that the request is queued whatever the
                ' conditions below say.
                DelayEndingDateTime = Date.UtcNow.AddMinutes(10)
                While Date.UtcNow <= DelayEndingDateTime

                    ' Cancellation returns without queuing, and Finally still resumes the scan and
                    ' restores CurJobItem.
                    If IsJobCanceling(SureSyncEnums.SyncStsTypes.Canceled) Then
                        Exit Sub
                    End If

                    ' The loop keeps waiting while some roots are invalid; once they all become
                    ' valid after being invalid during this wait, it stops waiting at once.
                    If CurJobItem.Roots.RootPathDictionary.Count <> CurJobItem.Roots.NumValidPaths Then
                        TriggerRemoteAgentReady = True
                    Else
                        If TriggerRemoteAgentReady Then
                            Exit While
                        End If
                    End If
                    DelayRequest = False

                    ' Copies are held back only when global delaying is on, requests are already
                    ' busy, and a FileCopy path targets a service set to delay copies.
                    If g_DelayFileCopies AndAlso request.IsCopyAction AndAlso cQueueMgr.NumBusyRequests > 0 Then
                        For Each ActionPath In request.ActionPaths
                            If ActionPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.FileCopy AndAlso _
                              ServiceSet.FindServiceByComputerName(ActionPath.ComServerNameUpper).DelayFileCopies Then
                                DelayRequest = True
                                DelayFileCopy = True
                                Exit For
                            End If
                        Next
                    End If

                    ' The request may go when the queue holds under 50 items, it is not held back,
                    ' delayed non-temp requests are under 30 or the queue is under 20,
                    ' IsFolderDeleteQueued is False for it, and any copy is past
                    ' StartingCopyDelay. Since AndAlso binds tighter than OrElse,
                    ' QueueImmediately, or a folder trigger for contents created with under 500
                    ' queued, each lets it go alone.
                    If cQueueMgr.RequestQueueCount < 50 AndAlso _
                      Not DelayRequest AndAlso _
                      (cQueueMgr.DelayedRequestCountForNonTemp < 30 OrElse _
                       cQueueMgr.RequestQueueCount < 20) AndAlso _
                      Not cQueueMgr.IsFolderDeleteQueued(request, False) AndAlso _
                      (Not request.IsCopyAction OrElse Date.UtcNow >= StartingCopyDelay) OrElse _
                      (request.Flags And FileTaskRequest.FileTaskRequestFlags.QueueImmediately) OrElse _
                      (Not g_TriggerRequest Is Nothing AndAlso g_TriggerRequest.IsFolder AndAlso g_TriggerRequest.ChangeEvent = SPIEnums.MonitorChangeEvents.ContainedInFolderCreated AndAlso cQueueMgr.RequestQueueCount < 500) Then
                        Exit While
                    Else
                        'Log notification to the user software
                        If bNotifyInitializingDelay = False Then
                            ' The progress notice and the log of the blocking counters are issued
                            ' once per wait, guarded by bNotifyInitializingDelay.
                            If DelayRequest Then
                                cProgress.StartInitTask(SPI_Msg(6708), False)
                            Else
                                cProgress.StartInitTask(SPI_Msg(4508), False)
                            End If

                            bNotifyInitializingDelay = True
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("RequestQueueCount={0:n0}, DelayRequest={1}, DelayedRequestCountForNonTemp={2:n0}", _
                                                                        cQueueMgr.RequestQueueCount, DelayRequest, cQueueMgr.DelayedRequestCountForNonTemp) + vbCrLf + _
                                                        String.Format("IsFolderDeleteQueued={0}, IsCopyAction={1}, DelayCopiesUntil={2}", _
                                                                         cQueueMgr.IsFolderDeleteQueued(request, False), request.IsCopyAction, StartingCopyDelay.ToLocalTime), True)
                            End If
                        End If
                    End If

                    ' Each pass waits up to one second for a completion signal; completed tasks
                    ' are processed so the queue can shrink, otherwise invalid paths are
                    ' rechecked.
                    If cQueueMgr.CompletedRequestReady.WaitOne(1000) Then
                        ProcessCompletedFileTasks(CurJobItem.CurrentNodeItem.NodeItemId)
                    Else
                        cSyncWatch.CheckAllRelationsForInvalidPaths()
                    End If

                End While

                'Throttle back on the amount of work that we send to the remote agent and host OS
                If DelayFileCopy Then
                    StartingCopyDelay = Date.UtcNow.AddSeconds(1)
                End If

            End If

            MyRequest = request
            'Reset currentjobitem incase the last task independent thread interrupted it.
            CurJobItem = JobSet(MyRequest.IdxRel)

            ' Security is attached only for a positive rule number with a nonzero permission mask,
            ' an archive backup or restore method, and an Append, Copy or UnDelete action.
            MyRuleItem = CurJobItem.Rules.FindRuleForRuleNumber(MyRequest.RuleNum)
            If MyRequest.RuleNum > 0 AndAlso _
              MyRuleItem.PermissionMask Then
                If MyRuleItem.Method = SureSyncEnums.RuleMethods.BackupToArchive OrElse _
                  MyRuleItem.Method = SureSyncEnums.RuleMethods.RestoreFromArchive Then
                    Select Case MyRequest.FileAction
                        Case FileTaskRequest.ActionRequests.Append, FileTaskRequest.ActionRequests.Copy, _
                          FileTaskRequest.ActionRequests.UnDelete
                            ' The rule mask is used directly as the SECURITY_INFORMATION for
                            ' loading the source descriptor.
                            Dim PermissionMask As WinAPIs.SECURITY_INFORMATION = MyRuleItem.PermissionMask
                            Dim SourceRootPath As RootPathItem = Nothing
                            Dim aPath As SPIFileIOShared.ActionPath
                            Dim ssdLength As Int32
                            Dim ssdOutput As CommonSecurityDescriptor
                            Dim Flags As SPIEnums.SIDTransform_Flags
                            aPath = MyRequest.ActionPaths(MyRequest.SourcePathIdx)
                            SourceRootPath = RootPathItem.s_RootPathFromRootIndex(aPath.RootIndex)
                            ' If loading the source descriptor fails, the request is dropped
                            ' without being queued, though Finally still restores state.
                            If SourceRootPath.RootFileHist.SecurityDescriptor Is Nothing Then
                                'load outside of loop above.
                                If Not LoadSecurity(SourceRootPath, PermissionMask) Then Exit Sub
                            End If
                            aPath = Nothing

                            'Set the security to write based on the destination root security
                            For Each aPath In MyRequest.ActionPaths
                                ' Each destination FileCopy path gets its own translation because
                                ' the target service and server differ per root; a failed
                                ' translation throws, the Catch reports it and the request is not
                                ' queued.
                                If aPath.ActionResult = SPIFileIOShared.ActionPath.ActionResults.FileCopy Then
                                    If Not aPath.IsSourcePath Then
                                        'convert sender UnTransformed security to the receiver saved conversion format
                                        ssdOutput = Nothing
                                        Flags = SPIEnums.SIDTransform_Flags.Transform_Security Or SPIEnums.SIDTransform_Flags.Return_Errors
                                        Dim MyRootItem As RootPathItem = RootPathItem.s_RootPathFromRootIndex(aPath.RootIndex)

                                        If Not MigratePro.TranslateSecurity(MyRootItem.ComService, MyRootItem.Server, SourceRootPath.ComService, SourceRootPath.Server, MyRuleItem,
                                                                        SourceRootPath.RootFileHist.SecurityDescriptor,
                                                                        ssdOutput, ssdLength, Flags) Then
                                            Throw New Exception(SPI_Msg(4340))
                                        End If
                                        ' The translated descriptor is stored as a byte array
                                        ' sized exactly to BinaryLength and filled from offset
                                        ' zero.
                                        aPath.SuperOpenParams.SecurityDescriptor = New Byte(ssdOutput.BinaryLength - 1) {}
                                        ssdOutput.GetBinaryForm(aPath.SuperOpenParams.SecurityDescriptor, 0)
                                    End If

                                End If
                                aPath = Nothing
                            Next

                    End Select
                End If
            End If

            MyRequest = Nothing

            ' Reached only when no earlier step exited or threw.
            cQueueMgr.QueueFileTaskRequest(request)

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            If SaveCurJob IsNot Nothing Then
                SaveCurJob.ScanResume()
            End If
            CurJobItem = SaveCurJob
            cSPI.SPIExit(idxDebugTrace)
        End Try

    End Sub


    ''' <summary>
    ''' Drains completed task requests, then checkpoints and releases completed journal items until
    ''' none remain or one repeats. Exceptions are attached to the error state and rethrown.
    ''' </summary>
    Sub ProcessCompletedFileTasks(CurNodeItemId As String)
        Dim MyRequest As SPIFileIOShared.FileTaskRequest
        Dim idxDebugTrace As Integer

        Try
            idxDebugTrace = cSPI.SPIEnter("SyncFiles.ProcessCompletedFileTasks", SPIBase.EnterExitTraceLevels.Normal)

            'Execute and remove completed tasks from the queue
            MyRequest = cQueueMgr.GetCompletedFileTskReq()
            ' Keeps pulling until the queue manager returns no more completed requests.
            While MyRequest IsNot Nothing
                ProcessCompletedFileTask(MyRequest, CurNodeItemId)
                MyRequest = cQueueMgr.GetCompletedFileTskReq()
            End While

            cSyncWatch.CheckAllRelationsForInvalidPaths()

            'Go through the journal cache and see what needs to be updated
            'Return value: False means do not release journal items.  They have been pre-released.
            'True means we can possible release the journal items

            ' Journal items that were not completely released are remembered in a skip list,
            ' so the same item is not processed again in an endless loop.
            Dim jrnItemId_SkipList As HashSet(Of Int32) = New HashSet(Of Int32)()
            ' Stops when no completed journal item is found or the one returned already failed a
            ' full release, which would otherwise loop forever on the same item.
            While True

                Dim MyComRequest As FileTaskRequest
                MyComRequest = cQueueMgr.FindCompletedJrnlItem()
                If MyComRequest Is Nothing OrElse jrnItemId_SkipList.Contains(MyComRequest.JrnlItemNumber) Then
                    Exit While
                End If

                'dont checkpoint prior request relations.
                If JobSet(MyComRequest.IdxRel, False) Is Nothing Then
                    If cSPI.cSPILog.LogIsActive Then
                        'Message is not harmful
                        cSPI.cSPILog.InsertMsg("Ignoring completed journal item for a prior relation. " & vbCrLf & MyComRequest.ToString(), True, True)
                    End If
                    If Not cQueueMgr.ReleaseJrnlWorkItem(MyComRequest) Then
                        jrnItemId_SkipList.Add(MyComRequest.JrnlItemNumber)
                    End If
                    Continue While
                End If

                ' Scans started from the queue get their completion handled before the checkpoint.
                If MyComRequest.FromQueuedScan Then
                    ScanManager.ProcessCompletedScan(MyComRequest)
                End If

                cSyncWatch.CheckpointRequest(MyComRequest, False)
                ' add if item was not completely released
                If Not cQueueMgr.ReleaseJrnlWorkItem(MyComRequest) Then
                    jrnItemId_SkipList.Add(MyComRequest.JrnlItemNumber)
                End If
            End While

            ' The retry count is recomputed once, after all completed items have been handled.
            cProgress.ComputeNumQueuedForRetry()

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(idxDebugTrace)
        End Try

    End Sub

End Module

End Namespace
