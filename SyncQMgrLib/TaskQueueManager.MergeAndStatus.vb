' Decides whether a newly arrived file task request can be folded into work that is already
' queued, running or finished, sizes the worker pool, and builds status snapshots of active and
' waiting requests. MergeRequestActions first looks for a queued match through FindRequest and,
' only when there is none, checks m_BusyRequests and then m_CompletedRequestQueue. It returns True
' when the new request needs no queue entry of its own. The two status methods read the busy,
' request and delayed queues while holding the LockJrnlQueues mutex. GetActiveFileCopyStatus asks
' remote services for live copy progress only after that mutex is released. Every routine pushes a
' routine id on entry and pops it in Finally, so the pair stays balanced even when an exception is
' rethrown.
Imports DorleTra
Imports SPIComServiceSetLib
Imports SPIFileIOShared
Imports SyncDBLib

Partial Public Class TaskQueueManager
  Implements IDisposable

  ''' <summary>
  ''' Backing field for MaxThreadPoolSize; zero or a negative value means no size has been chosen
  ''' yet, and the getter replaces it with a processor-based default.
  ''' </summary>
  Private _MaxThreadPoolSize As Integer

  ''' <summary>
  ''' Returns True only when the new request is fully covered by an existing request, so it needs no
  ''' queue entry of its own. Every Exit Function that runs before a True assignment leaves the
  ''' default False, so any mismatch means the caller must queue the request separately.
  ''' </summary>
  Private Function MergeRequestActions(ftRequest As FileTaskRequest) As Boolean
    Const cfName As String = "TaskQueueManager.MergeRequestActions"
    Dim RoutineId As Integer
    Try
      RoutineId = cSPI.SPI_RoutinePush(cfName, -2)
      ' Matching is by node id plus primary file name, ignoring case; the same key is compared
      ' case-insensitively against busy and completed requests below.
      Dim ftExisting As FileTaskRequest = FindRequest(ftRequest.NodeItemId, ftRequest.PrimaryFileName, False)

      ' Busy and completed requests are consulted only when nothing is queued for this file; the
      ' first busy or completed request with a matching key decides the outcome, and later ones
      ' are never examined.
      If ftExisting Is Nothing Then
        For Each requestBusy As FileTaskRequest In m_BusyRequests.Values
          Dim ftBusy As FileTaskRequest = requestBusy
          If ftBusy.NodeItemId = ftRequest.NodeItemId AndAlso
             ftBusy.PrimaryFileName.Equals(ftRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
            Dim eFileAction As FileTaskRequest.ActionRequests = ftBusy.FileAction
            ' A busy folder-content sync is compared by the action it forwards, so a plain file
            ' action can merge into a running folder sync that is performing that same action.
            If eFileAction = FileTaskRequest.ActionRequests.SyncFolderContent Then eFileAction = ftBusy.ForwardedFileAction
            If ftRequest.FileAction <> eFileAction OrElse
               ftRequest.SourcePathIdx <> ftBusy.SourcePathIdx Then
              If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("Matched busy request, but FileAction or Source is different. FileAction={0}, SourcePathIdx={1}. ",
                                                     ftRequest.FileAction, ftRequest.SourcePathIdx),
                                       True, True)
              End If
              Exit Function
            Else
              ' Each still-pending path of the new request must agree with the busy request's path
              ' at the same IdxPath on result, current and new attributes and, for files only, on
              ' both file sizes and both last-write times. For folders, size and time differences
              ' are ignored. A single difference rejects the merge.
              For Each ap As ActionPath In ftRequest.ActionPaths
                If ap.ActionResult = ActionPath.ActionResults.TaskPending AndAlso
                   (ap.ActionResult <> ftBusy.ActionPaths(ap.IdxPath).ActionResult OrElse
                    ap.SuperOpenParams.CurAttributes <> ftBusy.ActionPaths(ap.IdxPath).SuperOpenParams.CurAttributes OrElse
                     (Not ftBusy.IsFolder AndAlso
                      (ap.SuperOpenParams.CurFileSize <> ftBusy.ActionPaths(ap.IdxPath).SuperOpenParams.CurFileSize OrElse
                      ap.SuperOpenParams.NewFileSize <> ftBusy.ActionPaths(ap.IdxPath).SuperOpenParams.NewFileSize OrElse
                      ap.SuperOpenParams.NewLastWriteTime <> ftBusy.ActionPaths(ap.IdxPath).SuperOpenParams.NewLastWriteTime OrElse
                      ap.SuperOpenParams.CurLastWriteTime <> ftBusy.ActionPaths(ap.IdxPath).SuperOpenParams.CurLastWriteTime)) OrElse
                    ap.SuperOpenParams.NewAttributes <> ftBusy.ActionPaths(ap.IdxPath).SuperOpenParams.NewAttributes) Then
                  If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Busy request found, but path action is different. ActionResult={0}, IdxPath={1}. ",
                                                         ap.ActionResult, ap.IdxPath),
                                           True, True)
                  End If
                  Exit Function
                End If
              Next
              If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("Request merged into Busy request. NodeItemId={0}, FileName={1}. ",
                                                     ftRequest.NodeItemId, ftRequest.PrimaryFileName),
                                       True, True)
              End If
              ' Nothing is copied into the busy request; the new request is simply dropped because
              ' the running task already performs identical work.
              MergeRequestActions = True
              Exit Function
            End If
          End If
        Next
        ' Completed requests can absorb the new one only if each of its pending paths was
        ' completed with the same new attributes and, for files, the same new size and last-write
        ' time; a completed path in any other state rejects the merge.
        For Each ftCompleted As FileTaskRequest In m_CompletedRequestQueue
          If ftCompleted.NodeItemId = ftRequest.NodeItemId AndAlso
             ftCompleted.PrimaryFileName.Equals(ftRequest.PrimaryFileName, StringComparison.InvariantCultureIgnoreCase) Then
            If ftRequest.FileAction <> ftCompleted.FileAction OrElse
               ftRequest.SourcePathIdx <> ftCompleted.SourcePathIdx Then
              If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("Completed request found, but FileAction or Source is different. FileAction={0}, SourcePathIdx={1}. ",
                                                     ftRequest.FileAction, ftRequest.SourcePathIdx),
                                       True, True)
              End If
              Exit Function
            Else
              For Each ap As ActionPath In ftRequest.ActionPaths
                If ap.ActionResult = ActionPath.ActionResults.TaskPending AndAlso
                   (ftCompleted.ActionPaths(ap.IdxPath).ActionResult <> ActionPath.ActionResults.TaskCompleted OrElse
                    ap.SuperOpenParams.NewAttributes <> ftCompleted.ActionPaths(ap.IdxPath).SuperOpenParams.NewAttributes OrElse
                    Not ftCompleted.IsFolder AndAlso
                      (ap.SuperOpenParams.NewFileSize <> ftCompleted.ActionPaths(ap.IdxPath).SuperOpenParams.NewFileSize OrElse
                       ap.SuperOpenParams.NewLastWriteTime <> ftCompleted.ActionPaths(ap.IdxPath).SuperOpenParams.NewLastWriteTime)) Then
                  If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Completed request found, but path action is different. Completed ActionResult={0}. ",
                                                         ftCompleted.ActionPaths(ap.IdxPath).ActionResult),
                                           True, True)
                  End If
                  Exit Function
                End If
              Next
              If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("Request merged into Completed request. NodeItemId={0}, FileName={1}. ",
                                                     ftRequest.NodeItemId, ftRequest.PrimaryFileName),
                                       True, True)
              End If
              MergeRequestActions = True
              Exit Function
            End If
          End If
        Next
      Else
        ' FTP paths and local paths are not mixed in one request. If only one of the two requests
        ' has an FTP path, the merge fails at once. If both do, any pending non-FTP path in either
        ' request also blocks it. Null path entries are skipped.
        If ftRequest.HasFtpActionPath OrElse ftExisting.HasFtpActionPath Then
          ' if either has ftp check if they're mixed
          Dim UnableToMergeFtpMismatch As Boolean = (Not ftRequest.HasFtpActionPath OrElse Not ftExisting.HasFtpActionPath)
          If Not UnableToMergeFtpMismatch Then
            ' even if both have ftp they may not be mixed
            ' if both have mix of ftp and local then it's OK to merge
            For Each syncPathAction In ftRequest.ActionPaths
              If syncPathAction IsNot Nothing AndAlso
                 Not syncPathAction.IsFTP AndAlso
                 syncPathAction.ActionResult = ActionPath.ActionResults.TaskPending Then
                UnableToMergeFtpMismatch = True
                Exit For
              End If
            Next
            If Not UnableToMergeFtpMismatch Then
              For Each syncPathAction In ftExisting.ActionPaths
                If syncPathAction IsNot Nothing AndAlso
                   Not syncPathAction.IsFTP AndAlso
                   syncPathAction.ActionResult = ActionPath.ActionResults.TaskPending Then
                  UnableToMergeFtpMismatch = True
                  Exit For
                End If
              Next
            End If
          End If
          If UnableToMergeFtpMismatch Then
            If cSPI.cSPILog.LogIsActive Then
              cSPI.cSPILog.InsertMsg(String.Format("Unable to merge Requests due to mix of Ftp and non-Ftp paths. NodeItemId={0}, FileName={1}. ",
                                                   ftRequest.NodeItemId, ftRequest.PrimaryFileName),
                                     True, True)
            End If
            Exit Function
          End If
        End If
        ' Merging into a queued request needs the same action, the same source index and the same
        ' number of paths; this lets paths be swapped by IdxPath without resizing either array.
        If ftRequest.FileAction = ftExisting.FileAction AndAlso
           ftRequest.SourcePathIdx = ftExisting.SourcePathIdx AndAlso
           ftRequest.ActionPaths.Count = ftExisting.ActionPaths.Count Then
          ' backup action always in synced path
          For Each syncPathAction As ActionPath In ftRequest.ActionPaths
            With syncPathAction
              ' Code here indexes ftRequest.ActionPaths by .IdxPath, so each path's IdxPath is
              ' assumed to equal its position in the array; source paths and non-pending paths are
              ' left as the existing request has them.
              If ftRequest.ActionPaths(.IdxPath).ActionResult = ActionPath.ActionResults.TaskPending Then
                If Not ftRequest.ActionPaths(.IdxPath).IsSourcePath Then
                  For Each existingSyncPathAction As ActionPath In ftExisting.ActionPaths
                    ' For non-backup actions, a pending destination in the new request is refused
                    ' when any pending existing destination shares a destination-type bit with it,
                    ' meaning their bitwise And differs from Unknown. Backup actions skip this
                    ' test.
                    If Not existingSyncPathAction.IsSourcePath AndAlso
                       existingSyncPathAction.ActionResult = ActionPath.ActionResults.TaskPending AndAlso
                       Not ftRequest.FileAction = FileTaskRequest.ActionRequests.BackupFile AndAlso
                       (syncPathAction.DestinationTypeFlag And existingSyncPathAction.DestinationTypeFlag) <> ActionPath.DestinationTypeFlags.Unknown Then
                      If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(String.Format("Unable to merge Requests due to differing destination types. " &
                                                             "NodeItemId={0}, FileName={1}, DestinationTypeFlags={2}. ",
                                                             ftRequest.NodeItemId, ftRequest.PrimaryFileName, syncPathAction.DestinationTypeFlag.ToString),
                                               True, True)
                      End If
                      Exit Function
                    End If
                  Next
                  ' The existing request now holds the new request's ActionPath object at this
                  ' index. Paths replaced in earlier iterations stay replaced even if a later path
                  ' ends the function with False.
                  ftExisting.ActionPaths(.IdxPath) = syncPathAction
                End If
              End If
            End With
          Next
          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("Request merged into queued request. NodeItemId={0}, FileName={1}. ",
                                                 ftRequest.NodeItemId, ftRequest.PrimaryFileName),
                                   True, True)
          End If
          MergeRequestActions = True
          Exit Function
        Else
          If cSPI.cSPILog.LogIsActive Then
            cSPI.cSPILog.InsertMsg(String.Format("Unable to merge Requests due to different FileAction, source, or path count. FileAction={0}, SourcePathIdx={1}. ",
                                                   ftRequest.FileAction, ftRequest.SourcePathIdx),
                                     True, True)
          End If
          Exit Function
        End If
      End If
    Catch ex As Exception
      ' The exception is attached to the error trace and rethrown, so a failure never counts as a
      ' merge; Finally still pops the routine id.
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineId)
    End Try
  End Function

  ''' <summary>
  ''' The getter lazily sets a default of one thread per processor, capped at 16; on a 24-core
  ''' machine it yields 16. The setter clamps values to the range 0 to 32, so setting 40 stores 32.
  ''' Setting 0 or a negative value makes the next read fall back to the processor default.
  ''' </summary>
  Public Property MaxThreadPoolSize As Integer
    Get
      If Me._MaxThreadPoolSize <= 0 Then
        Me._MaxThreadPoolSize = Environment.ProcessorCount
        If Me._MaxThreadPoolSize > 16 Then Me._MaxThreadPoolSize = 16
      End If
      ' When the recalculation time has passed, the next-time stamp is first pushed far into the
      ' future, so only one ComputeMaxThreads task is started until that stamp is reset. The
      ' getter returns the current value without waiting for the background task.
      If Date.UtcNow >= Me.m_NextMaxThreadCalc Then
        Me.m_NextMaxThreadCalc = #12/31/2078#
        Task.Factory.StartNew(Sub() Me.ComputeMaxThreads())
      End If
      MaxThreadPoolSize = Me._MaxThreadPoolSize
    End Get
    Set(ByVal value As Integer)

      Me._MaxThreadPoolSize = value
      If Me._MaxThreadPoolSize > 32 Then
        Me._MaxThreadPoolSize = 32
      Else
        If Me._MaxThreadPoolSize < 0 Then Me._MaxThreadPoolSize = 0
      End If

    End Set
  End Property

  ''' <summary>
  ''' Fills StatusList with one entry per running non-copy request and appends live progress
  ''' reported by each source server of running copy requests. StatusList is created only when there
  ''' is something to add, except in the idle-transition case handled in Finally.
  ''' </summary>
  Public Sub GetActiveFileCopyStatus(ByRef StatusList As List(Of FileActionStatus))

    Const cfName As String = "TaskQueueManager.GetActiveFileCopyStatus"
    ' A Static local in an instance method keeps its value per instance between calls; it records
    ' whether the previous call returned any entries.
    Static LastReportedActive As Boolean
    Dim RoutineId As Integer

    Try
      RoutineId = cSPI.SPI_RoutinePush(cfName, -2)

      Dim CopySourceComServers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      ' populate status for active queued requests

      Try
        ' The mutex guards only the walk over m_BusyRequests; remote progress calls below run
        ' after it is released, so slow servers do not hold up queue changes.
        Me.LockJrnlQueues.WaitOne()

        For Each objRequest As FileTaskRequest In Me.m_BusyRequests.Values
          With objRequest
            ' Copy actions are not described locally; each distinct server name with a pending
            ' source path is gathered, and the HashSet ignores case, so that server's own progress
            ' report can be fetched later.
            If .IsCopyAction Then
              For idxPath As Integer = 0 To UBound(.ActionPaths)
                Dim thisActionPath = .ActionPaths(idxPath)
                If thisActionPath.ActionResult = ActionPath.ActionResults.TaskPending AndAlso
                  thisActionPath.IsSourcePath AndAlso
                  Not CopySourceComServers.Contains(thisActionPath.ComServerNameUpper) Then
                  CopySourceComServers.Add(thisActionPath.ComServerNameUpper)
                End If
              Next
            ElseIf (.Flags And 64) = 0 Then
              If StatusList Is Nothing Then
                StatusList = New List(Of FileActionStatus)
                StatusList.Capacity = 16
              End If
              Dim ActionStatus As New FileActionStatus
              ActionStatus.BytesCopied = 0
              ActionStatus.BytesTransmitted = 0
              ActionStatus.FileSize = 0
              ActionStatus.SourceRoot = ""
              Dim lstDestRoots As New List(Of String)

              For idxPath As Integer = 0 To UBound(.ActionPaths)
                With .ActionPaths(idxPath)
                  If .IsSourcePath Then
                    ActionStatus.SourceRoot = String.Format("[{0}]{1}", .ComServerName, .RootPath)
                  Else
                    If .ActionResult = ActionPath.ActionResults.TaskPending Then
                      lstDestRoots.Add(String.Format("[{0}]{1}", .ComServerName, .RootPath))
                    End If
                  End If
                End With
              Next
              ' Requests without a source path show their first pending destination as the source.
              ' Those with neither a source nor a pending destination produce no entry.
              If Len(ActionStatus.SourceRoot) = 0 Then
                If lstDestRoots.Count = 0 Then
                  Continue For
                End If
                ActionStatus.SourceRoot = lstDestRoots.Item(0)
              End If
              ActionStatus.DestRoots = lstDestRoots.ToArray
              ActionStatus.FileAction = .FileAction
              ' Folder-content syncs are shown with the action they forward, which matches the
              ' comparison made in MergeRequestActions.
              If .FileAction = FileTaskRequest.ActionRequests.SyncFolderContent Then
                ActionStatus.FileAction = .ForwardedFileAction
              End If
              ActionStatus.FileName = .PrimaryFileName
              ActionStatus.StartTime = .TaskStartTime
              ActionStatus.SubFolder = .Subfolder
              If .IsFolder Then ActionStatus.Flags = ActionStatus.Flags Or FileActionStatus.FileActionFlags.Folder
              StatusList.Add(ActionStatus)
            End If
          End With
        Next
      Catch ex As Exception
        Throw
      Finally
        Me.LockJrnlQueues.ReleaseMutex()
      End Try

      For Each CopySourceServer As String In CopySourceComServers
        Dim CopySourceComServiceItem As ComServiceItem = Me.m_ComServiceSet.FindServiceByComputerName(CopySourceServer)
        ' This message is written even when logging is inactive, because it is not guarded by
        ' LogIsActive.
        If CopySourceComServiceItem Is Nothing Then
          cSPI.cSPILog.InsertMsg(String.Format("Failed to find ComServiceItem Id={0}", CopySourceServer),
                                 True, True)
        Else
          With CopySourceComServiceItem
            If .FileIOConnected Then
              ' A failure on one server is recorded and swallowed, so the remaining servers still
              ' report their progress.
              Try
                Dim CopyProgress() As FileActionStatus = .GetCopyProgress()
                If CopyProgress IsNot Nothing Then
                  If StatusList Is Nothing Then
                    StatusList = New List(Of FileActionStatus)
                    ' Capacity is sized from the first server's array only when the list is
                    ' created here; later servers grow it as usual.
                    StatusList.Capacity = CopyProgress.Length
                  End If
                  For idxProgress As Integer = 0 To UBound(CopyProgress)
                    Dim ActionStatus As FileActionStatus = CopyProgress(idxProgress)
                    StatusList.Add(CopyProgress(idxProgress))
                  Next
                End If
              Catch ex As Exception
                cSPI.SPI_ErrAttach(0, , True, , , , , , ex)
              End Try
            End If
          End With
        End If
      Next

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      ' On the first idle call after an active one, the caller receives an empty list rather than
      ' Nothing, which signals that activity ended. For example, the sequence active, idle, idle
      ' returns entries, then an empty list, then Nothing.
      If LastReportedActive Then
        If StatusList Is Nothing OrElse StatusList.Count = 0 Then
          LastReportedActive = False
          If StatusList Is Nothing Then StatusList = New List(Of FileActionStatus)
        End If
      Else
        If StatusList IsNot Nothing AndAlso StatusList.Count > 0 Then
          LastReportedActive = True
        End If
      End If

      cSPI.SPI_RoutinePop(RoutineId)
    End Try
  End Sub ' GetActiveFileCopyStatus

  ''' <summary>
  ''' Builds up to 20 status entries for requests that are still waiting, taking them from
  ''' m_RequestQueue first and then from m_DelayedRequestQueue. The ByRef LastQueueCount and
  ''' LastQueuedPath carry state between calls, and the list is rebuilt only when either of them no
  ''' longer matches the queues.
  ''' </summary>
  Public Sub GetQueuedEventStatus(ByRef StatusList As List(Of FileActionStatus), ByRef LastQueueCount As Integer, ByRef LastQueuedPath As String)

    Const cfName As String = "TaskQueueManager.GetQueuedEventStatus"
    Dim RoutineId As Integer

    Try
      RoutineId = cSPI.SPI_RoutinePush(cfName, -2)

      ' The mutex is held for the whole method and released in Finally, after the routine id is
      ' popped.
      Me.LockJrnlQueues.WaitOne()

      ' The count leaves out only folder requests named by the temp-folder constant; the loops
      ' below skip entries by that name whether or not they are folders.
      Dim CountToReport As Integer = (From r In m_RequestQueue.Values
                                      Where Not r.IsFolder OrElse r.PrimaryFileName <> SureSyncTempFolder
                                      Select r.QID).Count

      CountToReport += (From r In m_DelayedRequestQueue
                        Where Not r.IsFolder OrElse r.PrimaryFileName <> SureSyncTempFolder
                        Select r.QID).Count

      Dim TotalQueued As Integer = m_RequestQueue.Count + m_DelayedRequestQueue.Count
      If cSPI.cSPILog.LogIsActive Then
        cSPI.cSPILog.InsertMsg(String.Format("TotalQueued={0:n0}, CountToReport={1:n0}, m_DelayedRequestQueue.Count={2:n0}",
                                             TotalQueued, CountToReport, m_DelayedRequestQueue.Count),
                             True, True)
      End If
      ' When the reportable count and the key of the first queued request both match the caller's
      ' saved values, nothing is rebuilt and StatusList is left as the caller passed it.
      If LastQueueCount <> CountToReport OrElse
        (m_RequestQueue.Count > 0 AndAlso
        LastQueuedPath <> (m_RequestQueue.Values(0).NodeItemId + m_RequestQueue.Values(0).PrimaryFileName)) Then

        For Each kvp As KeyValuePair(Of String, FileTaskRequest) In m_RequestQueue
          Dim objRequest As FileTaskRequest = kvp.Value

          If objRequest.PrimaryFileName <> SureSyncTempFolder Then
            If StatusList Is Nothing Then
              StatusList = New List(Of FileActionStatus)
              ' Capacity is the smaller of the reportable count and the 20-entry cap; with a count
              ' of 7 the list is sized to 7.
              If CountToReport >= 20 Then
                StatusList.Capacity = 20
              Else
                StatusList.Capacity = CountToReport
              End If
            End If
            With objRequest
              Dim ActionStatus As New FileActionStatus
              ActionStatus.BytesCopied = 0
              ActionStatus.BytesTransmitted = 0
              ActionStatus.FileSize = 0
              Dim lstDestRoots As New List(Of String)

              For idxPath As Integer = 0 To UBound(.ActionPaths)
                With .ActionPaths(idxPath)
                  ' Only pending paths are shown, so a request whose source path is no longer
                  ' pending reports no source root and a file size of zero.
                  If .ActionResult = ActionPath.ActionResults.TaskPending Then
                    If .IsSourcePath Then
                      ActionStatus.SourceRoot = String.Format("[{0}]{1}", .ComServerName, .RootPath)
                      If Not .SuperOpenParams Is Nothing Then
                        ActionStatus.FileSize = .SuperOpenParams.CurFileSize
                      End If
                    Else
                      lstDestRoots.Add(String.Format("[{0}]{1}", .ComServerName, .RootPath))
                    End If
                  End If
                End With
              Next

              ActionStatus.DestRoots = lstDestRoots.ToArray
              ActionStatus.FileAction = .FileAction
              ActionStatus.FileName = .PrimaryFileName
              ' Queued entries report when they are scheduled to run rather than an actual start
              ' time.
              ActionStatus.StartTime = .WhenToProcess
              ActionStatus.SubFolder = .Subfolder
              StatusList.Add(ActionStatus)
              If StatusList.Count >= 20 Then
                Exit For
              End If
            End With
          End If
        Next

        For Each objRequest As FileTaskRequest In m_DelayedRequestQueue
          ' The cap of 20 is shared by both queues. With 15 reportable requests in the main queue
          ' and 10 in the delayed queue, all 15 are listed, followed by the first 5 delayed ones.
          If StatusList IsNot Nothing AndAlso StatusList.Count >= 20 Then
            Exit For
          End If

          If objRequest.PrimaryFileName <> SureSyncTempFolder Then
            If StatusList Is Nothing Then
              StatusList = New List(Of FileActionStatus)
              If CountToReport >= 20 Then
                StatusList.Capacity = 20
              Else
                StatusList.Capacity = CountToReport
              End If
            End If
            With objRequest
              Dim ActionStatus As New FileActionStatus
              ActionStatus.BytesCopied = 0
              ActionStatus.BytesTransmitted = 0
              ActionStatus.FileSize = 0
              Dim lstDestRoots As New List(Of String)

              For idxPath As Integer = 0 To UBound(.ActionPaths)
                With .ActionPaths(idxPath)
                  If .ActionResult = ActionPath.ActionResults.TaskPending Then
                    If .IsSourcePath Then
                      ActionStatus.SourceRoot = String.Format("[{0}]{1}", .ComServerName, .RootPath)
                      If Not .SuperOpenParams Is Nothing Then
                        ActionStatus.FileSize = .SuperOpenParams.CurFileSize
                      End If
                    Else
                      lstDestRoots.Add(String.Format("[{0}]{1}", .ComServerName, .RootPath))
                    End If
                  End If
                End With
              Next

              ActionStatus.DestRoots = lstDestRoots.ToArray
              ActionStatus.FileAction = .FileAction
              ActionStatus.FileName = .PrimaryFileName
              ActionStatus.StartTime = .WhenToProcess
              ActionStatus.SubFolder = .Subfolder
              StatusList.Add(ActionStatus)
              If StatusList.Count >= 20 Then
                Exit For
              End If
            End With
          End If
        Next

        ' The saved key is the first main-queue entry's node id joined with its file name; it is
        ' cleared when nothing is reportable or the main queue is empty, so the next non-empty
        ' state always triggers a rebuild.
        LastQueueCount = CountToReport
        If LastQueueCount > 0 AndAlso m_RequestQueue.Count > 0 Then
          LastQueuedPath = m_RequestQueue.Values(0).NodeItemId + m_RequestQueue.Values(0).PrimaryFileName
        Else
          LastQueuedPath = ""
        End If
      End If

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      Throw
    Finally
      cSPI.SPI_RoutinePop(RoutineId)

      Me.LockJrnlQueues.ReleaseMutex()
    End Try
  End Sub ' GetQueuedEventStatus

End Class ' TaskQueueManager
