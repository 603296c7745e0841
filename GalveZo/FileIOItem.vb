' Opens one side of a file copy. OpenFile resets the instance and reads the request flags to
' decide which modes apply: delta copying, security streams, VSS snapshots, FTP, temp-file writes,
' backup semantics or EFS. It then opens the file and wraps the handle in the matching stream in
' m_FileStream. Control moves through labelled stages: Retry re-enters after switching to VSS,
' VerifyFolder re-enters after a missing path, and OverwriteComplete follows the overwrite delete.
' Every exit passes through the Finally block, which writes the settled modes back into the
' request, sets up deltas and preallocation on success, and reports m_LastError as ErrorCode and
' result. Most state lives in m_ fields shared with CloseFile, VerifyFile, DeleteFile and the
' stream classes, so OpenFile must run before any read or write on the instance.
Imports System.IO
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Diagnostics
Imports Microsoft.Win32.SafeHandles
Imports System.Threading
Imports DorleTra.MELRADEXCommon
Imports MELRADEXLicenseLib4
Imports MELRADEXFileIOShared
Imports System.Runtime.ConstrainedExecution
Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs
Imports System.ServiceModel
Imports FenraLia
Imports MELRADEXBrowseLib
Imports MELRADEXComServiceSetLib
Imports Microsoft.SqlServer.Management.Smo
Imports RalveTec.ServiceBus
Partial Friend Class FileIOItem
    Implements IDisposable

