#Region " Imports "

Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading.Tasks
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.FileBuffer
Imports MELRADEXFileIOShared.FileBuffer.SparseInfo
Imports MELRADEXFileIOShared.MELRADEXSecurityDescriptor
Imports MELRADEXFileIOShared.MELRADEXSubtask_FileItemVer2
Imports RalveTec
Imports Microsoft.SqlServer.Management.Smo.Agent
Imports System.Runtime.ExceptionServices

#End Region ' Imports

Partial Friend Class FileIOItem
    Implements IDisposable

#Region " Declarations "

    ''' <summary>
    ''' The Stream used to access this file.
    ''' </summary>
    Private m_FileStream As Stream

    Private m_DeltaSupport As Boolean
    Private m_UseBackupRead As Boolean
    ''' <summary>
    ''' m_NumIOs and m_TotalReads grow with every ReadBlock call, and m_TotalRepositions with
    ''' every attempted seek.
    ''' </summary>
    Private m_NumIOs As Integer
    Private m_TotalReads As Long
    Private m_TotalRepositions As Integer

    ' IDisposable

#End Region ' Declarations

#Region " General Methods "

#Region " ReadBlock "

    ''' <summary>
    ''' Reads the next block of data from a file, sends that data to the
    ''' caller and returns data or status to SubTask.
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <param name="BufferOffset">An option Offset value, bytes.</param>
    ''' <param name="NumberOfBytesToRead"></param>
    ''' <param name="NumberOfBytesRead"></param>
    ''' <param name="BlockOffset">[Optional] Offset to this block, bytes. Needed for Delta Differencing.</param>
    ''' <param name="BlockType">[Optional] Zero'ed at function start.</param>
    ''' <returns>True if successful, false if not.</returns>
    ''' <remarks>
    ''' Caller: <see cref="FileIOWork.ReadBlock"/>
    ''' </remarks>
    Friend Function ReadBlock(ByVal Buffer As Byte(),
        ByVal BufferOffset As Integer,
        ByVal NumberOfBytesToRead As Integer,
        ByRef NumberOfBytesRead As Integer,
        Optional ByRef BlockOffset As Long = 0,
        Optional ByRef BlockType As sectDescFlags = sectDescFlags.None) As Boolean

        Dim MyName As String = ModuleName & ".ReadBlock"
        Dim MyRet As Boolean = False
        Dim RoutineHandle As Integer

        Try
            RoutineHandle = cMELRADEX.MELRADEX_RoutinePush(MyName, PelneVex.MELRADEXEnums.ModuleIDs.FileIO)
            m_LastError = APIErrors.ERROR_SUCCESS
            m_LastException = Nothing
            NumberOfBytesRead = 0
            ' Counted even when the read ends at EOF or fails.
            m_NumIOs += 1
            m_TotalReads += 1
            ' Only these two bits are forced. Any other flags the caller passed in are kept,
            ' and IsBackupStream is added when backup reads are used.
            BlockType = BlockType Or sectDescFlags.ContainsData
            BlockType = BlockType And Not sectDescFlags.SparsePreceeds
            If m_UseBackupRead Then
                BlockType = BlockType Or sectDescFlags.IsBackupStream
            End If
            ' At end of file this succeeds with zero bytes read and BlockOffset unchanged, so
            ' callers must treat a zero count as the end rather than an error.
            If EOF Then
                MyRet = True
                Exit Try
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
                        "m_DeltaSupport={0}, CurrentFilePosition={1:n0}, BlockType={2}",
                        m_DeltaSupport, CurrentFilePosition, BlockType),
                    True, True)
            End If
            ' Taken before the read, so it is the file offset of the block's first byte, which
            ' delta differencing needs.
            BlockOffset = CurrentFilePosition

            IOStart()

            ' The snapshot is marked in use before each read.
            If Not String.IsNullOrEmpty(m_VSSSnapshotPath) Then
                cVssFunctions.SnapshotInUse(m_VSSSnapshotPath)
            End If

            Dim myState = New StreamState() With {
                .Buffer = Buffer,
                .BytesToProcess = NumberOfBytesToRead,
                .Offset = BufferOffset
            }

            ' We'll do our regular Filestream read method.
            NumberOfBytesRead = m_FileStream.Read(Buffer, BufferOffset, NumberOfBytesToRead)

            If Not WaitOnIo(True, myState, NumberOfBytesRead) Then
                If m_LastException Is Nothing Then
                    ' The code is kept non-positive: a LastError of 5 is reported as -5, and a
                    ' negative value passes through. Exit Function still runs Finally and
                    ' returns False.
                    m_LastException = New MELRADEXException(cMELRADEX, Nothing, If(LastError < 0, LastError, -LastError),
                        MELRADEX_Msg(MELRADEXSysMsg.msgUnableReadFile), EventSeverity.Error, EventCategory.FileIO)
                End If
                Exit Function
            End If

            MyRet = True

        Catch ex As MELRADEXException
            m_LastException = ex
        Catch ex As Exception
            m_LastException = New MELRADEXException("Unexpected error.", ex)
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error code={0}, DeltaSupport={1}", m_LastError, m_DeltaSupport), True, True)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineHandle)
        End Try

        Return MyRet

    End Function

