' Buffers delta-copy blocks that arrive for this file task and hands them out one at a time in key
' order. EnqueueDeltaBlockRequest stores each incoming request in m_DeltaBufferQueue under its
' recursion level, sequence number and offset, signals m_DeltaBufferAvailable, and sends a resume
' back when the source writer reports itself suspended. GetNextDeltaBlock waits on that event,
' checks the first queued entry against the expected level, sequence and offset, and either
' removes and returns it or keeps waiting. A timeout invalidates every executed destination path.
' The Increment helpers add byte and block counts to the CopyStats of those same destination
' paths.
Imports System.Data.SqlClient
Imports MELRADEXCommonSource
Imports MELRADEXCommonSource.cMELRADEX
Imports System.Threading
Imports JaldaVia
Imports DorleTra
Imports DorleTra.cDataConversion
Imports MELRADEXFileIOShared

Partial Friend Class FileTask
	Implements IDisposable

    ''' <summary>
    ''' Holds received delta requests keyed by recursion level, block sequence number and offset;
    ''' the sorted order decides which entry GetNextDeltaBlock inspects first. Every access is made
    ''' under SyncLock on this dictionary, since enqueue and dequeue may overlap.
    ''' </summary>
    Private m_DeltaBufferQueue As SortedDictionary(Of DeltaBufferQueueKey, FileTaskRequest)
    ''' <summary>
    ''' Set by each enqueue; reset by GetNextDeltaBlock when the queue is empty or its first entry
    ''' fails validation, so the consumer then sleeps until the next enqueue rather than spinning on
    ''' the same entry.
    ''' </summary>
    Private m_DeltaBufferAvailable As ManualResetEvent

	'------------------------------------------------------------------------------------------------------------------
	Private Sub InvalidateDeltaDestinations(ByVal msg As String)
		'------------------------------------------------------------------------------------------------------------------
		For Each ap As ActionPath In (From p As ActionPath In m_TaskRequest.ActionPaths Where p IsNot Nothing)
			' Only destination paths whose copy already executed are invalidated; source paths and
			' paths not yet run are left alone. The three counters below use the same filter.
			If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Executed Then
				InvalidateFileCopy(ap, msg, Nothing)
			End If
		Next
	End Sub

	'------------------------------------------------------------------------------------------------------------------
	Private Sub IncrementDeltaBytesReceived(ByVal BytesReceived As Long)
		'------------------------------------------------------------------------------------------------------------------
		For Each ap As ActionPath In (From p As ActionPath In m_TaskRequest.ActionPaths Where p IsNot Nothing)
			If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Executed Then

				' CopyStats is created lazily, so the first block counted for a path starts from
				' fresh counters.
				If ap.CopyStats Is Nothing Then
					ap.CopyStats = New CopyStats()
				End If
				' Each call counts as one block, e.g. three calls of 4,096 bytes leave DeltaBytes
				' at 12,288 and DeltaBlocks at 3.
				ap.CopyStats.DeltaBytes += BytesReceived
				ap.CopyStats.DeltaBlocks += 1
				If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("IdxPath={0}, DeltaBytes={1:n0}, Total DeltaBytes={2:n0}, DeltaBlocks={3:n0}", ap.IdxPath, BytesReceived, ap.CopyStats.DeltaBytes, ap.CopyStats.DeltaBlocks))
			End If
		Next
	End Sub

	'------------------------------------------------------------------------------------------------------------------
	Private Sub IncrementDeltaDataBytesReceived(ByVal BytesReceived As Long)
		'------------------------------------------------------------------------------------------------------------------
		For Each ap As ActionPath In (From p As ActionPath In m_TaskRequest.ActionPaths Where p IsNot Nothing)
			If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Executed Then
				If ap.CopyStats Is Nothing Then
					ap.CopyStats = New CopyStats()
				End If
				ap.CopyStats.DataBytes += BytesReceived
				ap.CopyStats.DataBlocks += 1
				If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("IdxPath={0}, Source DataBytes={1:n0}, Total DataBytes={2:n0}, DataBlocks={3:n0}", ap.IdxPath, BytesReceived, ap.CopyStats.DataBytes, ap.CopyStats.DataBlocks))
			End If
		Next
	End Sub

	'------------------------------------------------------------------------------------------------------------------
	Private Sub IncrementLocalBytesCopied(ByVal BytesCopied As Long)
		'------------------------------------------------------------------------------------------------------------------
		For Each ap As ActionPath In (From p As ActionPath In m_TaskRequest.ActionPaths Where p IsNot Nothing)
			If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Executed Then
				If ap.CopyStats Is Nothing Then
					ap.CopyStats = New CopyStats()
				End If
				' Local copies add bytes only; no block counter is kept for them.
				ap.CopyStats.BytesFromLocal += BytesCopied
				If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("IdxPath={0}, BytesFromLocal={1:n0}, Total BytesFromLocal={2:n0}", ap.IdxPath, BytesCopied, ap.CopyStats.BytesFromLocal))
			End If
		Next
	End Sub

	'------------------------------------------------------------------------------------------------------------------
	Private Function GetNextDeltaBlock(ByVal ExpectedLevel As Integer, ByVal ExpectedOffset As Long, ByVal ExpectedSeqNum As Integer, ByRef FileBuf As FileBuffer) As Boolean
		'------------------------------------------------------------------------------------------------------------------
		'This routine gets the next delta data copy block.
		'Remove the first available in the queue.  If none availble, wait for one.
		Static fileBufQueue As Queue(Of FileBuffer) = Nothing
		' Returns True with FileBuf set when a block is handed out, or False on cancel or timeout;
		' only the timeout path invalidates destinations. The Static leftover queue belongs to
		' this FileTask instance and carries the remaining buffers of a multi-buffer request
		' across calls.
		GetNextDeltaBlock = False
		Dim RoutineId As Integer
		Try
			Dim WaitTimeoutSeconds As Integer = 60
			Dim Err0 As String = ""

			RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".GetNextDeltaBlock", -2)

			' Leftover buffers from an earlier multi-buffer request are returned first, without
			' the level, sequence or offset checks below.
			If (fileBufQueue IsNot Nothing) AndAlso (fileBufQueue.Count > 0) Then
				'Get a buffer from our FileBuffer queue.
				FileBuf = fileBufQueue.Dequeue()
				cMELRADEXLog.InsertMsg(String.Format("m_DeltaBufferQueue={0:n0}, FileBuffers={1:n0}", m_DeltaBufferQueue.Count, fileBufQueue.Count) + Environment.NewLine + "Returning: " + FileBuf.ToString())
				Return True
			End If

			'Loop until data block timeout or task internally cancelled, or data block available.
			Do
				fileBufQueue = Nothing
				FileBuf = Nothing
				' A 60-second wait with no signal ends the loop and leads to the timeout handling
				' after it.
				If Not m_DeltaBufferAvailable.WaitOne(1000 * WaitTimeoutSeconds) Then

					Exit Do
				End If
				' Cancellation returns False directly, skipping the invalidation after the loop.
				If CancelAction Then Exit Function
				'A data block is available!
				Err0 = ""
				Dim tr As FileTaskRequest = Nothing
				SyncLock m_DeltaBufferQueue
					' An empty queue with the event still set would otherwise loop without
					' waiting; resetting makes the next WaitOne block. Continue Do leaves the
					' SyncLock before waiting again.
					If m_DeltaBufferQueue.Count = 0 Then
						m_DeltaBufferAvailable.Reset()
						Continue Do
					End If
					' Only the first entry in key order is considered; its first FileBuffer, or
					' the request's single Buffer, is what gets validated and returned.
					tr = m_DeltaBufferQueue.Values(0)
					If tr.FileBuffers IsNot Nothing AndAlso tr.FileBuffers.Count > 0 Then
						FileBuf = tr.FileBuffers(0)
					Else
						FileBuf = tr.Buffer
					End If

					'Check the next delta data block for validity and expected recursive level and offset.
					If FileBuf.SignatureRecursionLevel <> ExpectedLevel Then
						' The checks depend on the sign of ExpectedOffset: negative checks only
						' the sequence number, positive only the offset, zero both. E.g.
						' ExpectedOffset=-1 with ExpectedSeqNum=5 accepts any offset as long as
						' the sequence is 5. The Received value logged is the whole queue key.
						Err0 = String.Format("Incorrect recursion level received.  Expected={0}, Received={1}", ExpectedLevel, m_DeltaBufferQueue.Keys(0))
					ElseIf ExpectedOffset <= 0 AndAlso FileBuf.SequenceNumber <> ExpectedSeqNum Then
						Err0 = String.Format("File block sequence error.  Expected={0}, Received={1}", ExpectedSeqNum, m_DeltaBufferQueue.Keys(0))
					ElseIf ExpectedOffset >= 0 AndAlso FileBuf.BlockOffset <> ExpectedOffset Then
						'NOTE:  File format validation is done on the receiver.  Thus, if the data stream is bad, the Receiver will ask for resends.
						'We cannot kill the task unless we know the receiver is ready to accept a task take down; so, for now, just return an error.
						Err0 = String.Format("File block offset invalid.  Expected={0:n0}, Received={1:n0}", ExpectedOffset, m_DeltaBufferQueue.Keys(0))
					Else
						' The entry is removed only once valid; an invalid head stays queued, so a
						' later enqueue with a lower key can move ahead of it.
						m_DeltaBufferQueue.Remove(m_DeltaBufferQueue.Keys(0))
						'Got it!
						cMELRADEXLog.InsertMsg(String.Format("m_DeltaBufferQueue={0:n0}, Returning: {1}", m_DeltaBufferQueue.Count, FileBuf.ToString()))

						' The whole list is copied into the leftover queue and its first item
						' dequeued again, so FileBuf still refers to buffer 0 while buffers 1
						' onward wait for later calls.
						If tr.FileBuffers IsNot Nothing AndAlso tr.FileBuffers.Count > 1 Then
							'There are multiple buffers in the data block.  Add any that aren't the first one to the queue.
							fileBufQueue = New Queue(Of FileBuffer)(tr.FileBuffers)
							'Drop the first one, since we just dequeued it.
							FileBuf = fileBufQueue.Dequeue()
							If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("Remaining FileBuffers={0:n0}", fileBufQueue.Count))
						End If
						Return True
					End If

					'Reset the flag and keep waiting.
					m_DeltaBufferAvailable.Reset()

					If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(Err0)
				End SyncLock
			Loop
			' Err0 keeps the last validation error when the wait later times out, so the
			' invalidation names that mismatch; only a timeout with no prior error gets the
			' timeout text.
			If Len(Err0) = 0 Then Err0 = String.Format("Timeout after waiting {0:n0} seconds for a delta data block. ", WaitTimeoutSeconds)
			If Len(Err0) > 0 Then
				InvalidateDeltaDestinations(Err0)
			End If
		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex)
			' Errors are rethrown after being attached, unlike EnqueueDeltaBlockRequest, which
			' only notifies.
			Throw
		Finally
			cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
	End Function

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Private Sub EnqueueDeltaBlockRequest(ByVal DeltaBlockRequest As FileTaskRequest)
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		Dim RoutineId As Integer
		Try
			RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, -2)
			Dim fb As FileBuffer = DeltaBlockRequest.Buffer
			' The key is taken from the same buffer GetNextDeltaBlock will validate, so queue
			' order and the checks agree.
			If DeltaBlockRequest.FileBuffers IsNot Nothing AndAlso DeltaBlockRequest.FileBuffers.Count > 0 Then fb = DeltaBlockRequest.FileBuffers(0)
			Dim qKey As New DeltaBufferQueueKey With {.RecursionLevel = fb.SignatureRecursionLevel, .BlockSeqNum = fb.SequenceNumber, .BlockOffset = fb.BlockOffset}
			SyncLock m_DeltaBufferQueue
				' A block with the same key as one still queued replaces it, so the resume below
				' is still sent.
				m_DeltaBufferQueue(qKey) = DeltaBlockRequest
				If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("Enqueue RequestId={0}, m_DeltaBufferQueue={1:n0}, Key={2}", DeltaBlockRequest.RequestId, m_DeltaBufferQueue.Count, qKey))
				' The event is set while the lock is held, so a woken consumer finds the new entry
				' once it acquires the lock.
				m_DeltaBufferAvailable.Set()
			End SyncLock

			If (fb.BlockType And FileBuffer.sectDescFlags.SourceWriterSuspended) <> 0 Then

				'Suspended source tasks must always be resumed.

				Dim resumeDeltaBlockRequest As FileTaskRequest = DeltaBlockRequest.Clone(False, False, False)
				resumeDeltaBlockRequest.FileBuffers = Nothing
				' The resume buffer is built from fb before its suspended flag is cleared, so it
				' carries both SourceWriterSuspended and ResumeWriter along with the block's
				' offset, sequence, level and byte count.
				resumeDeltaBlockRequest.Buffer = New FileBuffer() With {.BlockType = fb.BlockType Or FileBuffer.sectDescFlags.ResumeWriter, .BlockOffset = fb.BlockOffset, .BytesProcessed = fb.BytesProcessed, .SequenceNumber = fb.SequenceNumber, .SignatureRecursionLevel = fb.SignatureRecursionLevel}
				resumeDeltaBlockRequest.FileAction = FileTaskRequest.ActionRequests.FileWriteBlock
				resumeDeltaBlockRequest.ActionPaths = Nothing
				resumeDeltaBlockRequest.TaskQueueTime = Date.UtcNow
				' Setting the destination to the origin routes the resume back to the task that
				' sent the block.
				resumeDeltaBlockRequest.DestinationFileTaskId = resumeDeltaBlockRequest.OriginFileTaskId

				If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("Sending resume for Buffer. SequenceNumber={0:n0}, m_DeltaBufferQueue.Count={1:n0}, RequestId={2}, ParentRequestId={3}", resumeDeltaBlockRequest.Buffer.SequenceNumber, m_DeltaBufferQueue.Count, resumeDeltaBlockRequest.RequestId.ToString(), resumeDeltaBlockRequest.ParentRequestId.ToString()))

				fb.BlockType = fb.BlockType And (Not FileBuffer.sectDescFlags.SourceWriterSuspended)

				Dim e As MELRADEXException = Nothing

				' When the block came from this same task the writer is resumed in place;
				' otherwise the request goes through the file I/O service. Only the in-place call
				' returns an error, and that error is just logged.
				If DeltaBlockRequest.OriginFileTaskId = DeltaBlockRequest.DestinationFileTaskId Then
					e = PauseOrResumeDestWriter(resumeDeltaBlockRequest, True)
				Else
					FileIOService.cFileIOService.FileTaskRequestComplete(resumeDeltaBlockRequest)
				End If

				If Not e Is Nothing Then
					If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("Exception returned trying to resume sends - {0}", e))
				End If
            End If
		Catch ex As Exception
			' Failures are reported and not rethrown, so callers never see an exception from
			' enqueueing.
			MELRADEX_AssertNotify(ex)
		Finally
			cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
	End Sub

End Class
