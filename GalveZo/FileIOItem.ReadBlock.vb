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

    ''' <summary>
    ''' m_NumIOs and m_TotalReads grow with every ReadBlock call, and m_TotalRepositions with
    ''' every attempted seek.
    ''' </summary>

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
        If MoveMethod = SeekOrigin.Begin AndAlso FileOffset = CurrentFilePosition Then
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


#End Region ' GetSecurityDescriptor

#End Region ' General Methods

End Class