#End Region ' ReadBlock

#Region " WriteBlockInternal "

    ''' <summary>
    ''' Writes a block to the file.
    ''' </summary>
    ''' <param name="Buffer">Pointer to the data to be written.</param>
    ''' <param name="Offset">The Offset into pData, bytes, where this IO begins.</param>
    ''' <param name="NumBytesToWrite">The Total number of bytes in pData to write.
    '''     Zero means to not try to write the contents, just complete the Task.</param>
    ''' <param name="FlushStream">True if the stream should be flushed after this IO.</param>
    ''' <returns>The number of bytes written.</returns>
    ''' <remarks>
    ''' Caller: WriteBlock, ExtendFile.
    ''' </remarks>
    Private Function WriteBlockInternal(ByVal Buffer() As Byte,
                                        ByVal Offset As Integer,
                                        ByVal NumBytesToWrite As Integer,
                                        ByVal LastBlockForFile As Boolean,
                                        ByVal FlushStream As Boolean) As Boolean

        Dim MyName As String = ModuleName & ".WriteBlockInternal"
        Dim MyRet As Boolean = False
        Dim RoutineHandle As Integer

        Try
            RoutineHandle = cMELRADEX.MELRADEX_RoutinePush(MyName, PelneVex.MELRADEXEnums.ModuleIDs.FileIO)
            ' APIs set an Error number if they error. Clear it here to make
            ' sure we can detect a new error after calling the APIs.
            m_LastError = APIErrors.ERROR_SUCCESS

            ' Will set m_LastError if any error below.
            IOStart()

            Dim myState = New StreamState() With {
                .Buffer = Buffer,
                .Offset = Offset,
                .BytesToProcess = NumBytesToWrite,
                .LastBlock = LastBlockForFile
            }

            ' Write to our Filestream.
            m_FileStream.Write(Buffer, Offset, NumBytesToWrite)

            If FlushStream AndAlso m_FileStream IsNot Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Starting flush of stream.", True, True)
                End If
                ' Read only when a flush was requested, and looked up per drive or share.
                Dim NDD As Single = cFileIOService.NeedDiskFlush(m_FilePathInfo.DriveOrShare)
                If TypeOf m_FileStream Is FileStream Then
                    Dim fs = CType(m_FileStream, FileStream)
                    ' Flush(True) also flushes the operating system's buffers to disk. It is
                    ' used only when NeedDiskFlush returns a value above zero.
                    fs.Flush(CBool(If(NDD > 0, 1, 0)))
                ElseIf TypeOf m_FileStream Is MELRADEXBackupStream Then
                    ' No need to Flush. The above call to WriteFile() will have already done an implicit flush.
                    ' But let's idle a little time before we allow the BL to send us another buffer to write.
                    ' Zero means don't wait at all. Zero allowed.
                    ' Unit is msec. MaxWait will generally be about 3.0 msec.
                    SleepHighRes(NDD * 3000, False)
                Else
                    m_FileStream.Flush()
                End If
            End If

            ' Let's make sure the IO completed successfully. If it didn't WaitoOnIo()
            ' will bubble the MELRADEXException.
            If Not WaitOnIo(False, myState, 0) Then
                ' The state object has failed, not the stream. Let's tell our 
                ' caller by clearing MyRet.
                Exit Function
            End If

            MyRet = True
        Catch ex As Exception
            ' After disposal, errors are swallowed and False is returned. Otherwise the
            ' exception is recorded and rethrown, so unlike ReadBlock a write failure reaches
            ' the caller.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                m_LastException = cMELRADEX.MELRADEXErr_LastException
                Throw
            End If
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineHandle)
        End Try

        Return MyRet

    End Function

#End Region ' WriteBlockInternal

