Imports System.Data.Entity.Infrastructure
Imports System.Reflection
Imports System.Threading
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports SPICommonSource
Imports SPIStdEnumLib
Imports SPIStdBaseWLib
Imports QuaroTo
Imports SPIFileIOShared
Imports SyncQMgrLib
Imports SPIComServiceSetLib
Imports SPILicenseLib
Imports SyncObjSecurityLib
Imports SyncLicenseLib
Imports WelreRix
Imports SPIStdBaseLib

Namespace SyncFilesRoot
Friend Class AppInitializeSyncFiles
   '
   Const ModuleName As String = "AppInitializeSyncFiles"
   '
   Private m_paramJobId As Guid = Guid.Empty
   Private m_paramRelation As String = ""
   Private m_paramSchedule As String = ""
   Private m_paramMonitor As String = ""
   Private m_LogFolderParam As Boolean
   Private m_paramJetPath As String = ""
   Private m_paramSQLDB As String = ""
   Private m_paramSQLServer As String = ""
   Private m_paramSQLFailServer As String = ""
   Private m_paramReg1 As String = ""
   Private m_paramReg2 As String = ""

   Private m_TraceJob As RequestTrace.RequestTypes = 0
   Private m_TraceIOServices As RequestTrace.RequestTypes = 0
   Private m_TraceJrnlServices As RequestTrace.RequestTypes = 0
   Private m_TraceStatusServices As RequestTrace.RequestTypes = 0
   Private m_TraceIOJob As RequestTrace.RequestTypes = 0
   Private m_TraceJrnlJob As RequestTrace.RequestTypes = 0

   Private m_TraceMemory As Boolean
   Private m_TraceJrnlSkipped As Boolean
   Private m_TraceImmed As Boolean
   Private m_TraceDetails As Boolean

   '
   ' Disable message box for unmounted drives.
   '
   Private Const SEM_FAILCRITICALERRORS As Integer = &H1
   Private Const SEM_NOOPENFILEERRORBOX As Integer = &H8000

   ''' <summary>
   ''' Runs all of startup and returns True only when the job is marked busy, loaded, not canceled
   ''' and not Holding. On failure it logs the reason and releases what was opened.
   ''' </summary>
   Public Function AppInit() As Boolean
      Const MyName As String = ModuleName & "." & "AppInit"
      Dim ErrorMessage As String
      Dim Success As Boolean
      Dim iSPIEnterStkIndex As Integer
      Dim localError As Boolean
      '
      Dim JobIsCanceling As Boolean = False

      ErrorMessage = ""

      ' cSPI must exist first, because every later step uses its log, messages and SPIEnter and
      ' SPIExit.
      cSPI = New SPIBase("SureSync", SPIBase.ProductIds.SyncFiles, SPI_ProductVersion(), SPI_AssemblyFileVersion(), False, SPIBase.MELRADEXProgramIds.SyncFiles)

      cSPIW = cSPI

      '
      ' All input from operator goes thru AppInit().
      '
      Success = False
      Try    ' below wraps all actions of the scheduled scan job.
         '
         ' Make sure we turn off wrap trace because it takes up too much memory on server.
         '
         cSPI.cSPILog.StartFileNameWithDate = False
         ' The file-name prefix is set again at 302, once ExecId gives the job number.
         cSPI.cSPILog.LogFileNamePrefix = cSPI.ProductTracePrefix & " 00000" & " " & "SyncFiles"
         cSPI.cSPILog.LogStart(True, True, 2000)
         cSPI.cSPILog.InsertMsg("Wrap trace started. ", True, True)

         ' Success stays False until 436, so every Exit Try and every exception takes the failure
         ' path below.
         Success = False ' Used after the Try to detect initialization error.

         iSPIEnterStkIndex = cSPI.SPIEnter(MyName, SPIBase.EnterExitTraceLevels.Normal)

         If Not ProcessCommandLine() Then
            Exit Try
         End If
         '
         ' SureSync version date
         '
         SPI_MsgToken(18059582383513572942UL, True)
         '
         ' Open SQL connection for the application.
         '
         cSyncDBAccess = New SyncSQLDB(cSPI, Nothing, "")
         '
         ' Validate DB.
         '
         Dim ro As SyncSQLDBLib.DbMRUItem = Nothing
         ' A database item is built only when /D was given. Otherwise Nothing is passed and
         ' ValidateDB works from its own settings.
         If Len(m_paramSQLDB) > 0 Then
            ro = New SyncSQLDBLib.DbMRUItem With {.DatabaseName = m_paramSQLDB, .Register1 = m_paramReg1, .Register2 = m_paramReg2, .SQLFailoverPartner = m_paramSQLFailServer, .SQLInstanceName = m_paramSQLServer}
         End If
         ' ValidateDB returns its error instead of throwing it. Throwing here sends it to the
         ' Catch at 438.
         Dim se As SPIException = cSyncDBAccess.ValidateDB(SyncSQLDB.ValidateDB_Options.None, ro, Nothing)
         If se IsNot Nothing Then
            Throw se
         End If
         '
         cSyncCommon = New SyncCommon(cSPI, cSPIW, False, cSyncDBAccess)
         ' SyncStatus starts at -1. Startup counts as successful only if it is not Holding at 436.
         cSyncCommon.SyncStatus = -1
         '
         RuleDefs = New RuleDefinitions()  ' connect to Methods in DB layer
         '
         Using scx As SyncSQLDBLib.SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            '
            ' Make sure this is a 1252 database so no extended characters go in an 850 database which would cause a crash
            ' when the site rule moves files with extended characters.
            '
            Dim sDatabaseCollation As DbRawSqlQuery(Of String) = scx.Database.SqlQuery(Of String)("SELECT DATABASEPROPERTYEX(@P0, 'Collation')", cSyncDBAccess.SQLDatabaseName)
            If cSPI.cSPILog.LogIsActive Then
               cSPI.cSPILog.InsertMsg(String.Format("Database collating sequence is {0}. ", sDatabaseCollation.FirstOrDefault()) & "Latin1_General_CI_AS_KS_WS or Latin1_General_100_CI_AS_KS_SC is our standard. ", True, True)
            End If
         End Using
         '
         ' Start connection with SyncService
         '  - Same com connection is used by SnapFiles, SyncFiles, FullStatusFiles, and some objects in UI
         '  - UI uses these ServiceSet and ServerSets properties for latest status on all servers and their volumes.
         '
         Dim SPICOMConfig As New SPIComConfigLib.MELRADEXComConfig(cSPI, SPIBase.ProductIds.None)
         ServiceSet = New SPIComServiceSetLib.ComServiceSet(cSPI, SPICOMConfig)
         If m_paramJobId <> Guid.Empty Then
            ServiceSet.JobId = m_paramJobId
         End If
         ServiceSet.LogDetailLevel = SPIEnums.LogDetailLevels.None
         ' The detail bits are OR'ed together. /TD also turns on JournalSkips, the same bit /TJK
         ' sets.
         If m_TraceJrnlSkipped Then
            ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or SPIEnums.LogDetailLevels.JournalSkips
         End If
         If m_TraceMemory Then
            ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or SPIEnums.LogDetailLevels.Memory
         End If
         If m_TraceDetails Then
            ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or SPIEnums.LogDetailLevels.SnapDirs Or SPIEnums.LogDetailLevels.DateAttrib Or SPIEnums.LogDetailLevels.Records Or SPIEnums.LogDetailLevels.JournalSkips
         End If
         cSPI.cSPILog.DetailLevel = ServiceSet.LogDetailLevel
         ' The trace types are copied early only with /TN. They are always copied at 317, so
         ' without /TN they take effect later.
         If m_TraceImmed Then
            ServiceSet.TraceIOJob = m_TraceIOJob
            ServiceSet.TraceIOServices = m_TraceIOServices
            ServiceSet.TraceJrnlJob = m_TraceJrnlJob
            ServiceSet.TraceJrnlServices = m_TraceJrnlServices
         End If
         '
         ' Initialize object containing data for StatusFiles form.
         '
         cProgress = New Progress
         ' Monitor wins over Schedule, and Schedule over Relation. The parser already allows only
         ' one of them.
         If Len(m_paramMonitor) > 0 Then
            cProgress.InitializeJob(m_paramMonitor, SPIEnums.SyncObjectTypes.Monitor)
         Else
            If Len(m_paramSchedule) > 0 Then
               cProgress.InitializeJob(m_paramSchedule, SPIEnums.SyncObjectTypes.Schedule)
            Else
               cProgress.InitializeJob(m_paramRelation, SPIEnums.SyncObjectTypes.Relation)
            End If
         End If
         '
         ' Auto-Preview progress
         '   - cProgress.WaitingForPreview skips UpdateTask activities before SyncJournals().
         '
         If SyncRunMode = SureSyncEnums.SyncRunModes.AutoPreview Then
            cProgress.WaitingForPreview = True
         End If
         '
         ' Save DB info like SyncService because we don't get them all from SyncService.GetStatus(0)
         '
         ServiceSet.MinTimeOutForRequest = cSyncDBAccess.ControlValueGet("SPIAgent_MinTimeOut", 0)
         '
         cProgress.SaveDBInfo()
         '
         ' AdjTime value is complement of value that I want.
         '
         AdjTime = cSyncDBAccess.ControlValueGet("1HrDifferential", AdjTime)
         cSyncCommon.LogEventFilter = cSyncDBAccess.ControlValueGet("JobLogLevel", CInt(SPIBase.EventSeverity.Info))
         cSyncCommon.NTLogLevel = CType(cSyncDBAccess.ControlValueGet("NTLogLevel", CInt(SPIBase.EventSeverity.Error)), SPIBase.EventSeverity)

         MaxPerformanceWarns = cSyncDBAccess.ControlValueGet("MaxPerformanceWarns", MaxPerformanceWarns)
         PerfLimitBytesSec = cSyncDBAccess.ControlValueGet("PerfLimitBytesSec", PerfLimitBytesSec)
         g_MinTimeToReportPathLoss = cSyncDBAccess.ControlValueGet("MinTimeToReportPathLoss", g_MinTimeToReportPathLoss)
         '
         ' Get SureSync options for Relations/Jobs created while enterprise app available but expired
         '
         cSyncCommon.SyncOptionsGet()
         '
         ' Set Trace file location
         '
         Dim stg As String = cSyncDBAccess.ControlValueGet("TraceFolder", cSPI.SharedDataFolderForProductVersion & "Traces\")
         ' The trace folder is replaced when it is empty or "\", or when it differs from
         ' TraceFolder and /P was not given. So /P overrides the database value unless /P was "\".
         If Len(cSPI.cSPILog.LogFolder) = 0 OrElse ((Not m_LogFolderParam AndAlso cSPI.cSPILog.LogFolder <> stg) OrElse cSPI.cSPILog.LogFolder = "\") Then
            '
            ' Restart SyncFiles wrap trace since first part may be in User's AppData
            '
            If cSPI.cSPILog.LogIsOpen() Then
               ' The old folder is captured before LogStop so the restart message can name it.
               Dim OldLogFolder As String = If(cSPI.cSPILog.LogFolder, "")
               cSPI.cSPILog.LogStop()
               cSPI.cSPILog.LogFolder = stg
               cSPI.cSPILog.LogStart(True, True, 0)
               cSPI.cSPILog.InsertMsg("Trace restarted because location changed from path=" & OldLogFolder, True, True)
            Else
               cSPI.cSPILog.LogFolder = stg
            End If
         End If
         '
         ' Start Trace is moved from UI to SyncFile since then we can trace the scan phase too.
         '
         If m_TraceImmed Then
            If m_TraceJob = RequestTrace.RequestTypes.Detail Then
               cSPI.cSPILog.LogStart(True, True, 1000)
            Else
               If m_TraceJob = RequestTrace.RequestTypes.Wrap Then
                  cSPI.cSPILog.LogStart(True, True, 0)
               End If
            End If
            cSPI.cSPILog.InsertMsg("Immediate trace start requested. ", True, True)
         End If
         '
         ' Detect the FileSyncTrace and TraceWrap control values.
         '
         If m_TraceJob = RequestTrace.RequestTypes.None Then
            Dim fst As Boolean = False
            fst = cSyncDBAccess.ControlValueGet("FileSyncTrace", fst)
            If fst Then
               Dim wrpt As Boolean = False
               wrpt = cSyncDBAccess.ControlValueGet("TraceWrap", wrpt)
               If wrpt Then
                  m_TraceJob = RequestTrace.RequestTypes.Detail
               Else
                  m_TraceJob = RequestTrace.RequestTypes.Wrap
               End If
            End If
         End If

         cSPI.cSPILog.InsertMsg("Command line: " & Command(), True, True)
         '
         ' Connect to all local servers on this machine, the only one we need here
         '
         ServerSet = New SPIServerSet(cSPI, ServiceSet, cSyncDBAccess)
         ServerSet.InitializeFromDatabase()
         '
         ' Set the flag that says if there are real time Monitors
         '
         cProgress.SetLocalStatusService()
         '
         ' Make our SyncCommon know how to send local alerts to the right Service.
         '
         cSyncCommon.LocalAgent = ServiceSet.LocalServiceItem
         '
         ' See what local server is
         '
         If ServerSet.LocalServer Is Nothing Then
            Throw New ApplicationException(String.Format(SPI_Msg(6663), MachineName.LocalMachine.DisplayName))
         End If
         '
         ' Load the licenses for this server.
         '
         cSyncLicense = New SyncLicense(cSPI, cSPIW, cSyncCommon, ServiceSet, ServerSet, Nothing)
         ' ServiceSet would be used in LoadLicenses only for refreshing licenses
         cSyncLicense.LoadLicenses()
         ServiceSet.clsSPIComConfig.ProductId = cSPI.MELRADEX_ProductId
         '
         ' Initialize queue managers takes time depending of volume of files that already
         '  have responsible worker processes.  Simulate activity for progress bar until it is done.
         '
         cProgress.StartInitTask(SPI_Msg(658), True, True)
         ' Adds 40 * 1024 * 1024 = 41,943,040 bytes of memory pressure for the garbage collector.
         System.GC.AddMemoryPressure(40 * 1024 * 1024)
         cQueueMgr = New SyncQMgrLib.TaskQueueManager(cSPI, ServiceSet, True) ' create queues and throttlers for new job processing
         '
         ' Delta Option Settings (can be overrided from the client machine - the highest setting is taken)
         '     C C C C
         '     A	C	D	A	Result
         '     N/A	Y	Y (*)	N/A	Yes
         '     Y	Y	Y (*)	N	No
         '     Y	N	Y (*)	Y	Yes
         '     Y	Y	N	Y	No
         '     Y	Y	Y	N	No
         '   (C=Client, A=SureSync Agent, D=Destination)
         '
         DeltaOption = UCase(cSyncDBAccess.ControlValueGet("DeltaOption", "Y"))
         '
         MinFileSizeForDelta = cSyncDBAccess.ControlValueGet("MinFileSizeForDelta", 1024 * 1024)
         '
         ' Updates SPILocks table for multiple active processes.
         '
         cSyncCommon.ExecId = CInt(cSyncDBAccess.ControlNumIncrement("ExecId", 1, False, 0, 0))
         '
         ' Now we know that JobDisplayId for events and protected log.
         '
         ServiceSet.JobDisplayId = String.Format(cSPI.ProductTracePrefix & " {0:00000}", cSyncCommon.ExecId)
         '
         ' Now include our name in file name.
         '
         cSPI.cSPILog.LogFileNamePrefix = ServiceSet.JobDisplayId & " " & "SyncFiles"
         '
         ' Dump wrap trace from this program -- from time of program started until now.
         '
         If m_TraceJob = RequestTrace.RequestTypes.Wrap Then
            cSPI.cSPILog.DumpWrapTrace(True)
         End If
         ' Restore wrap trace
         ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or cSPI.cSPILog.DetailLevel
         ' These were set in ProcessCommandLine(), but we don't want to lose the previous settings.
         If m_TraceMemory Then
            ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or SPIEnums.LogDetailLevels.Memory
         End If
         cSPI.cSPILog.DetailLevel = ServiceSet.LogDetailLevel

         ServiceSet.TraceIOJob = m_TraceIOJob
         ServiceSet.TraceIOServices = m_TraceIOServices
         ServiceSet.TraceJrnlJob = m_TraceJrnlJob
         ServiceSet.TraceJrnlServices = m_TraceJrnlServices
         ServiceSet.TraceStatusServices = m_TraceStatusServices
         '
         ' Make sure we can see our jobs launched by SyncService since new process are not as powerful as services.
         '
         Dim e As SPIException = Nothing
         ' FileIOConnectToService reports failure by returning False and filling e, which is
         ' thrown here.
         If Not ServiceSet.LocalServiceItem.FileIOConnectToService(e) Then
            Throw e
         End If


         Dim RelationJobsRow As RelationJob = Nothing
         Dim ScheduleRow As Schedule = Nothing
         ' On failure ErrorMessage is filled and both rows are Nothing. Exit Try leads to the
         ' failure path, where the message is logged.
         If Not MakeJobBusy(RelationJobsRow, ScheduleRow, ErrorMessage) Then
            Exit Try
         End If
         '
         ' Get desktop folder.
         '
         Using scx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
            ' DesktopFolderId was set by MakeJobBusy. The walk collects ancestors nearest first
            ' and stops at a missing row or a Nothing parent id. The lists are created only when
            ' the folder has a parent.
            Dim dtf As DesktopFolder = EntityHelper.ExecuteLinqQuery(Of DesktopFolder)(
               Function()
                  Return (From r In scx.DesktopFolders.AsNoTracking
                          Where r.DesktopFolderId = DesktopFolderId
                          Select r).FirstOrDefault
               End Function,
               "DesktopFolderInfo")
            If dtf.ParentDesktopFolderId IsNot Nothing Then
               ParentFolderIds = New List(Of Integer)
               ParentFolderNames = New List(Of String)
               Dim ParentFolderId As Integer = dtf.ParentDesktopFolderId
               Do
                  Dim pdtf As DesktopFolder = EntityHelper.ExecuteLinqQuery(Of DesktopFolder)(
                     Function()
                        Return (From r In scx.DesktopFolders.AsNoTracking
                                Where r.DesktopFolderId = ParentFolderId
                                Select r).FirstOrDefault
                     End Function,
                     "ParentFolderInfo")

                  If pdtf Is Nothing Then
                     Exit Do
                  End If
                  ParentFolderIds.Add(pdtf.DesktopFolderId)
                  ParentFolderNames.Add(pdtf.FolderName)
                  If pdtf.ParentDesktopFolderId Is Nothing Then
                     Exit Do
                  End If
                  ParentFolderId = pdtf.ParentDesktopFolderId
               Loop

            End If
         End Using
         '
         ' Log if Schedule or no schedule at all (added relation)
         ' Now that ScheduleId is known, fill in the status in progress object.
         '
         If cSyncCommon.ScheduleId > 0 Then
            cProgress.SendRecScheduleChanged(ScheduleRow)
         Else
            cProgress.SendRecRelationChanged(RelationJobsRow) ' Remember the job info for instant status
         End If

         cProgress.CheckIfStatusTimerIsNeeded()
         cProgress.SendStatus() ' reopen temp job record for all users
         '
         ' Initialize object set -- to do the work.
         '
         cProgress.StartInitTask(SPI_Msg(658), True, True)
         '
         ' Open the watch service for this job
         '
         cSyncWatch = New SyncWatch
         '
         ' Open handles and locks for the job
         '
         JobSet = New JobItemsSet()
         '
         ' Initialize the collections of Relations and Jobs, Sources and Destinations
         ' Load data from SQL DB
         '
         If SyncObjType = SPIEnums.SyncObjectTypes.Relation Then             ' StandAlone Relations (not linked to any Schedule)
            ' A standalone relation loads by StandAloneRelId. Schedules and monitors load by
            ' ScheduleId, with True passed only for a monitor.
            If Not JobSet.InitializeRelSet(StandAloneRelId, True, JobIsCanceling) Then
               ErrorMessage = String.Format(SPI_Msg(4693), SyncObjTypeName)
               Exit Try
            End If
         Else
            If Not JobSet.InitializeRelSet(cSyncCommon.ScheduleId, SyncObjType = SPIEnums.SyncObjectTypes.Monitor, JobIsCanceling) Then
               ErrorMessage = String.Format(SPI_Msg(4693), SyncObjTypeName)
               Exit Try
            End If
         End If
         '
         ' Check if SureSync license is expired for Monitor
         '
         If (SyncObjType = SPIEnums.SyncObjectTypes.Monitor) AndAlso Not (cSPI.ProductCategory = SPIBase.ProductCategories.Workhorse) Then
            With cSyncLicense.cSPILicense.LicenseSummary(SPIBase.ProductIds.SureSync)
               If (.Servers + .Workstations) = 0 Then
                  ErrorMessage = String.Format(SPI_Msg(4694), SyncObjTypeName) & SPI_Msg(4695)
                  Exit Try
               End If
            End With
         End If
         '
         ' We can stop wrap log only if no immediate trace is needed and job is not canceling.
         '
         If Not JobIsCanceling AndAlso Not cSPI.cSPILog.LogIsOpen AndAlso Not (m_TraceJob = RequestTrace.RequestTypes.Detail) Then
            cSPI.cSPILog.LogStop()
         End If
         '
         cProgress.CheckIfStatusTimerIsNeeded()
         ' An operator cancel that arrived during startup ends it as a failure with message 5662.
         If IsJobCanceling(SureSyncEnums.SyncStsTypes.CanceledByOperator) Then
            ErrorMessage = String.Format(SPI_Msg(5662), SyncObjTypeName)
            Exit Try
         End If

         Success = (cSyncCommon.SyncStatus <> SureSyncEnums.SyncStsTypes.Holding)

      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         ' The wrap trace is dumped only when tracing is active in memory and no log file is open.
         If (cSPI.cSPILog.LogIsActive AndAlso Not cSPI.cSPILog.LogIsOpen()) Then
            '
            ' If we threw exception because of invalid password or something like that then dump
            '  the trace log.
            '
            cSPI.cSPILog.DumpWrapTrace(True)
         End If
      End Try

      If localError Then
         Success = False
      Else
         Try
            If Not Success Then
               '
               ' Init to tell UI there is a problem so it can raise holding event
               '
               If cProgress IsNot Nothing Then
                  cProgress.SetLocalStatusService()
               End If
               cSPI.cSPILog.InsertMsg("SyncFiles failed to initialize. ", True, True)
               ' JobSet is Nothing when startup failed before 396. Holding is set and the queue
               ' manager cancels the job, so other programs see that the job did not start.
               If JobSet Is Nothing Then
                  '
                  ' Tell the other programs that we failed to start.
                  '
                  If cSyncCommon IsNot Nothing Then
                     cSyncCommon.SyncStatus = SureSyncEnums.SyncStsTypes.Holding
                  End If
                  If cQueueMgr IsNot Nothing Then
                     cQueueMgr.CancelJob(False, True)
                  End If
                  If cProgress IsNot Nothing Then
                     ' The OS field carries Environment.Version, which is the common language
                     ' runtime version (4.0 under .NET Framework 4.8).
                     Dim s As String = String.Format("'{0}', by {1} on {2}. Process ID={3}, OS={4}.{5}, Ver={6}", cProgress.JobName, UserIdStartingJob, MachineName.LocalMachine.ComputerName, CStr(WinAPIs.GetCurrentProcessId()), Environment.Version.Major, Environment.Version.Minor, SPI_ProductVersion() & "." & FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileBuildPart)
                     If Len(JobStartComment) > 0 Then
                        s = s & String.Format(", Cmt='{0}'", JobStartComment)
                     End If
                     If SyncRunMode = SureSyncEnums.SyncRunModes.AutoPreview Then
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Normal, SPIBase.EventCategory.Preview, "Preview started: " & s, Nothing, "", True, MachineName.LocalMachine.ComputerName, False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", MFTEnums.AlertFilter_FilterTypes.None)
                     Else
                        cSyncCommon.LogEvent(SPIBase.EventSeverity.Normal, SPIBase.EventCategory.Preview, String.Format("{0} started: {1}", SyncObjTypeName, s), Nothing, "", True, MachineName.LocalMachine.ComputerName, False, 0, 0, -1, False, True, Nothing, Nothing, 0, "", MFTEnums.AlertFilter_FilterTypes.None)
                     End If
                  End If
               Else
                  ' Once JobSet exists, cancellation goes through cSyncWatch with the Holding
                  ' status.
                  cSyncWatch.CancelJob(SureSyncEnums.SyncStsTypes.Holding)
               End If
               If cProgress IsNot Nothing Then
                  If Len(ErrorMessage) > 0 Then
                     ' The pending error is cleared so that only ErrorMessage is logged as the
                     ' error event.
                     cSPI.SPI_ErrClear()
                     cSyncCommon.LogEvent(SPIBase.EventSeverity.Error, SPIBase.EventCategory.General, ErrorMessage, Nothing, "", False, "", False, 0, 0, -1, False, False, Nothing, Nothing, 0, "", MFTEnums.AlertFilter_FilterTypes.Errors)
                     cProgress.JobCompleted(SPIBase.DBDateZero, ErrorMessage)
                  Else
                     cProgress.JobCompleted(SPIBase.DBDateZero, "")
                  End If
                  ' SyncCloseJob cleans up when JobSet exists. Without JobSet the objects are
                  ' released by hand in this order: terminate flag, queue manager, ServiceSet,
                  ' volumes, ServerSet, trace.
                  If JobSet IsNot Nothing Then
                     Try
                        SyncFiles.SyncCloseJob()
                     Catch ex As Exception
                        SPI_AssertErrAttach(ex, "", "")
                     End Try
                  Else
                     '
                     ' Jobset is only thing that closes the ServiceItem objects!
                     '  - Need to release my thread.
                     '
                     cSPI.MELRADEX_TerminateProgram = True ' tell SMB requests to go away
                     If cQueueMgr IsNot Nothing Then
                        cQueueMgr.Dispose() ' releases interlocks
                        cQueueMgr = Nothing
                     End If
                     If ServiceSet IsNot Nothing Then
                        ServiceSet.Dispose()
                        ServiceSet = Nothing
                     End If
                     '
                     ' Destroy all objects in the hierarchy
                     '
                     If ServerSet IsNot Nothing Then
                        For Each si As SPIServerItem In ServerSet.Servers
                           If si.Volumes IsNot Nothing Then
                              DirectCast(si.Volumes, VolumeSet).Dispose()
                           End If
                        Next

                        ServerSet.Dispose()
                        ServerSet = Nothing
                     End If
                     '
                     ' Stop wrap trace and releases trace memory after done
                     '
                     cSPI.cSPILog.LogStop()
                  End If
               End If
            End If
         Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            cSPI.cSPILog.DumpWrapTrace(False)
         Finally
            ' This pairs with the SPIEnter at 88.
            cSPI.SPIExit(iSPIEnterStkIndex)
         End Try
      End If

      Return Success


   End Function
   ''' <summary>
   ''' Parses Command() into fields and globals. It returns False on /?, on any switch error, or
   ''' when no /R, /S or /M was given.
   ''' </summary>
   Private Function ProcessCommandLine() As Boolean
      Const MyName As String = ModuleName & "." & "ProcessCommandLine"
      '
      Dim sError As New Text.StringBuilder(512)
      Dim CmdLine As String
      Dim iSPIEnterStkIndex As Integer
      Dim ArgNext As String
      Dim CmdSwitch As String
      Dim CmdSwitchValue As String
      ' arguments to save after decode
      ProcessCommandLine = False
      Try
         iSPIEnterStkIndex = cSPI.SPIEnter(MyName, SPIBase.EnterExitTraceLevels.Normal)

         CmdLine = Command()
         '
         ' Definition of job startup
         '
         SyncRunMode = SureSyncEnums.SyncRunModes.None
         Dim msg As String = ""
         Do While Len(CmdLine) <> 0
            ' The loop ends only when this call empties CmdLine, so each call must consume the
            ' token it returns.
            ArgNext = Trim(cSPI.SPI_ParseDelimitedString(CmdLine, " "))
            If Len(ArgNext) <> 0 Then
               ' The switch is always the first two characters, upper-cased, and the rest of the
               ' token is its value. "/tjw" gives switch "/T" with value "JW". The value must
               ' follow the switch without a space: "/D MyDb" yields an empty /D, and "MyDb" is
               ' then read as the unknown switch "MY".
               CmdSwitch = Left(ArgNext, 2).ToUpperInvariant()
               If Len(ArgNext) > 2 Then
                  CmdSwitchValue = Trim(cSPI.SPI_ParseDelimitedString(Mid(ArgNext, 3), " "))
               Else
                  CmdSwitchValue = ""
               End If
               Select Case CmdSwitch
                  ' Help text ends parsing with Exit Try, which skips the checks at 853. The
                  ' result stays False and the program stops. The text is only written to the log
                  ' when the log is active.
                  Case "/?"
                     cSPI.NoUserInterface = False
                     sError.AppendFormat(SPI_Msg(2810), cSPI.MELRADEX_ProgramName)
                     sError.Append(vbCrLf)
                     sError.Append(SPI_Msg(2831))
                     sError.Append(SPI_Msg(2811))
                     sError.Append(SPI_Msg(2812))
                     sError.Append(SPI_Msg(2813))
                     sError.Append(SPI_Msg(2814))
                     sError.Append(vbCrLf)
                     sError.Append(vbCrLf)
                     '
                     sError.Append("/?" & vbTab & SPI_Msg(2815) & vbCrLf)
                     sError.Append(vbTab & SPI_Msg(3425) & vbCrLf)
                     sError.Append("/Q" & vbTab & SPI_Msg(3491) & vbCrLf)
                     sError.Append("/T" & vbTab & SPI_Msg(3426) & vbCrLf)
                     sError.Append("/TA" & vbTab & "Trace all communication services for Job Package. " & vbCrLf)
                     sError.Append(SPI_Msg(5663))
                     sError.Append(vbTab & SPI_Msg(2822))
                     sError.Append(vbCrLf)
                     sError.Append(SPI_Msg(2829) & vbCrLf)
                     sError.Append(vbTab & SPI_Msg(3430) & vbCrLf)
                     sError.Append(vbTab & SPI_Msg(3431) & vbCrLf)
                     sError.Append(SPI_Msg(2830) & vbCrLf)
                     sError.Append(vbTab & SPI_Msg(3431) & vbCrLf)
                     sError.Append(SPI_Msg(4445) & vbCrLf)
                     sError.Append(vbTab & SPI_Msg(2837) & vbCrLf)
                     sError.Append(SPI_Msg(6318) & vbCrLf)
                     '
                     ' Lines over 80 chars which make our code more complex to show line of text in our windows.
                     '
                     sError.Append(vbCrLf)
                     sError.Append(SPI_Msg(4700) & vbCrLf)
                     sError.Append(SPI_Msg(3558) & vbCrLf)
                     sError.Append(SPI_Msg(4701) & vbCrLf)
                     sError.Append(SPI_Msg(6130) & vbCrLf)
                     sError.Append(vbCrLf)
                     '
                     If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg(sError.ToString, True, True)
                     End If
                     Exit Try
                  Case "/Q"                               ' Tell program to ignore critical warning messages
                     If Len(CmdSwitchValue) = 0 Then
                        cSPI.NoUserInterface = True
                     Else
                        sError.AppendFormat(SPI_Msg(2825), CmdSwitch, CmdSwitchValue)
                        sError.Append(vbCrLf)
                     End If
                  Case "/F"                               ' Force full scan for next Job only
                     If Len(CmdSwitchValue) = 0 Then
                        optForceFullScan = True
                     Else
                        sError.AppendFormat(SPI_Msg(2825), CmdSwitch, CmdSwitchValue)
                        sError.Append(vbCrLf)
                     End If
                  Case "/T"                               ' Trace options
                     ' /T may be given several times and the settings add up. m_TraceJob keeps the
                     ' last value set, so "/TW /TJ" ends as Wrap. An empty value gives Wrap and
                     ' "W" gives Detail.
                     Select Case CmdSwitchValue.ToUpperInvariant
                        Case "" ' old Job Package trace (backward compatibility)
                           m_TraceJob = RequestTrace.RequestTypes.Wrap
                        Case "W"
                           m_TraceJob = RequestTrace.RequestTypes.Detail
                        Case "D" ' Details
                           m_TraceDetails = True
                        Case "J" ' Journal workhorse
                           m_TraceJrnlJob = RequestTrace.RequestTypes.Wrap
                           m_TraceJob = RequestTrace.RequestTypes.Wrap
                        Case "JW" ' Journal workhorse
                           m_TraceJrnlJob = RequestTrace.RequestTypes.Detail
                        Case "JK" ' Journal skips
                           m_TraceJrnlSkipped = True
                        Case "JS" ' Journal services
                           m_TraceJrnlServices = RequestTrace.RequestTypes.Wrap
                        Case "JSW" ' Journal services
                           m_TraceJrnlServices = RequestTrace.RequestTypes.Detail
                        Case "SS" ' Status services
                           m_TraceStatusServices = RequestTrace.RequestTypes.Wrap
                        Case "SSW" ' Status services
                           m_TraceStatusServices = RequestTrace.RequestTypes.Detail
                        Case "I" ' IO workhorse
                           m_TraceIOJob = RequestTrace.RequestTypes.Wrap
                           m_TraceJob = RequestTrace.RequestTypes.Wrap
                        Case "IW" ' IO workhorse
                           m_TraceIOJob = RequestTrace.RequestTypes.Detail
                        Case "IS" ' IO services
                           m_TraceIOServices = RequestTrace.RequestTypes.Wrap
                        Case "ISW" ' IO services
                           m_TraceIOServices = RequestTrace.RequestTypes.Detail
                        Case "A" ' Trace all
                           m_TraceJob = RequestTrace.RequestTypes.Wrap
                           m_TraceJrnlJob = RequestTrace.RequestTypes.Wrap
                           m_TraceIOJob = RequestTrace.RequestTypes.Wrap
                        Case "AW" ' Trace all
                           m_TraceJob = RequestTrace.RequestTypes.Detail
                           m_TraceJrnlJob = RequestTrace.RequestTypes.Detail
                           m_TraceIOJob = RequestTrace.RequestTypes.Detail
                        Case "M" ' Trace memory statistics
                           m_TraceMemory = True
                           ' Memory statistics start during parsing, before the log folder and
                           ' database are known.
                           cSPI.cSPILog.MemoryStatsStart()
                        Case "N" ' immediate trace
                           m_TraceImmed = True
                        Case Else
                           sError.AppendFormat(SPI_Msg(2825), CmdSwitch, CmdSwitchValue)
                           sError.Append(vbCrLf)
                     End Select
                  Case "/P"                               ' Location of protected log
                     If Len(CmdSwitchValue) > 0 Then
                        m_LogFolderParam = True
                        cSPI.cSPILog.LogFolder = CmdSwitchValue
                     End If
                  ' /J and /D exclude each other, and each may appear once. /D with an empty value
                  ' is an error.
                  Case "/J" ' Microjet Path (can be one by command line, not to be used in UI)
                     If Len(m_paramJetPath) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        If Len(m_paramSQLDB) > 0 Then
                           sError.Append(SPI_Msg(2839) & vbCrLf)
                        Else
                           m_paramJetPath = CmdSwitchValue ' open database
                        End If
                     End If
                  Case "/D" ' Database name (can be one by command line, not to be used in UI)
                     If Len(m_paramSQLDB) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        If Len(m_paramJetPath) > 0 Then
                           sError.Append(SPI_Msg(2839) & vbCrLf)
                        Else
                           If Len(CmdSwitchValue) = 0 Then
                              sError.Append(SPI_Msg(2840) & vbCrLf)
                           Else
                              m_paramSQLDB = CmdSwitchValue ' open database
                           End If
                        End If
                     End If
                  Case "/I" ' Database instance name (can be one by command line, not to be used in UI)
                     If Len(m_paramSQLServer) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        m_paramSQLServer = CmdSwitchValue
                     End If
                  Case "/H" ' database failover server name (can be one by command line, not to be used in UI)
                     If Len(m_paramSQLFailServer) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        m_paramSQLFailServer = CmdSwitchValue
                     End If
                  ' Exactly one of /R, /S or /M is allowed. A second one, or a repeat of the same
                  ' switch, adds an error. The check at 853 requires at least one.
                  Case "/R" ' Relation
                     If Len(m_paramRelation) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        If Len(m_paramSchedule) > 0 Or Len(m_paramMonitor) > 0 Then
                           sError.Append(SPI_Msg(3352) & vbCrLf)
                        Else
                           m_paramRelation = CmdSwitchValue
                        End If
                     End If
                  Case "/S" ' Schedule
                     If Len(m_paramSchedule) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        If Len(m_paramRelation) > 0 Or Len(m_paramMonitor) > 0 Then
                           sError.Append(SPI_Msg(3352) & vbCrLf)
                        Else
                           m_paramSchedule = CmdSwitchValue
                        End If
                     End If
                  Case "/M" ' Monitor
                     If Len(m_paramMonitor) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        If Len(m_paramRelation) > 0 Or Len(m_paramSchedule) > 0 Then
                           sError.Append(SPI_Msg(3352) & vbCrLf)
                        Else
                           m_paramMonitor = CmdSwitchValue
                        End If
                     End If
                  Case "/C" ' culture specific language
                     If Len(msg) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        msg = CmdSwitchValue
                     End If
                  Case "/U" ' User ID starting Job
                     If Len(UserIdStartingJob) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        UserIdStartingJob = CmdSwitchValue
                     End If
                  Case "/N" ' Comments attached to Job
                     If Len(JobStartComment) > 0 Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        JobStartComment = CmdSwitchValue
                     End If
                  Case "/X"  ' Auto-Preview Job
                     ' "/XP" followed by a Guid gives AutoPreview, and "/XT" gives RunAsync. "/XP"
                     ' alone has length 1, so it falls through to the unknown-switch message.
                     If Len(CmdSwitchValue) > 1 AndAlso CmdSwitchValue.Substring(0, 1).ToUpperInvariant = "P" Then
                        Try
                           g_PreviewJobId = New Guid(CmdSwitchValue.Substring(1))
                           SyncRunMode = SureSyncEnums.SyncRunModes.AutoPreview
                        Catch ex As Exception
                           sError.AppendFormat(SPI_Msg(4702), CmdSwitchValue)
                           sError.Append(vbCrLf)
                        End Try
                     Else
                        ' Run Preview Asynchronously
                        If CmdSwitchValue.ToUpperInvariant = "T" Then
                           SyncRunMode = SureSyncEnums.SyncRunModes.RunAsync
                        Else
                           sError.AppendFormat(SPI_Msg(2841), ArgNext)
                           sError.Append(vbCrLf)
                        End If
                     End If
                  ' These switches are accepted and ignored, so they do not raise an
                  ' unknown-switch error.
                  Case "/2", "/3", "/4"
                  Case "/6" ' JobId
                     ' Repeats are detected by a non-empty Guid, so a /6 that parsed to Guid.Empty
                     ' does not block a later /6.
                     If m_paramJobId <> Guid.Empty Then
                        sError.AppendFormat(SPI_Msg(2838), CmdSwitch)
                        sError.Append(vbCrLf)
                     Else
                        Try
                           m_paramJobId = New Guid(CmdSwitchValue)
                        Catch ex As Exception
                           sError.AppendFormat(SPI_Msg(4703), CmdSwitchValue)
                           sError.Append(vbCrLf)
                        End Try
                     End If
                  Case "/Z"  ' Culture type
                     Try
                        Dim Culture As New Globalization.CultureInfo(CmdSwitchValue)
                        Threading.Thread.CurrentThread.CurrentUICulture = Culture
                     Catch ex As Exception
                        sError.AppendFormat(SPI_Msg(2865), CmdSwitchValue)
                        sError.Append(SPIException.SPI_ExceptionMessage(ex))
                     End Try
                  Case "/B" ' SQL Backup type
                     Try
                        Dim BkupType As Integer = Integer.Parse(CmdSwitchValue)
                        'SqlDatabaseBackupTypes = 0 = default based on SureSync version used.
                        'SqlDatabaseBackupTypes = 1 = SQLBAK_TYPE.SQLBAK_TYPE_COPY
                        'SqlDatabaseBackupTypes = 2 = SQLBAK_TYPE.SQLBAK_TYPE_FULL
                        If BkupType = 0 OrElse BkupType = 1 OrElse BkupType = 2 Then
                           OverrideSQLBkupType = BkupType
                        Else
                           sError.AppendFormat(SPI_Msg(6131), CmdSwitchValue)
                        End If
                     Catch ex As Exception
                        sError.AppendFormat(SPI_Msg(6132), CmdSwitchValue)
                        sError.Append(SPIException.SPI_ExceptionMessage(ex))
                     End Try
                  Case "/$"  ' Register String 1
                     ' A value starting with "*" is kept as given. Any other value goes through
                     ' TranslateTo with index 1, or index 2 for /#.
                     If CmdSwitchValue.StartsWith("*") Then
                        m_paramReg1 = CmdSwitchValue
                     Else
                        m_paramReg1 = SPICrypto.Symmetric.TranslateTo(CmdSwitchValue, 1)
                     End If
                  Case "/#" ' Register String 2
                     If CmdSwitchValue.StartsWith("*") Then
                        m_paramReg2 = CmdSwitchValue
                     Else
                        m_paramReg2 = SPICrypto.Symmetric.TranslateTo(CmdSwitchValue, 2)
                     End If
                  Case Else
                     sError.AppendFormat(SPI_Msg(2841), ArgNext)
                     sError.Append(vbCrLf)
               End Select
            End If
         Loop

         '
         ' Error in command line or command line is blank.
         '
         If Len(m_paramRelation) = 0 AndAlso Len(m_paramSchedule) = 0 AndAlso Len(m_paramMonitor) = 0 Then
            sError.Append(SPI_Msg(3354) & SPI_Msg(3355) & vbCrLf)
         End If

         ' Any collected error makes the result False. The errors reach the log only when the log
         ' is active. On success the server name is recorded, and the user defaults to the current
         ' logon id when /U was not given.
         If sError.Length > 0 Then
            If cSPI.cSPILog.LogIsActive Then
               cSPI.cSPILog.InsertMsg(sError.ToString, True, True)
            End If
         Else
            ServerComputer = MachineName.LocalMachine.ComputerName
            If Len(UserIdStartingJob) = 0 Then
               UserIdStartingJob = cSPI.SPI_GetLogonId
            End If
            '
            ' Return FALSE if program should terminate.
            '
            ProcessCommandLine = True
         End If

      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         ' The exception is rethrown so the Catch in AppInit handles it and startup fails.
         Throw
      Finally
         cSPI.SPIExit(iSPIEnterStkIndex)
      End Try
   End Function
   '
   ' Set this job busy.
   '
   Private Function MakeJobBusy(ByRef RelationJobsRow As RelationJob, ByRef ScheduleRow As Schedule, ByRef ErrorMessage As String) As Boolean
      ' Finds the Relation, Schedule or Monitor named on the command line and checks that the user
      ' has the write right. It then marks the job busy for this server and ServiceSet.JobId. It
      ' returns False with ErrorMessage set when the job is missing, of the wrong type or denied,
      ' or already busy. Exceptions are caught and returned the same way.
      Const mName As String = ModuleName & "." & "MakeJobBusy"
      Dim iSPIEnterStkIndex As Integer
      Dim UserGroups As String = ""
      '
      RelationJobsRow = Nothing  ' result filled in for both cases
      ScheduleRow = Nothing  ' result filled in for both cases
      ErrorMessage = ""
      Try
         iSPIEnterStkIndex = cSPI.SPIEnter(mName, SPIBase.EnterExitTraceLevels.Normal)
         '
         ' DB Calls
         '
         Using scx As SureSyncEntities = cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)

            Using cSyncObjSecurity As New SyncObjSecurity(cSPI, cSPIW, cSyncCommon)
               UserGroups = cSyncObjSecurity.GetUserGroups ' LAN Domain groups of current user
               cSyncObjSecurity.VerifySecurityRecords()
               '
               ' Get objects this program will process. Set Security rights of Relations and Jobs this user can see.
               ' Instant Synchronization must pass Relation ID via command line because schedule is zero.
               '
               If Len(m_paramRelation) > 0 Then
                  cSyncCommon.ScheduleId = 0
                  cSyncCommon.JobKey = Guid.Empty
                  SyncObjType = SPIEnums.SyncObjectTypes.Relation
                  RelationJobsRow = EntityHelper.ExecuteLinqQuery(Of RelationJob)(
                     Function()
                        Return (From r In scx.RelationJobs.AsNoTracking
                                Where r.RelationName = m_paramRelation AndAlso
                                   (r.Flags And 524288) = 0
                                Select r).FirstOrDefault
                     End Function,
                     "RelationJobsRow")

                  If RelationJobsRow Is Nothing Then
                     ErrorMessage = String.Format(SPI_Msg(4704), m_paramRelation) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                     Exit Try ' job was erased before it had a chance to start.
                  End If
                  '
                  ' This if statement is replicated in PasteCopied and in ParmRelEdit.btnOK_Click
                  '
                  SecurityInherited = (RelationJobsRow.Flags And 2048) <> 0
                  ' g_EffectiveRightsReady is raised before each rights check. Interlocked keeps
                  ' the increment atomic if other threads touch the counter.
                  Interlocked.Add(g_EffectiveRightsReady, 1)
                  ' Without the write right (the literal 4 of the older rights, Write of the
                  ' granted set) on the relation the job is refused.
                  If (cSyncObjSecurity.EffectiveRights(RelationJobsRow.DesktopFolderId, 0, RelationJobsRow.RelationId, _
                        cSyncCommon.cSyncDBAccess.Tables.Security, SecurityInherited, UserGroups) And SPIEnums.PermissionGrantedFlags.Write) = 0 Then
                     ErrorMessage = String.Format(SPI_Msg(4706), Environment.UserDomainName & "\" & Environment.UserName, m_paramRelation) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                     Exit Try ' access denied -- can't do anything to this job.
                  End If

                  DesktopFolderId = RelationJobsRow.DesktopFolderId
                  '
                  ' Save by both keys that identify this job.
                  '
                  cSyncCommon.ScheduleId = 0
                  cSyncCommon.JobKey = Guid.Empty
                  Dim jdlist As New List(Of Integer)
                  jdlist.Add(RelationJobsRow.RelationId)
                  cSyncCommon.cAlertMessage.LoadAlertFilters(jdlist)
                  '
                  StandAloneRelId = RelationJobsRow.RelationId ' run Relation job

                  ' A standalone relation always gets a new JobKey for this run, while
                  ' cSyncCommon.JobKey stays Guid.Empty.
                  ServiceSet.JobKey = Guid.NewGuid
                  Dim sb As New SyncCommonLib.SPISyncBusy(cSyncCommon)
                  If Not sb.JobMakeBusy(cSyncCommon.ScheduleId, RelationJobsRow.RelationId, ServerSet.LocalServer.ServerId, ServiceSet.JobId) Then
                     '
                     ' Access denied -- can't do anything to this job OR
                     ' Conflict:  Job already busy.
                     '
                     ErrorMessage = String.Format(SPI_Msg(4707), m_paramRelation)
                     Exit Try
                  End If
               Else
                  If Len(m_paramMonitor) > 0 Then
                     SyncObjType = SPIEnums.SyncObjectTypes.Monitor
                     ' The monitor name is copied into m_paramSchedule so one Schedule query
                     ' serves both types. From here on m_paramSchedule is non-empty for monitors
                     ' too, so the branches at 977, 1020, 1038 and 1071 must test m_paramMonitor
                     ' first.
                     m_paramSchedule = m_paramMonitor ' same DB code retrieves either object type
                     ' A monitor cannot run in AutoPreview or RunAsync mode. These throws land in
                     ' the Catch at 1086, which turns them into ErrorMessage and returns False.
                     If SyncRunMode = SureSyncEnums.SyncRunModes.AutoPreview Then
                        ' The Job forced to be a pure monitor; preview makes a schedule.
                        Throw New ApplicationException(SPI_Msg(4708))
                     End If
                     If SyncRunMode = SureSyncEnums.SyncRunModes.RunAsync Then
                        Throw New ApplicationException(SPI_Msg(4709))
                     End If
                  Else
                     SyncObjType = SPIEnums.SyncObjectTypes.Schedule
                  End If
                  '
                  ' Find the Schedule to be run.
                  '
                  ScheduleRow = EntityHelper.ExecuteLinqQuery(Of Schedule)(
                     Function()
                        Return (From s In scx.Schedules.AsNoTracking Where s.ScheduleName = m_paramSchedule Select s).FirstOrDefault
                     End Function,
                     "ScheduleRow")
                  If ScheduleRow Is Nothing Then
                     If Len(m_paramMonitor) > 0 Then
                        ErrorMessage = String.Format(SPI_Msg(4710), m_paramMonitor) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                     Else
                        ErrorMessage = String.Format(SPI_Msg(3497), m_paramSchedule) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                     End If
                     Exit Try ' job was erased before it had a chance to start.
                  End If
                  SecurityInherited = (ScheduleRow.Flags And 8) <> 0
                  Interlocked.Add(g_EffectiveRightsReady, 1)
                  '
                  ' ***** REMOTELP BEGIN **********************************************************************
                  '
                  '  - Make sure JobKey is empty Guid instead of null.
                  '  - Save the JobKey because it is used by local status service when
                  '    we need to make status back to UI.
                  '
                  If Len(ScheduleRow.JobKey) = 0 Then
                     ' The row was read with AsNoTracking, so this assignment and the one at 999
                     ' change only the in-memory row; the context will not write them back to the
                     ' database.
                     ScheduleRow.JobKey = Guid.Empty.ToString
                  End If
                  ServiceSet.JobKey = New Guid(ScheduleRow.JobKey)
                  ' A schedule without a stored key gets a fresh Guid each run, so
                  ' ServiceSet.JobKey is never Guid.Empty after this block.
                  If ServiceSet.JobKey = Guid.Empty Then
                     ServiceSet.JobKey = Guid.NewGuid()
                     ScheduleRow.JobKey = ServiceSet.JobKey.ToString
                  End If
                  '
                  ' The jobkey is used communicate RemoteLP status when it connects with SyncService.
                  '   - We don't know if we are RemoteLP or not until we retrieve Schedule.Flags
                  '
                  If (ScheduleRow.Flags And 16777216) <> 0 Then
                     cSPI.MELRADEX_ProductId = SPIBase.ProductIds.FileEnterprise 'override for enterprise feature
                     ' clsSPIComConfig is what holds the Service Provider list.
                     ServiceSet.clsSPIComConfig.ProductId = cSPI.MELRADEX_ProductId
                     ServiceSet.RemoteLPStatusJobId = ServiceSet.JobKey
                     ServiceSet.JobKey = Guid.NewGuid()
                  ElseIf (ScheduleRow.Flags And 262144) <> 0 Then
                     cSPI.MELRADEX_ProductId = SPIBase.ProductIds.FileShortcut
                     ServiceSet.clsSPIComConfig.ProductId = cSPI.MELRADEX_ProductId
                  End If
                  '
                  ' **************** REMOTELP END **********************************************************************
                  '
                  '  Change message if Monitor or Schedule
                  '
                  If Not String.IsNullOrEmpty(m_paramMonitor) Then
                     ' Monitors must have ScheduleType 1 and schedules ScheduleType 0. Any other
                     ' value is refused with its own message.
                     If Not (ScheduleRow.ScheduleType = 1) Then
                        ErrorMessage = String.Format(SPI_Msg(4711), m_paramMonitor) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                        Exit Try ' not monitor object type
                     End If
                  Else
                     If Not String.IsNullOrEmpty(m_paramSchedule) AndAlso Not (ScheduleRow.ScheduleType = 0) Then
                        ErrorMessage = String.Format(SPI_Msg(4712), m_paramSchedule) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                        Exit Try ' not schedule object type
                     End If
                  End If

                  ' ScheduleId and JobKey are stored before the rights check, so they are already
                  ' set when the check fails and Exit Try is taken. They are stored again at 1050.
                  cSyncCommon.ScheduleId = ScheduleRow.ScheduleId
                  cSyncCommon.JobKey = New Guid(ScheduleRow.JobKey) ' used when SyncService returns to give jobs status
                  '
                  If (cSyncObjSecurity.EffectiveRights(ScheduleRow.DesktopFolderId, ScheduleRow.ScheduleId, 0,
                                                       cSyncCommon.cSyncDBAccess.Tables.Security, SecurityInherited, UserGroups) And SPIEnums.PermissionGrantedFlags.Write) = 0 Then
                     ' The pending error is cleared so that only the access-denied message below
                     ' is reported.
                     cSPI.SPI_ErrClear()
                     If Len(m_paramMonitor) > 0 Then
                        ErrorMessage = String.Format(SPI_Msg(5664), Environment.UserDomainName & "\" & Environment.UserName, m_paramMonitor) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                     Else
                        ErrorMessage = String.Format(SPI_Msg(3499), Environment.UserDomainName & "\" & Environment.UserName, m_paramSchedule) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                     End If
                     Exit Try ' access denied -- can't do anything to this job.
                  End If

                  DesktopFolderId = ScheduleRow.DesktopFolderId
                  '
                  ' Save by both keys that identify this job
                  '
                  cSyncCommon.ScheduleId = ScheduleRow.ScheduleId
                  cSyncCommon.JobKey = New Guid(ScheduleRow.JobKey)
                  '
                  ' For event alerts
                  '
                  Dim rlist As List(Of Integer) = EntityHelper.ExecuteLinqQuery(Of List(Of Integer))(
                     Function()
                        Return (From j In scx.JobDefinitions Where j.ScheduleId = cSyncCommon.ScheduleId Select j.RelationId).ToList()
                     End Function,
                     "RelationIdList")

                  ' A monitor with no relations is refused. A schedule with no relations is
                  ' allowed through.
                  If (SyncObjType = SPIEnums.SyncObjectTypes.Monitor) AndAlso rlist.Count = 0 Then
                     ErrorMessage = SPI_Msg(576) & String.Format(SPI_Msg(4705), SyncObjTypeName)
                     Exit Try
                  End If
                  cSyncCommon.cAlertMessage.LoadAlertFilters(rlist)
                  '
                  ' This API will return false if job is already busy, or its status is undefined.
                  '
                  Dim sb As New SyncCommonLib.SPISyncBusy(cSyncCommon)
                  ' ScheduleMakeBusy returns False when another process already holds the
                  ' schedule, and the start is refused.
                  If Not sb.ScheduleMakeBusy(ScheduleRow.ScheduleId, ServerSet.LocalServer.ServerId, ServiceSet.JobId) Then
                     If Len(m_paramMonitor) > 0 Then
                        ErrorMessage = String.Format(SPI_Msg(5665), m_paramMonitor) & String.Format(SPI_Msg(4713), SyncObjTypeName)
                     Else
                        ErrorMessage = String.Format(SPI_Msg(3503), ScheduleRow.ScheduleName) & String.Format(SPI_Msg(4713), SyncObjTypeName)
                     End If
                     Exit Try
                  End If
               End If
            End Using
         End Using
         ' Reached only when no Exit Try was taken. Every early exit leaves the result False with
         ' ErrorMessage filled in, which the caller logs.
         MakeJobBusy = True   ' tell caller to continue process

      Catch ex As SPIException
         SPI_AssertErrAttach(ex, "", "")
         ErrorMessage = SPI_Msg(4450) & SPIException.SPI_ExceptionMessage(ex)
      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         ErrorMessage = SPI_Msg(4450) & SPIException.SPI_ExceptionMessage(ex)
      Finally
         cSPI.SPIExit(iSPIEnterStkIndex)
      End Try
   End Function
End Class
End Namespace
