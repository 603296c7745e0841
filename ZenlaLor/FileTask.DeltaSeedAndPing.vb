' Batches outgoing delta blocks into requests for a destination task, keeps remote copy-block
' services alive with a periodic ping, runs starting and ending scripts, and reacts to lost
' connections. It also feeds seed data to the delta process through a bounded producer/consumer
' queue. ReadDeltaSeedData runs asynchronously as the producer, and GetNextSeedDataBuffer is the
' consumer. The two hand off through m_SeedBufferQueue, m_SeedBufferAvailable and
' m_SeedBufferCanAdd. The ping timer and ConnectionLost both take the m_LockCopyDests mutex before
' touching shared copy-destination state, so they do not interleave with each other or with other
' holders of that mutex.
Imports System.IO
Imports System.Threading
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared

Partial Friend Class FileTask
   Implements IDisposable

   ''' <summary>
   ''' Seed buffers read ahead by ReadDeltaSeedData and waiting for GetNextSeedDataBuffer. Every
   ''' access is made under SyncLock on this queue.
   ''' </summary>
   Private m_SeedBufferQueue As Queue(Of FileBuffer)

   ''' <summary>
   ''' Signaled by the producer after each enqueue and at its exit. Reset by the consumer once the
   ''' queue is empty, so the consumer blocks until more data arrives.
   ''' </summary>
   Private m_SeedBufferAvailable As ManualResetEvent

   ''' <summary>
   ''' Back-pressure gate for the producer. It is reset when the queue holds 10 buffers or more than
   ''' 1,000,000 bytes, and set again by the consumer after each dequeue.
   ''' </summary>
   Private m_SeedBufferCanAdd As ManualResetEvent

   ''' <summary>
   ''' Running total of DataInBuffer over the queued seed buffers. It is added to on enqueue and
   ''' subtracted on dequeue, under the queue lock.
   ''' </summary>
   Private m_SeedDataBytesQueued As Long

   ''' <summary>
   ''' When True, ReturnDeltaBlock collects several buffers into one DeltaBlock request. Otherwise
   ''' each buffer is sent in its own request.
   ''' </summary>
   Private m_CanSendMultipleDeltaBuffers As Boolean

   ''' <summary>
   ''' Checked by the seed producer and consumer loops so both stop promptly once the task is
   ''' cancelled.
   ''' </summary>
   Dim m_CancelAction As Boolean

   ''' <summary>
   ''' Event set by ConnectionLost to wake a paused background destination writer so it can fail
   ''' quickly.
   ''' </summary>
   Private m_BackgroundDestWriterPause As ManualResetEvent

   ''' <summary>
   ''' Lock object guarding m_DeltaNeedsQueue when its entries are modified.
   ''' </summary>
   Private m_DeltaNeedsQueueLock As Object

   ''' <summary>
   ''' Copy item whose DeltaClass.SeedFile is the file that ReadDeltaSeedData seeks in and reads
   ''' from.
   ''' </summary>
   Private m_CopyDeltaSeed As FileIOItem

   ''' <summary>
   ''' Queues Buffer into the pending DeltaBlock request for the destination in DeltaReqState, or
   ''' sends it at once when batching is off. Passing Nothing as Buffer flushes any pending request.
   ''' The request is routed to this task's own inter-task queue when the destination is this task,
   ''' otherwise to the remotes.
   ''' </summary>
   Friend Sub ReturnDeltaBlock(ByVal Buffer As FileBuffer, ByVal DeltaReqState As DeltaRequestState)

      Dim RoutineName As String = ModuleName & ".ReturnDeltaBlock"

      Dim Indx As Integer
      Dim RequestMsgSize As Integer
      Dim FileBuff As FileBuffer

      Try

         MELRADEXCommonSource.cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
         Indx = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

         ' Nothing to add and nothing pending to flush.
         If Buffer Is Nothing AndAlso DeltaReqState.DeltaFileRequest Is Nothing Then
            Exit Sub
         End If

         ' With a pending batched request, estimate its size including the new buffer: 256 bytes
         ' of overhead per buffer plus each buffer's length. For example, two queued 400,000-byte
         ' buffers plus a new 300,000-byte one gives 256+400,000+256+400,000+256+300,000 =
         ' 1,100,768. If DataBlockSize were 1,048,576, the pending request would be flushed before
         ' the new buffer is added.
         If DeltaReqState.DeltaFileRequest IsNot Nothing Then

            If Buffer IsNot Nothing Then
               For Each FileBuff In DeltaReqState.DeltaFileRequest.FileBuffers
                  RequestMsgSize += 256
                  If FileBuff.Buffer IsNot Nothing Then
                     RequestMsgSize += FileBuff.Buffer.Length()
                  End If
               Next
               RequestMsgSize += 256

               If Buffer.Buffer IsNot Nothing Then
                  RequestMsgSize += Buffer.Buffer.Length()
               End If
            End If

            ' Flush when called with Nothing, or when adding Buffer would push the request over
            ' DataBlockSize. The new Buffer then starts a fresh request below.
            If Buffer Is Nothing OrElse RequestMsgSize > DataBlockSize Then

               If Buffer IsNot Nothing Then
                  'We send separate replies for each buffer if we are going to flush the buffers. It's simpler.
                  RequestDeltaBufferReply(DeltaReqState, DeltaReqState.DeltaFileRequest.FileBuffers(0))
               Else
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then
                     cMELRADEX.cMELRADEXLog.InsertMsg("Flushing queued delta reply. ", True, True)
                  End If
               End If

               ' Same routing rule as the single-buffer path further down: local destination tasks
               ' get the request directly, others go through the file IO service.
               If DeltaReqState.DeltaFileRequest.DestinationFileTaskId = TaskId Then
                  EnqueInterTaskRequest(DeltaReqState.DeltaFileRequest)
               Else
                  FileIOService.cFileIOService.SendRequestToRemotes(DeltaReqState.DeltaFileRequest, Nothing, m_ParentSourceId, m_ParentSourceAgent, False)
               End If
               ' Clearing the pending request makes the next block start a new request with a new
               ' RequestId.
               DeltaReqState.DeltaFileRequest = Nothing
            End If
         End If

         If Buffer Is Nothing Then
            Exit Sub
         End If

         ' The receiver reads the buffer from its start.
         Buffer.BufferOffset = 0

         ' Build a new DeltaBlock request addressed to the destination task, service and server
         ' held in DeltaReqState. The origin and job fields are copied from this task's own
         ' request.
         If DeltaReqState.DeltaFileRequest Is Nothing Then
            DeltaReqState.DeltaFileRequest = New FileTaskRequest(0)
            With DeltaReqState.DeltaFileRequest
               .RequestId = Guid.NewGuid()
               .FileAction = FileTaskRequest.ActionRequests.DeltaBlock
               .DestinationFileTaskId = DeltaReqState.DestTaskId
               .ComServiceAccessName = DeltaReqState.DestServiceAccessName
               .ComServerName = DeltaReqState.DestComServerName
               .ServiceItem = Nothing
               .SourceId = Guid.Empty

               ' SourceId and ServiceItem are filled in only when the destination server is the
               ' parent source agent's server. Otherwise they stay Guid.Empty and Nothing.
               If .ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                  .SourceId = m_ParentSourceId
                  .ServiceItem = m_ParentSourceAgent
               End If

               .OriginFileTaskId = TaskId

               .ParentRequestId = m_TaskRequest.ParentRequestId  'Pass down the parent Request Id
               ' A top-level task has no parent id, so its own RequestId becomes the parent id for
               ' the requests it spawns.
               If .ParentRequestId = Guid.Empty Then .ParentRequestId = m_TaskRequest.RequestId

               .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
               .OriginComServerName = m_TaskRequest.ComServerName
               .JobDisplayId = m_TaskRequest.JobDisplayId
               .JobId = m_TaskRequest.JobId
            End With

         End If

         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Enqueuing buffer sequence number={0} for {1}, RequestId={2}", Buffer.SequenceNumber, DeltaReqState.DestComServerName, DeltaReqState.DeltaFileRequest.RequestId), True, True)
         End If

         If m_CanSendMultipleDeltaBuffers Then

            If DeltaReqState.DeltaFileRequest.FileBuffers Is Nothing Then
               DeltaReqState.DeltaFileRequest.FileBuffers = New List(Of FileBuffer)
            End If
            ' The HasRemoteOriginalData flag is cleared on each buffer that goes into a batched
            ' request.
            Buffer.BlockType = Buffer.BlockType And Not FileBuffer.sectDescFlags.HasRemoteOriginalData
            DeltaReqState.DeltaFileRequest.FileBuffers.Add(Buffer)

         Else

            ' Single-buffer mode: reply, attach the buffer and send immediately, leaving nothing
            ' pending.
            RequestDeltaBufferReply(DeltaReqState, Buffer)
            DeltaReqState.DeltaFileRequest.Buffer = Buffer

            If DeltaReqState.DestTaskId = TaskId Then
               EnqueInterTaskRequest(DeltaReqState.DeltaFileRequest)
            Else
               FileIOService.cFileIOService.SendRequestToRemotes(DeltaReqState.DeltaFileRequest, Nothing, m_ParentSourceId, m_ParentSourceAgent, False)
            End If
            DeltaReqState.DeltaFileRequest = Nothing

         End If


      Catch ex As Exception
         MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(Indx)
      End Try

   End Sub

   ''' <summary>
   ''' Timer handler that pings every registered copy-block service once per tick. It holds
   ''' m_LockCopyDests for the whole tick, disables the timer while it works, and drops any service
   ''' whose ping throws.
   ''' </summary>
   Private Sub m_CopyBlockPingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_CopyBlockPingTimer.Elapsed

      Dim CurServicePing As CopyBlockServiceToPing
      Dim ServicesPinged As HashSet(Of String)
      Dim Item As CopyBlockServiceToPing

      Try
         cMELRADEX.LogTaskId = Me.m_TaskRequest.JobDisplayId
         m_LockCopyDests.WaitOne()
         ' The timer may have been torn down while this tick was waiting on the mutex. Finally
         ' still releases the mutex on this exit.
         If m_CopyBlockPingTimer Is Nothing Then
            Exit Sub
         End If

         ' Disabled so a slow round of pings cannot overlap the next tick. Finally re-enables it.
         m_CopyBlockPingTimer.Enabled = False

         If m_CopyBlockServicesToPing.Count = 0 Then Exit Sub

         ServicesPinged = New HashSet(Of String)

         ' Each pass picks one service not yet pinged this tick, and the SyncLock is held only
         ' while picking. The network call is made outside the lock. The loop ends when a pass
         ' finds no unpinged service left.
         Do
            CurServicePing = Nothing
            SyncLock m_CopyBlockServicesToPing
               For Each Item In m_CopyBlockServicesToPing.Values
                  If Item.SourceId <> Guid.Empty Then
                     ' Services whose AgentVersion is below this minimum have their SourceId
                     ' cleared and are switched to direct connect before being pinged.
                     Dim MinVersionSupportsSourceId As Integer = cMELRADEX.BytesToInt({7, 2, 2, 23})
                     If Item.ComService.AgentVersion < MinVersionSupportsSourceId Then
                        Item.ComService.AttemptDirectConnect = True
                        Item.SourceId = Guid.Empty
                     End If
                  End If
                  If ServicesPinged.Contains(Item.Key) = False Then
                     CurServicePing = Item
                     Exit For
                  End If
               Next
            End SyncLock

            If CurServicePing IsNot Nothing Then
               Try
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then
                     cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileIOPingCopyBlockTask TaskId={0}, SourceId={1}", m_TaskId, CurServicePing.SourceId), True, True)
                  End If

                  ' The key is recorded before the call, so a service that fails is still not
                  ' picked again in this tick.
                  ServicesPinged.Add(CurServicePing.Key)
                  CurServicePing.ComService.FileIOPingCopyBlockTask(m_TaskId, m_TaskRequest.JobId, CurServicePing.SourceId)
                  ' A successful ping counts as recent activity for the job.
                  JobState.LastJobReference = DateTime.UtcNow
               Catch ex As Exception
                  ' Something Failed 
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then
                     cMELRADEX.cMELRADEXLog.InsertMsg("Removing failed CopyBlockServiceToPing item from m_CopyBlockServicesToPing", True, True)
                  End If

                  SyncLock m_CopyBlockServicesToPing
                     ' After removal the loop still continues, because CurServicePing is non-null,
                     ' and goes on to the remaining services.
                     m_CopyBlockServicesToPing.Remove(CurServicePing.Key)
                  End SyncLock

               End Try
            End If
         Loop While CurServicePing IsNot Nothing
      Catch ex As Exception

         MELRADEXCommonSource.MELRADEX_AssertNotify(ex, "", "")

      Finally

         If m_CopyBlockPingTimer IsNot Nothing Then
            ' Every tick after the first runs on a 30,000 ms (30 second) interval, whatever the
            ' timer started with.
            If m_CopyBlockPingTimer.Interval <> 30000 Then
               m_CopyBlockPingTimer.Interval = 30000
            End If
            m_CopyBlockPingTimer.Enabled = True
         End If
         m_LockCopyDests.ReleaseMutex()
         cMELRADEX.ThreadRelease()
      End Try

   End Sub


   ''' <summary>
   ''' Readies a request object for being sent again to a destination. It gets a new RequestId, its
   ''' previous errors are cleared, and the parent and origin fields are set from this task's
   ''' request.
   ''' </summary>
   Private Sub PrepDestinationRequest(ByVal ftRequest As FileTaskRequest)

      Dim ActionPath As ActionPath

      With ftRequest

         .RequestId = Guid.NewGuid()
         .ex = Nothing
         .exData = Nothing

         .ParentRequestId = m_TaskRequest.ParentRequestId  'Pass down the parent Request Id
         If .ParentRequestId = Guid.Empty Then .ParentRequestId = m_TaskRequest.RequestId

         .OriginFileTaskId = TaskId
         .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
         .OriginComServerName = m_TaskRequest.ComServerName

         If .ActionPaths IsNot Nothing Then
            For Each ActionPath In .ActionPaths
               If ActionPath IsNot Nothing Then
                  ActionPath.ResultEx = Nothing
                  ActionPath.ResultExData = Nothing
                  ' Action paths whose result is Unknown keep it. Every other result is reset to
                  ' NotYetProcessed so the destination processes the path again.
                  If ActionPath.ActionResult <> ActionPath.ActionResults.Unknown Then ActionPath.ActionResult = ActionPath.ActionResults.NotYetProcessed
               End If
            Next
         End If
      End With

   End Sub

   ''' <summary>
   ''' Runs the script named in PrimaryFileName, passing the two agent registration strings and the
   ''' job display id. Any failure is recorded with CreateTaskException instead of being thrown to
   ''' the caller.
   ''' </summary>
   Private Sub ProcessExecuteScript()

      Dim RoutineName As String = ModuleName & ".ProcessExecuteScript"

      Dim Index As Integer

      Try

         Dim ProgramName As String

         Index = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

         ' Scripts are refused outright when the job runs with a Windows credential.
         If JobState.UseWindowsCredential = True Then
            Throw New DorleTra.MELRADEXException(MELRADEXCommonSource.cMELRADEX, Nothing, 0, "Remote scripts cannot be used with an interactive credential. They cannot be run from a SureSync Endpoint job. ", DorleTra.MELRADEXCommon.EventSeverity.ConfigError, DorleTra.MELRADEXCommon.EventCategory.RemoteCmdError, "")
         End If

         Dim AgentInfo1 As String = m_TaskRequest.AgentReg1
         Dim AgentInfo2 As String = m_TaskRequest.AgentReg2
         Dim JobDisplayId As String = JobState.JobDisplayId

         ProgramName = m_TaskRequest.PrimaryFileName

         Dim LaunchProc As New LaunchProcess

         ' Ending script: the script path extracted from the command string (space-delimited,
         ' environment variables expanded) must exist. The full ProgramName, with any arguments,
         ' is then launched on a background task without waiting, so this method returns without
         ' waiting for the script.
         If m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.ExecuteEndingScript Then
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Executing Ending Script: " & ProgramName, True, True)

            Dim EndingScriptStr As String = ProgramName
            Dim EndingScriptFullName As String = MELRADEXCommonSource.cMELRADEX.MELRADEX_ParseDelimitedString(EndingScriptStr, " ")
            EndingScriptFullName = System.Environment.ExpandEnvironmentVariables(EndingScriptFullName)
            If File.Exists(EndingScriptFullName) = False Then
               Throw New FileNotFoundException("Script file was not found. ", EndingScriptFullName)
            End If

            Task.Factory.StartNew(Sub()
                                     LaunchProc.StartNewProcess(ProgramName,
                                                  AgentInfo1,
                                                  AgentInfo2,
                                                  0,
                                                  JobDisplayId)
                                  End Sub)

         Else
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Executing Starting Script: " & ProgramName, True, True)

            ' Starting script: launched synchronously with a timeout in milliseconds.
            Dim TimeOut As Integer = 0
            If m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.ExecuteScript Then
               If m_TaskRequest.BytesCopied > 0 Then
                  'We store the script execution timeout in m_BytesCopied. It was the last 8-byte field in the protocol.
                  'So we are using this number as a timeout in seconds.
                  TimeOut = CInt(m_TaskRequest.BytesCopied * 1000)
               End If
            End If
            ' A missing or too large timeout becomes 270,000 ms. For example, BytesCopied = 60
            ' gives 60,000 ms, while BytesCopied = 600 gives 600,000 ms, which is capped to
            ' 270,000.
            If TimeOut = 0 OrElse TimeOut > (270000 * 1.0#) Then
               'Default should be most of the 5 minute SureCloud User Request timeout
               TimeOut = 270000
            End If

            LaunchProc.StartNewProcess(ProgramName,
                                       AgentInfo1,
                                       AgentInfo2,
                                       0,
                                       JobDisplayId,
                                       TimeOut)

         End If
      Catch ex As Exception

         CreateTaskException(ex)

      Finally
         MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(Index)
      End Try

   End Sub

   ''' <summary>
   ''' Sets LastDeltaBlockSeq back to 0 for every pending delta request, under the delta-needs lock.
   ''' </summary>
   Private Sub ResetDeltaBlockNumbers()

      SyncLock m_DeltaNeedsQueueLock
         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ResetDeltaBlockNumbers m_DeltaNeedsQueue={0:n0}", m_DeltaNeedsQueue.Count), True, True)
         End If
         For Each DeltaReqState In m_DeltaNeedsQueue.Values
            DeltaReqState.LastDeltaBlockSeq = 0
         Next
      End SyncLock
      Exit Sub

   End Sub

   ''' <summary>
   ''' Producer for the seed queue. It walks SeedNeeds in order, reads the seed file through a
   ''' 131,072-byte read-ahead buffer, and slices each need into FileBuffers. The last slice of each
   ''' need is marked EndOfFile. The loop stops at cancellation or after the last need, and Finally
   ''' signals the consumer and returns the read-ahead buffer to BufferManager.
   ''' </summary>
   Private Sub ReadDeltaSeedData(ByVal SeedNeeds As List(Of RdcNeed))

      Dim RoutineName As String = ModuleName & ".ReadDeltaSeedData"
      Dim Index As Integer

      Dim FileOffset As Long
      Dim SeedBytesRemaining As Long

      Dim FileSeedBuffer As New FileBuffer

      Dim BlockUsage As Integer

      Dim PrevFilePosition As Long

      Try

         MELRADEXCommonSource.cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
         Index = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

         If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SeedNeeds.Count={0:n0}", SeedNeeds.Count), True, True)
         End If

         ' Starts at -1 with SeedBytesRemaining = 0, so the first pass advances to need 0.
         Dim IdxCurNeed As Integer = -1
         Dim CurSeedNeed As RdcNeed
         CurSeedNeed = New RdcNeed

         'This routine is called Async and is used to read ahead while the data is being written to the destination.
         FileSeedBuffer.BlockOffset = 0
         FileSeedBuffer.BlockType = 1
         FileSeedBuffer.Buffer = DorleTra.BufferManager.GetBuffer(131072, False)
         FileSeedBuffer.BufferOffset = 0
         FileSeedBuffer.BytesProcessed = 0
         FileSeedBuffer.DataInBuffer = 0
         FileSeedBuffer.HeaderBytesInBuffer = 0
         FileSeedBuffer.SequenceNumber = 0
         FileSeedBuffer.SignatureRecursionLevel = 0
         FileSeedBuffer.StreamId = 0
         FileSeedBuffer.StreamName = ""

         Do While m_CancelAction = False AndAlso m_CancelThreads = False

            ' Blocks here while the queue is full, until GetNextSeedDataBuffer dequeues something.
            m_SeedBufferCanAdd.WaitOne()
            If m_CancelAction Then Exit Do
            If m_CancelThreads Then Exit Do

            ' The current need is used up, so move on to the next one. Its offset and length
            ' become the read position and the byte count still owed.
            If SeedBytesRemaining = 0 Then
               IdxCurNeed += 1
               If IdxCurNeed >= SeedNeeds.Count Then Exit Do
               CurSeedNeed = SeedNeeds.Item(IdxCurNeed)
               FileOffset = CurSeedNeed.fileOffset
               SeedBytesRemaining = CurSeedNeed.blockLength
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing IdxCurNeed={0:n0}, SeedNeeds.Count={1:n0}, offset={2:n0}, length={3:n0}", IdxCurNeed, SeedNeeds.Count, CurSeedNeed.fileOffset, CurSeedNeed.blockLength), True, True)
               End If
            End If

            Dim FileBuffer As New FileBuffer

            FileBuffer.BlockOffset = FileOffset
            FileBuffer.BlockType = 1
            FileBuffer.BufferOffset = 0
            FileBuffer.BytesProcessed = 0
            FileBuffer.DataInBuffer = 0
            FileBuffer.HeaderBytesInBuffer = 0
            FileBuffer.SequenceNumber = 0
            FileBuffer.SignatureRecursionLevel = 0
            FileBuffer.StreamId = 0
            FileBuffer.StreamName = ""

            ' Reread only when FileOffset lies outside the bytes cached in FileSeedBuffer, that is
            ' outside [BlockOffset, BlockOffset + DataInBuffer). Otherwise the next slice is cut
            ' from the cached data.
            If FileOffset >= (FileSeedBuffer.BlockOffset + FileSeedBuffer.DataInBuffer) OrElse FileOffset < FileSeedBuffer.BlockOffset Then

               If BlockUsage > 0 Then
                  If cMELRADEX.cMELRADEXLog.LogIsActive Then
                     cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Prior block BlockUsage={0:n0}", BlockUsage), True, True)
                  End If
               End If

               PrevFilePosition = m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentFilePosition
               ' Seek only if the seed file is not already at the wanted offset.
               If FileOffset <> PrevFilePosition Then

                  Dim SeekOffset As Long = FileOffset
                  Dim SeekFrom As SeekOrigin = SeekOrigin.Begin

                  ' With a backup-read stream, seeks are relative to the current position. If the
                  ' target lies before CurrentStreamPosition, the stream is first repositioned to
                  ' the start of its current stream and then moved forward by the whole
                  ' FileOffset. Otherwise it is moved forward by the difference: for example,
                  ' CurrentStreamPosition 200,000 and FileOffset 250,000 gives a seek of +50,000.
                  If m_CopyDeltaSeed.DeltaClass.SeedFile.UsingBackupRead Then
                     Dim BackupStream As MELRADEXBackupStream = CType(m_CopyDeltaSeed.DeltaClass.SeedFile.FileStream, MELRADEXBackupStream)
                     If SeekOffset < m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentStreamPosition Then
                        'Go back to the start of the current stream
                        Try
                           BackupStream.RepositionToStream(BackupStream.StreamId, BackupStream.StreamName, True)
                        Catch ex As Exception
                           Dim exReposition As DorleTra.MELRADEXException
                           If TypeOf ex Is DorleTra.MELRADEXException Then
                              exReposition = CType(ex, DorleTra.MELRADEXException)
                           Else
                              exReposition = New DorleTra.MELRADEXException("Error repositioning to stream", ex)
                           End If
                           ' A reposition failure is recorded on the task and stops the producer.
                           ' The Finally block still signals the consumer.
                           CreateTaskException(exReposition)
                           CancelAction = True
                           Exit Do
                        End Try
                     Else
                        SeekOffset -= m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentStreamPosition
                     End If
                     SeekFrom = SeekOrigin.Current
                  End If

                  If m_CopyDeltaSeed.DeltaClass.SeedFile.SetFilePosition(SeekOffset, SeekFrom) = False Then
                     CancelAction = True
                     Exit Sub
                  End If
                  PrevFilePosition = m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentFilePosition
               End If

               FileSeedBuffer.BlockOffset = FileOffset
               ' Refills the cache starting at FileOffset. ReadBlock sets DataInBuffer and may
               ' update BlockOffset and BlockType.
               If m_CopyDeltaSeed.DeltaClass.SeedFile.ReadBlock(FileSeedBuffer.Buffer, 0, FileSeedBuffer.Buffer.Length, FileSeedBuffer.DataInBuffer, FileSeedBuffer.BlockOffset, FileSeedBuffer.BlockType) = False Then
                  CancelAction = True
                  Exit Sub
               End If

               BlockUsage = 0

               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("ReadBuffer: " & FileSeedBuffer.ToString, True, True)
               End If
            End If

            FileBuffer.HeaderBytesInBuffer = 0
            ' Header bytes are carried only on the slice that starts at offset 0.
            If FileOffset = 0 Then FileBuffer.HeaderBytesInBuffer = FileSeedBuffer.HeaderBytesInBuffer

            ' Cut the slice from the cache. For example, with the cache at BlockOffset 0 holding
            ' 131,072 bytes, FileOffset 100,000 and 50,000 bytes still owed: BufferOffset =
            ' 100,000 and 31,072 bytes are available, which is less than 50,000, so 31,072 bytes
            ' are copied. That leaves 18,928 owed, and the next offset of 131,072 falls outside
            ' the cache, which forces a reread.
            FileSeedBuffer.BufferOffset = CInt(FileOffset - FileSeedBuffer.BlockOffset)
            FileBuffer.DataInBuffer = FileSeedBuffer.DataInBuffer - FileSeedBuffer.BufferOffset
            If SeedBytesRemaining < FileBuffer.DataInBuffer Then
               FileBuffer.DataInBuffer = CInt(SeedBytesRemaining)
            End If

            ' Each queued slice gets its own pooled array, so the cache can be refilled while
            ' earlier slices are still queued.
            FileBuffer.Buffer = DorleTra.BufferManager.GetBuffer(FileBuffer.DataInBuffer, False)

            Array.Copy(FileSeedBuffer.Buffer, FileSeedBuffer.BufferOffset, FileBuffer.Buffer, 0, FileBuffer.DataInBuffer)
            BlockUsage += 1

            FileBuffer.BlockOffset = FileOffset
            FileBuffer.BufferOffset = 0
            FileBuffer.BytesProcessed = FileBuffer.DataInBuffer
            ' Header bytes are part of DataInBuffer, but they count neither against the bytes owed
            ' nor toward the file offset.
            SeedBytesRemaining -= FileBuffer.DataInBuffer - FileBuffer.HeaderBytesInBuffer
            FileOffset += FileBuffer.DataInBuffer - FileBuffer.HeaderBytesInBuffer
            FileBuffer.BlockType = FileSeedBuffer.BlockType
            ' LastBlock and EndOfFile from the file read are cleared while this need still has
            ' bytes to deliver.
            If SeedBytesRemaining > 0 Then
               FileBuffer.BlockType = FileBuffer.BlockType And Not (FileBuffer.sectDescFlags.LastBlock Or FileBuffer.sectDescFlags.EndOfFile)
            End If

            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & String.Format("ReadDeltaSeedData SeedBytesRemaining={0:n0}, Next Offset={1:n0}", SeedBytesRemaining, FileOffset), True, True)

            If SeedBytesRemaining = 0 Then
               'This marks the Seed we are giving to the Delta Compression function EOF at this location
               FileBuffer.BlockType = FileBuffer.BlockType Or FileBuffer.sectDescFlags.EndOfFile
            End If

            SyncLock m_SeedBufferQueue
               m_SeedBufferQueue.Enqueue(FileBuffer)
               m_SeedDataBytesQueued += FileBuffer.DataInBuffer
               If cMELRADEX.cMELRADEXLog.LogIsActive Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & String.Format("ReadDeltaSeedData queuing SeedNeedOffset={0:n0}, m_SeedBufferQueue.Count={1:n0}, m_SeedDataBytesQueued={2:n0}", CurSeedNeed.fileOffset, m_SeedBufferQueue.Count, m_SeedDataBytesQueued) & Environment.NewLine & FileBuffer.ToString(), True, True)
               End If
               ' Back-pressure threshold: after 10 buffers or more than 1,000,000 bytes, the
               ' producer stops at the next WaitOne until the consumer drains one.
               If m_SeedBufferQueue.Count >= 10 OrElse m_SeedDataBytesQueued > 1000000 Then
                  'Bytes queued may not be the ideal way to drive the queue size. Performance tests may tell..
                  m_SeedBufferCanAdd.Reset()
               End If
            End SyncLock
            m_SeedBufferAvailable.Set()

         Loop

      Catch ex As Exception
         MELRADEXCommonSource.MELRADEX_AssertNotify(ex, "", "")
         CancelAction = True
      Finally
         Try
            ' Wakes a consumer that may be blocked waiting for data, so it can see cancellation
            ' after the producer stops.
            m_SeedBufferAvailable.Set()
         Catch ex As Exception
         End Try
         If FileSeedBuffer IsNot Nothing Then
            DorleTra.BufferManager.ReleaseBuffer(FileSeedBuffer.Buffer)
         End If
         MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(Index)
         MELRADEXCommonSource.cMELRADEX.ThreadRelease()
      End Try

   End Sub

   ''' <summary>
   ''' Consumer side of the seed queue. It blocks until a buffer is queued, dequeues it, and
   ''' re-opens the producer gate. It returns Nothing when the task has been cancelled.
   ''' </summary>
   Private Function GetNextSeedDataBuffer(ByVal SeedNeedOffset As Long) As FileBuffer

      'This function needs to wait for both ReadDeltaSeedData and the calling Delta function to be working..
      Dim NextBuffer As FileBuffer = Nothing
      Dim WaitForReader As Boolean

      While True
         WaitForReader = False

         ' Waits for the producer. On a spurious wake-up with an empty queue, the event is reset
         ' and the loop waits again.
         m_SeedBufferAvailable.WaitOne()

         SyncLock m_SeedBufferQueue
            ' Cancellation is checked after the wait, so a final Set from the producer's Finally
            ' releases this wait and leaves NextBuffer as Nothing.
            If m_CancelAction Then Exit While
            If m_SeedBufferQueue.Count = 0 Then
               m_SeedBufferAvailable.Reset()
               WaitForReader = True
            Else
               NextBuffer = m_SeedBufferQueue.Dequeue()
               m_SeedDataBytesQueued -= NextBuffer.DataInBuffer
               ' Reset when the queue becomes empty so the next call blocks until the producer
               ' enqueues more.
               If m_SeedBufferQueue.Count = 0 Then
                  m_SeedBufferAvailable.Reset()
               End If
            End If
         End SyncLock
         If WaitForReader = False Then Exit While
      End While

      ' Room has been made, so the producer may read ahead again.
      m_SeedBufferCanAdd.Set()

      If cMELRADEX.cMELRADEXLog.LogIsActive Then
         If NextBuffer Is Nothing Then
            cMELRADEX.cMELRADEXLog.InsertMsg("GetNextSeedDataBuffer returning: Nothing", True, True)
         Else
            cMELRADEX.cMELRADEXLog.InsertMsg("GetNextSeedDataBuffer returning: " & NextBuffer.ToString(), True, True)
         End If
      End If

      Return NextBuffer

   End Function

   ''' <summary>
   ''' Handles loss of the connection to ComputerNameUpper. Each outstanding remote request that the
   ''' loss affects and that has no error yet gets a connection-lost exception, but only while a
   ''' remote request is busy. A paused destination writer for that computer is then woken so the
   ''' task can fail quickly.
   ''' </summary>
   Friend Sub ConnectionLost(ByVal ComputerNameUpper As String, ByVal exMELRADEX As DorleTra.MELRADEXException)

      Dim RoutineName As String = ModuleName & ".ConnectionLost"
      Dim Indx As Integer
      Dim InstanceId As String = cMELRADEX.LogTaskId
      Dim CanUnlockDestMutex As Boolean

      ' A disposed task has nothing left to mark.
      If Me.disposedValue Then Exit Sub

      Dim DestPause As PauseResumeState

      If m_LockCopyDests IsNot Nothing Then
         Try
            cMELRADEX.LogTaskId = JobState.JobDisplayId
            Indx = cMELRADEX.MELRADEX_RoutinePush(RoutineName & " " & ComputerNameUpper, -2)
            m_LockCopyDests.WaitOne()
            ' Records that the mutex is held, so Finally releases it only when this method
            ' actually took it.
            CanUnlockDestMutex = True

            Dim ErrReported As Boolean = False
            If m_CopyRemoteDests IsNot Nothing Then
               For Each FileRequest As FileTaskRequest In m_CopyRemoteDests.Values
                  ' Requests that already carry an error keep that error.
                  If FileRequest.ex Is Nothing AndAlso FileRequest.exData Is Nothing Then
                     Dim FileRequestServerNameUpper As String

                     FileRequestServerNameUpper = FileRequest.ComServerNameUpper
                     ' For requestor-callback requests, the connection that matters is the one to
                     ' the origin server, not to the request's own server.
                     If ((FileRequest.Flags And FileRequest.Flags.RequestorCallback) <> 0) Then
                        FileRequestServerNameUpper = FileRequest.OriginComServerName.ToUpperInvariant()
                     End If

                     Dim LostServiceName As String = ComputerNameUpper
                     ' List-files-for-details requests run through the parent source agent. They
                     ' are failed only when the lost computer is that agent's server, and the
                     ' message names the route as "X via agent".
                     If FileRequest.FileAction = FileTaskRequest.ActionRequests.ListFilesForDetails Then
                        LostServiceName &= " via " & m_ParentSourceAgent.ComServerNameUpper
                        If m_ParentSourceAgent.ComServerNameUpper = ComputerNameUpper Then
                           'Ok we go to Report this one
                        Else
                           'If this is the remote destination list service connection lost, only fail for the list of files processing
                           Continue For
                        End If
                     Else
                        If FileRequestServerNameUpper <> ComputerNameUpper Then
                           'We do not report a connection lost for a destination read/write task to the destination service
                           Continue For
                        End If
                     End If

                     ErrReported = True
                     ' The exception is attached only while a remote request is active. It wraps
                     ' the exception passed in, and its ErrNumber, when one is given. Otherwise
                     ' the loss is just logged.
                     If Me.m_RemoteRequestIsBusy Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                           cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Marking ConnectionLost for RequestId={0}", FileRequest.RequestId), True, True)
                        End If
                        If exMELRADEX Is Nothing Then
                           FileRequest.ex = New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, String.Format("Connection was lost from {0} to {1}. ", DorleTra.MachineName.LocalMachine.ComputerName, LostServiceName), DorleTra.MELRADEXCommon.EventSeverity.ConfigError, DorleTra.MELRADEXCommon.EventCategory.CommErrorGen, "")
                        Else
                           FileRequest.ex = New DorleTra.MELRADEXException(cMELRADEX, exMELRADEX, exMELRADEX.ErrNumber, String.Format("Connection was lost from {0} to {1}. ", DorleTra.MachineName.LocalMachine.ComputerName, LostServiceName), DorleTra.MELRADEXCommon.EventSeverity.ConfigError, DorleTra.MELRADEXCommon.EventCategory.CommErrorGen, "")
                        End If
                     Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                           cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection was lost from {0} to {1}. ", DorleTra.MachineName.LocalMachine.ComputerName, LostServiceName) & "No remote request is active for this task. ", True, True)
                        End If
                     End If

                  End If

               Next
            End If

            If ErrReported = True Then
               'Allow the timer, etc. to terminate, write partial log file, etc. We fail quicker this way.
               'Allow us to wake up the thread and have it return an error to the background dest writer thread, etc.
               ' we don't worry if these values do not get set to blank, etc.
               Using (New DorleTra.MELRADEXMutexWait(m_LockCopyDests))
                  ' Wakes the background destination writer only if a pause was requested on
                  ' behalf of the lost computer.
                  If m_BackgroundDestWriterPauseRequesters.TryGetValue(ComputerNameUpper, DestPause) Then
                     m_BackgroundDestWriterPause.Set()
                  End If
               End Using
            End If

         Catch ex As Exception
            MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex, "", "")
         Finally
            cMELRADEX.MELRADEX_RoutinePop(Indx)
            If m_LockCopyDests IsNot Nothing Then
               If CanUnlockDestMutex Then
                  Try
                     m_LockCopyDests.ReleaseMutex()
                  Catch ex As Exception

                  End Try
               End If
            End If
            ' Restores the log task id that was current on entry, since it was switched to this
            ' job's id above.
            cMELRADEX.LogTaskId = InstanceId
         End Try
      End If

   End Sub

#Region "IDisposable Support"
#End Region

End Class
