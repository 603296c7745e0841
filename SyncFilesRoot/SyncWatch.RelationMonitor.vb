' Sets up NTFS change-journal monitoring for a relation's root paths, and recovers journal work
' that was left queued by turning it into rescans. It also wakes the worker when a queued journal
' item comes due, retries failed monitors when their alarm time passes, and starts a temp-file
' trim on one stale root path at most daily. StartMonitoringRelation builds one RequestMonitor per
' monitored root, converts the relation's rules into MonitorRule entries, and sends the request
' through JrnlMonRequest; a failure marks that root invalid. SaveQueuedJrnlItems drains
' cQueueMgr's journal work, logging and rescanning items that did not come from queued scans and
' releasing each item after handling it. NewJournalItemAdded and CheckForPathsToRecover use the
' m_TimeForNextJrnlWork and m_AlarmTimes timing state shared with the rest of the class.
Imports SPIFileIOShared.SPIFileRequest2
Imports System.Runtime.InteropServices
Imports SPIStdEnumLib
Imports SPIStdBaseLib
Imports SPIFileIOShared
Imports SyncCommonLib
Imports SyncObjSecurityLib
Imports QuaroTo
Imports SPILicenseLib
Imports SyncLicenseLib
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.OleDb
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms.Design
Imports SyncSQLDBLib
Imports SyncQMgrLib
Imports System.Data.SqlClient
Imports System.Enum
Imports System.Security.Principal
Imports SPIComConfigLib
Imports System.Data.Entity
Imports SPIComServiceSetLib
Imports WelreRix

