Imports System.Threading
Imports MELRADEXFileIOShared

' The part of FileTask that its other files and the service call:
' its construction, its identity and state, how it is started on a pool thread and how other tasks
' hand it requests, and its Dispose.
Partial Friend Class FileTask
  Private ReadOnly m_JobState As JobStateItem
  ''' <summary>Requests handed over by other tasks of this service (locked on itself).</summary>
  Private ReadOnly m_InterTaskRequestsQueue As New Queue(Of FileTaskRequest)
  ''' <summary>The copy-block task of the origin task when both tasks run in this service.</summary>
  Private m_OpensCopyBlockTask As CopyBlockTask
  Private m_LocalCopyBlockTask As CopyBlockTask
  Private WithEvents m_ProgressTimer As Timers.Timer
  Private m_NumberOfDestinations As Integer
  Private m_SourceIsFtp As Boolean
  Private m_HasFtpDest As Boolean
  Private m_FtpIsOnFileCatalyst As Boolean
  Private m_GeneratingNeeds As Boolean

  Friend Sub New(JobState As JobStateItem)
    ModuleName = "FileTask"
    m_JobState = JobState
    m_TaskId = Guid.NewGuid()
    m_LockCopyDests = New DorleTra.MELRADEXMutexTraced("LockCopyDests")
    m_DeltaProgressLock = New Object
    m_LockFileCopyStatus = New Object
    m_FileCopyStatus = New FileActionStatus
    m_CopyRemoteDests = New Dictionary(Of String, FileTaskRequest)(StringComparer.OrdinalIgnoreCase)
    m_CopyLocalFileIOItems = New Dictionary(Of Guid, FileIOItem)
    m_LockCopyLocalFileIOItems = New DorleTra.MELRADEXReaderWriterLockSlim("LockCopyLocalFileIOItems", LockRecursionPolicy.SupportsRecursion)
    m_BackgroundDestWriterPauseRequesters = New Dictionary(Of String, PauseResumeState)(StringComparer.OrdinalIgnoreCase)
    m_BackgroundDestWriterPause = New ManualResetEvent(True)
    m_DeltaNeedsQueue = New Dictionary(Of Guid, DeltaRequestState)
    m_DeltaNeedsQueueLock = New Object
    m_DeltaNeedsAvailable = New ManualResetEvent(False)
    m_DeltaBufferQueue = New SortedDictionary(Of DeltaBufferQueueKey, FileTaskRequest)
    m_DeltaBufferAvailable = New ManualResetEvent(False)
    m_InterTaskRequestQueueAvailable = New ManualResetEvent(False)
    m_CopyBlockServicesToPing = New Dictionary(Of String, CopyBlockServiceToPing)(StringComparer.OrdinalIgnoreCase)
    m_UdpCopyBlocks = New SortedList(Of Integer, FileBuffer)
    m_BlocksBeforeAck = 16
    ' The largest block SetBlocksize allows (value ours: the 512K it uses where the job sets none;
    ' only Azure's larger blocks go beyond it).
    m_MaxDataBlksize = 524288
  End Sub

  Friend ReadOnly Property TaskId As Guid
    Get
      Return m_TaskId
    End Get
  End Property

  Friend ReadOnly Property JobState As JobStateItem
    Get
      Return m_JobState
    End Get
  End Property

  ''' <summary>The request the task is working on.</summary>
  Friend ReadOnly Property CurrentFileTaskRequest As FileTaskRequest
    Get
      Return m_TaskRequest
    End Get
  End Property

  ''' <summary>The pool thread that runs the task (set by the thread before each request).</summary>
  Friend Property ThreadPoolClass As ThreadPoolItem

  ''' <summary>The block size of this task's copies (SetBlocksize chooses it per request).</summary>
  Friend Property DataBlockSize As Integer

  Friend Property CancelAction As Boolean
    Get
      Return m_CancelAction
    End Get
    Set(value As Boolean)
      m_CancelAction = value
    End Set
  End Property

  Friend ReadOnly Property FileCopyStatus As FileActionStatus
    Get
      Return m_FileCopyStatus
    End Get
  End Property

  ''' <summary>The destinations a copy still writes to: the remote ones and the local one.</summary>
  Private ReadOnly Property NumberOfCopyDestinations As Integer
    Get
      Return m_CopyRemoteDests.Count + If(m_CopyLocalDest Is Nothing, 0, 1)
    End Get
  End Property

  ''' <summary>A path's full name in the task's request.</summary>
  Private Function FullPath(Path As ActionPath) As String
    Return m_TaskRequest.FullPath(Path.IdxPath)
  End Function

  ''' <summary>Takes the request and runs it on a thread of the job's pool.</summary>
  Friend Sub StartFileTaskThread(Request As FileTaskRequest)
    m_TaskRequest = Request
    ThreadPoolItem.StartTask(m_JobState.JobId, Me)
  End Sub

  ''' <summary>Queues a request from another task of this service for the inter-task thread.</summary>
  Friend Sub EnqueInterTaskRequest(Request As FileTaskRequest)
    SyncLock m_InterTaskRequestsQueue
      m_InterTaskRequestsQueue.Enqueue(Request)
    End SyncLock
    m_InterTaskRequestQueueAvailable.Set()
  End Sub

  ''' <summary>Stops whatever the task does for its job.</summary>
  Friend Sub CancelJobTask()
    CancelAction = True
    m_CancelThreads = True
    m_InterTaskRequestQueueAvailable.Set()
    m_DeltaNeedsAvailable.Set()
  End Sub

  ''' <summary>Disposes the delta copy's file items and the task's wait handles; the service's task pool lets the task go (FileTaskDisposed).</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If FileIOService.cFileIOService IsNot Nothing Then FileIOService.cFileIOService.FileTaskDisposed(TaskId)
    If m_CopyDeltaSource IsNot Nothing Then m_CopyDeltaSource.Dispose() : m_CopyDeltaSource = Nothing
    If m_CopyDeltaSeed IsNot Nothing Then m_CopyDeltaSeed.Dispose() : m_CopyDeltaSeed = Nothing
    For Each WaitHandle In {m_SeedBufferAvailable, m_SeedBufferCanAdd, m_BackgroundDestWriterPause, m_DeltaNeedsAvailable, m_InterTaskRequestQueueAvailable, m_DeltaBufferAvailable}
      If WaitHandle IsNot Nothing Then WaitHandle.Dispose()
    Next
  End Sub
End Class
