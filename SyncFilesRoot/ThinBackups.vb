' Deletes backup copies older than each backup root's retention period for one relation, and
' removes backup folders that come back empty. The constructor picks the roots that have a backup
' path and a positive retention, then starts a long-running worker. The worker sleeps on
' m_WorkerWait until the earliest due time, the capped wait, or a WakeBackupThread signal.
' ComputeNextBackupThinDate loads due folders from the FileActions table into an ordered queue.
' PerformThinning works through that queue, lists each folder's backup copy with
' StartFolderEnumeration and GetNextFolderEntry, and sends delete file tasks through the root's
' ComService. While a folder is processed, its id sits in the shared g_NodeIdsForBackupThin set
' under SyncLock, and Dispose stops the worker through m_StopWorker and the event.
Imports System.Threading
Imports System.Threading.Tasks
Imports SPIStdEnumLib
Imports SPIStdEnumLib.MFTEnums
Imports SPIStdBaseLib
Imports SPIStdBaseLib.SPIBase
Imports SPIFileIOShared
Imports SyncSQLDBLib

Namespace SyncFilesRoot
Friend Class ThinBackups
    Implements IDisposable
    ''' <summary>
    ''' The constructor appends the relation id, e.g. "ThinBackups[42]", so every SPIEnter trace
    ''' name and log entry from this instance identifies its relation.
    ''' </summary>
    Dim ModuleName As String = "ThinBackups"

    ''' <summary>
    ''' Source of the roots; only those passing the constructor's filter are kept in m_BackupRoots.
    ''' </summary>
    Dim m_RootPathSet As RootPathSet
    ''' <summary>
    ''' Roots with a non-empty BackupRootPath and BackupRetention above zero. Every thinning pass
    ''' visits all of them for each queued folder.
    ''' </summary>
    Dim m_BackupRoots As List(Of RootPathItem)
    ''' <summary>
    ''' Set by Dispose; the worker and PerformThinning check it between steps so a stop takes effect
    ''' at the next check rather than mid-request.
    ''' </summary>
    Dim m_StopWorker As Boolean
    Dim m_WorkerTask As Task
    ''' <summary>
    ''' Created signalled, so the worker's first WaitOne returns at once and the first pass runs
    ''' straight after construction. WakeBackupThread and Dispose set it; the worker resets it after
    ''' each wake.
    ''' </summary>
    Dim m_WorkerWait As New ManualResetEvent(True)
    ''' <summary>
    ''' DBDateSafeMax acts as "nothing scheduled". Otherwise it holds the UTC time the worker next
    ''' needs to run PerformThinning.
    ''' </summary>
    Dim m_NextThinRootTime As Date = DBDateSafeMax
    ''' <summary>
    ''' Forces ComputeNextBackupThinDate to rebuild the queue on the next wake even when queued
    ''' requests remain.
    ''' </summary>
    Dim m_NeedNewBackupQuery As Boolean
    ''' <summary>
    ''' Due folders in ascending WhenToThin order, as loaded by ComputeNextBackupThinDate.
    ''' PerformThinning relies on that order to stop at the first entry that is not yet due.
    ''' </summary>
    Dim m_FoldersNeedingThinning As LinkedList(Of BackupThinRequest) = New LinkedList(Of BackupThinRequest)
    Public Property NodeIdsProcessed As New List(Of Integer)
    Dim m_RelItem As JobItem

    ''' <summary>
    ''' Current search state returned by the ComService. Its FileIOGuid is non-empty while a search
    ''' is open, and StartFolderEnumeration, GetNextFolderEntry and CloseFindHandle all share it, so
    ''' only one folder can be enumerated at a time.
    ''' </summary>
    Dim m_SPIFindData As SPIFindData
    ''' <summary>
    ''' Entries from the latest batch not yet handed out by GetNextFolderEntry.
    ''' </summary>
    Dim m_FindDataMembers As Queue(Of SPIFindDataMember)

    ''' <summary>
    ''' Runs on the caller's thread; the thinning work itself runs on the worker task it starts.
    ''' </summary>
    Public Sub New(ByVal RootPathSet As RootPathSet, ByVal RelItem As JobItem)

        m_RootPathSet = RootPathSet
        m_RelItem = RelItem
        ModuleName &= String.Format("[{0}]", m_RelItem.RelationId)

        Dim EnterId As Integer
        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".New", 1)

            ' Null items, roots without a backup path and roots with zero or negative retention
            ' are left out, so retention is always at least one day in every later calculation.
            m_BackupRoots = (From r In m_RootPathSet.RootPathDictionary.Values
                            Where Not r Is Nothing AndAlso Len(r.BackupRootPath) > 0 AndAlso r.BackupRetention > 0
                            Select r).ToList
            ' With no qualifying roots no worker is started and m_WorkerTask stays Nothing, which
            ' Dispose allows for.
            If m_BackupRoots.Count = 0 Then
                Return
            Else
                Dim test As RootPathItem = m_BackupRoots(0)
                Dim RootNode As NodeItem = test.RelItem.RootNode

            End If


            ' LongRunning gives the loop a dedicated thread, since it blocks on WaitOne and
            ' Thread.Sleep for long periods.
            m_WorkerTask = Task.Factory.StartNew(Sub()
                                                     ThinBackupsWorker()
                                                 End Sub, TaskCreationOptions.LongRunning)

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the next wake treat thinning as due now and reload the queue from the database;
    ''' setting the event ends the worker's current wait immediately.
    ''' </summary>
    Public Sub WakeBackupThread()
        m_NextThinRootTime = Date.UtcNow
        m_NeedNewBackupQuery = True
        m_WorkerWait.Set()
    End Sub
    ''' <summary>
    ''' Single loop that owns the queue and m_NextThinRootTime scheduling; any exception escaping it
    ''' ends thinning for the life of this object after logging.
    ''' </summary>
    Private Sub ThinBackupsWorker()
        Dim EnterId As Integer

        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".ThinBackupsWorker", 1)

            Do While Not m_StopWorker AndAlso Not cSPI.MELRADEX_TerminateProgram
                'Don't really need to use a semaphore here.
                'Just Wait for a reset so we do this on a separate thread.

                Dim WaitTimeout As TimeSpan = TimeSpan.FromDays(1)
                ' DBDateSafeMax means nothing is scheduled. A due time already passed gives a 1
                ' second wait. Up to an hour away gives the exact remainder, e.g. 40 minutes.
                ' Anything later gives a one hour wait before checking again. With nothing
                ' scheduled the wait is one day, unless WakeBackupThread signals sooner.
                If m_NextThinRootTime < DBDateSafeMax Then
                    WaitTimeout = m_NextThinRootTime - Date.UtcNow
                    If WaitTimeout.TotalHours <= 0 Then WaitTimeout = TimeSpan.FromSeconds(1)
                    If WaitTimeout.TotalHours > 1 Then WaitTimeout = TimeSpan.FromHours(1)
                End If
                ' The result is ignored: a timeout and a signal lead to the same checks below.
                m_WorkerWait.WaitOne(WaitTimeout)
                If m_StopWorker OrElse cSPI.MELRADEX_TerminateProgram Then Exit Do
                ' The event is not reset on this path, so while JobSet is uninitialised WaitOne
                ' returns at once and the loop polls roughly once a second.
                If Not JobSet.Initialized Then
                    Thread.Sleep(1000)
                    Continue Do
                End If
                ' Reset only after the stop and initialisation checks, so a signal that arrives
                ' during the pass below will wake the next wait early.
                m_WorkerWait.Reset()

                ' A single invalid root or backup path pauses thinning for every root: the queue
                ' is dropped and nothing is scheduled, so work resumes only after every root
                ' reports valid again and the worker is woken or its day-long wait ends.
                If (From r In m_BackupRoots
                    Where (Not r.IsValid OrElse Not r.BackupPathIsValid)
                    Select True).FirstOrDefault Then
                    'Root offline. can't perform thinning until we come back up
                    m_FoldersNeedingThinning.Clear()
                    m_NextThinRootTime = DBDateSafeMax
                    Continue Do
                End If

                ' The queue is refilled only when it has been drained or a reload was requested,
                ' so a batch of up to 1000 requests is worked through before the database is asked
                ' again.
                If m_FoldersNeedingThinning.Count = 0 OrElse m_NeedNewBackupQuery Then ComputeNextBackupThinDate()
                ' ComputeNextBackupThinDate can leave the earliest time in the future, e.g. three
                ' hours away; the loop then waits up to an hour and checks again.
                If m_NextThinRootTime <= Date.UtcNow Then PerformThinning()
            Loop
        Catch ex As Exception
            ' Reached only by exceptions not handled inside the called methods; the loop is not
            ' re-entered afterwards.
            cSPI.SPI_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            cSyncCommon.LogEvent(SPIBase.EventSeverity.Errors,
                                 SPIBase.EventCategory.EventCategory_CompVersUpdateError,
                                 "Error while trying to thin files in the backup root folder. Backup thinning terminated. ",
                                 Nothing, "", False, "", False, 0, 0,
                                 m_RelItem.RelationId, False, True, Nothing, Nothing, 0, "",
                                 AlertFilter_FilterTypes.Thinning)
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Works through the queue from its head. For each due folder it visits every backup root,
    ''' deletes expired copies, and records the folder's next due time; any early exit leaves the
    ''' current request queued for a later pass.
    ''' </summary>
    Private Sub PerformThinning()

        Dim EnterId As Integer
        ' Folder id currently added to g_NodeIdsForBackupThin, or 0 when none; the Finally block
        ' removes a non-zero id so every Exit Sub and exception path releases it.
        Dim NodeIdBackupThinLocked As Long = 0
        Dim MaxSemaphoreWait As Integer = 16
        Dim semaphoreBackupThin As New Semaphore(MaxSemaphoreWait, MaxSemaphoreWait)
        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".PerformThinning", 1)

            ' First pass only checks that each backup root path exists, creating it where
            ' possible, before any folder is thinned.
            For Each BackupRoot In m_BackupRoots
                If m_StopWorker OrElse cSPI.MELRADEX_TerminateProgram Then Exit Sub
                If BackupRoot.IsValid = False Then
                    'Nothing more we can do here
                    m_FoldersNeedingThinning.Clear()
                    m_NextThinRootTime = DBDateSafeMax
                    Exit Sub
                End If
                ' A missing backup path is marked invalid. A CreateFolder request is sent only
                ' when the volume's drive path exists, so a disconnected volume is not recreated
                ' as a local folder.
                If Not BackupRoot.DirExists(BackupRoot.BackupRootPath) Then
                    BackupRoot.BackupPathIsValid = False
                    If BackupRoot.DirExists(BackupRoot.Volume.DrivePath) Then
                        Dim FTR = New FileTaskRequest(1) With
                               {.RequestId = Guid.NewGuid(),
                                .FileAction = FileTaskRequest.ActionRequests.CreateFolder,
                                 .ComServiceAccessName = BackupRoot.ComService.AccessName,
                                 .ComServerName = BackupRoot.ComService.ComServerName,
                                 .Subfolder = "",
                                 .IsFolder = True
                              }
                        With FTR.ActionPaths(0)
                            .ActionResult = ActionPath.ActionResults.NotSet
                            .ComServiceAccessName = BackupRoot.ComService.AccessName
                            .ComServerName = BackupRoot.ComService.ComServerName
                            .IsFTP = False
                            .FtpProperties = Nothing
                            .FileName = BackupRoot.BackupRootPath
                            .SuperOpenParams = Nothing
                            .RequiredPrivileges = BackupRoot.Server.PrivilegesNeeded
                            .ServerName = BackupRoot.Server.ServerName
                            .AgentReg1 = BackupRoot.AgentServer.AgentReg1S
                            .AgentReg2 = BackupRoot.AgentServer.AgentReg2S
                            .PathUserId = BackupRoot.BackupPathReg1
                            .PathPassword = BackupRoot.BackupPathReg2
                        End With
                        ' The returned request replaces FTR; the path counts as valid again only
                        ' when the action result is Ok and no exception came back.
                        FTR = BackupRoot.ComService.FileIOFileTaskRequest(FTR, True, Integer.MaxValue)
                        If FTR.ActionPaths(0).ActionResult = ActionPath.ActionResults.Ok AndAlso FTR.ex Is Nothing Then
                            BackupRoot.BackupPathIsValid = True
                        End If
                    End If

                    ' One missing root stops thinning for all roots: the queue is cleared and
                    ' nothing is scheduled until the worker is woken again.
                    If BackupRoot.BackupPathIsValid = False Then
                        cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Errors,
                                                   SPIBase.EventCategory.RootFolderPathNotFound,
                                                   "Backup root folder was not found and could not be created. No backup copies can be thinned from any root path. ",
                                                   Nothing, BackupRoot.BackupRootPath, False, BackupRoot.ComServiceName, False, 0, 0,
                                                   m_RelItem.RelationId, False, True, Nothing, BackupRoot.RootPathId, 0, "",
                                                   AlertFilter_FilterTypes.Thinning)
                        m_FoldersNeedingThinning.Clear()
                        m_NextThinRootTime = DBDateSafeMax
                        Exit Sub
                    End If
                End If
            Next
            ' Each iteration either finishes the head request, drops it as unknown, or exits, so
            ' the loop never revisits an entry in the same pass.
            Do While m_FoldersNeedingThinning.Count > 0
                If m_StopWorker OrElse cSPI.MELRADEX_TerminateProgram Then Exit Do
                Dim ThinItem As LinkedListNode(Of BackupThinRequest) = m_FoldersNeedingThinning.First
                Dim ThinRequest As BackupThinRequest = ThinItem.Value
                ' Because the queue is sorted by due time, the first entry still in the future
                ' means none of the rest are due; its time becomes the next wake time.
                If ThinRequest.WhenToThin > Date.UtcNow Then
                    m_NextThinRootTime = ThinRequest.WhenToThin
                    Exit Do
                End If

                ' The folder id is published in the shared set before any file is touched and
                ' stays there until this folder's pass is done or abandoned.
                NodeIdBackupThinLocked = ThinRequest.FolderId
                SyncLock (g_NodeIdsForBackupThin)
                    g_NodeIdsForBackupThin.Add(NodeIdBackupThinLocked)
                End SyncLock
                Dim ScannedNode As NodeItem = m_RelItem.FindOrCreateNodeFromFolderId(ThinRequest.FolderId, Nothing)
                ' Folder ids that no longer resolve to a node are logged when logging is active
                ' and dropped from the queue, so they are not retried in this batch.
                If ScannedNode Is Nothing Then
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Failed to find RelationId={m_RelItem.RelationId:n0}, FolderId={ThinRequest.FolderId:n0}", True, True)
                    SyncLock (g_NodeIdsForBackupThin)
                        g_NodeIdsForBackupThin.Remove(NodeIdBackupThinLocked)
                    End SyncLock
                    m_FoldersNeedingThinning.RemoveFirst()
                Else

                    cProgress.BackupRootScanMessage = "Thinning backup folder " & ScannedNode.FullSubFolder

                    ' Earliest time any kept file in this folder becomes expired across all roots;
                    ' it stays DBDateSafeMax when no file was kept.
                    Dim WhenToComputeNextBackupThin As DateTime = DBDateSafeMax
                    For Each BackupRoot In m_BackupRoots
                        ' Returning here keeps the request at the head of the queue; the Finally
                        ' block still releases the folder id.
                        If m_StopWorker OrElse cSPI.MELRADEX_TerminateProgram OrElse Not BackupRoot.IsValid OrElse Not BackupRoot.BackupPathIsValid Then
                            Exit Sub
                        End If
                        ' Cleared as soon as the listing returns any entry, so the folder removal
                        ' below is attempted only when the listing of an existing folder came back
                        ' empty.
                        Dim DeleteAllFiles As Boolean = True
                        ' The node's sub folder is appended to the backup root, e.g. "E:\Backups"
                        ' and "\Docs\" give "E:\Backups\Docs\". Roots without that folder are
                        ' skipped and contribute no next due time.
                        Dim BackupTargetPath As String = BackupRoot.BackupRootPath & ScannedNode.FullSubFolder
                        If BackupRoot.DirExists(BackupTargetPath) Then
                            ' Cutoff for expiry: with a retention of 30 days, a copy created 31
                            ' days ago falls before it and is deleted, while one created 10 days
                            ' ago is kept.
                            Dim ThinDelta1 = Date.UtcNow.AddDays(-BackupRoot.BackupRetention)
                            Dim LastWriteTime As DateTime
                            Dim FilesToDelete As New List(Of SPIFIndDataMember)

                            StartFolderEnumeration(BackupTargetPath, BackupRoot)
                            ' A failed listing marks the backup path invalid, and the whole pass
                            ' is abandoned with the request still queued.
                            If Not BackupRoot.BackupPathIsValid Then Exit Sub
                            Do
                                ' Nothing means the listing is exhausted or failed;
                                ' GetNextFolderEntry has already logged a failure.
                                Dim FileEntry As SPIFIndDataMember = GetNextFolderEntry(BackupTargetPath, BackupRoot)
                                If FileEntry Is Nothing Then Exit Do
                                If m_StopWorker OrElse cSPI.MELRADEX_TerminateProgram OrElse Not BackupRoot.IsValid OrElse Not BackupRoot.BackupPathIsValid Then
                                    Exit Sub
                                End If
                                DeleteAllFiles = False
                                With FileEntry
                                    If cSPI.cSPILog.LogIsActive Then
                                        cSPI.cSPILog.InsertMsg("Processing: " & .ToString, True, True)
                                    End If
                                    ' Entries with the Directory attribute are not thinned or
                                    ' counted; only files are compared with the cutoff.
                                    If (.dwFileAttributes And WinAPIs.FileAttributes.Directory) = 0 Then
                                        'Skip Folders
                                        cProgress.IncrementScanned(False)
                                        ' Expiry is measured from the entry's Created time.
                                        LastWriteTime = .Created
                                        If LastWriteTime < ThinDelta1 Then
                                            FilesToDelete.Add(FileEntry)
                                        Else
                                            ' Kept copy: it expires one retention period after
                                            ' creation, e.g. created 10 days ago with 30 days
                                            ' retention means due in 20 days. The smallest such
                                            ' time across all roots wins.
                                            Dim ThinNext = LastWriteTime.AddDays(BackupRoot.BackupRetention)
                                            If ThinNext < WhenToComputeNextBackupThin Then
                                                WhenToComputeNextBackupThin = ThinNext
                                            End If
                                        End If
                                    End If
                                End With
                            Loop

                            ' One request object is built per root and folder, then reused for
                            ' each expired file with per-file fields replaced.
                            If FilesToDelete.Count > 0 Then
                                Dim ftr As New FileTaskRequest(1) With {
                                    .RequestId = Guid.NewGuid(),
                                    .AgentReg1 = BackupRoot.AgentServer.AgentReg1S,
                                    .AgentReg2 = BackupRoot.AgentServer.AgentReg2S,
                                    .ComServerName = BackupRoot.ComService.ComServerName,
                                    .ComServiceAccessName = BackupRoot.ComService.AccessName,
                                    .FileAction = FileTaskRequest.ActionRequests.DeleteFile,
                                    .Flags = FileTaskRequest.RequestFlags.SuperOpenRequest,
                                    .IdxRel = BackupRoot.RelItem.RelIndex,
                                    .FromQueuedScan = False,
                                    .NodeItemId = "",
                                    .PrimaryFileName = "",
                                    .Subfolder = ScannedNode.FullSubFolder
                                    }
                                With ftr.ActionPaths(0)
                                    .ActionResult = ActionPath.ActionResults.NotSet
                                    .AgentReg1 = BackupRoot.AgentServer.AgentReg1S
                                    .AgentReg2 = BackupRoot.AgentServer.AgentReg2S
                                    .ComServerName = BackupRoot.ComServiceName
                                    .ComServiceAccessName = BackupRoot.ComService.AccessName
                                    .FileName = ""
                                    .IdxPath = 0
                                    .PathPassword = BackupRoot.BackupPathReg2
                                    .PathUserId = BackupRoot.BackupPathReg1
                                    .RequiredPrivileges = BackupRoot.Volume.Server.PrivilegesNeeded
                                    .RootIndex = BackupRoot.RootIndex
                                    .RootPath = BackupRoot.BackupRootPath
                                    .ServerName = BackupRoot.Server.ServerName
                                    ' The super-open parameters carry the listed attributes, size
                                    ' and last write time of each file, filled in per file below.
                                    .SuperOpenParams = New SPIFileRequest2()
                                End With

                                For Each BackupFileEntry In FilesToDelete
                                    ftr.PrimaryFileName = BackupFileEntry.FileName
                                    ftr.ActionPaths(0).FileName = BackupFileEntry.FileName
                                    ' A fresh RequestId per file keeps each delete distinct even
                                    ' though the request object is reused.
                                    ftr.RequestId = Guid.NewGuid()
                                    With ftr.ActionPaths(0).SuperOpenParams
                                        .CurAttributes = BackupFileEntry.dwFileAttributes
                                        .CurFileSize = BackupFileEntry.FileSize
                                        .CurLastWriteTime = BackupFileEntry.ftLastWriteTime
                                    End With

                                    ' The returned request is merged with the members of the sent
                                    ' one that did not come back. OpenRetryDelay is copied over
                                    ' when the returned one is zero, and each action path is
                                    ' merged the same way, before the result is examined.
                                    Dim FTRReturned = BackupRoot.ComService.FileIOFileTaskRequest(ftr, True, Integer.MaxValue)
                                    FTRReturned.MergeUnSerializedMembers(ftr)
                                    If FTRReturned.OpenRetryDelay = 0 Then
                                        FTRReturned.OpenRetryDelay = ftr.OpenRetryDelay
                                    End If
                                    For Idx = 0 To ftr.ActionPaths.Count - 1
                                        If ftr.ActionPaths(Idx) Is Nothing = False Then
                                            FTRReturned.ActionPaths(Idx).MergeUnSerializedMembers(ftr.ActionPaths(Idx))
                                        End If
                                    Next Idx
                                    ' Each successful delete is logged as a notification with the
                                    ' full backup path and the display form
                                    ' "[service]subfolder\name".
                                    If FTRReturned.ActionPaths(0).ActionResult = ActionPath.ActionResults.Ok Then
                                        If cSPI.cSPILog.LogIsActive Then
                                            cSPI.cSPILog.InsertMsg("Completed Request: " & FTRReturned.ToString, True, True)
                                        End If
                                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Notification,
                                                                SPIBase.EventCategory.RescanAllFilesMissing,
                                                                "Backup file deleted while thinning. ",
                                                                Nothing,
                                                                BackupRoot.BackupRootPath & ScannedNode.FullSubFolder & BackupFileEntry.FileName,
                                                                False,
                                                                BackupRoot.ComService.ComServerName,
                                                                False, 0, 0,
                                                                BackupRoot.RelItem.RelationId,
                                                                False, True,
                                                                Guid.Empty,
                                                                BackupRoot.RootPathId,
                                                                ScannedNode.FolderId,
                                                                "[" & BackupRoot.ComService.DisplayName(False) & "]" & ScannedNode.FullSubFolder & BackupFileEntry.FileName,
                                                                AlertFilter_FilterTypes.None)
                                    Else
                                        ' Failed deletes are passed to ProcessCompletedFileTask,
                                        ' and the loop carries on with the next file.
                                        DeleteAllFiles = False
                                        ProcessCompletedFileTask(FTRReturned, "")
                                    End If
                                    ' Checked after every delete so a stop or an invalid root
                                    ' interrupts a long list promptly.
                                    If m_StopWorker OrElse cSPI.MELRADEX_TerminateProgram OrElse Not BackupRoot.IsValid OrElse Not BackupRoot.BackupPathIsValid Then
                                        Exit Sub
                                    End If
                                Next
                            End If
                            ' Counts the folder once per root whose backup folder existed.
                            cProgress.IncrementScanned(True)

                            ' The backup root's own folder "\" is never removed. For example,
                            ' "\Docs\2020\" is trimmed to "\Docs\2020" and split into its parent
                            ' folder and the name "2020" for the request.
                            If DeleteAllFiles AndAlso ScannedNode.FullSubFolder <> "\" Then
                                'IF the folder was empty and we successfully deleted all files then delete this folder
                                Dim DeletePath As String = ScannedNode.FullSubFolder.TrimEnd("\")
                                ' Same delete action as for files, but marked IsFolder, with the
                                ' Directory attribute set, and with DeleteHasNoFlagUpdate added to
                                ' the flags.
                                Dim FTR As New FileTaskRequest(1) With {
                                       .RequestId = Guid.NewGuid(),
                                       .AgentReg1 = BackupRoot.AgentServer.AgentReg1S,
                                       .AgentReg2 = BackupRoot.AgentServer.AgentReg2S,
                                       .ComServerName = BackupRoot.ComService.ComServerName,
                                       .ComServiceAccessName = BackupRoot.ComService.AccessName,
                                       .FileAction = FileTaskRequest.ActionRequests.DeleteFile,
                                       .Flags = FileTaskRequest.RequestFlags.SuperOpenRequest Or FileTaskRequest.RequestFlags.DeleteHasNoFlagUpdate,
                                       .IdxRel = BackupRoot.RelItem.RelIndex,
                                       .FromQueuedScan = False,
                                       .IsFolder = True,
                                       .NodeItemId = "",
                                       .Subfolder = cSPI.SPI_GetDirFromPath(DeletePath, True),
                                       .PrimaryFileName = cSPI.SPI_GetFileFromPath(DeletePath)
                                   }
                                FTR.RequestId = Guid.NewGuid()

                                With FTR.ActionPaths(0)
                                    .ActionResult = ActionPath.ActionResults.NotSet
                                    .AgentReg1 = BackupRoot.AgentServer.AgentReg1S
                                    .AgentReg2 = BackupRoot.AgentServer.AgentReg2S
                                    .ComServerName = BackupRoot.ComServiceName
                                    .ComServiceAccessName = BackupRoot.ComService.AccessName
                                    .FileName = FTR.PrimaryFileName
                                    .IdxPath = 0
                                    .PathPassword = BackupRoot.BackupPathReg2
                                    .PathUserId = BackupRoot.BackupPathReg1
                                    .RequiredPrivileges = BackupRoot.Volume.Server.PrivilegesNeeded
                                    .RootIndex = BackupRoot.RootIndex
                                    .RootPath = BackupRoot.BackupRootPath
                                    .ServerName = BackupRoot.Server.ServerName
                                    .SuperOpenParams = New SPIFileRequest2()
                                    .SuperOpenParams.CurAttributes = WinAPIs.FileAttributes.Directory
                                End With
                                ' The merge steps match the file deletes. Only success is logged
                                ' as an event; a failed folder delete leaves the folder for a
                                ' later pass.
                                Dim FTRReturned As FileTaskRequest = BackupRoot.ComService.FileIOFileTaskRequest(FTR, True, Integer.MaxValue)

                                FTRReturned.MergeUnSerializedMembers(FTR)
                                If FTRReturned.OpenRetryDelay = 0 Then
                                    FTRReturned.OpenRetryDelay = FTR.OpenRetryDelay
                                End If
                                For Idx = 0 To FTR.ActionPaths.Count - 1
                                    If FTR.ActionPaths(Idx) Is Nothing = False Then
                                        FTRReturned.ActionPaths(Idx).MergeUnSerializedMembers(FTR.ActionPaths(Idx))
                                    End If
                                Next Idx
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg("Completed Request: " & FTRReturned.ToString, True, True)
                                End If

                                If FTRReturned.ActionPaths(0).ActionResult = ActionPath.ActionResults.Ok Then
                                    cSyncCommon.LogEvent(SPIBase.EventSeverity.Notification,
                                                            SPIBase.EventCategory.RescanAllFilesMissing,
                                                            "Backup folder deleted while thinning. ",
                                                            Nothing,
                                                            BackupRoot.BackupRootPath & DeletePath,
                                                            False,
                                                            BackupRoot.ComService.ComServerName,
                                                            False, 0, 0,
                                                            BackupRoot.RelItem.RelationId,
                                                            False, True,
                                                            Guid.Empty,
                                                            BackupRoot.RootPathId,
                                                            ScannedNode.FolderId,
                                                            "[" & BackupRoot.ComService.DisplayName(False) & "]" & DeletePath,
                                                            AlertFilter_FilterTypes.None)

                                End If
                            End If

                        End If

                    Next
                    ' An interrupted pass leaves the node's next due time unchanged.
                    If m_StopWorker OrElse cSPI.MELRADEX_TerminateProgram Then Exit Sub
                    ' The earliest expiry among kept copies becomes the folder's next due time;
                    ' DBDateSafeMax when nothing was kept in any root.
                    ScannedNode.NextBackupThin = WhenToComputeNextBackupThin
                    ' The specific node is removed rather than the head, matching the entry
                    ' fetched at the top of this iteration.
                    m_FoldersNeedingThinning.Remove(ThinItem)


                    SyncLock (g_NodeIdsForBackupThin)
                        g_NodeIdsForBackupThin.Remove(NodeIdBackupThinLocked)
                        ' Reset to 0 so the Finally block does not remove the id a second time.
                        NodeIdBackupThinLocked = 0
                    End SyncLock
                End If

            Loop

        Catch ex As Exception
            ' Errors are logged under the Thinning alert filter.
            cSPI.SPI_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            cSyncCommon.LogEvent(SPIBase.EventSeverity.Errors,
                     SPIBase.EventCategory.EventCategory_CompVersUpdateError,
                     "Error while trying to thin files in the backup root folder. Backup thinning terminated. ",
                     Nothing, "", False, "", False, 0, 0,
                     m_RelItem.RelationId, False, True, Nothing, Nothing, 0, "",
                     AlertFilter_FilterTypes.Thinning)
            'On Error assume something is wrong and allow the folder to rediscover
            For Each BackupRoot In m_BackupRoots
                ' Marking every backup path invalid makes the worker's offline check clear the
                ' queue and pause thinning.
                BackupRoot.BackupPathIsValid = False
            Next
        Finally
            ' The Long is used as a flag here: any non-zero id is still held and must be removed
            ' from the shared set.
            If NodeIdBackupThinLocked Then
                SyncLock (g_NodeIdsForBackupThin)
                    g_NodeIdsForBackupThin.Remove(NodeIdBackupThinLocked)
                End SyncLock
            End If
            ' Clears the progress text whether the pass finished, exited early or failed.
            cProgress.BackupRootScanMessage = ""
            cSPI.SPIExit(EnterId)
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the queue from the database and sets m_NextThinRootTime to the earliest due folder
    ''' time for this relation.
    ''' </summary>
    Private Sub ComputeNextBackupThinDate()
        Dim EnterId As Integer
        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".ComputeNextBackupThinDate", 1)
            ' Reset first, so a failed query leaves nothing scheduled and no reload pending.
            m_NextThinRootTime = DBDateSafeMax
            m_NeedNewBackupQuery = False
            Using DBContext = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                ' The earliest NextBackupThin among this relation's folder rows; Nothing when no
                ' folder has one.
                Dim WhenToThin As Date? = WelreRix.EntityHelper.ExecuteLinqQuery(Function()
                                                                                            Return (From fa In DBContext.FileActions
                                                                                                    Where fa.IsFolder = True AndAlso fa.RelationId = m_RelItem.RelationId AndAlso fa.NextBackupThin IsNot Nothing
                                                                                                    Order By fa.NextBackupThin
                                                                                                    Select fa.NextBackupThin).FirstOrDefault
                                                                                        End Function, "NextDate")
                If WhenToThin Is Nothing Then
                    m_NextThinRootTime = DBDateSafeMax
                Else
                    m_NextThinRootTime = WhenToThin
                End If
                ' The old queue is discarded even when nothing is due soon.
                m_FoldersNeedingThinning.Clear()
                ' Requests are loaded only when the earliest time falls within the next day. For
                ' example, if it is three days away the queue stays empty and the worker waits in
                ' one-hour steps until the time is near.
                Dim ThinNext As Date = Date.UtcNow.AddDays(1)
                If m_NextThinRootTime > ThinNext Then Return
                ' Loads at most the 1000 earliest folders due before the one-day horizon, already
                ' sorted, so the worker can stop at the first entry not yet due.
                Dim ThinRequests As List(Of BackupThinRequest) = WelreRix.EntityHelper.ExecuteLinqQuery(Function()
                                                                                                                    Return (From fa In DBContext.FileActions
                                                                                                                            Where fa.IsFolder = True AndAlso
                                                                                                                                fa.RelationId = m_RelItem.RelationId AndAlso
                                                                                                                                fa.NextBackupThin IsNot Nothing AndAlso
                                                                                                                                fa.NextBackupThin < ThinNext
                                                                                                                            Order By fa.NextBackupThin
                                                                                                                            Select New BackupThinRequest With {.FolderId = fa.FileId,
                                                                                                                                                                .WhenToThin = fa.NextBackupThin}).Take(1000).ToList()
                                                                                                                End Function, "ThinRequestList")
                For Each Request In ThinRequests
                    m_FoldersNeedingThinning.AddLast(Request)
                Next
            End Using

        Catch ex As Exception
            ' Failure empties the schedule: m_NextThinRootTime was already reset to DBDateSafeMax
            ' above.
            cSPI.SPI_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            cSyncCommon.LogEvent(SPIBase.EventSeverity.Errors,
                                 SPIBase.EventCategory.EventCategory_CompVersUpdateError,
                                 "Error while trying to thin files in the backup root folder. Backup thinning terminated. ",
                                 Nothing, "", False, "", False, 0, 0,
                                 m_RelItem.RelationId, False, True, Nothing, Nothing, 0, "",
                                 AlertFilter_FilterTypes.Thinning)
            'On Error assume something is wrong and allow the folder to rediscover
            For Each BackupRoot In m_BackupRoots
                ' Marking the backup paths invalid pauses the worker through its offline check.
                BackupRoot.BackupPathIsValid = False
            Next
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' One queued folder: FolderId comes from the FileActions FileId of a folder row, and
    ''' WhenToThin from its NextBackupThin.
    ''' </summary>
    Private Class BackupThinRequest
        Public Property FolderId As Long
        Public Property WhenToThin As DateTime
    End Class