Namespace SyncFilesRoot
Partial Friend Class SyncWatch
   '
   '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
   Private Sub StartMonitoringRelation(ByVal RelationIndex As Integer)
      ' Set before the Try so the Finally block has a defined value to pass to SPIExit even if
      ' SPIEnter throws.
      Dim EnterId As Integer = 0
      Try
         EnterId = cSPI.SPIEnter("SyncWatch.StartMonitoringRelation")
         Dim cItem As JobItem = JobSet(RelationIndex, False)
         ' Relations that do not use the change journal get no request; the Return still runs the
         ' Finally block, so SPIExit stays paired with SPIEnter.
         If cItem.UseChangeJournal = False Then Return

         For Each cPath As RootPathItem In cItem.Roots.RootPathDictionary.Values
            ' AndAlso short-circuits, so PrepChangeJournal is called for this relation only on
            ' roots that are valid and marked for monitoring.
            If cPath.IsValid AndAlso cPath.MonitorDir AndAlso _
                 cPath.Volume.PrepChangeJournal(RelationIndex) Then
               Dim JrnlRequest As New SPIFileIOShared.RequestMonitor
               With JrnlRequest
                  .RequestId = Guid.NewGuid
                  .Flags = 0  'setting default 
                  'Checking locking
                  If g_LockingController IsNot Nothing Then
                     ' With a locking controller, lock messages are requested and
                     ' UseLockController is added only when the schedule flags include
                     ' LockDisabled; without a controller, UseLockController is always set.
                     .Flags = .Flags Or RequestMonitor.RequestFlags.ReturnLockMsgs
                     If (JobSet.SchedFlags And ScheduleFlags.LockDisabled) <> 0 Then .Flags = .Flags Or RequestMonitor.RequestFlags.UseLockController
                  Else
                     .Flags = .Flags Or RequestMonitor.RequestFlags.UseLockController
                  End If
                  ' Every sync object type except the file transfer service gets SeparateAdmin.
                  If SyncObjType <> SPIEnums.SyncObjectTypes.FileTransferSvc Then .Flags = .Flags Or RequestMonitor.RequestFlags.SeparateAdmin

                  .JobDisplayId = ServiceSet.JobDisplayId
                  .JobId = ServiceSet.JobId
                  .RelationId = JobSet(RelationIndex, False).RelationId
                  .RequestType = RequestMonitor.RequestTypes.StartMonitoring
                  .RootIndex = cPath.RootIndex
                  .RootPath = cPath.Path
                  ' Left empty here because the rule array is assigned only after all of the
                  ' relation's rules are converted below.
                  .Rules = Nothing

                  'NTFS change journal
                  .StartJournalId = cPath.Volume.JournalId
                  ' The start position is the volume's per-relation value, read through its
                  ' default indexer with RelationIndex.
                  .StartUSN = cPath.Volume(RelationIndex)
                  .StopUSN = 0
               End With
               ' handle the rules
               'Set up a set of rules for SPIFileIO2.

               Dim Rules As New List(Of MonitorRule)
               For Each Rule As RuleItem In cItem.Rules.RulesList
                  With Rule
                     ' Drops only the catch-all no-sync rule: NoSync method, a single dir mask of
                     ' "\" and a single file mask of "*" or "*.*". For example, a NoSync rule on
                     ' "\" with mask "*.*" is skipped, while the same rule with mask "*.TMP" is
                     ' converted.
                     If .Method <> SureSyncEnums.RuleMethods.NoSync OrElse .FileMasks.SubDirCount <> 1 OrElse _
                              .FileMasks.AllDirMasks <> "\" OrElse .FileMasks.FileMaskCount <> 1 OrElse _
                              (.FileMasks(1) <> "*" AndAlso .FileMasks(1) <> "*.*") Then 'Eliminate catchall no sync rules ..*.*
                        Dim r As New SPIFileIOShared.MonitorRule
                        r.ExcludeAttr = .ExcludeAttr
                        r.IncludeAttr = .IncludeAttr
                        If .DoSubs Then r.Flags = r.Flags Or SPIFileIOShared.MonitorRule.MonitorRule_Flags.DoSubs
                        If .PermissionMask <> CurrentUserSecurity.SecurityAttrib.Nothing Then
                           r.Flags = r.Flags Or SPIFileIOShared.MonitorRule.MonitorRule_Flags.UsePermissionMask
                        End If
                        ' One rule that reports permission changes is enough to make the whole
                        ' request include ACL changes.
                        If r.ReturnPermissionChanges Then JrnlRequest.Flags = JrnlRequest.Flags Or RequestMonitor.RequestFlags.IncludeAclChanges

                        r.RuleNumber = Rule.RuleNumber

                        If .Method = SureSyncEnums.RuleMethods.NoSync Then

                           r.Flags = r.Flags Or MonitorRule.MonitorRule_Flags.NoSyncRule
                        End If
                        ' Replicate-on-demand rules flag both the rule and the request, so that
                        ' all local directories are returned.
                        If (.Flags And SureSyncEnums.FolderRuleFlags.AllDirLocal) <> 0 Then 'If Rule is REpl on demand set flag on JrnlRequest as well
                           r.Flags = r.Flags Or MonitorRule.MonitorRule_Flags.DoOnDemandSource
                           JrnlRequest.Flags = JrnlRequest.Flags Or RequestMonitor.RequestFlags.ReturnAllLocalDirs
                        End If
                        Dim FileMasks As New List(Of MonitorRule.TFileMask)
                        ' File masks are 1-based and uppercased.
                        For InxMask As Integer = 1 To .FileMasks.FileMaskCount
                           Dim Pat As New MonitorRule.TFileMask
                           Pat.Mask = .FileMasks.FileMaskUppercase(InxMask)
                           ' A leading "-" marks an exclusion mask and is stripped, so "-*.TMP"
                           ' becomes Mask "*.TMP" with Exclude True.
                           If Pat.Mask.StartsWith("-") Then
                              Pat.Exclude = True
                              Pat.Mask = Pat.Mask.Substring(1)
                           End If
                           FileMasks.Add(Pat)
                        Next
                        r.FileMasks = FileMasks.ToArray
                        Dim Subfolders As New List(Of MonitorRule.TSubfolder)
                        For InxDir As Integer = 1 To .FileMasks.SubDirCount
                           Dim newSubFolderRule As New MonitorRule.TSubfolder
                           ' Subfolder paths are uppercased with the invariant culture and passed
                           ' through SPI_RemoveLikeCharacters before use as masks.
                           newSubFolderRule.SubfolderMask = cSPI.SPI_RemoveLikeCharacters(.FileMasks.DirMask(InxDir).DirPath.ToUpperInvariant)
                           newSubFolderRule.Exclude = .FileMasks.DirMask(InxDir).Exclude
                           Subfolders.Add(newSubFolderRule)
                        Next
                        r.Subfolders = Subfolders.ToArray
                        Rules.Add(r)
                     End If
                  End With
               Next
               ' Set the rules just before we fire off the request
               JrnlRequest.Rules = Rules.ToArray

               ' Do the rest of the work, asyncronously
               Try
                  ' Exception data returned by the agent is rethrown as an SPIException, so it
                  ' lands in the first Catch along with thrown SPI errors.
                  Dim JrnlEventData = JrnlMonRequest(cPath.ComService, JrnlRequest)
                  If JrnlEventData IsNot Nothing AndAlso JrnlEventData.ExData IsNot Nothing Then Throw JrnlEventData.ExData.CreateSPIException(cSPI)
               Catch ex As SPIException
                  ' Both Catch branches log against this root path and invalidate it, then the
                  ' loop goes on to the next root.
                  ex.AddMessage(SPI_Msg(StatusMsg.MOAdminComStart))
                  'Propogate issue to rootpath NTFS watch agent isn't running
                  cSyncCommon.LogEvent(ex, cPath.ComServiceName, "", False, 0, 0, cItem.RelationId, , cPath.RootPathId, 0, cPath(False), MFTEnums.AlertFilter_FilterTypes.Path)
                  cItem.InvalidatePath(cPath, True)
               Catch exr As Exception
                  SPI_AssertErrAttach(exr)
                  cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.AgentCommunication, SPI_Msg(StatusMsg.MOAdminComStart), , "", False, cPath.ComServiceName, False, , , cItem.RelationId, , True, , cPath.RootPathId, , cPath(False), MFTEnums.AlertFilter_FilterTypes.Path)
                  cItem.InvalidatePath(cPath, True)
               End Try
               ' This runs after every attempt, whether it succeeded or failed: the root's com
               ' service is told it needs a full lock list and the controller's event is
               ' signalled.
               If g_LockingController IsNot Nothing Then
                  cPath.ComService.NeedFullLockList = True
                  g_LockingController.PendingLocksChanged.Set()
               End If
            End If
         Next
      Catch ex As Exception
         ' Any other error stops the remaining roots; it is reported here and not rethrown.
         AssertDebugNotify(ex)
      Finally
         cSPI.SPIExit(EnterId)
      End Try
   End Sub
   Private Sub SaveQueuedJrnlItems()
      Dim EnterId As Integer = 0
      Try
         EnterId = cSPI.SPIEnter("SyncWatch.SaveQueuedJrnlItems")
         Dim NextWorkItem As DateTime
         Dim JrnlWork As SPIFileIOShared.FileTaskRequest
         Do
            ' The loop keeps pulling items until GetJrnlWork returns Nothing.
            JrnlWork = cQueueMgr.GetJrnlWork(NextWorkItem, True)
            If JrnlWork Is Nothing Then Exit Do
            ' Items that came from a queued scan are only released, with no logging and no new
            ' scan.
            If JrnlWork.FromQueuedScan = False Then
               For Each ap As SPIFileIOShared.ActionPath In JrnlWork.ActionPaths
                  ' A log entry is written for each failed path and for each source path, whatever
                  ' its result.
                  If ap.ActionResult = SPIFileIOShared.ActionPath.ActionResults.Failed OrElse ap.IsSourcePath Then
                     Dim severity As EventSeverity = EventSeverity.Alert
                     Dim Msg As String
                     ' Copy, Add and ReplOnDemand actions are logged as Error; all other actions
                     ' keep Alert.
                     Select Case JrnlWork.FileAction
                        Case FileTaskRequest.ActionRequests.Copy, FileTaskRequest.ActionRequests.Add, FileTaskRequest.ActionRequests.ReplOnDemand
                           severity = EventSeverity.Error
                     End Select
                     Msg = String.Format(SPI_Msg(StatusMsg.ISYSRecoverJournalWork), JrnlWork.FileAction)
                     If ap.ResultEx IsNot Nothing Then Msg &= SPIException.SPI_ExceptionMessage(ap.ResultEx)
                     Dim curRootItem As RootPathItem = RootPathItem.s_RootPathFromRootIndex(ap.RootIndex)
                     cSPI.SPI_ErrClear()
                     cSyncCommon.LogEvent(severity, EventCategory.ChangeDetection, Msg, , JrnlWork.FullPath(ap.IdxPath, False),, AgentDisplayName(ap.ComServerName, ap.ComServiceAccessName), False, , , JobSet(JrnlWork.IdxRel, False).RelationId, , True, , curRootItem.RootPathId, , "[" & ap.ComServerName & "]" & JrnlWork.FullPath(ap.IdxPath, False))
                  End If
               Next
               'create a scan job to reprocess volume
               ScanManager.CreateScanFromFileTaskRequest(JrnlWork, SureSyncEnums.ScanReasons.AdminChangeJournal)
            End If
            ' Each item pulled is released here, including items that came from queued scans.
            cQueueMgr.ReleaseJrnlWorkItem(JrnlWork)
         Loop
      Catch ex As Exception
         SPI_AssertErrAttach(ex)
         ' Unlike StartMonitoringRelation, this method rethrows after attaching the error, so
         ' callers see the failure.
         Throw
      Finally
         cSPI.SPIExit(EnterId)
      End Try
   End Sub

   '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
   ' Call this whenever a job in ajob queue is ready
   Friend Sub NewJournalItemAdded(ByVal WhenToProcess As DateTime)
      ' Keeps m_TimeForNextJrnlWork at the earliest pending time, and accepts any time before
      ' DBDateSafeMax while it is DBDateZero. Example: stored 10:05 and new 10:02 sets 10:02, and
      ' the worker is signalled at once if 10:02 has already passed. A new 10:07 changes nothing.
      If WhenToProcess < m_TimeForNextJrnlWork OrElse (m_TimeForNextJrnlWork = cSPI.DBDateZero AndAlso WhenToProcess < cSPI.DBDateSafeMax) Then
         m_TimeForNextJrnlWork = WhenToProcess
         If m_TimeForNextJrnlWork <= Date.UtcNow Then SignalWorkIsReady()
      End If
   End Sub

   Friend Function CheckForPathsToRecover() As Boolean
      Dim FoundWork As Boolean = False
      ' Retries run only once the monitor-retry alarm has passed; otherwise the function returns
      ' False.
      If m_AlarmTimes(EnumTimerAlarms.AlarmMonitorRetry) <= Date.UtcNow Then
         FoundWork = RetryFailedMonitors()
      End If
      Return FoundWork
   End Function

   Private Sub TrimTempFiles()
      ' A Static local, so the next due time persists between calls on this instance.
      Static NextCheck As DateTime = cSPI.DBDateZero
      If Date.UtcNow >= NextCheck Then
         NextCheck = Date.UtcNow.AddDays(1)
         Dim EnterId As Integer = 0
         Try
            EnterId = cSPI.SPIEnter("SyncWatch." & Reflection.MethodBase.GetCurrentMethod.Name)
            Using DBContext = cSyncDBAccess.CreateDBContext
               'Trim rootpaths which havent responded with a pathlisting for more than 8 days
               'Get the only one to trim
               Dim TrimDate As DateTime = Date.UtcNow.AddDays(-8)
               ' Selects roots whose DateChecked is more than eight days old; each run trims only
               ' the first one returned.
               Dim rootPaths = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(
                    Function()
                       Return (From p In DBContext.RootPaths
                               Where p.DateChecked < TrimDate).ToList
                    End Function, "RootsToTrim")
               ' Exit Sub still disposes the context and runs SPIExit through the Using and
               ' Finally blocks.
               If rootPaths.Count = 0 Then Exit Sub
               If rootPaths.Count > 1 Then NextCheck = Date.UtcNow.AddHours(1) 'Check more often
               Dim trimRoot = rootPaths(0)
               ' Maps the database row back to the in-memory root through its relation id and root
               ' path id; a missing entry throws and is caught below.
               Dim cRootItem As RootPathItem = JobSet(JobSet.RelIndexFromRelationId(trimRoot.RelationId), False).Roots.RootPathDictionary(trimRoot.RootPathId)
               Dim cComItem As ComServiceItem = cRootItem.AgentServer.ComService
               ' Start the trim task
               Dim rFileTaskRequest As New SPIFileIOShared.FileTaskRequest(1)
               rFileTaskRequest.FileAction = FileTaskRequest.ActionRequests.TrimTempFiles
               rFileTaskRequest.Subfolder = "\"
               rFileTaskRequest.PrimaryFileName = "*"
               rFileTaskRequest.RequestId = Guid.NewGuid
               rFileTaskRequest.ComServiceAccessName = cComItem.AccessName
               rFileTaskRequest.ComServerName = cComItem.ComServerName
               With rFileTaskRequest.ActionPaths(0)
                  ' Set eight days ahead and later saved as DateChecked. By this method's own
                  ' query, the root becomes eligible again only once that date is itself more than
                  ' eight days old.
                  .FileRecoveryLastWriteTime = Date.UtcNow.AddDays(8).ToFileTimeUtc
                  .ActionResult = ActionPath.ActionResults.Failed
                  .ComServiceAccessName = cComItem.AccessName
                  .ComServerName = cComItem.ComServerName
                  .IsFTP = cRootItem.IsFtp
                  If cRootItem.UseChangeJournal Then .Flags = .Flags Or ActionPath.ActionPathFlags.UseChangeJournal
                  If (cRootItem.Flags And FolderItem.FolderFlags.GetAllHashesOnScan) Then .Flags = .Flags Or ActionPath.ActionPathFlags.GetAllHashesOnScan
                  .FtpProperties = cRootItem.FTPInfo
                  .FileName = cRootItem.PathWithSubstitutions
                  .SuperOpenParams = Nothing
                  .RequiredPrivileges = cRootItem.Server.PrivilegesNeeded
                  .ServerName = cRootItem.Server.ServerName
                  .AgentReg1 = cRootItem.AgentServer.AgentReg1S
                  .AgentReg2 = cRootItem.AgentServer.AgentReg2S
                  .PathUserId = cRootItem.PathUserId
                  .PathPassword = cRootItem.PathPassword
               End With
               ' Asynchronous, so DateChecked is saved without waiting for the trim result.
               cComItem.FileIOFileTaskRequest(rFileTaskRequest) 'Async
               trimRoot.DateChecked = Date.FromFileTimeUtc(rFileTaskRequest.ActionPaths(0).FileRecoveryLastWriteTime)
               cSyncDBAccess.SaveChanges(DBContext)
            End Using
         Catch ex As Exception
            ' Errors are reported but not rethrown; NextCheck has already moved forward.
            SPI_AssertNotify(ex)
         Finally
            cSPI.SPIExit(EnterId)
         End Try
      End If
   End Sub

End Class
End Namespace
