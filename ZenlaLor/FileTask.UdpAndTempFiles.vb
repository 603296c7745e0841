Imports System.Collections.Concurrent
Imports DorleTra
Imports PelneVex.MFTEnums
Imports MELRADEXFileIOShared
Imports MELRADEXComServiceSetLib
Imports MELRADEXThrottleLib
Imports System.ServiceModel
Imports AltaNix

Partial Friend Class FileTask : Implements IDisposable

  ' ********************************************************************************************************************************
  '********************** Start Of Destination copy/delete/rename/create code                    *****************************
  ' ********************************************************************************************************************************
  Private m_NumberOfFileBlocksResent As Integer
  'Keep track of whether the File service is busy (done sending the current request)
  ' This may prevent the file IO service from being in an infinite loop when checking if the busy flag goes low
  Private m_UdpCopyBlocks As SortedList(Of Integer, FileBuffer)

  ''' <summary>
  ''' Runs only for MFT. Each remote destination is flagged for UDP when its service item has a UDP
  ''' connection; if no service item is found, the request keeps its current value. If any
  ''' destination uses UDP, the list of sent blocks kept for resend is created and the block size is
  ''' set to 32768 bytes.
  ''' </summary>
  Private Sub SetUdpInRemoteCopyRequest()
    Try
      If Not cMELRADEX.IsMFT Then Exit Sub
      If m_CopyRemoteDests Is Nothing OrElse m_CopyRemoteDests.Count = 0 Then Exit Sub
      For Each ReqIn As FileTaskRequest In m_CopyRemoteDests.Values
        Dim CS As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindOrCreateServiceItem(ReqIn.ComServerName, "", AgentConfig_Flags.UsePublicIp)
        If Not CS Is Nothing Then ReqIn.UseUdpTransport = CS.HasUdpConnection
        If ReqIn.UseUdpTransport Then
          If m_UdpCopyBlocks Is Nothing Then
            m_UdpCopyBlocks = New SortedList(Of Integer, FileBuffer)
          End If
          DataBlockSize = 32768
        End If
      Next
    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "")
    End Try
  End Sub
    ''' <summary>
    ''' Resends saved UDP blocks to one destination server. With ResendAllSavedBuffers, every saved
    ''' block at or below SeqToResend goes out; otherwise only that exact sequence is sent. A block
    ''' already released is logged and the request is ignored.
    ''' </summary>
    Public Sub ResendFileBlock(ByVal SeqToResend As Integer, ByVal ToServerName As String, ByVal ResendAllSavedBuffers As Boolean)
        Dim RoutineId As Integer
        Dim LockTaken As Boolean = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ResendFileBlock", -2)
            Dim ListOfBufs As New List(Of FileBuffer)
            Dim SavedBuffer As FileBuffer = Nothing
            ' The copy-destination mutex is taken before the buffers are gathered under the list
            ' lock and is held until the sends end. ReleaseUdpBuffers takes the same mutex, so a
            ' block cannot go back to the pool while it is being resent.
            m_LockCopyDests.WaitOne() : LockTaken = True
            SyncLock m_UdpCopyBlocks
                If ResendAllSavedBuffers Then
                    ListOfBufs = m_UdpCopyBlocks.Values.Where(Function(a) a.CurSequenceNumber <= SeqToResend).ToList
                Else
                    'Attempt to get saved buffer
                    If Not m_UdpCopyBlocks.TryGetValue(SeqToResend, SavedBuffer) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Block sequence number {SeqToResend} is no longer on queue. Request ignored", True, True)
                        Exit Sub
                    Else
                        ListOfBufs.Add(SavedBuffer)
                    End If

                End If
            End SyncLock
            'Resend buffers requested
            'Enter location, get file data request, and build new WriteData request
            ' The destination is looked up again for each buffer. If the server has left
            ' m_CopyRemoteDests, the whole resend stops, and the Finally block still releases the
            ' mutex.
            For Each SavedBuffer In ListOfBufs
                Dim PrevTaskRequest As FileTaskRequest = Nothing
                If Not m_CopyRemoteDests.TryGetValue(ToServerName, PrevTaskRequest) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Copies to server {ToServerName} are no longer active.  Request ignored.", True, True)
                    Exit Sub
                End If
                'Build WriteData Request
                Dim NewTaskRequest As FileTaskRequest = PrevTaskRequest.Clone(False, False, False)
                ' Each resend is a clone of the destination's last request, so path and connection
                ' settings match, but it gets a fresh RequestId and RequestOrder 1.
                With NewTaskRequest
                    .FileAction = FileTaskRequest.ActionRequests.WriteData
                    .Buffer = SavedBuffer
                    PrepDestinationRequest(NewTaskRequest)
                    .RequestId = Guid.NewGuid
                    Dim IsLastBufferInTask As Boolean = (CInt(SavedBuffer.BlockType) And BufBlockTypeEnum.LastBlock_DisconnectPath) <> 0
                    .RequestOrder = 1
                    ' Flags come from the source task request, not from the destination's previous
                    ' request.
                    .Flags = m_TaskRequest.Flags Or CType(m_MinDataBlksize, FileTaskRequest.RequestFlags)				' When a task is resent the flags for pause/resume are not set correctly
                End With
                'Send the data across
                m_RemoteRequestIsBusy = True
                ' On a failed send only the failed destination paths are logged. The block is
                ' still counted below.
                If Not FileIOService.cFileIOService.SendRequestToRemotes(NewTaskRequest, NewTaskRequest.ex, m_ParentSourceId, m_ParentSourceAgent, False) Then
                    For Each AP As ActionPath In NewTaskRequest.ActionPaths.Where(Function(a) a IsNot Nothing)
                        If AP.IsSourcePath Then Continue For
                        If AP.ActionResult = ActionPath.ActionResults.Failed Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Error resending block sequence {SeqToResend} - Ex={NewTaskRequest.ex}", True, True)
                        End If
                    Next
                ElseIf (NewTaskRequest.Flags And FileTaskRequest.RequestFlags.WriteDataByPassOpen) <> 0 Then
                    'Purpose: Make sure the request is setup again on the destination so the resend will happen properly
                    NewTaskRequest.RequestId = PrevTaskRequest.RequestId
                    ' With WriteDataByPassOpen the destination must set the request up again, so
                    ' the response is queued under the destination's previous RequestId rather
                    ' than the fresh one.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Enqueuing completed request from resend {NewTaskRequest.RequestId}", True, True)
                    FileIOService.cFileIOService.ServiceSet.EnqueueFileIOResponse(NewTaskRequest)
                End If
                ' This counts attempts, including failed sends.
                m_NumberOfFileBlocksResent += 1
            Next
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "") 'Should never get here
        Finally
            ' Cleared on every exit path so a wait on the busy flag cannot loop forever.
            m_RemoteRequestIsBusy = False
            If LockTaken Then m_LockCopyDests.ReleaseMutex() : LockTaken = False
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

  ''' <summary>
  ''' Returns every saved block up to and including ToSeqNumber to BufferManager. The keys are
  ''' copied to a list first because the SortedList cannot change while its keys are being
  ''' enumerated.
  ''' </summary>
  Private Sub ReleaseUdpBuffers(ToSeqNumber As Integer)
    Dim LockTaken As Boolean = False
    Try
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg($"Releasing Udp blocks through sequence={ToSeqNumber}", True, True)
      End If
      m_LockCopyDests.WaitOne() : LockTaken = True
      SyncLock m_UdpCopyBlocks
        Dim ListOfSequences As List(Of Integer) = m_UdpCopyBlocks.Keys.Where(Function(a) a <= ToSeqNumber).ToList
        For Each SeqNum As Integer In ListOfSequences
          Dim FileBuf As FileBuffer = m_UdpCopyBlocks.Item(SeqNum)
          ' The buffer goes back to the pool before its entry is removed. After this, the block
          ' can no longer be resent.
          BufferManager.ReleaseBuffer(FileBuf.Buffer)
          m_UdpCopyBlocks.Remove(SeqNum)
        Next
      End SyncLock
    Catch ex As Exception
      Throw
    Finally
      If LockTaken Then m_LockCopyDests.ReleaseMutex() : LockTaken = False
    End Try
  End Sub
  ''' <summary>
  ''' Cleans the temp folder of each failed destination path that is not cloud blob or S3. Files
  ''' created more than 8 days ago are deleted, and a successful delete marks the path Success. The
  ''' creation time of the oldest newer file is kept in FileRecoveryLastWriteTime.
  ''' </summary>
  Private Sub ProcessDeleteTempFiles()
    Dim RoutineId As Integer
    Dim CurDir As FileIOItem = Nothing
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessDeleteTempFiles", -2)
      'Setup a class to do the file finds 
      Dim FindData As MELRADEXFindData = New MELRADEXFindData With {.FileIOGuid = Guid.NewGuid, .FilesToReturn = 1000}
      CurDir = FileIOItem.GetFileIOClass(FindData.FileIOGuid, Me.ThreadPoolClass)
      If CurDir Is Nothing Then
        CurDir = FileIOItem.CreateFileIOItem(Me.JobState, m_TaskId, DataBlockSize, Me.ThreadPoolClass)
      End If
      CurDir.TraceLogId = m_TaskRequest.JobDisplayId
      ' Files created before this moment are deleted. For example, at noon UTC on day 10, anything
      ' created before noon on day 2 is removed.
      Dim OlderThanDate As DateTime = DateTime.UtcNow.AddDays(-8)
      For I As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1
        m_CurActionPath = m_TaskRequest.ActionPaths(I)            ' this will insure that the code in FileIOItem.vb will always log the last action path that was being processed
        If m_CurActionPath Is Nothing Then Continue For
        With m_CurActionPath
          If .ActionResult <> ActionPath.ActionResults.Failed Then Continue For
          If .StorageType = StorageTypeEnum.CloudBlob OrElse .StorageType = StorageTypeEnum.AmazonS3 Then Continue For
          ' we need to check the timestamp of the time each time
          Dim NewMELRADEXPathInfo As New MELRADEXPathInfo(.RootPath & FileIOService.SureSyncTempFolder, False, False, 0, False, 0, "")
          ' This starts 8 days in the future so that the first newer file found always replaces
          ' it. If no newer file exists, the value stays at now plus 8 days.
          .FileRecoveryLastWriteTime = DateTime.UtcNow.AddDays(8).ToFileTimeUtc
          FindData.ServerName = .ServerName
          CurDir.PathServerName = FindData.ServerName
          FindData.FtpProperties = .FtpProperties
          FindData.IsFTPPath = .IsFTP
          FindData.PathPassword = FileIOService.cFileIOService.ProcessValue(.PathPassword)
          FindData.PathUserName = FileIOService.cFileIOService.ProcessValue(.PathUserId)
          FindData.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.GetFiles
          FindData.SearchPath = New MELRADEXPathInfo(.RootPath & FileIOService.SureSyncTempFolder & "\*", False, False, 0, False, 0, "")
          FindData.StorageType = .StorageType
          If CurDir.FolderExists(NewMELRADEXPathInfo) Then
            ' Need to get list of files then get finddata commands from the source server
            Dim ListOfFindData As Queue(Of MELRADEXFindDataMember) = New Queue(Of MELRADEXFindDataMember)
            ' Find results must fit in one data block after the request serialization overhead and
            ' the fixed part of the find class. For example, with a 32768-byte block, the space
            ' left is 32768 minus both overheads.
            Dim BytesAvail As Integer = Me.DataBlockSize - FileTaskRequest.SerializedOverheadSize - FindData.ClassSizeWithoutDataMembers
            Dim IsDone As Boolean = False
            'Try and find the first file
            If Not CurDir.FindFirstFile(FindData, ListOfFindData, BytesAvail, IsDone) Then
              If Not CurDir.FindClose(FindData) Then
              Else                                      ' there are no files in the folder
                'Nothing found - stop loop
              End If
            Else
              ' The loop ends when the finder reports done or a refill returns an empty batch.
              Do Until IsDone OrElse ListOfFindData.Count = 0
                Dim CurFindData As MELRADEXFindDataMember = ListOfFindData.Dequeue
                If CurFindData.Created > OlderThanDate Then
                  ' check and see if this file is the oldest file we have processed so far and if so save the date
                  If CurFindData.Created < Date.FromFileTimeUtc(m_CurActionPath.FileRecoveryLastWriteTime) Then
                    .FileRecoveryLastWriteTime = CurFindData.Created.ToFileTimeUtc
                  End If
                Else
                  Dim MELRADEX As New MELRADEXPathInfo(NewMELRADEXPathInfo.FullPath & "\" & CurFindData.FileName, False, False, 0, False, 0, "")
                  If Me.DeleteFile(m_CurActionPath, MELRADEX) Then
                    .ActionResult = ActionPath.ActionResults.Success
                  End If
                End If

                ' Check to see if we need some more findata
                If ListOfFindData.Count = 0 Then                  ' need more find data
                  BytesAvail = Me.DataBlockSize - FileTaskRequest.SerializedOverheadSize - FindData.ClassSizeWithoutDataMembers
                  CurDir.FindNextFile(FindData, ListOfFindData, BytesAvail, IsDone, True)
                End If
              Loop                               ' loop until there is no more data

              ProcessFindClose(FindData)
            End If
          End If
        End With
      Next
    Catch ex As Exception
      CreateTaskException(ex)
    Finally
      ' The find class is disposed even after an exception. m_CurActionPath is cleared so later
      ' logging does not name a stale path.
      If CurDir IsNot Nothing Then CurDir.Dispose() : CurDir = Nothing
      m_CurActionPath = Nothing
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Sub

'Summary: Open function for the archive attributes simulated stream
'Input: Pointer to the file io class and destination name
'Output: True unless an exception occurred
Private Function CreateArchAttrSimStream(ByVal FileIOCls As FileIOItem, ByVal ActnPath As ActionPath) As Boolean
    ' For cloud blob, S3, FTP and SFTP destinations, this sets WriteOnlyArchAttr and runs the
    ' close routine so only the separate archive attributes file is written. Other storage types
    ' do nothing and still return True.
    Dim RoutineId As Integer
    Dim RetVal As Boolean = False
    Try
        RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CreateArchAttrSimStream", -2)
        'ArchiveAttributes are stored in a separate file for cloud storage
        If ActnPath.StorageType = StorageTypeEnum.CloudBlob Then
            ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.WriteOnlyArchAttr
            FileIOCls.CloseAzureBlob(False, Nothing, ActnPath.CopyStats, m_TaskRequest, ActnPath, True)

            'In this setup, archive attributes are stored in a separate file
        ElseIf ActnPath.StorageType = StorageTypeEnum.AmazonS3 Then
            ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.WriteOnlyArchAttr
            FileIOCls.CloseAmazon(False, Nothing, ActnPath.CopyStats, m_TaskRequest, ActnPath, True)

        ElseIf ActnPath.StorageType = StorageTypeEnum.FTP OrElse ActnPath.StorageType = StorageTypeEnum.SFTP Then
            ActnPath.Flags = ActnPath.Flags Or ActionPath.ActionPathFlags.WriteOnlyArchAttr
            FileIOCls.FTPArchiveClose(Nothing, ActnPath.CopyStats, m_TaskRequest, ActnPath, True)

        End If
        RetVal = True
    Catch ex As Exception
        CreateTaskException(ex)
    Finally
        cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
    Return RetVal
End Function
End Class
