Imports System.IO
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MFTEnums
Imports MELRADEXComServiceSetLib

''' <summary>
''' The state one program keeps about the job it runs: the job's ids and status, its error
''' counts and levels, the job log (JobLog rows) with the alerts that its entries raise, control
''' values and the lock-file folder. Its callers are 009 above all, 022 and 024-031.
''' </summary>
Public Class SyncCommon
  ' The job status (SyncStsTypes) and the other sets of SureSyncEnums, under the names the
  ' callers give them here (SyncCommon.SyncStsTypes).
  Inherits PelneVex.SureSyncEnums
  Implements IDisposable
  Private Const ModuleName As String = "SyncCommon"

#Region "Types"
  ''' <summary>Schedules.ScheduleType: 0 and 1 are the types that take a busy lock.</summary>
  Public Enum ScheduleTypes As Byte
    Scheduled = 0
    Monitoring = 1
    OneTime = 2
    System = 3
  End Enum

  ''' <summary>Bits of Schedules.Flags that remember the status a busy schedule returns to.</summary>
  <Flags> Public Enum JobFlags As Integer
    BusyWaiting = &H10000000
    DisabledWaiting = &H20000000
  End Enum

  <Flags> Public Enum SchedulesFlags As Integer
    ssschedOnHold = &H1
    ssschedDeleted = SyncDBLib.DBTables.SchedulesRow.FlagsEnum.MaskDeleted
    ssschedHoldCancelsLastInterval = &H4
    ' &H8 is MFTEnums.Schedule_Flags.InheritSecurity, which the worker's MakeJobBusy reads; the
    ' daily termination takes Schedule_Flags.DailyTerm, and trace control (value ours)
    ' Schedule_Flags.TraceDetails.
    ssschedUseDailyTerminateTime = PelneVex.MFTEnums.Schedule_Flags.DailyTerm
    ssschedTraceJob = &H10
    ssschedTraceControl = PelneVex.MFTEnums.Schedule_Flags.TraceDetails
    ssschedTraceDrivers = &H40
    ssschedTraceMonitorDrivers = &H80
    ssschedTraceSessions = &H100
    ssschedTraceSocks = &H200
    ssschedTraceAgent = &H400
    ssschedTraceWrap = &H800
    ssschedJobStatsFileLevel = &H1000
    ssschedInDRAgentStatus = &H2000
    DDLogging = &H4000
  End Enum

  ''' <summary>Rule methods; a "_Filter" method is its plain method with a file filter.</summary>
  Public Enum RuleMethods As Integer
    Norm = 0
    Move = 1
    NoUnNestMove = 2
    Archive = 3
    M_ALL = 4
    M_AI = 5
    M_AO = 6
    M_DI = 7
    M_ASC = 8
    Archive_Filter = 103
    M_ALL_Filter = 104
    M_AI_Filter = 105
    M_AO_Filter = 106
    M_DI_Filter = 107
    M_ASC_Filter = 108
  End Enum

  <Flags> Public Enum RootPathsFlags As Integer
    LargeServers = &H1
  End Enum

  Public Event JobFailed(ByVal Sender As SyncCommon, ByVal Severity As EventSeverity)
  Public Event EventLogged(ByVal EventSeverity As EventSeverity, ByVal EventCategory As EventCategory, ByVal CallingProgram As String)
#End Region

