' Hashes a file that a copy task has already written to each destination. The hash runs on every
' remote destination and every pending local destination at the same time, and each path's result
' is recorded on the task's action paths. Local hashes are polled in 5-second slices so the shared
' status object can be updated with progress. Remote requests are then awaited in 5-minute slices,
' and each result is merged back into the task request. A `CancelAction` flag, set by
' `CancelActions`, is checked in both wait loops, and `CancelActions` also cancels each remote
' destination and stops helper threads. Other helpers check a file's attributes against its
' recorded open parameters, compare file times and attribute masks within tolerances, mark pending
' paths, and choose the next free archive version name on Azure Blob, Amazon S3 or the file
' system.
Imports System.Math
Imports System.Threading
Imports System.Xml.Serialization
Imports Rebex.Net

Imports MELRADEXBrowseLib4
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports JaldaVia
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports PelneVex
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.SPIFileRequest2

Partial Friend Class FileTask
   Implements IDisposable

   ''' <summary>
   ''' When this is set, `CancelActions` calls `CancelActiveTask` on it so that a running SQL task
   ''' is cancelled along with the file work.
   ''' </summary>
   Private m_SPISql As FenraLia.MELRADEXSql

   ''' <summary>
   ''' A value of 0 means no request thread is recorded, and `CancelActions` then exits at once.
   ''' When another thread cancels, it waits up to 3 seconds for this value to return to 0.
   ''' </summary>
   Private m_ThreadIdForRequest As Integer

   ''' <summary>
   ''' When True, `ValidateFileAttributes` skips the file-size comparison, and only write time and
   ''' attributes are checked.
   ''' </summary>
   Private m_ProcessingArchive As Boolean

#Region "IDisposable Support"
   ''' <summary>
   ''' `CancelActions` checks this between each blocking step and stops as soon as disposal has
   ''' happened in the meantime.
   ''' </summary>
   Private disposedValue As Boolean

