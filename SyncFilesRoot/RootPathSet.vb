' Holds and manages the root paths of one job relation. BuildPathList reads the relation's backup
' and ordinary roots from the sync database, drops roots that no rule uses, and builds a
' RootPathItem for each remaining root, stored both by RootPathId and by RootIndex. For each root
' it connects to the agent's file I/O service, resolves the owning server and volume, and
' re-verifies licensing when server details changed. ConnectRoots must run afterwards: it sets
' relation flags, creates the thin-backup helper and runs GetRootInfo, whose result sets
' m_Initialized. Destructor, which is also reached through Dispose and through a failed
' BuildPathList, empties both dictionaries so the set can be rebuilt, and it disposes the items
' only when that flag is set.
Imports System.IO
Imports System.Data.Entity
Imports WelreRix
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SPILicenseLib
Imports SyncSQLDBLib
Namespace SyncFilesRoot
''' <summary>
''' Owns the RootPathItems of one relation between BuildPathList and Destructor; m_RelItem,
''' CurJobItem and several JobSet flags are shared with the rest of the job.
''' </summary>
Friend Class RootPathSet
    Implements IDisposable
    ''' <summary>
    ''' Combined with the method name to form the trace names passed to SPIEnter in
    ''' CheckForVolumeChanges and Dispose.
    ''' </summary>
    Private Const ModuleName As String = "RootPathSet"
    ''' <summary>
    ''' Keyed by RootPathId and filled only by BuildPathList; Dictionary.Add throws on a repeated
    ''' id, which is why BuildPathList empties it first when it already has entries.
    ''' </summary>
    Public Property RootPathDictionary As New Dictionary(Of Guid, RootPathItem)
    ''' <summary>
    ''' Holds the same items as RootPathDictionary, keyed by each item's RootIndex; a repeated
    ''' RootIndex makes Add throw, and BuildPathList's catch then tears the whole set down.
    ''' </summary>
    Public Property RootPathsByRootIndex As New Dictionary(Of Integer, RootPathItem)
    ''' <summary>
    ''' Backup-root rows of the relation, keyed by RootPathId, but BuildPathList searches them by
    ''' RootNumber; a non-empty set makes ConnectRoots create clsThinBackups.
    ''' </summary>
    Friend Property m_BackupRoots As New Dictionary(Of Guid, RootPath)
    Private Const ArrayIncr As Integer = 20
    ''' <summary>
    ''' Result of GetRootInfo in ConnectRoots; Destructor disposes the RootPathItems only while it
    ''' is True and always resets it to False.
    ''' </summary>
    Private m_Initialized As Boolean
    ''' <summary>
    ''' Set by BuildPathList and cleared by Destructor; ConnectRoots and GetRootInfo read it, so
    ''' they depend on BuildPathList having run first.
    ''' </summary>
    Private m_RelItem As JobItem
    ''' <summary>
    ''' Created only by ConnectRoots when backup roots exist, and disposed and cleared by
    ''' Destructor.
    ''' </summary>
    Public Property clsThinBackups As ThinBackups
    ''' <summary>
    ''' Set only in the SureSyncDMB category: a root with a Source rule path goes here and any other
    ''' root goes to SQLProtectDestRoot, so with several roots the last one processed wins.
    ''' </summary>
    Public Property SQLProtectSourceRoot As RootPathItem = Nothing
    Public Property SQLProtectDestRoot As RootPathItem = Nothing
    ''' <summary>
    ''' Rebuilds the set for RelationItem. Any exception is reported through AssertDebugNotify and
    ''' followed by Destructor, without being rethrown, so a failure leaves the set empty rather
    ''' than partly built.
    ''' </summary>
    Public Sub BuildPathList(ByVal RelationItem As JobItem)
        Dim EnterId As Integer
        ' Becomes True when a root's stored ServerId is corrected, when UseServer or FirstUse
        ' report it, or when a license problem is found; together with UpdateDatabase it decides
        ' whether the license is verified again at the end.
        Dim bNewEngineCreated As Boolean = False
        Try
            EnterId = cSPI.SPIEnter("RootPathSet.BuildPathList")
            ' Tears down the previous build so both dictionaries start empty and the Add calls
            ' below cannot hit leftover keys.
            If (RootPathDictionary.Count > 0) Then
                Me.Destructor()
            End If
            ' Every query and both raw SQL updates use this context, which is disposed when the
            ' Using block ends.
            Using cSyncDBCtx = cSyncDBAccess.CreateDBContext()
                m_RelItem = RelationItem
                ' CurJobItem is shared job state; the rule scan below writes the SQL source
                ' database into it.
                CurJobItem = RelationItem
                SourceRootPathForFile = Nothing
                Dim LocalConfigNeeded As Boolean = True
                ' Backup roots of this relation that are not flagged Added. AsNoTracking means the
                ' context does not track edits to these rows, so the ServerId correction further
                ' down is written with an explicit UPDATE.
                m_BackupRoots = EntityHelper.ExecuteLinqQuery(Of Dictionary(Of Guid, RootPath))(Function() (From r In cSyncDBCtx.RootPaths.AsNoTracking
                                                                                                          Where (r.RelationId = m_RelItem.RelationId AndAlso r.IsBackupRoot AndAlso ((r.Flags And CInt(SyncSQLDBLib.RootPaths_Flags.Added)) = 0))
                                                                                                          Select r).ToDictionary(Function(x) x.RootPathId), "m_BackupRoots")
                ' The backup-root flag is raised on both the relation and the job set.
                If (m_BackupRoots.Count > 0) Then
                    RelationItem.HasBackupRoots = True
                    JobSet.HasBackupRoots = True
                End If
                ' Ordinary roots of the relation, with the same Added exclusion.
                Dim rootPaths = EntityHelper.ExecuteLinqQuery(Of List(Of RootPath))(Function() (From r In cSyncDBCtx.RootPaths.AsNoTracking
                                                                                              Where (r.RelationId = m_RelItem.RelationId AndAlso (Not r.IsBackupRoot) AndAlso ((r.Flags And CInt(SyncSQLDBLib.RootPaths_Flags.Added)) = 0))
                                                                                              Select r).ToList, "PathRows")
                Dim iUsedPaths As Integer = 0
                ' Walks backwards so RemoveAt(i) shifts only entries already checked: with three
                ' rows, removing index 2 leaves indexes 0 and 1 unchanged for the next passes.
                For i = rootPaths.Count - 1 To 0 Step -1
                    Dim r = rootPaths(i)
                    If (r.Flags And CInt(SyncSQLDBLib.RootPaths_Flags.Added)) = 0 Then
                        Dim rule_paths = EntityHelper.ExecuteLinqQuery(Of List(Of RelationRulePath))(Function() (From rp In cSyncDBCtx.RelationRulePaths.AsNoTracking
                                                                                                               Where (rp.RelationId = m_RelItem.RelationId AndAlso rp.RootPathId = r.RootPathId)
                                                                                                               Select rp).ToList, "RulePathRows")
                        If rule_paths Is Nothing Then
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("No rules reference RootPathId={0}", r.RootPathId), True, True)
                            End If
                            rootPaths.RemoveAt(i)
                            Continue For
                        End If
                        Dim bFound As Boolean = False
                        ' A root is kept if any of its rule paths has the Source, Both or
                        ' BothDeleting action, or carries the Selected flag; a SQL-database root
                        ' used as a source also records its database on CurJobItem.
                        For Each rp In rule_paths
                            If rp.Action = CByte(SureSyncEnums.MirroringTypes.Source) OrElse _
                                rp.Action = CByte(SureSyncEnums.MirroringTypes.Both) OrElse rp.Action = CByte(SureSyncEnums.MirroringTypes.BothDeleting) Then
                                bFound = True
                                If (r.Flags And CInt(SyncSQLDBLib.RootPaths_Flags.SQLDatabase)) <> 0 Then
                                    CurJobItem.SQLSouceDataBase = r.SQLDatabase
                                End If
                            ElseIf (rp.Flags And CInt(SyncSQLDBLib.RelationRulePaths_Flags.Selected)) <> 0 Then
                                bFound = True
                            End If
                        Next
                        ' Roots with no qualifying rule path are logged and dropped; iUsedPaths
                        ' counts the ones kept.
                        If Not bFound Then
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("No rules reference RootPathId={0}", r.RootPathId), True, True)
                            End If
                            rootPaths.RemoveAt(i)
                        Else
                            iUsedPaths += 1
                        End If
                    End If
                Next
                ' The relation must have at least one rule, whatever the root filtering found; the
                ' exception goes to the outer catch like any other failure.
                If Not EntityHelper.ExecuteLinqQuery(Of Boolean)(Function() (From r In cSyncDBCtx.RelationRules
                                                                             Where (r.RelationId = m_RelItem.RelationId)
                                                                             Select True).FirstOrDefault, "HasRules") Then
                    Throw New Exception(String.Format(SPI_Msg(5670), m_RelItem.Name))
                End If
                ' Every root was dropped, so nothing can be synchronised.
                If (rootPaths.Count = 0) Then
                    Throw New ApplicationException(SPI_Msg(5671))
                End If
                If SyncObjType <> 2 Then
                    ServerSet.ClearServerPrivileges()
                End If
                ' Gives each added root an ActionPathIdx in list order: three kept roots A, B, C
                ' get 0, 1 and 2.
                Dim LastRootIndex As Integer = 0
                For Each r In rootPaths
                    ' On cancellation the loop stops, but roots already added stay, and the steps
                    ' after the loop still run for them.
                    ' The older engine's same loop tests ssError: the literal 3 read on our numbering of
                    ' the statuses would be Starting, which every running job has.
                    If IsJobCanceling(SureSyncEnums.SyncStsTypes.Error) Then
                        Exit For
                    ElseIf ((r.Flags And CInt(SyncSQLDBLib.RootPaths_Flags.Added)) <> 0) Then
                        Continue For
                    End If
                    ' The item is registered in both dictionaries before it is configured; its
                    ' RootIndex comes from the RootPathItem built from the row.
                    Dim rp As New RootPathItem(r)
                    RootPathDictionary.Add(r.RootPathId, rp)
                    RootPathsByRootIndex.Add(rp.RootIndex, rp)
                    With RootPathDictionary(r.RootPathId)
                        .ActionPathIdx = LastRootIndex
                        LastRootIndex += 1
                        .RelItem = m_RelItem
                        ' Cleared here and set from ServerSet once the agent lookup below runs.
                        .AgentServer = Nothing
                    End With
                    With rp
                        ' Archive roots raise the flag on both the relation and the job set.
                        If .IsArchiveRoot Then
                            m_RelItem.HasArchiveRoots = True
                            JobSet.HasArchiveRoots = True
                        End If
                        .IsSQLProtectSource = False
                        ' Stays empty when the root has no backup root or its backup root is not
                        ' found; FinishRootPathInit receives it either way.
                        Dim BackupRootPath As String = ""
                        ' A BackupRootPathId of 0 means the root has no backup root.
                        If r.BackupRootPathId <> 0 Then
                            ' The model's BackupRootPathId is an Integer: the backup root's number
                            ' in the relation.
                            Dim br As RootPath = m_BackupRoots.Values.FirstOrDefault(Function(b) b.RootNumber = r.BackupRootPathId)
                            ' A missing backup root is only logged; the root itself is still
                            ' built, without a backup path or retention.
                            If br IsNot Nothing Then
                                BackupRootPath = br.Path
                                .BackupRetention = br.BackupRetention
                                .BackupPathReg1 = br.FtpRegister1
                                .BackupPathReg2 = br.FtpRegister2

                            ElseIf cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("Backup root path {0} not found for {1}", r.BackupRootPathId, r.Path), True, True)
                            End If
                        End If
                        ' Path credentials are used only when register 1 is longer than two
                        ' characters: "ab" gives empty user and password, and empty credentials
                        ' later stop ConnectToPath from being tried.
                        If Len(r.FtpRegister1) > 2 Then
                            .PathUserId = r.FtpRegister1
                            .PathPassword = r.FtpRegister2
                        Else
                            .PathUserId = ""
                            .PathPassword = ""
                        End If
                        .LastVolumeSerial = r.LastVolumeSerial
                        .LastVolumeName = r.LastVolumeName
                        ' Monitoring is forced on when the schedule has AutoSyncCluster or the
                        ' relation has a multi-way rule; the change is made only to the in-memory
                        ' row.
                        If Not r.EnableMonitoring Then
                            If ((CType(JobSet.SchedFlags, ScheduleClass.Schedule_Flags) And ScheduleClass.Schedule_Flags.AutoSyncCluster) <> 0) OrElse m_RelItem.HasMultiWayRule Then
                                r.EnableMonitoring = True
                            End If
                        End If
                        ' Archive roots and the SyncRosetta run mode never monitor;
                        ' OriginalMonitorDir keeps this starting value apart from MonitorDir.
                        If Not .IsArchiveRoot AndAlso SyncRunMode <> SureSyncEnums.SyncRunModes.SyncRosetta Then
                            .MonitorDir = r.EnableMonitoring
                        Else
                            .MonitorDir = False
                        End If
                        .OriginalMonitorDir = .MonitorDir
                        ' In this category, a root is a protection source only if a rule path with
                        ' the Source action exists for it.
                        If (cSPI.ProductCategory = SPIBase.ProductCategories.SureSyncDMB) Then
                            .IsSQLProtectSource = (EntityHelper.ExecuteLinqQuery(Of RelationRulePath)(Function() (From p In cSyncDBCtx.RelationRulePaths
                                                                                                                  Where (p.RelationId = m_RelItem.RelationId) AndAlso (p.RootPathId = .RootPathId) AndAlso (p.Action = CByte(SureSyncEnums.MirroringTypes.Source))
                                                                                                                  Select p).FirstOrDefault(), "RulePath") IsNot Nothing)
                            If .IsSQLProtectSource Then
                                SQLProtectSourceRoot = rp
                            Else
                                SQLProtectDestRoot = rp
                            End If
                        End If
                        Dim UniqueSyncId As String = ""
                        ' The agent server is found by the row's AgentId; its ComService is the
                        ' connection used for this root.
                        .AgentServer = ServerSet.Item(r.AgentId)
                        If Len(UniqueSyncId) = 0 Then
                            Dim AgentReg1 As String = .AgentServer.AgentReg1S
                            Dim AgentReg2 As String = .AgentServer.AgentReg2S
                        End If
                        Dim lAgentId As Integer = r.AgentId

                        ' Validated starts as True and is then set from the connection attempt
                        ' below.
                        .Validated = True
                        cProgress.StartInitTask(String.Format(SPI_Msg(4464), "[" & .AgentServer.ComService.DisplayName & "]" & r.Path), True, True)
                        .ComService = .AgentServer.ComService
                        Dim SPIEx As SPIException = Nothing
                        ' Only after a successful connection is AgentReg2 compared with
                        ' AgentReg2S: it is rewritten in memory and in the Servers table when the
                        ' stored value starts with "*7" and differs, or does not start with "*7"
                        ' while AgentReg2S does. Equal values never cause a write.
                        If .ComService.FileIOConnectToService(SPIEx) Then
                            .Validated = True
                            If Len(.AgentServer.AgentReg2) > 0 Then
                                Dim sReg2 As String = .AgentServer.AgentReg2S
                                If (.AgentServer.AgentReg2.StartsWith("*7") AndAlso .AgentServer.AgentReg2 <> sReg2) OrElse (Not .AgentServer.AgentReg2.StartsWith("*7") AndAlso sReg2.StartsWith("*7")) Then
                                    .AgentServer.AgentReg2 = sReg2
                                    cSyncDBAccess.ExecuteSqlCommand(cSyncDBCtx, "Update Servers Set AgentReg2=@P0 Where ServerId=@P1 ", sReg2, .AgentServer.ServerId)
                                End If
                            End If

                        Else
                            .Validated = False
                        End If
                        ' Connection errors with a severity above MisConfigured are logged as
                        ' events for this root; milder ones are not logged here.
                        If SPIEx IsNot Nothing AndAlso SPIEx.EventSeverity > SPIBase.EventSeverity.MisConfigured Then
                            cSPI.SPI_ErrClear()
                            cSyncCommon.LogEvent(SPIEx.EventSeverity, SPIEx.EventCategory, SPIException.SPI_ExceptionMessage(SPIEx), Nothing, r.Path, False, .ComService.DisplayName, False, Nothing, Nothing, m_RelItem.RelationId, False, True, Nothing, .RootPathId, Nothing, r.Path)
                        End If
                        ' IsValid starts from the connection result.
                        .IsValid = .Validated
                        .IsFtp = False
                        ' For a connected root, the agent gets its configuration and credentials.
                        ' Any failure there marks only this root invalid and the loop goes on.
                        ' Using the local service clears LocalConfigNeeded so the local step after
                        ' the loop is skipped.
                        If .IsValid Then
                            Try
                                SendConfigToAgent(.ComService, .AgentServer)
                                Dim cFileCred As New SPICredentials
                                If cSPI.ProductCategory = SPIBase.ProductCategories.CloudBackup AndAlso .ComService Is ServiceSet.LocalServiceItem Then
                                    cFileCred.Flags = cFileCred.Flags Or SPICredentials.CredentialsFlags.SentienceAdminChecked
                                End If
                                .ComService.FileIOSetCredentials(cFileCred)
                                If .ComService Is ServiceSet.LocalServiceItem Then
                                    LocalConfigNeeded = False
                                End If
                            Catch ex As Exception
                                SPI_AssertErrAttach(ex)
                                .IsValid = False
                            End Try
                        End If
                        ' Defaults to Windows and is replaced by the resolved server's NetType
                        ' when the service is connected.
                        .RootPathParts_NetType = CByte(SPIEnums.OSTypes.Windows)
                        .Server = .AgentServer
                        .FinishRootPathInit(m_RelItem, r.AltRootPath, BackupRootPath, .Server)
                        If .IsSQLProtectionPath Then
                            .GetSQLDatabase()
                        End If

                        ' UNC, FTP and DFS roots belong to the server named in the parsed path;
                        ' all other roots belong to their agent server.
                        If .ComService.FileIOConnected Then
                            .ReparsePath()
                            If .RootPathInfo.IsUNC OrElse .RootPathInfo.IsFTP OrElse .RootPathInfo.IsDFS Then
                                .Server = ServerSet.FindServerByName(.RootPathInfo.ServerName)
                            Else
                                .Server = .AgentServer
                            End If

                            ' A stored ServerId that disagrees with the resolved server is
                            ' corrected in the RootPaths table, and bNewEngineCreated forces the
                            ' license check at the end.
                            If (r.ServerId <> .Server.ServerId) Then
                                If (cSPI.cSPILog.LogIsActive) Then
                                    cSPI.cSPILog.InsertMsg(String.Format("Correcting ServiceId from {0} to {1} for {2}", r.ServerId, .Server.ServerId, r.Path), True, True)
                                End If
                                r.ServerId = .Server.ServerId
                                r.AlterDate = DateTime.UtcNow
                                r.AlterUser = "System"
                                bNewEngineCreated = True
                                cSyncDBAccess.ExecuteSqlCommand(cSyncDBCtx, "Update RootPaths Set ServerId=@P0, AlterDate=GETUTCDATE(), AlterUser='System' Where RootPathId=@P1 ", r.ServerId, r.RootPathId)
                            End If

                            .RootPathParts_NetType = .Server.NetType

                            ' An FTP path marks its server as an FTP server, and every root on an
                            ' FTP server loads its FTP profile.
                            If .RootPathInfo.IsFTP Then
                                .Server.Flags = .Server.Flags Or SureSyncEnums.ServersFlags.FTPServer
                            End If
                            If (.Server.Flags And SureSyncEnums.ServersFlags.FTPServer) <> 0 Then
                                .LoadFTPProfile()
                            End If

                            ' UseServer comes first in the OrElse chain so it runs for every
                            ' connected root, even when the flag is already True.
                            bNewEngineCreated = .Server.UseServer(.ComService) OrElse bNewEngineCreated OrElse m_RelItem.FirstUse
                            ' A void server makes the root invalid and reported offline, and the
                            ' reason is logged as an event.
                            If .Server.ServerVoid Then
                                .Validated = False
                                .IsValid = False
                                .ReportedAsOffline = True
                                cSyncCommon.LogEvent(.Server.ServerVoidReason, .ComService.DisplayName, "", False, Nothing, Nothing, m_RelItem.RelationId, Nothing, .RootPathId, Nothing, .Item(False))
                            ElseIf cSPI.ProductCategory <> SPIBase.ProductCategories.CloudBackup And Not bNewEngineCreated Then
                                Dim csList As New List(Of SureSyncEnums.ProductFlags)
                                csList.Add(SureSyncEnums.ProductFlags.Servers)
                                csList.Add(SureSyncEnums.ProductFlags.ArchiveServers)
                                csList.Add(SureSyncEnums.ProductFlags.Workstations)
                                csList.Add(SureSyncEnums.ProductFlags.ArchiveWorkstations)
                                csList.Add(SureSyncEnums.ProductFlags.CloudBackupMachines)
                                For Each PF As SureSyncEnums.ProductFlags In csList
                                    If (.Server.LicensedUse And PF) <> 0 Then
                                        Dim Pid As SPIBase.ProductIds = SPIBase.ProductIds.SyncDLL

                                        Select Case PF
                                            Case SureSyncEnums.ProductFlags.Servers
                                                Pid = SPIBase.ProductIds.SureSync
                                            Case SureSyncEnums.ProductFlags.ArchiveServers
                                                Pid = SPIBase.ProductIds.SureArchive
                                            Case SureSyncEnums.ProductFlags.Workstations
                                                Pid = SPIBase.ProductIds.SyncToGo
                                            Case SureSyncEnums.ProductFlags.ArchiveWorkstations
                                                Pid = SPIBase.ProductIds.SureArchive2GO
                                        End Select
                                        ' A missing summary skips the checks for that use.
                                        Dim License As SPILicense.SPI_LicenseSummary = cSyncLicense.cSPILicense.LicenseSummary(Pid)
                                        If License IsNot Nothing Then
                                            ' A license counts as bad when it has expired
                                            ' (DBDateZero is never treated as expired) or allows
                                            ' no servers and no workstations. It also counts as
                                            ' bad when this server, matched by name without regard
                                            ' to case, is not an active machine or its entry has
                                            ' expired. The first bad case sets the flag and stops
                                            ' the scan.
                                            If (License.Expiration < DateTime.UtcNow AndAlso Not License.Expiration = SPIBase.DBDateZero) OrElse (License.Servers + License.Workstations) = 0 Then
                                                bNewEngineCreated = True
                                                Exit For
                                            ElseIf License.ActiveMachines IsNot Nothing Then
                                                Dim ActMach = (From m In License.ActiveMachines.Values Where m.ComputerName.ToUpperInvariant = .Server.ServerName.ToUpperInvariant Select m).FirstOrDefault
                                                If ActMach Is Nothing OrElse (Not ActMach.Expiration = SPIBase.DBDateZero AndAlso ActMach.Expiration < DateTime.UtcNow) Then
                                                    bNewEngineCreated = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            .RootPathParts_ServerName = .Server.ServerName
                            ' The next path retry is scheduled 10 seconds from now.
                            .NextPathRetryTime = DateTime.UtcNow.AddSeconds(10)

                            ' ConnectToPath is tried only for a non-void server with both
                            ' credentials set; a failed connection clears Validated only when
                            ' InvalidateRequested is also True.
                            If Not .Server.ServerVoid AndAlso Len(.PathUserId) > 0 AndAlso Len(.PathPassword) > 0 AndAlso Not .ConnectToPath() AndAlso .InvalidateRequested Then
                                .Validated = False
                            End If
                        End If
                        ' This runs for every root, connected or not: the server's VolumeSet is
                        ' created on first use, a root with no volume is added to it, and a volume
                        ' lacking its info is refreshed.
                        If .Server.Volumes Is Nothing Then .Server.Volumes = New VolumeSet
                        If .Volume Is Nothing Then
                            .Volume = CType(.Server.Volumes, VolumeSet).Add(rp)
                        ElseIf Not .Volume.HasVolumeInfo Then
                            .Volume.Refresh(rp.Validated, rp)
                        End If
                    End With
                Next
                'For the new engine the local server configuration must be reported to the master
                If LocalConfigNeeded Then
                    SendConfigToAgent(ServiceSet.LocalServiceItem, ServerSet.LocalServer)
                    Dim cFileCred As New SPICredentials
                    If cSPI.ProductCategory = SPIBase.ProductCategories.CloudBackup Then
                        cFileCred.Flags = cFileCred.Flags Or SPICredentials.CredentialsFlags.SentienceAdminChecked
                    End If

                    ServiceSet.LocalServiceItem.FileIOSetCredentials(cFileCred)

                End If
                ' UpdateDatabase comes first in the OrElse so it always runs. Outside the
                ' CloudBackup category, a change it reports, or a set bNewEngineCreated, leads to
                ' a license check under the LockTables mutex, which is released in Finally.
                If ServerSet.UpdateDatabase() OrElse bNewEngineCreated Then
                    If cSPI.ProductCategory <> SPIBase.ProductCategories.CloudBackup Then
                        Try
                            cSyncCommon.LockTables.WaitOne()
                            ' A failed verification logs a license event and cancels the job; the
                            ' method itself continues normally.
                            If Not cSyncLicense.VerifyLicense(bNewEngineCreated, True) Then
                                cSPI.SPI_ErrClear()
                                cSyncCommon.LogEvent(SPIBase.EventSeverity.Errors, SPIBase.EventCategory.License, SPI_Msg(4363) & String.Format(SPI_Msg(6159), SyncObjTypeName), Nothing, "", False, "", False, Nothing, Nothing, m_RelItem.RelationId, False, True, Nothing, Nothing, Nothing, "", MFTEnums.AlertFilter_FilterTypes.LicenseExceededLimit)
                                cSyncWatch.CancelJob(4)
                            End If
                        Catch ex As Exception
                            Throw
                        Finally
                            cSyncCommon.LockTables.ReleaseMutex()
                        End Try
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Reports the failure and empties the set; the exception is not passed on to the
            ' caller.
            AssertDebugNotify(ex, SPI_Msg(608), "", "", True, MsgBoxStyle.OkOnly)
            Destructor()
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub
    ''' <summary>
    ''' Completes the set built by BuildPathList. It marks the relation for FTP and archive roots,
    ''' creates the thin-backup helper when backup roots exist, and stores GetRootInfo's result in
    ''' m_Initialized; exceptions are rethrown.
    ''' </summary>
    Public Sub ConnectRoots()
        Dim EnterId As Integer
        Try
            EnterId = (cSPI.SPIEnter("RootPathSet.ConnectRoots"))
            For Each cRootPath As RootPathItem In RootPathDictionary.Values
                If cRootPath.IsFtp Then m_RelItem.FTPPathPresent = True
                If cRootPath.IsArchiveRoot Then m_RelItem.HasArchiveRoots = True
            Next
            If m_BackupRoots.Count > 0 Then
                If clsThinBackups Is Nothing Then
                    clsThinBackups = New ThinBackups(Me, m_RelItem)
                End If
            End If
            m_Initialized = GetRootInfo()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub
    ''' <summary>
    ''' Counts the items whose IsValid is True; the count is 0 when the set is empty.
    ''' </summary>
    Public ReadOnly Property NumValidPaths As Integer
        Get
            Return (From r In RootPathDictionary.Values Where r.IsValid Select r).Count
        End Get
    End Property
    ''' <summary>
    ''' Disposes the thin-backup helper, drops the relation and empties both dictionaries. The items
    ''' are disposed only when m_Initialized is set. The Finally block resets m_Initialized and
    ''' suppresses finalization even when an exception is rethrown.
    ''' </summary>
    Friend Sub Destructor()
        Dim EnterId As Integer
        Try
            EnterId = (cSPI.SPIEnter("RootPathSet.Destructor"))
            If clsThinBackups IsNot Nothing Then
                clsThinBackups.Dispose()
                clsThinBackups = Nothing
            End If
            m_RelItem = Nothing
            ' The RootPathItems are disposed only after a successful ConnectRoots.
            If m_Initialized Then
                For Each RootPath As RootPathItem In RootPathDictionary.Values
                    RootPath.Dispose()
                Next
            End If
            RootPathDictionary.Clear()
            RootPathsByRootIndex.Clear()
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            m_Initialized = False
            GC.SuppressFinalize(Me)
            cSPI.SPIExit(EnterId)
        End Try
    End Sub
    ''' <summary>
    ''' Validates every root and applies the license limits. It returns True only when the relation
    ''' reports at least one valid path, and False when there are no roots, the job is cancelling,
    ''' or a license limit cancels the job.
    ''' </summary>
    Private Function GetRootInfo() As Boolean
        ' A Static local in an instance method keeps one value per RootPathSet, so the name-length
        ' warning is logged at most once per instance.
        Static bNameLenWarned As Boolean
        Dim EnterId As Integer
        Try
            EnterId = cSPI.SPIEnter("RootPathSet.GetRootInfo")
            ' Reset to 0; unless something during this pass leaves it at exactly 1, the license
            ' test below cancels the job in the categories it covers.
            m_RelItem.LicServerFlags = 0
            If RootPathDictionary.Count = 0 Then
                cSPI.cSPILog.InsertMsg("Aborting. There are no root paths defined.", True, True)
                Return False
            End If
            For Each r As RootPathItem In RootPathDictionary.Values
                ' The older engine's same loop tests ssCanceling (the literal 2 is Initializing here).
                If IsJobCanceling(SureSyncEnums.SyncStsTypes.Canceling) Then Return False
                Dim InitMsg As String = String.Format(SPI_Msg(4467), r.Item(False))

                cProgress.StartInitTask(InitMsg, True, True)
                ' A root that fails validation is marked invalid, and the remaining roots are
                ' still validated.
                If Not r.ValidateRootPath(False) Then
                    r.IsValid = False
                End If
            Next
            ' License limits are checked only outside the SureSyncDMB category, and only when the
            ' product's license allows no servers.
            If cSPI.ProductCategory <> SPIBase.ProductCategories.SureSyncDMB Then
                If cSyncLicense.cSPILicense.LicenseSummary(cSPI.MELRADEX_ProductId).Servers = 0 Then
                    If cSPI.ProductCategory = SPIBase.ProductCategories.SureSync Then
                        Dim cnt As Integer = 0
                        For Each Svr In (From s In ServerSet.Servers Where s.IsServer Select s) : cnt += 1 : Next
                        ' In the SureSync category, more than two server entries cancel the job:
                        ' three entries cancel it, two do not.
                        If cnt > 2 Then
                            cSPI.SPI_ErrClear()
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Warnings, SPIBase.EventCategory.License, SPI_Msg(6698) & SPI_Msg(6699) & SPI_Msg(4789), Nothing, "", False, "", False, Nothing, Nothing, m_RelItem.RelationId, False, True, Nothing, Nothing, Nothing, "", MFTEnums.AlertFilter_FilterTypes.LicenseExceededLimit)
                            cSyncWatch.CancelJob(3)
                            Return False
                        End If
                    End If
                    If m_RelItem.LicServerFlags <> 1 Then
                        cSPI.SPI_ErrClear()
                        If cSPI.ProductCategory = SPIBase.ProductCategories.CloudBackup Then
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Warnings, SPIBase.EventCategory.License, SPI_Msg(6700) & SPI_Msg(6701) & SPI_Msg(4789), Nothing, "", False, "", False, Nothing, Nothing, m_RelItem.RelationId, False, True, Nothing, Nothing, Nothing, "", MFTEnums.AlertFilter_FilterTypes.LicenseExceededLimit)
                        Else
                            cSyncCommon.LogEvent(SPIBase.EventSeverity.Warnings, SPIBase.EventCategory.License, SPI_Msg(6702) & SPI_Msg(6703) & SPI_Msg(4789), Nothing, "", False, "", False, Nothing, Nothing, m_RelItem.RelationId, False, True, Nothing, Nothing, Nothing, "", MFTEnums.AlertFilter_FilterTypes.LicenseExceededLimit)
                        End If
                        cSyncWatch.CancelJob(3)
                        Return False
                    End If
                End If
            End If
            'Check now for any newly updated Paths 
            Dim APIbool As Boolean = m_RelItem.NumValidPaths > 0
            If APIbool Then
                ' The first valid non-FTP root only sets iMaxPathLen. Each later one is compared
                ' with every other valid non-FTP root, and the first mismatch, for example 255
                ' against 12, logs one MisConfigured event and ends both loops.
                If Not bNameLenWarned Then
                    Dim iMaxPathLen As Integer = 0
                    For Each r In RootPathDictionary.Values
                        If r.IsValid AndAlso Not r.IsFtp Then
                            If iMaxPathLen = 0 Then
                                iMaxPathLen = r.Volume.MaxNameLength
                            Else
                                For Each c In RootPathDictionary.Values
                                    If c.RootPathId <> r.RootPathId AndAlso c.IsValid AndAlso Not c.IsFtp Then
                                        If c.Volume.MaxNameLength <> r.Volume.MaxNameLength Then
                                            'This is logged whenever one path supports long file names and another does not.
                                            cSyncCommon.LogEvent(SPIBase.EventSeverity.MisConfigured, SPIBase.EventCategory.Configuration, (SPI_Msg(613) & String.Format(SPI_Msg(3554), c.Volume.MaxNameLength, r.Volume.MaxNameLength)), Nothing, "", True, "", False, Nothing, Nothing, m_RelItem.RelationId, False, True, Nothing, Nothing, Nothing, "")
                                            bNameLenWarned = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                If bNameLenWarned Then Exit For
                            End If
                        End If
                    Next
                End If
            End If
            ' The name-length warning does not change the result; only the count of valid paths
            ' does.
            Return APIbool
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Function
    ''' <summary>
    ''' Asks each valid root to check for a volume change; invalid roots are skipped.
    ''' </summary>
    Friend Sub CheckForVolumeChanges()
        Dim EnterId As Integer
        Try
            EnterId = (cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name))
            For Each rp In RootPathDictionary.Values
                If rp.IsValid Then
                    rp.CheckForVolumeChange()
                End If
            Next
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPIExit(EnterId)
        End Try
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean
    ''' <summary>
    ''' Runs Destructor once and only when called with disposing True; its errors are reported, not
    ''' rethrown, and disposedValue is set either way.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim EnterId As Integer
                Try
                    EnterId = (cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name))
                    Me.Destructor()
                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    cSPI.SPIExit(EnterId)
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub
    ''' <summary>
    ''' Disposes through Dispose(True) and suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