#Region "Public Methods - Open,Read,Write,Close"

    ''' <summary>
    '''  Open a file
    ''' </summary>
    ''' <param name="FileRequest"></param>
    ''' <param name="FtpProperties"></param>
    ''' <param name="ParentTask"></param>
    ''' <param name="CopyStats"></param>
    ''' <param name="IsArchiveSource"></param>
    ''' <returns>True/False Sucess/Failed</returns>
    ''' <remarks></remarks>
    Public Function OpenFile(ByVal FileRequest As MELRADEXFileRequest, _
                             ByVal FtpProperties As MELRADEXFtpProperties, _
                             ByVal ParentTask As FileTask, _
                             ByVal CopyStats As CopyStats, _
                             ByVal IsArchiveSource As Boolean, _
                             ByVal HashProvider As MELRADEXCrypto.Hash.Provider, _
                             ByVal ThreadPriority As System.Threading.ThreadPriority, _
                             ByVal IsRestoreCopyAction As Boolean) As Boolean

        ' Holds the value returned by RoutinePush, which the Finally block hands back to
        ' RoutinePop so the trace stack stays balanced on every exit path.
        Dim Rtn As Integer
        ' Becomes True only when the seek to the new size, SetEndOfFile and the seek back to zero
        ' all succeed during preallocation in the Finally block.
        Dim LEOF As Boolean
        Dim LNewPos As Long
        Dim TryVSS As Boolean
        Dim TransientFileErrorCount As Integer
        ' Starts as the caller's temp name and is later overwritten with the full temp path built
        ' from the destination's drive and directory.
        Dim TempPath As String
        ' Extra access rights ORed into CreateFile only; they are kept out of m_OpenDesiredAccess
        ' so the write checks and StreamAccess reflect just the rights the caller requested.
        Dim AddOpenAccess As AccessFlags
        ' Deadline for ERROR_NETNAME_DELETED retries; it is fixed once here, so the lock loop and
        ' the main open loop share one retry budget.
        Dim MaxCreateFileWait As Double
        ' Counts path-not-found retries of a write open; at most three retries go back to
        ' VerifyFolder before the error is reported.
        Dim BackupSecurityCnt As Integer
        ' Holds the log's buffered-line limit as it was on entry, so the Finally block can put it
        ' back whichever way the method ends.
        Dim BackupSecurityMax As Integer

        TransientFileErrorCount = 0
        TempPath = FileRequest.TempName
        AddOpenAccess = 0
        ' The deadline is 60000 HighResTimer units after entry.
        MaxCreateFileWait = HighResTimer() + (60 * 1000)
        BackupSecurityCnt = 0
        ' Saves the current limit before it is replaced just below.
        BackupSecurityMax = cMELRADEX.cMELRADEXLog.BufferedLinesMax

        Try

            cMELRADEX.cMELRADEXLog.BufferedLinesMax = RalveTec.ServiceBus.DefaultBufferedLinesMax

            ' Pushes this routine onto the trace stack; the matching pop is in the Finally block.
            Rtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenFile", -2)

            'Make this File Item instance usable in case it is being re-used.
            CloseFile(CopyStats, False)

            'Make this File Item instance usable in case it is being re-used.
            m_TimeOfOpen = HighResTimer()
            ' Error and stream position state is cleared so nothing from an earlier use of this
            ' instance leaks into this open.
            m_LastError = 0
            m_BytesLeftInStream = 0
            m_StreamNumber = 0
            ' Reset so a stale size is never reported; it is set again only by the FTP open or by
            ' the CreateFileNoOverwrite branch when the target already exists.
            FileRequest.RecoveredFileSize = 0
            EOF = False
            m_PrimaryStream = True

            ' I/O counters are zeroed so statistics gathered later cover only this open.
            m_NumIOs = 0
            m_TotalReads = 0
            m_TotalWrites = 0
            m_TotalReadBytes = 0
            m_DataStreamBytesWritten = 0
            m_AllStreamsBytesWritten = 0
            m_SecurityStreamWritten = False

            'Clean up file info
            FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseNonBufferedIO
            ' Clears failure markers left on a reused request; non-buffered I/O is dropped here
            ' and re-added only by the share-mode retry in the open loop.
            FileRequest.Flags = FileRequest.Flags And Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.SharingViolation Or _
                                                        MELRADEXFileRequest.MELRADEX_File_Request_Flags.HistoryErrorCount)

            'Setup protocol required for IO operation
            m_IsFtp = Not FtpProperties Is Nothing


            ' Removes the delta flag from the request when this instance cannot do deltas, so the
            ' caller sees deltas were not used; m_RDCSupported is also cleared after a COM failure
            ' in delta setup, which blocks deltas for later opens on this instance.
            If m_RDCSupported = False Then
                FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.DeltaCopyOption
            End If

            'Log open file with flags
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' Logs the request as received, before any of the flag adjustments below.
                cMELRADEX.cMELRADEXLog.InsertMsg(FileRequest.ToString, True, True)
            End If

            'Set flags for delta support
            m_DeltaSupport = (((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.DeltaCopyOption) <> 0) _
                            AndAlso m_RDCSupported)

            ' Only the writing side checks the originating agent's version; read opens keep delta
            ' support as computed above.
            If m_DeltaSupport Then
                If (FileRequest.FileAccess And AccessFlags.GENERIC_WRITE) <> 0 Then
                    'Validate required agent is running 
                    Dim MinSupportedAgentNumber As Integer
                    ' BytesToInt packs these bytes into the minimum agent number that the origin's
                    ' AgentVersion is compared against.
                    MinSupportedAgentNumber = cMELRADEX.BytesToInt(New Byte() {7, 2, 7, 10})
                    Dim OriginComServReqDetail As ComServiceItem
                    ' Looks up the service entry for the computer named as origin in the current
                    ' task request.
                    OriginComServReqDetail = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(ParentTask.CurrentFileTaskRequest.OriginComServerName)
                    ' A missing service entry is treated the same as an agent below the minimum,
                    ' and both turn deltas off.
                    If OriginComServReqDetail Is Nothing OrElse OriginComServReqDetail.AgentVersion < MinSupportedAgentNumber Then
                        ' When no entry exists, the logged version is an empty string.
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Suppressing deltas for old agent Version={0}. ", If(OriginComServReqDetail Is Nothing, "", OriginComServReqDetail.FileSvcDLLVersion)), True, True)
                        m_DeltaSupport = False
                        ' The request flag is cleared too, so the delta-path choice and the delta
                        ' setup in Finally do not see it.
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.DeltaCopyOption
                    End If
                End If
            End If


            'If destination should preserve security
            m_BackupSecurity = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupSecurity) <> 0
            ' Security modes decide which ACL rights are added to backup opens and are passed to
            ' MELRADEXBackupStream.
            m_RestoreSecurity = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.RestoreSecurity) <> 0
            m_CopySecurity = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopySecurity) <> 0

            ' Archive sources skip destination verification unless IsMFT is set; see the
            ' VerifyFile calls below.
            m_IsArchiveSource = IsArchiveSource
            m_UseVSS = False

            ' Cleared here, then set from the PreserveOutputRedFile flag once the open parameters
            ' are chosen.
            m_PreserveOutputFile = False

            'Set generic request file info
            If Not FileRequest.FileRequest2 Is Nothing Then
                ' The extended request drives verification, overwrite deletes, share retries, size
                ' reporting and preallocation below; most of those steps are skipped when it is
                ' Nothing.
                m_FileRequest2 = FileRequest.FileRequest2
            End If

            ' Clears the outcome flags that this open may set: SharingViolation, TempFileRename
            ' and AttributeChanged, so only this attempt's result is reported.
            FileRequest.Flags = FileRequest.Flags And Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.SharingViolation Or _
                                                           MELRADEXFileRequest.MELRADEX_File_Request_Flags.TempFileRename Or _
                                                           MELRADEXFileRequest.MELRADEX_File_Request_Flags.AttributeChanged)

            'Set Open access rights dwDesiredAccess,dwShareMode,lpSecurityAttributes,dwCreationDisposition ,dwFlagsAndAttributes,hTemplateFile
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' The description is built only when logging is active, so no formatting work is
                ' done otherwise.
                Dim FlagMsg As New System.Text.StringBuilder
                FlagMsg.AppendFormat("Open File: InternalPath={0}, " & _
                                     "m_IsFtp={1}, ThreadPriority={2}", _
                                             FileRequest.FileName.InternalPath(), m_IsFtp, _
                                             ThreadPriority)
                FlagMsg.Append(System.Environment.NewLine)


                Dim MsgText As String
                MsgText = ""
                ' Turns the access bits into words for the log; a request with neither generic bit
                ' logs an empty description.
                If (FileRequest.FileAccess And AccessFlags.GENERIC_READ) <> 0 Then
                    MsgText = "Read"
                    If (FileRequest.FileAccess And AccessFlags.GENERIC_WRITE) <> 0 Then
                        MsgText = MsgText & " and Write"
                    End If
                Else
                    If (FileRequest.FileAccess And AccessFlags.GENERIC_WRITE) <> 0 Then
                        MsgText = "Write"
                    End If
                End If

                FlagMsg.AppendFormat("File Access={0} {1}", MsgText, FileRequest.FileAccess)

                MsgText = ""
                ' When neither share bit is present, the mode is described as Exclusive Use.
                If (FileRequest.FileShareMode And ShareFlags.FILE_SHARE_READ) <> 0 Then
                    MsgText = "Read"
                    If (FileRequest.FileShareMode And ShareFlags.FILE_SHARE_WRITE) <> 0 Then
                        MsgText = MsgText & " and Write"
                    End If
                Else
                    If (FileRequest.FileShareMode And ShareFlags.FILE_SHARE_WRITE) <> 0 Then
                        MsgText = "Write"
                    Else
                        MsgText = "Exclusive Use"
                    End If
                End If

                FlagMsg.AppendFormat(", FileShareMode={0} {1}", FileRequest.FileShareMode, MsgText)
                FlagMsg.Append(System.Environment.NewLine)

                If Not m_FileRequest2 Is Nothing Then
                    ' Adds the extended request flags to the log entry when an extended request
                    ' exists.
                    FlagMsg.AppendFormat("SuperOpen Flags = {0}", m_FileRequest2.Flags.ToString)
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg(FlagMsg.ToString)
            End If

            'Delete file overwrite

            ''If I want to write to a non-archive stream that's new...
            ''Then I cannot open with write privileges just yet,
            ''Since overwrite may be set and it would be an invalid operation.
            m_OpenDesiredAccess = FileRequest.FileAccess

            ' In FTP mode, the connection is set up before any path is chosen, and the local
            ' CreateFile loop is skipped later.
            If m_IsFtp Then
                ' Gets the FTP connection object that matches the supplied properties.
                m_FtpClass = MELRADEXFtp.GetFTPConnection(FtpProperties)

                'Update list of prevalidated paths
                Dim LocalComServerName As String = ""
                Dim DestComServerName As String = ""

                ' Scans the task's action paths and keeps the server names of verified source and
                ' destination paths; the last verified path of each kind wins, and a kind with
                ' none stays an empty string.
                For Each tActionPath As ActionPath In ParentTask.CurrentFileTaskRequest.ActionPaths
                    If (Not tActionPath Is Nothing) Then
                        With tActionPath

                            If .ActionResult = ActionPath.ActionResults.PathVerified Then
                                If .IsSourcePath Then
                                    LocalComServerName = .ComServerName
                                Else
                                    DestComServerName = .ComServerName
                                End If
                            End If

                        End With
                    End If
                Next

                ' Connects with the job state and the source and destination server names gathered
                ' above.
                m_FtpClass.Connect(JobState, LocalComServerName, DestComServerName)

                'Check whether temp path behavior is different
                If (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseTempName) <> 0 Then
                    'Setup Proper use case for use of temp path Test puts to check connection 
                    m_FtpClass.CheckTempPathUse(FileRequest.FileName.Directory.TrimEnd("\"c).TrimEnd("/"c))

                    ' If the FTP side will not use a temp folder, UseTempName is dropped, so the
                    ' temp-folder branch of path selection is not taken.
                    If Not m_FtpClass.Properties.UseTempFolder Then
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseTempName
                    End If
                End If
            End If

            ' For read-only opens that ask for throughput, CACHE_DATA is added to the requested
            ' access.
            If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) = 0 Then
                'See if we can make progress faster during large file copies
                If Not m_FileRequest2 Is Nothing Then
                    If (m_FileRequest2.Flags And _
                           (MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseThroughput)) <> 0 Then
                        'Use System caching for 
                        m_OpenDesiredAccess = (m_OpenDesiredAccess Or AccessFlags.CACHE_DATA)
                    End If
                End If
            End If


            ' The share mode can widen during the sharing-violation retry and is written back to
            ' the request in Finally.
            m_OpenShareMode = FileRequest.FileShareMode 'FILE_SHARE_READ
            ' No security attributes are passed to CreateFile.
            m_ptrOpenSecurityAttributes = IntPtr.Zero
            m_OpenCreationDisposition = FileRequest.FileDisposition
            ' Removes the Compressed attribute from the caller's flags; for example, Compressed
            ' plus Archive becomes Archive alone.
            m_OpenFlagsAndAttributes = FileRequest.FileFlagsAttr And Not System.IO.FileAttributes.Compressed
            ' The sequential-scan hint is added to every open.
            m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes Or &H8000000 'FILE_FLAG_SEQUENTIAL_SCAN

            ' Records whether new streams may be written, taken from WriteNewStreams.
            m_CanWriteStreams = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.WriteNewStreams) <> 0)
            If Not m_FileRequest2 Is Nothing Then
                ' The starting total size comes from the extended request; a backup read may
                ' replace it with the stream length, and Finally reports it.
                m_TotalFileSize = m_FileRequest2.CurFileSize
            End If

            ' Taken from the PreserveOutputRedFile flag of this request.
            m_PreserveOutputFile = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.PreserveOutputRedFile) <> 0)

            ' The destination stays the requested path; m_FilePathInfo is what actually gets
            ' opened, and it may be a temp path.
            m_DestinationPathInfo = FileRequest.FileName
            ' Tracks the path as it was before any snapshot substitution and is updated each time
            ' a temp path is chosen.
            m_FilePathInfo_PreVSS = FileRequest.FileName
            m_VSSSnapshotPath = String.Empty
            ' TryVSS allows at most one switch into VSS through the sharing-violation retry.
            m_UseVSS = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVSS) <> 0)
            TryVSS = True

