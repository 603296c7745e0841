Imports MELRADEXFileIOShared

''' <summary>
''' The destination side of a copy whose source task runs on another agent (missing from the first
''' commit; written from its callers in FileIOService and FileTask). The service keeps one per
''' origin file task and hands it the CopyBlock requests of that task; when the destination task
''' runs in this service, SetupForLocal joins the two and the requests go straight to it.
''' A task that sees no traffic for InactivityTimeout is cancelled and dropped.
''' </summary>
Friend Class CopyBlockTask
  Private Shared ReadOnly InactivityTimeout As TimeSpan = TimeSpan.FromMinutes(10)

  Public ReadOnly OriginFileTaskId As Guid
  Public ReadOnly JobDisplayId As String
  Public ReadOnly JobId As Guid
  Public ReadOnly JobState As JobStateItem
  Public ReadOnly SourceId As Guid
  Public CancelCopy As Boolean
  Public SkipInactivityCheck As Boolean
  Public LastActivityTime As DateTime = DateTime.UtcNow

  Private ReadOnly m_RequestComplete As Action(Of FileTaskRequest)
  Private m_LocalTask As FileTask
  Private m_LocalComplete As Action(Of FileTaskRequest)
  ''' <summary>Requests that came before a local task was joined; locked on itself.</summary>
  Private ReadOnly m_Pending As New Queue(Of FileTaskRequest)

  Public Sub New(OriginFileTaskId As Guid, JobDisplayId As String, RequestComplete As Action(Of FileTaskRequest),
                 LocalTask As FileTask, JobId As Guid, JobState As JobStateItem, Request As FileTaskRequest)
    Me.OriginFileTaskId = OriginFileTaskId
    Me.JobDisplayId = JobDisplayId
    m_RequestComplete = RequestComplete
    m_LocalTask = LocalTask
    Me.JobId = JobId
    Me.JobState = JobState
    If Request IsNot Nothing Then SourceId = Request.SourceId
  End Sub

  ''' <summary>Takes a CopyBlock request: to the joined local task, else it waits for one.</summary>
  Public Sub EnqueueBuffer(Request As FileTaskRequest, IsLocal As Boolean)
    LastActivityTime = DateTime.UtcNow
    If JobState IsNot Nothing Then JobState.LastJobReference = LastActivityTime
    Dim LocalTask As FileTask
    SyncLock m_Pending
      LocalTask = m_LocalTask
      If LocalTask Is Nothing Then m_Pending.Enqueue(Request) : Return
    End SyncLock
    LocalTask.EnqueInterTaskRequest(Request)
  End Sub

  ''' <summary>Joins the destination task of this service; waiting requests go to it now.</summary>
  Public Sub SetupForLocal(LocalTask As FileTask, LocalComplete As Action(Of FileTaskRequest))
    Dim Waiting As FileTaskRequest()
    SyncLock m_Pending
      m_LocalTask = LocalTask
      m_LocalComplete = LocalComplete
      Waiting = m_Pending.ToArray()
      m_Pending.Clear()
    End SyncLock
    For Each Request In Waiting
      LocalTask.EnqueInterTaskRequest(Request)
    Next
  End Sub

  Public Sub DropLocalReferences()
    SyncLock m_Pending
      m_LocalTask = Nothing
      m_LocalComplete = Nothing
    End SyncLock
  End Sub

  ''' <summary>Cancels and drops the task when it has been idle too long.</summary>
  Public Sub InactivityCheck()
    If SkipInactivityCheck OrElse CancelCopy Then Return
    If DateTime.UtcNow - LastActivityTime > InactivityTimeout Then
      CancelCopy = True
      FileIOService.cFileIOService.TerminateCopyBlockTask(OriginFileTaskId)
    End If
  End Sub
End Class
