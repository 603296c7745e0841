Imports MELRADEXFileIOShared

''' <summary>
''' The destination side of a copy whose source task runs on another agent (used by FileIOService
''' and FileTask). The service keeps one per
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

  ''' <summary>
  ''' Takes a CopyBlock request: to the joined local task. Without one, a block is written here to
  ''' the destination files that the remote open (OpenFiles) registered under the paths' FileIOGuids
  ''' and answered through RequestComplete, as the joined task answers it; any other request waits
  ''' for a local task.
  ''' </summary>
  Public Sub EnqueueBuffer(Request As FileTaskRequest, IsLocal As Boolean)
    LastActivityTime = DateTime.UtcNow
    If JobState IsNot Nothing Then JobState.LastJobReference = LastActivityTime
    Dim LocalTask As FileTask
    SyncLock m_Pending
      LocalTask = m_LocalTask
      If LocalTask Is Nothing AndAlso Request.FileAction <> FileTaskRequest.ActionRequests.CopyBlock Then m_Pending.Enqueue(Request) : Return
    End SyncLock
    If LocalTask Is Nothing Then WriteBlock(Request) Else LocalTask.EnqueInterTaskRequest(Request)
  End Sub

  Private Sub WriteBlock(Request As FileTaskRequest)
    Dim Buffer As FileBuffer = Request.Buffer
    For Each ap As ActionPath In If(Request.ActionPaths, {}).Where(Function(p) p IsNot Nothing AndAlso Not p.IsSourcePath AndAlso p.FileIOGuid <> Guid.Empty)
      Dim FileIO As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, Nothing)
      Dim BytesWritten, DataBytesWritten As Integer
      If Buffer Is Nothing OrElse FileIO Is Nothing OrElse Not FileIO.Write(Buffer.Buffer, Buffer.DataInBuffer, BytesWritten, DataBytesWritten, CType(Buffer.BlockType, FileBuffer.sectDescFlags),
                                                                            CInt(Buffer.SequenceNumber), Buffer.HeaderBytesInBuffer, (Buffer.BlockType And FileBuffer.SectionFlags.EndOfFile) <> 0,
                                                                            ap.DestLimitBytesPerMS, ap.ComServerNameUpper) Then
        ap.ActionResult = ActionPath.ActionResults.CopyError
        If FileIO IsNot Nothing Then ap.ResultEx = FileIO.LastMELRADEXException
      End If
    Next
    FileIOService.cFileIOService.ServiceSet.ReleaseBuffers(Request)
    Request.Buffer = Nothing
    Request.FileBuffers = Nothing
    Request.FileAction = FileTaskRequest.ActionRequests.CopyBlockComplete
    Request.DestinationFileTaskId = Request.OriginFileTaskId
    m_RequestComplete(Request)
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