' Reached again from the sharing-violation retry once VSS has been enabled; the error is reset,
' then the snapshot and path selection run again.
Retry:

            m_LastError = 0

            'Setup VSS
            If m_UseVSS Then

                ' Cleared before the snapshot attempt, so a second sharing violation cannot loop
                ' back here.
                TryVSS = False
                ' FileVSSEnabled is set on the task status only while GetVssSnapshot runs, and is
                ' cleared on both outcomes.
                ParentTask.FileCopyStatus.Flags = (ParentTask.FileCopyStatus.Flags Or FileActionStatus.FileActionFlags.FileVSSEnabled)
                ' A failed snapshot returns at once; the Finally block still runs and stamps the
                ' request's error code.
                If GetVssSnapshot(FileRequest) = False Then
                    ParentTask.FileCopyStatus.Flags = (ParentTask.FileCopyStatus.Flags And (Not FileActionStatus.FileActionFlags.FileVSSEnabled))
                    Return False
                Else
                    ParentTask.FileCopyStatus.Flags = (ParentTask.FileCopyStatus.Flags And (Not FileActionStatus.FileActionFlags.FileVSSEnabled))
                End If
            End If

            ' With deltas requested, the delta source is the request's file name; otherwise it is
            ' the destination path.
            If (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.DeltaCopyOption) <> 0 Then
                m_DeltaPath = FileRequest.FileName
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Delta source path=" & m_DeltaPath.FullPath(), True)
            Else
                m_DeltaPath = m_DestinationPathInfo
            End If

            'Read Only cases
            If (m_OpenDesiredAccess And AccessFlags.GENERIC_READ) <> 0 OrElse _
                    (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.WriteToTempFile) = 0 Then
                m_FilePathInfo = m_DestinationPathInfo

                FileRequest.TempName = String.Empty

                'Test case to see if we can bypass a temp file for simple dest drive renames
                'II. I.Copy new archive file to new name on dest (½Temp) 
            ElseIf (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseTempName) <> 0 Then
                ' In IsMFT mode, the destination folder is verified first, and the temp file goes
                ' in the sync temp folder under the destination root, named by the request's
                ' TempName.
                If cMELRADEX.IsMFT Then
                    m_FilePathInfo = m_DestinationPathInfo
                    ' If folder verification fails, the method returns before any temp path is
                    ' built.
                    If VerifyDestinationFolder(FileRequest, CopyStats) = False Then
                        Return False
                    End If
                    TempPath = m_DestinationPathInfo.RootPath & "\" & FileIOService.SureSyncTempFolder & "\" & FileRequest.TempName
                Else
                    ' Otherwise, the temp file sits in the sync temp folder inside the destination
                    ' directory and keeps the destination's file name and extension.
                    TempPath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory & FileIOService.SureSyncTempFolder & "\" & m_DestinationPathInfo.FileNameAndExt

                End If
                m_FilePathInfo = New MELRADEXPathInfo(TempPath, False, False)
                m_FilePathInfo_PreVSS = m_FilePathInfo

            ElseIf Len(TempPath) > 0 Then
                ' A temp name supplied by the caller is placed next to the destination file, in
                ' the same directory.
                TempPath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory & FileRequest.TempName
                m_FilePathInfo = New MELRADEXPathInfo(TempPath, False, False)
                m_FilePathInfo_PreVSS = m_FilePathInfo
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Temp write path=" & m_FilePathInfo.FullPath(), True)
                End If
            Else
                'If I must create write to temp file with a random name
                'Gen random file name.  Create new tmp file stream to open
                Dim NewTempFileName As String
                ' A generated name is written back to FileRequest.TempName, so the caller learns
                ' which temp file was used.
                NewTempFileName = CreateTempFileName()
                TempPath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory & NewTempFileName
                m_FilePathInfo = New MELRADEXPathInfo(TempPath, False, False)
                m_FilePathInfo_PreVSS = m_FilePathInfo

                FileRequest.TempName = NewTempFileName
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Temp write path=" & m_FilePathInfo.FullPath(), True)
                End If
            End If