#Region "State"
  Public Property cSyncDBAccess As SyncDBLib.SyncDBAccess
  Public ReadOnly Property cADONet As SyviRel.MELRADEXAdoNet
    Get
      Return cSyncDBAccess.cADONet
    End Get
  End Property
  Public Property cAlertMessage As AlertMessage
  Public Property IsUI As Boolean

  Public Property SyncStatus As SyncStsTypes
  Public Property ScheduleId As Integer
  Public Property ExecId As Integer
  Public Property JobKey As Guid
  Public Property SchedLastStarted As Date = DBDateZero
  Public ReadOnly Property LockTables As New MELRADEXMutexTraced("SyncCommon.LockTables")

  Public Property LocalAgent As ComServiceItem
  Public Property ServerLogAgent As ComServiceItem
  Public Property MustConnectToServerLogAgent As Boolean
  Public Property LocalSchedulerIsActive As Boolean
  Public Property JobStatistics As Object

  ''' <summary>Entries below this severity are not written to the job log (unless forced).</summary>
  Public Property LogEventFilter As EventSeverity = EventSeverity.Event_Detail
  ''' <summary>Entries at or above this severity also go to the Windows event log.</summary>
  Public Property NTLogLevel As EventSeverity = EventSeverity.Event_JobFail
  ''' <summary>Entries at or above this severity raise an alert.</summary>
  Public Property AlertThreshold As EventSeverity = EventSeverity.Event_Warning
  Public Property MaxAlertErrorLevel As EventSeverity
  Public Property MaxScriptErrorLevel As EventSeverity
  Public Property WarnErrors As Integer
  Public Property SevereErrors As Integer
  ''' <summary>Text of the entries that raised alerts, for the end-of-job message.</summary>
  Public Property AlertMsg As String = ""

  Public Property OptTraceUserInterface As Boolean
  Public Property OptUITraceFolder As String = ""

  Public ReadOnly Property ProgIdSyncFiles As Integer = MELRADEXProgramIds.SyncFiles
  Public ReadOnly Property ProgIdScheduler As Integer = MELRADEXProgramIds.SyncScheduler
  Public ReadOnly Property ProgIdStatus As Integer = MELRADEXProgramIds.SyncStatus
  Public ReadOnly Property ProgIdPreview As Integer = MELRADEXProgramIds.SyncPreview
  Public ReadOnly Property ProgIdStatusD As Integer = MELRADEXProgramIds.SyncStatusD

  Private m_EventNum As Integer
  Private m_JobLogReady As Boolean
  Private ReadOnly m_LockLog As New Object
