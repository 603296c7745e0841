' Cancels a running job and answers state queries about the task queues, mostly while holding the
' LockJrnlQueues mutex. CancelJob raises a terminate flag and asks each connected file IO service
' to abort its busy work, or counts that work as aborted when the service is offline. It then
' waits up to about ten seconds for the busy set to drain and calls ClearQueues, which empties the
' journal queue through ClearJrnlQueue and then every request collection. The QID checks scan the
' journal, request, delayed, completed and busy collections in turn, stop at the first hit, and
' report the QID as in use once termination has begun. The completion checks call ClearQueues and
' return True when termination has begun; nested calls such as AllTaskRequestsComplete into
' ClearQueues into ClearJrnlQueue each take and release the mutex again, which works because a
' Mutex is reentrant for the thread that owns it.
Imports System.Text
Imports System.Threading

Imports DorleTra
Imports MELRADEXFileIOShared
Imports MELRADEXComServiceSetLib

Partial Public Class TaskQueueManager
  Implements Global.System.IDisposable

  ''' <summary>
  ''' CancelRelationOnly picks which flag is raised: m_TerminatingRelation for a relation-level
  ''' cancel, or m_Terminating for the whole manager. CancelBusyTasks decides whether abort requests
  ''' go to the services and whether the drain poll below sleeps 500 or 2000 milliseconds between
  ''' checks.
  ''' </summary>
  Public Sub CancelJob(CancelRelationOnly As Boolean, Optional CancelBusyTasks As Boolean = True)
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.CancelJob", -2)
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg($"CancelRelationOnly={CancelRelationOnly}, CancelBusyTasks={CancelBusyTasks}", True, True)
      End If
      If CancelRelationOnly Then
        m_TerminatingRelation = True
      Else
        m_Terminating = True
      End If
      If CancelBusyTasks Then
        ' Signals the queued event before taking the lock, so threads blocked waiting for work can
        ' wake up and see the new terminate flag.
        m_RequestQueued.Set() 'Unblock the pending queueing threads
        Try
          LockJrnlQueues.WaitOne()
          ' The integer count is used as a Boolean, so any nonzero number of busy requests enters
          ' the block.
          If m_BusyRequests.Count Then
            Dim lAbortedServices As New List(Of String)
            For Each lRequest In m_BusyRequests.Values
              ' Servers are tracked by their upper-cased name, so only one cancel is sent per
              ' server, built from the first busy request found for it. Later busy requests on the
              ' same server send nothing from this loop.
              If Not lAbortedServices.Contains(lRequest.ComServerNameUpper) Then
                lAbortedServices.Add(lRequest.ComServerNameUpper)
                Dim lComServiceItem = m_ComServiceSet.FindServiceByComputerName(lRequest.ComServerName)
                ' With no file IO connection nothing can be sent, so the request is counted as
                ' aborted locally and the drain loop below is not held up waiting for it.
                If Not lComServiceItem.FileIOConnected Then
                  'No connection to Agent to send the abort.  Just abort the count here.
                  m_ComServiceSet.FileIORequestAborted(lRequest.RequestId)
                Else
                  'If a job is being run again from within SureSync.NEt, then we are deleting the _SureSync folders of the relation.
                  'If there are any outstanding deletes, then cancel the may be subsequently deleted by the _SureSync folder deletion.
                  'The reason for this kludge is that if any delete(s) remain that were queued but not processed and the _SureSync folder
                  'is deleted, we get stuck in a loop trying to delete the _SureSync folder.
                  Dim cancelRequest As MELRADEXFileIOShared.FileTaskRequest = lRequest.Clone(False, False, False)
                  ' The clone carries no paths, and its action is the combined Delete, Rename,
                  ' Copy and CopyReverse flags, so the service receives a request that names the
                  ' task but no files.
                  cancelRequest.ActionPaths = Nothing
                  cancelRequest.FileAction = FileTaskRequest.ActionRequests.DeleteFiles Or FileTaskRequest.ActionRequests.RenameFiles Or FileTaskRequest.ActionRequests.CopyFiles Or FileTaskRequest.ActionRequests.CopyFilesReverse
                  Try
                    lComServiceItem.FileIOFileTaskRequest(cancelRequest, False, 10000)
                  Catch xEx As Exception
                    ' A failed send is logged at Information severity and not rethrown. The
                    ' request is then counted as aborted, just as in the disconnected case.
                    cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.Information, 0, xEx, "")
                    m_ComServiceSet.FileIORequestAborted(lRequest.RequestId)
                  End Try
                End If
              End If
            Next
          End If
        Catch xEx As Exception
          Throw
        Finally
          ' Runs on every path, including the rethrow above, so the mutex is never left held by
          ' the cancel loop.
          LockJrnlQueues.ReleaseMutex()
        End Try
      End If
      If m_Terminating Then
        m_RequestQueued.Set() 'Unblock the pending queueing threads
        If m_PumpReqThread IsNot Nothing Then
          m_PumpReqThread.Join(TimeSpan.FromSeconds(10))
          ' The first Join's result is discarded, so the thread can be waited on for up to twenty
          ' seconds in total. The failure is logged only when the second wait also times out.
          If Not m_PumpReqThread.Join(TimeSpan.FromSeconds(10)) Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Failed to terminate PumpRequests thread. ", True, True)
          End If
        End If
      End If
      ' Sets a ten second UTC deadline for the busy set to drain, for example 12:00:00 gives a
      ' cutoff of 12:00:10, after which the remaining requests are logged and abandoned.
      Dim lAbortTime As DateTime = Date.UtcNow.AddSeconds(10)
      Dim lDlyAmt As Int16
      While True
        ' Each branch releases the mutex before it exits or sleeps, so the threads that complete
        ' busy requests can take the lock and remove entries while this loop waits.
        LockJrnlQueues.WaitOne()
        If m_BusyRequests.Count = 0 Then
          LockJrnlQueues.ReleaseMutex()
          Exit While
        ElseIf Date.UtcNow > lAbortTime Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            Dim Msg As New StringBuilder(4096)
            ' When logging is active, records the count and each stuck request's text so the
            ' abandoned work can be identified.
            Msg.AppendFormat("Aborting wait for task completion with m_BusyRequests.Count={0:n0}. ", m_BusyRequests.Count)
            For Each RequestTask As FileTaskRequest In m_BusyRequests.Values
              Msg.Append(vbCrLf)
              Msg.AppendLine(RequestTask.ToString)
            Next
            cMELRADEX.cMELRADEXLog.InsertMsg(Msg.ToString, True, True)
          End If
          LockJrnlQueues.ReleaseMutex()
          Exit While
        Else
          'Waiting for abort to complete
          LockJrnlQueues.ReleaseMutex()
          lDlyAmt = 500
          ' Without sent cancels, busy work has to finish on its own, so the poll interval is 2000
          ' milliseconds instead of 500.
          If Not CancelBusyTasks Then
            lDlyAmt = 2000
          End If
          cMELRADEX.MELRADEX_Sleep(lDlyAmt, True)
        End If
      End While
      ' Runs whether the drain succeeded or timed out, so any leftover busy or queued entries are
      ' discarded.
      ClearQueues(CancelRelationOnly)
      ' ClearQueues always sets m_TerminatingRelation to True, so it is lowered here once the
      ' relation has been cleared. m_Terminating is left set.
      m_TerminatingRelation = False
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Sub
  Public Sub AgentDropped(ServiceGuid As Guid)
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AgentDropped", -2)

    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Sub
  ''' <summary>
  ''' Holds the mutex across the entire reset, so no other thread sees a partly cleared set of
  ''' collections. The call to ClearJrnlQueue takes the same mutex again, which a Mutex allows for
  ''' its owning thread.
  ''' </summary>
  Private Sub ClearQueues(CancelRelationOnly As Boolean)
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ClearQueues", -2)
      LockJrnlQueues.WaitOne()

      ClearJrnlQueue()
      ' A relation-only clear leaves m_Terminating untouched, but m_TerminatingRelation is always
      ' raised. CancelJob lowers it again after this call.
      If Not CancelRelationOnly Then
        m_Terminating = True
      End If
      m_TerminatingRelation = True
      m_RequestQueue.Clear()
      m_DelayedRequestQueue.Clear()
      m_QueueIndexes.Clear()
      m_BusyFolderDeletesAndRenames.Clear()
      m_QueuedFolderDeletes.Clear()
      m_BusyFileIds.Clear()
      _BusyFileIds.Clear()
      ' After the local collections are emptied, CancelActiveRequests is given Nothing. Then the
      ' queued event is set so blocked threads wake and observe the raised flags and the empty
      ' queues.
      CancelActiveRequests(Nothing)
      m_RequestQueued.Set()
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      LockJrnlQueues.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Releases every journal work item before the dictionary is cleared. For an item whose release
  ''' returns True and which carries the LockFile flag, the file lock is released through the
  ''' ptrReleaseFileLock delegate and m_PendingLockCloses is decremented, keeping that counter
  ''' matched to the locks still open.
  ''' </summary>
  Private Sub ClearJrnlQueue()
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.ClearJrnlQueue", -2)
      LockJrnlQueues.WaitOne()

      For Each KVP As KeyValuePair(Of String, FileTaskRequest) In m_JrnlWorkQueue
        If ReleaseJrnlWorkItem(KVP.Value, False) Then
          If (KVP.Value.Flags And FileTaskRequest.FTRFlags.LockFile) Then
            ptrReleaseFileLock.Invoke(KVP.Value)
            m_PendingLockCloses -= 1
          End If
        End If
      Next
      m_JrnlWorkQueue.Clear()
      m_JrnlWorkQueueIndexes.Clear()
      ' Resetting the event after the clear makes threads that wait on JrnlWorkQueued block until
      ' new journal work is queued.
      JrnlWorkQueued.Reset()
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      LockJrnlQueues.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' An empty QID is never in use, and a terminating manager always reports True. Otherwise a match
  ''' in any scanned collection returns True at once, and False is the default result when nothing
  ''' matches.
  ''' </summary>
  Public Function QIDInUse(ftRequest As FileTaskRequest) As Boolean
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush($"TaskQueueManager.QIDInUse QID={ftRequest.QID.ToString}", -2)
      LockJrnlQueues.WaitOne()
      If ftRequest.QID = Guid.Empty Then
        QIDInUse = False
      ElseIf m_Terminating Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Terminating, so QIDInUse forced True.", True, True)
        Return True
      Else
        For Each request As FileTaskRequest In m_JrnlWorkQueue.Values
          ' The reference check skips ftRequest itself, so a request already sitting in a queue
          ' does not count as a conflict with itself.
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in JrnlWorkQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_RequestQueue.Values
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            ' A match counts unless it is a folder whose action is exactly DeleteFiles on
            ' SureSyncTempFolder. A pending delete of that temp folder therefore never blocks
            ' reuse of its QID.
            If Not request.IsFolder OrElse Not request.FileAction = FileTaskRequest.ActionRequests.DeleteFiles OrElse request.PrimaryFileName <> SureSyncTempFolder Then
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in RequestQueue. ", True, True)
              Return True
            End If
          End If
        Next
        For Each request As FileTaskRequest In m_DelayedRequestQueue
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            If Not request.IsFolder OrElse Not request.FileAction = FileTaskRequest.ActionRequests.DeleteFiles OrElse request.PrimaryFileName <> SureSyncTempFolder Then
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in DelayedRequestQueue. ", True, True)
              Return True
            End If
          End If
        Next
        For Each request As FileTaskRequest In m_CompletedRequestQueue
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in CompletedRequestQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_BusyRequests.Values
          ' Busy requests have no reference exclusion, so ftRequest reports its own QID as in use
          ' while it is running.
          If request.QID = ftRequest.QID Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in BusyRequest. ", True, True)
            Return True
          End If
        Next
      End If
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      LockJrnlQueues.ReleaseMutex()
    End Try
  End Function
  ''' <summary>
  ''' Scans in the same order as QIDInUse and adds to the caller's ByRef counters without resetting
  ''' them, so totals build up across calls. It pushes no routine entry of its own. Except in the
  ''' delayed queue, the first hit adds one to its counter and returns True.
  ''' </summary>
  Private Function QIDInUseCounts(ftRequest As FileTaskRequest, ByRef NumJrnlWorkQueue As Integer, ByRef NumRequestQueue As Integer,
               ByRef NumDelayedRequestQueue As Integer, ByRef NumCompletedRequestQueue As Integer,
               ByRef NumBusyRequest As Integer) As Boolean
    Try

      LockJrnlQueues.WaitOne()
      If ftRequest.QID = Guid.Empty Then
        QIDInUseCounts = False

      ElseIf m_Terminating Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Terminating, so QIDInUseCounts forced True.", True, True)
        Return True


      Else
        For Each request As FileTaskRequest In m_JrnlWorkQueue.Values
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            NumJrnlWorkQueue += 1
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_JrnlWorkQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_RequestQueue.Values
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            If Not request.IsFolder OrElse Not request.FileAction = FileTaskRequest.ActionRequests.DeleteFiles OrElse request.PrimaryFileName <> SureSyncTempFolder Then
              NumRequestQueue += 1
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_RequestQueue. ", True, True)
              Return True
            End If
          End If
        Next
        For Each request As FileTaskRequest In m_DelayedRequestQueue
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            If Not request.IsFolder OrElse Not request.FileAction = FileTaskRequest.ActionRequests.DeleteFiles OrElse request.PrimaryFileName <> SureSyncTempFolder Then
              ' Every delayed match is counted, but True is returned only when its subfolder or
              ' file name differs, compared case-insensitively. For example, two delayed entries
              ' for the same path add 2 to NumDelayedRequestQueue, and the scan then continues
              ' into the completed and busy collections.
              NumDelayedRequestQueue += 1
              If ftRequest.Subfolder.ToUpperInvariant() <> request.Subfolder.ToUpperInvariant() OrElse ftRequest.PrimaryFileName.ToUpperInvariant() <> request.PrimaryFileName.ToUpperInvariant() Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_DelayedRequestQueue. ", True, True)
                Return True
              End If
            End If
          End If
        Next
        For Each request As FileTaskRequest In m_CompletedRequestQueue
          If request.QID = ftRequest.QID AndAlso Not Object.ReferenceEquals(request, ftRequest) Then
            NumCompletedRequestQueue += 1
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_CompletedRequestQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_BusyRequests.Values
          If request.QID = ftRequest.QID Then
            NumBusyRequest += 1
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QIDInUseCounts QID in use in m_BusyRequests. ", True, True)
            Return True
          End If
        Next
      End If
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      LockJrnlQueues.ReleaseMutex()
    End Try
  End Function
  ''' <summary>
  ''' Matches on the Guid alone, with no reference exclusion and no temp-folder exemption. Unlike
  ''' the request overload, it also scans m_CompletedJrnlWork.
  ''' </summary>
  Public Function QIDInUse(QID As Guid) As Boolean
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush($"TaskQueueManager.QIDInUse QID={QID.ToString}", -2)
      LockJrnlQueues.WaitOne()
      If QID = Guid.Empty Then
        Return False
      ElseIf m_Terminating Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Terminating, so QIDInUse forced True.", True, True)
        Return True
      Else
        For Each request As FileTaskRequest In m_JrnlWorkQueue.Values
          If request.QID = QID Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in JrnlWorkQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_RequestQueue.Values
          If request.QID = QID Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in RequestQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_DelayedRequestQueue
          If request.QID = QID Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in DelayedRequestQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_CompletedJrnlWork
          If request.QID = QID Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in CompletedJrnlWork. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_CompletedRequestQueue
          If request.QID = QID Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in CompletedRequestQueue. ", True, True)
            Return True
          End If
        Next
        For Each request As FileTaskRequest In m_BusyRequests.Values
          If request.QID = QID Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"QID in use in BusyRequest. ", True, True)
            Return True
          End If
        Next
      End If
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      LockJrnlQueues.ReleaseMutex()
    End Try
  End Function
  ''' <summary>
  ''' Returns True when termination is under way, after clearing every queue, or when no queue
  ''' indexes remain. When indexes remain, True comes only if the busy, sent-to-service, request,
  ''' delayed and completed counts are all zero; otherwise the default False is returned.
  ''' </summary>
  Public Function AllTaskRequestsComplete() As Boolean
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AllTaskRequestsComplete", -2)
      LockJrnlQueues.WaitOne()
      If m_Terminating Then
        ClearQueues(False)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg("Forcing AllTaskRequestsComplete=True because Terminating=True", True, True)
        End If
        Return True
      ElseIf m_QueueIndexes.Count > 0 Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndexes={0:n0}, JrnlWorkQueueIndexes={1:n0}, JrnlWorkQueue={2:n0}, CompletedJrnlWork={3:n0}, BusyRequests={4:n0}", m_QueueIndexes.Count, m_JrnlWorkQueueIndexes.Count, m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count, m_BusyRequests.Count) _
                                & vbCrLf & String.Format("SentToService={0:n0}, DelayedRequestQueue={1:n0}, RequestQueue={2:n0}, CompletedRequestQueue={3:n0}", m_SentToServiceCount, m_DelayedRequestQueue.Count, m_RequestQueue.Count, m_CompletedRequestQueue.Count), True, True)
        End If
          If m_BusyRequests.Count = 0 AndAlso m_SentToServiceCount = 0 AndAlso m_RequestQueue.Count = 0 AndAlso m_DelayedRequestQueue.Count = 0 AndAlso m_CompletedRequestQueue.Count = 0 Then
            Dim Msg As New StringBuilder(1024)
            With Msg
              ' In that case the leftover index entries belong to no pending work, so each key and
              ' value is written to the log as unexpected before the method reports completion.
              For Each lPair In m_QueueIndexes
                .Append("Unexpected QueueIndex Key=")
                .Append(lPair.Key)
                .Append(", Value=")
                .Append(lPair.Value)
                .Append(vbCrLf)
              Next
              If Msg.Length > 0 AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(Msg.ToString, True, True)
              End If
            End With
            AllTaskRequestsComplete = True
          End If
      Else
        AllTaskRequestsComplete = True
      End If
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      LockJrnlQueues.ReleaseMutex()
    End Try
  End Function
  ''' <summary>
  ''' Only m_JrnlWorkQueue decides the answer. Completed journal work is logged but does not keep
  ''' the method returning False.
  ''' </summary>
  Public Function AllJrnlRequestsComplete() As Boolean
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AllJrnlRequestsComplete", -2)
      LockJrnlQueues.WaitOne()
      If m_Terminating Then
        ClearQueues(False)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg("Forcing AllJrnlRequestsComplete=True because Terminating=True", True, True)
        End If
        Return True
      Else
        If m_JrnlWorkQueue.Count > 0 Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueue.Count={0:n0}, CompletedJrnlWork.Count={1:n0} ", m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count), True, True)
          End If
          Return False
        Else
          AllJrnlRequestsComplete = True
        End If
      End If
    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      LockJrnlQueues.ReleaseMutex()
    End Try
  End Function
  ''' <summary>
  ''' Returns the first request whose NodeItemId matches exactly and whose primary file name matches
  ''' case-insensitively, searching the request queue, then the delayed queue, then busy requests
  ''' only when IncludeBusy is set. It takes no lock of its own, and Nothing is returned when no
  ''' request matches.
  ''' </summary>
  Private Function FindRequest(NodeItemId As String, FileName As String, IncludeBusy As Boolean) As FileTaskRequest
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.FindRequest", -2)
      ' The name is upper-cased once here, so each comparison only has to upper-case the stored
      ' name.
      FileName = FileName.ToUpperInvariant()
      For Each request As FileTaskRequest In m_RequestQueue.Values
        If request.NodeItemId = NodeItemId AndAlso request.PrimaryFileName.ToUpperInvariant() = FileName Then
          Return request
        End If
      Next
      For Each request As FileTaskRequest In m_DelayedRequestQueue
        If request.NodeItemId = NodeItemId AndAlso request.PrimaryFileName.ToUpperInvariant() = FileName Then
          Return request
        End If
      Next
      If IncludeBusy Then
        For Each request As FileTaskRequest In m_BusyRequests.Values
          If request.NodeItemId = NodeItemId AndAlso request.PrimaryFileName.ToUpperInvariant() = FileName Then
            Return request
          End If
        Next
      End If

    Catch xEx As Exception
      MELRADEX_AssertErrAttach(xEx, "", "")
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Function
End Class