#End Region

   ''' <summary>
   ''' Returns True only when no local or remote hash failed, no cancellation occurred and no
   ''' exception was caught. The result is assigned in Finally, so every exit path, including the
   ''' early cancel exits, reports through it.
   ''' </summary>
   Private Function CalculateFileHash() As Boolean
      Dim lAsyncs As New List(Of IAsyncResult)
      Dim lWaits As New List(Of WaitHandle)
      Dim lAsyncsLocalIO As New List(Of IAsyncResult)
      Dim lWaitsLocalIO As New List(Of WaitHandle)
      Dim lFileIOClientAsync As FileIOService.AsyncSendRequestToRemotes = Nothing
      Dim lFileIOAsyncFileUtility As New List(Of FileIOItem.AsyncFileUtility)

      ' Receives the request handed back by each remote `EndInvoke` through its first ByRef
      ' argument. When `EndInvoke` reports failure, the original task replaces it before it is
      ' merged.
      Dim lErrorCleanup As FileTaskRequest = Nothing

      Dim lSPIFileUtility As SPIFileUtility
      ' Keyed by `FileIOGuid` so each local path keeps its own `SPIFileUtility`, whose `ErrorCode`
      ' and `HashValue` are read after completion. A repeated `FileIOGuid` makes `Add` throw,
      ' which ends in the Catch block.
      Dim dictLocalFileUtilities As New Dictionary(Of Guid, SPIFileUtility)

      Dim HasError As Boolean = False

      ' Starts at -1 so Finally has a value to pop even if the push was never reached.
      Dim RoutineId As Integer = -1

      Try
         cSPI.LogTaskId = m_TaskRequest.JobDisplayId

         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".CalculateFileHash")

         ' The status object is built only once, under its lock. A later call reuses the existing
         ' object, so its fields keep their earlier values.
         SyncLock m_LockFileCopyStatus
            If m_FileCopyStatus Is Nothing Then
               m_FileCopyStatus = New FileActionStatus()
               With m_FileCopyStatus
                  '**** FileCopy status Part 1
                  .BytesCopied = 0
                  Dim lDestList As New List(Of String)
                  ' Only non-source paths still at `eNone` are listed, so destinations that
                  ' already completed or were skipped are left out. Each entry reads as
                  ' "[server]root".
                  For Each destpath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                     If Not destpath.IsSourcePath AndAlso destpath.ActionResult = ActionPath.ActionResults.eNone Then
                        lDestList.Add(String.Format("[{0}]{1}", destpath.ComServerName, destpath.RootPath))
                     End If
                  Next
                  .DestRoots = lDestList.ToArray
                  .FileAction = m_TaskRequest.FileAction
                  .FileName = m_TaskRequest.PrimaryFileName
                  .FileSize = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize
                  With m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                     m_FileCopyStatus.SourceRoot = String.Format("[{0}]{1}", .ComServerName, .RootPath)
                  End With
                  .StartTime = Date.UtcNow
                  .SubFolder = m_TaskRequest.Subfolder
               End With
            End If
         End SyncLock


         ' A single utility object is shared by all remote requests, because remote results come
         ' back through the merged request rather than through this object.
         lSPIFileUtility = New SPIFileUtility()
         With lSPIFileUtility
            .Request = SPIFileUtility.SPI_File_Utility_Req.FileUtility_File_Hash_Only
            .Flags = SPIFileUtility.SPI_File_Utility_Flags.FileUtility_Flag_IgnoreCheckFileTimeDifference
         End With

         ' Each call to `BeginInvoke` runs `SendRequestToRemotes` asynchronously. The destination
         ' request is passed as AsyncState so it can be recovered from the result after the wait.
         lFileIOClientAsync = AddressOf FileIOService.cFileIOService.SendRequestToRemotes
         For Each destcopydest In m_CopyRemoteDests.Values
            With destcopydest
               .FileAction = FileTaskRequest.ActionRequests.eCopyWithHash
               .FileUtility = lSPIFileUtility
               PrepDestinationRequest(destcopydest)
               .RequestId = Guid.NewGuid()

               If cSPI.cSPILog.LogIsActive Then
                  cSPI.cSPILog.InsertMsg(String.Format("Starting AsyncSendRequestToRemotes for RequestId={0}, FileAction={1}", .RequestId, .FileAction), True, True)
               End If

               ' Set before each remote request starts. Finally clears it on every exit.
               m_RemoteRequestIsBusy = True
               Dim lAsv As IAsyncResult = lFileIOClientAsync.BeginInvoke(destcopydest, .ex,
                                                                         m_ParentSourceId, m_ParentSourceAgent, False, Nothing, destcopydest)
               lAsyncs.Add(lAsv)
               lWaits.Add(lAsv.AsyncWaitHandle)
            End With
         Next

         If m_CopyLocalDest IsNot Nothing Then

            For Each localPath In m_CopyLocalDest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
               If localPath.ActionResult = ActionPath.ActionResults.eNone Then
                  Dim lItem As FileIOItem = Nothing
                  ' The lookup runs under a read lock. A missing item invalidates the path, marks
                  ' it skipped and counts as an error, and no hash is started for it.
                  Using SPIReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
                     If Not m_CopyLocalFileIOItems.TryGetValue(localPath.FileIOGuid, lItem) Then
                        If cSPI.cSPILog.LogIsActive Then
                           cSPI.cSPILog.InsertMsg(String.Format("FileIOItem {0} not found for path {1}", localPath.FileIOGuid, FullPath(localPath)),
                                                  True, True)
                        End If

                        InvalidateFileCopy(localPath, "", New SPIException(cSPI, Nothing, 0, "FileIOItem not found."))
                        localPath.ActionResult = ActionPath.ActionResults.eSkipped
                        HasError = True
                        Continue For
                     End If
                  End Using

                  ' Bound to this item's `FileUtility` method, so `EndInvoke` must later be called
                  ' on this same delegate instance.
                  Dim lAsyncFileUtility As New FileIOItem.AsyncFileUtility(AddressOf lItem.FileUtility)

                  lItem.TraceLogId = m_CopyLocalDest.JobDisplayId

                  ' Each local path gets a fresh utility object, unlike the shared remote one,
                  ' because its `ErrorCode` and `HashValue` are read back per path.
                  lSPIFileUtility = New SPIFileUtility()
                  With lSPIFileUtility
                     .Request = SPIFileUtility.SPI_File_Utility_Req.FileUtility_File_Hash_Only
                     .Flags = SPIFileUtility.SPI_File_Utility_Flags.FileUtility_Flag_IgnoreCheckFileTimeDifference
                  End With
                  dictLocalFileUtilities.Add(lItem.FileIOGuid, lSPIFileUtility)

                  If cSPI.cSPILog.LogIsActive Then
                     cSPI.cSPILog.InsertMsg(String.Format("Starting FileUtility.Request={0} ", lSPIFileUtility.Request), True, True)
                  End If

                  ' The path is passed as AsyncState. The delegate, the async result and the wait
                  ' handle are appended together, so index N in all three lists refers to the same
                  ' local path.
                  Dim lAsv As IAsyncResult = lAsyncFileUtility.BeginInvoke(lSPIFileUtility, localPath.CopyStats, m_HashProvider,
                                                                           FileCopyStatus, Nothing, localPath)
                  lFileIOAsyncFileUtility.Add(lAsyncFileUtility)

                  lAsyncsLocalIO.Add(lAsv)
                  lWaitsLocalIO.Add(lAsv.AsyncWaitHandle)
               End If
            Next
         End If

         If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("Remote handle count = {0:n0}, Local handle count = {1:n0}",
                                                 lWaits.Count, lWaitsLocalIO.Count), True, True)
         End If

         ' A nonzero Integer converts to True, so the block runs only when at least one local hash
         ' was started.
         If lAsyncsLocalIO.Count Then
            ' One slot per local wait handle. For example, 3 local paths give indexes 0 to 2.
            Dim dictBytesCopied(lWaitsLocalIO.Count - 1) As Long
            ' Waits up to 5 seconds for all local hashes. On timeout it refreshes progress and
            ' checks for cancellation, then waits again.
            Do
               Dim CancelSpareTime As TimeSpan = TimeSpan.FromSeconds(5)
               If FileIOService.WaitOnAllHandles(lWaitsLocalIO, CancelSpareTime) Then
                  Exit Do
               End If
               SyncLock m_LockFileCopyStatus
                  If m_FileCopyStatus IsNot Nothing Then
                     For idx As Integer = 0 To lFileIOAsyncFileUtility.Count - 1
                        Dim ap As ActionPath = lAsyncsLocalIO(idx).AsyncState
                        Dim lItem As FileIOItem = m_CopyLocalFileIOItems(ap.FileIOGuid)

                        lSPIFileUtility = dictLocalFileUtilities(ap.FileIOGuid)

                        ' `BytesCopied` becomes the sum of every item's current file position. For
                        ' example, positions of 1000 and 2500 give 3500.
                        dictBytesCopied(idx) = lItem.CurrentFilePosition
                     Next
                     m_FileCopyStatus.BytesCopied = 0
                     For idx As Integer = 0 To dictBytesCopied.Length - 1
                        m_FileCopyStatus.BytesCopied += dictBytesCopied(idx)
                     Next
                     ' Keeps the highest `RetransmitsPerSecond` seen during the wait, not the
                     ' latest value.
                     If FileIOService.cFileIOService.ServiceSet.RetransmitsPerSecond > m_FileCopyStatus.RetransmitsPerSec Then
                        m_FileCopyStatus.RetransmitsPerSec = FileIOService.cFileIOService.ServiceSet.RetransmitsPerSecond
                     End If
                  End If
               End SyncLock
               ' Exit Function still runs Finally, so handles are released and the result is
               ' reported as a failure.
               If CancelAction Then
                  HasError = True
                  Exit Function
               End If
            Loop

            ' Collects each local result in the same order the hashes were started, using the
            ' aligned list indexes.
            For idx As Integer = 0 To lFileIOAsyncFileUtility.Count - 1
               Dim ar As IAsyncResult = lAsyncsLocalIO(idx)
               Dim lAsyncFileUtility As FileIOItem.AsyncFileUtility = lFileIOAsyncFileUtility(idx)
               Dim ap As ActionPath = ar.AsyncState
               Dim lItem As FileIOItem
               Using SPIReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                  lItem = m_CopyLocalFileIOItems(ap.FileIOGuid)
               End Using
               lSPIFileUtility = dictLocalFileUtilities(ap.FileIOGuid)

               ' A result that is not completed is treated as a write failure: the path is
               ' invalidated with the server-cannot-write message and written back into the task's
               ' paths.
               If Not ar.IsCompleted Then
                  InvalidateFileCopy(ap, "", New SPIException(cSPI, Nothing, 0,
                                                              String.Format(SPI_Msg(4964), ap.ComServerName), EventSeverity.eError))
                  '                           	ServerCannotWrite: {0}:Server cannot write to destination, check access permissions
                  m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                  HasError = True
                  Continue For
               End If

               ' On failure, `ERROR_SUCCESS` and `ERROR_HANDLE_EOF` raise no event. An exception
               ' is attached only if the code is not `ERROR_IO_INCOMPLETE` and none was recorded
               ' before. Every failure, whatever its code, marks the path `eTransferErr`.
               If Not lAsyncFileUtility.EndInvoke(ar) Then
                  If lSPIFileUtility.ErrorCode <> WinErrors.ERROR_SUCCESS AndAlso _
                     lSPIFileUtility.ErrorCode <> WinErrors.ERROR_HANDLE_EOF Then

                     If lSPIFileUtility.ErrorCode <> WinErrors.ERROR_IO_INCOMPLETE AndAlso
                        lItem.LastMELRADEXException Is Nothing Then
                        cSPI.SPI_ErrAttach(Nothing, , True, , lItem.LastError)
                        lItem.LastMELRADEXException = cSPI.SPIErr_LastException
                     End If
                     CreatePathEvent(ap, EventSeverity.eError, EventCategory.eEndpoint, , lItem.LastMELRADEXException)
                  End If
                  ap.ActionResult = ActionPath.ActionResults.eTransferErr
                  m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                  HasError = True
               Else
                  ' On success, the hash and its provider are stored on the task's own path. The
                  ' async state path then receives the value returned by `Clone()`.
                  With m_TaskRequest.ActionPaths(ap.IdxPath)
                     .ActionResult = ActionPath.ActionResults.eCompleted
                     If .CopyStats Is Nothing Then .CopyStats = New CopyStats()
                     .CopyStats.HashValue = lSPIFileUtility.HashValue
                     .CopyStats.HashProvider = m_HashProvider
                     ap.CopyStats = .CopyStats.Clone()
                  End With
               End If
            Next
         End If

         ' Remote requests are waited on in 5-minute slices, with cancellation checked before each
         ' slice. No progress is computed here.
         If lAsyncs.Count Then
            Dim RemoteSpareTime As TimeSpan
            Do
               If CancelAction Then
                  HasError = True
                  Exit Function
               End If
               RemoteSpareTime = TimeSpan.FromMinutes(5)
            Loop Until FileIOService.WaitOnAllHandles(lWaits, RemoteSpareTime)

            ' When a request is not completed, every pending non-source path in it is marked
            ' `eOpenerr` with a task-phase-fail event and copied into the task's paths. Completed
            ' requests are ended and merged.
            For Each lAsv As IAsyncResult In lAsyncs
               Dim lTask As FileTaskRequest = lAsv.AsyncState
               If Not lAsv.IsCompleted Then
                  For Each destpath In lTask.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                     If Not destpath.IsSourcePath AndAlso destpath.ActionResult = ActionPath.ActionResults.eNone Then
                        CreatePathEvent(destpath, EventSeverity.eError, EventCategory.eTask,
                                        String.Format(SPI_Msg(4998), destpath.ComServerName))
                        '   TaskPhaseFail: Task failed while {0}
                        destpath.ActionResult = ActionPath.ActionResults.eOpenerr

                        m_TaskRequest.ActionPaths(destpath.IdxPath) = destpath
                        HasError = True
                     End If
                  Next
                  Continue For
               End If

               ' `EndInvoke` writes the returned request into `lErrorCleanup`. On failure, the
               ' original task is merged instead, so its paths still reach the main request.
               If Not lFileIOClientAsync.EndInvoke(lErrorCleanup, lTask.ex, lAsv) Then lErrorCleanup = lTask

               MergeCompletitionIntoOriginalRequest(lErrorCleanup, False)
            Next
         End If

      Catch ex As Exception
         ' Any exception marks the whole hash as failed and raises an endpoint event against the
         ' current action path.
         SPI_AssertErrAttach(ex)
         HasError = True
         CreatePathEvent(m_CurActionPath, EventSeverity.eError, EventCategory.eEndpoint, , ex)
      Finally
         ' Runs on every exit, including the early returns on cancel. It clears the busy flag,
         ' releases both sets of wait handles and sets the return value.
         m_RemoteRequestIsBusy = False

         ReleaseWaitHandles(lWaits)
         ReleaseWaitHandles(lWaitsLocalIO)

         CalculateFileHash = Not HasError
         cSPI.SPI_RoutinePop(RoutineId)
      End Try

   End Function
   ''' <summary>
   ''' Temporarily makes the given path the current one, because `GetFileFindData` takes no path
   ''' argument. The previous path is restored in Finally, but only when one was set.
   ''' Archive-version paths pass without checks. A find-data failure returns False, and any
   ''' mismatch returns False and marks the path `eSkipped`.
   ''' </summary>
   Private Function ValidateFileAttributes(ActionPath As ActionPath) As Boolean
      Dim lLastActionPath As ActionPath = Nothing
      Dim RoutineId As Integer

      ValidateFileAttributes = False

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ValidateFileAttributes")

         lLastActionPath = m_CurActionPath
         m_CurActionPath = ActionPath

         With m_CurActionPath
            If .ArchiveVersion Then
               ValidateFileAttributes = True

            Else

               Dim FileFindData As SPIFindDataMember = Nothing
               ' Returns False with no further checks, leaving the path's result unchanged.
               If Not GetFileFindData(FileFindData) Then Exit Function 'Error reported in called routine...

               ' Any one of three differences counts as a mismatch. The write time can differ by
               ' up to 2 seconds, or by about one hour, since `OneHourIsEqual` is True. For
               ' example, 10:00:00 against 11:00:01 still counts as equal. The size must match
               ' unless an archive is being processed. The attributes are compared only on
               ' ReadOnly, Hidden, System and Directory.
               If CompareFileTimes(FileFindData.ftLastWriteTime, .SuperOpenParams.CurLastWriteTime, True) <> 0 OrElse
                  (Not m_ProcessingArchive AndAlso FileFindData.FileSize <> m_CurActionPath.SuperOpenParams.CurFileSize) OrElse
                  CompareAttr(FileFindData.FileIOAttributes, m_CurActionPath.SuperOpenParams.CurIOAttributes, False) <> 0 Then
                  .ActionResult = ActionPath.ActionResults.eSkipped
               Else
                  ValidateFileAttributes = True
               End If
            End If
         End With

      Catch ex As Exception
         CreatePathEvent(m_CurActionPath, EventSeverity.eError, EventCategory.eEndpoint, , ex)
      Finally
         If lLastActionPath IsNot Nothing Then m_CurActionPath = lLastActionPath

         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Function

   ''' <summary>
   ''' XOR keeps the bits that differ, and the mask limits them to the compared set. Zero means
   ''' equal, and a nonzero result is the set of differing bits. For example, ReadOnly|Archive
   ''' against Archive gives 1 in every mode, while Archive alone against no attributes gives 0
   ''' unless `CompareArchive` is True.
   ''' </summary>
   Private Function CompareAttr(ByVal Attr1 As System.IO.FileAttributes,
                                ByVal Attr2 As System.IO.FileAttributes,
                                Optional ByRef CompareArchive As Boolean = False,
                                Optional ByRef CompareCompression As Boolean = False) As Integer

      If CompareArchive Then
         If CompareCompression Then
            CompareAttr = (Attr1 Xor Attr2) And (System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or
                                                 System.IO.FileAttributes.System Or System.IO.FileAttributes.Directory Or
                                                 System.IO.FileAttributes.Archive Or System.IO.FileAttributes.Compressed)
         Else
            CompareAttr = (Attr1 Xor Attr2) And (System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or
                                                 System.IO.FileAttributes.System Or System.IO.FileAttributes.Directory Or
                                                 System.IO.FileAttributes.Archive)
         End If
      Else
         If CompareCompression Then
            CompareAttr = (Attr1 Xor Attr2) And (System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or
                                                 System.IO.FileAttributes.System Or System.IO.FileAttributes.Directory Or
                                                 System.IO.FileAttributes.Compressed)
         Else
            CompareAttr = (Attr1 Xor Attr2) And (System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or
                                                 System.IO.FileAttributes.System Or System.IO.FileAttributes.Directory)
         End If
      End If


   End Function

   ''' <summary>
   ''' Takes times in ticks. A difference of up to 2 seconds counts as equal. A difference within 2
   ''' seconds either side of one hour counts as equal only when `OneHourIsEqual` is True. Any other
   ''' difference returns the sign from `CompareTo`. For example, a gap of 3 seconds with `Date1`
   ''' later returns 1.
   ''' </summary>
   Private Function CompareFileTimes(ByRef Date1 As Long, ByRef Date2 As Long,
                                     Optional ByRef OneHourIsEqual As Boolean = False) As Integer
      Dim lDelta As Long

      lDelta = Abs(Date1 - Date2)
      If lDelta >= 0 AndAlso lDelta <= TimeSpan.TicksPerSecond * 2 Then
         CompareFileTimes = 0
      ElseIf lDelta >= TimeSpan.TicksPerHour - TimeSpan.TicksPerSecond * 2 AndAlso
         lDelta <= TimeSpan.TicksPerHour Then
         If Not OneHourIsEqual Then
            CompareFileTimes = Date1.CompareTo(Date2)
         Else
            CompareFileTimes = 0
         End If
      ElseIf lDelta >= TimeSpan.TicksPerHour AndAlso
         lDelta <= TimeSpan.TicksPerHour + TimeSpan.TicksPerSecond * 2 Then
         If OneHourIsEqual Then
            CompareFileTimes = 0
         Else
            CompareFileTimes = Date1.CompareTo(Date2)
         End If
      Else
         CompareFileTimes = Date1.CompareTo(Date2)
      End If

   End Function

   ''' <summary>
   ''' Sets every non-Nothing path still at `eNone` to the given result and leaves paths that
   ''' already have a result untouched. A Nothing path array does nothing.
   ''' </summary>
   Private Sub MarkAllBusyPathsAction(withAction As ActionPath.ActionResults)

      Dim RoutineId As Integer = cSPI.SPI_RoutinePush(ModuleName & ".MarkAllBusyPathsAction " &
                                                         withAction.ToString)

      If m_TaskRequest.ActionPaths IsNot Nothing Then
         For Each recordAP In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
            If recordAP.ActionResult = ActionPath.ActionResults.eNone Then
               recordAP.ActionResult = withAction
            End If
         Next
      End If

      cSPI.SPI_RoutinePop(RoutineId)
   End Sub

   ''' <summary>
   ''' Runs at most once: it exits early when already cancelling, when there is no copy-destination
   ''' lock, or when no request thread is recorded. Setting `CancelAction` ends the wait loops in
   ''' `CalculateFileHash`. Helper threads are signalled and joined for up to 5 seconds each, and
   ''' `disposedValue` is rechecked between steps.
   ''' </summary>
   Public Sub CancelActions()

      Dim RoutineId As Integer

      ' `Nothing` for an Integer compares as 0, so this exits when no request thread is recorded.
      If CancelAction OrElse m_LockCopyDests Is Nothing OrElse m_ThreadIdForRequest = Nothing Then
         Exit Sub
      End If

      Try
         cSPI.LogTaskId = JobState.JobDisplayId

         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".CancelActions")

         CancelAction = True
         If m_SPISql IsNot Nothing Then
            Dim lException As SPIException = Nothing
            m_SPISql.CancelActiveTask(lException)
         End If

         If disposedValue Then
            Exit Sub
         End If
         m_CancelThreads = True

         If m_DeltaNeedsThread IsNot Nothing Then
            ' Signalling the event wakes the thread so it can see `m_CancelThreads` and return
            ' before the 5-second join ends.
            m_DeltaNeedsAvailable.Set()
            m_DeltaNeedsThread.Join(5000)
            m_DeltaNeedsThread = Nothing
         End If

         If disposedValue Then
            Exit Sub
         End If

         If Not m_InterTaskQueueThread Is Nothing Then
            If Not m_InterTaskRequestQueueAvailable Is Nothing Then
               m_InterTaskRequestQueueAvailable.Set()
            End If
            m_InterTaskQueueThread.Join(5000)
            m_InterTaskQueueThread = Nothing
         End If

         If disposedValue Then
            Exit Sub
         End If

         If m_TaskRequest IsNot Nothing Then
            If m_TaskRequest.IsCopyAction Then
               Dim ldestcopytask As FileTaskRequest = Nothing
               ' Removes remote destinations one at a time while holding the mutex, then releases
               ' the mutex before any network call. Other holders of the mutex are therefore
               ' blocked only for the removal.
               Do
                  If disposedValue Then Exit Sub

                  If m_LockCopyDests Is Nothing Then Exit Do
                  m_LockCopyDests.WaitOne()

                  If m_CopyRemoteDests Is Nothing OrElse m_CopyRemoteDests.Count = 0 Then
                     m_LockCopyDests.ReleaseMutex()
                     Exit Do
                  End If
                  ' Takes the first entry and removes its key, so each pass shrinks the collection
                  ' until it is empty.
                  ldestcopytask = m_CopyRemoteDests.Values(0)

                  m_CopyRemoteDests.Remove(m_CopyRemoteDests.Keys(0))

                  m_LockCopyDests.ReleaseMutex()

                  ' The cancel request is a clone without action paths. Its `FileAction` is
                  ' `eCancelTask`, so only the task itself is addressed.
                  Dim destcopyCancelTask As FileTaskRequest = ldestcopytask.Clone(False, False, False)
                  destcopyCancelTask.ActionPaths = Nothing
                  destcopyCancelTask.FileAction = FileTaskRequest.ActionRequests.eCancelTask

                  PrepDestinationRequest(destcopyCancelTask)

                  Dim lException As SPIException = Nothing
                  ' If the cancel cannot be sent, the original request is dropped from the remote
                  ' queue by its `RequestId` instead.
                  If Not FileIOService.cFileIOService.SendRequestToRemotes(destcopyCancelTask, lException, m_ParentSourceId, m_ParentSourceAgent) Then
                     FileIOService.cFileIOService.CancelQueuedRemoteRequest(ldestcopytask.RequestId)
                  End If
               Loop
            End If

            If m_ThreadIdForRequest <> 0 Then
               ' Skipped on the request's own thread, because that thread cannot clear the id
               ' while it waits here.
               If System.Threading.Thread.CurrentThread.ManagedThreadId <> m_ThreadIdForRequest Then
                  Dim lCancelWaitTime As Date = Date.UtcNow.AddSeconds(3)
                  ' Polls every 250 ms for up to 3 seconds and then gives up, whether or not the
                  ' request thread has finished.
                  Do Until m_ThreadIdForRequest = 0
                     If Date.Compare(Date.UtcNow, lCancelWaitTime) >= 0 Then
                        Exit Do
                     End If
                     cSPI.MELRADEX_Sleep(250)
                  Loop
               End If
            End If

         End If
         If disposedValue Then
            Exit Sub
         End If

      Catch ex As Exception
         ' Exceptions are attached and not rethrown, so the caller always returns normally.
         ' Finally still clears the busy flag.
         cSPI.SPI_ErrAttach(Nothing, , True, , -1, , , , ex)
      Finally
         m_RemoteRequestIsBusy = False
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Steps `NewVersionNum` forward, wrapping from the limit back to 1, and returns the first
   ''' generated name that does not exist on the path's storage. Because the parameter is ByRef, the
   ''' caller sees the number chosen. Coming back round to the path's own `ArchiveVersion` reports
   ''' that the limit was exceeded and returns "". For example, with limit 9999, a version of 9999
   ''' becomes 1.
   ''' </summary>
   Private Function ArchiveBuildUniqueName(ActnPath As ActionPath, ByVal FullPath As String, ArchiveType As ArchInternalTypes, ByRef NewVersionNum As Integer) As String
      Dim UniqueName As String = ""
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)

         Dim lArchiveVersions As Integer = 9999 '  Archive files have up to 4 digits to specify version #.
         ' For MFT, the version counter can run up to `Int32.MaxValue` instead of 9999.
         If cSPI.IsMFT Then lArchiveVersions = Int32.MaxValue

         Dim lAzureAgent As AzureBlobStorage = Nothing
         Dim lS3Agent As AmazonS3 = Nothing
         ' Only Azure Blob and Amazon S3 paths get a storage agent. Every other storage type is
         ' checked through a file I/O item below.
         If ActnPath.StorageType = eStorageType.Azure_Blob Then '  Construct Azure Blob Access object to check if destination File or Blob exists with same name.
            Dim lProfile As New AzureStorageAccountProfile
            With lProfile
               .AccessName = ActnPath.ServerName
               .AccountName = ""
               .AccountType = AzureStorageAccountProfile.eAccountType.Blob                ' #1 - REQUIRED.  Access from GUI differs from Service.4
               ' Both credentials are passed through `ProcessValue` before use. The same is done
               ' for S3 below.
               .Reg1 = FileIOService.cFileIOService.ProcessValue(ActnPath.PathUserId)        ' #4 - Azure account name
               .Reg2 = FileIOService.cFileIOService.ProcessValue(ActnPath.PathPassword)      ' #5 - Azure primary account key
            End With
            lAzureAgent = New AzureBlobStorage(cSPI, lProfile)
         ElseIf ActnPath.StorageType = eStorageType.Amazon_S3 Then
            Dim lProfile As New AmazonS3Profile
            With lProfile
               .AccessKey = FileIOService.cFileIOService.ProcessValue(ActnPath.PathPassword)        ' #5 - Amazon Access Key.
               .AccessKeyId = FileIOService.cFileIOService.ProcessValue(ActnPath.PathUserId)        ' #4 - Amazon Access Key ID is the queue account name.
               .RegionName = ActnPath.AmazonRegionName
            End With
            lS3Agent = New AmazonS3(lProfile, cSPI)
         End If

         Do
            If NewVersionNum >= lArchiveVersions Then
               NewVersionNum = 1
            Else
               NewVersionNum += 1
            End If
            If ActnPath.ArchiveVersion = NewVersionNum Then
               CreatePathEvent(m_CurActionPath, EventSeverity.eError, EventCategory.eConsistency, SPI_Msg(2473, lArchiveVersions.ToString))
               '   ArchIncBackupCloseErr:  then the requested archive limit of ({0}) files was exceeded. Verify archive type and file retention settings.
               UniqueName = ""
               Exit Do
            End If
            UniqueName = ArchiveBuildName(FullPath, NewVersionNum, ArchiveType)

            If lAzureAgent IsNot Nothing Then
               ' The container name is the text before the first colon. For example,
               ' "backups:daily" gives "backups". Without a colon this throws, and the outer Catch
               ' attaches the error and rethrows.
               Dim lContainerNameIdx As Integer = FullPath.IndexOf(":"c)
               If lContainerNameIdx < 0 Then Throw New ApplicationException("Azure Container Name is missing. ")

               Dim lContainerName As String = FullPath.Substring(0, lContainerNameIdx)

               Dim lBlobFileName As String = AzureBlobStorage.BlobFileName(ActnPath, m_TaskRequest.Subfolder, UniqueName)
               If lAzureAgent.BlobExists(lContainerName, lBlobFileName) Then
                  Continue Do
               End If
               Exit Do
            ElseIf lS3Agent IsNot Nothing Then
               Dim lBucket As String = ""
               ' The bucket is the text before the first backslash, or the whole path when there
               ' is none. For example, "bucket\a\b" gives "bucket".
               Dim lFirstSlashIdx As Integer = FullPath.IndexOf("\"c)
               If lFirstSlashIdx = -1 Then lBucket = FullPath Else lBucket = FullPath.Substring(0, lFirstSlashIdx)
               Dim lS3FileName As String = AmazonS3.S3FileName(ActnPath, m_TaskRequest.Subfolder, UniqueName)
               If lS3Agent.S3FileExists(lBucket, lS3FileName) Then Continue Do
               Exit Do
            End If

            ' A new file I/O item is created for each candidate and disposed in Finally, including
            ' on `Continue Do`. An exception is attached without being rethrown, so the loop moves
            ' on to the next version number.
            Dim lfileio As FileIOItem = Nothing
            Try
               lfileio = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
               With lfileio

                  If .FileExists(New SPIPathInfo(UniqueName)) Then Continue Do
                  Exit Do
               End With
            Catch ex As Exception
               SPI_AssertErrAttach(ex)
            Finally
               FileIOItem.DisposeFileIOClass(lfileio)
            End Try
         Loop


      Catch ex As Exception
         SPI_AssertErrAttach(ex)
         Throw
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try

      ' Reached only when no exception escaped, because the Catch block rethrows.
      ArchiveBuildUniqueName = UniqueName
   End Function

End Class
