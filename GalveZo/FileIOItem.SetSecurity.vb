' Writes a saved Windows security descriptor to a target, either as raw bytes in a stream or as
' real permissions on the file system object. The single method reads and sets instance state it
' shares with the rest of FileIOItem: m_FileStream for cloud output, m_LastError for the Win32
' result, CurThreadPoolItem for refreshing privileges, and disposedValue to decide how an
' exception ends. Each early exit jumps to one label inside the Try, so the Finally block always
' publishes the error code, releases the handle and every unmanaged buffer, pops the routine token
' and restores the log buffering limit. Callers can read both the Boolean result and
' MelradexSD.ErrorCode.
Imports System.ServiceModel
Imports System.Runtime.InteropServices
Imports MELRADEXBrowseLib
Imports System.Text
Imports PelneVex
Imports DorleTra
Imports MELRADEXFileIOShared
Imports System.IO
Imports ValnoVel
Imports System.ServiceModel.Description
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports System.Security.AccessControl
Imports MELRADEXFileIOChannel
Imports DallaTix
Imports FenraLia
Imports MELRADEXVssLibInterface
Imports System.Security
Imports Microsoft.Win32.SafeHandles
Imports System.Security.Authentication
Imports System.Runtime.Remoting
Imports System.Runtime.ConstrainedExecution
Imports Rebex.Net
Imports Rebex.IO
Imports Rebex.Security.Certificates
Imports MELRADEXThrottleLib
Imports MELRADEXSftpShared
Imports MELRADEXVssLib
Imports RalveTec
Imports MELRADEXComConfigLib
Imports System.Data.SqlClient
Imports MELRADEXCloudTransfer

Partial Friend Class FileIOItem
    Implements IDisposable

#Region "Destruction of object"

