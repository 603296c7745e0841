' Prepares a preview run, queues rescans after a failed rename, copies a source security
' descriptor to a destination, decides whether permissions should be copied, and tears down the
' run's shared objects. SyncUsingPreview clears this execution's log rows, switches to preview
' mode, initializes the relationship set with change journals turned off and starts progress.
' FileCopySecurity relies on a source descriptor that is loaded once and cached on the source
' root, and sends one request to the destination's com service. CanCopySecurity both returns its
' decision and stores it on the destination root's file history. TerminateSyncProg is guarded so
' its teardown sequence runs at most once.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Transactions
Imports System.Data.Entity.Core.Objects
Imports System.Data.Entity.Infrastructure
Imports SPIStdEnumLib
Imports SPIServerCfgLib
Imports QuaroTo
Imports SPIComServiceSetLib
Imports SPIComServiceLib
Imports SPIBackupSetLib
Imports SPIJobSetLib
Imports SPIUserSetLib
Imports ComBackupLib
Imports SPIStdBaseLib
Imports SPIFileIOShared
Imports System.Security.AccessControl
Imports GalbeTec
Imports SyncLicenseLib
Imports SPILicenseLib
Imports WelreRix.SPIEntities
Imports SyncSQLDBLib
Imports SyncFilesRoot.VolumeRestartDelays

