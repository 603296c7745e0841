Imports SyncCommonLib.SyncCommon
Imports SyncDBLib.DBTables
Imports System.Math
Imports SyncLicenseLib.SyncLicense
Imports SyncDBLib.SyncDBAccess
Imports QuaroTo
Imports SyncAsyncMsgsLib.SyncAsyncMsgs
Imports SPIAgentSetLib
Imports SPICommonLib.SPICommon

Namespace SyncFilesRoot
Friend Class SPIRootPathSet
    Implements IDisposable

    Private Const ModuleName As String = "SPIRootPathSet" 'For error handling
    Private Const ArrayIncr As Integer = 20 'Root Path Map array increment

#Region "Private Variables"
    Private m_Initialized As Boolean 'Calling class has initialized the collection
    Private m_RelItem As SPIRelationItem 'Relation item object
    Private m_Roots() As SPIRootPathItem 'Root path collection
    Private Map() As Short 'Path Map array
#End Region

#Region "Properties"

#Region "Property Count"
    Public ReadOnly Property Count() As Integer
        Get
            Count = 0
            ' Slot 0 is never used, so UBound is the number of roots. A fresh set (m_Roots(0)) and
            ' a destroyed one (Nothing) both give 0.
            If Not m_Roots Is Nothing Then Count = UBound(m_Roots)
        End Get
    End Property
#End Region

#Region "Property NumValidPaths"
    Public ReadOnly Property NumValidPaths() As Integer
        Get
            Dim i As Integer
            NumValidPaths = 0
            For i = 1 To Count
                If Not m_Roots(i) Is Nothing AndAlso m_Roots(i).IsValid Then NumValidPaths = NumValidPaths + 1
            Next
        End Get
    End Property
#End Region

#Region "Property RootMap"
    Default Public ReadOnly Property RootMap(ByVal Index As Integer) As Integer
        Get
            ' Map is indexed by root number and holds the m_Roots index. An index outside Map, or
            ' a root number never mapped, yields 0, which is the unused slot.
            If Index >= LBound(Map) And Index <= UBound(Map) Then RootMap = Map(Index)
        End Get
    End Property
#End Region

#Region "Property Item"
    Public ReadOnly Property Item(ByVal Index As Integer) As SPIRootPathItem
        Get
            ' No range check: index 0 gives Nothing, and anything past Count throws.
            Item = m_Roots(Index)
        End Get
    End Property
#End Region

    '---------------------------------------------------------------------------
    ' ------------------------------
    ' Property: RootIndexFromRootNumber
    ' Desc: Return Root Index from RootPath ID#
    ' Parameters: ByVal RootNum As Integer
    ' Return vars: Root index, or -1 if not found
    Public ReadOnly Property RootIndexFromRootNumber(ByVal RootNum As Integer) As Integer
        Get
            ' When no root matches, the loop leaves ti at UBound + 1, which is then turned into
            ' -1.
            Dim ti As Integer
            'Find a match
            For ti = 1 To UBound(m_Roots)
                If (m_Roots(ti).PathNum = RootNum) Then Exit For
            Next
            'Return -1 if no match was found
            If (ti > UBound(m_Roots)) Then ti = -1
            RootIndexFromRootNumber = ti
        End Get
    End Property
    '---------------------------------------------------------------------------

#End Region

#Region "Sub & Functions"