#End Region

    ''' <summary>
    ''' Applies the saved descriptor to the target in one of four ways. For a cloud path, it writes
    ''' a header plus the descriptor into m_FileStream. With the Native flag, it writes the
    ''' descriptor to the ":~MELRADEXSecur" side stream. With the Streamed flag, it appends a header
    ''' plus the descriptor to the file's data. Otherwise it calls SetNamedSecurityInfo. The
    ''' resulting Win32 code always lands in MelradexSD.ErrorCode.
    ''' </summary>
    Function SetSecurityDescriptor(ByVal MelradexSD As MELRADEXSecurityDescriptor, ByVal IsFolder As Boolean, ByVal IsCloudPath As Boolean, Optional ByVal FilePath As MELRADEXPathInfo = Nothing) As Boolean
        Dim RV As Boolean = False
        Dim SDBytes As Byte()
        Dim pSDBytes As IntPtr = IntPtr.Zero
        Dim hStream As SafeFileHandle = Nothing
        Dim pPath As IntPtr = IntPtr.Zero
        Dim BufSize As Integer = 0
        Dim WinSD As CommonSecurityDescriptor = Nothing
        Dim Ptr_Owner As IntPtr = IntPtr.Zero
        Dim Ptr_DACL As IntPtr = IntPtr.Zero
        Dim Ptr_SACL As IntPtr = IntPtr.Zero
        Dim RoutineId As Integer
        Dim TempLogSetting As Integer = cMELRADEX.cMELRADEXLog.BufferedLinesMax

        Try
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = ServiceBus.DefaultBufferedLinesMax

            ' The token returned here must reach MELRADEX_RoutinePop in Finally, so every exit
            ' goes through ExitFunction rather than Return.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetSecurityDescriptor", -2)

            ' Clears both the thread's last Win32 error and m_LastError. Without this, a code left
            ' over from an earlier call would be copied into MelradexSD.ErrorCode even when this
            ' call succeeds.
            WinAPIs.SetLastError(0)
            m_LastError = WinAPIs.APIErrors.NOERROR

            Dim FromPath As MELRADEXPathInfo
            ' An explicit FilePath argument overrides the path stored in the descriptor. Every
            ' later branch uses FromPath, so this choice decides which object is opened or
            ' secured.
            If FilePath Is Nothing Then
                FromPath = MelradexSD.FilePath
            Else
                FromPath = FilePath
            End If
            ' The cloud branch opens no file. It writes into m_FileStream at that stream's current
            ' position, so the caller must already have the stream open and positioned. A missing
            ' descriptor counts as success, and nothing is written.
            If IsCloudPath Then
                If MelradexSD.SecurityDescriptor Is Nothing Then
                    RV = True
                    GoTo ExitFunction
                End If
                Dim HeaderSize As Integer

                Dim SDStream As WinAPIs.MELRADEX_SimStream
                ' HeaderSize is the marshaled size of the header, which is also the count of
                ' header bytes written ahead of the descriptor.
                HeaderSize = Marshal.SizeOf(SDStream)
                With SDStream
                    .DataLength = MelradexSD.SecurityDescriptor.BinaryLength
                    .NameLength = 0
                    .Flags = 0
                    .Type = PelneVex.MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SECURITY_STREAM
                End With
                ' The header struct is marshaled into unmanaged memory and then copied back into a
                ' managed byte array, which yields its exact native byte layout for the managed
                ' stream write. The block in pPath is freed in Finally.
                pPath = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(SDStream))
                Marshal.StructureToPtr(SDStream, pPath, False)

                Dim HeaderBuffer(HeaderSize - 1) As Byte
                Marshal.Copy(pPath, HeaderBuffer, 0, HeaderSize)

                Dim SDBuffer(MelradexSD.SecurityDescriptor.BinaryLength - 1) As Byte
                MelradexSD.SecurityDescriptor.GetBinaryForm(SDBuffer, 0)

                Try
                    ' The header must precede the descriptor, and its DataLength equals the number
                    ' of descriptor bytes that follow. A write failure is logged and reported.
                    m_FileStream.Write(HeaderBuffer, 0, HeaderSize)
                    m_FileStream.Write(SDBuffer, 0, SDBuffer.Length)
                    RV = True
                Catch ex As Exception
                    m_LastError = Marshal.GetLastWin32Error
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("WriteFile error writing archive dates stream. Error=" & ex.Message, True, True)
                    End If
                End Try
                ' Shrinks both buffers to empty arrays so the descriptor bytes are dropped before
                ' the jump.
                ReDim HeaderBuffer(-1)
                ReDim SDBuffer(-1)
                GoTo ExitFunction
            End If

            ' For an internal archive item (a name ending in ".~~A"), every extract type other
            ' than Exe and InstallMaster is forced into the appended-stream format. For example,
            ' Flags = Native becomes Streamed with Native cleared, so the data lands at the end of
            ' the file rather than in a side stream.
            If FromPath.FileNameAndExt.EndsWith(".~~A") Then
                Dim typ As MELRADEXEnums.ArchInternalTypes = ArchiveExtractType(FromPath.FileName)
                Select Case typ
                    Case MELRADEXEnums.ArchInternalTypes.Exe, MELRADEXEnums.ArchInternalTypes.InstallMaster
                    Case Else
                        MelradexSD.Flags = (MelradexSD.Flags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Streamed) And Not MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Native
                End Select

            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Writing security values for Target path={0}{1}Internal path={2}{1}" & _
                                                         "Flags={3}", FromPath.FullPath, Environment.NewLine, FromPath.InternalPath(False), MelradexSD.Flags.ToString), True, True)

                ' Dumps the full descriptor trace when stream debugging is enabled, or when the
                ' Exists flag is clear on the descriptor.
                If (cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXLogTypes.MELRADEX_LOG_DEBUG_STREAMS) <> 0 OrElse (CInt(MelradexSD.Flags) And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Exists) = 0 Then
                    Dim SecDesc As String = MELRADEXSecurityDescriptor.TraceSecurityDescriptor(MelradexSD.SecurityDescriptor)
                    cMELRADEX.cMELRADEXLog.InsertMsg(SecDesc, True, True)
                End If
            End If

            ' This check comes after the logging, so a null descriptor is still logged with its
            ' paths and flags. It then returns success without touching the target.
            If MelradexSD.SecurityDescriptor Is Nothing Then
                RV = True
                GoTo ExitFunction
            End If

            ' Native picks which object is opened (the ":~MELRADEXSecur" side stream, created
            ' fresh). Streamed picks how it is written (seek to the end, then header plus
            ' descriptor). The two branches below test these flags on their own.
            If (CInt(MelradexSD.Flags) And (MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Streamed Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Native)) Then

                Dim BytesWritten As Integer = 0
                Dim tPath As String = FromPath.InternalPath(False)

                Dim StreamHeader As WinAPIs.MELRADEX_SimStream

                ' Makes at most three open attempts. After failure 1 it sleeps 1000 ms, after
                ' failure 2 it sleeps 2000 ms, and after failure 3 it exits with m_LastError
                ' holding that attempt's Win32 code.
                Dim TryAgain As Integer = 1
                While TryAgain <= 3
                    If (CInt(MelradexSD.Flags) And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Native) Then
                        Dim StreamPath As String = tPath & ":~MELRADEXSecur"
                        If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Writing security data to: " & StreamPath, True, True)
                        End If
                        hStream = WinAPIs.CreateFile(StreamPath, MELRADEXEnums.AccessFlags.GENERIC_WRITE, _
                                                    MELRADEXEnums.ShareFlags.FILE_SHARE_NONE, _
                                                    IntPtr.Zero, MELRADEXEnums.CreationFlags.CREATE_ALWAYS, _
                                                    CInt(MELRADEXEnums.FileFlags.FILE_FLAG_SEQUENTIAL_SCAN Or _
                                                    MELRADEXEnums.FileFlags.FILE_FLAG_BACKUP_SEMANTICS), _
                                                    IntPtr.Zero)
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Writing security data to: " & tPath, True, True)
                        End If
                        ' The non-native target is opened with OPEN_EXISTING, so the data file
                        ' must already exist; no empty file is created in its place.
                        hStream = WinAPIs.CreateFile(tPath, MELRADEXEnums.AccessFlags.GENERIC_WRITE, _
                                                    MELRADEXEnums.ShareFlags.FILE_SHARE_NONE, _
                                                    IntPtr.Zero, MELRADEXEnums.CreationFlags.OPEN_EXISTING, _
                                                    CInt(MELRADEXEnums.FileFlags.FILE_FLAG_SEQUENTIAL_SCAN Or _
                                                    MELRADEXEnums.FileFlags.FILE_FLAG_BACKUP_SEMANTICS), _
                                                    IntPtr.Zero)
                    End If
                    ' A successful open resets m_LastError, so a failure from an earlier attempt
                    ' is not reported later.
                    If Not hStream.IsInvalid Then
                        m_LastError = WinAPIs.APIErrors.NOERROR
                        Exit While
                    End If
                    m_LastError = Marshal.GetLastWin32Error
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Open file error while processing streams. Error={0} {1}", m_LastError, DecodeAPIError(m_LastError)), True, True)
                    End If
                    ' Releases the invalid handle before sleeping, so the next attempt starts
                    ' clean and Finally never sees a stale handle.
                    If hStream IsNot Nothing Then
                        hStream.Dispose()
                        hStream = Nothing
                    End If

                    If TryAgain >= 3 Then
                        GoTo ExitFunction
                    End If
                    cMELRADEX.MELRADEX_Sleep(1000 * TryAgain, False)
                    TryAgain += 1
                End While


                ' In the appended format, the file pointer moves to the current end, so the header
                ' and descriptor follow the existing file data without overwriting it.
                If CInt(MelradexSD.Flags) And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Streamed Then
                    WinAPIs.SetLastError(0)
                    Dim NewPointer As Long
                    If WinAPIs.SetFilePointerEx(hStream, 0, NewPointer, IO.SeekOrigin.End) = False Then
                        m_LastError = Marshal.GetLastWin32Error
                        If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetFilePointerEx error={0} {1}", _
                                                                     m_LastError, _
                                                                     DecodeAPIError(m_LastError)), True, True)
                        End If
                        GoTo ExitFunction
                    End If
                Else
                    ' Otherwise, the handle was just opened at offset zero, so setting the end of
                    ' file here leaves the stream empty before the descriptor is written.
                    cMELRADEX.cMELRADEXLog.InsertMsg("Setting EOF in SetSecurityDescriptor", True, True)
                    WinAPIs.SetEndOfFile(hStream)
                End If

                With StreamHeader
                    .DataLength = MelradexSD.SecurityDescriptor.BinaryLength
                    .NameLength = 0
                    .Flags = 0
                    .Type = PelneVex.MELRADEXEnums.MELRADEX_SimStreamTypes.MELRADEX_SECURITY_STREAM
                End With
                pPath = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(StreamHeader))
                Marshal.StructureToPtr(StreamHeader, pPath, False)

                ' Only the appended format gets a header in front. The native side stream receives
                ' just the descriptor bytes.
                If (CInt(MelradexSD.Flags) And MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.Streamed) <> 0 Then
                    If WinAPIs.WriteFile(hStream, pPath, Marshal.SizeOf(StreamHeader), BytesWritten, IntPtr.Zero) = False Then
                        m_LastError = Marshal.GetLastWin32Error
                        If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing sim header. Error={0} {1}", _
                                                                     m_LastError, _
                                                                     DecodeAPIError(m_LastError)), True, True)
                        End If
                        GoTo ExitFunction
                    End If
                End If

                ' Serializes the descriptor into a managed buffer sized to its BinaryLength. The
                ' same length is passed to WriteFile next.
                SDBytes = New Byte(MelradexSD.SecurityDescriptor.BinaryLength - 1) {}

                MelradexSD.SecurityDescriptor.GetBinaryForm(SDBytes, 0)

                If WinAPIs.WriteFile(hStream, SDBytes, MelradexSD.SecurityDescriptor.BinaryLength, BytesWritten, IntPtr.Zero) = False Then
                    m_LastError = Marshal.GetLastWin32Error
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("WriteFile error writing security stream. Error={0} {1}", _
                                                                 m_LastError, _
                                                                 DecodeAPIError(m_LastError)), True, True)
                    End If
                    ReDim SDBytes(-1)
                    GoTo ExitFunction
                End If
                ReDim SDBytes(-1)
                RV = True
                GoTo ExitFunction
            End If

            ' Before setting an owner, it reads the target's current owner. If the owner already
            ' matches, the owner bit is dropped and no owner write is issued.
            If (CInt(MelradexSD.SecInfo) And WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) Then
                Dim SDLength As Integer
                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Issuing GetFileSecurity (1) ...", True, True)
                End If

                ' Starts with a 32,768-byte buffer. If GetFileSecurity fails and reports a
                ' required size CurLen larger than BufSize, the buffer is freed and reallocated at
                ' exactly CurLen, and the call is repeated.
                BufSize = 32 * 1024
                pSDBytes = cMELRADEX.MELRADEX_MemoryAllocate(BufSize)
                Dim TryAgain As Boolean = False
                Dim Counter As Integer = 0
                Do
                    TryAgain = False
                    Dim CurLen As Integer = 0
                    If WinAPIs.GetFileSecurity(FromPath.InternalPath(False), WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION, pSDBytes, BufSize, CurLen) = False Then
                        If CurLen > BufSize Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Buffer too small for SD, current size={0:n0}, requires={1:n0}", BufSize, CurLen), True, True)
                            End If
                            If Counter = 0 Then
                                cMELRADEX.MELRADEX_MemoryFree(pSDBytes)
                                pSDBytes = cMELRADEX.MELRADEX_MemoryAllocate(CurLen)
                                BufSize = CurLen
                                TryAgain = True
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Will retry with larger buffer.", True, True)
                                End If
                                Continue Do
                            End If
                        End If
                        ' Any other read failure is only logged, and m_LastError is cleared again.
                        ' The owner bit stays set, so the owner is simply written without a
                        ' comparison.
                        m_LastError = Marshal.GetLastWin32Error
                        If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unable to get security values to compare owner. Error={0} {1}", _
                                                                 m_LastError, DecodeAPIError(m_LastError)), True, True)
                        End If
                        m_LastError = WinAPIs.APIErrors.NOERROR
                    Else
                        m_LastError = WinAPIs.APIErrors.NOERROR
                        ' The buffer can be much larger than the descriptor it holds.
                        ' GetSecurityDescriptorLength gives the real size. For example, a 120-byte
                        ' descriptor in a 32,768-byte buffer copies just 120 bytes before parsing.
                        SDLength = WinAPIs.GetSecurityDescriptorLength(pSDBytes)
                        Dim SDBytes2(SDLength - 1) As Byte
                        Marshal.Copy(pSDBytes, SDBytes2, 0, SDLength)
                        ' The first argument marks the parsed descriptor as a container when the
                        ' target is a folder.
                        WinSD = New CommonSecurityDescriptor(IsFolder, False, SDBytes2, 0)
                        ReDim SDBytes2(-1)
                    End If
                Loop While TryAgain

                If WinSD IsNot Nothing Then
                    ' Owners match when both are absent or when both SID strings are equal. Only
                    ' then is the owner bit cleared from MelradexSD.SecInfo itself, so the caller
                    ' sees the reduced set.
                    If (WinSD.Owner Is Nothing And MelradexSD.SecurityDescriptor.Owner Is Nothing) OrElse _
                        ((WinSD.Owner IsNot Nothing) AndAlso (MelradexSD.SecurityDescriptor.Owner IsNot Nothing) AndAlso _
                         (WinSD.Owner.Value = MelradexSD.SecurityDescriptor.Owner.Value)) Then

                        MelradexSD.SecInfo = MelradexSD.SecInfo And (Not WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION)

                        If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Owner id matches.  No need to update.", True, True)
                        End If
                    End If
                End If

            End If
            ' Keeps only the SACL, DACL and owner bits; any other bit, such as group, is
            ' discarded, and the group pointer is always passed as zero. For example, OWNER|DACL
            ' with a matching owner leaves only DACL. If nothing remains, the call succeeds
            ' without writing.
            Dim SecInfo0 As WinAPIs.SECURITY_INFORMATION = MelradexSD.SecInfo
            SecInfo0 = SecInfo0 And (WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION Or _
                                     WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION)
            If SecInfo0 = 0 Then
                If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("No security needs to be set. ", True, True)
                End If
                RV = True
                GoTo ExitFunction
            End If

            Dim SDF As String = ""


            ' When the SACL bit is set but the descriptor has no system ACL, Ptr_SACL stays zero
            ' and is passed that way.
            If (CInt(SecInfo0) And WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) Then
                'Ptr_SACL
                If MelradexSD.SecurityDescriptor.SystemAcl IsNot Nothing Then
                    Dim CommonBytes(MelradexSD.SecurityDescriptor.SystemAcl.BinaryLength - 1) As Byte
                    MelradexSD.SecurityDescriptor.SystemAcl.GetBinaryForm(CommonBytes, 0)
                    Ptr_SACL = cMELRADEX.MELRADEX_MemoryAllocate(MelradexSD.SecurityDescriptor.SystemAcl.BinaryLength)
                    Marshal.Copy(CommonBytes, 0, Ptr_SACL, MelradexSD.SecurityDescriptor.SystemAcl.BinaryLength)
                    ReDim CommonBytes(-1)
                End If

                ' Protected takes precedence: inherited auditing is requested only when the
                ' SACL is not protected.
                If (CInt(MelradexSD.SecurityDescriptor.ControlFlags) And CInt(ControlFlags.SystemAclProtected)) <> 0 Then
                    SecInfo0 = SecInfo0 Or WinAPIs.SECURITY_INFORMATION.PROTECTED_SACL_SECURITY_INFORMATION
                    SDF &= "Do not inherit auditing; "
                ElseIf (CInt(MelradexSD.SecurityDescriptor.ControlFlags) And CInt(ControlFlags.SystemAclAutoInherited)) <> 0 Then
                    SecInfo0 = SecInfo0 Or WinAPIs.SECURITY_INFORMATION.UNPROTECTED_SACL_SECURITY_INFORMATION
                    SDF &= "Inherit auditing; "
                End If
            End If

            ' The DACL bytes are copied only when the descriptor's control flags say a DACL is
            ' present. Otherwise Ptr_DACL remains zero.
            If (CInt(SecInfo0) And WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) Then
                'Ptr_DACL
                If (CInt(MelradexSD.SecurityDescriptor.ControlFlags) And CInt(ControlFlags.DiscretionaryAclPresent)) Then
                    Dim CommonBytes(MelradexSD.SecurityDescriptor.DiscretionaryAcl.BinaryLength - 1) As Byte
                    MelradexSD.SecurityDescriptor.DiscretionaryAcl.GetBinaryForm(CommonBytes, 0)
                    Ptr_DACL = cMELRADEX.MELRADEX_MemoryAllocate(MelradexSD.SecurityDescriptor.DiscretionaryAcl.BinaryLength)
                    Marshal.Copy(CommonBytes, 0, Ptr_DACL, MelradexSD.SecurityDescriptor.DiscretionaryAcl.BinaryLength)
                    ReDim CommonBytes(-1)
                End If

                ' As with the SACL, Protected wins over AutoInherited. The matching protected or
                ' unprotected bit tells SetNamedSecurityInfo whether inherited permissions are
                ' blocked or allowed.
                If (CInt(MelradexSD.SecurityDescriptor.ControlFlags) And CInt(ControlFlags.DiscretionaryAclProtected)) <> 0 Then
                    SecInfo0 = SecInfo0 Or WinAPIs.SECURITY_INFORMATION.PROTECTED_DACL_SECURITY_INFORMATION
                    SDF &= "Do not inherit permissions; "
                ElseIf (CInt(MelradexSD.SecurityDescriptor.ControlFlags) And CInt(ControlFlags.DiscretionaryAclAutoInherited)) Then
                    SecInfo0 = SecInfo0 Or WinAPIs.SECURITY_INFORMATION.UNPROTECTED_DACL_SECURITY_INFORMATION
                    SDF &= "Inherit permissions; "
                End If
            End If
            ' The owner SID is marshaled only when the owner bit survived the comparison and the
            ' descriptor actually has an owner. Otherwise Ptr_Owner is left as zero.
            If (CInt(SecInfo0) And WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) AndAlso _
            MelradexSD.SecurityDescriptor.Owner IsNot Nothing Then
                Dim SidBytes(MelradexSD.SecurityDescriptor.Owner.BinaryLength - 1) As Byte
                MelradexSD.SecurityDescriptor.Owner.GetBinaryForm(SidBytes, 0)
                Ptr_Owner = cMELRADEX.MELRADEX_MemoryAllocate(MelradexSD.SecurityDescriptor.Owner.BinaryLength)
                Marshal.Copy(SidBytes, 0, Ptr_Owner, MelradexSD.SecurityDescriptor.Owner.BinaryLength)
                ReDim SidBytes(-1)

                SDF &= "Set Owner; "
            End If


            ' Logs each unmanaged pointer in hex; a zero shows that part is not supplied. SDF
            ' lists the inheritance and owner choices made above.
            If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                Dim LogLINE As New StringBuilder("Issuing SetNamedSecurityInfo for ")

                LogLINE.Append(FromPath.FullPath)
                LogLINE.AppendFormat(", ptrOwner=0x{0:x}, ptrDACL=0x{1:x}, ptrSACL=0x{2:x},", Ptr_Owner, Ptr_DACL, Ptr_SACL)
                LogLINE.Append(Environment.NewLine)
                LogLINE.AppendFormat("    SecInfo={0}, ", SecInfo0)
                LogLINE.Append(SDF)

                cMELRADEX.cMELRADEXLog.InsertMsg(LogLINE.ToString, True, True)

            End If

            WinAPIs.SetLastError(0)
            Dim API As WinAPIs.APIErrors

            Dim SetTryAgain As Boolean = False
            Dim SetCounter As Integer = 0
            ' Allows at most two SetNamedSecurityInfo calls. The second happens only when the
            ' first returns ERROR_PRIVILEGE_NOT_HELD (1314) and the thread pool item manages to
            ' reset its privileges for PathServerName.
            Do
                SetTryAgain = False
                Try
                    API = WinAPIs.SetNamedSecurityInfo(FromPath.InternalPath(False), WinAPIs.SE_OBJECT_TYPE.SE_FILE_OBJECT, SecInfo0, Ptr_Owner, IntPtr.Zero, Ptr_DACL, Ptr_SACL)
                Catch ex As Exception
                    m_LastError = Marshal.GetLastWin32Error
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetNamedSecurityInfo exception caught. LastError={0}, Msg={1}, {2}", m_LastError, ex.Message, DecodeAPIError(m_LastError)), True, True)
                    End If
                End Try
                ' SetCounter becomes 1 after the first privilege retry. A second 1314 therefore
                ' skips this branch and is treated as an ordinary error below.
                If API = WinAPIs.APIErrors.ERROR_PRIVILEGE_NOT_HELD AndAlso SetCounter = 0 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("SetNamedSecurity returned error=1314, will retry after setting privileges.", True, True)
                    End If
                    ' Without a thread pool item there is no way to raise privileges, so the 1314
                    ' code is returned as is.
                    If CurThreadPoolItem IsNot Nothing Then
                        If CurThreadPoolItem.ResetPrivileges(PathServerName) = False Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Failed to enable privileges.", True, True)
                            End If
                            m_LastError = API
                            GoTo ExitFunction
                        Else
                            SetTryAgain = True
                            SetCounter += 1
                        End If
                    Else
                        m_LastError = API
                        GoTo ExitFunction
                    End If

                ElseIf API <> 0 Then

                    ' Any other nonzero result is stored in m_LastError and ends the call with RV
                    ' False.
                    m_LastError = CType(API, WinAPIs.APIErrors)
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SetNamedSecurityInfo Error={0}, SecInfo={1}, Path={2}", m_LastError, SecInfo0, FromPath.InternalPath(False)), True, True)
                    End If
                    GoTo ExitFunction
                End If
            Loop While SetTryAgain

            ' Reached only after SetNamedSecurityInfo returns zero. The ExitFunction label below
            ' sits inside the Try, so every jump still runs the Finally block.
            RV = True
ExitFunction:
        Catch ex As Exception
            ' While the object is live, the exception is annotated and rethrown to the caller.
            ' Once it is disposed, the exception is swallowed and the call reports ERROR_CANCELLED
            ' with a False result.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If
            m_LastError = WinAPIs.APIErrors.ERROR_CANCELLED
        Finally
            ' Copies m_LastError into the descriptor on every exit path. It then closes the stream
            ' handle and frees each unmanaged block that is still non-zero: the header, the
            ' security buffer, the DACL, the owner and the SACL.
            MelradexSD.ErrorCode = CInt(m_LastError)
            If hStream IsNot Nothing Then
                hStream.Dispose()
                hStream = Nothing
            End If
            If pPath <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(pPath)
            End If
            If pSDBytes <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(pSDBytes)
            End If
            If Ptr_DACL <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(Ptr_DACL)
            End If
            If Ptr_Owner <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(Ptr_Owner)
            End If
            If Ptr_SACL <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(Ptr_SACL)
            End If
            ' Pops the routine token pushed at entry and restores the log buffering limit saved at
            ' the start, so both stay balanced even when an exception is rethrown.
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = TempLogSetting
        End Try
        ' True means the descriptor was written or that nothing needed writing. The Win32 detail
        ' is in MelradexSD.ErrorCode.
        Return RV
    End Function

End Class
