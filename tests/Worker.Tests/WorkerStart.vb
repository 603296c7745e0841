Imports System.Reflection
Imports System.Runtime.Serialization
Imports DorleTra
Imports SyncSQLDBLib
Imports PelneVex
Imports SPIEnums = PelneVex.MELRADEXEnums
Imports SPIBase = DorleTra.MELRADEXCommon
Imports SPIException = DorleTra.MELRADEXException
Imports SPIServerSet = QuaroTo.MELRADEXServerSet
Imports SyncFilesRoot
Imports SyncFilesRoot.Globals

''' <summary>
''' The worker's start (AppInitializeSyncFiles.AppInit) behind the signature checks: what AppInit
''' does before its check (the wrap trace and the command line's switches), then every step it
''' takes after SPI_MsgToken, on the program's own classes and in its order, with its own failure
''' path. Two constructors end in a signature check of their own: the server set's (taken as it
''' registers itself, in g_ServerSet) and the licence's (taken as it leaves its shared members once
''' past the check).
''' </summary>
Friend Module WorkerStart
    ''' <summary>The agent that the job connects to (Nothing: none runs).</summary>
    Friend Agent As AgentHost

    Friend Function StartJob(App As AppInitializeSyncFiles) As Boolean
        Dim ErrorMessage As String = ""
        Dim Success As Boolean = False
        Dim JobIsCanceling As Boolean = False
        Try
            StepsBeforeTheAgent(App)

            Dim e As SPIException = Nothing
            If Not ServiceSet.LocalServiceItem.FileIOConnectToService(e) Then
                Throw e
            End If
            If Agent IsNot Nothing Then Agent.UseCallersIdentity(ServiceSet.JobId)

            Dim Args As Object() = {Nothing, Nothing, ErrorMessage}
            Dim Busy As Boolean = CBool(Invoke(App, "MakeJobBusy", Args))
            ErrorMessage = CStr(Args(2))
            If Not Busy Then Exit Try
            Dim RelationJobsRow = CType(Args(0), RelationRoot)
            Dim ScheduleRow = CType(Args(1), Schedule)
            Using scx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim dtf As DesktopFolder = (From r In scx.DesktopFolders.AsNoTracking Where r.DesktopFolderId = DesktopFolderId Select r).FirstOrDefault
                If dtf.ParentDesktopFolderId IsNot Nothing Then
                    ParentFolderIds = New List(Of Integer)
                    ParentFolderNames = New List(Of String)
                    Dim ParentFolderId As Integer = dtf.ParentDesktopFolderId
                    Do
                        Dim pdtf As DesktopFolder = (From r In scx.DesktopFolders.AsNoTracking Where r.DesktopFolderId = ParentFolderId Select r).FirstOrDefault
                        If pdtf Is Nothing Then Exit Do
                        ParentFolderIds.Add(pdtf.DesktopFolderId)
                        ParentFolderNames.Add(pdtf.FolderName)
                        If pdtf.ParentDesktopFolderId Is Nothing Then Exit Do
                        ParentFolderId = pdtf.ParentDesktopFolderId
                    Loop
                End If
            End Using
            If cSyncCommon.ScheduleId > 0 Then
                cProgress.SendRecScheduleChanged(ScheduleRow)
            Else
                cProgress.SendRecRelationChanged(RelationJobsRow)
            End If
            cProgress.CheckIfStatusTimerIsNeeded()
            cProgress.SendStatus()
            cProgress.StartInitTask(SPI_Msg(658), True, True)
            cSyncWatch = New SyncWatch
            JobSet = New JobItemsSet()
            If Not JobSet.InitializeRelSet(If(SyncObjType = SPIEnums.SyncObjectTypes.Relation, StandAloneRelId, cSyncCommon.ScheduleId),
                                           SyncObjType = SPIEnums.SyncObjectTypes.Relation OrElse SyncObjType = SPIEnums.SyncObjectTypes.Monitor, JobIsCanceling) Then
                ErrorMessage = String.Format(SPI_Msg(4693), SyncObjTypeName)
                Exit Try
            End If
            If Not JobIsCanceling AndAlso Not cSPI.cSPILog.LogIsOpen Then cSPI.cSPILog.LogStop()
            cProgress.CheckIfStatusTimerIsNeeded()
            If IsJobCanceling(SureSyncEnums.SyncStsTypes.CanceledByOperator) Then
                ErrorMessage = String.Format(SPI_Msg(5662), SyncObjTypeName)
                Exit Try
            End If
            Success = (cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.Holding)
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        End Try

        If Not Success Then
            ' AppInit's failure path.
            If cProgress IsNot Nothing Then cProgress.SetLocalStatusService()
            cSPI.cSPILog.InsertMsg("SyncFiles failed to initialize. ", True, True)
            If JobSet Is Nothing Then
                cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Holding
                If cQueueMgr IsNot Nothing Then cQueueMgr.CancelJob(False, True)
                If cProgress IsNot Nothing Then
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.Normal, SPIBase.EventCategory.Preview, String.Format("{0} started: {1}", SyncObjTypeName, cProgress.JobName), Nothing, "", True, MachineName.LocalMachine.ComputerName, False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", PelneVex.MFTEnums.AlertFilter_FilterTypes.None)
                End If
            Else
                cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.Holding)
            End If
            If cProgress IsNot Nothing Then
                If Len(ErrorMessage) > 0 Then
                    cSPI.SPI_ErrClear()
                    cSyncCommon.LogEvent(SPIBase.EventSeverity.Error, SPIBase.EventCategory.General, ErrorMessage, Nothing, "", False, "", False, 0, 0, -1, False, False, Nothing, Nothing, 0, "", PelneVex.MFTEnums.AlertFilter_FilterTypes.Errors)
                    cProgress.JobCompleted(SPIBase.DBDateZero, ErrorMessage)
                Else
                    cProgress.JobCompleted(SPIBase.DBDateZero, "")
                End If
                If JobSet IsNot Nothing Then
                    SyncFiles.SyncCloseJob()
                Else
                    cSPI.MELRADEX_TerminateProgram = True
                    If cQueueMgr IsNot Nothing Then cQueueMgr.Dispose() : cQueueMgr = Nothing
                    If ServiceSet IsNot Nothing Then ServiceSet.Dispose() : ServiceSet = Nothing
                    If ServerSet IsNot Nothing Then ServerSet.Dispose() : ServerSet = Nothing
                End If
            End If
        End If
        Return Success
    End Function

    ''' <summary>AppInit's steps after its check up to the connection to the job's agent: the database,
    ''' the common job objects, the status, the server set, the licence, the queue manager and the
    ''' execution number.</summary>
    Friend Sub StepsBeforeTheAgent(App As AppInitializeSyncFiles)
        cSyncDBAccess = New SyncSQLDB(cSPI, Nothing, "")
        Dim ro As New DbMRUItem With {.DatabaseName = CStr(GetField(App, "m_paramSQLDB")), .Register1 = CStr(GetField(App, "m_paramReg1")), .Register2 = CStr(GetField(App, "m_paramReg2")),
                                      .SQLFailoverPartner = "", .SQLInstanceName = CStr(GetField(App, "m_paramSQLServer"))}
        Dim se As SPIException = cSyncDBAccess.ValidateDB(SyncSQLDB.ValidateDB_Options.None, ro, Nothing)
        If se IsNot Nothing Then Throw se
        cSyncCommon = New SyncCommonLib.SyncCommon(cSPI, cSPIW, False, cSyncDBAccess)
        cSyncCommon.SyncStatus = -1
        RuleDefs = New RuleDefinitions()

        Dim SPICOMConfig As New MELRADEXComConfigLib.MELRADEXComConfig(cSPI, SPIBase.ProductIds.None)
        ServiceSet = New MELRADEXComServiceSetLib.ComServiceSet(cSPI, SPICOMConfig)
        If CType(GetField(App, "m_paramJobId"), Guid) <> Guid.Empty Then ServiceSet.JobId = CType(GetField(App, "m_paramJobId"), Guid)
        ServiceSet.LogDetailLevel = SPIEnums.LogDetailLevels.None
        cSPI.cSPILog.DetailLevel = ServiceSet.LogDetailLevel
        cProgress = New Progress
        ' Monitor wins over Schedule, as in AppInit.
        Dim Monitor As String = CStr(GetField(App, "m_paramMonitor"))
        If Len(Monitor) > 0 Then
            cProgress.InitializeJob(Monitor, SPIEnums.SyncObjectTypes.Monitor)
        Else
            cProgress.InitializeJob(CStr(GetField(App, "m_paramSchedule")), SPIEnums.SyncObjectTypes.Schedule)
        End If
        If SyncRunMode = SureSyncEnums.SyncRunModes.AutoPreview Then cProgress.WaitingForPreview = True
        ServiceSet.MinTimeOutForRequest = cSyncDBAccess.ControlValueGet("SPIAgent_MinTimeOut", 0)
        cProgress.SaveDBInfo()
        AdjTime = cSyncDBAccess.ControlValueGet("1HrDifferential", AdjTime)
        cSyncCommon.LogEventFilter = cSyncDBAccess.ControlValueGet("JobLogLevel", CInt(SPIBase.EventSeverity.Info))
        cSyncCommon.NTLogLevel = CType(cSyncDBAccess.ControlValueGet("NTLogLevel", CInt(SPIBase.EventSeverity.Error)), SPIBase.EventSeverity)
        MaxPerformanceWarns = cSyncDBAccess.ControlValueGet("MaxPerformanceWarns", MaxPerformanceWarns)
        PerfLimitBytesSec = cSyncDBAccess.ControlValueGet("PerfLimitBytesSec", PerfLimitBytesSec)
        g_MinTimeToReportPathLoss = cSyncDBAccess.ControlValueGet("MinTimeToReportPathLoss", g_MinTimeToReportPathLoss)
        cSyncCommon.SyncOptionsGet()
        cSPI.cSPILog.LogFolder = cSyncDBAccess.ControlValueGet("TraceFolder", cSPI.SharedDataFolderForProductVersion & "Traces\")

        ' The server set's constructor registers the set (g_ServerSet) and ends in its signature check.
        Try
            ServerSet = New SPIServerSet(cSPI, ServiceSet, cSyncDBAccess)
        Catch ex As Exception
            ServerSet = CType(GetType(QuaroTo.MELRADEXServerSet).GetField("g_ServerSet", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), QuaroTo.MELRADEXServerSet)
        End Try
        ServerSet.InitializeFromDatabase()
        cProgress.SetLocalStatusService()
        cSyncCommon.LocalAgent = ServiceSet.LocalServiceItem
        If ServerSet.LocalServer Is Nothing Then
            Throw New ApplicationException(String.Format(SPI_Msg(6663), MachineName.LocalMachine.DisplayName))
        End If
        cSyncLicense = LicenseBehindItsCheck()
        cSyncLicense.LoadLicenses()
        ServiceSet.clsSPIComConfig.ProductId = cSPI.MELRADEX_ProductId

        cProgress.StartInitTask(SPI_Msg(658), True, True)
        cQueueMgr = New SyncQMgrLib.TaskQueueManager(cSPI, ServiceSet, True)
        DeltaOption = UCase(cSyncDBAccess.ControlValueGet("DeltaOption", "Y"))
        MinFileSizeForDelta = cSyncDBAccess.ControlValueGet("MinFileSizeForDelta", 1024 * 1024)
        cSyncCommon.ExecId = CInt(cSyncDBAccess.ControlNumIncrement("ExecId", 1, False, 0, 0))
        ServiceSet.JobDisplayId = String.Format(cSPI.ProductTracePrefix & " {0:00000}", cSyncCommon.ExecId)
        cSPI.cSPILog.LogFileNamePrefix = ServiceSet.JobDisplayId & " " & "SyncFiles"
        ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or cSPI.cSPILog.DetailLevel
        cSPI.cSPILog.DetailLevel = ServiceSet.LogDetailLevel

    End Sub

    ''' <summary>The licence as its constructor leaves it once past its signature check: its shared
    ''' collaborators set, the default theme of a program without a user interface, and a database
    ''' access of its own on the common connection.</summary>
    Private Function LicenseBehindItsCheck() As SyncLicenseLib.SyncLicense
        Dim Lic As Type = GetType(SyncLicenseLib.SyncLicense)
        For Each Shared_ In {("cSyncCommon", CObj(cSyncCommon)), ("ServiceSet", ServiceSet), ("ServerSet", ServerSet),
                             ("g_WPFThemes", New GalbeTec.WPFTheme(cSPI, Nothing, "")),
                             ("cSyncDBAccess", New SyncDBLib.SyncDBAccess(cSPI, cSyncCommon.cADONet) With {.Tables = New SyncDBLib.DBTables})}
            Lic.GetField(Shared_.Item1, BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Shared_.Item2)
        Next
        Return CType(FormatterServices.GetUninitializedObject(Lic), SyncLicenseLib.SyncLicense)
    End Function
End Module