#Region "Sub BuildPathList"
    ' ------------------------------
    ' Sub: BuildPathList
    ' Desc: Given a set of relations, build a list of paths.
    ' Parameters: ByRef RelationItem As SPIRelationItem
    ' Return vars: None
    Public Sub BuildPathList(ByRef RelationItem As SPIRelationItem)
        Dim hRAS As IntPtr
        Dim ti As Integer
        Dim tb As Boolean
        Dim lStartingNumberOfLocalScheds As Integer
        Dim iHdl As Integer
        Dim lFoundAPath As Boolean
        Dim tb2 As Boolean
        Dim tg As System.Guid
        Dim th As System.Guid
        Dim bSavDB As Boolean
        Dim tMapElement As Integer
        Try
            iHdl = SPIMsgManager.cSPI.SPI_RoutinePush("SPIRootPathSet.BuildPathList")
            'Abort if already initilaized
            If Count > 0 Then Destructor()
            'Set this module level variable for the rest of these subs/functions
            m_RelItem = RelationItem
            Rel = m_RelItem
            'Set base drive
            iSrc = 0
            'Read root paths from the database
            Dim iServerId As Integer
            Dim tRootRows() As RootPathsRow = _
                      cSyncDBAccess.Tables.RootPaths.Select("RelationId=" & RelationItem.Id)
            'Remove any records that do not have rules assigned to them
            Dim tRootRule As RootPathsRow
            Dim tRelationRules() As RelationRulePathsRow
            ' A root row survives only if at least one of its rule paths has action 4, 17 or 14,
            ' or has bit 1 of its Flags set. Rows with no rule paths at all are deleted from the
            ' shared RootPaths table too, not just skipped.
            For Each tRootRule In tRootRows
                tRelationRules = cSyncDBAccess.Tables.RelationRulePaths.Select("RootNumber=" & tRootRule.RootNumber & " and RelationId=" & RelationItem.Id.ToString)
                If tRelationRules.Length = 0 Then
                    tRootRule.Delete()
                Else
                    lFoundAPath = False
                    For Each tRRule As RelationRulePathsRow In tRelationRules
                        If tRRule.Action = 4 OrElse tRRule.Action = 17 _
                            OrElse tRRule.Action = 14 Then
                            lFoundAPath = True
                        ElseIf (tRRule.Flags And 1) <> 0 Then
                            lFoundAPath = True
                        End If
                    Next
                    If Not lFoundAPath Then tRootRule.Delete()
                End If
            Next
            cSyncDBAccess.Tables.RelationRulePaths.AcceptChanges()
            'Check for rules
            Dim tRView As New DataView(cSyncDBAccess.Tables.RelationRules, _
                "RelationId=" & m_RelItem.Id, _
                "RuleNumber", DataViewRowState.CurrentRows)
            If tRView.Count = 0 Then
                'Must have at least one rule to back up
                Throw New Exception(String.Format(SPIMsgManager.SPI_Msg(3465), m_RelItem.Name))
            End If
            'Accept changes so that the deletions are reflected in the table.
            Dim lLastRowCount As Integer = cSyncDBAccess.Tables.RootPaths.Rows.Count
            ' AcceptChanges drops the rows deleted above from the table, but the earlier tRootRows
            ' array can still hold those detached rows. That is why the rows are selected again
            ' when the count changed.
            cSyncDBAccess.Tables.RootPaths.AcceptChanges()
            'Reselect if rows got deleted
            If cSyncDBAccess.Tables.RootPaths.Rows.Count <> lLastRowCount Then _
                        tRootRows = DirectCast(cSyncDBAccess.Tables.RootPaths.Select( _
                        "RelationId=" & RelationItem.Id), RootPathsRow())


            'Verify at least one root path
            If tRootRows.Length = 0 Then
                Throw New ApplicationException(SPIMsgManager.SPI_Msg(3487))
            End If

            'Redimension root path collection
            ReDim m_Roots(tRootRows.Length)

            If Not (MSPIFileSync.SyncObjType = SyncObjectTypes.tFTPSSProject) Then
                'Reset privileges on all known servers
                ServerSet.ClearServerPrivileges()
            Else
                'FTP project - do not clear THE server or any of its privileges
            End If

            'Add Each The Path to the Collection
            Dim tAgentList As New List(Of SPIAgentItem)
            Dim tAgentRows As New AgentLogonsDataTable
            cSyncDBAccess.DataAdapterInit(tAgentRows, False)
            cSyncDBAccess.DataAdapterFill(tAgentRows)
            'Check for multiple local schedulers
            For Each tAgentRow As AgentLogonsRow In tAgentRows.Rows
                'Count the local schedulers
                If tAgentRow.AgentPgmID = 5 Then
                    lStartingNumberOfLocalScheds += 1
                End If
            Next

            'Populate the root collection
            For Each tRoot As RootPathsRow In tRootRows
                'Check for abort (possibly from the agent going offline)
                If IsJobCanceling(SyncStsTypes.ssError) Then Exit For

                'Next element of the collection
                ti += 1
                m_Roots(ti) = New SPIRootPathItem

                With m_Roots(ti)
                    .RelItem = m_RelItem
                    .AgentServer = Nothing
                    'Put data from row into the rootpath info structure
                    .PathNum = tRoot.RootNumber
                    .RasEntryName = tRoot.ConnectionName
                    ' Bit 1 here is the root's own flag, separate from the rule-path bit 1 tested
                    ' above.
                    .ConvertUNC = ((tRoot.Flags And 1) <> 0)
                    .CreateRoot = ((tRoot.Flags And 2) <> 0)
                    .NoDates = ((tRoot.Flags And 4) <> 0)
                    .IgnoreCase = ((tRoot.Flags And 8) <> 0)
                    .Permissions = ((tRoot.Flags And 16) <> 0)
                    .SuprsVolCheck = ((tRoot.Flags And 64) <> 0)
                    .DateCreated = ((tRoot.Flags And 128) <> 0)
                    .RasAutoClose = ((tRoot.Flags And 32) <> 0)
                    .PathFirstUse = ((tRoot.Flags And 256) <> 0)
                    .IsArchiveRoot = ((tRoot.Flags And 512) <> 0)
                    .ArchiveClean = ((tRoot.Flags And 1024) <> 0)
                    .PathUserId = tRoot.FtpRegister1
                    ' These come from the FTP register columns but are also used for the
                    ' credential connect of non-FTP paths below.
                    .PathPassword = tRoot.FtpRegister2
                    .LastVolumeSerial = tRoot.LastVolumeSerial
                    .LastVolumeName = tRoot.LastVolumeName
                    .FtpProfileId = tRoot.FtpProfileID
                    .FtpPathIsAbsolute = ((tRoot.Flags And 4096) <> 0)
                    'Watch out for those copies that do not monitor, but need to per rule
                    If Not tRoot.EnableMonitoring Then
                        If MonitorAgentSet.IsFileLocking OrElse m_RelItem.HasMultiWayRule Then
                            ' Sets the flag in the RootPaths row itself, not only in the item.
                            ' Archive roots and the synconly and repcolis modes still keep
                            ' MonitorDir off below.
                            tRoot.EnableMonitoring = True 'Correct on the fly to activate
                        End If
                    End If
                    If Not .IsArchiveRoot _
                          AndAlso SyncRunMode <> SyncRunModes.synconly _
                          AndAlso SyncRunMode <> SyncRunModes.repcolis Then
                        .MonitorDir = tRoot.EnableMonitoring
                    Else
                        'When this is a archive root, turn off the monitor flag
                        .MonitorDir = False
                    End If
                    .OriginalMonitorDir = .MonitorDir
                    'Get the the RAS connection if connection is needed
                    If Not (MSPIFileSync.SyncObjType = SyncObjectTypes.tFTPSSProject) Then
                        ' Only non-FTP projects dial RAS. hRAS and tb are filled by reference;
                        ' hRAS starts at zero for each root, so RasConnect does not take the
                        ' previous root's open connection for this root's and hang it up.
                        hRAS = IntPtr.Zero
                        RelSet.RasConnect(.RasEntryName, hRAS, tb)
                        .hRAS = hRAS
                        .RasAlreadyConnected = tb
                    End If

                    Dim tAgRegName As String = String.Empty
                    Dim tAgRegValue As String = String.Empty
                    Dim tServerRow As ServersRow = Nothing

                    ' Paths starting with \\ are exempt from this rule. Exit Sub leaves the slots
                    ' after ti as Nothing and skips the database save and license check below; the
                    ' Finally still pops the routine.
                    If tRoot.AgentId = 0 AndAlso Not tRoot.RootPath.StartsWith("\\") AndAlso lStartingNumberOfLocalScheds > 1 Then
                        SPIMsgManager.cSPI.SPI_ErrClear()
                        cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.esError, SPICommonLib.SPICommon.EventCategory.ecFilePath, _
                                             "You cannot have a Relation Root Path that specifies a 'local agent' when multiple Schedulers are defined. " & _
                                             String.Format("Please assign an agent to the root path '{0}' in Relation='{1}'. ", tRoot.RootPath, .RelItem.Name))
                        cSyncCommon.SyncStatus = SyncStsTypes.ssCanceled
                        Exit Sub
                    End If

                    If tRoot.AgentId <> 0 Then
                        Dim tRAgent As RelationAgentsRow = _
                            cSyncDBAccess.Tables.RelationAgents.FindByRelationIdAgentId(RelationItem.Id, tRoot.AgentId)
                        If Not tRAgent Is Nothing Then
                            'Get the name and password of the agent
                            If Len(tRAgent.AgentReg1) > 2 Then
                                tAgRegName = tRAgent.AgentReg1
                                tAgRegValue = tRAgent.AgentReg2
                            End If
                            .CanSendToAllDests = ((tRAgent.Flags And 1) <> 0)
                        End If
                        tServerRow = cSyncDBAccess.Tables.Servers.FindByServerId(tRoot.AgentId)
                        If Len(tAgRegName) = 0 AndAlso Not tServerRow Is Nothing Then
                            tAgRegName = tServerRow.AgentReg1
                            tAgRegValue = tServerRow.AgentReg2
                        End If
                        iServerId = tRoot.AgentId
                        .AgentServer = ServerSet(iServerId)
                    Else
                        .AgentServer = ServerSet.LocalServer
                        If Len(tAgRegName) = 0 Then
                            tAgRegName = .AgentServer.AgentReg1
                            tAgRegValue = .AgentServer.AgentReg2
                        End If
                    End If
                    .AgentServer.PathAgentReg1 = tAgRegName
                    .AgentServer.PathAgentReg2 = tAgRegValue
                    'assume ok, unless "invalidated"
                    .Validated = True
                    Dim tAgent As SPIAgentItem = .Agent
                    Dim tMonAgent As SPIAgentItem = .MonitorAgent
                    Dim tbExemptFromPriv As Boolean

                    ' tAgentList holds the agents already met during this build.
                    If tAgent Is Nothing Then
                        tbExemptFromPriv = True
                    ElseIf Not tAgentList.Contains(tAgent) Then
                        tAgentList.Add(tAgent)
                        tbExemptFromPriv = True
                    End If
                    If tAgent Is Nothing OrElse tbExemptFromPriv Then
                        'Startup the service (if not already initilaized) for this selected path
                        'Attach the agent set object
                        Progress.StartInitTask(String.Format("Connecting to {0} ", "[" & .AgentServer.AgentAccessName & "]"))
                        ' The name match ignores case. The local agent is reused instead of being
                        ' attached.
                        If .AgentServer.ServerName.Equals(AgentSet.LocalAgent.AgentName, StringComparison.InvariantCultureIgnoreCase) Then
                            tAgent = AgentSet.LocalAgent
                        Else
                            tAgent = AgentSet.AttachAgent(.AgentServer.ServerName, .AgentServer.AgentAccessName, .AgentServer.PortNumber, _
                                  .AgentServer.ServerId, Guid.Empty, tg, .CanSendToAllDests, .AgentServer.AgentReg1, _
                                  .AgentServer.AgentReg2)
                        End If
                    End If
                    ' May have been attached
                    If tMonAgent Is Nothing Then
                        If .AgentServer.ServerName.Equals(MonitorAgentSet.LocalAgent.AgentName, StringComparison.InvariantCultureIgnoreCase) Then
                            'Attach Monitor agent
                            tMonAgent = MonitorAgentSet.LocalAgent
                        Else
                            'Attach Monitor agent
                            tMonAgent = MonitorAgentSet.AttachAgent(.AgentServer.ServerName, .AgentServer.AgentAccessName, .AgentServer.PortNumber, _
                            .AgentServer.ServerId, Guid.Empty, th, True, .AgentServer.AgentReg1, .AgentServer.AgentReg2, -1, tAgent)
                        End If
                        .MonitorAgent = tMonAgent
                    End If

                    If tAgent.Attached Then

                        ' Connect to agent
                        AgentSet.ConnectAgentToSession(tAgent, tb2)

                    End If
                    ' A root whose agent is not logged on is kept but marked not validated, and
                    ' IsValid copies that below.
                    If Not tAgent.LoggedOntoAgent Then
                        cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.esFailure, SPICommonLib.SPICommon.EventCategory.ecAgent, SPIMsgManager.SPI_Msg(348), tRoot.RootPath, , tAgent.AgentName)
                        .Validated = False
                    Else
                        'Assume all priv is there for local systems
                        If tb2 Then .AgentServer.PrivilegesEnabled = 0
                        MonitorAgentSet.ConnectAgentToSession(tMonAgent, tb2)
                    End If
                    'Assume found first and attach
                    .IsValid = .Validated
                    .IsFtp = False 'No server yet
                    .FindData = Nothing
                    'Set map to point to the collection element
                    tMapElement = MapElementGet(.PathNum)
                    ' Map is indexed by the root number, not by position. CShort limits the stored
                    ' index to 32767.
                    Map(tMapElement) = CShort(ti)
                    .RootPathParts_NetType = 0
                    ' Server choice: UNC or FTP paths use the server named in the path, otherwise
                    ' the stored ServerId, otherwise the agent's own server.
                    If .RootPathParts.IsUNC OrElse .RootPathParts.IsFTP Then
                        'Add UNC server if a UNC path
                        .Server = ServerSet.AddServer(.RootPathParts.ServerName, "", "", Nothing, tAgent, .RootPathParts.IsFTP, 0, True)
                    ElseIf tRoot.ServerId <> 0 Then
                        .Server = ServerSet(tRoot.ServerId)
                    Else
                        .Server = .AgentServer
                    End If
                    .Attach(ti, m_RelItem, tRoot.RootPath, True, .Server, tAgent, tMonAgent)
                    'Look by agent name, if not found, don't add any unknown server yet
                    If .Server Is Nothing OrElse tRoot.ServerId = 0 Then
                        'First Lookup by computer name
                        If .RootPathParts.IsUNC OrElse .RootPathParts.IsFTP Then
                            .Server = ServerSet.FindServer(.RootPathParts.ServerName)
                        Else
                            .Server = ServerSet.FindServer(.RootPathParts.ServerName, tAgent.AgentAccessName)
                        End If
                    Else
                        'See if the server is the same as the server id
                        Dim tSvr As SPIServerItem
                        If .RootPathParts.IsUNC OrElse .RootPathParts.IsFTP Then
                            tSvr = ServerSet.FindServer(.RootPathParts.ServerName)
                        Else
                            tSvr = ServerSet.FindServer(.RootPathParts.ServerName, tAgent.AgentAccessName)
                        End If
                        'Update if needed
                        If tSvr Is Nothing Then
                            .Server = Nothing
                        ElseIf (.Server.ServerId <> tSvr.ServerId) Then
                            .Server = tSvr
                        End If
                        tSvr = Nothing
                    End If
                    If .Server Is Nothing Then
                        'Last ditch create a server
                        If .RootPathParts.IsUNC OrElse .RootPathParts.IsFTP Then
                            .Server = ServerSet.AddServer(.RootPathParts.ServerName, "", "", Nothing, .Agent, .RootPathParts.IsFTP, 0, True)
                        Else
                            .Server = ServerSet.AddServer(.RootPathParts.ServerName, .Agent.AgentAccessName, "", Nothing, .Agent, .RootPathParts.IsFTP, 0, True)
                        End If
                    End If
                    If tRoot.ServerId <> .Server.ServerId Then
                        tRoot.ServerId = .Server.ServerId 'Update state
                        bSavDB = True
                    End If
                    .RootPathParts_NetType = .Server.NetType
                    'Reparse root path to capture the \\servername\path or path part of it needed for scan creations
                    .ReparsePath()
                    If .RootPathParts.IsFTP Then
                        .Server.Flags = .Server.Flags Or SPIServerItem.ServersFlags.ServerIsFtp
                        .LoadFTPProfile()
                    End If
                    'Use the server for this agent
                    If Not .Agent Is Nothing AndAlso .Agent.LoggedOntoAgent Then
                        bSavDB = .Server.UseServer(.Agent) OrElse bSavDB OrElse m_RelItem.FirstUse
                    End If
                    'Stop if found to be offline
                    If .Server.ServerVoid Then
                        .Validated = False
                        .IsValid = False
                    End If
                    'Assign the root server name (could be from the servers db file)
                    .RootPathParts_ServerName = .Server.ServerName

                    ' If there is a user name and a password, connect to the path now.
                    If Not .Server.ServerVoid Then
                        ' Credentials are tried only when both user id and password are non-empty.
                        ' A failed connect keeps the root from getting a volume.
                        If (Len(.PathUserId) > 0 AndAlso Len(.PathPassword) > 0 AndAlso _
                                        Not .ConnectToPath()) Then
                            ' The sign of the error number is ignored, so 5 and -5 both count as
                            ' denied.
                            If Abs(SPIMsgManager.cSPI.SPIErr_Number) = 5 Then
                                ' Permission denied
                                cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.esFailure, SPICommonLib.SPICommon.EventCategory.ecFilePathCredentials, _
                                                     SPIMsgManager.SPI_Msg(47, .Server.ServerName), tRoot.RootPath, , .AgentName)
                            Else
                                cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.esFailure, SPICommonLib.SPICommon.EventCategory.ecFilePathCredentials, _
                                                     SPIMsgManager.SPI_Msg(3898), tRoot.RootPath, , .AgentName)
                            End If
                            .Validated = False
                        Else
                            ' Attach or create the volume object for this root path
                            If .Server.Volumes Is Nothing Then
                                .Server.Volumes = New SPIVolumeSet
                                DirectCast(.Server.Volumes, SPIVolumeSet).Attach(.Server)
                            End If
                            If .Volume Is Nothing Then
                                .Volume = DirectCast(.Server.Volumes, SPIVolumeSet).Add(m_Roots(ti))
                            End If
                            If Not .Agent Is Nothing AndAlso .Agent.Attached Then
                                .Server.StartNeededTraces(.Agent)
                            End If
                        End If
                    End If
                End With
            Next
            'Save tables
            'Save the new data in the tables collections for agents, servers, volumes, and paths

            If ServerSet.UpdateDatabase() Then
                SaveDBTables()
                'Make sure the data is updated on a db commit
                cAdoNet.CloseDB(False)

                'Give a warning if the number of active workstations exceeds the licensed number.
                Dim tbLimitRemoved As Boolean
                ' A license failure cancels the job but does not throw, so the roots stay built.
                If Not cSyncLicense.VerifyLicense(tbLimitRemoved) Then
                    SPIMsgManager.cSPI.SPI_ErrClear()
                    cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.eswarning, SPICommonLib.SPICommon.EventCategory.ecLicenseLimit, _
                                         SPIMsgManager.SPI_Msg(4363) & SPIMsgManager.SPI_Msg(4364))
                    'Set the status to cancel the job.  Normal synchronization is skipped.
                    MSPIFileSync.SyncWatch.CancelJob(SyncStsTypes.ssCanceled)
                End If

                If tbLimitRemoved Then
                    'Reload the servers
                    ServerSet.Initialize()
                End If
            ElseIf bSavDB Then
                SaveDBTables()
                'Make sure the data is updated on a db commit
                cAdoNet.CloseDB(False)
            End If

        Catch ex As Exception
            ' Exceptions are not passed on. Any failure, including the "no rule" and "no root
            ' path" throws above, is reported and the set is emptied, so the caller sees Count =
            ' 0.
            AssertDebugNotify(ex, SPIMsgManager.SPI_Msg(608))
            Destructor()
        Finally
            SPIMsgManager.cSPI.SPI_RoutinePop(iHdl)
        End Try
    End Sub