' Re-entered after a path-not-found retry, so the folder is checked again before the next attempt.
VerifyFolder:

            ' If the destination folder cannot be verified, the method returns False.
            If VerifyDestinationFolder(FileRequest, CopyStats) = False Then
                Return False
            End If

            'Linked File Object
            If Not m_FileRequest2 Is Nothing Then  'File Exists
                'Note:this should be the first IO action
                'Delete destination file if necessary
                If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.SourceIsDir) <> 0 _
                    OrElse (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.DestinationIsDir) <> 0 _
                    OrElse (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.OpenReparsePoint) <> 0 _
                    OrElse (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.BackupCreationTime) <> 0 _
                    Then

                    ' Directory, reparse-point and creation-time backup requests get read access
                    ' through AddOpenAccess, leaving the requested access unchanged.
                    AddOpenAccess = AccessFlags.GENERIC_READ

                End If

                ' The checks below apply only to write opens, and they act on the existing
                ' destination before it is replaced.
                If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) Then

                    ' The lock-and-verify branch needs all of these: a file over 300000 bytes, no
                    ' VSS, a replace that is not new and involves no directory, and a file that is
                    ' not read-only. For example, ReplaceFile combined with NewFile masks to a
                    ' value other than ReplaceFile alone, so that request goes to the ElseIf
                    ' branch.
                    If (m_FileRequest2.CurFileSize > 300000) AndAlso _
                            ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVSS) = 0) AndAlso _
                            ((m_FileRequest2.Flags And _
                                (MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.NewFile Or _
                                 MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.ReplaceFile Or _
                                     MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.SourceIsDir Or _
                                     MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.DestinationIsDir)) = _
                                           MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.ReplaceFile) AndAlso _
                                           ((m_FileRequest2.CurIOAttributes And _
                                               System.IO.FileAttributes.ReadOnly) = 0) Then

                        Dim RetryLock As Boolean
                        RetryLock = False

                        ' Retries the exclusive lock every 3 seconds only for
                        ' ERROR_NETNAME_DELETED before the deadline; any other error leaves with
                        ' m_LastError set.
                        Do
                            RetryLock = False
                            'Open and verify the file being replaced or deleted.  Lock it if necessary. 
                            m_DestLock = CreateFile(m_DestinationPathInfo.InternalPath, AccessFlags.GENERIC_WRITE _
                                                    , ShareFlags.FILE_SHARE_NONE, IntPtr.Zero, CreationFlags.OPEN_EXISTING, 0, IntPtr.Zero)
                            If m_DestLock.IsInvalid Then
                                m_LastError = Marshal.GetLastWin32Error
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CreateFile to lock destination file failed. Error={0} {1}", m_LastError, DorleTra.MELRADEXCommon.DecodeAPIError(m_LastError)), True, True)
                                End If

                                If m_LastError = APIErrors.ERROR_NETNAME_DELETED AndAlso HighResTimer() < MaxCreateFileWait Then
                                    Thread.Sleep(3000)
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED", True)
                                    End If
                                    RetryLock = True
                                Else
                                    GoTo ErrExit
                                End If
                            End If
                        Loop While RetryLock

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Destination file successfully locked.", True)

                        ' Encrypted files skip verification unless deltas are on; in that case the
                        ' lock stays held into the main open and is checked there.
                        If ((Me.m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.IsEncrypted) = 0) OrElse m_DeltaSupport Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verifying that locked destination file to replace is unchanged.", True)
                            'Verify the destination file exists and is unchanged
                            If Not m_IsArchiveSource OrElse cMELRADEX.IsMFT Then
                                ' A failed check is reported as ERROR_FILE_NOT_FOUND with
                                ' AttributeChanged set, and the lock is closed before leaving.
                                If Not VerifyFile(m_DestLock, m_DestinationPathInfo.InternalPath, 4, 500000, _
                                                System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System _
                                                , 0, 0) Then
                                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.AttributeChanged
                                    m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
                                    m_DestLock.Close()
                                    m_DestLock = Nothing
                                    GoTo ErrExit
                                End If
                            End If
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verified that locked destination file to replace is unchanged.", True)
                            ' The lock is released after a successful check, so the post-open
                            ' verification does not see a held lock on this path.
                            m_DestLock.Close()
                            m_DestLock = Nothing

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Destination file lock released.", True)
                        End If
                    ElseIf ((m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.ReplaceFile) <> 0) _
                                AndAlso (m_FileRequest2.CurFileSize > 10000000) AndAlso _
                                ((m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.SourceIsDir) = 0) _
                                Then
                        'Verify the file being replaced is unchanged from other copy end.
                        If Not m_IsArchiveSource OrElse cMELRADEX.IsMFT Then
                            ' For replaces over 10000000 bytes that missed the lock branch and
                            ' whose source is not a directory, the file is verified by path
                            ' without holding a lock.
                            If Not VerifyFile(Nothing, m_DestinationPathInfo.InternalPath, 4, 500000, _
                                                    System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System _
                                                    , 0, 0) Then
                                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.AttributeChanged
                                m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
                                GoTo ErrExit
                            End If
                        End If
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verified that destination file to replace is unchanged.", True)
                    End If

                    ' A new file that may overwrite has its existing destination deleted first.
                    If ((m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.NewFile) <> 0) AndAlso _
                            ((m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.OverwriteFile) <> 0) Then

                        Dim IsNewFile As Boolean
                        IsNewFile = False
                        ' On success, OverwriteFile is cleared, so a later jump back to Retry or
                        ' VerifyFolder does not delete again.
                        If DeleteFile(m_DestinationPathInfo, CopyStats, IsNewFile) Then
                            m_FileRequest2.Flags = m_FileRequest2.Flags And (Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.OverwriteFile)
                        Else
                            ' With MaybeTransientFileErr set, access-denied and sharing-violation
                            ' failures are tolerated: the error is cleared and the open goes on
                            ' without deleting.
                            If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MaybeTransientFileErr) _
                                    Then 'Check whether there is a transient file error here
                                If m_LastError = APIErrors.ERROR_ACCESS_DENIED _
                                        OrElse m_LastError = APIErrors.ERROR_SHARING_VIOLATION Then
                                    m_LastError = 0
                                    GoTo OverwriteComplete
                                End If
                            End If
                            ' Any other delete failure is reported as a sharing violation that
                            ' carries the Win32 error.
                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SharingViolation
                            FileRequest.ErrorCode = m_LastError
                            GoTo ErrExit
                        End If
                    End If
                End If