#Region " WriteBlock Helpers "

    ''' <summary>
    ''' Sets up to copy data to Ftp by creating a file stream compatible
    ''' with writing data to an Ftp stream.
    ''' </summary>
    ''' <param name="ResumeOffset">The offset at which to start the copy.</param>
    ''' <param name="EmptySourceStream">If the stream is empty.</param>
    ''' <remarks></remarks>
    Public Sub PrepareFtpForCopy(ByVal ResumeOffset As Long, ByVal EmptySourceStream As Boolean)

        Dim MyName As String = ModuleName & ".PrepareFtpForCopy"
        Dim RoutineHandle As Integer

        Try
            RoutineHandle = cMELRADEX.MELRADEX_RoutinePush(MyName, PelneVex.MELRADEXEnums.ModuleIDs.FileIO)

            ' This should not happen.
            If Not m_IsFtp Then
                Throw New Exception(MELRADEX_Msg(MELRADEXSysMsg.msgNotFTP))
            End If

            ' With an empty source the stream is a MemoryStream and EOF is set, so a later
            ' ReadBlock returns at once with zero bytes.
            If EmptySourceStream Then
                ' There's nothing to copy so we won't use the MELRADEXFtp class. If
                ' there's no item, we won't queue it as an item, and therefore we
                ' won't call WriteBlock.  Therefore, we won't call the MELRADEXFtp class
                ' for this file and we won't do an Ftp upload.
                m_FileStream = New MemoryStream
                EOF = True
            Else
                ' ResumeOffset is passed through to the FTP class, which returns the stream
                ' that blocks are written to.
                m_FileStream = m_FtpClass.PrepareForCopy(ResumeOffset)
            End If

            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", m_FileStream.GetType.ToString), True, True)

        Catch ex As Exception
            ' We handle this in FSTWork().
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineHandle)

        End Try

    End Sub

#End Region ' WriteBlock Helpers

#Region " SetFilePosition "

    ''' <summary>
    ''' Sets this file's file pointer to the specified offset.
    ''' </summary>
    ''' <param name="FileOffset">New pointer position, bytes.
    '''     With Move Current, can be negative, offset from current.</param>
    ''' <param name="MoveMethod"></param>
    ''' <returns>True if successful, false if not.</returns>
    ''' <remarks>
    ''' Caller: <see cref="FileIOWork.SetFilePosition"/></remarks>
    Public Function SetFilePosition(ByVal FileOffset As Long, ByVal MoveMethod As SeekOrigin) As Boolean
        Dim MyName As String = ModuleName & ".SetFilePosition"
        Dim MyRet As Boolean
        Dim RoutineHandle As Integer

        ' Runs before the routine push and the Try, so this early return owes no pop.
        If FileOffset = CurrentFilePosition Then
            Return True
        Else
            MyRet = False
        End If

        Try

            ' Set before the push so the push and later log lines carry this task's id.
            If Not String.IsNullOrEmpty(TraceLogId) Then
                cMELRADEX.LogTaskId = TraceLogId
            End If

            RoutineHandle = cMELRADEX.MELRADEX_RoutinePush(MyName, PelneVex.MELRADEXEnums.ModuleIDs.FileIO)

            ' With no stream, this returns False with ERROR_INVALID_FUNCTION and no exception
            ' recorded.
            If m_FileStream Is Nothing Then
                m_LastError = APIErrors.ERROR_INVALID_FUNCTION
                Exit Try
            End If

            ' A Return inside the Try still runs Finally, so the routine is popped.
            If MoveMethod = SeekOrigin.Begin AndAlso FileOffset = m_FileStream.Position Then
                Return True
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format(
                        "Changing FileOffset from {0:n0} to {1:n0}, MoveMethod={2}",
                        CurrentFilePosition, FileOffset, MoveMethod.ToString),
                    True, True)
            End If

            ' Counted only when a seek is attempted, not for the early returns above.
            m_TotalRepositions += 1

            If m_FileStream.CanSeek Then

                ' EOF is cleared before seeking away, so the next ReadBlock reads again
                ' instead of returning zero bytes.
                If EOF AndAlso (FileOffset <> m_FileStream.Position) Then
                    EOF = False
                End If

                m_FileStream.Seek(FileOffset, MoveMethod)
            Else
                ' A stream that cannot seek is reported as a warning, and the position is left
                ' unchanged.
                m_LastError = APIErrors.ERROR_INVALID_FUNCTION
                m_LastException = New MELRADEXException(cMELRADEX, Nothing, 0, "Stream does not support repositioning.", EventSeverity.Warning, EventCategory.FileIO)
                Exit Try
            End If

            MyRet = True

        Catch ex As MELRADEXException
            m_LastException = ex
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            m_LastException = New MELRADEXException("Unexpected error.", ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineHandle)
        End Try

        Return MyRet

    End Function

#End Region ' SetFilePosition