#End Region

#Region "Sub ConnectRoots"
    ' ------------------------------
    ' Sub: ConnectRoots
    ' Desc: Connect every path to known servers
    ' Parameters: None
    ' Return vars: None
    Public Sub ConnectRoots()
        Dim iHdl As Integer
        Try
            Dim ti As Integer
            iHdl = SPIMsgManager.cSPI.SPI_RoutinePush("SPIRootPathSet.ConnectRoots")
            'Connect, init, validate silently, all VALID roots
            For ti = 1 To Count
                Dim tRoot As SPIRootPathItem = m_Roots(ti)
                ' Stops at the first empty slot left by a cancelled or aborted build. GetRootInfo
                ' is then not called, and m_Initialized keeps its earlier value.
                If tRoot Is Nothing Then Exit Sub
                With tRoot
                    If .IsFtp Then m_RelItem.FTPPathPresent = True
                    If .IsArchiveRoot Then m_RelItem.HasArchiveRoots = True
                End With
            Next
            'Attach all the roots
            m_Initialized = GetRootInfo()
        Catch ex As Exception
            ' Unlike BuildPathList, errors here are passed on to the caller.
            SPIMsgManager.SPI_AssertErrAttach(ex)
            Throw
        Finally
            SPIMsgManager.cSPI.SPI_RoutinePop(iHdl)
        End Try
    End Sub