' Continues here after the overwrite step, including the case where a transient delete error was
' forgiven.
OverwriteComplete:
                'If try to recreate reparse points 
                If ((m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.FailIfExists) <> _
                        0) AndAlso ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupSecurity) = 0) Then

                    ' GetFileAttributes returns -1 when the path does not exist, so any other
                    ' value means the destination is already there.
                    If WinAPIs.GetFileAttributes(m_DestinationPathInfo.InternalPath) <> -1 Then 'File already exists
                        'Also returned if target restore location is a file already 
                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SharingViolation
                        ' A FailIfExists request without BackupSecurity fails with
                        ' ERROR_ALREADY_EXISTS when the file is present.
                        m_LastError = APIErrors.ERROR_ALREADY_EXISTS
                        FileRequest.ErrorCode = CInt(m_LastError)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Destination file exists when it should not. ", True)
                        GoTo ErrExit
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verified that Destination file does not yet exist.  ", True)
                End If

            End If

            'Only set these when we know for sure that backup open is to proceed
            m_UseBackupRead = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupRead) <> 0
            ' The backup modes are fixed only after the destination checks have passed.
            m_UseBackupWrite = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupWrite) <> 0
            ' Sparse and EFS handling is honoured only when MELRADEX_IsWinXP is true.
            m_SparseFile = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SparseFile) = MELRADEXFileRequest.MELRADEX_File_Request_Flags.SparseFile AndAlso cMELRADEX.MELRADEX_IsWinXP())

            ' EFS handling, like sparse handling, also depends on MELRADEX_IsWinXP.
            m_IsEFSFileFormat = (((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.EFS) = MELRADEXFileRequest.MELRADEX_File_Request_Flags.EFS) AndAlso cMELRADEX.MELRADEX_IsWinXP())
            ' Backup write is turned off for opens without write access.
            If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) = 0 Then
                m_UseBackupWrite = False
            End If

            'Must set these flags properly for backupreads
            If (m_OpenDesiredAccess And AccessFlags.GENERIC_READ) = 0 Then
                ' Backup read is turned off for opens without read access.
                m_UseBackupRead = False
                If TransientFileErrorCount <> 0 Then
                    m_OpenCreationDisposition = CreationFlags.CREATE_NEW
                End If
            End If

            ' The EFS format rules out both backup modes.
            If m_IsEFSFileFormat Then
                m_UseBackupWrite = False
                m_UseBackupRead = False
            End If

            m_UseOverlapped = Not (m_UseBackupWrite Or m_UseBackupRead) AndAlso Not m_IsEFSFileFormat
            m_UseOverlapped = False
            ' Removes any overlapped flag the caller supplied before deciding whether to add it
            ' back.
            m_OpenFlagsAndAttributes = (m_OpenFlagsAndAttributes And Not FILE_FLAG_OVERLAPPED)

            If m_UseOverlapped Then
                m_OpenFlagsAndAttributes = (m_OpenFlagsAndAttributes Or FILE_FLAG_OVERLAPPED)
            End If

            ' EFS files bypass CreateFile: SPIEFSStream opens the path itself, its error becomes
            ' m_LastError, and control jumps to ErrExit with CRC off.
            If m_IsEFSFileFormat Then
                Dim NewStream As New SPIEFSStream
                m_LastError = NewStream.OpenFile(m_FilePathInfo, m_OpenDesiredAccess)
                m_FileStream = NewStream
                cMELRADEX.cMELRADEXLog.InsertMsg("Stream Type=" & m_FileStream.GetType.ToString)
                CalculateCRC = False

                GoTo ErrExit
            End If

            ' The FTP class opens the remote file, and the loop below jumps to ErrExit after
            ' setting up the hash, so no local handle is created for FTP.
            If m_IsFtp Then
                m_FtpClass.OpenFile(m_FilePathInfo, m_OpenDesiredAccess, m_DestinationPathInfo _
                                      , FileRequest.RecoveredFileSize, FileRequest.LastWriteTime)
            End If

            ' Main open loop. Continue Do retries after a lost network name, a clashing temp name,
            ' a widened share mode or a dropped backup read; GoTo ErrExit ends the loop.
            Do
                'Clear thread error long to insure that 
                'the only error captured by this function is due 
                'to actions within this call.
                m_LastError = 0
                SetLastError(0)

                'Prepare to calculate CRcace 
                If m_DeltaSupport OrElse ((FileRequest.Flags And (MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupAndRestore Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.SecurityInfoOnly)) <> 0) Then
                    InitializeNewHash(HashProvider)
                    CalculateCRC = True
                    AddOpenAccess = AddOpenAccess Or AccessFlags.GENERIC_READ
                Else
                    CalculateCRC = False
                    ' Without CRC the hash object is released, and Finally clears ReturnedCRC.
                    m_clsHash = Nothing
                End If

                'Setup flags for reading data 
                If m_IsFtp Then
                    GoTo ErrExit
                End If

                ' Backup semantics are added for BackupRead and BackupWrite opens.
                If m_UseBackupRead OrElse m_UseBackupWrite Then
                    'Use WIN API
                    m_OpenFlagsAndAttributes = (m_OpenFlagsAndAttributes Or FILE_FLAG_BACKUP_SEMANTICS)

                    ' A backup write with any security mode gets owner, DACL, SACL and
                    ' read-control rights; ACCESS_SYSTEM_SECURITY normally needs the security
                    ' privilege.
                    If m_RestoreSecurity OrElse m_BackupSecurity OrElse m_CopySecurity Then
                        If m_UseBackupWrite Then
                            m_OpenDesiredAccess = (m_OpenDesiredAccess Or _
                                                   AccessFlags.WRITE_OWNER Or _
                                                   AccessFlags.WRITE_DAC Or _
                                                   AccessFlags.ACCESS_SYSTEM_SECURITY Or _
                                                   AccessFlags.READ_CONTROL)
                        End If
                    End If

                    'Set flags for backupread across local remote networks 
                    If m_BackupSecurity OrElse m_CopySecurity Then
                        ' A backup read adds read-control and SACL rights only for BackupSecurity
                        ' or CopySecurity, not for RestoreSecurity.
                        If m_UseBackupRead Then
                            m_OpenDesiredAccess = (m_OpenDesiredAccess Or _
                                     AccessFlags.READ_CONTROL Or _
                                     AccessFlags.ACCESS_SYSTEM_SECURITY)
                        End If
                    End If
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                  cMELRADEX.cMELRADEXLog.InsertMsg( _
                   String.Format("CreateFile Access={0}, AddOpenAccess={1}, ShareMode={2}, " & _
                                          " DeltaSupport={3}, Disp={4}, Flags=0x{5:x}{6}" & _
                                          "Path={7}", _
                                          m_OpenDesiredAccess, AddOpenAccess, _
                                          m_OpenShareMode, m_DeltaSupport, m_OpenCreationDisposition, _
                                          m_OpenFlagsAndAttributes, System.Environment.NewLine, _
                                          m_FilePathInfo.InternalPath) _
                                          , True, True)

                ' The caller's template handle is passed through; the access is the requested
                ' rights plus AddOpenAccess.
                m_FileHandle = CreateFile(m_FilePathInfo.InternalPath, (m_OpenDesiredAccess Or AddOpenAccess), m_OpenShareMode, IntPtr.Zero, _
                                    m_OpenCreationDisposition, m_OpenFlagsAndAttributes, FileRequest.FileHTemplate)

                If m_FileHandle.IsInvalid Then
                    m_LastError = Marshal.GetLastWin32Error()

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CreateFile error={0} {1}", m_LastError, DorleTra.MELRADEXCommon.DecodeAPIError(m_LastError)), True, True)

                    ' A lost network name is retried every 3 seconds until the shared deadline
                    ' from entry passes.
                    If m_LastError = APIErrors.ERROR_NETNAME_DELETED AndAlso HighResTimer() < MaxCreateFileWait Then
                        Thread.Sleep(3000)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED", True)
                        End If
                        Continue Do
                    End If


                    ' A write open that fails with path not found waits 5 seconds and returns to
                    ' VerifyFolder up to 3 times; the fourth failure is reported, because the
                    ' counter is not reset by Retry.
                    If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) <> 0 Then 'First open delta file if archive copy
                        If m_LastError = APIErrors.ERROR_PATH_NOT_FOUND AndAlso _
                            BackupSecurityCnt < 3 Then 'First open delta file if archive copy
                            'Wait and retry create file 
                            Thread.Sleep(5000)
                            BackupSecurityCnt = BackupSecurityCnt + 1
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Retrying Open File after path not found.", True)
                            End If
                            GoTo VerifyFolder
                        End If
                    End If

                    ' When the temp file to create already exists, a fresh random temp name is
                    ' tried.
                    If TransientFileErrorCount <> 0 AndAlso m_LastError = APIErrors.ERROR_FILE_EXISTS Then
                        'Could create temp file name  
                        TempPath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory & CreateTempFileName()
                        m_FilePathInfo.FullPath = TempPath
                        m_FilePathInfo_PreVSS = m_FilePathInfo
                        Continue Do
                    End If

                    ' On a sharing or lock violation with a share mode lacking FILE_SHARE_WRITE
                    ' and CanRetryShareFlags set, read and write sharing are added and the open
                    ' retried, or it restarts at Retry with VSS when NeedsVSSLocks allows it. A
                    ' second violation ends the loop, because write sharing is then already
                    ' present.
                    If Not m_FileRequest2 Is Nothing Then
                        If m_LastError = APIErrors.ERROR_SHARING_VIOLATION _
                                OrElse m_LastError = APIErrors.ERROR_LOCK_VIOLATION Then
                            If ((m_OpenShareMode And ShareFlags.FILE_SHARE_WRITE) = 0) _
                                    AndAlso (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.CanRetryShareFlags) <> 0 Then
                                If ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVSS) = 0) Then
                                    m_OpenShareMode = m_OpenShareMode Or (ShareFlags.FILE_SHARE_WRITE Or ShareFlags.FILE_SHARE_READ)
                                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.RetryShareFlags
                                    If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.NeedsVSSLocks) Then

                                        If TryVSS Then
                                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.EnableVSS

                                            m_UseVSS = True
                                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Retrying with Advanced Open File", True)
                                            GoTo Retry
                                        End If

                                    End If
                                    ' The share-mode retry also asks for non-buffered I/O and
                                    ' marks RetryShareFlags on the request.
                                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseNonBufferedIO
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Retrying Open File", True)
                                    Continue Do

                                End If
                            End If
                        End If
                    End If

                    GoTo ErrExit
                End If


                'Get new file info if file was overwritten
                If ((m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) AndAlso (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CreateFileNoOverwrite)) Then

                    m_LastError = Marshal.GetLastWin32Error()
                    If m_LastError = APIErrors.ERROR_ALREADY_EXISTS Then

                        Dim FileInfo As BY_HANDLE_FILE_INFORMATION
                        If GetFileInformationByHandle(m_FileHandle, FileInfo) Then
                            'Restore ErrorNo to OK - we now know we have a file that we can copy to.
                            FileRequest.RecoveredFileSize = MELRADEX_IntegersToLong(FileInfo.nFileSizeHigh, FileInfo.nFileSizeLow)
                            FileRequest.LastWriteTime = MELRADEX_IntegersToLong(FileInfo.ftLastWriteTime.dwHighDateTime, FileInfo.ftLastWriteTime.dwLowDateTime)
                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.ReturnedFileInfo
                        End If
                    End If
                End If

                'Clear error got after create file operation with failover open from create no overwrite.
                m_LastError = 0

                ' Post-open verification covers read opens and write opens that still hold the
                ' destination lock, unless the source is a directory.
                If Not m_FileRequest2 Is Nothing Then
                    If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) = 0 _
                            OrElse ((Not m_DestLock Is Nothing AndAlso Not m_DestLock.IsInvalid AndAlso _
                                     Not ((m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.SourceIsDir) <> 0))) Then

                        'Disable change verification into the VSS can be applied.
                        'Verify the file after the open is complete.
                        If Not m_UseVSS Then

                            ' The lock handle is checked in preference to the new handle when a
                            ' lock is still held.
                            Dim FileHandleToCheck As SafeFileHandle

                            FileHandleToCheck = m_FileHandle
                            If Not m_DestLock Is Nothing AndAlso Not m_DestLock.IsInvalid Then
                                FileHandleToCheck = m_DestLock
                            End If

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Verifying that file is unchanged.", True)
                            End If

                            ' The same archive and IsMFT rule applies here as in the pre-open
                            ' checks.
                            If Not m_IsArchiveSource OrElse cMELRADEX.IsMFT Then
                                If Not VerifyFile(FileHandleToCheck, m_FilePathInfo.InternalPath, 4, 500000, _
                                                        System.IO.FileAttributes.ReadOnly Or System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System _
                                                        , 0, 0) Then
                                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.AttributeChanged
                                    ' CloseFile may change m_LastError, so the verification error
                                    ' is saved and restored around it; the second argument is True
                                    ' for write-only opens.
                                    Dim storedLastError As APIErrors
                                    storedLastError = m_LastError
                                    CloseFile(CopyStats, (m_OpenDesiredAccess And AccessFlags.GENERIC_READ) = 0)
                                    m_LastError = storedLastError

                                    'Failure may be due to corruption copy to large for RAM or sector marked bad
                                    GoTo ErrExit
                                End If
                            End If

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Verified that file is unchanged.", True)
                            End If

                        End If
                    End If
                End If

                'Set low priority for file IO
                If cMELRADEX.MELRADEX_IsVista() AndAlso (ThreadPriority <= System.Threading.ThreadPriority.Normal) Then
                    Dim PriorityInfo As New FILE_IO_PRIORITY_HINT_INFO
                    PriorityInfo.PriorityHint = PRIORITY_HINT.IoPriorityHintVeryLow
                    If ThreadPriority = Threading.ThreadPriority.Normal Then
                        PriorityInfo.PriorityHint = PRIORITY_HINT.IoPriorityHintLow
                    End If

                    If Not SetFileInformationByHandle(m_FileHandle, FILE_INFO_BY_HANDLE_CLASS.FileIoPriorityHintInfo, _
                                                      PriorityInfo, Marshal.SizeOf(PriorityInfo)) Then
                        Dim currentLastError As APIErrors
                        currentLastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                          cMELRADEX.cMELRADEXLog.InsertMsg( _
                           String.Format("SetFileInformationByHandle Error={0} 0x{0:x} {1}", _
                                           currentLastError, DorleTra.MELRADEXCommon.DecodeAPIError(currentLastError)) _
                                                      , True, True)
                    End If
                End If


                'Set flags for sparse destination file
                Dim BytesRead As Integer
                BytesRead = 0
                ' A sparse destination is marked with FSCTL_SET_SPARSE only for backup writes, and
                ' a failure aborts the open.
                If m_SparseFile AndAlso m_UseBackupWrite AndAlso Not DeviceIoControl(m_FileHandle, EIOControlCode.FsctlSetSparse, _
                                                        IntPtr.Zero, 0, IntPtr.Zero, 0, BytesRead, IntPtr.Zero) Then
                    m_LastError = Marshal.GetLastWin32Error
                    GoTo ErrExit
                End If

                'Open stream different ways depending on request
                Dim StreamAccess As System.IO.FileAccess
                ' Stream access mirrors only the requested generic read and write bits, ignoring
                ' AddOpenAccess.
                StreamAccess = 0
                If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) <> 0 Then
                    StreamAccess = StreamAccess Or System.IO.FileAccess.Write
                End If

                If (m_OpenDesiredAccess And AccessFlags.GENERIC_READ) <> 0 Then
                    StreamAccess = StreamAccess Or System.IO.FileAccess.Read
                End If

                'Open the file with right type of file stream.
                If m_UseBackupRead OrElse m_UseBackupWrite Then

                    ' Backup-mode opens wrap the handle in MELRADEXBackupStream, with buffering,
                    ' security modes, EFS and the restore flag taken from the request.
                    Dim NewStream As New MELRADEXBackupStream(m_FileHandle, _
                                                         ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseNonBufferedIO) <> 0), _
                                                         m_CopySecurity, m_BackupSecurity, m_RestoreSecurity, False, _
                                                         ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.EFS) <> 0), _
                                                         StreamAccess, TraceLogId, IsRestoreCopyAction)

                    'Set flag to indicate backupread was able to get streams
                    If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) = 0 Then
                        ' On the read side, the stream count is reported back to the request.
                        FileRequest.NumStreams = NewStream.NumberOfStreams

                        If NewStream.NumberOfStreams = 0 Then
                            'No streams processed.  Can try again as regular read or restore
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                cMELRADEX.cMELRADEXLog.InsertMsg("No streams to process were returned. ", True, True)

                            ' With no streams returned, backup read is dropped; a reparse point
                            ' without a not-supported error closes the handle and reopens without
                            ' backup read.
                            m_UseBackupRead = False
                            If NewStream.LastError <> APIErrors.ERROR_NOT_SUPPORTED AndAlso NewStream.ReparsePointFound Then
                                NewStream.Dispose()
                                m_FileHandle.Close()
                                m_FileHandle = Nothing
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("ReparsePointFound=True. Retrying without BackupRead. ")
                                End If
                                Continue Do

                            ElseIf NewStream.LastError <> 0 Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Retrying without BackupRead. ")
                                End If
                                ' Any other stream error sets UseNonBackupIO for the caller,
                                ' releases the stream and handle, and reopens.
                                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseNonBackupIO
                                NewStream.Dispose()
                                m_FileHandle.Close()
                                m_FileHandle = Nothing
                                Continue Do
                            End If
                        End If

                        FileRequest.HasNonDataStreams = NewStream.HasNonDataStreams

                        If Not FileRequest.FileRequest2 Is Nothing Then
                            ' The backup stream's length replaces the total size when an extended
                            ' request is present.
                            m_TotalFileSize = NewStream.Length
                        End If
                        ' A single data stream with nothing else drops backup read, so the plain
                        ' stream below is built on the same handle.
                        If NewStream.NumberOfStreams = 1 AndAlso Not NewStream.HasNonDataStreams Then
                            m_UseBackupRead = False
                            NewStream.Dispose()
                        Else
                            m_FileStream = NewStream
                            cMELRADEX.cMELRADEXLog.InsertMsg("Stream Type=" & m_FileStream.GetType.ToString)
                        End If
                    Else
                        ' The write side always keeps the backup stream.
                        m_FileStream = NewStream
                        cMELRADEX.cMELRADEXLog.InsertMsg("Stream Type=" & m_FileStream.GetType.ToString)
                    End If

                End If

                If Not m_UseBackupRead AndAlso Not m_UseBackupWrite AndAlso Not m_IsEFSFileFormat Then
                    ' Wraps the existing handle in the service's stream over kernel32 handles (the
                    ' access bits of FileAccess are its Read_Data/Write_Data). It refuses a handle
                    ' opened overlapped, which m_UseOverlapped never asks for.
                    m_FileStream = New MELRADEXFileIOStream(m_FileHandle, CType(StreamAccess, AccessFlags), (m_OpenFlagsAndAttributes And FILE_FLAG_OVERLAPPED) <> 0)
                    cMELRADEX.cMELRADEXLog.InsertMsg("Stream Type=" & m_FileStream.GetType.ToString)

                End If

                ' A completed open leaves the loop for ErrExit.
                GoTo ErrExit

            Loop

' Every path out of the loop ends here, and the Finally block then decides the result.
ErrExit:

        Catch Ex As Exception

            ' Exceptions are attached to the log and rethrown unless the instance is disposed; in
            ' that case they are swallowed and the Finally block reports m_LastError.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(Ex)
                Throw
            End If

        Finally

            ' Rewrites the backup and EFS flags to the modes actually used; for example, a
            ' BackupRead request that fell back to plain I/O returns without BackupRead.
            FileRequest.Flags = FileRequest.Flags And Not (MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupRead Or _
                             MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupWrite Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.EFS)

            If m_UseBackupRead Then
                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupRead
            End If

            If m_UseBackupWrite Then
                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupWrite
            End If

            If m_IsEFSFileFormat Then
                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.EFS
            End If

            ' ReturnedCRC is cleared when no hash was computed.
            If Not CalculateCRC Then
                FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.ReturnedCRC
            End If

            ' Returns the share mode actually used, which may have been widened by the retry,
            ' together with the total size.
            FileRequest.FileShareMode = m_OpenShareMode
            FileRequest.TotalFileSize = m_TotalFileSize

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("UseOverlapped={0}, UseBackupRead={1}, UseBackupWrite={2}, IsEFSFileFormat={3}", _
                                                m_UseOverlapped, m_UseBackupRead, m_UseBackupWrite, m_IsEFSFileFormat), True)
            End If
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_LastError={0}", m_LastError), True)

            'Log any error
            If m_LastError = 0 Then
                'Delta init
                If m_DeltaSupport Then
                    Try
                        ' The delta engine gets this item and the task's block size; on the write
                        ' side it opens the request's DeltaPath when that has a file name, and
                        ' DeltaPath otherwise.
                        m_MELRADEXDelta = New MELRADEXDelta(Me, TraceLogId, ParentTask.DataBlockSize)

                        If (m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) <> 0 Then

                            Dim DeltaFilePath As String
                            DeltaFilePath = Me.DeltaPath.InternalPath
                            If Not String.IsNullOrEmpty(FileRequest.DeltaPath.FileName) Then
                                DeltaFilePath = FileRequest.DeltaPath.InternalPath
                            End If

                            ' If the delta open fails, deltas are disabled for this open and the
                            ' file stays open.
                            If Not m_MELRADEXDelta.Open(DeltaFilePath, CopyStats, HashProvider) Then
                                FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.DeltaCopyOption
                                m_MELRADEXDelta.Dispose()
                                m_MELRADEXDelta = Nothing
                                m_DeltaSupport = False
                            End If
                        End If
                    Catch COMEx As System.Runtime.InteropServices.COMException
                        ' A COM failure is kept in m_LastException as a warning and also clears
                        ' m_RDCSupported, so later opens on this instance skip deltas; m_LastError
                        ' is unchanged and the open still succeeds.
                        m_LastException = New MELRADEXException(cMELRADEX, COMEx, _
                                                           0, _
                                                           MELRADEX_Msg(4936) _
                                                           & MELRADEX_Msg(4937) _
                                                           , EventSeverity.Warning, EventCategory.DeltaFile)
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.DeltaCopyOption
                        If Not m_MELRADEXDelta Is Nothing Then
                            m_MELRADEXDelta.Dispose()
                            m_MELRADEXDelta = Nothing
                        End If
                        m_RDCSupported = False
                        m_DeltaSupport = False
                    Catch Ex1 As System.Exception
                        ' Any other failure disables deltas only for this open.
                        m_LastException = New MELRADEXException(cMELRADEX, Ex1, _
                                                           0, _
                                                           MELRADEX_Msg(4938) _
                                                           & MELRADEX_Msg(4937) _
                                                           , EventSeverity.Warning, EventCategory.DeltaFile)
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.DeltaCopyOption
                        If Not m_MELRADEXDelta Is Nothing Then
                            m_MELRADEXDelta.Dispose()
                            m_MELRADEXDelta = Nothing
                        End If
                        m_DeltaSupport = False
                    End Try
                End If

                'Setup end of file 
                'Set EOF to size of file for non-blocking IO
                If Not m_FileRequest2 Is Nothing AndAlso Not m_IsFtp Then
                    ' Write opens of files over 500000 bytes, except backup writes, EFS, VSS and
                    ' FTP, are preallocated. For example, a NewFileSize of 2000000 extends the
                    ' file to that length and moves the pointer back to zero.
                    If ((m_OpenDesiredAccess And AccessFlags.GENERIC_WRITE) AndAlso (m_FileRequest2.NewFileSize > 500000)) AndAlso _
                            Not m_UseBackupWrite AndAlso Not m_IsEFSFileFormat AndAlso _
                            (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVSS) = 0 Then

                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Setting EOF for large file. Flags={0}", FileRequest.Flags), True)
                        If SetFilePointerEx(m_FileHandle, m_FileRequest2.NewFileSize, LNewPos, System.IO.SeekOrigin.Begin) Then
                            LEOF = SetEndOfFile(m_FileHandle)
                            If LEOF Then
                                LEOF = SetFilePointerEx(m_FileHandle, 0, LNewPos, System.IO.SeekOrigin.Begin)
                            End If
                        End If

                        ' If preallocation fails, the file is closed and the captured Win32 error
                        ' becomes the result, so the open fails.
                        If Not LEOF Then
                            Dim currentLastError As APIErrors
                            currentLastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                            CloseFile(CopyStats, True, Nothing)
                            m_LastError = currentLastError
                            'Might be file already exists.
                        End If
                    End If
                End If
            End If

            ' The error code and the return value both derive from m_LastError; zero means
            ' success.
            FileRequest.ErrorCode = CInt(m_LastError)
            OpenFile = (m_LastError = 0)
            cMELRADEX.MELRADEX_RoutinePop(Rtn)
            ' Restores the buffered-line limit saved on entry.
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = BackupSecurityMax
        End Try

    End Function


#End Region

End Class