#Region " GetSecurityDescriptor "

    ''' <summary>
    ''' This reads a file's security descriptor from either the security stream
    ''' or directly from the drive, depending on the MELRADEX_SecurityDescriptor_Flags.
    ''' It may read from a Local Drive, a Mapped Drive, or a UNC location.
    ''' The security only includes the Discretionary Access Control List (DACL).
    ''' It does not include the SACL, the owner/group information, nor any auditing information.
    ''' 
    ''' Note: It looks like Azure blobs will only supply the DACL and not auditing information
    ''' Confirmation and other info can be found here: https://blogs.msdn.microsoft.com/windowsazurestorage/2012/06/12/introducing-windows-azure-file-service/
    ''' </summary>
    ''' <param name="MelradexSD">The MELRADEX_SecurityDescriptor structure.</param>
    ''' <param name="IsFolder">True if it's a folder.</param>
    ''' <param name="AllowArchiveSecurity">True if allow archive type to get SD.</param>
    ''' <returns>True if successful, false if not.</returns>
    ''' <remarks>
    ''' 1. This calls the GetNamedSecurityInfo() Windows API. 
    '''    It retrieves SD as a DACL in Self-Relative Format.
    ''' 2. This also reads the STM_SecurityDescriptor alternate 
    '''    data stream.
    ''' </remarks>
    Public Function GetSecurityDescriptor(ByVal MelradexSD As MELRADEXSecurityDescriptor,
                                          ByVal IsFolder As Boolean,
                                          ByVal AllowArchiveSecurity As Boolean) As Boolean

        Dim MyName As String = ModuleName & ".GetSecurityDescriptor"
        Dim RoutineHandle As Integer
        Dim STM As MELRADEX_SimStream
        Dim MyRet As Boolean
        Dim CurPathInfo As MELRADEXPathInfo
        Dim STM_hFile As Microsoft.Win32.SafeHandles.SafeFileHandle = Nothing
        Dim pSTM_SD As IntPtr = IntPtr.Zero
        Dim pSD As IntPtr = IntPtr.Zero
        Dim pSD2 As IntPtr = IntPtr.Zero
        ' Saved because the archive checks below rewrite MelradexSD.Flags. Finally restores
        ' them, so the caller's flags come back unchanged.
        Dim ReadFlags As MELRADEX_SecurityDescriptor_Flags = MelradexSD.Flags
        ' This routine may use a lot of buffered log lines. Using cMELRADEX.DefaultFileIOBufferCount
        ' causes a lot of memory to be used when many threads are active saving this routine's
        ' log lines. Using a smaller value significantly saves memory ***and makes the log easier to read***.
        ' It also speeds up the copy somewhat due to not needing to write the log as often.
        Dim CurrentBufferedLinesMax As Integer = cMELRADEX.cMELRADEXLog.BufferedLinesMax

        MyRet = False

        Try

            ' Let's see if we can shorten the log file.
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax
            RoutineHandle = cMELRADEX.MELRADEX_RoutinePush(MyName, PelneVex.MELRADEXEnums.ModuleIDs.FileIO)

            ' Clears the thread's Win32 error so a later GetLastWin32Error reflects only calls
            ' made here.
            SetLastError(APIErrors.ERROR_SUCCESS)
            m_LastError = APIErrors.ERROR_SUCCESS
            ' Cleared first, so every early Exit Try leaves no descriptor behind from an
            ' earlier call.
            MelradexSD.SecurityDescriptor = Nothing
            CurPathInfo = MelradexSD.FilePath
            If CurPathInfo.IsAzureBlob Then
                ' Theoretically, an archive cannot be in MS Azure Storage anyway because
                ' any archive > 2 MG must be on a local drive or share, but it won't
                ' hurt to turn off security behavior right here.
                If Not AllowArchiveSecurity OrElse (CurPathInfo.FileExt = ".~~A") Then
                    Exit Try
                End If
                ' See if it's an archive file.
                If ArchiveExtractType(CurPathInfo.FullPath) <> ArchInternalTypes.cabRepaq Then
                    Exit Try
                End If
                ' Yes, it's a REPAQ archive. Read and return just the security descriptor for an archive file.
                ' ** Do Not write security descriptor content, just flags. Content was written to the archive file body.
                m_FileStream.Position = 0
                ' Each record in the stream is a MELRADEX_SimStream header of this marshalled
                ' size, followed by DataLength bytes of data.
                Dim STMSize As Integer = Marshal.SizeOf(STM)
                ' Turn off security behavior when archive stream corrupted
                Dim STMBuffer(STMSize - 1) As Byte
                Dim NumBytesRead As Integer
                ' This loop ends only through Exit Try: either the security record is found,
                ' or a header read comes up short at the end of the stream.
                Do
                    ' Read the header of the security stream.
                    NumBytesRead = FileStream.Read(STMBuffer, 0, STMBuffer.Length)
                    ' A short header read, including one at end of stream, ends the search
                    ' with no descriptor, MyRet False and ErrorCode still zero.
                    If NumBytesRead <> STMSize Then
                        ' Turn off security behavior.
                        ReDim STMBuffer(-1)
                        Exit Try
                    End If
                    ' Deserialize the data into the structure and extract 
                    ' the SD, if it exists, and return the data if it exists.
                    pSTM_SD = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(STM))
                    Marshal.Copy(STMBuffer, 0, pSTM_SD, STMSize)
                    STM = CType(Marshal.PtrToStructure(pSTM_SD, GetType(MELRADEX_SimStream)), MELRADEX_SimStream)
                    cMELRADEX.MELRADEX_MemoryFree(pSTM_SD)
                    pSTM_SD = IntPtr.Zero
                    ' Read the stream, if we found it.
                    If STM.Type = MELRADEX_SimStreamTypes.SecurityDescriptor Then
                        ' The 0 to 32768 bound is checked before the array is sized from
                        ' DataLength, so a corrupt header cannot drive the allocation.
                        If STM.DataLength < 0 OrElse STM.DataLength > 32768 Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring invalid security stream. ", True, True)
                            End If
                            ReDim STMBuffer(-1)
                            Exit Try
                        End If
                        Dim istm_pSD As Byte() = Nothing
                        ' Allocate a buffer for the Self-Relative SD content:
                        ReDim istm_pSD(STM.DataLength - 1)
                        ' Read in the stream's data. This pointer is already aligned
                        ' immediately after the stream header.
                        NumBytesRead = FileStream.Read(istm_pSD, 0, STM.DataLength)
                        If NumBytesRead <> STM.DataLength Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("Length error encountered while reading security: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}",
                                        NumBytesRead, STMSize),
                                    True, True)
                            End If
                            m_LastError = APIErrors.ERROR_INVALID_DATA
                            ReDim istm_pSD(-1)
                            ReDim STMBuffer(-1)
                            Exit Try
                        End If
                        ' Parses the self-relative binary form from offset 0. A malformed
                        ' descriptor throws, and the Catch rethrows it.
                        MelradexSD.SecurityDescriptor =
                            New CommonSecurityDescriptor(IsFolder, IsFolder, istm_pSD, 0)
                        ' We no longer need the bytes.
                        ReDim istm_pSD(-1)
                        ReDim STMBuffer(-1)

                        If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso
                            ((cMELRADEX.cMELRADEXLog.DetailLevel And LogDetailLevels.SecurityDescriptors) <> 0 OrElse
                             (MelradexSD.Flags And MELRADEX_SecurityDescriptor_Flags.NoMelradexLogging) = 0) Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(TraceSecurityDescriptor(MelradexSD.SecurityDescriptor), True, True)
                        End If
                        MyRet = True
                        Exit Try
                    Else
                        ' Skip this stream's data portion and get the next stream header, if it exists.
                        Dim OldCurrentFilePosition As Long
                        OldCurrentFilePosition = FileStream.Position
                        ' Skips the data of a record that is not the security record, relative
                        ' to the current position, so the next read lands on the following
                        ' header.
                        FileStream.Seek(STM.DataLength, SeekOrigin.Current)
                    End If
                Loop Until STM.Type = MELRADEX_SimStreamTypes.SecurityDescriptor

                ' Failed to find it, no need to write security. (Don't include the return code in the log.)
                ReDim STMBuffer(-1)
                Exit Try
            End If

            ' Let's prevent any attempt to get security info for an archive file until
            ' we have the ability to open and close any archive file and can check to see if
            ' the archive file is really a Repaq version 9 archive, AND have the archive
            ' file security available for the call.
            If AllowArchiveSecurity AndAlso (CurPathInfo.FileExt = ".~~A") Then
                Dim Type As ArchInternalTypes
                Type = ArchiveExtractType(CurPathInfo.FullPath)
                Select Case Type
                    Case ArchInternalTypes.cabRPQ_V10, ArchInternalTypes.cabRPQ_V9

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format(
                                    "Cannot return security for archive file type={0}", Type),
                                True, True)
                        End If
                        Exit Try
                    Case ArchInternalTypes.cabRPQ_V8, ArchInternalTypes.cabRPQ_V7
                        MelradexSD.Flags = (MelradexSD.Flags Or MELRADEX_SecurityDescriptor_Flags.NoSTM) And Not MELRADEX_SecurityDescriptor_Flags.NoAPI
                    Case Else
                        ' We have to assume it is REPAQ compressed and get the security.
                        ' It could also be a CRC file or, in the future, another proprietary REAQ archive type.
                        MelradexSD.Flags = (MelradexSD.Flags Or MELRADEX_SecurityDescriptor_Flags.NoAPI) And Not MELRADEX_SecurityDescriptor_Flags.NoSTM
                End Select
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Reading security values from {0}, Flags={1}",
                    MelradexSD.FilePath.FullPath,
                    MelradexSD.Flags.ToString), True, True)
            End If

            ' If the SimStream is allowed, then read the SD from the STM. This is
            ' quicker than the GetNamedSecurityInfo() API.
            If (MelradexSD.Flags And
               (MELRADEX_SecurityDescriptor_Flags.NoAPI Or MELRADEX_SecurityDescriptor_Flags.NoSTM)) <> 0 Then
                ' We got the Flags to allow the MELRADEX SimStream.
                Dim dwRead As Integer = 0
                Dim dwLow As Long = 0
                Dim tmpPath As String = CurPathInfo.InternalPath
                If (MelradexSD.Flags And MELRADEX_SecurityDescriptor_Flags.NoSTM) <> 0 Then
                    ' The ":~MELRADEXSecur" path spec is used by CopyVvr()
                    ' when reading the archive's residual security stream.
                    tmpPath &= ":~MELRADEXSecur"
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                            "Security stream read from alternate data stream: " & tmpPath, True, True)
                    End If
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(
                            "Security stream read from SimStream: " & tmpPath, True, True)
                    End If
                End If
                ' Try to set the file pointer to the beginning of the ~~SPISECUR
                ' stream. Even if we can, the first 100 bytes or so is usually
                ' enough to tell us if the security descriptor is OK or corrupt.
                ' Note that the stream is not sparse, and it is not compressed,
                ' therefore we will get the whole stream in one contiguous read.
                STM_hFile = CreateFile(tmpPath,
                    AccessFlags.GENERIC_READ, ShareFlags.FILE_SHARE_READ Or ShareFlags.FILE_SHARE_WRITE,
                    IntPtr.Zero, CreationFlags.OPEN_EXISTING, FileFlags.FILE_FLAG_BACKUP_SEMANTICS Or FileFlags.FILE_FLAG_SEQUENTIAL_SCAN, IntPtr.Zero)
                If STM_hFile.IsInvalid Then
                    m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                    ' A missing stream gives MyRet False with ErrorCode zero and
                    ' SecurityDescriptor Nothing: no security to copy, rather than a failure.
                    If m_LastError = APIErrors.ERROR_FILE_NOT_FOUND Then
                        ' This is not necessarily an error. The sec stream may not exist.
                        m_LastError = APIErrors.ERROR_SUCCESS
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("No Security stream was found.", True, True)
                        End If
                    End If
                    Exit Try
                End If
                If (MelradexSD.Flags And MELRADEX_SecurityDescriptor_Flags.NoAPI) <> 0 Then
                    ' Remember, a file in an archive will already have the pre-existing
                    ' security in the file's SD stream. If there are multiple data streams
                    ' in the file, each one will have its own SD stream even though they'd
                    ' all be the same content but with a different name. If there are
                    ' multiple files with the same content in the same archive, each such
                    ' file will also get its own separate SD stream.
                    Do
                        ' First check to see if this is the stream we're looking for.
                        If pSTM_SD <> IntPtr.Zero Then
                            ' First free the previous allocation.
                            cMELRADEX.MELRADEX_MemoryFree(pSTM_SD)
                        End If
                        pSTM_SD = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(STM))
                        If Not ReadFile(STM_hFile, pSTM_SD,
                                Marshal.SizeOf(STM),
                                dwRead, IntPtr.Zero) Then
                            m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                            Exit Try
                        End If
                        ' Reaching the end of the stream without a security record leaves
                        ' m_LastError at success, so the result is no descriptor rather than
                        ' an error.
                        If dwRead = 0 Then
                            ' No more sec streams found in the BackupRead data set.
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("EOF encountered while reading stream header", True, True)
                            End If
                            GoTo VerifyExitPoint
                        ElseIf dwRead <> Marshal.SizeOf(STM) Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("Length error encountered while reading stream header: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}",
                                        dwRead, Marshal.SizeOf(STM)),
                                    True, True)
                            End If
                            m_LastError = APIErrors.ERROR_INVALID_DATA
                            GoTo VerifyExitPoint
                        End If
                        ' Deserialize the data into the structure and extract the SD and name, if they exist.
                        ' We don't need the name.
                        STM = CType(Marshal.PtrToStructure(pSTM_SD, GetType(MELRADEX_SimStream)), MELRADEX_SimStream)
                        If STM.Type <> MELRADEX_SimStreamTypes.SecurityDescriptor Then
                            ' This stream is not the sec stream. Skip to the next Stream header, if any.
                            If Not SetFilePointerEx(STM_hFile, STM.DataLength, 0, SeekOrigin.Current) Then
                                m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(
                                        String.Format("Error repositioning to next stream header: Error={0}, sizeof(StreamHdr)={1:n0}",
                                            m_LastError, Marshal.SizeOf(STM)),
                                        True, True)
                                End If
                                GoTo VerifyExitPoint
                            End If
                        Else
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("StreamHdr: Type={0} , DataLength={1:n0} , Flags={2} , NameLength={3:n0} ",
                                        STM.Type, STM.DataLength, STM.Flags, STM.NameLength),
                                    True, True)
                            End If
                            ' These bounds are checked before dwLow sizes the allocation, so a
                            ' corrupt header cannot ask for a negative or over-32768
                            ' descriptor.
                            If STM.DataLength < 0 OrElse
                               STM.DataLength > 32768 OrElse
                               STM.NameLength < 0 Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring invalid security stream. ", True, True)
                                End If
                                GoTo VerifyExitPoint
                            End If
                            Exit Do
                        End If
                    Loop
                    ' The read covers both the data and the name that follow the header. A
                    ' DataLength of 200 with a NameLength of 0 reads 200 bytes.
                    dwLow = STM.DataLength + STM.NameLength
                End If

                ' A zero length means no header was scanned, which happens when only NoSTM is
                ' set. The whole stream is then read into a fixed 32768-byte buffer.
                Dim AllocLen As Integer = CInt(dwLow)
                If AllocLen = 0 Then
                    AllocLen = 32768 ' Safe because the ~~SPISECUR stream can never be in an archive file.
                End If

                ' NOTE: GetSecurityDescriptorLength() does NOT work for a qualified pointer, and the
                '       code page is probably a Unicode though all that doesn't need to be considered.
                '       The IS is determined by the content of the SD itself, not the code page it is in.
                '       (Actually, the buffer length is irrelevant,so why it needs such a length is
                '        beyond our understanding. A constant such as SECURITY_DESCRIPTOR_MIN_LENGTH
                '        is irrelevant. Evidently its only function it to do some basic checks on an
                '        alleged SD. That the len is to large and/or contains uninitialized garbage
                '        beyond the end of the SD seem to be irrelevant.)

                pSD = cMELRADEX.MELRADEX_MemoryAllocate(AllocLen)
                Dim lLenToRead As Integer = AllocLen
                Dim pTmp As IntPtr = pSD
                Dim lTotBytesRead As Long = 0
                Do Until lLenToRead <= 0
                    ' Read the minimum SD length into our allocated buffer.
                    If Not ReadFile(STM_hFile, pTmp, lLenToRead, dwRead, IntPtr.Zero) Then
                        m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                        Exit Try
                    End If
                    ' A zero-byte read before dwLow is reached, or an empty stream on the
                    ' unscanned path, is reported as ERROR_INVALID_DATA and no descriptor is
                    ' returned.
                    If dwRead = 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format("Length error encountered while reading archive dates: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}",
                                    lTotBytesRead, Marshal.SizeOf(STM)),
                                True, True)
                        End If
                        m_LastError = APIErrors.ERROR_INVALID_DATA
                        Exit Try
                    End If
                    ' This should always be set. It always us 100% of the read.
                    lTotBytesRead += dwRead
                    ' Advance the pointer for the next loop.
                    pTmp = New IntPtr(pTmp.ToInt64 + dwRead)
                    lLenToRead -= dwRead
                    ' With dwLow zero this exits after the first non-empty read, so the
                    ' unscanned path makes exactly one ReadFile call. Otherwise reads repeat
                    ' until dwLow bytes arrive: for a dwLow of 300, a read of 200 then one of
                    ' 100, with pTmp advanced by 200 in between.
                    If lTotBytesRead >= dwLow Then
                        Exit Do
                    End If
                Loop
                ' Check that what we have is a valid SD and make a CommonSecurityDescriptor
                If Not IsValidSecurityDescriptor(pSD) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("IsValidSecurityDescriptor=False", True, True)
                    End If
                    Exit Try
                End If
                ' The buffer can be larger than the descriptor, up to 32768 bytes. Only the
                ' length the descriptor itself reports is copied, so a 120-byte descriptor
                ' yields a 120-byte array.
                Dim t As Integer = GetSecurityDescriptorLength(pSD)
                Dim bContent(t - 1) As Byte
                Marshal.Copy(pSD, bContent, 0, t)
                MelradexSD.SecurityDescriptor =
                    New CommonSecurityDescriptor(IsFolder, IsFolder,
                        bContent, 0)
                If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso
                    ((cMELRADEX.cMELRADEXLog.DetailLevel And LogDetailLevels.SecurityDescriptors) <> 0 OrElse
                     (MelradexSD.Flags And MELRADEX_SecurityDescriptor_Flags.NoMelradexLogging) = 0) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(TraceSecurityDescriptor(MelradexSD.SecurityDescriptor), True, True)
                End If
                MyRet = True
                ' Remember to clear the managed array.
                ReDim bContent(-1)