#End Region

#Region "Sub GetRootInfo"
    ' ------------------------------
    ' Function: GetRootInfo
    ' Desc: Initilize class from current RootPaths collection
    ' Parameters: None
    ' Return vars: True if successful
    Private Function GetRootInfo() As Boolean
        Dim l1 As Integer
        Dim iJ As Integer
        Dim lNameLen As Integer
        ' Static keeps this flag for the instance across calls. Once a name-length mismatch has
        ' been logged, the check is skipped on later calls.
        Static tbNameLengthErr As Boolean
        Dim iHdl As Integer
        Try
            iHdl = SPIMsgManager.cSPI.SPI_RoutinePush("SPIRootPathSet.GetRootInfo")
            ' Reset before validating. The license check below fails on any value other than 1.
            Rel.LicServerFlags = 0
            'Init Count defaults to 0
            If Count = 0 Then
                ' We do not want to use 'sPushEvent' here, because it writes a progress event entry which
                ' affects the calculation of statistics.
                SPIMsgManager.cSPI.cSPILog.InsertMsg("Aborting. There are no root paths defined.")
                ' Exit Try returns False, the default. The Finally still closes the init task.
                Exit Try
            End If
            'Now split to connect all paths
            For l1 = 1 To Count
                'Be sure not to 'hang' if the user has clicked the Abort Backup button
                If IsJobCanceling(SyncStsTypes.ssCanceling) Then Exit Try


                'Try to connect to each path (if not already connected) and check for wrong volume
                Progress.StartInitTask(String.Format("Validating {0} ", m_Roots(l1).Path()))
                'Set validation flag
                If Not m_Roots(l1).ValidateRootPath() Then
                    m_Roots(l1).IsValid = False
                End If
            Next

            'Log error if rel used by a server in a 2 workstation only license
            If cSyncLicense.SureSyncLicense AndAlso (Rel.LicServerFlags <> 1) _
                   AndAlso cSyncLicense.LicensedWorkstationOnly Then
                SPIMsgManager.cSPI.SPI_ErrClear()
                cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.esError, SPICommonLib.SPICommon.EventCategory.ecLicense, _
                                     SPIMsgManager.SPI_Msg(612))
                'Notify the progress engine
                Progress.UpdateCountersByEvent(SPICommonLib.SPICommon.EventSeverity.esError, SPICommonLib.SPICommon.EventCategory.ecLicense, , MSPISyncProgress.ProgressTypes.estep)
                MSPIFileSync.SyncWatch.CancelJob(SyncStsTypes.ssError)
            End If

            'Check the number of valid paths and throw an error if there are no valid paths for a relation.
            GetRootInfo = (Rel.NumValidPaths > 0)
            'Verify that all paths have the same MaxNameLength
            'Since this is a VOLUME owned attribute, once for each 1st path on each volume
            If GetRootInfo And Not tbNameLengthErr Then
                ' Each valid non-FTP root is compared with every earlier valid non-FTP root;
                ' lNameLen only marks that a first one has been seen. Example: volumes with
                ' lengths 255, 255 and 8 log one notice on the third root and stop.
                For l1 = 1 To UBound(m_Roots)
                    If (m_Roots(l1).IsValid) And Not m_Roots(l1).IsFtp Then
                        If lNameLen = 0 Then
                            lNameLen = m_Roots(l1).Volume.MaxNameLength
                        Else
                            For iJ = 1 To l1 - 1
                                If (m_Roots(iJ).IsValid) And Not m_Roots(iJ).IsFtp Then
                                    If (m_Roots(iJ).Volume.MaxNameLength) _
                                            <> (m_Roots(l1).Volume.MaxNameLength) Then
                                        cSyncCommon.LogEvent(SPICommonLib.SPICommon.EventSeverity.esNotice, SPICommonLib.SPICommon.EventCategory.ecVolume, _
                                                             SPIMsgManager.SPI_Msg(613) & _
                                                             String.Format(SPIMsgManager.SPI_Msg(3554), _
                                                             m_Roots(iJ).Volume.MaxNameLength, _
                                                             m_Roots(l1).Volume.MaxNameLength), , True)
                                        'Block the hang on error bug
                                        tbNameLengthErr = True
                                        ' Exit Try keeps GetRootInfo True, because a mismatch is
                                        ' logged as a notice, not a failure.
                                        Exit Try
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Closes the init task only if it is still open, whatever the exit path.
            If Progress.Status(MSPISyncProgress.ProgressTypes.eTask) = AgentMsg_ProgressTypes.PROGRESSTYPE_Init Then _
                    Progress.CompletedTask()

            SPIMsgManager.cSPI.SPI_RoutinePop(iHdl)
        End Try
    End Function