#Region "SPI Folder Enumeration"
    ''' <summary>Logs that the backup folder Directory of Root could not be enumerated.</summary>
    Private Sub LogEnumerationError(ByVal Directory As String, ByVal Root As RootPathItem)
        ' Logged under the Thinning alert filter with the root's path id and a
        ' "[service]directory" display string.
        cSyncCommon.LogEvent(SPIBase.EventSeverity.Errors,
                             SPIBase.EventCategory.EventCategory_CompVersUpdateError,
                             "Unable to enumerate backup folder. ",
                             Nothing, Directory, False, Root.ComServiceName, False, 0, 0,
                             m_RelItem.RelationId, False, True, Nothing, Root.RootPathId, 0,
                             "[" & Root.ComService.DisplayName(False) & "]" & Directory,
                             AlertFilter_FilterTypes.Thinning)
    End Sub

    ''' <summary>
    ''' Opens a search of Directory on the root's ComService and queues the first batch of entries.
    ''' It retries some failures and marks the backup path invalid on failures that are not retried
    ''' and are not the listed not-found codes.
    ''' </summary>
    Private Sub StartFolderEnumeration(ByVal Directory As String, ByVal Root As RootPathItem)
        Dim EnterId As Integer
        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".StartFolderEnumeration", 1)
            ' The queue is emptied first, so a failed start leaves GetNextFolderEntry with nothing
            ' to return.
            m_FindDataMembers = New Queue(Of SPIFindDataMember)
            ' Ends any search still open from the previous folder before a new one is started.
            CloseFindHandle(Root)
            Dim Tries As Integer
            ' At most three attempts: Tries reaches 3 after the third failure and the loop ends,
            ' with 3-second pauses between attempts.
            Do
                m_SPIFindData = New SPIFindData()
                Dim SPIException As SPIException
                With m_SPIFindData
                    ' The directory gets a trailing backslash and a wildcard, e.g.
                    ' "E:\Backups\Docs" becomes "E:\Backups\Docs\*".
                    .SearchPath = New SPIPathInfo(cSPI.SPI_BackslashAtEnd(Directory, "\") & "*", False, False, 0, False, 0, "")
                    .RequestType = SPIFindData.SPIFindData_Requests.IO_SearchBegin
                    .NetType = Root.Server.NetType
                    .SecurityToReturn = WinAPIs.SECURITY_INFORMATION.None
                    ' Directories are requested too, so the caller must filter them out by
                    ' attribute.
                    .FilesToReturn = SPIFindData.SPIFindData_FilesToReturns.AllFiles Or
                                 SPIFindData.SPIFindData_FilesToReturns.Directories Or
                                 SPIFindData.SPIFindData_FilesToReturns.CacheInSuperMembers

                    .IsFTPPath = False

                    .Flags = SPIFindData.SPIFindData_Flags.None
                    ' The UDF and NoByteCounters flags are taken from the root's volume and root
                    ' options.
                    If Root.Volume.FileSystemType = "UDF" Then .Flags = .Flags Or SPIFindData.SPIFindData_Flags.IsUdf
                    If (Root.Flags And ScanRootOptions.NoByteCounters) Then .Flags = .Flags Or SPIFindData.SPIFindData_Flags.NoByteCounters
                    .RequiredPrivileges = Root.Volume.Server.PrivilegesNeeded

                    .IsArchivePath = False
                    .ServerName = Root.Volume.Server.ServerName
                    .FtpProperties = Nothing
                    .PathUserName = Root.BackupPathReg1
                    .PathPassword = Root.BackupPathReg2
                End With
                SPIException = Nothing
                m_SPIFindData = Root.ComService.FindDataRequest(m_SPIFindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, SPIException)
                ' Exceptions reported through the out parameter are thrown so the SPIException
                ' handler below sees them.
                If SPIException IsNot Nothing Then Throw SPIException
                If m_SPIFindData.ErrorCode = WinAPIs.ErrorCodes.ERROR_SUCCESS Then Exit Do
                Tries += 1
                If Tries > 2 Then Exit Do
                ' Only the listed codes are retried; any other code ends the attempts straight
                ' away.
                Select Case m_SPIFindData.ErrorCode
                    Case 5,
                          15,
                          WinAPIs.ErrorCodes.ERROR_SHARING_VIOLATION,
                          51,
                          53,
                          54,
                          55,
                          59,
                          WinAPIs.ErrorCodes.ERROR_NETNAME_DELETED,
                          WinAPIs.ErrorCodes.ERROR_BAD_NET_NAME,
                          70,
                          71,
                          72,
                          240,
                          12003,
                          12012,
                          12017,
                          12030, 12031,
                          12111
                        'Retry these
                    Case Else
                        Exit Do
                End Select
                Thread.Sleep(3000)
            Loop
            If m_SPIFindData.ErrorCode <> WinAPIs.ErrorCodes.ERROR_SUCCESS Then
                ' Not-found results are treated as an empty folder. Any other failure is logged
                ' and marks the backup path invalid, which makes PerformThinning abandon its pass.
                Select Case m_SPIFindData.ErrorCode
                    Case 2, 3, WinAPIs.ErrorCodes.ERROR_NO_MORE_FILES
                        'No Files Found
                    Case Else
                        LogEnumerationError(Directory, Root)
                        'On Error assume something is wrong and allow the folder to rediscover
                        Root.BackupPathIsValid = False
                End Select
            End If
            ' When no members come back, the empty queue created at the top stays in place.
            If m_SPIFindData.FindDataMembers IsNot Nothing AndAlso m_SPIFindData.FindDataMembers.Length > 0 Then
                m_FindDataMembers = New Queue(Of SPIFindDataMember)(m_SPIFindData.FindDataMembers)
            End If

            Return
        Catch ex As SPIException
            cSPI.SPI_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            ' Clearing the search state makes GetNextFolderEntry return Nothing straight away.
            m_SPIFindData = Nothing
            ' The SPI error number is negated before matching. Not-found codes are cleared, code
            ' 21 is raised again through SPI_ApiRaise with the directory, and whatever error
            ' remains is logged.
            Select Case -cSPI.MELRADEXErr_Number
                Case 2, WinAPIs.ErrorCodes.ERROR_NO_MORE_FILES 'No Files Found
                    cSPI.SPI_ErrClear()
                Case 3
                    cSPI.SPI_ErrClear()
                Case 21 'Buffer overflow
                    SPI_ApiRaise(21, ModuleName & ".FirstFile", SPI_Msg(391, {Directory}), True)
            End Select
            If cSPI.MELRADEXErr_Number Then
                LogEnumerationError(Directory, Root)
            End If
        Catch ex As Exception
            cSPI.SPI_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            LogEnumerationError(Directory, Root)
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next listed entry, fetching a further batch with IO_SearchNext once the queue is
    ''' empty; Nothing marks the end of the listing or a failure.
    ''' </summary>
    Private Function GetNextFolderEntry(Directory As String, Root As RootPathItem) As SPIFindDataMember
        Dim FoundFile As SPIFindDataMember = Nothing

        Try
            If m_FindDataMembers.Count = 0 Then
                ' Without an open search, for example after a failed start, there is nothing more
                ' to fetch.
                If m_SPIFindData Is Nothing OrElse m_SPIFindData.FileIOGuid = Guid.Empty Then Return Nothing
                m_SPIFindData.RequestType = SPIFindData.SPIFindData_Requests.IO_SearchNext
                ' The previous batch is cleared before the request so it is not sent back with it.
                m_SPIFindData.FindDataMembers = Nothing
                Dim SPIException As SPIException = Nothing
                m_SPIFindData = Root.ComService.FindDataRequest(m_SPIFindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, SPIException)
                If SPIException IsNot Nothing Then Throw SPIException
                ' An empty batch leaves the queue empty, so the function returns Nothing and the
                ' caller's loop ends.
                If m_SPIFindData.FindDataMembers IsNot Nothing AndAlso m_SPIFindData.FindDataMembers.Length > 0 Then
                    m_FindDataMembers = New Queue(Of SPIFindDataMember)(m_SPIFindData.FindDataMembers)
                End If
            End If
            If m_FindDataMembers.Count > 0 Then
                FoundFile = m_FindDataMembers.Dequeue
            End If


        Catch ex As Exception
            ' Errors are logged and end the listing for the caller.
            cSPI.SPI_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
            LogEnumerationError(Directory, Root)
        End Try
        Return FoundFile

    End Function

    ''' <summary>
    ''' Sends IO_SearchEnd for the open search. It is called only from StartFolderEnumeration, so a
    ''' finished search stays open until the next enumeration begins.
    ''' </summary>
    Private Sub CloseFindHandle(ByVal Root As RootPathItem)
        Dim EnterId As Integer
        ' With no search open, no request is made.
        If m_SPIFindData Is Nothing OrElse m_SPIFindData.FileIOGuid = Guid.Empty Then Return
        Try
            EnterId = cSPI.SPIEnter(ModuleName & ".CloseFindHandle", 1)
            m_SPIFindData.RequestType = SPIFindData.SPIFindData_Requests.IO_SearchEnd
            m_SPIFindData.Flags = SPIFindData.SPIFindData_Flags.None
            m_SPIFindData.FindDataMembers = Nothing
            Dim SPIException As SPIException = Nothing
            m_SPIFindData = Root.ComService.FindDataRequest(m_SPIFindData, Root.AgentServer.AgentReg1S, Root.AgentServer.AgentReg2S, SPIException)
            If SPIException IsNot Nothing Then
                Throw SPIException
            End If
        Catch ex As Exception
        Finally
            m_SPIFindData = Nothing
            cSPI.SPIExit(EnterId)
        End Try
    End Sub
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean     ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim EnterId As Integer
        If Not Me.disposedValue Then
            ' Cleanup runs only when called through Dispose(); disposedValue is set either way.
            If disposing Then
                Try
                    EnterId = cSPI.SPIEnter(ModuleName & ".Dispose", 1)

                    ' The flag is set before the event so the worker, once woken, sees the stop at
                    ' its check right after WaitOne.
                    m_StopWorker = True
                    m_WorkerWait.Set()
                    If m_WorkerTask IsNot Nothing Then
                        ' Waits up to 20 seconds for the worker to finish; the task is released
                        ' only if it ended within that time.
                        If m_WorkerTask.Wait(20000) = True Then
                            m_WorkerTask.Dispose()
                            m_WorkerTask = Nothing
                        End If
                    End If
                    If m_WorkerWait IsNot Nothing Then
                        m_WorkerWait.Dispose()
                        m_WorkerWait = Nothing
                    End If
                Catch ex As Exception
                    ' Errors during shutdown are reported but not rethrown.
                    SPI_AssertNotify(ex, "", "")
                Finally
                    cSPI.SPIExit(EnterId)
                End Try

            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector that no finaliser call is needed for this instance, since
        ' disposal has already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