' Target for header-scan failures. MyRet stays False and m_LastError holds whatever the failing
' step set.
VerifyExitPoint:
                Exit Try
            End If

            ' If we make it here, then we need to read the ACL from the actual file in
            ' the HDD. We have to round-trip to the kernel code to get the SD.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using GetnamedSecurityInfo for {0}",
                                                     MelradexSD.FilePath.FullPath),
                                       True, True)
            End If
            Dim InternRet As APIErrors
            Dim Retries As Integer = 0
            Do
                Dim Retry As Boolean = False
                ' The Win32 result comes back as the return value, not through GetLastError.
                ' pSD2 is allocated by the API and released with LocalFree in Finally.
                InternRet =
                    CType(GetNamedSecurityInfo(MelradexSD.FilePath.InternalPath,
                                                SE_OBJECT_TYPE.SE_FILE_OBJECT,
                                                MelradexSD.SecInfo, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero,
                                                IntPtr.Zero, pSD2), APIErrors)
                ' A success code with a null descriptor falls through to the last Else, giving
                ' MyRet False with ErrorCode zero.
                If InternRet = APIErrors.ERROR_SUCCESS AndAlso pSD2 <> IntPtr.Zero Then
                    ' We have what we wanted, so now we generate a managed
                    ' CommonSecurityDescriptor object. Hopefully there is not an x-plat
                    ' bug in GetSecurityDescriptorLength() that truncates the SD.
                    m_LastError = APIErrors.ERROR_SUCCESS
                    Dim t As Integer = GetSecurityDescriptorLength(pSD2)
                    Dim bContent(t - 1) As Byte
                    Marshal.Copy(pSD2, bContent, 0, t)
                    MelradexSD.SecurityDescriptor =
                        New CommonSecurityDescriptor(IsFolder, IsFolder, bContent, 0)
                    ' Remember to clear the managed array.
                    ReDim bContent(-1)
                    If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso
                        ((cMELRADEX.cMELRADEXLog.DetailLevel And LogDetailLevels.SecurityDescriptors) <> 0 OrElse
                         (MelradexSD.Flags And MELRADEX_SecurityDescriptor_Flags.NoMelradexLogging) = 0) Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(TraceSecurityDescriptor(MelradexSD.SecurityDescriptor), True, True)
                    End If
                    MyRet = True
                    Exit Do
                ElseIf InternRet = APIErrors.ERROR_PRIVILEGE_NOT_HELD AndAlso Retries = 0 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("GetNamedSecurity returned error=1314, will retry after setting privileges.", True, True)
                    End If
                    If CurThreadPoolItem IsNot Nothing Then
                        If CurThreadPoolItem.ResetPrivileges(PathServerName) Then
                            Retry = True
                            Retries += 1
                        Else
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Failed to enable privileges.", True, True)
                            End If
                            m_LastError = InternRet
                        End If
                    Else
                        m_LastError = InternRet
                    End If
                Else
                    m_LastError = InternRet
                End If
                If Not Retry Then
                    Exit Do
                End If
            Loop

        Catch ex As Exception
            ' After disposal, exceptions are swallowed and False is returned. Otherwise the
            ' error is attached and rethrown.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex)
                ' Rethrow. This is a hard failure, not something that allows
                ' no security to be written with a non-zero return code.
                Throw
            End If
        Finally
            If STM_hFile IsNot Nothing Then
                STM_hFile.Dispose()
                STM_hFile = Nothing
            End If
            ' We must make sure this is a valid value. Otherwise we could
            ' end up saying, "No, we didn't copy the SD."
            MelradexSD.ErrorCode = CInt(m_LastError)
            If pSD2 <> IntPtr.Zero Then
                LocalFree(pSD2)
            End If
            If pSD <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(pSD)
            End If
            If pSTM_SD <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(pSTM_SD)
            End If
            MelradexSD.Flags = ReadFlags
            cMELRADEX.MELRADEX_RoutinePop(RoutineHandle)
            ' Restores the log buffer limit lowered at the start of the Try, on every exit.
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = CurrentBufferedLinesMax
        End Try

        Return MyRet

    End Function

#End Region ' GetSecurityDescriptor

#End Region ' General Methods

End Class
