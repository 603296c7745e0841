' Picks the data block size for a file task and runs three special task kinds: forwarding a
' request to another machine's service, SQL database backup and SQL database restore. SetBlocksize
' narrows a block size in stages: path bandwidth limits, per-server recommendations, job peak
' bandwidth and Azure storage, with a clamp between them. ProcessForwardRequest rewrites
' m_TaskRequest for the remote service, sends it, and puts back the ids and parent names it
' changed. The SQL routines share one lazily created m_MELRADEXSql helper and publish progress
' through m_FileCopyStatus under m_LockFileCopyStatus. Their failures go through
' CreateTaskException or path events, and MarkAllBusyPathsAction then sets busy paths to
' FailedAndStop.
#Region " Imports "
Imports MELRADEXComConfigLib.MELRADEXComConfig
Imports MELRADEXComServiceSetLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MFTEnums
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared

Imports Microsoft.SqlServer.Management.Smo
Imports FenraLia.MELRADEXSql

#End Region

Partial Friend Class FileTask
    Implements IDisposable


    ''' <summary>
    ''' Prefix for the routine names pushed onto the cMELRADEX routine stack by each method here,
    ''' for example ModuleName &amp; ".ProcessSqlBackup".
    ''' </summary>
    Private ModuleName As String
    ''' <summary>
    ''' Block size that replaces the computed one when some path is Azure Blob Storage, no path is
    ''' served remotely, and the source file is more than twice this size.
    ''' </summary>
    Private Const m_AzureOptimumBlocksize As Long = 8388608 '8MB
    ''' <summary>
    ''' Floor for the computed block size; any smaller result is raised to 8192 bytes before the
    ''' peak bandwidth and Azure steps.
    ''' </summary>
    Private Const m_MinDataBlksize As Integer = 8192

    'Azure needs a larger blocksize for large files, otherwise there are too many blocks.

    Private m_MaxDataBlksize As Integer
    ''' <summary>
    ''' Progress snapshot for the running SQL backup or restore; in this file it is replaced or
    ''' edited only inside SyncLock m_LockFileCopyStatus.
    ''' </summary>
    Private m_FileCopyStatus As FileActionStatus
    ''' <summary>
    ''' Lock object held while m_FileCopyStatus is replaced or refilled, so readers that take the
    ''' same lock see a complete status.
    ''' </summary>
    Private m_LockFileCopyStatus As Object
    ''' <summary>
    ''' SQL helper created on the first backup or restore and reused for later ones; its progress
    ''' handler is reassigned on every use.
    ''' </summary>
    Private m_MELRADEXSql As FenraLia.MELRADEXSql
    ''' <summary>
    ''' ProcessForwardRequest saves this value and the server name below and restores both in its
    ''' Finally block, so forwarding leaves them unchanged.
    ''' </summary>
    Private m_ParentAccessName As String   'holds the original access name if we forward the request
    Private m_ParentServerName As String   'holds the original server name, which could be different than the computer name, if we forward the request
    ''' <summary>
    ''' The request being executed; ProcessForwardRequest changes its ids only for the duration of
    ''' the call, but its FileAction and Flags stay changed.
    ''' </summary>
    Private m_TaskRequest As FileTaskRequest

    ''' <summary>
    ''' Sets DataBlockSize in stages. A job-level size wins if set; otherwise it starts unbounded,
    ''' takes the smallest cap from remote destination limits and server recommendations, and falls
    ''' back to a default. It then clamps to the min and max, caps again by job peak bandwidth, and
    ''' finally substitutes a large size for big local Azure transfers.
    ''' </summary>
    Private Sub SetBlocksize(ByVal SourceFileSize As Long)
        Dim HasRemoteServiceAccess As Boolean = False  'true if any of the paths have remote server access
        ' Set when any path uses Azure Blob Storage; only read at the end, together with
        ' HasRemoteServiceAccess.
        Dim bAzure As Boolean = False

        ' A non-positive job maximum means there is no job-level size, so the size is derived from
        ' the action paths. Int32.MaxValue marks that no cap has been applied yet.
        If JobState.MaxDataBlocksize <= 0 Then
            DataBlockSize = Int32.MaxValue
            If m_TaskRequest.ActionPaths IsNot Nothing Then
                For Each ap In m_TaskRequest.ActionPaths
                    If ap IsNot Nothing Then
                        If ap.StorageType = ActionPath.StorageTypes.AzureBlobStorage Then bAzure = True
                        ' A single path served by another computer makes the whole task count as
                        ' remote, which later prevents the Azure override.
                        If ap.ComServerNameUpper <> MachineName.LocalMachine.ComputerNameUpper Then HasRemoteServiceAccess = True
                        If Len(ap.ServerName) = 0 Then ap.ServerName = ap.ComServerName         'set the server name if its missing

                        ' Only paths still awaiting a result shape the size; paths that already
                        ' have a result are skipped.
                        If ap.ActionResult = ActionPath.ActionResults.Unknown Then
                            ' Remote means the path's service is not the request's service, or the
                            ' path's server name differs from its service name. Local paths add no
                            ' cap here.
                            If ap.ComServerNameUpper <> m_TaskRequest.ComServerNameUpper OrElse
                        ap.ServerName.ToUpperInvariant <> ap.ComServerNameUpper Then
                                'its being accessed remotely
                                ' adjust the blocksize based on the destination bandwidth limit (if any) otherwise, we can end up with the service going offline because too much data is being sent during the minimum 60 second throttle interval

                                If ap.DestLimitBytesPerMS <> 0.0F AndAlso ap.IsSourcePath = False Then
                                    'this is the destination in a copy or move
                                    If ap.DestLimitBytesPerMS < 1250.0F Then
                                        ' Caps only lower the size, so the smallest limit among
                                        ' all remote destinations wins. Example: a limit of 2000
                                        ' bytes/ms falls in the second band and caps the size at
                                        ' 131072. A limit of 5000 or more adds no band cap.
                                        If DataBlockSize > 65536 Then DataBlockSize = 65536
                                    ElseIf ap.DestLimitBytesPerMS < (2500.0F) Then
                                        If DataBlockSize > 131072 Then DataBlockSize = 131072
                                    ElseIf ap.DestLimitBytesPerMS < (5000.0F) Then
                                        If DataBlockSize > 262144 Then DataBlockSize = 262144
                                    End If

                                    ' FTP destinations are also capped at 262144, but only when a
                                    ' bandwidth limit is set, because this test sits inside that
                                    ' branch.
                                    If ap.IsFTP Then If DataBlockSize > 262144 Then DataBlockSize = 262144
                                End If

                                'Get's the blocksize used when sending files to this server
                                Dim csi As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(ap.ComServerNameUpper)
                                ' A server missing from the service set adds no cap; otherwise its
                                ' recommended size replaces the current size when smaller.
                                If csi IsNot Nothing Then
                                    Dim i As Integer = csi.RecommendedBlockSize
                                    If i < DataBlockSize Then DataBlockSize = i
                                End If
                            End If
                        End If
                    End If
                Next

            End If
            ' A value still at Int32.MaxValue means no remote path imposed a cap, so a fixed
            ' default is used, the smaller one when cMELRADEX.IsSureSync7 is set.
            If DataBlockSize = Int32.MaxValue Then
                If cMELRADEX.IsSureSync7 Then
                    DataBlockSize = 65536
                Else
                    DataBlockSize = 524288      '512K blocksizes will be used by default.
                End If
            End If
        Else
            ' An explicit job maximum bypasses every per-path rule but still goes through the
            ' clamp and the peak bandwidth cap below.
            DataBlockSize = JobState.MaxDataBlocksize
        End If

        ' Clamp to the field limits. Example: a server recommendation of 4096 is raised to 8192; a
        ' job maximum above m_MaxDataBlksize is cut to it.
        If DataBlockSize > m_MaxDataBlksize Then
            DataBlockSize = m_MaxDataBlksize
        ElseIf DataBlockSize < m_MinDataBlksize Then
            DataBlockSize = m_MinDataBlksize
        End If

        ' Peak bandwidth caps come after the clamp and only lower the size. Each is at least
        ' 16384, so the 8192 floor still holds.
        If JobState.PeakBandwidth > 0 Then
            ' Comparing with Nothing tests for 0, so the banded caps apply only when the job gave
            ' no explicit size; with an explicit size the cap is 128 KB. Example: PeakBandwidth
            ' 1000 and no job size gives at most 32768, and above 2500 no band applies.
            If JobState.MaxDataBlocksize = Nothing Then
                'peak bandwidth was limited
                If JobState.PeakBandwidth <= 750 Then
                    If DataBlockSize > 16384 Then
                        DataBlockSize = 16384
                    End If
                ElseIf JobState.PeakBandwidth <= 1250 Then
                    If DataBlockSize > 32768 Then DataBlockSize = 32768
                ElseIf JobState.PeakBandwidth <= 2500 Then
                    If DataBlockSize > 65536 Then DataBlockSize = 65536
                End If
            Else
                If DataBlockSize > 128 * 1024 Then
                    DataBlockSize = 128 * 1024
                End If
            End If
        End If

        ' Runs last, so it overrides every earlier cap and the min/max clamp.
        If bAzure AndAlso Not HasRemoteServiceAccess Then
            'azure to azure; have it use a larger blocksize. (the small blocksize creates too many blocks with the largest file sizes)
            If m_AzureOptimumBlocksize < (SourceFileSize \ 2) Then
                DataBlockSize = m_AzureOptimumBlocksize
                ' Files above 200000000000 bytes use size \ 50000 instead, which keeps the block
                ' count near 50000. Example: 500000000000 bytes gives 10000000-byte blocks, while
                ' 300000000000 gives 6000000, below the 8 MB size.
                If SourceFileSize > 200000000000L Then
                    Dim d As Int64 = SourceFileSize \ 50000
                    ' Keeps the value below Int32.MaxValue so the narrowing CType to Int32 cannot
                    ' overflow.
                    If d > Int32.MaxValue - 100000 Then d = Int32.MaxValue - 100000
                    DataBlockSize = CType(d, Int32)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends m_TaskRequest to the service named by its ComServerName as the forwarded action, with
    ''' ReplaceExistingDestination added and a fresh RequestId. Connection and send failures are
    ''' recorded on the paths instead of being thrown. It returns False only when CancelAction is
    ''' set afterwards, and it rethrows unexpected exceptions after passing them to
    ''' MELRADEX_AssertErrAttach.
    ''' </summary>
    Private Function ProcessForwardRequest() As Boolean
        Dim iStackId As Integer
        ' These four values are put back in Finally, so the caller sees the same ids and parent
        ' names even if sending throws. FileAction and Flags are not restored.
        Dim OrigSourceId As Guid = m_TaskRequest.SourceId
        Dim OrigRequestId As Guid = m_TaskRequest.RequestId
        Dim origAccessName As String = m_ParentAccessName
        Dim origServerName As String = m_ParentServerName
        ProcessForwardRequest = False
        Try

            iStackId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessForwardRequest", cMELRADEX.LogLevelsEnum.ProcessFlow)

            m_TaskRequest.FileAction = m_TaskRequest.ForwardedFileAction
            m_TaskRequest.Flags = m_TaskRequest.Flags Or FileTaskRequest.RequestFlags.ReplaceExistingDestination
            ' The new id makes the remote request distinct from the local one; the saved id is
            ' restored before returning.
            m_TaskRequest.RequestId = Guid.NewGuid
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Forwarding request to {0} for FileAction={1}", m_TaskRequest.ComServerName, m_TaskRequest.FileAction.ToString), True, True)

            'send the task off to the other machine's service to process

            Dim csi As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindOrCreateServiceItem(m_TaskRequest.ComServerName, m_TaskRequest.ComServiceAccessName, ComConfigEntryFlags.FileIO)           'this is the service  set entry - will not create if that is disabled

            csi.AttemptDirectConnect = True

            Dim melradexEx As MELRADEXException = Nothing
            ' Connection errors come back through melradexEx rather than as an exception.
            csi.FileIOConnectToService(Guid.Empty, melradexEx, m_TaskRequest.JobId, m_TaskRequest.JobDisplayId, False)
            If melradexEx IsNot Nothing Then
                ' CreateTaskException adds the error to the task exception and ends by calling
                ' CancelActions; the loop then only labels path results.
                CreateTaskException(melradexEx)
                For Each ap In m_TaskRequest.ActionPaths
                    If ap IsNot Nothing Then
                        If ap.ActionResult = ActionPath.ActionResults.Unknown Then
                            ' Paths on the target server are Failed, and paths on other servers
                            ' are Blocked. Only paths still Unknown are changed.
                            If ap.ComServerName.Equals(m_TaskRequest.ComServerName, StringComparison.InvariantCultureIgnoreCase) Then
                                ap.ActionResult = ActionPath.ActionResults.Failed
                            Else
                                ap.ActionResult = ActionPath.ActionResults.Blocked
                            End If
                        End If
                    End If
                Next

            ElseIf Not FileIOService.cFileIOService.SendRequestToRemotes(m_TaskRequest, melradexEx, Guid.Empty, Nothing, True) Then

                For Each ap In m_TaskRequest.ActionPaths
                    If ap Is Nothing Then Continue For
                    With ap
                        If .ActionResult = ActionPath.ActionResults.Unknown Then
                            ' When the path's error came from sending to a remote and its text
                            ' starts with the local service's display name, a message built from
                            ' MELRADEX_Msg(5798) and the path's server is prefixed.
                            If .ResultEx IsNot Nothing AndAlso .ResultEx.EventCategory = EventCategory.SendRequestToRemote AndAlso .ResultEx.Message.StartsWith(FileIOService.cFileIOService.ServiceSet.LocalServiceItem.DisplayName(False)) Then
                                .ResultEx.AddMessagePrefix(String.Format(MELRADEX_Msg(5798), .ComServerName))
                            End If
                            If .ComServerName.Equals(m_TaskRequest.ComServerName, StringComparison.InvariantCultureIgnoreCase) Then
                                .ActionResult = ActionPath.ActionResults.Failed
                            Else
                                .ActionResult = ActionPath.ActionResults.Blocked
                            End If
                        End If
                    End With
                Next
            End If
            ' A cancel noticed here returns False even when the request itself was sent.
            If CancelAction Then Exit Function
            ProcessForwardRequest = True

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            m_TaskRequest.SourceId = OrigSourceId
            m_TaskRequest.RequestId = OrigRequestId
            m_ParentAccessName = origAccessName
            m_ParentServerName = origServerName
            cMELRADEX.MELRADEX_RoutinePop(iStackId)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the agent configuration through the file IO service; errors are attached and
    ''' rethrown to the caller.
    ''' </summary>
    Private Sub ProcessRefreshConfig()
        Dim iStackId As Integer
        Try
            iStackId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessRefreshConfig", cMELRADEX.LogLevelsEnum.ProcessFlow)
            FileIOService.cFileIOService.RefreshAgentConfig()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStackId)
        End Try
    End Sub

    ''' <summary>
    ''' Accumulates errors on m_TaskRequest.ex. The first error becomes the task exception; an error
    ''' of another type is wrapped in a MELRADEXException with Error severity and TaskException
    ''' category. Later errors only append their message on a new line. It then fills missing
    ''' severity, category and stack details, logs the result, and cancels the task's actions.
    ''' </summary>
    Private Sub CreateTaskException(ByVal ex As Exception)

        ' we need to add to the task exception instead of overwriting it
        If m_TaskRequest.ex Is Nothing Then
            If TypeOf ex Is MELRADEXException Then
                m_TaskRequest.ex = ex
            Else
                m_TaskRequest.ex = New MELRADEXException(cMELRADEX, ex, 0, "", EventSeverity.Emergency, cError.errCategories.errUnknownError, "")
                m_TaskRequest.ex.EventSeverity = EventSeverity.Error
                m_TaskRequest.ex.EventCategory = EventCategory.TaskException
            End If
        Else
            m_TaskRequest.ex.AddMessage(Environment.NewLine + MELRADEXException.MELRADEX_ExceptionMessage(ex))
        End If

        With m_TaskRequest.ex
            ' A first exception passed through as-is may carry Disabled severity or category;
            ' these are replaced with Emergency and the unknown-error category.
            If .EventSeverity = EventSeverity.Disabled Then .EventSeverity = EventSeverity.Emergency
            If .EventCategory = EventCategory.Disabled Then .EventCategory = cError.errCategories.errUnknownError
            ' A stack trace is added only when none exists: it is taken from the incoming
            ' exception if that has one, otherwise a trace of the current call is stored in
            ' Source.
            If .EventSeverity >= EventSeverity.Information AndAlso Len(.StackTrace) = 0 Then
                If Len(ex.StackTrace) > 0 Then
                    .SetStackTrace(ex.StackTrace)
                Else
                    m_TaskRequest.ex.Source = DorleTra.MELRADEXCommon.StackTrace(cMELRADEX.DebugMode, 2)
                End If
            End If
        End With
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(m_TaskRequest.ex.ToString, True, True)
        ' CancelActions runs on every call, including calls that only append to an existing task
        ' exception.
        CancelActions()
    End Sub

    ''' <summary>
    ''' Backs up the busy SQL database path to the busy non-database path with
    ''' m_MELRADEXSql.DoBackup, publishing progress in m_FileCopyStatus. A missing source or
    ''' destination, a failed backup, or any exception ends with busy paths marked FailedAndStop.
    ''' Success marks both paths FileCopied.
    ''' </summary>
    Private Sub ProcessSqlBackup()
        Dim iStackId As Integer
        Dim apSource As ActionPath = Nothing        '1st Destination should be the MDF
        Dim apDest As ActionPath = Nothing
        Try
            iStackId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessSqlBackup", cMELRADEX.LogLevelsEnum.ProcessFlow)
            ' Only PathIsBusy paths take part. If several qualify, the last database path and the
            ' last other path are the ones used.
            For Each ap As ActionPath In (From ap1 In m_TaskRequest.ActionPaths Where ap1 IsNot Nothing)
                If ap.ActionResult = ActionPath.ActionResults.PathIsBusy Then
                    If ap.IsSQLDb Then
                        apSource = ap
                    Else
                        apDest = ap
                    End If
                End If
            Next
            ' Nothing is attempted without a source. Here the task exception is overwritten rather
            ' than appended, because CreateTaskException is not used.
            If apSource Is Nothing Then
                m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, "Cannot perform the backup.  The required source SQL database path not supplied. ", EventSeverity.Emergency, cError.errCategories.errUnknownError, "")
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(m_TaskRequest.ex.ToString, True, True)
                MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
            Else
                If apDest Is Nothing Then
                    m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5799) & MELRADEX_Msg(5800), EventSeverity.Emergency, cError.errCategories.errUnknownError, "")
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(m_TaskRequest.ex.ToString, True, True)
                    MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
                Else
                    ' Reuses the helper from an earlier backup or restore in this task; the
                    ' progress handler is wired before any work starts.
                    If m_MELRADEXSql Is Nothing Then
                        m_MELRADEXSql = New FenraLia.MELRADEXSql(cMELRADEX, Nothing)
                    End If
                    m_MELRADEXSql.PercentCompleteEventHandler = AddressOf SQLProgressEventHandler

                    ' The status is rebuilt under the lock with the source and destination roots,
                    ' each written as [server]root.
                    SyncLock m_LockFileCopyStatus
                        m_FileCopyStatus = New FileActionStatus
                        With m_FileCopyStatus
                            .BytesCopied = 0 'm_FileCopySize
                            .BytesTransmitted = 0 'm_FileCopySize
                            .FileAction = FileTaskRequest.ActionRequests.SQLBackup             'FILECOPY source to destinations
                            .StartTime = Date.UtcNow
                            .SubFolder = m_TaskRequest.Subfolder
                            .LastActionActivityCheck = #1/1/1900#
                            .Flags = FileActionStatus.FileActionFlags.FileSizeInitialized
                            .FileName = FullPath(apSource)               'Source File
                            Dim paths As New List(Of String)
                            paths.Add(String.Format("[{0}]{1}", apDest.ComServerName, apDest.RootPath))
                            .DestRoots = paths.ToArray
                            .SourceRoot = String.Format("[{0}]{1}", apSource.ComServerName, apSource.RootPath)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Backup FileCopyStatus: {0}", .ToString), True, True)
                        End With
                    End SyncLock
                    ' DoBackup gets the source FileName and RootPath, the destination's full path
                    ' from the request, and the user id and password passed through ProcessValue.
                    ' SQLActivityCheckHandler is supplied as the activity callback.
                    If Not m_MELRADEXSql.DoBackup(apSource.FileName, apSource.RootPath, CType(apSource.SQLAuthType, SQL_DBAuthenticationCodes), CType(apSource.SQLBackupFileType, SQL_BackupTypes), m_TaskRequest.FullPath(apDest.IdxPath, True), New FenraLia.MELRADEXSql.ActivityCheckDelegate(AddressOf SQLActivityCheckHandler), FileIOService.cFileIOService.ProcessValue(apSource.PathUserId), FileIOService.cFileIOService.ProcessValue(apSource.PathPassword)) Then
                        ' A False result records the error on the source path instead of on the
                        ' task exception.
                        apSource.ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5803), EventSeverity.Emergency, cError.errCategories.errUnknownError, "")
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(apSource.ResultEx.ToString, True, True)
                        MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
                    Else
                        ' On success an informational event goes on the source, and both paths are
                        ' set to FileCopied, looked up by their IdxPath positions.
                        CreatePathEvent(m_TaskRequest.ActionPaths(apSource.IdxPath), EventSeverity.Information, cError.errCategories.errInformational, MELRADEX_Msg(5804), Nothing, Integer.MinValue)
                        m_TaskRequest.ActionPaths(apSource.IdxPath).ActionResult = ActionPath.ActionResults.FileCopied
                        m_TaskRequest.ActionPaths(apDest.IdxPath).ActionResult = ActionPath.ActionResults.FileCopied
                    End If
                End If
            End If


        Catch ex As Exception
            ' Unexpected errors are added to the task exception instead of being thrown, and busy
            ' paths are failed.
            CreateTaskException(ex)
            MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStackId)
        End Try
    End Sub

    ''' <summary>
    ''' Path 0 must be the SQL database. With only that path, the routine recovers the existing
    ''' database when RestoreNeedsVerificationDbExists is set. With more paths, each later path is a
    ''' backup file restored in index order, optionally verified first. The first failure marks busy
    ''' paths FailedAndStop and stops, and exceptions become task exceptions.
    ''' </summary>
    Private Sub ProcessSqlRestore()
        Dim iStackId As Integer
        Dim apSource As ActionPath = Nothing        '1st Destination should be the MDF
        Dim melradexException2 As MELRADEXException = Nothing
        Try
            iStackId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessSqlRestore", cMELRADEX.LogLevelsEnum.ProcessFlow)

            If m_MELRADEXSql Is Nothing Then
                m_MELRADEXSql = New FenraLia.MELRADEXSql(cMELRADEX, Nothing)
            End If
            m_MELRADEXSql.PercentCompleteEventHandler = AddressOf SQLProgressEventHandler

            ' The status is reset before path 0 is checked, so it exists even when validation then
            ' fails.
            SyncLock m_LockFileCopyStatus
                m_FileCopyStatus = New FileActionStatus
                With m_FileCopyStatus
                    .BytesCopied = 0 'm_FileCopySize
                    .BytesTransmitted = 0 'm_FileCopySize
                    .FileAction = FileTaskRequest.ActionRequests.SQLRestore
                    .StartTime = Date.UtcNow
                    .SubFolder = m_TaskRequest.Subfolder
                End With
            End SyncLock

            ' An empty path collection, or a null first entry, throws here or on the next line and
            ' is handled by the Catch below.
            apSource = m_TaskRequest.ActionPaths(0)
            If Not apSource.IsSQLDb Then
                Dim melradexException1 As New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5806), EventSeverity.Emergency, cError.errCategories.errUnknownError, "")
                CreateTaskException(melradexException1)
                MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
                Exit Sub
            End If
            ' A single path means there are no backup files, so recovering the database in place
            ' is the only accepted action; otherwise the task fails.
            If m_TaskRequest.ActionPaths.Count = 1 Then
                If apSource.Flags And ActionPath.ActionPathFlags.RestoreNeedsVerificationDbExists Then
                    SyncLock m_LockFileCopyStatus
                        With m_FileCopyStatus
                            .BytesCopied = 0
                            .BytesTransmitted = 0
                            ' The status lists the database as the only destination and clears
                            ' SourceRoot, since no backup file is read.
                            .Flags = FileActionStatus.FileActionFlags.DestinationPathIsSQLDBOnly
                            .FileName = FullPath(apSource)
                            .DestRoots = Nothing
                            Dim Paths As New List(Of String)
                            Paths.Add(String.Format("[{0}]{1}", apSource.ComServerName, apSource.RootPath))
                            .DestRoots = Paths.ToArray
                            .SourceRoot = Nothing
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Restore FileCopyStatus: {0}", .ToString), True, True)
                        End With
                    End SyncLock
                    melradexException2 = Nothing
                    ' Errors come back in melradexException2, which is cleared first so an earlier
                    ' value cannot be taken for a new failure.
                    m_MELRADEXSql.RecoverDatabase(apSource.FileName, apSource.RootPath, CType(apSource.SQLAuthType, SQL_DBAuthenticationCodes), melradexException2, FileIOService.cFileIOService.ProcessValue(apSource.PathUserId), FileIOService.cFileIOService.ProcessValue(apSource.PathPassword))
                    If melradexException2 Is Nothing Then
                        CreatePathEvent(apSource, EventSeverity.Information, cError.errCategories.errInformational, MELRADEX_Msg(5807), Nothing, Integer.MinValue)
                    Else
                        CreatePathEvent(apSource, EventSeverity.Error, cError.errCategories.errDatabase, "", melradexException2, Integer.MinValue)
                        apSource.ActionResult = ActionPath.ActionResults.FailedAndStop
                        MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
                    End If
                Else
                    Dim melradexException3 As New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5808), EventSeverity.Emergency, cError.errCategories.errUnknownError, "")
                    CreateTaskException(melradexException3)
                    MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
                End If
            Else
                ' Paths 1 onward are restored in order, and any failure exits the whole routine,
                ' so later files are not applied.
                For ii As Integer = 1 To m_TaskRequest.ActionPaths.Count - 1
                    Dim ap As ActionPath = m_TaskRequest.ActionPaths(ii)
                    ' The verification flag is read from the database path, so it applies the same
                    ' way to every backup file.
                    If apSource.Flags And ActionPath.ActionPathFlags.BackupNeedsVerification Then
                        SyncLock m_LockFileCopyStatus
                            With m_FileCopyStatus
                                .BytesCopied = 0 'm_FileCopySize
                                .BytesTransmitted = 0 'm_FileCopySize
                                .Flags = FileActionStatus.FileActionFlags.DestinationPathIsBackupOnly
                                .FileName = FullPath(apSource)
                                .DestRoots = Nothing
                                Dim paths1 As New List(Of String)
                                paths1.Add(String.Format("[{0}]{1}", apSource.ComServerName, apSource.RootPath))
                                .DestRoots = paths1.ToArray
                                .SourceRoot = Nothing
                                .SourceRoot = String.Format("[{0}]{1}", ap.ComServerName, ap.RootPath)
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Restore FileCopyStatus: {0}", .ToString), True, True)
                            End With
                        End SyncLock

                        Dim id As String = ""
                        ' VerifyBackup fills id, which is then written into the failure message
                        ' together with the database and file names.
                        If Not m_MELRADEXSql.VerifyBackup(apSource.FileName, FullPath(ap), apSource.RootPath, CType(apSource.SQLAuthType, SQL_DBAuthenticationCodes), id, New FenraLia.MELRADEXSql.ActivityCheckDelegate(AddressOf SQLActivityCheckHandler), FileIOService.cFileIOService.ProcessValue(apSource.PathUserId), FileIOService.cFileIOService.ProcessValue(apSource.PathPassword)) Then
                            CreatePathEvent(ap, EventSeverity.Error, cError.errCategories.errDatabase, String.Format("Unable to verify Backup file {2}, for database={0} - {1}", apSource.FileName, id, FullPath(ap)), Nothing, Integer.MinValue)
                            ap.ActionResult = ActionPath.ActionResults.FailedAndStop
                            MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
                            Exit Sub
                        End If
                    End If

                    SyncLock m_LockFileCopyStatus
                        With m_FileCopyStatus
                            .BytesCopied = 0 'm_FileCopySize
                            .BytesTransmitted = 0 'm_FileCopySize
                            .Flags = FileActionStatus.FileActionFlags.DestinationPathIsBackupOnly And Not FileActionStatus.FileActionFlags.FileSizeInitialized
                            .FileName = FullPath(apSource)
                            .DestRoots = Nothing
                            Dim paths1 As New List(Of String)
                            paths1.Add(String.Format("[{0}]{1}", apSource.ComServerName, apSource.RootPath))
                            .DestRoots = paths1.ToArray
                            .SourceRoot = Nothing
                            .SourceRoot = String.Format("[{0}]{1}", ap.ComServerName, ap.RootPath)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Restore FileCopyStatus: {0}", .ToString), True, True)
                        End With
                    End SyncLock

                    ' CheckDbExists takes precedence and gives leave_rolledback;
                    ' OverwriteExistingSQLDB gives leave_norecovery; otherwise leave_recovered.
                    ' The same state is used for every file in the loop.
                    Dim dbr As SQL_RecoveryStates = SQL_RecoveryStates.leave_rolledback
                    If apSource.Flags And ActionPath.ActionPathFlags.CheckDbExists Then
                        dbr = SQL_RecoveryStates.leave_rolledback
                    ElseIf apSource.Flags And ActionPath.ActionPathFlags.OverwriteExistingSQLDB Then
                        dbr = SQL_RecoveryStates.leave_norecovery
                    Else
                        dbr = SQL_RecoveryStates.leave_recovered
                    End If

                    melradexException2 = Nothing
                    ' The backup path supplies the per-file arguments (backup type and full path).
                    ' Everything else, including credentials, overwrite, relocation and
                    ' current-location flags, comes from the database path.
                    m_MELRADEXSql.DoRestore(apSource.FileName, ap.SQLBackupFileType, FullPath(ap), apSource.RootPath, CType(apSource.SQLAuthType, SQL_DBAuthenticationCodes), melradexException2, New FenraLia.MELRADEXSql.ActivityCheckDelegate(AddressOf SQLActivityCheckHandler), dbr, FileIOService.cFileIOService.ProcessValue(apSource.PathUserId), FileIOService.cFileIOService.ProcessValue(apSource.PathPassword), (apSource.Flags And ActionPath.ActionPathFlags.OverwriteExistingSQLDB) = ActionPath.ActionPathFlags.OverwriteExistingSQLDB,
                            (apSource.Flags And ActionPath.ActionPathFlags.DoNotUseCurrentFileLocation) = ActionPath.ActionPathFlags.DoNotUseCurrentFileLocation, apSource.SQLRelocationFiles, (apSource.Flags And ActionPath.ActionPathFlags.OverwriteExistingSQLDB))
                    If melradexException2 IsNot Nothing Then
                        CreatePathEvent(apSource, EventSeverity.Error, cError.errCategories.errDatabase, "", melradexException2, Integer.MinValue)
                        apSource.ActionResult = ActionPath.ActionResults.FailedAndStop
                        MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
                        Exit Sub
                    Else
                        ' Success is reported per backup file, on that file's own path.
                        CreatePathEvent(ap, EventSeverity.Information, cError.errCategories.errInformational, MELRADEX_Msg(5809), Nothing, Integer.MinValue)
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any exception, including one from a missing or null path, is appended to the task
            ' exception, and busy paths are failed.
            CreateTaskException(ex)
            MarkAllBusyPathsAction(ActionPath.ActionResults.FailedAndStop)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(iStackId)
        End Try
    End Sub

End Class