#End Region

#Region "Sub MapElementGet"
    ' ------------------------------
    ' Sub: MapElementGet
    ' Desc: Return or add Root Path ID to Root Path Map Index by root path number
    ' Parameters: ByVal PathNum As Integer
    ' Return vars: Map element index
    ' Function to quickly get the Root Path Item array element from the 
    ' relative path and file name when traversing a directory structure. Root path 
    ' numbers are never reused even if deleted. The Root Map array accessed by 
    ' the root path number result is then used by the RootPathInfo() array to return
    ' information by looking up the root path element in the root path array. The
    ' Root Map array is automatically adjusted to cover new root paths as they exist.
    Private Function MapElementGet(ByVal PathNum As Integer) As Integer
        ' Grows by ArrayIncr past the requested number and keeps existing entries. Example: with
        ' UBound 20, root number 20 grows Map to 0..40, and root number 57 to 0..77. The element
        ' returned is the root number itself.
        If PathNum >= UBound(Map) Then
            'Add New range
            ReDim Preserve Map(PathNum + ArrayIncr)
        End If
        'Return requested element
        Return PathNum
    End Function
#End Region

#Region "Sub New"
    'SyncRootPathSet Constructor
    ' ------------------------------
    Public Sub New()
        MyBase.New()

        ' Only slot 0 exists, so Count is 0 until a build.
        ReDim m_Roots(0)

        ' Map starts with 21 entries, 0..20, all 0, so unmapped numbers read as the unused slot.
        ReDim Map(ArrayIncr)

    End Sub
