Imports PelneVex
Imports PelneVex.WinAPIs
Imports DorleTra
Imports MELRADEXLicenseLib4
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.FileBuffer

Partial Friend Class FileIOItem
    Implements IDisposable


    Private m_FileHandle As Microsoft.Win32.SafeHandles.SafeFileHandle
    Private m_FileRequest2 As MELRADEXFileIOShared.MELRADEXFileRequest2
    Private m_OpenDesiredAccess As PelneVex.MELRADEXEnums.AccessFlags
    Private m_OpenShareMode As PelneVex.MELRADEXEnums.ShareFlags
    Private m_ptrOpenSecurityAttributes As IntPtr
    Private m_OpenFlagsAndAttributes As Integer
    Private m_CanWriteStreams As Boolean ' in a backuptape
    Private m_CanWriteArchSimStreams As Boolean ' in a archive simulation
    Private m_DestinationPathInfo As MELRADEXFileIOShared.MELRADEXPathInfo
    Private m_DeltaSupport As Boolean
    Private m_ProcessingBkupReadBuf As Boolean
    Private m_UseBackupWrite As Boolean
    Private m_IsEFSFileFormat As Boolean
    Private m_clsHash As MELRADEXCrypto.Hash
    Private m_BackupSecurity As Boolean
    Private m_RestoreSecurity As Boolean
    Private m_CopySecurity As Boolean
    Private m_IsArchiveSource As Boolean
    Private m_SecurityStreamWritten As Boolean
    Private m_RestoreSecurityDescriptor As System.Security.AccessControl.CommonSecurityDescriptor
    Private m_NumIOs As Integer
    Private m_PrimaryStream As Boolean
    Private m_TotalWrites As Long ' total # of Bytes written in all streams
    Private m_BytesLeftInStream As Long ' total # of bytes left in the current stream.
    Private m_SecurityStream() As Byte
    Private m_BytesInSecurityStream As Integer
    Private m_SecurityStreamHeaderLength As Integer
    Private m_StreamNumber As Integer


    '   INPUT : Buffer-Byte Buffer to write to file
    '           NumBytesToWrite-# of bytes in Buffer to write
    '   OUTPUT: NumBytesWritten-# of bytes actually written
    ' RETURNS : True if successful, else False. Use .FileError to determine actual error
    Private Function WriteBlock(ByVal Buffer() As Byte, _
                                ByVal NumBytesToWrite As Integer, _
                            ByRef NumBytesWritten As Integer, _
                            ByRef DataBytesWritten As Integer, _
                            ByVal BlockType As sectDescFlags, _
                            ByVal HdrBytesInBuffer As Integer, _
                            ByVal FlushStream As Boolean) As Boolean

        Const RoutineName As String = "WriteBlock"
        Dim lvRetVal As Boolean
        Dim XferRoutine As String
        Dim RoutineId As Integer
        Dim StartPos As Integer = 0
        Dim EndPos As Integer = 0
        Dim ArchiveStreamName As String
        Dim ValidStream As Boolean
        Dim VariableDataStart As Integer
        Dim HeaderBytes As Integer
        Dim StreamHeader As WIN32_STREAM_ID
        Dim StreamName As String
        Dim SimStream As MELRADEX_SimStream
        Dim SimArchUpdate As MELRADEX_ArchiveDates


        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, MELRADEXEnums.StackFieldTypes.stkIgnoreFields)

            lvRetVal = False
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("NumBytesToWrite=" & NumBytesToWrite.ToString("n0") & ", " & _
                                                                    "BlockType=" & BlockType.ToString & ", " & _
                                                                    "HdrBytesInBuffer=" & HdrBytesInBuffer.ToString("n0"), _
                                                    True, True)

            NumBytesWritten = 0
            DataBytesWritten = 0
            ' This clears both the thread's Win32 error and the stored error, so a failure
            ' reported later comes from this call.
            SetLastError(APIErrors.NO_ERROR)
            m_LastError = APIErrors.NO_ERROR
            Dim BytesLeftInBuffer As Integer = NumBytesToWrite

            ' Both counters go up by one per call, whatever the block size.
            m_NumIOs += 1
            m_TotalWrites += 1

            ' Blocks not flagged as BackupSecurityData are plain data with no stream headers. Both
            ' counts are set to the full length whether or not the write succeeds.
            If ((BlockType And sectDescFlags.BackupSecurityData) = 0) Then
                m_ProcessingBkupReadBuf = False
                If WriteBlockInternal(Buffer,
                                      StartPos,
                                      NumBytesToWrite,
                                      (BlockType And sectDescFlags.WriteEndOfData) <> 0,
                                      FlushStream) Then
                    lvRetVal = True
                End If

                NumBytesWritten += NumBytesToWrite
                DataBytesWritten += NumBytesToWrite
                Return lvRetVal
            End If

            ' We need to add back in the BackupRead Header and name information...

            StartPos = 0
            ' The whole input block is treated as belonging to one stream. Every byte from
            ' StartPos to NumBytesToWrite goes to, or is skipped for, the stream chosen below.
            EndPos = NumBytesToWrite ' this isn't limited to block size...
            m_ProcessingBkupReadBuf = True 'i.e. not normal block write..
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Processing BackupRead block. Bytes remaining in stream=" & m_BytesLeftInStream.ToString("n0"), True, True)
            ValidStream = False

            ' This keeps the block start so that the security capture below can take the stream
            ' header along with its data.
            VariableDataStart = StartPos

            ' m_UseBackupWrite=True for 
            '   -Using BACKUP_WRITE to recreate the file.  Save file can be from a BackupRead OR a
            '        Archive Sim Save File.
            If HdrBytesInBuffer Then
                ' We already verified that the block starts with the WIN32_STREAM_ID struct,
                ' Let's get the attributes:
                m_BytesInSecurityStream = -1 ' indicates the security buffer has not been initialized
                StreamHeader = New WIN32_STREAM_ID
                ' The header is read at fixed offsets: id at 0, attributes at 4, the 64-bit size
                ' at 8 and the name size at 16. The name then starts at byte 20. StartPos is left
                ' on the first byte after the name, or on byte 20 when there is no name.
                StreamHeader.dwStreamId = BitConverter.ToInt32(Buffer, StartPos)
                StreamHeader.dwStreamAttributes = BitConverter.ToInt32(Buffer, StartPos + 4)
                StreamHeader.Size = BitConverter.ToInt64(Buffer, StartPos + 8)
                StreamHeader.dwStreamNameSize = BitConverter.ToInt32(Buffer, StartPos + 16)
                StartPos += 20
                StreamName = String.Empty
                If StreamHeader.dwStreamNameSize Then
                    ' dwStreamNameSize counts bytes, not characters, because the name is UTF-16. A
                    ' 6-byte name therefore decodes to 3 characters.
                    StreamName = System.Text.Encoding.Unicode.GetString(Buffer,
                                                                        StartPos,
                                                                        StreamHeader.dwStreamNameSize)
                    StartPos += StreamHeader.dwStreamNameSize
                End If

                ' Decide whether to copy this stream:
                m_PrimaryStream = False
                ' The stream size counts only the data after the header and name. From here on,
                ' m_BytesLeftInStream tracks data still expected for this stream.
                m_BytesLeftInStream = StreamHeader.Size
                ValidStream = False
                Dim StreamNameChanged As Boolean = False
                ' HeaderBytes is everything before the stream data in this block. It is taken off
                ' BytesLeftInBuffer once the header has been written.
                HeaderBytes = Runtime.InteropServices.Marshal.SizeOf(StreamHeader) + StreamHeader.dwStreamNameSize
                Select Case StreamHeader.dwStreamId
                    Case StreamIds.BACKUP_DATA
                        ArchiveStreamName = "Normal Data"
                        ValidStream = True
                        m_PrimaryStream = True
                    Case StreamIds.BACKUP_SECURITY
                        ArchiveStreamName = "Security Stream"
                        ' Each new security header drops any earlier captured security.
                        m_SecurityStream = Nothing
                        m_SecurityStreamHeaderLength = 0

                        ' Security is captured only with BackupWrite and at least one security
                        ' option set.
                        If (m_RestoreSecurity OrElse m_BackupSecurity OrElse m_CopySecurity) AndAlso m_UseBackupWrite Then
                            'Want to both create a new SecurityStream and pickup the backed up security
                            'We save the current header to form the new sream. 
                            Dim lvSecHeader As WIN32_STREAM_ID
                            lvSecHeader = New WIN32_STREAM_ID
                            lvSecHeader.dwStreamAttributes = StreamHeader.dwStreamAttributes
                            lvSecHeader.dwStreamId = StreamHeader.dwStreamId
                            lvSecHeader.dwStreamNameSize = StreamHeader.dwStreamNameSize
                            lvSecHeader.Size = StreamHeader.Size
                            m_SecurityStreamHeaderLength = 20 + lvSecHeader.dwStreamNameSize
                            ' The capture buffer holds the header, the name and the whole stream.
                            ' With a 20-byte header, no name and Size 100, the upper bound is 119,
                            ' which gives 120 bytes. CInt throws OverflowException if the sum goes
                            ' past Integer.MaxValue.
                            ReDim m_SecurityStream(CInt(m_SecurityStreamHeaderLength + lvSecHeader.Size) - 1)
                            ' Zero tells the capture step below to copy from the block start,
                            ' header included. Later blocks for the same stream are appended after
                            ' it.
                            m_BytesInSecurityStream = 0
                        End If

                        ' The source security stream is passed through unchanged only when the
                        ' request carries no descriptor of its own. Otherwise ValidStream stays
                        ' False and the stream is skipped.
                        If m_CopySecurity AndAlso Not m_BackupSecurity Then
                            ' If we are to copy security, there are two possibilities. One with BACKUP_WRITE to for BackupRead/BackupWrite, CopyStream
                            If m_FileRequest2.SecurityDescriptor Is Nothing OrElse m_FileRequest2.SecurityDescriptor.Length = 0 Then
                                ArchiveStreamName = "Security Stream to Copy"
                                ValidStream = True
                                m_SecurityStreamWritten = True
                            End If
                            ' Copy is only supported with BWrite going as backup/restore data to target
                        ElseIf m_BackupSecurity AndAlso m_UseBackupWrite Then
                            ' This is the BACKUP portion of the copy for BackupSecurity that receives the data from the source
                            'This will copy the data from the source security stream to an alternate stream. 
                            'Windwos will only update a security stream if it already exists and is identical.      

                            If m_FileRequest2.SecurityDescriptor Is Nothing OrElse m_FileRequest2.SecurityDescriptor.Length = 0 Then
                                StreamHeader.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA
                                StreamName = ":~MELRADEXSecur:$DATA"
                                StreamHeader.dwStreamNameSize = 32
                                StreamNameChanged = True
                                ' By clearing this flag backSecurity won't restore ACLs because only primary streams can process it
                                StreamHeader.dwStreamAttributes = StreamHeader.dwStreamAttributes And Not StreamAttributes.BACKUP_ATTR_SUB_STREAMS_SUPPORTED
                                ArchiveStreamName = "Backup Security Data"
                                ValidStream = True
                                m_SecurityStreamWritten = True

                            Else
                                ' This is needed since we have modified the header already in the request group to indicate the stream that we want to use backupread and backupwrite to read. 
                                ' We now need to add a header for the stream so we can calculate the size (which we have), write the header here before our first write to a file stream.
                                ' This header is used to do this.
                                Dim TgtSecSteamHeader As WIN32_STREAM_ID = New WIN32_STREAM_ID
                                TgtSecSteamHeader.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA
                                Dim TgtSecStreamName As String = ":~MELRADEXSecur:$DATA"
                                TgtSecSteamHeader.dwStreamNameSize = 32
                                ' By clearing this flag backSecurity won't restore ACLs because only primary streams can process it
                                TgtSecSteamHeader.dwStreamAttributes = StreamHeader.dwStreamAttributes And Not StreamAttributes.BACKUP_ATTR_SUB_STREAMS_SUPPORTED
                                TgtSecSteamHeader.Size = m_FileRequest2.SecurityDescriptor.Length

                                ' Add the stream header and data with the security descriptor so the file will be restored with this security info.

                                Dim TgtSecStreamBuffer(19 + TgtSecSteamHeader.dwStreamNameSize + m_FileRequest2.SecurityDescriptor.Length) As Byte
                                ' Get the StreamID from the header using Marshal.
                                Dim Int32Bytes As Byte()
                                'Start at the beginnoing of the original header for the stream we want to copy.
                                Int32Bytes = BitConverter.GetBytes(CInt(TgtSecSteamHeader.dwStreamId))
                                Dim index As Integer = 0
                                Int32Bytes.CopyTo(TgtSecStreamBuffer, index)
                                'Add in the length of the Int32Bytes array to index
                                index += Int32Bytes.Length
                                Int32Bytes = BitConverter.GetBytes(CInt(TgtSecSteamHeader.dwStreamAttributes))
                                Int32Bytes.CopyTo(TgtSecStreamBuffer, index)
                                'Add in the length of the Int32Bytes array to index
                                index += Int32Bytes.Length
                                Dim Int64Bytes As Byte() = BitConverter.GetBytes(TgtSecSteamHeader.Size)
                                Int64Bytes.CopyTo(TgtSecStreamBuffer, index)
                                'Add in the length of the Int64Bytes array to index
                                index += Int64Bytes.Length
                                'Get dwSteamNameSize
                                Int32Bytes = BitConverter.GetBytes(TgtSecSteamHeader.dwStreamNameSize)
                                Int32Bytes.CopyTo(TgtSecStreamBuffer, index)
                                'Add in the length of the Int32Bytes array to index
                                index += Int32Bytes.Length
                                'And if need, the StreamName
                                If TgtSecSteamHeader.dwStreamNameSize Then
                                    Int32Bytes = System.Text.Encoding.Unicode.GetBytes(TgtSecStreamName)
                                    Int32Bytes.CopyTo(TgtSecStreamBuffer, index)
                                    'Add in the length of the Int32Bytes array to index
                                    index += Int32Bytes.Length
                                End If

                                m_FileRequest2.SecurityDescriptor.CopyTo(TgtSecStreamBuffer, index)
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("ArchiveStreamName=" & TgtSecStreamName & ", " & _
                                                                                        "dwStreamId=" & TgtSecSteamHeader.dwStreamId.ToString & ", " & _
                                                                                        "dwStreamAttributes=" & TgtSecSteamHeader.dwStreamAttributes.ToString & ", " & _
                                                                                        "dwStreamNameSize=" & TgtSecSteamHeader.dwStreamNameSize.ToString("n0") & ", " & _
                                                                                        "Size=" & TgtSecSteamHeader.Size.ToString("n0") & _
                                                                                        Environment.NewLine & _
                                                                                        "    Writing Archive Security stream, " & _
                                                                                        "Length=" & TgtSecStreamBuffer.Length.ToString("n0"), _
                                                                        True, True)

                                'We are the backup side of the copysecurity operation. Write the target stream
                                m_FileStream.Write(TgtSecStreamBuffer, 0, TgtSecStreamBuffer.Length)
                                ReDim TgtSecStreamBuffer(-1)

                            End If
                        End If
                    Case StreamIds.BACKUP_ALTERNATE_DATA
                        ArchiveStreamName = "Alternate Named Data"
                        If m_CanWriteStreams OrElse m_CanWriteArchSimStreams Then
                            ValidStream = True
                            ' The saved security stream is turned back into a real BACKUP_SECURITY
                            ' stream with no name, so BackupWrite applies it to the file.
                            If StreamName = ":~MELRADEXSecur:$DATA" Then
                                If m_RestoreSecurity Then
                                    If m_UseBackupWrite Then
                                        StreamHeader.dwStreamId = StreamIds.BACKUP_SECURITY
                                        StreamName = String.Empty ' and don't write the name
                                        StreamHeader.dwStreamNameSize = 0
                                        StreamHeader.dwStreamAttributes = StreamHeader.dwStreamAttributes Or StreamAttributes.BACKUP_ATTR_FILE_OWNER_OK
                                        StreamNameChanged = True
                                        ArchiveStreamName = "Security Data to Restore"
                                    Else
                                        ' In archive simulation the stream is kept, and a
                                        ' SimStream security record is written for it further
                                        ' down.
                                        ValidStream = m_CanWriteArchSimStreams
                                        If Not ValidStream Then
                                            ' Without BackupWrite and without archive simulation,
                                            ' the saved security is read into a descriptor from
                                            ' the bytes right after the header in this same block.
                                            ' The stream itself is not written.
                                            m_RestoreSecurityDescriptor = New Security.AccessControl.CommonSecurityDescriptor(False, _
                                                                                                                              False, _
                                                                                                                              Buffer, _
                                                                                                                              StartPos)
                                        End If
                                    End If
                                ElseIf m_BackupSecurity Then
                                    ValidStream = False
                                    ArchiveStreamName = "Old Security"
                                ElseIf m_IsArchiveSource Then
                                    ValidStream = False
                                    ArchiveStreamName = "Backed up Security"
                                Else ' Copy Security
                                    ' ValidStream stays True, so the saved security is copied as
                                    ' an ordinary named stream.
                                    ArchiveStreamName = "Backed up Security"
                                End If

                            ElseIf StreamName = ":~MELRADEXObjId:$DATA" Then
                                ' A saved object id is restored as BACKUP_OBJECT_ID only with
                                ' BackupWrite. In every other case it is skipped or copied as a
                                ' named stream.
                                If m_RestoreSecurity Then
                                    If m_UseBackupWrite Then
                                        StreamHeader.dwStreamId = StreamIds.BACKUP_OBJECT_ID
                                        StreamName = String.Empty ' and don't write the name
                                        StreamHeader.dwStreamNameSize = 0
                                        ArchiveStreamName = "Object Id to Restore"
                                        StreamNameChanged = True
                                    Else
                                        ValidStream = False
                                        ArchiveStreamName = "Backed up Security"
                                    End If
                                ElseIf m_BackupSecurity Then
                                    ValidStream = False
                                    ArchiveStreamName = "Old Object Id"
                                ElseIf m_IsArchiveSource Then
                                    ValidStream = False
                                    ArchiveStreamName = "Backed up Security"
                                Else
                                    ArchiveStreamName = "Backed up Object Id"
                                End If
                            ElseIf StreamName = ":KAVICHS" Then
                                ValidStream = False
                                ArchiveStreamName = "KAVICHS Virus Check stream"
                            ElseIf StreamName = ":Zone.Identifier:$DATA" Then
                                ValidStream = False
                                ArchiveStreamName = "Security Zone"
                            ElseIf StreamName = ":~MELRADEXCr:$DATA" Then
                                ArchiveStreamName = "Archive Dates Stream."
                                ValidStream = True
                            End If
                        End If
                    Case StreamIds.BACKUP_EA_DATA
                        ValidStream = False
                        ArchiveStreamName = "BACKUP_EA_DATA"
                    Case StreamIds.BACKUP_SPARSE_BLOCK
                        ArchiveStreamName = "BACKUP_SPARSE_BLOCK"
                        If m_UseBackupWrite Then
                            ValidStream = True
                        Else
                            ValidStream = False
                        End If
                    Case StreamIds.BACKUP_TXFS_DATA
                        ArchiveStreamName = "BACKUP_TXFS_DATA"
                        'Stream copy isn't supported for this type
                        ValidStream = False
                    Case StreamIds.BACKUP_LINK
                        ArchiveStreamName = "BACKUP_LINK"
                        ' Should only write if we can pin the current filename?
                        ValidStream = m_UseBackupWrite
                    Case StreamIds.BACKUP_PROPERTY_DATA
                        ArchiveStreamName = "BACKUP_PROPERTY_DATA"
                        'MSDN: BackupWrite will support this stream type when it is implemented, 
                        'but BackupRead will never return this type.
                        ValidStream = m_UseBackupWrite
                    Case StreamIds.BACKUP_OBJECT_ID
                        ArchiveStreamName = "BACKUP_OBJECT_ID"
                        ' The object id is saved as a named stream only when backing up security
                        ' through BackupWrite. Otherwise it is skipped.
                        If m_BackupSecurity AndAlso m_UseBackupWrite Then
                            StreamHeader.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA
                            StreamName = ":~MELRADEXObjId:$DATA"
                            StreamHeader.dwStreamNameSize = 32
                            StreamNameChanged = True
                            ArchiveStreamName = "Backup Object Id"
                            ValidStream = m_UseBackupWrite ' No support for restore from archive sim save.
                        Else
                            ValidStream = False
                        End If
                    Case StreamIds.BACKUP_REPARSE_DATA
                        ArchiveStreamName = "BACKUP_REPARSE_DATA"
                        ValidStream = m_UseBackupWrite
                    ' Unknown stream ids are copied only with BackupWrite.
                    Case Else
                        ArchiveStreamName = StreamHeader.dwStreamId.ToString & "  stream type unrecognized"
                        If m_UseBackupWrite Then ' allows filecrafters to create new types and test...
                            ValidStream = True
                            ArchiveStreamName &= " and copied anyway"
                        End If
                End Select


                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim lvLogMsg As New System.Text.StringBuilder(2048)
                    If ValidStream Then
                        lvLogMsg.Append("Writing Stream Type=" & ArchiveStreamName)
                    Else
                        lvLogMsg.Append("Skipping Stream Type=" & ArchiveStreamName)
                    End If
                    lvLogMsg.AppendFormat(", Bytes={0:n0}", StreamHeader.Size)
                    lvLogMsg.AppendFormat(", Attr={0}", StreamHeader.dwStreamAttributes)
                    lvLogMsg.AppendFormat(", StreamName={0}", StreamName)
                    lvLogMsg.Append(Environment.NewLine)
                    lvLogMsg.AppendFormat("    Path={0}", m_FilePathInfo.InternalPath(False))
                    lvLogMsg.AppendFormat(", DestPath={0}", m_DestinationPathInfo.FileNameAndExt)
                    cMELRADEX.cMELRADEXLog.InsertMsg(lvLogMsg.ToString, True, True)
                End If

                If ValidStream Then

                    ' Only accepted streams are counted. This number decides when a second target
                    ' stream has to be opened.
                    m_StreamNumber += 1

                    If m_UseBackupWrite Then
                        ' for Backup write, we recreate the streams using the WIN32_STREAM_ID
                        ' and the original stream name (without the :$DATA suffix).
                        Dim lvLenToWrite As Integer = HeaderBytes
                        ' With Size 4104 and no name, 28 bytes go out as the header. That is 20
                        ' bytes plus the 8-byte offset, and 4096 bytes remain in the stream.
                        If StreamHeader.dwStreamId = StreamIds.BACKUP_SPARSE_BLOCK Then
                            ' Sparse blocks are a special case - the 8 bytes preceeding the WIN32 header don't count
                            ' in the stream size, so let's skip those.
                            HeaderBytes += 8
                            lvLenToWrite += 8
                            StartPos += 8
                            m_BytesLeftInStream -= 8
                        End If
                        ' If the header is unchanged, it is written directly from the incoming
                        ' block. This relies on StartPos having started at 0.
                        Dim lvBufferToWrite() As Byte = Buffer
                        ' The header in the block still carries the old id and name, so a new one
                        ' has to be built from StreamHeader.
                        If StreamNameChanged Then
                            'We have chosen not to send a complete header. The header was placed in the buffer passed to BDR
                            'when the header was processed and pulled apart to get it's size. Now we need to build it's whole and
                            'and well header for BackupWrite
                            Dim lvHeaderLen As Integer = 20 + StreamHeader.dwStreamNameSize
                            ' The upper bound lvHeaderLen gives one spare byte. Only lvHeaderLen
                            ' bytes are written.
                            Dim lvNewHeader(lvHeaderLen) As Byte

                            Dim Int32Bytes As Byte()
                            Dim index As Integer = 0
                            'Start at the beginnoing of the original header for the stream we want to copy.
                            Int32Bytes = BitConverter.GetBytes(CInt(StreamHeader.dwStreamId))
                            Int32Bytes.CopyTo(lvNewHeader, index)
                            'Add in the length of the Int32Bytes array to index
                            index += Int32Bytes.Length
                            Int32Bytes = BitConverter.GetBytes(CInt(StreamHeader.dwStreamAttributes))
                            Int32Bytes.CopyTo(lvNewHeader, index)
                            'Add in the length of the Int32Bytes array to index
                            index += Int32Bytes.Length
                            Dim Int64Bytes As Byte() = BitConverter.GetBytes(StreamHeader.Size)
                            Int64Bytes.CopyTo(lvNewHeader, index)
                            'Add in the length of the Int64Bytes array to index
                            index += Int64Bytes.Length
                            'Get dwSteamNameSize
                            Int32Bytes = BitConverter.GetBytes(StreamHeader.dwStreamNameSize)
                            Int32Bytes.CopyTo(lvNewHeader, index)
                            'Add in the length of the Int32Bytes array to index
                            index += Int32Bytes.Length
                            'And if need, the StreamName
                            If StreamHeader.dwStreamNameSize Then
                                Int32Bytes = System.Text.Encoding.Unicode.GetBytes(StreamName)
                                Int32Bytes.CopyTo(lvNewHeader, index)
                                'Add in the length of the Int32Bytes array to index
                                index += Int32Bytes.Length
                            End If
                            lvBufferToWrite = lvNewHeader
                            lvLenToWrite = lvHeaderLen
                        End If
                        'We are keeping the header when writing so modify the total buffer length to write with the size of the header

                        m_FileStream.Write(lvBufferToWrite, 0, lvLenToWrite)
                        'And subtract this number from what we want to read on the backupread side
                        BytesLeftInBuffer -= HeaderBytes

                    ElseIf m_CanWriteArchSimStreams Then

                        ' We see already wrote (or attempted to write) the last stream - 
                        ' so set this stream name accordingly...

                        Dim lvSimStreamSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(SimStream)
                        If StreamName = ":~MELRADEXSecur:$DATA" Then
                            ' Write a SimStream
                            SimStream.DataLength = CInt(StreamHeader.Size)
                            SimStream.NameLength = 0
                            SimStream.Flags = 0
                            SimStream.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SecurityData
                            Dim lvArchSimData(lvSimStreamSize - 1) As Byte
                            ' The structure is marshalled through unmanaged memory to get its
                            ' bytes, and that memory is freed right after the copy.
                            Dim lvArchSimPtr As IntPtr = cMELRADEX.MELRADEX_MemoryAllocate(lvSimStreamSize)

                            Runtime.InteropServices.Marshal.StructureToPtr(SimStream, lvArchSimPtr, False)

                            Runtime.InteropServices.Marshal.Copy(lvArchSimPtr, lvArchSimData, 0, lvSimStreamSize)
                            cMELRADEX.MELRADEX_MemoryFree(lvArchSimPtr)
                            lvArchSimPtr = IntPtr.Zero
                            m_FileStream.Write(lvArchSimData, 0, lvSimStreamSize)
                            BytesLeftInBuffer -= HeaderBytes
                            ReDim lvArchSimData(-1)
                        ElseIf StreamName = ":~MELRADEXCr:$DATA" Then
                            Dim lvArchUpdSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(SimArchUpdate)

                            ' For archive dates the record length is the size of a
                            ' MELRADEX_ArchiveDates record, not the stream size from the header.
                            SimStream.DataLength = lvArchUpdSize
                            SimStream.NameLength = 0
                            SimStream.Flags = 0
                            SimStream.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_ArchiveDates
                            Dim lvArchSimData(lvSimStreamSize - 1) As Byte

                            Dim lvArchSimPtr As IntPtr = cMELRADEX.MELRADEX_MemoryAllocate(lvSimStreamSize)


                            System.Runtime.InteropServices.Marshal.StructureToPtr(SimStream, lvArchSimPtr, False)

                            System.Runtime.InteropServices.Marshal.Copy(lvArchSimPtr, lvArchSimData, 0, lvSimStreamSize)
                            cMELRADEX.MELRADEX_MemoryFree(lvArchSimPtr)
                            lvArchSimPtr = IntPtr.Zero
                            m_FileStream.Write(lvArchSimData, 0, lvSimStreamSize)
                            BytesLeftInBuffer -= HeaderBytes
                            ReDim lvArchSimData(-1)
                        End If
                    Else

                        ' We only support a single stream per file in normal mode (for now)
                        If Not IsPlainStreamName(StreamName) Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Skipping stream with invalid name=" & StreamName, True, True)
                            ValidStream = False
                        ElseIf m_StreamNumber > 1 OrElse (StreamHeader.dwStreamId = StreamIds.BACKUP_ALTERNATE_DATA) Then
                            ' Now, we can't write a second stream (could in Backup mode only)...
                            ' so flush/close FileStream stream as needed...
                            If Not m_FileStream Is Nothing Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Flushing prior stream.", True, True)
                                If TypeOf m_FileStream Is System.IO.FileStream Then
                                    ' Flush(True) also flushes the operating system buffers before
                                    ' the handle is closed.
                                    DirectCast(m_FileStream, System.IO.FileStream).Flush(True)
                                Else
                                    m_FileStream.Flush()
                                End If
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Closing stream.", True, True)
                                m_FileStream.Close()
                                m_FileStream = Nothing
                                If Not m_FileHandle Is Nothing Then
                                    m_FileHandle.Dispose()
                                    m_FileHandle = Nothing
                                End If
                            End If
                            ' Now let's open the new stream:
                            ' Strip the :$DATA off the stream name, because we'll append the source name
                            ' without :$DATA and further it may already be there!
                            If StreamName.EndsWith(":$DATA") Then
                                ' A name such as ":foo:$DATA" becomes ":foo". The opened path is
                                ' then the file path followed by ":foo".
                                StreamName = StreamName.Substring(0, StreamName.Length - 6)
                            End If
                            XferRoutine = m_FilePathInfo.InternalPath(False) & StreamName
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Opening stream=" & XferRoutine, True, True)
                            m_FileHandle = CreateFile(XferRoutine, _
                                                      m_OpenDesiredAccess, _
                                                      m_OpenShareMode, _
                                                      m_ptrOpenSecurityAttributes, _
                                                      MELRADEXEnums.CreationFlags.OPEN_ALWAYS, _
                                                      m_OpenFlagsAndAttributes, _
                                                      IntPtr.Zero)

                            ' When the open fails, the function returns False with m_LastError
                            ' set, and the Finally block still pops the routine.
                            If m_FileHandle.IsInvalid Then
                                m_LastError = CType(Runtime.InteropServices.Marshal.GetLastWin32Error, APIErrors)
                                Exit Function
                            Else
                                m_LastError = APIErrors.NO_ERROR
                            End If
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Creating new FileStream.", True, True)
                            ' The async flag is taken from the open flags, so it matches how
                            ' CreateFile opened the handle (the service's stream over kernel32
                            ' handles takes only synchronous ones).
                            m_FileStream = New MELRADEXFileIOStream(m_FileHandle, _
                                                       AccessFlags.Write_Data, _
                                                       (m_OpenFlagsAndAttributes And IO.FileOptions.Asynchronous) <> 0)
                            cMELRADEX.cMELRADEXLog.InsertMsg("Stream Type=" & m_FileStream.GetType.ToString, True, True)
                        End If

                    End If
                End If
            Else
                ' Blocks without a header are continuations. They always go to the write below,
                ' because the stream choice is made only when a header is present.
                ValidStream = True
            End If

            ' We have to save the BackupSecurity header for writing - when we take care of the security
            'stream.              
            If m_SecurityStream IsNot Nothing AndAlso m_BytesInSecurityStream >= 0 Then
                ' Capture runs only while the current stream is the security stream being saved.
                ' Every new header resets the count to -1, and only the BACKUP_SECURITY case sets
                ' it back to 0. Array.Copy throws if the data goes past the size reserved from the
                ' header.
                If m_BytesInSecurityStream = 0 Then
                    'Copy the current buffer to the SecurityStream. Make sure we go from beginning of buffer to end and ignore all EOB markers
                    Array.Copy(Buffer, VariableDataStart, m_SecurityStream, 0, EndPos - VariableDataStart)
                    m_BytesInSecurityStream = EndPos - VariableDataStart
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Saved " & m_BytesInSecurityStream.ToString("n0") & _
                                                                            " bytes of " & m_SecurityStream.Length.ToString("n0") & _
                                                                            " for m_SecurityStream", _
                                                                            True, _
                                                                            True)
                Else
                    'We have something already in the SecurityStream and want to add at the end of the current buffer of data
                    Array.Copy(Buffer, StartPos, m_SecurityStream, m_BytesInSecurityStream, EndPos - StartPos)
                    m_BytesInSecurityStream += EndPos - StartPos
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Added " & (EndPos - StartPos).ToString("n0") & _
                                                                            " bytes of " & m_SecurityStream.Length.ToString("n0") & _
                                                                            " to m_SecurityStream", _
                                                                            True, _
                                                                            True)

                End If
            End If

            If ValidStream Then

                ' If the write fails the function returns False. On success, lvRetVal is set only
                ' after the counts below.
                If WriteBlockInternal(Buffer,
                                      StartPos,
                                      EndPos - StartPos,
                                      (BlockType And sectDescFlags.WriteEndOfData) <> 0,
                                      FlushStream) Then
                    ' lvRetVal = True here causes a performance problem (misc) 
                Else
                    Exit Function
                End If
            Else

                If m_UseBackupWrite OrElse m_ProcessingBkupReadBuf Then
                    'Get rid of some potential out-of-order ossues for streams that we skip because:
                    '     we just loop waiting. This way m_BytesLeftInStream aligns with what is written to the target file.
                    m_BytesLeftInStream -= EndPos - StartPos
                End If ' else, we are working with a stream so the number of bytes we pass to write is the number left in the stream. 
                '  And we will write them all!

                If CalculateCRC AndAlso Not m_IsEFSFileFormat Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Skipping " & (EndPos - StartPos).ToString("n0") & " bytes in stream", True, True)
                    If (BlockType And sectDescFlags.WriteEndOfData) <> 0 Then
                        Me.m_clsHash.CalculateFinalBlock(Buffer, StartPos, EndPos - StartPos)
                    Else
                        Me.m_clsHash.CalculateBlock(Buffer, StartPos, EndPos - StartPos)
                    End If
                End If
            End If

            NumBytesWritten += NumBytesToWrite
            ' m_PrimaryStream is set only at a header. Continuation blocks of the main data stream
            ' therefore keep counting as data bytes.
            If m_PrimaryStream Then DataBytesWritten += NumBytesToWrite
            lvRetVal = True
        Catch ex As Microsoft.WindowsAzure.Storage.StorageException
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                m_LastException = cMELRADEX.MELRADEXErr_LastException
                'Throwing an exception of these two errors cause a dismount of the drive letter on teh Virtual Tape server 
                'which can cause both many restarts until the recording is complete and it also looses the BaseLocation
                If AddAzureStorageExceptionData(ex, m_LastException) Then
                    Throw m_LastException
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            ' After disposal the error is swallowed and the function returns False.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                m_LastException = cMELRADEX.MELRADEXErr_LastException
                Throw
            End If
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("NumBytesWritten=" & NumBytesWritten.ToString("n0") & ", DataBytesWritten=" & DataBytesWritten.ToString("n0"), True, True)
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
        Return lvRetVal

    End Function

    Private Function ReReadForCRC(ByVal RequestInfo As MELRADEXFileUtility, _
                                  ByVal HashProvider As MELRADEXCrypto.Hash.Provider, _
                                  ByVal FileCopyStatus As MELRADEXFileIOShared.FileActionStatus) As Boolean
        Const RoutineName As String = "ReReadForCRC"
        Dim lvBuffer() As Byte
        Dim RoutineId As Integer, LocalNumBytesRead As Integer
        Dim CurBufMax As Integer
        Dim lvRetVal As Boolean


        lvRetVal = False
        ' The log's line limit is saved here and restored in Finally, even when the re-read
        ' throws.
        CurBufMax = cMELRADEX.cMELRADEXLog.BufferedLinesMax
        Try
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax

            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, MELRADEXEnums.StackFieldTypes.stkIgnoreFields)
            ' Since we will be reading up to 2 MB at a time,
            ' initialize a 2MB byte buffer for CRC reads; for remote reads,
            ' we'll initialize a 1/2 MB+ array
            If Me.m_FilePathInfo.IsUNC OrElse Me.m_FilePathInfo.IsFTP Then
                ' The upper bound &H80000 gives 524,289 bytes for UNC or FTP paths. The local
                ' bound &H200000 gives 2,097,153 bytes.
                ReDim lvBuffer(&H80000)
            Else
                ReDim lvBuffer(&H200000)
            End If

            Me.EOF = False

            ' In case of checksuming an archive, only if we are on local drive we should re-position at the
            ' beginning of the file. In case of SDCC fast file selection we will leave it to the
            ' ArchiveFileCatalogExtract method, which will seek to the position of the needed file.
            If ((RequestInfo.Flags And MELRADEXFileIOShared.MELRADEXFileUtility.RequestBitFlags.ArchiveBundle) = 0 AndAlso _
                Me.m_FileStream.Position <> 0L) Then
                ' We need to reposition ourself at the beginning of the stream so
                ' that we can begin reading the data again. Though some objects
                ' don't support position, so if they do let's reposition
                If (Me.m_FileStream.CanSeek) Then
                    ' A stream already at position 0 is read as it is, even when it cannot seek.
                    ' Only a stream that needs rewinding and cannot seek throws.
                    Me.m_FileStream.Position = 0L
                Else
                    Throw New NotSupportedException("Repositioning not supported for this file.")
                End If
            End If

            ' Now Re-read the source file and calculate the CRC:
            Me.CalculateCRC = True

            ' A fresh hash is started, so the result covers only this re-read. Delta support is
            ' turned off for it.
            InitializeNewHash(HashProvider)
            Me.m_DeltaSupport = False


            Do
                ' If a read fails, the function returns False and RequestInfo.HashValue is left
                ' unchanged.
                If ReadBlock(lvBuffer, _
                            0, _
                            lvBuffer.Length, _
                            LocalNumBytesRead, _
                            0L, _
                            0) = False Then Exit Function

                ' This goes up by one for each block read, not by bytes.
                FileCopyStatus.BytesCopied += 1
                If cFileIOService.ServiceSet.RetransmitsPerSecond > FileCopyStatus.RetransmitsPerSec Then FileCopyStatus.RetransmitsPerSec = cFileIOService.ServiceSet.RetransmitsPerSecond
            Loop While (LocalNumBytesRead > 0 AndAlso Not EndOfStream)
            RequestInfo.HashValue = (m_clsHash.Value.Bytes)


            ReDim lvBuffer(-1)
            lvRetVal = True

        Catch ex As Microsoft.WindowsAzure.Storage.StorageException
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Dim localException As MELRADEXException = cMELRADEX.MELRADEXErr_LastException
                If AddAzureStorageExceptionData(ex, localException) Then
                    Throw localException
                Else
                    Throw
                End If
            End If
        Catch ex As Exception
            ' Unlike the Azure case, other errors are rethrown even after disposal.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = CurBufMax
        End Try
        Return lvRetVal

    End Function

    ''' <summary>
    ''' A null or empty name means the main stream and is accepted. "::$DATA" reduces to an empty
    ''' name and passes. ":foo:$DATA" passes as "foo", while "foo" and ":a:b" fail.
    ''' </summary>
    Private Shared Function IsPlainStreamName(ByVal Name As String) As Boolean
        If String.IsNullOrEmpty(Name) Then Return True
        If Not Name.StartsWith(":") Then Return False
        Dim lvName As String = Name.Substring(1)
        ' Only one ":$DATA" suffix is removed before the check for bad characters.
        If lvName.EndsWith(":$DATA") Then lvName = lvName.Substring(0, lvName.Length - 6)
        Return lvName.IndexOfAny(New Char() {"\"c, "/"c, ":"c, ControlChars.NullChar}) < 0
    End Function

End Class
