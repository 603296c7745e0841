' Builds a CommonSecurityDescriptor for a file or folder from one of three sources: a security
' record stored among header-prefixed records inside an Azure blob, a saved record read through
' Win32 CreateFile and ReadFile from a named alternate stream or from header-prefixed records in
' the file itself, or the live security returned by GetNamedSecurityInfo. GetSecurityDescriptor
' picks the source from the path kind, the archive extension and the descriptor's flags. The
' Finally block frees the unmanaged buffers and the handle, restores the caller's flags and the
' log buffer limit, and copies m_LastError into the result object. Exceptions are attached to the
' error log and rethrown unless the item is already disposed.
Imports System.IO
Imports DorleTra
Imports MELRADEXCommonSource
Imports MELRADEXComConfigLib
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports PelneVex
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports RalveTec
Imports FenraLia
Imports MELRADEXThrottleLib
Imports System.IO.IsolatedStorage
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.ServiceModel
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.CompilerServices
Imports Microsoft.WindowsAzure.Storage
Imports Rebex.Net
Imports MELRADEXBrowseLib4
Imports MELRADEXVssLibInterface

Partial Friend Class FileIOItem

    Implements IDisposable

    ''' <summary>
    ''' Reads the saved or live security descriptor for MelradexSD.FilePath into
    ''' MelradexSD.SecurityDescriptor. Returns True only when a descriptor was built.
    ''' MelradexSD.ErrorCode always receives the last error, which stays ERROR_SUCCESS when nothing
    ''' was found.
    ''' </summary>
    Public Function GetSecurityDescriptor(MelradexSD As MELRADEXSecurityDescriptor,
                                          IsFolder As Boolean,
                                          AllowArchiveSecurity As Boolean) As Boolean
        ' Pairs with MELRADEX_RoutinePop in Finally, so the routine entry is popped on every exit
        ' path.
        Dim RoutinePopID As Int32
        Dim StreamHdr As New WinAPIs.MELRADEX_SimStream
        Dim BytesRead As Integer
        Dim Success As Boolean

        Dim CurMELRADEX_PathInfo As MELRADEXPathInfo
        Dim hFile As SafeFileHandle = Nothing
        Dim pInBuf As IntPtr = IntPtr.Zero
        Dim pOutBuf As IntPtr = IntPtr.Zero
        Dim ppSD As IntPtr = IntPtr.Zero

        Dim ApiErr As WinAPIs.APIErrors
        Dim Retry As Boolean

        ' Scratch byte array reused for raw header bytes on the blob path and for the descriptor
        ' copied from GetNamedSecurityInfo.
        Dim XmlBuff() As Byte
        ' Counts privilege retries; the retry branch only runs while it is 0, so
        ' GetNamedSecurityInfo is called at most twice.
        Dim RetryForPrivilegeSet As Integer
        ' Moving write cursor into pOutBuf; pOutBuf itself keeps the start address so it can be
        ' validated, measured and freed.
        Dim SaveOutBuf As IntPtr
        Dim SdLen As Integer
        Dim NumBytesRead As Integer
        Dim ByteCount As Long

        Dim ArchType As MELRADEXEnums.ArchInternalTypes

        ' The archive branches below change MelradexSD.Flags for this call only; Finally puts this
        ' saved value back so the caller never sees the change.
        Dim SavFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags = MelradexSD.Flags
        ' The log buffer limit is raised to the service default for the duration of the call and
        ' restored in Finally.
        Dim SavLogBufferedLinesMax As Integer = cMELRADEX.cMELRADEXLog.BufferedLinesMax

        Success = False


        Try
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

            RoutinePopID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetSecurityDescriptor", MELRADEXLogLevels.DefaultForRoutine)

            ' Both error slots are cleared so the ErrorCode written in Finally describes only this
            ' call; paths that simply find no saved security leave ERROR_SUCCESS.
            WinAPIs.SetLastError(0)
            m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

            ' Cleared before any work so a failed call cannot leave a descriptor from an earlier
            ' call in the object.
            MelradexSD.SecurityDescriptor = Nothing
            CurMELRADEX_PathInfo = MelradexSD.FilePath

            If CurMELRADEX_PathInfo.IsAzureBlob Then
                ' Blob security is only read when archive security is allowed and the extension is
                ' not .~~A; otherwise the call returns False with ERROR_SUCCESS.
                If Not AllowArchiveSecurity OrElse CurMELRADEX_PathInfo.FileExt = ".~~A" Then
                    Exit Try
                End If

                ArchType = ArchiveExtractType(CurMELRADEX_PathInfo.FullPath)

                ' Only this archive type is searched; any other blob type reaches the Exit Try
                ' after the If and returns False with no descriptor.
                If ArchType = MELRADEXEnums.ArchInternalTypes.MelradexZipFileStream Then
                    ' Rewinds so the walk starts at the first record header.
                    m_FileStream.Position = 0
                    SdLen = Marshal.SizeOf(StreamHdr)
                    ReDim XmlBuff(SdLen - 1)

                    ' Each record is a fixed-size header followed by DataLength payload bytes; for
                    ' example a non-security header with DataLength 200 causes a 200-byte seek
                    ' that lands on the next header.
                    Do
                        NumBytesRead = FileStream.Read(XmlBuff, 0, XmlBuff.Length)

                        ' A short header read, such as at the end of the stream, ends the search
                        ' without setting an error code.
                        If NumBytesRead <> SdLen Then
                            ReDim XmlBuff(-1)

                            Exit Try
                        End If

                        ' The header bytes are copied to unmanaged memory so PtrToStructure can
                        ' map them onto the structure layout; the memory is freed at once and the
                        ' pointer zeroed so Finally does not free it again.
                        pInBuf = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(StreamHdr))
                        Marshal.Copy(XmlBuff, 0, pInBuf, SdLen)

                        StreamHdr = DirectCast(Marshal.PtrToStructure(pInBuf, GetType(WinAPIs.MELRADEX_SimStream)), WinAPIs.MELRADEX_SimStream)
                        cMELRADEX.MELRADEX_MemoryFree(pInBuf)
                        pInBuf = IntPtr.Zero

                        If StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.SecurityDescriptor Then
                            ' Bounds DataLength to 0 through 32768 before it sizes an array, and
                            ' rejects a negative NameLength.
                            If StreamHdr.DataLength < 0 OrElse StreamHdr.DataLength > 32768 OrElse StreamHdr.NameLength < 0 Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring invalid security stream. ", True, True)
                                End If

                                ReDim XmlBuff(-1)

                                Exit Try
                            End If

                            ' VB array bounds are inclusive, so an upper bound of DataLength - 1
                            ' gives exactly DataLength bytes.
                            Dim SimStreamBuff(StreamHdr.DataLength - 1) As Byte

                            NumBytesRead = FileStream.Read(SimStreamBuff, 0, StreamHdr.DataLength)

                            ' A payload shorter than the header promised is reported as
                            ' ERROR_INVALID_DATA.
                            If NumBytesRead <> StreamHdr.DataLength Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(
                                        String.Format(
                                            "Length error encountered while reading security: " & "NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}",
                                            NumBytesRead, SdLen), True, True)
                                End If

                                m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
                                ReDim SimStreamBuff(-1)
                                ReDim XmlBuff(-1)

                                Exit Try
                            End If

                            ' The payload is parsed as a binary descriptor from offset 0; IsFolder
                            ' marks it as a container so inheritance entries apply to a directory.
                            MelradexSD.SecurityDescriptor = New CommonSecurityDescriptor(isContainer:=IsFolder, isDS:=False, binaryForm:=SimStreamBuff, offset:=0)
                            ReDim SimStreamBuff(-1)
                            ReDim XmlBuff(-1)

                            ' The descriptor trace is written when detail logging is on, or when
                            ' the caller has not set SkipTraceLogging.
                            If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso
                               (((cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXLogLevels.Detail) <> 0) OrElse
                                ((MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.SkipTraceLogging) = 0)) Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(MelradexSD.SecurityDescriptor), True, True)
                            End If

                            Success = True

                            Exit Try
                        Else
                            ' A non-security record is skipped by seeking over its payload from
                            ' the current position.
                            ByteCount = FileStream.Position
                            FileStream.Seek(StreamHdr.DataLength, SeekOrigin.Current)
                        End If
                    Loop Until StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.SecurityDescriptor

                    ReDim XmlBuff(-1)
                End If

                Exit Try
            Else

                ' Local files with the .~~A extension are archives, and their archive type decides
                ' which stored security is read.
                If AllowArchiveSecurity AndAlso CurMELRADEX_PathInfo.FileExt = ".~~A" Then
                    ArchType = ArchiveExtractType(CurMELRADEX_PathInfo.FullPath)

                    ' Flag changes made below last only until Finally restores SavFlags.
                    Select Case ArchType
                        ' These archive types return False with no descriptor and no error code.
                        Case MELRADEXEnums.ArchInternalTypes.ZipFile,
                             MELRADEXEnums.ArchInternalTypes.FileCatalystZipz
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("Cannot return security for archive file type={0}", ArchType), True, True)
                            End If

                            Exit Try

                        Case MELRADEXEnums.ArchInternalTypes.WindowsCompressedFolder,
                             MELRADEXEnums.ArchInternalTypes.Cab
                            'Use native Security. 
                            MelradexSD.Flags = (MelradexSD.Flags Or
                                           MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.NativeOnly) And
                                          Not MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AllStreamsRequired

                        Case Else
                            'Use AllStreamsRequired since we don't trust the file not to be an actual Zip file.
                            MelradexSD.Flags = (MelradexSD.Flags Or
                                           MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AllStreamsRequired) And
                                          Not MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.NativeOnly
                    End Select
                End If
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(
                    String.Format("Reading security values from {0}, Flags={1}", MelradexSD.FilePath.FullPath,
                                  MelradexSD.Flags.ToString), True, True)
            End If

            ' Either flag means a saved record is read from a file instead of live security;
            ' NativeOnly switches to the named stream, and if AllStreamsRequired is also set the
            ' header walk runs on that stream.
            If (MelradexSD.Flags And
                (MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AllStreamsRequired Or
                 MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.NativeOnly)) <> 0 Then
                Dim StreamPos As Long = 0
                Dim StreamPath As String = CurMELRADEX_PathInfo.InternalPath(False)
                Dim DataBuff() As Byte

                If (MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.NativeOnly) <> 0 Then
                    '- Check for named stream.
                    StreamPath = StreamPath & ":~MELRADEXSecur"

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Security stream read from alternate data stream: {0}",
                                                             StreamPath), True, True)
                    End If
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Security stream read from SimStream: {0}", StreamPath),
                                               True, True)
                    End If
                End If

                ' FILE_FLAG_SEQUENTIAL_SCAN Or FILE_FLAG_BACKUP_SEMANTICS
                hFile = WinAPIs.CreateFile(StreamPath, MELRADEXEnums.AccessFlags.GENERIC_READ,
                                           MELRADEXEnums.ShareFlags.FILE_SHARE_READWRITE,
                                           Nothing, MELRADEXEnums.CreationFlags.OPEN_EXISTING,
                                           &HA000000, IntPtr.Zero)

                ' A missing file or stream, ERROR_FILE_NOT_FOUND, is turned into ERROR_SUCCESS so
                ' callers can tell no saved security apart from a real failure; both still return
                ' False.
                If hFile.IsInvalid Then
                    m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)

                    If m_LastError = WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND Then
                        m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("No Security stream was found.", True, True)
                        End If
                    End If

                    Exit Try
                End If

                If (MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.AllStreamsRequired) <> 0 Then
                    ' Same record format as the blob branch, read through ReadFile; any earlier
                    ' header buffer is freed before a new one is allocated.
                    Do
                        If pInBuf <> IntPtr.Zero Then
                            cMELRADEX.MELRADEX_MemoryFree(pInBuf)
                        End If

                        pInBuf = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(StreamHdr))

                        If Not WinAPIs.ReadFile(hFile, pInBuf, Marshal.SizeOf(StreamHdr), BytesRead, IntPtr.Zero) Then
                            m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                            Exit Try
                        End If

                        ' Zero bytes means the end of the file was reached with no security
                        ' record; no error code is set.
                        If BytesRead = 0 Then
                            'End of file encountered
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("EOF encountered while reading stream header", True, True)
                            End If

                            Exit Try
                        ElseIf BytesRead <> Marshal.SizeOf(StreamHdr) Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format(
                                        "Length error encountered while reading stream header: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}",
                                        BytesRead, Marshal.SizeOf(StreamHdr)), True, True)
                            End If

                            m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA

                            Exit Try
                        End If

                        StreamHdr = DirectCast(Marshal.PtrToStructure(pInBuf, GetType(WinAPIs.MELRADEX_SimStream)),
                                               WinAPIs.MELRADEX_SimStream)

                        If StreamHdr.Type <> MELRADEXEnums.MELRADEX_SimStreamTypes.SecurityDescriptor Then
                            ' Moves the file pointer forward by DataLength from its current
                            ' position, onto the next header; StreamPos receives the new position.
                            If Not WinAPIs.SetFilePointerEx(hFile, StreamHdr.DataLength, StreamPos, SeekOrigin.Current) Then
                                m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(
                                        String.Format(
                                            "Error repositioning to next stream header: Error={0}, sizeof(StreamHdr)={1:n0}",
                                            m_LastError, Marshal.SizeOf(StreamHdr)), True, True)
                                End If

                                Exit Try
                            End If
                        Else
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(
                                    String.Format("StreamHdr: Type={0} , DataLength={1:n0} , Flags={2} , NameLength={3:n0} ",
                                                  StreamHdr.Type, StreamHdr.DataLength, StreamHdr.Flags,
                                                  StreamHdr.NameLength), True, True)
                            End If

                            ' Same bounds as the blob branch, checked before the payload size
                            ' sizes the allocation.
                            If StreamHdr.DataLength < 0 OrElse StreamHdr.DataLength > 32768 OrElse StreamHdr.NameLength < 0 Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring invalid security stream. ", True, True)
                                End If

                                Exit Try
                            End If
                        End If
                    Loop Until StreamHdr.Type = MELRADEXEnums.MELRADEX_SimStreamTypes.SecurityDescriptor

                    ' The record payload is the data plus the name; for example DataLength 120
                    ' with NameLength 0 gives 120 bytes to read.
                    ByteCount = StreamHdr.DataLength + StreamHdr.NameLength
                End If

                ' On the named-stream path no header was read, so ByteCount is still 0 here, and a
                ' zero size becomes a 32768-byte read.
                SdLen = CInt(ByteCount)

                If SdLen = 0 Then
                    SdLen = 32768
                End If

                pOutBuf = cMELRADEX.MELRADEX_MemoryAllocate(SdLen)

                SaveOutBuf = pOutBuf

                ByteCount = 0

                ' Each pass asks for the bytes still missing and advances the cursor; for example,
                ' with 120 requested, a first read of 80 leaves 40, and a second read of 40 brings
                ' ByteCount to 120 and ends the loop.
                Do While SdLen > 0
                    If Not WinAPIs.ReadFile(hFile, SaveOutBuf, SdLen, BytesRead, IntPtr.Zero) Then
                        m_LastError = CType(Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
                        Exit Try
                    ElseIf BytesRead = 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(
                                String.Format(
                                    "Length error encountered while reading archive dates: NumBytesRead={0:n0}, sizeof(StreamHdr)={1:n0}",
                                    ByteCount, Marshal.SizeOf(StreamHdr)), True, True)
                        End If

                        m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA

                        Exit Try
                    End If

                    ByteCount += BytesRead
                    SaveOutBuf += BytesRead
                    SdLen -= BytesRead

                    ' Stops once the record's full size has arrived; on the named-stream path this
                    ' compares against the header as it was created, since none was read.
                    If ByteCount >= StreamHdr.DataLength + StreamHdr.NameLength Then
                        Exit Do
                    End If
                Loop

                ' The bytes are checked as a descriptor before their length is trusted; an invalid
                ' one returns False and keeps the current m_LastError.
                If Not WinAPIs.IsValidSecurityDescriptor(pOutBuf) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("IsValidSecurityDescriptor=False", True, True)
                    End If

                    Exit Try
                End If

                ' The copy length comes from the descriptor itself and can be smaller than the
                ' bytes read, for example inside a 32768-byte buffer.
                SdLen = WinAPIs.GetSecurityDescriptorLength(pOutBuf)

                ReDim DataBuff(SdLen - 1)
                Marshal.Copy(pOutBuf, DataBuff, 0, SdLen)

                MelradexSD.SecurityDescriptor = New CommonSecurityDescriptor(isContainer:=IsFolder,
                                                                        isDS:=False,
                                                                        binaryForm:=DataBuff,
                                                                        offset:=0)

                If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso
                   (((cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXLogLevels.Detail) <> 0) OrElse
                    ((MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.SkipTraceLogging) = 0)) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(MelradexSD.SecurityDescriptor), True, True)
                End If

                Success = True

                ReDim DataBuff(-1)
                Exit Try
            End If

            ' Reached only when neither flag asks for a saved record, so the object's live
            ' security is read.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using GetnamedSecurityInfo for {0}", MelradexSD.FilePath.FullPath),
                                       True, True)
            End If

            RetryForPrivilegeSet = 0
            Do
                Retry = False

                ' MelradexSD.SecInfo selects which parts are requested; the four Nothing arguments
                ' skip the separate owner, group and ACL outputs, so only the whole descriptor
                ' comes back in ppSD, which Finally releases with LocalFree.
                ApiErr = CType(
                    WinAPIs.GetNamedSecurityInfo(MelradexSD.FilePath.InternalPath(False),
                                                 WinAPIs.SE_OBJECT_TYPE.SE_FILE_OBJECT,
                                                 MelradexSD.SecInfo,
                                                 Nothing, Nothing, Nothing, Nothing, ppSD),
                    WinAPIs.APIErrors)

                ' Success needs both a zero return code and a returned descriptor pointer.
                If ApiErr = WinAPIs.APIErrors.ERROR_SUCCESS AndAlso ppSD <> IntPtr.Zero Then
                    m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

                    SdLen = WinAPIs.GetSecurityDescriptorLength(ppSD)

                    ReDim XmlBuff(SdLen - 1)
                    Marshal.Copy(ppSD, XmlBuff, 0, SdLen)

                    MelradexSD.SecurityDescriptor = New CommonSecurityDescriptor(isContainer:=IsFolder,
                                                                            isDS:=False,
                                                                            binaryForm:=XmlBuff,
                                                                            offset:=0)
                    ReDim XmlBuff(-1)

                    If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso
                       (((cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXLogLevels.Detail) <> 0) OrElse
                        ((MelradexSD.Flags And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.SkipTraceLogging) = 0)) Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(MelradexSD.SecurityDescriptor),
                                               True, True)
                    End If

                    Success = True

                ElseIf ApiErr = WinAPIs.APIErrors.ERROR_PRIVILEGE_NOT_HELD AndAlso
                       RetryForPrivilegeSet = 0 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("GetNamedSecurity returned error=1314, will retry after setting privileges.", True, True)
                    End If

                    ' Error 1314 means a needed privilege is not held; the thread pool item resets
                    ' privileges for PathServerName and the call is tried once more, so a second
                    ' 1314 falls to the final Else and is kept as the error.
                    If CurThreadPoolItem IsNot Nothing Then
                        If CurThreadPoolItem.ResetPrivileges(PathServerName) Then
                            Retry = True
                            RetryForPrivilegeSet += 1
                        Else
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Failed to enable privileges.", True, True)
                            End If

                            m_LastError = ApiErr

                            Exit Try
                        End If
                    Else
                        ' Without a thread pool item, privileges cannot be reset and the privilege
                        ' error is returned.
                        m_LastError = ApiErr

                        Exit Try
                    End If
                Else
                    ' Any other error is recorded; Retry is still False, so the loop ends and the
                    ' call returns False.
                    m_LastError = ApiErr
                End If
            Loop While Retry

        Catch SAExcp As StorageException
            ' On a disposed item the exception is dropped and the method returns whatever Success
            ' holds.
            If disposedValue Then
                Exit Try
            End If

            MELRADEX_AssertErrAttach(SAExcp, "", "")
            m_LastException = cMELRADEX.MELRADEXErr_LastException

            ' When the storage details can be added, the logged exception carrying them is thrown;
            ' otherwise the original is rethrown with its stack intact.
            If AddAzureStorageExceptionData(SAExcp, m_LastException) Then
                Throw m_LastException
            Else
                Throw
            End If

        Catch MELRADEXExcp As Exception
            If disposedValue Then
                Exit Try
            End If

            MELRADEX_AssertErrAttach(MELRADEXExcp, "", "")
            Throw

        Finally
            ' Finally runs on every exit, including each Exit Try and each rethrow, so the handle
            ' is always closed here.
            If Not hFile Is Nothing Then
                hFile.Dispose()
                hFile = Nothing
            End If

            ' Setting ErrorCode here means every exit path, exceptions included, reports the last
            ' recorded error.
            MelradexSD.ErrorCode = m_LastError

            ' ppSD is allocated by GetNamedSecurityInfo and needs LocalFree, while the other
            ' buffers come from MELRADEX_MemoryAllocate and go back through MELRADEX_MemoryFree.
            If ppSD <> IntPtr.Zero Then
                WinAPIs.LocalFree(ppSD)
            End If

            If pOutBuf <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(pOutBuf)
            End If

            If pInBuf <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(pInBuf)
            End If

            ' Restores the caller's flags, undoing any change made by the archive branches.
            MelradexSD.Flags = SavFlags

            cMELRADEX.MELRADEX_RoutinePop(RoutinePopID)

            ' Restored after the routine pop so messages logged while leaving still use the raised
            ' limit.
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = SavLogBufferedLinesMax
        End Try

        ' True only when one of the three paths built a descriptor.
        Return Success
    End Function

End Class
