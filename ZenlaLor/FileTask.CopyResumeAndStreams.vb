Imports PelneVex.MELRADEXEnums
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4


Partial Friend Class FileTask
  Implements IDisposable

  ''' <summary>
  ''' Holds -1 while destinations are being scanned, meaning no destination has been compared yet.
  ''' Otherwise it is the byte offset where all destinations resume.
  ''' </summary>
  Private m_LowestResumePoint As Long
  Private m_HashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider
  Private m_CopyLocalFileIOItems As Dictionary(Of Guid, FileIOItem)
  Private m_LockCopyLocalFileIOItems As DorleTra.MELRADEXReaderWriterLockSlim
  Private m_SplitForStreams As Boolean
  Private m_ParentSourceId As Guid
  Private m_ParentSourceAgent As MELRADEXComServiceSetLib.ComServiceItem

  ''' <summary>
  ''' Finds one offset from which every destination can resume, then positions the source there.
  ''' Returns True only on the last line. It returns False when cancelled, when the source cannot be
  ''' repositioned, or when no destination is left to process. It may clear delta and verify bits in
  ''' SourceOpenFlags and sets NumOfStreamsSkipped to 0 or 1.
  ''' </summary>
  Private Function CopyFileSetResumePoint(ByRef SourceOpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags,
                                          SourceActionPath As ActionPath,
                                          SourceFileIO As FileIOItem,
                                          DestHasFtp As Boolean,
                                          ByRef NumOfStreamsSkipped As Integer) As Boolean
    Dim RoutineEntry As Integer

    Try
      RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CopyFileSetResumePoint")
      NumOfStreamsSkipped = 0
      'Start at beginning of file for all destination files
      m_LowestResumePoint = -1 'Set to minus 1 so we know which destination is the first one we are comparing to.
      'Setup the position for operations to each file that already exist.
      If ((m_TaskRequest.Flags And FileTaskRequest.RequestFlags.AlwaysCopyFromBeginning) = FileTaskRequest.RequestFlags.None) AndAlso
       ((SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.EnableFSCTL_SET_SPARSE) = MELRADEXFileRequest.MELRADEX_File_Request_Flags.None) Then
        Dim dtSrcLWT As Date = Date.FromFileTimeUtc(SourceActionPath.SuperOpenParams.CurLastWriteTime)
        Dim lngSrcSize As Long = SourceActionPath.SuperOpenParams.CurFileSize
        'We are trying to do a resume here.
        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
          ' All destinations share one source read position, so the resume point is the lowest one
          ' among them. Destinations at 8 MB and 5 MB resume at 5 MB.
          If ap.IsSourcePath = False AndAlso
               ap.ActionResult = ActionPath.ActionResults.ExistsProcessNow Then

            'First get the backup write out of the way.  Resume is not supported for 
            'destination files who have the security being applied via a backup write
            If (ap.OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupWrite) <> MELRADEXFileRequest.MELRADEX_File_Request_Flags.None Then
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("File resume canceled due to using BackupWrite", True, True)
              ' One destination that cannot resume cancels resume for all of them, so the scan
              ' stops here.
              m_LowestResumePoint = 0
              Exit For
            End If

            If (ap.OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.TempDestWillExist) = MELRADEXFileRequest.MELRADEX_File_Request_Flags.None Then
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("File resume canceled due to temporary destination file not found.", True, True)
              m_LowestResumePoint = 0
              Exit For
            End If

            'Make sure that the resume temp file is smaller than the source file
            If ap.FileRecoverySize > lngSrcSize Then
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("File resume canceled due to source file size is less than resume point.", True, True)
              m_LowestResumePoint = 0
              Exit For
            End If

            'If the temp file is older then the source, discard the temp file
            If Date.FromFileTimeUtc(ap.FileRecoveryLastWriteTime) < dtSrcLWT.AddSeconds(4) Then
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("File resume canceled due to temp file older {0} than source {1}.", Date.FromFileTimeUtc(ap.FileRecoveryLastWriteTime), dtSrcLWT), True, True)
              m_LowestResumePoint = 0
              Exit For
            End If

            'This path has been determined to be good.  Let's see what the resume point is and set it
            'if is lower then any resume point in this copy request.
            If m_LowestResumePoint < 0 Then
              'First compare
              m_LowestResumePoint = ap.FileRecoverySize
            ElseIf m_LowestResumePoint > ap.FileRecoverySize Then
              'We found a lower resume point.
              m_LowestResumePoint = ap.FileRecoverySize
            Else
              'Otherwise, this resume point is higher then the lowest resume point.  Ignore.
            End If
          End If
        Next

        'If the resume position is not more than the size of one data block, then cancel resume
        If m_LowestResumePoint > 0 Then
          ' A resume that saves one data block or less is not used, and the copy starts from zero.
          If m_LowestResumePoint <= DataBlockSize Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("File resume canceled due to resume point less than data block size", True, True)
            m_LowestResumePoint = 0
          End If
        End If

      Else
        'Restart destination files at zero offset.
        m_LowestResumePoint = 0
      End If

      If CancelAction Then Exit Try

      If m_LowestResumePoint > 0 Then
        Dim objActionPath As ActionPath
        ' With BackupRead the resume point is capped at the first stream's length. If the first
        ' stream is 10 MB and the lowest point is 12 MB, the copy resumes at 10 MB and that stream
        ' is counted as skipped.
        If SourceFileIO.UsingBackupRead AndAlso SourceFileIO.NumberOfStreams > 0 Then
          'Process the resume method
          If m_LowestResumePoint >= SourceFileIO.NextStreamLength Then
            'The first stream is already copied.  Skip it.
            m_LowestResumePoint = SourceFileIO.NextStreamLength
            NumOfStreamsSkipped = 1
          End If
        Else
          'In non-backup write scenario, we are copying all streams to all destinations.  
          For Each objActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
            If objActionPath.ActionResult = ActionPath.ActionResults.ExistsProcessNow Then
              objActionPath.OpenFlags = objActionPath.OpenFlags And Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDeltaIfPossible Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyDests)
            End If
          Next
          SourceOpenFlags = SourceOpenFlags And (Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDeltaIfPossible Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyDests))

        End If

        'Adjust the fileSize to contain only the data that needs moved.
        SyncLock m_LockFileCopyStatus
          With m_FileCopyStatus
            ' Progress then counts only the bytes still to move. The lock is held because the
            ' status is shared.
            .FileSize -= m_LowestResumePoint
          End With
        End SyncLock
      End If

      If SourceFileIO.IsFtp Then
        ' An FTP source is never positioned by SetFilePosition. It gets the offset, plus whether
        ' the source is empty.
        SourceFileIO.PrepareFtpForCopy(m_LowestResumePoint, SourceActionPath.SuperOpenParams.CurFileSize = 0)
      Else
        If m_LowestResumePoint > 0 Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempting to resume copy at offset {0:n0}", m_LowestResumePoint), True, True)
          If Not SourceFileIO.SetFilePosition(m_LowestResumePoint, IO.SeekOrigin.Begin) Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Error setting source file position.  Will copy from beginning.", True, True)
            'Try to reset the file position before resuming
            If Not SourceFileIO.SetFilePosition(0, IO.SeekOrigin.Begin) Then
              If SourceFileIO.LastMELRADEXException IsNot Nothing Then
                CreatePathEvent(SourceActionPath, EventSeverity.ErrorsImmediate, EventCategory.File, MELRADEX_Msg(4952), SourceFileIO.LastMELRADEXException)
              Else
                CreatePathEvent(SourceActionPath, EventSeverity.ErrorsImmediate, EventCategory.File, String.Format("Error repositioning file to beginning. Error={0}", SourceFileIO.LastError), Nothing, -SourceFileIO.LastError)
              End If
              SourceActionPath.ActionResult = ActionPath.ActionResults.CopyError
              MarkAllBusyPathsAction(ActionPath.ActionResults.CopyError)
              Exit Try
            End If
            SyncLock m_LockFileCopyStatus
              m_FileCopyStatus.FileSize += m_LowestResumePoint
            End SyncLock
            NumOfStreamsSkipped = 0
            m_LowestResumePoint = 0
          End If
        End If
      End If

      ' Whenever the resume point is zero, the source must start at position 0, even if the FileIO
      ' was left at another offset.
      If (m_LowestResumePoint = 0) AndAlso (SourceFileIO.CurrentFilePosition <> 0) Then
        'This probably means that we are recycling this same file ID for a different file.  SourceFileIO needs to be open already.
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Forcing re-position to stream start from offset={0:n0}", SourceFileIO.CurrentFilePosition), True, True)
        If Not SourceFileIO.SetFilePosition(0, IO.SeekOrigin.Begin) Then
          If SourceFileIO.LastMELRADEXException IsNot Nothing Then
            CreatePathEvent(SourceActionPath, EventSeverity.ErrorsImmediate, EventCategory.File, MELRADEX_Msg(4952), SourceFileIO.LastMELRADEXException)
          Else
            CreatePathEvent(SourceActionPath, EventSeverity.ErrorsImmediate, EventCategory.File, String.Format("Error repositioning file to beginning. Error={0}", SourceFileIO.LastError), Nothing, -SourceFileIO.LastError)
          End If
          SourceActionPath.ActionResult = ActionPath.ActionResults.CopyError
          MarkAllBusyPathsAction(ActionPath.ActionResults.CopyError)
          Exit Try
        End If
      End If

      'If there are FTP destinations, we always want to call PrepareToCopy, since we don't know what
      'Commands are needed for each individual previously recorded destinations.
      If DestHasFtp OrElse m_LowestResumePoint <> 0 Then
        If Not PrepareToCopy(m_LowestResumePoint) Then
          ' Failed destinations are split off. The source is marked CopyError only when none
          ' remain.
          SplitCopyRequest(False, False) 'Destinations that failed to post to FTP can be re-tried to create the file from 1st stream.
          If NumberOfCopyDestinations = 0 Then
            SourceActionPath.ActionResult = ActionPath.ActionResults.CopyError
            Exit Try
          End If
        End If

        Dim intNumOfPathsToProcess As Integer
        intNumOfPathsToProcess = 0
        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
          If ap.ActionResult = ActionPath.ActionResults.ExistsProcessNow Then
            intNumOfPathsToProcess += 1
          End If
        Next

        ' Returns False without marking the source when no path is still ExistsProcessNow.
        If intNumOfPathsToProcess = 0 Then
          Exit Try
        End If
      End If

      CopyFileSetResumePoint = True

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)

      ' The error is attached and then rethrown. Finally pops the routine entry on every exit,
      ' including Exit Try.
      Throw

    Finally

      cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)

    End Try

  End Function

  ''' <summary>
  ''' Copies streams SkippedStreamCount+1 through NumberOfStreams, then checks hashes per stream.
  ''' Returns True when the loop ends, including when every destination has dropped out. Returns
  ''' False on cancel, on a copy or sim-stream failure, on a hash failure without delta, or when no
  ''' hash was checked.
  ''' </summary>
  Private Function CopyFileEachStream(SourceFileIO As FileIOItem,
                                      SourceOpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags,
                                      SourceActionPath As ActionPath,
                                      ByRef SourceHashValue As Byte(),
                                      ByRef DeleteTempDestFiles As Boolean,
                                      NoStreamSupportForDests As Boolean,
                                      SkippedStreamCount As Integer) As Boolean
    Dim RoutineEntry As Integer

    Try
      RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CopyFileEachStream")

      Dim bytHashValue As Byte()
      Dim blnGenerateArchiveAttrStreams As Boolean
      Dim blnIsMFT As Boolean

      'Process each stream now
      blnGenerateArchiveAttrStreams = False
      blnIsMFT = False

      Dim objSourceExtractType As ArchInternalTypes
      objSourceExtractType = FileIOItem.ArchiveExtractType(SourceActionPath.FileName)

      If cMELRADEX.IsMFT AndAlso objSourceExtractType <> ArchInternalTypes.NormalFile Then
        blnIsMFT = True
      End If

      ' With one stream skipped the loop starts at stream 2. If the start index passes
      ' NumberOfStreams, nothing is copied and True is returned.
      For lngStreamIdx As Integer = 1 + SkippedStreamCount To SourceFileIO.NumberOfStreams

        If CancelAction Then Exit Try

        ' Exit For reaches Return True, unlike Exit Try, which returns False.
        If NumberOfCopyDestinations = 0 Then Exit For 'All destinations errored out.  Exit.

        Dim intDscWriteSeqNum As Integer
        ' Applies to MFT reparse sources only, from the second stream on. After one destination
        ' has needed a sim stream, this block is skipped for later streams.
        If cMELRADEX.IsMFT AndAlso lngStreamIdx > 1 AndAlso Not blnGenerateArchiveAttrStreams AndAlso objSourceExtractType = ArchInternalTypes.Reparse Then
          'After the first stream, the streams to archive are the $REPARSE stream
          'and the $DSC stream.  When archiving as a .ZIP, they have to be 
          'generated as FILE-Attributes sim streams.

          'Make sure that each remote destination that cannot support Archive Attribute sim streams (e.g. FTP)
          'have synthetic FILE-ATTRIBUTES streams defined. If any actually underlying destination can't support it, fail the destination
          Using objLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
            For Each objFileIO As FileIOItem In m_CopyLocalFileIOItems.Values
              Dim objLocalTargetPath As ActionPath

              'Find the target path that each FileIO is attached to.  
              objLocalTargetPath = m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing AndAlso ap.FileIOGuid.Equals(objFileIO.FileIOGuid)).FirstOrDefault
              If Not objLocalTargetPath.IsSourcePath AndAlso
              Not objFileIO.CanWriteStreams Then
                ' A destination that cannot take the FILE-Attributes sim stream fails the whole
                ' call.
                If CreateArchAttrSimStream(objFileIO, objLocalTargetPath) = False Then Exit Try
                blnGenerateArchiveAttrStreams = True
              End If
            Next
          End Using
        End If

        SetUdpInRemoteCopyRequest()

        ' The write sequence number restarts at 1 for each stream.
        intDscWriteSeqNum = 1
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing stream {0:n0} of {1:n0}", lngStreamIdx, SourceFileIO.NumberOfStreams))
        End If

        'Reset the last Data block written into the temporary destination file so we know when to close it.
        If m_CopyLocalFileIOItems IsNot Nothing Then
          Using objLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateReadLock(m_LockCopyLocalFileIOItems)
            For Each objFileIO As FileIOItem In m_CopyLocalFileIOItems.Values
              ' Reset for every stream so the last block of each stream can be recognised.
              objFileIO.LastWriteBlockSeqNumber = 0
            Next
          End Using
        End If

        Dim blnUsedSimpleCopy As Boolean
        blnUsedSimpleCopy = False

        If SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDeltaIfPossible Then
          'If copying more than 5 blocks we should go thru different algorithm
          Dim lngEstimatedNumOfBlocksToTransmit As Long
          ' Integer division: a stream of 6.5 blocks estimates 6 and passes the threshold. A
          ' stream of 5.9 blocks estimates 5 and uses the block copy.
          lngEstimatedNumOfBlocksToTransmit = SourceFileIO.NextStreamLength \ DataBlockSize
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Estimating {0:n0} blocks need to be transmitted. ", lngEstimatedNumOfBlocksToTransmit))
          End If

          ' AndAlso binds tighter than OrElse, so debug mode lowers the threshold to more than one
          ' block.
          If lngEstimatedNumOfBlocksToTransmit > 5 OrElse cMELRADEX.DebugMode AndAlso lngEstimatedNumOfBlocksToTransmit > 1 Then
            'Use a performance algorith where we use a checksum to efficiently chedk for deltas
            'in the file by sending the checksum to LC-Files and then comparing to see if we need to get the
            'differential blocks.
            If CopyWithDeltas(SourceFileIO) = False Then
              Dim blnAllCantDeltaDests As Boolean
              blnAllCantDeltaDests = False
              ' The flag turns True as soon as one destination is still in process, and the copy
              ' then goes on. Errored paths met before that destination are reset to NoActionYet
              ' with delta cleared, so they are retried as full copies.
              For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If ap.IsSourcePath = False AndAlso ap.ActionResult = ActionPath.ActionResults.ExistsProcessNow Then
                  blnAllCantDeltaDests = True
                  Exit For
                ElseIf ap.ActionResult = ActionPath.ActionResults.CopyError Then
                  'Downgrade to not copy with deltas
                  ap.ActionResult = ActionPath.ActionResults.NoActionYet
                  ap.OpenFlags = ap.OpenFlags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDeltaIfPossible
                End If
              Next

              If blnAllCantDeltaDests = False Then
                'Take the source file error out this file copy and try the next copy request.
                SourceActionPath.ActionResult = ActionPath.ActionResults.CopyError
                Exit Try
              End If
            End If
            'After it is successfully sent, the positioning is to the next stream or the end of the
            'header stream
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using BackupRead={0}, eos={1}", SourceFileIO.UsingBackupRead, SourceFileIO.EndOfStream), True, True)
            ' A delta copy leaves a BackupRead source inside the stream, so it is moved to the
            ' next stream unless already at its end.
            If SourceFileIO.UsingBackupRead AndAlso SourceFileIO.EndOfStream = False Then
              CType(SourceFileIO.FileStream, MELRADEXBackupStream).SkipToNextStream()
            End If
            ' Set after a delta copy so the block copy below is skipped for this stream.
            blnUsedSimpleCopy = True
          End If
        End If
        'Copy the block of data
        If blnUsedSimpleCopy = False Then
          If CopyFileBlocks(SourceFileIO, intDscWriteSeqNum, SourceFileIO.CurrentFilePosition, 0, False, SourceFileIO.UsingBackupRead) = False Then
            Exit Try
          End If
        End If

        'If the hashing is enabled for the file, then verify the hash values between 
        'source and destinations
        If SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyDests Then
          'Verify the temp file hasn was written correctly by the destination
          bytHashValue = SourceFileIO.HashValue()
          If lngStreamIdx = 1 Then
            SourceHashValue = bytHashValue
          End If
          Dim lngBytesProcessedDataStream As Long
          lngBytesProcessedDataStream = SourceFileIO.DataStreamSum
          Dim lngBytesProcessed As Long
          lngBytesProcessed = SourceFileIO.AllStreamsSum

          Dim blnHadHashFailures As Boolean
          blnHadHashFailures = False
          Dim bytS As Byte()
          bytS = Nothing
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            If bytHashValue Is Nothing Then
              cMELRADEX.cMELRADEXLog.InsertMsg("Source hash value is Nothing")
            Else
              cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source hash is: {0}", BitConverter.ToString(bytHashValue)))
            End If
          End If
          Dim intNumHashesVerified As Integer
          intNumHashesVerified = 0
          For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)

            Dim blnSkipHashCheck As Boolean
            blnSkipHashCheck = False

            If ap.IsSourcePath Then Continue For
            If ap.ActionResult <> ActionPath.ActionResults.ExistsProcessNow Then
              Continue For
            End If

            'Only destinations marked for verification are checked.
            If (ap.OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyDests) = MELRADEXFileRequest.MELRADEX_File_Request_Flags.None Then
              Continue For
            End If

            ' A TransmitDeltas event skips the compare and is cleared, but the path still counts
            ' as verified.
            If ap.ResultEx IsNot Nothing AndAlso ap.ResultEx.EventCategory = EventCategory.TransmitDeltas Then
              'Just skip this hash check to avoid false positives.
              blnSkipHashCheck = True
              ap.ResultEx = Nothing
            End If

            intNumHashesVerified += 1

            ' A zero-byte source with no bytes processed has nothing to compare.
            If SourceActionPath.SuperOpenParams.CurFileSize = 0 AndAlso blnSkipHashCheck = False Then
              If lngBytesProcessed = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Skipping CRC for zero-byte file.", True, True)
                Continue For
              End If
            End If

            'Verify that the hash value matches
            If blnSkipHashCheck = False Then
              bytS = Nothing
              If ap.CopyStats IsNot Nothing Then
                With ap.CopyStats
                  bytS = .HashValue
                  lngBytesProcessedDataStream = .BytesProcessedDataStream
                  .HashProvider = SourceFileIO.HashProvider
                End With
              End If

              If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If bytS Is Nothing Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("Dest hash value is NOTHING")
                Else
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination '{1}' hash value is {0}", BitConverter.ToString(bytS), m_TaskRequest.FullPath(ap.IdxPath)))
                End If
              End If
              ' A missing hash on either side counts as a failure.
              If (bytHashValue Is Nothing OrElse bytS Is Nothing OrElse Not bytHashValue.SequenceEqual(bytS)) Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Hash failed to verify", True, True)
                DeleteTempDestFiles = True
                blnHadHashFailures = True

                ' With delta copy, the failed destination is closed and deleted, reset to
                ' NoActionYet with delta cleared, and the loop checks the remaining destinations.
                If SourceOpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDeltaIfPossible Then
                  'There was a challenge during the copy of this stream, or the hash was bad.  
                  'Retry to copy the file from the beginning.
                  ap.OpenFlags = ap.OpenFlags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopyDeltaIfPossible)
                  Dim objORQDest As FileIOItem
                  If String.Compare(m_TaskRequest.ComServerName, ap.ComServerName, True) = 0 Then
                    'Local server.
                    objORQDest = Nothing
                    ' The entry is removed and the GUID cleared under the write lock. The file is
                    ' closed after the lock is released.
                    Using objLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                      objORQDest = m_CopyLocalFileIOItems.Item(ap.FileIOGuid)
                      m_CopyLocalFileIOItems.Remove(ap.FileIOGuid)
                      ap.FileIOGuid = Guid.Empty
                    End Using
                    objORQDest.CloseFile(ap.CopyStats, True)
                    Dim objGuid As Guid
                    objGuid = objORQDest.FileIOGuid
                    FileIOItem.DisposeFileIOClass(objGuid)
                  Else
                    Dim objOCIaRequest As FileTaskRequest
                    objOCIaRequest = m_TaskRequest.Clone
                    PrepDestinationRequest(objOCIaRequest)
                    objOCIaRequest.FileAction = FileTaskRequest.ActionRequests.CloseCopyErrorFile
                    'We just want to close the file and delete it.
                    objOCIaRequest.Flags = FileTaskRequest.RequestFlags.VerifyHashDeleteBadToo
                    Dim objEx As MELRADEXException
                    objEx = Nothing

                    For Each objPath As ActionPath In objOCIaRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                      If objPath.IdxPath = ap.IdxPath Then
                        objPath.ActionResult = ActionPath.ActionResults.ExistsProcessNow   'Process it now.
                        objOCIaRequest.ServiceItem = Nothing
                        objOCIaRequest.ComServiceAccessName = objPath.ComServiceAccessName
                        objOCIaRequest.ComServerName = objPath.ComServerName
                        objOCIaRequest.SourceId = Guid.Empty
                        ' A destination on the parent agent's server reuses the parent source id
                        ' and service item. Otherwise the source id stays empty.
                        If objOCIaRequest.ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                          objOCIaRequest.SourceId = m_ParentSourceId
                          objOCIaRequest.ServiceItem = m_ParentSourceAgent
                        End If
                        objOCIaRequest.AgentReg1 = objPath.AgentReg1
                        objOCIaRequest.AgentReg2 = objPath.AgentReg2
                        Exit For
                      End If
                    Next

                    FileIOService.cFileIOService.SendRequestToRemotes(objOCIaRequest, objEx, m_ParentSourceId, m_ParentSourceAgent)

                    ap.FileIOGuid = Guid.Empty
                  End If
                  CreatePathEvent(ap, DorleTra.MELRADEXCommon.EventSeverity.InitialInfo, EventCategory.Copy, MELRADEX_Msg(3476))
                  ap.ActionResult = ActionPath.ActionResults.NoActionYet    'Mark for next level of restart (with no existing file) will be retried.
                  ' Re-queues the request for immediate processing.
                  m_TaskRequest.WhenToProcess = DateTime.UtcNow    'Process the path again ASAP
                Else
                  'Discard this file and re-copy.
                  Dim objORQDest As FileIOItem
                  ' Without delta copy, the destination is closed but not deleted. The function
                  ' returns False at the first such failure, so later destinations are not
                  ' checked.
                  If String.Compare(m_TaskRequest.ComServerName, ap.ComServerName, True) = 0 Then
                    'Local server.
                    objORQDest = Nothing
                    Using objLock As MELRADEXReaderWriterWait = MELRADEXReaderWriterWait.CreateWriteLock(m_LockCopyLocalFileIOItems)
                      objORQDest = m_CopyLocalFileIOItems.Item(ap.FileIOGuid)
                      m_CopyLocalFileIOItems.Remove(ap.FileIOGuid)
                      ap.FileIOGuid = Guid.Empty
                    End Using
                    objORQDest.CloseFile(ap.CopyStats)
                    Dim objGuid As Guid
                    objGuid = objORQDest.FileIOGuid
                    FileIOItem.DisposeFileIOClass(objGuid)
                  Else
                    'Remote server. Send a request for that server to close the file.
                    Dim objORQ As FileTaskRequest
                    objORQ = m_TaskRequest.Clone
                    PrepDestinationRequest(objORQ)
                    objORQ.FileAction = FileTaskRequest.ActionRequests.CloseCopyErrorFile
                    'We just want to close the file and not delete it.
                    objORQ.Flags = FileTaskRequest.RequestFlags.None
                    objORQ.ParentRequestId = m_TaskRequest.RequestId
                    Dim objEx As MELRADEXException
                    objEx = Nothing

                    For Each objPath As ActionPath In objORQ.ActionPaths.Where(Function(p) p IsNot Nothing)
                      If objPath.IdxPath = ap.IdxPath Then
                        objPath.ActionResult = ActionPath.ActionResults.ExistsProcessNow   'Process it now.
                        objORQ.ServiceItem = Nothing
                        objORQ.ComServiceAccessName = objPath.ComServiceAccessName
                        objORQ.ComServerName = objPath.ComServerName
                        objORQ.SourceId = Guid.Empty
                        If objORQ.ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                          objORQ.SourceId = m_ParentSourceId
                          objORQ.ServiceItem = m_ParentSourceAgent
                        End If
                        objORQ.AgentReg1 = objPath.AgentReg1
                        objORQ.AgentReg2 = objPath.AgentReg2
                        Exit For
                      End If
                    Next

                    FileIOService.cFileIOService.SendRequestToRemotes(objORQ, objEx, m_ParentSourceId, m_ParentSourceAgent)

                    ap.FileIOGuid = Guid.Empty
                  End If
                  CreatePathEvent(ap, DorleTra.MELRADEXCommon.EventSeverity.InitialInfo, EventCategory.Copy, String.Format("Verify of write failed for destination Path={0}", FullPath(ap)))
                  ap.ActionResult = ActionPath.ActionResults.NoActionYet    'Mark for next level of restart (with no existing file) will be retried.
                  m_TaskRequest.WhenToProcess = DateTime.UtcNow    'Process the path again ASAP
                  Exit Try
                End If

              End If
            End If
          Next

          ' No destination was in process with verification enabled, so the copy stops.
          If intNumHashesVerified = 0 Then
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Exiting copy.  No hash check performed on path.  Must all be in error.")
            Exit Try
          End If

          If blnHadHashFailures Then
            'Destinations only: Closed the destination, deleted the destination
            'files and on the next level of restart with no existing files will replay them from
            'the beginning.
            SplitCopyRequest(False, False)
            'Count number of destination that are copy/resumed.
            If NumberOfCopyDestinations = 0 Then
              Exit Try
            End If
          End If
          ' The hash is restarted for each stream except after the last one.
          If lngStreamIdx <> SourceFileIO.NumberOfStreams Then
            'Setup hash provider to resume calculating hash value on next stream.  Initialize hash will destroy the existing provider and does the prep work for a fresh start.
            SourceFileIO.InitializeNewHash(m_HashProvider)
            SourceFileIO.CalculateCRC = True
            If lngStreamIdx = 1 Then
              ' Destinations without stream support are split off once, after the first stream,
              ' and m_SplitForStreams records that.
              If NoStreamSupportForDests Then
                'This is a one-time occurrence if we have not already split the copy request for stream support.
                m_SplitForStreams = True
                SplitCopyRequest(True, blnIsMFT)
              End If
            End If
          End If
        End If
      Next
      Return True

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)

      Throw

    Finally

      cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)

    End Try

  End Function

End Class