#End Region

#Region "Sub Dispose"
    Public Sub Dispose() Implements IDisposable.Dispose
        ' False means an explicit call, which runs Destructor. The finalize path is only logged.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize Then
                ' No need to do anything
                SPIMsgManager.cSPI.cSPILog.InsertMsg("SPIRootPathSet.Finalize called", True, True)
            Else
                Dim iHdl As Integer = SPIMsgManager.cSPI.SPI_RoutinePush("SPIRootPathSet.Dispose")

                ' Clean up
                Destructor()
                SPIMsgManager.cSPI.SPI_RoutinePop(iHdl)
            End If
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex)
            SPIMsgManager.cSPI.SPI_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

    Friend Sub Destructor()
        Dim i As Integer
        Dim iHdl As Integer
        Try
            iHdl = SPIMsgManager.cSPI.SPI_RoutinePush("SPIRootPathSet.Destructor")
            'Unload and redim
            'When finished, give back memory space
            m_RelItem = Nothing
            ' m_RelItem is cleared every time. Every root item that was created is disposed,
            ' whether or not the build completed.
            If m_Roots Is Nothing Then
                Exit Try
            End If
            For i = 1 To UBound(m_Roots)
                'Detach from agentset
                If Not m_Roots(i) Is Nothing Then m_Roots(i).Dispose()
                m_Roots(i) = Nothing
            Next
        Catch ex As Exception
            SPIMsgManager.SPI_AssertErrAttach(ex)
            Throw
        Finally
            'Change object to uninit
            m_Initialized = False
            'Return memory
            m_Roots = Nothing
            ReDim Map(ArrayIncr)
            GC.SuppressFinalize(Me)
            SPIMsgManager.cSPI.SPI_RoutinePop(iHdl)

        End Try
    End Sub
#End Region

#End Region

End Class
End Namespace