Namespace SyncFilesRoot
Partial Module SyncFiles

    ''' <summary>
    ''' Returns True only after the relationship set is initialized and progress has started. An
    ''' InitializeRelSet failure exits with the default False, and an exception also returns False
    ''' after the job is cancelled as failed.
    ''' </summary>
    Friend Function SyncUsingPreview() As Boolean
        Dim SPIEntryId As Integer
        Try
            SPIEntryId = cSPI.SPIEnter("SyncFiles.SyncUsingPreview", SPIBase.EnterExitTraceLevels.FrameworkFunctions)
            ' Clears the shared terminate flag, which TerminateSyncProg sets to True.
            cSPI.MELRADEX_TerminateProgram = False
            If Not cProgress.TimerPreview Is Nothing Then
                cProgress.TimerPreview.StopTimer()
            End If
            JobSet.BytesDeleted = 0
            ' The delete runs only while the LockTables mutex is held, and it removes just the
            ' rows whose ExecId matches the current execution, passed as @P0.
            Using sm As New SPIMutexWait(cSyncCommon.LockTables)
                Using context = cSyncDBAccess.CreateDBContext
                    cSyncDBAccess.ExecuteSqlCommand(context, "DELETE l FROM JobLogs as l WHERE l.ExecId = @P0 ", cSyncCommon.ExecId)
                End Using
            End Using

            SyncRunMode = SureSyncEnums.SyncRunModes.Sync_Preview
            ' Status is raised to Sync_Completed only when its value ranks below Sync_Cancelled,
            ' so statuses at or above that rank are kept.
            If cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.Sync_Cancelled Then cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Sync_Completed
            ' A standalone relationship run initializes from StandAloneRelId; any other object
            ' type initializes from the schedule id.
            If SyncObjType = SPIEnums.SyncObjectTypes.Relationship Then
                If JobSet.InitializeRelSet(StandAloneRelId, True) = False Then Exit Function
            Else
                If JobSet.InitializeRelSet(cSyncCommon.ScheduleId, True) = False Then Exit Function
            End If
            ' Every initialized job has its change journal use switched off for the preview.
            For Each sj In JobSet.InitializedJobs
                sj.UseChangeJournal = False
            Next

            CurJobItem = JobSet.Item(1, False)

            ' Mode and status are set again after initialization, using the same rule as before.
            SyncRunMode = SureSyncEnums.SyncRunModes.Sync_Preview
            If cSyncCommon.SyncStatus < SureSyncEnums.SyncStsTypes.Sync_Cancelled Then cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Sync_Completed

            cProgress.StartJob()
            ' One progress step is counted for each job in the set.
            cProgress.StepCount = JobSet.Count
            cProgress.StartInitTask(SPI_Msg(3469), False)
            cProgress.CheckIfStatusTimerIsNeeded()
            Return True
        Catch ex As Exception
            AssertDebugNotify(ex)
            cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.Sync_Failed)
        Finally
            cSPI.SPIExit(SPIEntryId)
        End Try
    End Function

    ''' <summary>
    ''' Each scan is built from a fresh clone of the request, so the caller's request is never
    ''' altered. Every clone becomes a MoveResult with a Modified event, loses its parent request
    ''' link, and has the FRN and USN of each action path zeroed. This detaches it from the old file
    ''' identity before CreateScanFromFileTaskRequest queues it with the IncompletePath reason.
    ''' </summary>
    Private Sub HandleRenameError(ftRequest As FileTaskRequest, NewSubFolderAndFile As String, NewSubFolder As String, NewFileNameOnly As String)

        ' A folder gets four delayed scans: the new folder's contents, the new folder entry, the
        ' old folder's contents, and the old folder entry. A file gets just the new and old
        ' entries, both after 2 seconds.
        If ftRequest.IsFolder Then
            Dim ftrFolder = ftRequest.Clone(False, False, False)
            With ftrFolder
                .WhenToProcess = Date.UtcNow.AddSeconds(5)
                .FileAction = FileTaskRequest.ActionRequests.MoveResult
                .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                ' The trailing backslash with the "*" name targets everything inside the new
                ' folder. For example, "Data\New" becomes "Data\New\", and the node id becomes
                ' IdxRel & "|DATA\NEW\".
                .Subfolder = NewSubFolderAndFile & "\"
                .PrimaryFileName = "*"
                .NodeItemId = .IdxRel & "|" & .Subfolder.ToUpperInvariant
                ' Clears the Attributes request bit and sets the Archived and Encrypted bits,
                ' while all other flags are kept.
                .Flags = (.Flags And Not FileTaskRequest.RequestFlags.Attributes) Or FileTaskRequest.RequestFlags.Archived Or FileTaskRequest.RequestFlags.Encrypted
                .IsFolder = False ' Causes this only to queue a recursive scan
                .ParentRequestId = Guid.Empty
                For Each ap In .ActionPaths
                    ' Zeroing FRN and USN on every action path means the scan carries no stale
                    ' identifiers from before the rename.
                    ap.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                    ap.USN = 0
                Next
            End With
            ScanManager.CreateScanFromFileTaskRequest(ftrFolder, SureSyncEnums.ScanReasons.IncompletePath)

            ftrFolder = ftRequest.Clone(False, False, False)
            With ftrFolder
                .WhenToProcess = Date.UtcNow.AddSeconds(5)
                .FileAction = FileTaskRequest.ActionRequests.MoveResult
                .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                ' This scan targets the renamed folder entry itself, found as NewFileNameOnly
                ' inside NewSubFolder, rather than its contents.
                .Subfolder = NewSubFolder
                .PrimaryFileName = NewFileNameOnly
                .NodeItemId = .IdxRel & "|" & .Subfolder.ToUpperInvariant
                .IsFolder = True
                .ParentRequestId = Guid.Empty
                For Each ap In .ActionPaths
                    ap.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                    ap.USN = 0
                Next
            End With
            ScanManager.CreateScanFromFileTaskRequest(ftrFolder, SureSyncEnums.ScanReasons.IncompletePath)

            ftrFolder = ftRequest.Clone(False, False, False)
            With ftrFolder
                ' The old-location scans are scheduled 6 seconds out, one second after the
                ' new-location scans.
                .WhenToProcess = Date.UtcNow.AddSeconds(6)
                .FileAction = FileTaskRequest.ActionRequests.MoveResult
                .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                ' The old folder path is rebuilt from the original request. For example, "Data\" &
                ' "Old" gives "Data\Old\", which is then scanned recursively through "*".
                .Subfolder = ftRequest.Subfolder & ftRequest.PrimaryFileName & "\"
                .PrimaryFileName = "*"
                .NodeItemId = .IdxRel & "|" & .Subfolder.ToUpperInvariant
                .Flags = (.Flags And Not FileTaskRequest.RequestFlags.Attributes) Or FileTaskRequest.RequestFlags.Archived Or FileTaskRequest.RequestFlags.Encrypted
                .IsFolder = False ' Causes this only to queue a recursive scan
                .ParentRequestId = Guid.Empty
                For Each ap In .ActionPaths
                    ap.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                    ap.USN = 0
                Next
            End With
            ScanManager.CreateScanFromFileTaskRequest(ftrFolder, SureSyncEnums.ScanReasons.IncompletePath)

            ftrFolder = ftRequest.Clone(False, False, False)
            With ftrFolder
                .WhenToProcess = Date.UtcNow.AddSeconds(6)
                .FileAction = FileTaskRequest.ActionRequests.MoveResult
                .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                ' The last folder scan points back at the original entry name in its original
                ' subfolder.
                .Subfolder = ftRequest.Subfolder
                .PrimaryFileName = ftRequest.PrimaryFileName
                .NodeItemId = .IdxRel & "|" & .Subfolder.ToUpperInvariant
                .ParentRequestId = Guid.Empty
                For Each ap In .ActionPaths
                    ap.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                    ap.USN = 0
                Next
            End With
            ScanManager.CreateScanFromFileTaskRequest(ftrFolder, SureSyncEnums.ScanReasons.IncompletePath)
        Else
            ' In the file case, the new name is scanned first and then the original name, both
            ' with a 2-second delay.
            Dim ftrFile = ftRequest.Clone(False, False, False)
            With ftrFile
                .WhenToProcess = Date.UtcNow.AddSeconds(2)
                .FileAction = FileTaskRequest.ActionRequests.MoveResult
                .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                .Subfolder = NewSubFolder
                .PrimaryFileName = NewFileNameOnly
                .NodeItemId = .IdxRel & "|" & .Subfolder.ToUpperInvariant
                .ParentRequestId = Guid.Empty
                For Each ap In .ActionPaths
                    ap.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                    ap.USN = 0
                Next
            End With
            ScanManager.CreateScanFromFileTaskRequest(ftrFile, SureSyncEnums.ScanReasons.IncompletePath)

            ftrFile = ftRequest.Clone(False, False, False)
            With ftrFile
                .WhenToProcess = Date.UtcNow.AddSeconds(2)
                .FileAction = FileTaskRequest.ActionRequests.MoveResult
                .ChangeEvent = SPIEnums.MonitorChangeEvents.Modified
                .Subfolder = ftRequest.Subfolder
                .PrimaryFileName = ftRequest.PrimaryFileName
                .NodeItemId = .IdxRel & "|" & .Subfolder.ToUpperInvariant
                .ParentRequestId = Guid.Empty
                For Each ap In .ActionPaths
                    ap.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                    ap.USN = 0
                Next
            End With
            ScanManager.CreateScanFromFileTaskRequest(ftrFile, SureSyncEnums.ScanReasons.IncompletePath)

        End If
    End Sub

    ''' <summary>
    ''' Only lowers the caller's counter by one through ByRef, so 3 expected destination paths
    ''' become 2.
    ''' </summary>
    Private Sub DisableFilePath(ByRef ExpectedDestPaths As Integer)
        ExpectedDestPaths -= 1
    End Sub

    ''' <summary>
    ''' Returns False when the source descriptor cannot be loaded or when an exception is caught.
    ''' Returns True when the destination request completes, and also after a destination failure
    ''' has been logged as a warning or error.
    ''' </summary>
    Private Function FileCopySecurity(SourceRoot As RootPathItem, DestRoot As RootPathItem, DstPath As String,
                                      SecurityFlags As WinAPIs.SECURITY_INFORMATION,
                                         Optional IgnoreDestArchive As Boolean = False) As Boolean
        Dim SPIEntryId As Integer
        Try
            SPIEntryId = cSPI.SPIEnter("SyncFiles.FileCopySecurity", SPIBase.EnterExitTraceLevels.FrameworkFunctions)

            ' With IgnoreDestArchive True, an archive destination is handled like a plain one.
            Dim DestIsArchive As Boolean = DestRoot.IsArchiveRoot And (IgnoreDestArchive = False)

            ' The API to set the security flags when using an archive destination will block well before we get the exception.
            If SourceRoot.IsArchiveRoot Or DestIsArchive Then SecurityFlags = WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION

            ' The descriptor is loaded only if none is cached and no earlier load has failed.
            ' m_SourceSecurityError is a module field, so after one failure later calls return
            ' False at once until other code clears it.
            If SourceRoot.RootFileHist.SecurityDescriptor Is Nothing AndAlso
                    m_SourceSecurityError = False Then
                m_SourceSecurityError = Not LoadSecurity(SourceRoot, SecurityFlags)
            End If

            If m_SourceSecurityError Then Return False

            Dim cSD = SourceRoot.RootFileHist.SecurityDescriptor
            ' Migrate rules translate users and groups across domains before the descriptor is
            ' written. A failed translation throws, and the catch below logs it as a CopySecurity
            ' error that does not continue.
            If ActnRuleItem.Method = SureSyncEnums.RuleMethods.Migrate OrElse
               ActnRuleItem.Method = SureSyncEnums.RuleMethods.MigratePro Then
                Dim pSD As CommonSecurityDescriptor = Nothing
                Dim lErr As Integer
                Dim sidFlags As SPIEnums.SIDTransform_Flags = SPIEnums.SIDTransform_Flags.AllowCrossDomain Or
                   SPIEnums.SIDTransform_Flags.TranslateUsers Or SPIEnums.SIDTransform_Flags.TranslateGroups
                If MigratePro.TranslateSecurity(DestRoot.ComService, DestRoot.Server, SourceRoot.ComService, SourceRoot.Server, ActnRuleItem,
                   SourceRoot.RootFileHist.SecurityDescriptor, pSD, lErr, sidFlags) Then
                    cSD = pSD
                Else
                    Throw New Exception(SPI_Msg(4340))
                End If
            End If
            If cSD Is Nothing Then Return True ' Note: We should never get here since we abort the sync

            ' The request is built with one action path, and only ActionPaths(0) is filled. It
            ' sets attributes, or updates archive security when the destination is an archive.
            Dim fr = New FileTaskRequest(1)
            With fr
                .RequestId = Guid.NewGuid
                .FileAction = FileTaskRequest.ActionRequests.SetAttr
                If DestIsArchive Then
                    .FileAction = FileTaskRequest.ActionRequests.UpdateArchvSec
                End If
                ' Folder-ness comes from the Directory bit of the source root's attributes.
                .IsFolder = ((CInt(SourceRoot.RootFileHist.Attr) And FileAttributes.Directory) <> 0)
            End With

            With fr.ActionPaths(0)
                .ActionResult = ActionPath.ActionResults.PendingThread
                .ComServiceAccessName = DestRoot.ComServiceName
                .ComServerName = DestRoot.ComService.ComServerName
                .SuperOpenParams = New SPIFileRequest2
                ' Backup semantics are always requested. The change journal and
                ' IgnoreSecurityRestore bits are added only when the destination root has them
                ' enabled.
                .Flags = ActionPath.ActionPathFlags.FILE_FLAG_BACKUP_SEMANTICS
                If DestRoot.UseChangeJournal Then
                    .Flags = .Flags Or ActionPath.ActionPathFlags.UseChangeJournal
                End If
                If (DestRoot.Flags And RuleItem.RuleFlags.IgnoreSecurityRestore) <> 0 Then
                    .Flags = .Flags Or ActionPath.ActionPathFlags.IgnoreSecurityRestore
                End If
                .AgentReg1 = DestRoot.AgentServer.AgentReg1S
                .AgentReg2 = DestRoot.AgentServer.AgentReg2S
                .PathUserId = DestRoot.PathUserId
                .PathPassword = DestRoot.PathPassword
            End With

            With fr.ActionPaths(0).SuperOpenParams
                .SecInfo = SecurityFlags
                .SecFlags = 0
                ' TraceSecurity is added when the log detail includes security tracing. For an
                ' archive destination, SecFlags is then overwritten with GenerateEx or GenerateCi,
                ' so that trace bit does not survive.
                If (cSPI.cSPILog.DetailLevel And SPIBase.TraceDetailLevels.SecurityTraceing) <> 0 Then .SecFlags = .SecFlags Or SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.TraceSecurity
                If DestIsArchive Then
                    Select Case DestRoot.RootFileHist.ArchiveType
                        Case SPIEnums.ArchInternalTypes.Backup_Plus_Ext, SPIEnums.ArchInternalTypes.Backup_Plus_Ext_Obsolete
                            .SecFlags = SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.GenerateEx
                        Case Else
                            .SecFlags = SPISecurityDescriptor.SPI_SecurityDescriptor_Flags.GenerateCi
                    End Select
                End If
                ' ReDim takes an upper bound, so BinaryLength - 1 gives a buffer of BinaryLength
                ' bytes. For example, a 20-byte descriptor gets a 20-byte array, and GetBinaryForm
                ' writes it from offset 0.
                ReDim .SecurityDescriptor(cSD.BinaryLength - 1)
                cSD.GetBinaryForm(.SecurityDescriptor, 0)
            End With

            ' The returned request carries any transport exception, any remote exception data, and
            ' the result of its single action path.
            Dim ftrDone = DestRoot.ComService.FileIOFileTaskRequest(fr, True, Integer.MaxValue)

            ' Both kinds of failure are rethrown so that the catch below logs them.
            If ftrDone.ex IsNot Nothing Then
                Throw ftrDone.ex
            End If

            If ftrDone.exData IsNot Nothing Then
                Throw ftrDone.exData.CreateSPIException(cSPI)
            End If

            ' Completed needs no action. A missing file or path is logged as a warning because the
            ' target is gone, and any other error is logged as an error with the Errors alert
            ' filter. In both cases the method still returns True.
            Select Case ftrDone.ActionPaths(0).ActionResult
                Case ActionPath.ActionResults.Completed ' NOOP

                Case Else
                    Dim ErrNumber = ftrDone.ActionPaths(0).ResultEx.ErrNumber
                    Select Case ErrNumber
                        Case ERROR_FILE_NOT_FOUND, ERROR_PATH_NOT_FOUND ' File or path no longer exist
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Event_Warning, SPIBase.EventCategory.CopyError,
                                                             SPI_Msg(515), Nothing, DestRoot.PathFromRoot(True),
                                                             False, DestRoot.ComServiceName, False, 0L, 0.0, CurJobItem.RelationId, False, True, Nothing, DestRoot.RootPathId)
                        Case Else
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Error, SPIBase.EventCategory.CopyError,
                                                             SPI_Msg(515), Nothing, DestRoot.PathFromRoot(True),
                                                             False, DestRoot.ComServiceName, False, 0, 0, CurJobItem.RelationId, False, True, Nothing, DestRoot.RootPathId,
                                                             CurJobItem.CurrentNodeItem.FolderId, $"[{DestRoot.ComService.DisplayName}]{DestRoot.PathFromRoot(True, True, False, False)}", MFTEnums.AlertFilter_FilterTypes.Errors)
                    End Select
            End Select
            Return True
        Catch ex As Exception
            ' Control falls out of the catch without a Return, so the function returns False after
            ' logging.
            SPI_AssertErrAttach(ex)
            cSyncCommon.LogEvent(SPIBase.EventSeverity.ErrorNoContinue, SPIBase.EventCategory.CopySecurity,
                             SPI_Msg(516), Nothing, DestRoot.PathFromRoot(True),
                             False, DestRoot.ComServiceName, False, 0L, 0.0, CurJobItem.RelationId, False, True, Nothing, DestRoot.RootPathId,
                             CurJobItem.CurrentNodeItem.FolderId, $"[{DestRoot.ComService.DisplayName}]{DestRoot.PathFromRoot(True, True, False, False)}", MFTEnums.AlertFilter_FilterTypes.FatalErrors)
        Finally
            cSPI.SPIExit(SPIEntryId)
        End Try

    End Function

   ''' <summary>
   ''' m_TerminateNotActive is static and becomes True on the first call, so any later call exits
   ''' right after entry tracing. Teardown order matters here. The terminate flags are set first,
   ''' with TerminateProg written while the watch's queue mutex is held. The queue is then cancelled
   ''' and the locking controller is woken and disposed. Objects are disposed from the job set
   ''' outward to servers and archive rules, and a final committed event is logged.
   ''' </summary>
   Private Sub TerminateSyncProg()
      Static m_TerminateNotActive As Boolean
      Dim SPIEntryId As Integer
      Try
         SPIEntryId = cSPI.SPIEnter("SyncFiles.TerminateSyncProg", SPIBase.EnterExitTraceLevels.FrameworkFunctions)
         If m_TerminateNotActive Then Exit Sub
         m_TerminateNotActive = True
         cSPI.MELRADEX_TerminateProgram = True
         If g_LockingController IsNot Nothing AndAlso cSPI.cSPILog.LogIsActive Then
            ' When logging is active, all currently held locks are written to the log before
            ' anything is released.
            cSPI.cSPILog.InsertMsg(g_LockingController.DisplayAllLocks, True)
         End If
         If cSyncWatch IsNot Nothing Then cSyncWatch.WriteQueueCollectionLock.WaitOne()
         TerminateProg = True
         If cSyncWatch IsNot Nothing Then cSyncWatch.WriteQueueCollectionLock.ReleaseMutex()
         If cQueueMgr IsNot Nothing Then
            cQueueMgr.CancelJob(False)
         End If
         If g_LockingController IsNot Nothing Then
            g_LockingController.PendingLocksChanged.Set()
            g_LockingController.Dispose()
            g_LockingController = Nothing
         End If
         If cSyncWatch IsNot Nothing Then cSyncWatch.TerminateSyncWatch()

         ' The job set's name and relation names are copied before the job set is disposed,
         ' because SendPendingAlerts runs after it is gone. Without a job set, an empty name and
         ' an empty dictionary are passed.
         Dim jsName As String = ""
         Dim jsRelIdNames As New Dictionary(Of Integer, String)
         If JobSet IsNot Nothing Then
            jsName = JobSet.Name
            jsRelIdNames = JobSet.RelationNames
            JobSet.Completed()
            JobSet.Dispose()
            JobSet = Nothing
            cSyncCommon.ServerLogAgent = Nothing '6/22/15
         End If
         'delete or send out alert email
         If SyncRunMode <> SureSyncEnums.SyncRunModes.CreateFrom AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.RestoreFile Then
            ' assume the send worked or failed and either send a new one or delete the current
            Try
               cSyncCommon.cAlertMessage.SendPendingAlerts(True, jsName, jsRelIdNames)
            Catch ex As Exception
               SPI_AssertErrAttach(ex)
            End Try
         End If
         If cQueueMgr IsNot Nothing Then
            cQueueMgr.Dispose()
            cQueueMgr = Nothing
         End If
         If ServiceSet IsNot Nothing Then
            ' Progress is disposed inside the ServiceSet check, before the service set itself.
            If cProgress IsNot Nothing Then
               cProgress.Dispose()
               cProgress = Nothing
            End If
            ServiceSet.Dispose()
            ServiceSet = Nothing
         End If
         If ServerSet IsNot Nothing Then
            ' Each server's volumes are disposed as a VolumeSet before the server set is disposed.
            For Each nserver In ServerSet.Servers
               If nserver.Volumes IsNot Nothing Then
                  CType(nserver.Volumes, VolumeSet).Dispose()
               End If
            Next
            ServerSet.Dispose()
            ServerSet = Nothing
         End If
         ' Failures in this last stage are caught separately, so they are reported without
         ' skipping the outer exit trace.
         Try
            If cArchiveRuleSet IsNot Nothing Then
               cArchiveRuleSet.Dispose()
               cArchiveRuleSet = Nothing
            End If
            CurJobItem = Nothing
            cRuleSet = Nothing
            JobSet = Nothing
            If cSyncCommon IsNot Nothing Then
               ' Logs an empty Event_Committed entry as the last step of teardown.
               cSyncCommon.LogEvent(SPIBase.EventSeverity.Event_Committed, SPIBase.EventCategory.None, "", Nothing, "",
                                    False, "", False, 0, 0, -1, True, True, Nothing, Nothing, 0L, "", Nothing)
            End If
         Catch ex As Exception
            SPI_AssertErrAttach(ex)
         End Try
      Catch ex As Exception
         AssertDebugNotify(ex)
      Finally
         cSPI.SPIExit(SPIEntryId)
      End Try
   End Sub

    ''' <summary>
    ''' Returns True only when both volumes preserve case and the destination root does not ignore
    ''' case. For example, a case-preserving source with a non-preserving destination gives False.
    ''' </summary>
    Private Function CompareCase(SourceRoot As RootPathItem, DestRoot As RootPathItem) As Boolean
        If Not SourceRoot.Volume.CasePreserved OrElse Not DestRoot.Volume.CasePreserved Then
            Return False
        ElseIf DestRoot.IgnoreCase Then
            Return False
        End If
        Return True
    End Function

    ' In this function maybe only one parameter should be set to true for either RealFolder or IgnoreMask
    ' Determines permissions flag in remote file system action request based on if ACLs are supported bu both endpoints and if the user wants permissions copied.
    Friend Function CanCopySecurity(SourceRoot As RootPathItem, DestRoot As RootPathItem,
                                    Optional IgnoreMask As Boolean = False, Optional RealFolder As Boolean = False) As Boolean
        ' The result starts False. WriteSecurityAfter is set True on every call, and WriteSecurity
        ' is updated only when IgnoreMask is False, so an IgnoreMask call returns the decision
        ' without storing it.
        Dim fCopyPermissions As Boolean = False

        DestRoot.RootFileHist.WriteSecurityAfter = True

        ' Nothing is copied unless the destination allows permissions. An encrypted source also
        ' blocks copying, except when the destination is an archive.
        If DestRoot.Permissions AndAlso
           ((SourceRoot.RootFileHist.Attr And System.IO.FileAttributes.Encrypted) = 0 OrElse DestRoot.IsArchiveRoot) Then

            ' For an archive destination, the ArchiveSecurity rule flag decides the result, and
            ' security is written afterward only when the volume lacks persistent ACLs. A real
            ' folder additionally needs FoldersOnlySecurity.
            If DestRoot.IsArchiveRoot Then
                If Not IgnoreMask Then
                    DestRoot.RootFileHist.WriteSecurityAfter = Not DestRoot.Volume.PersistentACLs
                End If
                fCopyPermissions = (ActnRuleItem.Flags And RuleItem.RuleFlags.ArchiveSecurity) <> 0
                If RealFolder Then
                    ' A deletion backup folder should never have permissions set, but all other backup file types should!
                    ' On a file copy or move, the dest folder ACLs, if applicable, is set elsewhere as it is an actionpath and not a folderpath
                    If fCopyPermissions Then
                        fCopyPermissions = (ActnRuleItem.Flags And RuleItem.RuleFlags.FoldersOnlySecurity) <> 0
                    End If
                End If
            ElseIf SourceRoot.IsArchiveRoot Then
                ' For an archive source, the destination volume must keep persistent ACLs. Copying
                ' then happens if the Security rule flag is set and this is not a real folder, or
                ' in any case during a preview run.
                If DestRoot.Volume.PersistentACLs Then
                    ' We should try to preserve permissions for new files too (ASDSync-28)
                    fCopyPermissions = (((ActnRuleItem.Flags And RuleItem.RuleFlags.Security) <> 0 And Not RealFolder) OrElse
                         SyncRunMode = SureSyncEnums.SyncRunModes.Sync_Preview)
                End If
            ElseIf (ActnRuleItem.PermissionMask <> RuleItem.PermissionMaskEnum.RuleCopyNoSecurity) Or IgnoreMask Then
                If SourceRoot.Volume.PersistentACLs AndAlso DestRoot.Volume.PersistentACLs Then
                    If Not IgnoreMask Then DestRoot.RootFileHist.WriteSecurityAfter = True
                    fCopyPermissions = True
                End If
            End If
        End If

        If Not IgnoreMask Then
            DestRoot.RootFileHist.WriteSecurity = fCopyPermissions
        End If

        Return fCopyPermissions
    End Function

End Module

End Namespace