#End Region

  Public Sub New(ByVal clsSPI As MELRADEXCommon, ByVal IsUI As Boolean, Optional ByVal DBAccess As Object = Nothing)
    Me.New(clsSPI, Nothing, IsUI, DBAccess)
  End Sub

  ''' <summary>
  ''' DBAccess is the caller's database access: a SyncDBAccess is used as it is; for anything else
  ''' (the worker's EF6 SyncSQLDB, or Nothing) a SyncDBAccess of its own is opened on the saved
  ''' connection.
  ''' </summary>
  Public Sub New(ByVal clsSPI As MELRADEXCommon, ByVal clsSPIW As Object, ByVal IsUI As Boolean, ByVal DBAccess As Object)
    Dim Routine As Integer
    Try
      Routine = clsSPI.MELRADEX_RoutinePush(ModuleName & ".New", -2)
      Me.IsUI = IsUI
      If TypeOf DBAccess Is SyncDBLib.SyncDBAccess Then
        cSyncDBAccess = DirectCast(DBAccess, SyncDBLib.SyncDBAccess)
      Else
        cSyncDBAccess = New SyncDBLib.SyncDBAccess(clsSPI)
        m_LocalDBAccess = True
        ' The worker reads these tables of its own access: the security rows of its rights checks
        ' (MakeJobBusy, SyncObjSecurity) and the schedules and jobs that its busy marks update.
        cSyncDBAccess.Tables.EnforceConstraints = False
        For Each Tbl As DataTable In {cSyncDBAccess.Tables.Security, cSyncDBAccess.Tables.Schedules, cSyncDBAccess.Tables.RelationRoots}
          cSyncDBAccess.DataAdapterInit(Tbl, True)
          cSyncDBAccess.DataAdapterFill(Tbl)
        Next
      End If
      cAlertMessage = New AlertMessage(Me)
    Finally
      clsSPI.MELRADEX_RoutinePop(Routine)
    End Try
  End Sub
  Private m_LocalDBAccess As Boolean

#Region "Job log"
  ''' <summary>
  ''' Writes one job log entry (a JobLog row of the current execution) when its severity reaches
  ''' LogEventFilter or ForceEntry is set; counts the errors that fail the job (SevereErrors) and
  ''' those that do not (WarnErrors); raises an alert
  ''' when the severity reaches AlertThreshold (FilterType chooses the alert type, else it
  ''' follows the severity), an event log entry from NTLogLevel up, and JobFailed from
  ''' Event_JobFail up. Returns True when the entry was written.
  ''' </summary>
  Public Function LogEvent(ByVal EventSeverity As EventSeverity, ByVal EventCategory As EventCategory, ByVal EventDesc As String,
                           Optional ByVal EventTime As Date = Nothing, Optional ByVal FileName As String = "",
                           Optional ByVal ForceEntry As Boolean = False, Optional ByVal AgentName As String = "",
                           Optional ByVal ForceErrUse As Boolean = False, Optional ByVal BytesCopied As Decimal = 0,
                           Optional ByVal Duration As Double = 0, Optional ByVal RelationId As Integer = -1,
                           Optional ByVal NoAlert As Boolean = False, Optional ByVal WriteToDB As Boolean = True,
                           Optional ByVal MsgNum As Object = Nothing, Optional ByVal SourceRootId As Object = Nothing,
                           Optional ByVal NodeId As Long = 0, Optional ByVal DisplayPath As String = "",
                           Optional ByVal FilterType As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal DestRootId As Integer = 0,
                           Optional ByVal RootPathId As Object = Nothing, Optional ByVal desc As String = Nothing,
                           Optional ByVal ExtDetailText As String = Nothing, Optional ByVal SyncFolderId As Integer = 0,
                           Optional ByVal alertSearchFilter As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal AlertFilter As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal AlertFilters As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal AlertFilterType As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal bytesTransferred As Decimal = 0, Optional ByVal spentTime As Double = 0,
                           Optional ByVal LocalPath As String = Nothing, Optional ByVal Location As String = Nothing,
                           Optional ByVal ShareName As String = Nothing, Optional ByVal ComServer As String = Nothing,
                           Optional ByVal ComServiceName As String = Nothing, Optional ByVal JobScheduleID As Integer = 0,
                           Optional ByVal Path As String = Nothing, Optional ByVal IsLocal As Boolean = False,
                           Optional ByVal RelID As Integer = 0, Optional ByVal IsRoot As Boolean = False) As Boolean
    Dim Routine As Integer
    ' The worker's (009) names of the same values: root (the job log keeps an integer root id),
    ' display path, folder node, alert type, bytes, duration, file, agent and job.
    If TypeOf RootPathId Is Integer OrElse TypeOf RootPathId Is Guid Then SourceRootId = RootPathId
    If desc IsNot Nothing Then DisplayPath = desc
    If ExtDetailText IsNot Nothing Then DisplayPath = ExtDetailText
    If SyncFolderId <> 0 Then NodeId = SyncFolderId
    For Each Filter As AlertFilter_FilterTypes In {alertSearchFilter, AlertFilter, AlertFilters, AlertFilterType}
      If Filter <> AlertFilter_FilterTypes.NotSet Then FilterType = Filter
    Next
    If bytesTransferred <> 0 Then BytesCopied = bytesTransferred
    If spentTime <> 0 Then Duration = spentTime
    For Each Name As String In {LocalPath, Location, ShareName}
      If Name IsNot Nothing Then FileName = Name
    Next
    For Each Name As String In {ComServer, ComServiceName}
      If Name IsNot Nothing Then AgentName = Name
    Next
    If JobScheduleID <> 0 Then RelationId = JobScheduleID
    ' The worker's path entries: Path (a root path itself when IsRoot) is the entry's file; a path
    ' as its agent sees it (IsLocal) is shown as [agent]path.
    If Path IsNot Nothing Then FileName = Path
    If IsLocal AndAlso Path IsNot Nothing AndAlso Len(DisplayPath) = 0 Then DisplayPath = "[" & AgentName & "]" & Path
    If RelID <> 0 Then RelationId = RelID
    Try
      Routine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LogEvent", -2)
      If EventTime = Nothing OrElse EventTime <= DBDateZero Then EventTime = DateTime.UtcNow
      Dim ErrNum As Integer
      If EventSeverity >= EventSeverity.Event_JobSum OrElse ForceErrUse Then
        Dim LastEx As MELRADEXException = cMELRADEX.MELRADEXErr_LastException
        If LastEx IsNot Nothing Then ErrNum = LastEx.ErrNumber
      End If

      SyncLock m_LockLog
        If EventSeverity >= EventSeverity.Event_JobFail Then
          SevereErrors += 1
        ElseIf EventSeverity >= EventSeverity.Event_Exception Then
          WarnErrors += 1
        End If
        If EventSeverity > MaxAlertErrorLevel Then MaxAlertErrorLevel = EventSeverity
        If EventSeverity > MaxScriptErrorLevel Then MaxScriptErrorLevel = EventSeverity
      End SyncLock

      If WriteToDB AndAlso (ForceEntry OrElse EventSeverity >= LogEventFilter) Then
        SyncLock m_LockLog
          With cSyncDBAccess
            Dim Tbl As SyncDBLib.DBTables.JobLogDataTable = .Tables.JobLog
            If Not m_JobLogReady Then
              .DataAdapterInit(Tbl, True)
              m_JobLogReady = True
            End If
            m_EventNum += 1
            Dim Row As SyncDBLib.DBTables.JobLogRow = Tbl.NewJobLogRow
            Row.EventDesc = Fit(EventDesc, Tbl.EventDescColumn)
            Row.EventDesc2 = Fit(Rest(EventDesc, Tbl.EventDescColumn), Tbl.EventDesc2Column)
            Row.AgentName = Fit(AgentName, Tbl.AgentNameColumn)
            Row.FileName = Fit(FileName, Tbl.FileNameColumn)
            Row.FileName2 = Fit(Rest(FileName, Tbl.FileNameColumn), Tbl.FileName2Column)
            Row.UserId = Fit(cMELRADEX.MELRADEX_GetLogonId, Tbl.UserIdColumn)
            ' ThinBackups passes a Guid here (Guid.Empty, the other overload's JobId): no message number.
            Row.MsgNum = If(MsgNum Is Nothing OrElse TypeOf MsgNum Is Guid, 0, CInt(MsgNum))
            Row.BytesCopied = BytesCopied
            Row.Duration = Duration
            Row.ExecId = ExecId
            Row.EventNum = m_EventNum
            Row.EventTime = EventTime
            Row.EventSeverity = CShort(EventSeverity)
            Row.EventCategory = CShort(EventCategory)
            Row.ErrNum = ErrNum
            Row.ScheduleId = ScheduleId
            Row.RelationId = RelationId
            Row.EventSource = cMELRADEX.MELRADEX_ProgramName
            If Tbl.EventSourceColumn.MaxLength > 0 Then Row.EventSource = Right(Row.EventSource, Tbl.EventSourceColumn.MaxLength)
            Row.Flags = 0
            Tbl.AddJobLogRow(Row)
            .DataAdapterUpdate(Tbl)
            Tbl.Clear()
          End With
        End SyncLock
        LogEvent = True
      End If

      If Not NoAlert AndAlso EventSeverity >= AlertThreshold AndAlso cAlertMessage IsNot Nothing Then
        If FilterType = AlertFilter_FilterTypes.NotSet Then
          If EventSeverity >= EventSeverity.Event_JobFail Then
            FilterType = AlertFilter_FilterTypes.JobFail
          ElseIf EventSeverity >= EventSeverity.Event_Warning Then
            FilterType = AlertFilter_FilterTypes.Warning
          Else
            FilterType = AlertFilter_FilterTypes.Exception
          End If
        End If
        Dim AlertRow As SyncDBLib.DBTables.AlertsRow = cSyncDBAccess.Tables.Alerts.NewAlertsRow
        With AlertRow
          .AlertType = CShort(FilterType)
          .ScheduleId = ScheduleId
          .RelationId = RelationId
          .SourceRootId = AlertRootId(SourceRootId)
          .DestRootId = DestRootId
          .NodeId = CInt(NodeId)
          .FileName = Fit(FileName, cSyncDBAccess.Tables.Alerts.FileNameColumn)
          .DisplayPath = Fit(DisplayPath, cSyncDBAccess.Tables.Alerts.DisplayPathColumn)
          .Message = Fit(EventDesc, cSyncDBAccess.Tables.Alerts.MessageColumn)
          .EventSeverity = CByte(EventSeverity)
          .EventCategory = CShort(EventCategory)
          .EventTime = EventTime
          .ReportTime = DateTime.UtcNow
          .IsResolved = False
          .ResolvedByUser = ""
          .LastError = ErrNum
          .Flags = 0
        End With
        If cAlertMessage.WriteAlert(AlertRow) Then AlertMsg &= EventDesc & vbNewLine
      End If

      If EventSeverity >= NTLogLevel AndAlso NTLogLevel > EventSeverity.Event_None Then
        cMELRADEX.MELRADEX_LogEvent(EventDesc, If(EventSeverity >= EventSeverity.Event_Warning, EventLogEntryType.Error, EventLogEntryType.Warning), 0)
      End If

      RaiseEvent EventLogged(EventSeverity, EventCategory, cMELRADEX.MELRADEX_ProgramName)
      If EventSeverity >= EventSeverity.Event_JobFail Then RaiseEvent JobFailed(Me, EventSeverity)
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Routine)
    End Try
  End Function

  ''' <summary>
  ''' An alert's root id: alerts name a root by its number in the relation (RootPaths.RootNumber);
  ''' the worker gives its roots by their RootPathId, whose number is read here.
  ''' </summary>
  Private Function AlertRootId(ByVal RootId As Object) As Integer
    If RootId Is Nothing Then Return 0
    If Not TypeOf RootId Is Guid Then Return CInt(RootId)
    Dim Result As Object = Nothing
    cADONet.ExecuteCmd("SELECT RootNumber FROM RootPaths WHERE RootPathId = @RootPathId", CommandType.Text, 600,
                       New Object() {RootId}, New String() {"@RootPathId"}, Result, True)
    Return If(Result Is Nothing OrElse IsDBNull(Result), 0, CInt(Result))
  End Function

  ''' <summary>A job log entry for an exception: severity and category from the exception.</summary>
  ''' <remarks>The worker's (009) form: after ForceEntry the bytes and time of the transfer, the job,
  ''' its run (JobId), the folder and log entry it concerns, the display path and the alert type;
  ''' the job log keeps the job, the display path and the alert type (an integer root id).</remarks>
  Public Function LogEvent(ByVal Exception As Exception, Optional ByVal AgentName As String = "", Optional ByVal FileName As String = "",
                           Optional ByVal ForceEntry As Boolean = False,
                           Optional ByVal BytesTransmitted As Decimal = 0, Optional ByVal TransmissionTime As Double = 0,
                           Optional ByVal RelationId As Integer = -1, Optional ByVal JobId As Guid = Nothing,
                           Optional ByVal FolderId As Object = Nothing, Optional ByVal LogId As Long = 0,
                           Optional ByVal FullPath As String = "",
                           Optional ByVal AlertFilter As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal FilterType As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal RootPathId As Object = Nothing,
                           Optional ByVal SyncFolderId As Integer = 0, Optional ByVal ExtDetailText As String = "",
                           Optional ByVal AlertFilters As AlertFilter_FilterTypes = AlertFilter_FilterTypes.NotSet,
                           Optional ByVal IdxRel As Integer = 0) As Boolean
    Dim Severity As EventSeverity = EventSeverity.Event_Exception
    Dim Category As EventCategory = EventCategory.None
    Dim mex As MELRADEXException = TryCast(Exception, MELRADEXException)
    If mex IsNot Nothing Then
      If mex.EventSeverity <> EventSeverity.Event_None Then Severity = mex.EventSeverity
      Category = mex.EventCategory
    End If
    If AlertFilters <> AlertFilter_FilterTypes.NotSet Then FilterType = AlertFilters
    If AlertFilter <> AlertFilter_FilterTypes.NotSet Then FilterType = AlertFilter
    If IdxRel <> 0 Then RelationId = IdxRel
    If Len(FullPath) > 0 Then ExtDetailText = FullPath
    Return LogEvent(Severity, Category, Exception.Message, Nothing, FileName, ForceEntry, AgentName, False, BytesTransmitted, TransmissionTime, RelationId, False, True,
                    Nothing, If(TypeOf RootPathId Is Integer, RootPathId, Nothing), SyncFolderId, ExtDetailText, FilterType)
  End Function
#End Region

  ''' <summary>Reports an exception to the user (UI programs) or the trace, and logs it for the job.</summary>
  Public Sub DebugNotify(ByVal Exception As Exception, Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
    DebugNotify(OptMsg, OptIcon, True, "", "", Exception)
  End Sub

  Public Sub DebugNotify(Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical,
                         Optional ByVal CallErrAttach As Boolean = True, Optional ByVal AgentName As String = "",
                         Optional ByVal FileName As String = "", Optional ByVal Exception As Exception = Nothing)
    If Exception IsNot Nothing Then
      cMELRADEX.MELRADEX_ErrAttach(0, OptMsg, True, False, -1, False, 0, 0, Exception, "")
      LogEvent(Exception, AgentName, FileName, True)
      cMELRADEX.MELRADEX_DebugNotify(OptMsg, OptIcon, False)
    Else
      cMELRADEX.MELRADEX_DebugNotify(OptMsg, OptIcon, CallErrAttach)
    End If
  End Sub

#Region "Control values"
  ''' <summary>A control value by name; the default's type chooses the column read.</summary>
  Public Function SyncControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Object,
                                      Optional ByRef DateValue As Date = #1/1/1900#, Optional ByRef AlterDate As Date = #1/1/1900#) As Object
    If DefaultValue Is Nothing Then DefaultValue = 0&
    Select Case True
      Case TypeOf DefaultValue Is Long
        Return cSyncDBAccess.ControlValueGet(ItemName, CLng(DefaultValue), AlterDate, DateValue)
      Case TypeOf DefaultValue Is Boolean
        Return cSyncDBAccess.ControlValueGet(ItemName, CBool(DefaultValue))
      Case TypeOf DefaultValue Is Date
        Return cSyncDBAccess.ControlValueGet(ItemName, CDate(DefaultValue))
      Case TypeOf DefaultValue Is Double, TypeOf DefaultValue Is Single
        Return cSyncDBAccess.ControlValueGet(ItemName, CDbl(DefaultValue))
      Case TypeOf DefaultValue Is Decimal
        Return cSyncDBAccess.ControlValueGet(ItemName, CDec(DefaultValue))
      Case TypeOf DefaultValue Is String
        Return cSyncDBAccess.ControlValueGet(ItemName, CStr(DefaultValue))
      Case Else
        Return cSyncDBAccess.ControlValueGet(ItemName, CInt(DefaultValue))
    End Select
  End Function

  Public Function SyncControlValueGet(ByVal ItemName As String) As Long
    Return cSyncDBAccess.ControlValueGet(ItemName, 0&)
  End Function

  ''' <summary>Sets a control value; the value's type chooses the column written.</summary>
  Public Function SyncControlValueSetObj(ByVal ItemName As String, ByVal NewValue As Object, Optional ByRef OriginalValue As Object = Nothing,
                                         Optional ByVal NetUserId As String = "") As Boolean
    Select Case True
      Case TypeOf NewValue Is Long
        Return cSyncDBAccess.ControlValueSet(ItemName, CLng(NewValue), OriginalValue, NetUserId)
      Case TypeOf NewValue Is Boolean
        Return cSyncDBAccess.ControlValueSet(ItemName, CBool(NewValue), OriginalValue, NetUserId)
      Case TypeOf NewValue Is Date
        Return cSyncDBAccess.ControlValueSet(ItemName, CDate(NewValue), OriginalValue, NetUserId)
      Case TypeOf NewValue Is Double, TypeOf NewValue Is Single
        Return cSyncDBAccess.ControlValueSet(ItemName, CDbl(NewValue), OriginalValue, NetUserId)
      Case TypeOf NewValue Is Decimal
        Return cSyncDBAccess.ControlValueSet(ItemName, CDec(NewValue), OriginalValue, NetUserId)
      Case TypeOf NewValue Is String
        Return cSyncDBAccess.ControlValueSet(ItemName, CStr(NewValue), OriginalValue, NetUserId)
      Case Else
        Return cSyncDBAccess.ControlValueSet(ItemName, CInt(NewValue), OriginalValue, NetUserId)
    End Select
  End Function

  ''' <summary>The database's "DatabaseGUID" control value; made and stored when missing and CreateIfMissing.</summary>
  Public Function GetDatabaseGUID(Optional ByVal CreateIfMissing As Boolean = True) As String
    Dim Value As String = cSyncDBAccess.ControlValueGet("DatabaseGUID", "")
    If (Value Is Nothing OrElse Value.Length = 0 OrElse New Guid(Value) = Guid.Empty) AndAlso CreateIfMissing Then
      Value = Guid.NewGuid.ToString
      cSyncDBAccess.ControlValueSet("DatabaseGUID", Value)
    End If
    If String.IsNullOrEmpty(Value) Then Value = Guid.Empty.ToString
    Return Value
  End Function

  ''' <summary>Reads the options a program takes from the database: log levels and UI tracing.</summary>
  Public Sub SyncOptionsGet()
    LogEventFilter = CType(cSyncDBAccess.ControlValueGet("JobLogLevel", CInt(LogEventFilter)), EventSeverity)
    NTLogLevel = CType(cSyncDBAccess.ControlValueGet("NTLogLevel", CInt(NTLogLevel)), EventSeverity)
    AlertThreshold = CType(cSyncDBAccess.ControlValueGet("AlertThreshold", CInt(AlertThreshold)), EventSeverity)
    OptTraceUserInterface = cSyncDBAccess.ControlValueGet("TraceUserInterface", False)
    OptUITraceFolder = cSyncDBAccess.ControlValueGet("UITraceFolder", "")
  End Sub
#End Region

  ''' <summary>
  ''' The folder and name prefix of the busy lock files ("_R" or "_S" and the id follow), in the
  ''' product's shared data folder; the folder is made when missing (and CreateFolder).
  ''' </summary>
  Public Function LockPathBasePath(Optional ByVal CreateFolder As Boolean = True) As String
    Dim Folder As String = Path.Combine(cMELRADEX.SharedDataFolderForProductVersion, "Locks")
    If CreateFolder OrElse Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
    Return Path.Combine(Folder, "SyncBusy")
  End Function

  ''' <summary>Readable name of a rule method (with its archive form where the job has archive roots).</summary>
  Public Function MethodName(ByVal Method As RuleMethods, Optional ByVal HasArchiveRoots As Boolean = False) As String
    Dim Name As String = [Enum].GetName(GetType(RuleMethods), Method)
    If Name Is Nothing Then Name = CInt(Method).ToString
    If HasArchiveRoots AndAlso Method <> RuleMethods.Archive AndAlso Method <> RuleMethods.Archive_Filter Then Name &= " + Archive"
    Return Name
  End Function

  ''' <summary>Number of root paths of a relation that are monitored (RootPaths.EnableMonitoring set).</summary>
  Public Function NumPathsMonitoredByRelation(ByVal RelationId As Integer) As Integer
    Dim Result As Object = Nothing
    cADONet.ExecuteCmd("SELECT COUNT(*) FROM RootPaths WHERE RelationId = @RelationId AND EnableMonitoring <> 0", CommandType.Text, 600,
                       New Object() {RelationId}, New String() {"@RelationId"}, Result, True)
    Return If(Result Is Nothing OrElse IsDBNull(Result), 0, CInt(Result))
  End Function

  ''' <summary>
  ''' After a run of a schedule: a repeating schedule (RepeatInterval, in days) gets its next
  ''' execution moved past now, and the entry that says so is handed back for the log.
  ''' </summary>
  Public Sub Reschedule(ByRef Severity As EventSeverity, ByRef Category As EventCategory, ByRef EntryText As String,
                        ByVal SchedulesRow As SyncDBLib.DBTables.SchedulesRow, ByVal FromJob As Boolean, ByVal Forced As Boolean)
    With SchedulesRow
      If .RepeatInterval > 0 AndAlso .NextExecution <= DateTime.UtcNow Then
        Dim NextExecution As Date = .NextExecution
        Do While NextExecution <= DateTime.UtcNow
          NextExecution = NextExecution.AddDays(.RepeatInterval)
        Loop
        .NextExecution = NextExecution
        Severity = EventSeverity.Event_JobSum
        Category = EventCategory.JobStart
        EntryText = String.Format("Schedule {0} next runs at {1:g} (UTC).", .ScheduleName, NextExecution)
      End If
    End With
  End Sub

  ''' <summary>Text cut to a column's length (a column without a length takes it whole).</summary>
  Private Shared Function Fit(ByVal Text As String, ByVal Column As DataColumn) As String
    If Text Is Nothing Then Return ""
    Return If(Column.MaxLength < 0 OrElse Text.Length <= Column.MaxLength, Text, Text.Substring(0, Column.MaxLength))
  End Function

  ''' <summary>What is left of a text past a column's length (for its second column).</summary>
  Private Shared Function Rest(ByVal Text As String, ByVal Column As DataColumn) As String
    If Text Is Nothing OrElse Column.MaxLength < 0 OrElse Text.Length <= Column.MaxLength Then Return ""
    Return Text.Substring(Column.MaxLength)
  End Function

  ''' <summary>Starts a program (its path and arguments in one command line) without waiting for it.</summary>
  Public Sub AsyncShell(ByVal CommandLine As String)
    Shell(CommandLine, AppWinStyle.NormalFocus, False)
  End Sub

  ''' <summary>Opens the job log viewer (SyncLog, beside this program) with the given arguments, e.g. "/X42 " for execution 42.</summary>
  Public Sub ShowJobLog(ByVal Arguments As String)
    AsyncShell(ControlChars.Quote & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyncLog.exe") & ControlChars.Quote & " " & Arguments)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    If m_LocalDBAccess AndAlso cSyncDBAccess IsNot Nothing Then cSyncDBAccess.Dispose()
    cSyncDBAccess = Nothing
    GC.SuppressFinalize(Me)
  End Sub
End Class
