Namespace SyncFilesRoot
Partial Class FSPIHidden
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents FdaSQLRelationRoots As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Friend WithEvents FdaSQLSchedules As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents FdaSQLAgentLogons As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand3 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlSelectCommand4 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand4 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand4 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand4 As System.Data.SqlClient.SqlCommand
    Friend WithEvents FdaSQLQueue As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand5 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand5 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand5 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand5 As System.Data.SqlClient.SqlCommand
    Friend WithEvents FdaSQLNodes As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand6 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand6 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand6 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand6 As System.Data.SqlClient.SqlCommand
    Friend WithEvents FdaSQLFileActions As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand7 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand7 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand7 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand7 As System.Data.SqlClient.SqlCommand
    Friend WithEvents FdaSQLFileHistory As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand8 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlConnection2 As System.Data.SqlClient.SqlConnection
    Friend WithEvents SqlInsertCommand8 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand8 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand8 As System.Data.SqlClient.SqlCommand
    Friend WithEvents FdaSQLSPI_Control As System.Data.SqlClient.SqlDataAdapter

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FSPIHidden))
        Me.FdaSQLRelationRoots = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlConnection2 = New System.Data.SqlClient.SqlConnection()
        Me.SqlInsertCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
        Me.FdaSQLSchedules = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLAgentLogons = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand3 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.SqlDeleteCommand4 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLQueue = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlSelectCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.SqlDeleteCommand5 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLNodes = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlSelectCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.SqlDeleteCommand6 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLFileActions = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlSelectCommand7 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand7 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand7 = New System.Data.SqlClient.SqlCommand()
        Me.SqlDeleteCommand7 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLFileHistory = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlSelectCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.SqlDeleteCommand8 = New System.Data.SqlClient.SqlCommand()
        Me.FdaSQLSPI_Control = New System.Data.SqlClient.SqlDataAdapter()
        Me.SuspendLayout()
        '
        'FdaSQLRelationRoots
        '
        Me.FdaSQLRelationRoots.DeleteCommand = Me.SqlDeleteCommand1
        Me.FdaSQLRelationRoots.InsertCommand = Me.SqlInsertCommand1
        Me.FdaSQLRelationRoots.SelectCommand = Me.SqlSelectCommand1
        Me.FdaSQLRelationRoots.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "RelationRoots", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("BusyAgentId", "BusyAgentId"), New System.Data.Common.DataColumnMapping("BusyExecId", "BusyExecId"), New System.Data.Common.DataColumnMapping("BusyMachine", "BusyMachine"), New System.Data.Common.DataColumnMapping("BusyProcessId", "BusyProcessId"), New System.Data.Common.DataColumnMapping("BusyScheduleId", "BusyScheduleId"), New System.Data.Common.DataColumnMapping("Compression", "Compression"), New System.Data.Common.DataColumnMapping("DesktopFolderId", "DesktopFolderId"), New System.Data.Common.DataColumnMapping("Encryption", "Encryption"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("LastAlterDate", "LastAlterDate"), New System.Data.Common.DataColumnMapping("LastAlterUser", "LastAlterUser"), New System.Data.Common.DataColumnMapping("LastBlocksize", "LastBlocksize"), New System.Data.Common.DataColumnMapping("LastBytesPerSecond", "LastBytesPerSecond"), New System.Data.Common.DataColumnMapping("LastCompleted", "LastCompleted"), New System.Data.Common.DataColumnMapping("LastDuration", "LastDuration"), New System.Data.Common.DataColumnMapping("LastExecuted", "LastExecuted"), New System.Data.Common.DataColumnMapping("LastNumFiles", "LastNumFiles"), New System.Data.Common.DataColumnMapping("LastNumScanned", "LastNumScanned"), New System.Data.Common.DataColumnMapping("LastScheduleId", "LastScheduleId"), New System.Data.Common.DataColumnMapping("MaxDeletesCancel", "MaxDeletesCancel"), New System.Data.Common.DataColumnMapping("MaxDeletesWarning", "MaxDeletesWarning"), New System.Data.Common.DataColumnMapping("NextFileId", "NextFileId"), New System.Data.Common.DataColumnMapping("NextNodeId", "NextNodeId"), New System.Data.Common.DataColumnMapping("NextSecurityId", "NextSecurityId"), New System.Data.Common.DataColumnMapping("PriorityId", "PriorityId"), New System.Data.Common.DataColumnMapping("RelationDesc", "RelationDesc"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RelationName", "RelationName"), New System.Data.Common.DataColumnMapping("RetryFileCount", "RetryFileCount"), New System.Data.Common.DataColumnMapping("RetryFileWait", "RetryFileWait"), New System.Data.Common.DataColumnMapping("ScanSecurDate", "ScanSecurDate"), New System.Data.Common.DataColumnMapping("SchedulerUsed", "SchedulerUsed"), New System.Data.Common.DataColumnMapping("UserId", "UserId")})})
        Me.FdaSQLRelationRoots.UpdateCommand = Me.SqlUpdateCommand1
        '
        'SqlDeleteCommand1
        '
        Me.SqlDeleteCommand1.CommandText = "DELETE FROM RelationRoots" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WHERE        (RelationId = @Original_RelationId)"
        Me.SqlDeleteCommand1.Connection = Me.SqlConnection2
        Me.SqlDeleteCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlConnection2
        '
        Me.SqlConnection2.ConnectionString = "Data Source=dbserver.example;Initial Catalog=SureSync;Integrated Security=True"
        Me.SqlConnection2.FireInfoMessageEventOnUserErrors = False
        '
        'SqlInsertCommand1
        '
        Me.SqlInsertCommand1.CommandText = resources.GetString("SqlInsertCommand1.CommandText")
        Me.SqlInsertCommand1.Connection = Me.SqlConnection2
        Me.SqlInsertCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 254, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyExecId", System.Data.SqlDbType.Int, 4, "BusyExecId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 254, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 4, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@BusyScheduleId", System.Data.SqlDbType.Int, 4, "BusyScheduleId"), New System.Data.SqlClient.SqlParameter("@Compression", System.Data.SqlDbType.Int, 4, "Compression"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 4, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@Encryption", System.Data.SqlDbType.Int, 4, "Encryption"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@LastAlterDate", System.Data.SqlDbType.DateTime, 8, "LastAlterDate"), New System.Data.SqlClient.SqlParameter("@LastAlterUser", System.Data.SqlDbType.NVarChar, 254, "LastAlterUser"), New System.Data.SqlClient.SqlParameter("@LastBlocksize", System.Data.SqlDbType.Int, 4, "LastBlocksize"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 8, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 8, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 8, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastExecuted", System.Data.SqlDbType.DateTime, 8, "LastExecuted"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 4, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumScanned", System.Data.SqlDbType.Int, 4, "LastNumScanned"), New System.Data.SqlClient.SqlParameter("@LastScheduleId", System.Data.SqlDbType.Int, 4, "LastScheduleId"), New System.Data.SqlClient.SqlParameter("@MaxDeletesCancel", System.Data.SqlDbType.Int, 4, "MaxDeletesCancel"), New System.Data.SqlClient.SqlParameter("@MaxDeletesWarning", System.Data.SqlDbType.Int, 4, "MaxDeletesWarning"), New System.Data.SqlClient.SqlParameter("@NextFileId", System.Data.SqlDbType.Int, 4, "NextFileId"), New System.Data.SqlClient.SqlParameter("@NextNodeId", System.Data.SqlDbType.Int, 4, "NextNodeId"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 4, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 4, "PriorityId"), New System.Data.SqlClient.SqlParameter("@RelationDesc", System.Data.SqlDbType.NText, 1073741823, "RelationDesc"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 4, "RelationId"), New System.Data.SqlClient.SqlParameter("@RelationName", System.Data.SqlDbType.NVarChar, 254, "RelationName"), New System.Data.SqlClient.SqlParameter("@RetryFileCount", System.Data.SqlDbType.SmallInt, 2, "RetryFileCount"), New System.Data.SqlClient.SqlParameter("@RetryFileWait", System.Data.SqlDbType.Float, 8, "RetryFileWait"), New System.Data.SqlClient.SqlParameter("@ScanSecurDate", System.Data.SqlDbType.DateTime, 8, "ScanSecurDate"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 254, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 254, "UserId"), New System.Data.SqlClient.SqlParameter("@LastFullScanDate", System.Data.SqlDbType.DateTime, 8, "LastFullScanDate"), New System.Data.SqlClient.SqlParameter("@LastFullScanDuration", System.Data.SqlDbType.Float, 8, "LastFullScanDuration"), New System.Data.SqlClient.SqlParameter("@LastFullScanFiles", System.Data.SqlDbType.Int, 4, "LastFullScanFiles")})
        '
        'SqlSelectCommand1
        '
        Me.SqlSelectCommand1.CommandText = resources.GetString("SqlSelectCommand1.CommandText")
        Me.SqlSelectCommand1.Connection = Me.SqlConnection2
        '
        'SqlUpdateCommand1
        '
        Me.SqlUpdateCommand1.CommandText = resources.GetString("SqlUpdateCommand1.CommandText")
        Me.SqlUpdateCommand1.Connection = Me.SqlConnection2
        Me.SqlUpdateCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 254, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyExecId", System.Data.SqlDbType.Int, 4, "BusyExecId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 254, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 4, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@BusyScheduleId", System.Data.SqlDbType.Int, 4, "BusyScheduleId"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@LastBlocksize", System.Data.SqlDbType.Int, 4, "LastBlocksize"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 8, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 8, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 8, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastExecuted", System.Data.SqlDbType.DateTime, 8, "LastExecuted"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 4, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumScanned", System.Data.SqlDbType.Int, 4, "LastNumScanned"), New System.Data.SqlClient.SqlParameter("@LastScheduleId", System.Data.SqlDbType.Int, 4, "LastScheduleId"), New System.Data.SqlClient.SqlParameter("@NextFileId", System.Data.SqlDbType.Int, 4, "NextFileId"), New System.Data.SqlClient.SqlParameter("@NextNodeId", System.Data.SqlDbType.Int, 4, "NextNodeId"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 4, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@ScanSecurDate", System.Data.SqlDbType.DateTime, 8, "ScanSecurDate"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 254, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@LastFullScanDate", System.Data.SqlDbType.DateTime, 8, "LastFullScanDate"), New System.Data.SqlClient.SqlParameter("@LastFullScanDuration", System.Data.SqlDbType.Float, 8, "LastFullScanDuration"), New System.Data.SqlClient.SqlParameter("@LastFullScanFiles", System.Data.SqlDbType.Int, 4, "LastFullScanFiles"), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlConnection1
        '
        Me.SqlConnection1.ConnectionString = "Data Source=dbserver.example;Initial Catalog=SureSync;Integrated Security=True"
        Me.SqlConnection1.FireInfoMessageEventOnUserErrors = False
        '
        'FdaSQLSchedules
        '
        Me.FdaSQLSchedules.DeleteCommand = Me.SqlDeleteCommand2
        Me.FdaSQLSchedules.InsertCommand = Me.SqlInsertCommand2
        Me.FdaSQLSchedules.SelectCommand = Me.SqlSelectCommand2
        Me.FdaSQLSchedules.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "Schedules", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlertThreshold", "AlertThreshold"), New System.Data.Common.DataColumnMapping("AlertUserId", "AlertUserId"), New System.Data.Common.DataColumnMapping("BusyAgentId", "BusyAgentId"), New System.Data.Common.DataColumnMapping("BusyMachine", "BusyMachine"), New System.Data.Common.DataColumnMapping("BusyProcessId", "BusyProcessId"), New System.Data.Common.DataColumnMapping("Days", "Days"), New System.Data.Common.DataColumnMapping("Description", "Description"), New System.Data.Common.DataColumnMapping("DesktopFolderId", "DesktopFolderId"), New System.Data.Common.DataColumnMapping("EventLogLevel", "EventLogLevel"), New System.Data.Common.DataColumnMapping("ExecId", "ExecId"), New System.Data.Common.DataColumnMapping("FailCount", "FailCount"), New System.Data.Common.DataColumnMapping("FilterFileSize", "FilterFileSize"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("LastAlterDate", "LastAlterDate"), New System.Data.Common.DataColumnMapping("LastAlterUser", "LastAlterUser"), New System.Data.Common.DataColumnMapping("LastBytesPerSecond", "LastBytesPerSecond"), New System.Data.Common.DataColumnMapping("LastCompleted", "LastCompleted"), New System.Data.Common.DataColumnMapping("LastDuration", "LastDuration"), New System.Data.Common.DataColumnMapping("LastNumFiles", "LastNumFiles"), New System.Data.Common.DataColumnMapping("LastNumFilesScanned", "LastNumFilesScanned"), New System.Data.Common.DataColumnMapping("LastStarted", "LastStarted"), New System.Data.Common.DataColumnMapping("LoggingLevel", "LoggingLevel"), New System.Data.Common.DataColumnMapping("LogPath", "LogPath"), New System.Data.Common.DataColumnMapping("MaxErrorForScript", "MaxErrorForScript"), New System.Data.Common.DataColumnMapping("Months", "Months"), New System.Data.Common.DataColumnMapping("NextExecution", "NextExecution"), New System.Data.Common.DataColumnMapping("NextSchedExec", "NextSchedExec"), New System.Data.Common.DataColumnMapping("NextSecurityId", "NextSecurityId"), New System.Data.Common.DataColumnMapping("PriorityId", "PriorityId"), New System.Data.Common.DataColumnMapping("Repeat", "Repeat"), New System.Data.Common.DataColumnMapping("RepeatInterval", "RepeatInterval"), New System.Data.Common.DataColumnMapping("RepeatUntil", "RepeatUntil"), New System.Data.Common.DataColumnMapping("RetryCount", "RetryCount"), New System.Data.Common.DataColumnMapping("RetryWait", "RetryWait"), New System.Data.Common.DataColumnMapping("RunTime", "RunTime"), New System.Data.Common.DataColumnMapping("SchedInterval", "SchedInterval"), New System.Data.Common.DataColumnMapping("SchedServer", "SchedServer"), New System.Data.Common.DataColumnMapping("ScheduleId", "ScheduleId"), New System.Data.Common.DataColumnMapping("ScheduleName", "ScheduleName"), New System.Data.Common.DataColumnMapping("SchedulerUsed", "SchedulerUsed"), New System.Data.Common.DataColumnMapping("ScheduleType", "ScheduleType"), New System.Data.Common.DataColumnMapping("ScriptOnFinish", "ScriptOnFinish"), New System.Data.Common.DataColumnMapping("ScriptOnStart", "ScriptOnStart"), New System.Data.Common.DataColumnMapping("ScriptWait", "ScriptWait"), New System.Data.Common.DataColumnMapping("StatsResetInterval", "StatsResetInterval"), New System.Data.Common.DataColumnMapping("Status", "Status"), New System.Data.Common.DataColumnMapping("Terminate", "Terminate"), New System.Data.Common.DataColumnMapping("UserId", "UserId"), New System.Data.Common.DataColumnMapping("Weekdays", "Weekdays"), New System.Data.Common.DataColumnMapping("Weeks", "Weeks")})})
        Me.FdaSQLSchedules.UpdateCommand = Me.SqlUpdateCommand2
        '
        'SqlDeleteCommand2
        '
        Me.SqlDeleteCommand2.CommandText = "DELETE FROM Schedules WHERE (ScheduleId = @Original_ScheduleId)"
        Me.SqlDeleteCommand2.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand2
        '
        Me.SqlInsertCommand2.CommandText = resources.GetString("SqlInsertCommand2.CommandText")
        Me.SqlInsertCommand2.Connection = Me.SqlConnection1
        Me.SqlInsertCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlertThreshold", System.Data.SqlDbType.SmallInt, 2, "AlertThreshold"), New System.Data.SqlClient.SqlParameter("@AlertUserId", System.Data.SqlDbType.NVarChar, 254, "AlertUserId"), New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 254, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 255, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 4, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@Days", System.Data.SqlDbType.NVarChar, 32, "Days"), New System.Data.SqlClient.SqlParameter("@Description", System.Data.SqlDbType.NVarChar, 1073741823, "Description"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 4, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@EventLogLevel", System.Data.SqlDbType.SmallInt, 2, "EventLogLevel"), New System.Data.SqlClient.SqlParameter("@ExecId", System.Data.SqlDbType.Int, 4, "ExecId"), New System.Data.SqlClient.SqlParameter("@FailCount", System.Data.SqlDbType.SmallInt, 2, "FailCount"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 8, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@LastAlterDate", System.Data.SqlDbType.DateTime, 8, "LastAlterDate"), New System.Data.SqlClient.SqlParameter("@LastAlterUser", System.Data.SqlDbType.NVarChar, 255, "LastAlterUser"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 8, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 8, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 8, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 4, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumFilesScanned", System.Data.SqlDbType.Int, 4, "LastNumFilesScanned"), New System.Data.SqlClient.SqlParameter("@LastStarted", System.Data.SqlDbType.DateTime, 8, "LastStarted"), New System.Data.SqlClient.SqlParameter("@LoggingLevel", System.Data.SqlDbType.SmallInt, 2, "LoggingLevel"), New System.Data.SqlClient.SqlParameter("@LogPath", System.Data.SqlDbType.NVarChar, 255, "LogPath"), New System.Data.SqlClient.SqlParameter("@MaxErrorForScript", System.Data.SqlDbType.SmallInt, 2, "MaxErrorForScript"), New System.Data.SqlClient.SqlParameter("@Months", System.Data.SqlDbType.NVarChar, 12, "Months"), New System.Data.SqlClient.SqlParameter("@NextExecution", System.Data.SqlDbType.DateTime, 8, "NextExecution"), New System.Data.SqlClient.SqlParameter("@NextSchedExec", System.Data.SqlDbType.DateTime, 8, "NextSchedExec"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 4, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 4, "PriorityId"), New System.Data.SqlClient.SqlParameter("@Repeat", System.Data.SqlDbType.TinyInt, 1, "Repeat"), New System.Data.SqlClient.SqlParameter("@RepeatInterval", System.Data.SqlDbType.Float, 8, "RepeatInterval"), New System.Data.SqlClient.SqlParameter("@RepeatUntil", System.Data.SqlDbType.Float, 8, "RepeatUntil"), New System.Data.SqlClient.SqlParameter("@RetryCount", System.Data.SqlDbType.SmallInt, 2, "RetryCount"), New System.Data.SqlClient.SqlParameter("@RetryWait", System.Data.SqlDbType.Float, 8, "RetryWait"), New System.Data.SqlClient.SqlParameter("@RunTime", System.Data.SqlDbType.Float, 8, "RunTime"), New System.Data.SqlClient.SqlParameter("@SchedInterval", System.Data.SqlDbType.TinyInt, 1, "SchedInterval"), New System.Data.SqlClient.SqlParameter("@SchedServer", System.Data.SqlDbType.NVarChar, 255, "SchedServer"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 4, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@ScheduleName", System.Data.SqlDbType.NVarChar, 254, "ScheduleName"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 255, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@ScheduleType", System.Data.SqlDbType.TinyInt, 1, "ScheduleType"), New System.Data.SqlClient.SqlParameter("@ScriptOnFinish", System.Data.SqlDbType.NVarChar, 255, "ScriptOnFinish"), New System.Data.SqlClient.SqlParameter("@ScriptOnStart", System.Data.SqlDbType.NVarChar, 255, "ScriptOnStart"), New System.Data.SqlClient.SqlParameter("@ScriptWait", System.Data.SqlDbType.Float, 8, "ScriptWait"), New System.Data.SqlClient.SqlParameter("@StatsResetInterval", System.Data.SqlDbType.Float, 8, "StatsResetInterval"), New System.Data.SqlClient.SqlParameter("@Status", System.Data.SqlDbType.NVarChar, 1, "Status"), New System.Data.SqlClient.SqlParameter("@Terminate", System.Data.SqlDbType.DateTime, 8, "Terminate"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 254, "UserId"), New System.Data.SqlClient.SqlParameter("@Weekdays", System.Data.SqlDbType.NVarChar, 7, "Weekdays"), New System.Data.SqlClient.SqlParameter("@Weeks", System.Data.SqlDbType.NVarChar, 5, "Weeks")})
        '
        'SqlSelectCommand2
        '
        Me.SqlSelectCommand2.CommandText = resources.GetString("SqlSelectCommand2.CommandText")
        Me.SqlSelectCommand2.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand2
        '
        Me.SqlUpdateCommand2.CommandText = resources.GetString("SqlUpdateCommand2.CommandText")
        Me.SqlUpdateCommand2.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 254, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 254, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 4, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@ExecId", System.Data.SqlDbType.Int, 4, "ExecId"), New System.Data.SqlClient.SqlParameter("@FailCount", System.Data.SqlDbType.SmallInt, 2, "FailCount"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 8, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 8, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 8, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 4, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumFilesScanned", System.Data.SqlDbType.Int, 4, "LastNumFilesScanned"), New System.Data.SqlClient.SqlParameter("@LastStarted", System.Data.SqlDbType.DateTime, 8, "LastStarted"), New System.Data.SqlClient.SqlParameter("@NextExecution", System.Data.SqlDbType.DateTime, 8, "NextExecution"), New System.Data.SqlClient.SqlParameter("@NextSchedExec", System.Data.SqlDbType.DateTime, 8, "NextSchedExec"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 254, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@Status", System.Data.SqlDbType.NVarChar, 1, "Status"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 254, "UserId"), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_ExecId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ExecId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_NextExecution", System.Data.SqlDbType.DateTime, 8, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "NextExecution", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Status", System.Data.SqlDbType.NVarChar, 1, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Status", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_NextSchedExec", System.Data.SqlDbType.DateTime, 8, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "NextSchedExec", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLAgentLogons
        '
        Me.FdaSQLAgentLogons.DeleteCommand = Me.SqlDeleteCommand3
        Me.FdaSQLAgentLogons.InsertCommand = Me.SqlInsertCommand3
        Me.FdaSQLAgentLogons.SelectCommand = Me.SqlSelectCommand3
        Me.FdaSQLAgentLogons.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "AgentLogons", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AgentGUID", "AgentGUID"), New System.Data.Common.DataColumnMapping("AgentIPAddr", "AgentIPAddr"), New System.Data.Common.DataColumnMapping("AgentPgmID", "AgentPgmID"), New System.Data.Common.DataColumnMapping("AgentPort", "AgentPort"), New System.Data.Common.DataColumnMapping("Computer", "Computer"), New System.Data.Common.DataColumnMapping("ExecId", "ExecId"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("Logoff", "Logoff"), New System.Data.Common.DataColumnMapping("Logon", "Logon")})})
        Me.FdaSQLAgentLogons.UpdateCommand = Me.SqlUpdateCommand3
        '
        'SqlDeleteCommand3
        '
        Me.SqlDeleteCommand3.CommandText = "DELETE FROM AgentLogons WHERE (AgentGUID = @Original_AgentGUID) AND (AgentPgmID " & _
            "= @Original_AgentPgmID) AND (Computer = @Original_Computer)"
        Me.SqlDeleteCommand3.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand3.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_AgentGUID", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "AgentGUID", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_AgentPgmID", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "AgentPgmID", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Computer", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Computer", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand3
        '
        Me.SqlInsertCommand3.CommandText = resources.GetString("SqlInsertCommand3.CommandText")
        Me.SqlInsertCommand3.Connection = Me.SqlConnection1
        Me.SqlInsertCommand3.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AgentGUID", System.Data.SqlDbType.NVarChar, 254, "AgentGUID"), New System.Data.SqlClient.SqlParameter("@AgentIPAddr", System.Data.SqlDbType.NVarChar, 50, "AgentIPAddr"), New System.Data.SqlClient.SqlParameter("@AgentPgmID", System.Data.SqlDbType.Int, 4, "AgentPgmID"), New System.Data.SqlClient.SqlParameter("@AgentPort", System.Data.SqlDbType.Int, 4, "AgentPort"), New System.Data.SqlClient.SqlParameter("@Computer", System.Data.SqlDbType.NVarChar, 254, "Computer"), New System.Data.SqlClient.SqlParameter("@ExecId", System.Data.SqlDbType.Int, 4, "ExecId"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@Logoff", System.Data.SqlDbType.DateTime, 8, "Logoff"), New System.Data.SqlClient.SqlParameter("@Logon", System.Data.SqlDbType.DateTime, 8, "Logon")})
        '
        'SqlSelectCommand3
        '
        Me.SqlSelectCommand3.CommandText = "SELECT AgentGUID, AgentIPAddr, AgentPgmID, AgentPort, Computer, ExecId, Flags, L" & _
            "ogoff, Logon FROM AgentLogons"
        Me.SqlSelectCommand3.Connection = Me.SqlConnection1
        '
        'SqlUpdateCommand3
        '
        Me.SqlUpdateCommand3.CommandText = resources.GetString("SqlUpdateCommand3.CommandText")
        Me.SqlUpdateCommand3.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand3.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AgentGUID", System.Data.SqlDbType.NVarChar, 254, "AgentGUID"), New System.Data.SqlClient.SqlParameter("@AgentIPAddr", System.Data.SqlDbType.NVarChar, 50, "AgentIPAddr"), New System.Data.SqlClient.SqlParameter("@AgentPgmID", System.Data.SqlDbType.Int, 4, "AgentPgmID"), New System.Data.SqlClient.SqlParameter("@AgentPort", System.Data.SqlDbType.Int, 4, "AgentPort"), New System.Data.SqlClient.SqlParameter("@Computer", System.Data.SqlDbType.NVarChar, 254, "Computer"), New System.Data.SqlClient.SqlParameter("@ExecId", System.Data.SqlDbType.Int, 4, "ExecId"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@Logoff", System.Data.SqlDbType.DateTime, 8, "Logoff"), New System.Data.SqlClient.SqlParameter("@Logon", System.Data.SqlDbType.DateTime, 8, "Logon"), New System.Data.SqlClient.SqlParameter("@Original_AgentGUID", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "AgentGUID", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_AgentPgmID", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "AgentPgmID", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Computer", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Computer", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlSelectCommand4
        '
        Me.SqlSelectCommand4.CommandText = "SELECT    *" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM         Queue"
        Me.SqlSelectCommand4.Connection = Me.SqlConnection2
        '
        'SqlInsertCommand4
        '
        Me.SqlInsertCommand4.CommandText = resources.GetString("SqlInsertCommand4.CommandText")
        Me.SqlInsertCommand4.Connection = Me.SqlConnection2
        Me.SqlInsertCommand4.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@EventType", System.Data.SqlDbType.SmallInt, 2, "EventType"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@QID", System.Data.SqlDbType.NVarChar, 50, "QID"), New System.Data.SqlClient.SqlParameter("@QItemSubPath", System.Data.SqlDbType.NVarChar, 400, "QItemSubPath"), New System.Data.SqlClient.SqlParameter("@QItemSubPath2", System.Data.SqlDbType.NVarChar, 254, "QItemSubPath2"), New System.Data.SqlClient.SqlParameter("@QItemSubPath3", System.Data.SqlDbType.NVarChar, 254, "QItemSubPath3"), New System.Data.SqlClient.SqlParameter("@QItemSubPath4", System.Data.SqlDbType.NVarChar, 254, "QItemSubPath4"), New System.Data.SqlClient.SqlParameter("@QRunTime", System.Data.SqlDbType.DateTime, 8, "QRunTime"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 4, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootIdx", System.Data.SqlDbType.SmallInt, 2, "RootIdx"), New System.Data.SqlClient.SqlParameter("@FileRetries", System.Data.SqlDbType.Int, 4, "FileRetries"), New System.Data.SqlClient.SqlParameter("@OpenRetries", System.Data.SqlDbType.Int, 4, "OpenRetries")})
        '
        'SqlUpdateCommand4
        '
        Me.SqlUpdateCommand4.CommandText = resources.GetString("SqlUpdateCommand4.CommandText")
        Me.SqlUpdateCommand4.Connection = Me.SqlConnection2
        Me.SqlUpdateCommand4.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@EventType", System.Data.SqlDbType.SmallInt, 2, "EventType"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@QID", System.Data.SqlDbType.NVarChar, 50, "QID"), New System.Data.SqlClient.SqlParameter("@QItemSubPath", System.Data.SqlDbType.NVarChar, 400, "QItemSubPath"), New System.Data.SqlClient.SqlParameter("@QItemSubPath2", System.Data.SqlDbType.NVarChar, 254, "QItemSubPath2"), New System.Data.SqlClient.SqlParameter("@QItemSubPath3", System.Data.SqlDbType.NVarChar, 254, "QItemSubPath3"), New System.Data.SqlClient.SqlParameter("@QItemSubPath4", System.Data.SqlDbType.NVarChar, 254, "QItemSubPath4"), New System.Data.SqlClient.SqlParameter("@QRunTime", System.Data.SqlDbType.DateTime, 8, "QRunTime"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 4, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootIdx", System.Data.SqlDbType.SmallInt, 2, "RootIdx"), New System.Data.SqlClient.SqlParameter("@FileRetries", System.Data.SqlDbType.Int, 4, "FileRetries"), New System.Data.SqlClient.SqlParameter("@OpenRetries", System.Data.SqlDbType.Int, 4, "OpenRetries"), New System.Data.SqlClient.SqlParameter("@Original_QID", System.Data.SqlDbType.NVarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "QID", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlDeleteCommand4
        '
        Me.SqlDeleteCommand4.CommandText = "DELETE FROM Queue" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WHERE        (QID = @Original_QID)"
        Me.SqlDeleteCommand4.Connection = Me.SqlConnection2
        Me.SqlDeleteCommand4.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_QID", System.Data.SqlDbType.NVarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "QID", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLQueue
        '
        Me.FdaSQLQueue.DeleteCommand = Me.SqlDeleteCommand4
        Me.FdaSQLQueue.InsertCommand = Me.SqlInsertCommand4
        Me.FdaSQLQueue.SelectCommand = Me.SqlSelectCommand4
        Me.FdaSQLQueue.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "Queue", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("EventType", "EventType"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("QID", "QID"), New System.Data.Common.DataColumnMapping("QItemSubPath", "QItemSubPath"), New System.Data.Common.DataColumnMapping("QItemSubPath2", "QItemSubPath2"), New System.Data.Common.DataColumnMapping("QItemSubPath3", "QItemSubPath3"), New System.Data.Common.DataColumnMapping("QItemSubPath4", "QItemSubPath4"), New System.Data.Common.DataColumnMapping("QRunTime", "QRunTime"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RootIdx", "RootIdx")})})
        Me.FdaSQLQueue.UpdateCommand = Me.SqlUpdateCommand4
        '
        'SqlSelectCommand5
        '
        Me.SqlSelectCommand5.CommandText = "SELECT     Nodes.*" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM         Nodes"
        Me.SqlSelectCommand5.Connection = Me.SqlConnection1
        '
        'SqlInsertCommand5
        '
        Me.SqlInsertCommand5.CommandText = "INSERT INTO [Nodes] ([Flags], [NextArchiveThin], [NodeId], [NodeName], [ParentNo" & _
            "deId], [RelationId]) VALUES (@Flags, @NextArchiveThin, @NodeId, @NodeName, @Paren" & _
            "tNodeId, @RelationId)"
        Me.SqlInsertCommand5.Connection = Me.SqlConnection1
        Me.SqlInsertCommand5.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@NextArchiveThin", System.Data.SqlDbType.DateTime, 0, "NextArchiveThin"), New System.Data.SqlClient.SqlParameter("@NodeId", System.Data.SqlDbType.Int, 0, "NodeId"), New System.Data.SqlClient.SqlParameter("@NodeName", System.Data.SqlDbType.NVarChar, 0, "NodeName"), New System.Data.SqlClient.SqlParameter("@ParentNodeId", System.Data.SqlDbType.Int, 0, "ParentNodeId"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId")})
        '
        'SqlUpdateCommand5
        '
        Me.SqlUpdateCommand5.CommandText = resources.GetString("SqlUpdateCommand5.CommandText")
        Me.SqlUpdateCommand5.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand5.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@NextArchiveThin", System.Data.SqlDbType.DateTime, 8, "NextArchiveThin"), New System.Data.SqlClient.SqlParameter("@NodeId", System.Data.SqlDbType.Int, 4, "NodeId"), New System.Data.SqlClient.SqlParameter("@NodeName", System.Data.SqlDbType.NVarChar, 255, "NodeName"), New System.Data.SqlClient.SqlParameter("@ParentNodeId", System.Data.SqlDbType.Int, 4, "ParentNodeId"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 4, "RelationId"), New System.Data.SqlClient.SqlParameter("@Original_NodeId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "NodeId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlDeleteCommand5
        '
        Me.SqlDeleteCommand5.CommandText = "DELETE FROM Nodes" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WHERE     (NodeId = @Original_NodeId) AND (RelationId = @Original_Relatio" & _
            "nId)"
        Me.SqlDeleteCommand5.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand5.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_NodeId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "NodeId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLNodes
        '
        Me.FdaSQLNodes.DeleteCommand = Me.SqlDeleteCommand5
        Me.FdaSQLNodes.InsertCommand = Me.SqlInsertCommand5
        Me.FdaSQLNodes.SelectCommand = Me.SqlSelectCommand5
        Me.FdaSQLNodes.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "Nodes", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("NextArchiveThin", "NextArchiveThin"), New System.Data.Common.DataColumnMapping("NodeId", "NodeId"), New System.Data.Common.DataColumnMapping("NodeName", "NodeName"), New System.Data.Common.DataColumnMapping("ParentNodeId", "ParentNodeId"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId")})})
        Me.FdaSQLNodes.UpdateCommand = Me.SqlUpdateCommand5
        '
        'SqlSelectCommand6
        '
        Me.SqlSelectCommand6.CommandText = "SELECT     FileActions.*" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM         FileActions"
        Me.SqlSelectCommand6.Connection = Me.SqlConnection1
        '
        'SqlInsertCommand6
        '
        Me.SqlInsertCommand6.CommandText = resources.GetString("SqlInsertCommand6.CommandText")
        Me.SqlInsertCommand6.Connection = Me.SqlConnection1
        Me.SqlInsertCommand6.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@ArchiveVersion", System.Data.SqlDbType.Int, 0, "ArchiveVersion"), New System.Data.SqlClient.SqlParameter("@FileId", System.Data.SqlDbType.Int, 0, "FileId"), New System.Data.SqlClient.SqlParameter("@FileName", System.Data.SqlDbType.NVarChar, 0, "FileName"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@Method", System.Data.SqlDbType.TinyInt, 0, "Method"), New System.Data.SqlClient.SqlParameter("@NodeId", System.Data.SqlDbType.Int, 0, "NodeId"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 0, "RelationId"), New System.Data.SqlClient.SqlParameter("@RuleNumber", System.Data.SqlDbType.SmallInt, 0, "RuleNumber"), New System.Data.SqlClient.SqlParameter("@SaveHistory", System.Data.SqlDbType.Bit, 0, "SaveHistory")})
        '
        'SqlUpdateCommand6
        '
        Me.SqlUpdateCommand6.CommandText = resources.GetString("SqlUpdateCommand6.CommandText")
        Me.SqlUpdateCommand6.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand6.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@ArchiveVersion", System.Data.SqlDbType.Int, 4, "ArchiveVersion"), New System.Data.SqlClient.SqlParameter("@FileId", System.Data.SqlDbType.Int, 4, "FileId"), New System.Data.SqlClient.SqlParameter("@FileName", System.Data.SqlDbType.NVarChar, 400, "FileName"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@Method", System.Data.SqlDbType.TinyInt, 1, "Method"), New System.Data.SqlClient.SqlParameter("@NodeId", System.Data.SqlDbType.Int, 4, "NodeId"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 4, "RelationId"), New System.Data.SqlClient.SqlParameter("@RuleNumber", System.Data.SqlDbType.SmallInt, 2, "RuleNumber"), New System.Data.SqlClient.SqlParameter("@SaveHistory", System.Data.SqlDbType.Bit, 1, "SaveHistory"), New System.Data.SqlClient.SqlParameter("@Original_FileId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "FileId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlDeleteCommand6
        '
        Me.SqlDeleteCommand6.CommandText = "DELETE FROM FileActions" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WHERE        (FileId = " & _
            "@Original_FileId) AND (RelationId = @Original_RelationId)"
        Me.SqlDeleteCommand6.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand6.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_FileId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "FileId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLFileActions
        '
        Me.FdaSQLFileActions.DeleteCommand = Me.SqlDeleteCommand6
        Me.FdaSQLFileActions.InsertCommand = Me.SqlInsertCommand6
        Me.FdaSQLFileActions.SelectCommand = Me.SqlSelectCommand6
        Me.FdaSQLFileActions.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "FileActions", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("ArchiveVersion", "ArchiveVersion"), New System.Data.Common.DataColumnMapping("FileId", "FileId"), New System.Data.Common.DataColumnMapping("FileName", "FileName"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("Method", "Method"), New System.Data.Common.DataColumnMapping("NodeId", "NodeId"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RuleNumber", "RuleNumber"), New System.Data.Common.DataColumnMapping("SaveHistory", "SaveHistory")})})
        Me.FdaSQLFileActions.UpdateCommand = Me.SqlUpdateCommand6
        '
        'SqlSelectCommand7
        '
        Me.SqlSelectCommand7.CommandText = "SELECT     FileHistory.*" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM         FileHistory"
        Me.SqlSelectCommand7.Connection = Me.SqlConnection1
        '
        'SqlInsertCommand7
        '
        Me.SqlInsertCommand7.CommandText = resources.GetString("SqlInsertCommand7.CommandText")
        Me.SqlInsertCommand7.Connection = Me.SqlConnection1
        Me.SqlInsertCommand7.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.Money, 8, "AlterDate"), New System.Data.SqlClient.SqlParameter("@Attributes", System.Data.SqlDbType.Int, 4, "Attributes"), New System.Data.SqlClient.SqlParameter("@CreateDate", System.Data.SqlDbType.Money, 8, "CreateDate"), New System.Data.SqlClient.SqlParameter("@DirAction", System.Data.SqlDbType.TinyInt, 1, "DirAction"), New System.Data.SqlClient.SqlParameter("@FileAction", System.Data.SqlDbType.TinyInt, 1, "FileAction"), New System.Data.SqlClient.SqlParameter("@FileId", System.Data.SqlDbType.Int, 4, "FileId"), New System.Data.SqlClient.SqlParameter("@FileName", System.Data.SqlDbType.NVarChar, 4000, "FileName"), New System.Data.SqlClient.SqlParameter("@FileSize", System.Data.SqlDbType.Money, 8, "FileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@OrigAttr", System.Data.SqlDbType.Int, 4, "OrigAttr"), New System.Data.SqlClient.SqlParameter("@OrigDate", System.Data.SqlDbType.Money, 8, "OrigDate"), New System.Data.SqlClient.SqlParameter("@OrigDirAction", System.Data.SqlDbType.TinyInt, 1, "OrigDirAction"), New System.Data.SqlClient.SqlParameter("@OrigFileAction", System.Data.SqlDbType.TinyInt, 1, "OrigFileAction"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 4, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootNumber", System.Data.SqlDbType.SmallInt, 2, "RootNumber"), New System.Data.SqlClient.SqlParameter("@NodeId", System.Data.SqlDbType.Int, 4, "NodeId")})
        '
        'SqlUpdateCommand7
        '
        Me.SqlUpdateCommand7.CommandText = resources.GetString("SqlUpdateCommand7.CommandText")
        Me.SqlUpdateCommand7.Connection = Me.SqlConnection1
        Me.SqlUpdateCommand7.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlterDate", System.Data.SqlDbType.Money, 8, "AlterDate"), New System.Data.SqlClient.SqlParameter("@Attributes", System.Data.SqlDbType.Int, 4, "Attributes"), New System.Data.SqlClient.SqlParameter("@CreateDate", System.Data.SqlDbType.Money, 8, "CreateDate"), New System.Data.SqlClient.SqlParameter("@DirAction", System.Data.SqlDbType.TinyInt, 1, "DirAction"), New System.Data.SqlClient.SqlParameter("@FileAction", System.Data.SqlDbType.TinyInt, 1, "FileAction"), New System.Data.SqlClient.SqlParameter("@FileId", System.Data.SqlDbType.Int, 4, "FileId"), New System.Data.SqlClient.SqlParameter("@FileName", System.Data.SqlDbType.NVarChar, 4000, "FileName"), New System.Data.SqlClient.SqlParameter("@FileSize", System.Data.SqlDbType.Money, 8, "FileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@OrigAttr", System.Data.SqlDbType.Int, 4, "OrigAttr"), New System.Data.SqlClient.SqlParameter("@OrigDate", System.Data.SqlDbType.Money, 8, "OrigDate"), New System.Data.SqlClient.SqlParameter("@OrigDirAction", System.Data.SqlDbType.TinyInt, 1, "OrigDirAction"), New System.Data.SqlClient.SqlParameter("@OrigFileAction", System.Data.SqlDbType.TinyInt, 1, "OrigFileAction"), New System.Data.SqlClient.SqlParameter("@RelationId", System.Data.SqlDbType.Int, 4, "RelationId"), New System.Data.SqlClient.SqlParameter("@RootNumber", System.Data.SqlDbType.SmallInt, 2, "RootNumber"), New System.Data.SqlClient.SqlParameter("@NodeId", System.Data.SqlDbType.Int, 4, "NodeId"), New System.Data.SqlClient.SqlParameter("@Original_FileId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "FileId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RootNumber", System.Data.SqlDbType.SmallInt, 2, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RootNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlDeleteCommand7
        '
        Me.SqlDeleteCommand7.CommandText = "DELETE FROM FileHistory" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WHERE     (FileId = @Original_FileId) AND (RelationId = @Original_Relatio" & _
            "nId) AND (RootNumber = @Original_RootNumber)"
        Me.SqlDeleteCommand7.Connection = Me.SqlConnection1
        Me.SqlDeleteCommand7.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_FileId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "FileId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RelationId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RelationId", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_RootNumber", System.Data.SqlDbType.SmallInt, 2, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "RootNumber", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLFileHistory
        '
        Me.FdaSQLFileHistory.DeleteCommand = Me.SqlDeleteCommand7
        Me.FdaSQLFileHistory.InsertCommand = Me.SqlInsertCommand7
        Me.FdaSQLFileHistory.SelectCommand = Me.SqlSelectCommand7
        Me.FdaSQLFileHistory.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "FileHistory", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlterDate", "AlterDate"), New System.Data.Common.DataColumnMapping("Attributes", "Attributes"), New System.Data.Common.DataColumnMapping("CreateDate", "CreateDate"), New System.Data.Common.DataColumnMapping("DirAction", "DirAction"), New System.Data.Common.DataColumnMapping("FileAction", "FileAction"), New System.Data.Common.DataColumnMapping("FileId", "FileId"), New System.Data.Common.DataColumnMapping("FileName", "FileName"), New System.Data.Common.DataColumnMapping("FileSize", "FileSize"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("OrigAttr", "OrigAttr"), New System.Data.Common.DataColumnMapping("OrigDate", "OrigDate"), New System.Data.Common.DataColumnMapping("OrigDirAction", "OrigDirAction"), New System.Data.Common.DataColumnMapping("OrigFileAction", "OrigFileAction"), New System.Data.Common.DataColumnMapping("RelationId", "RelationId"), New System.Data.Common.DataColumnMapping("RootNumber", "RootNumber")})})
        Me.FdaSQLFileHistory.UpdateCommand = Me.SqlUpdateCommand7
        '
        'SqlSelectCommand8
        '
        Me.SqlSelectCommand8.CommandText = "SELECT     SPI_Control.*" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "FROM         SPI_Control"
        Me.SqlSelectCommand8.Connection = Me.SqlConnection2
        '
        'SqlInsertCommand8
        '
        Me.SqlInsertCommand8.CommandText = resources.GetString("SqlInsertCommand8.CommandText")
        Me.SqlInsertCommand8.Connection = Me.SqlConnection2
        Me.SqlInsertCommand8.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@CurrencyValue", System.Data.SqlDbType.Money, 0, "CurrencyValue"), New System.Data.SqlClient.SqlParameter("@DateValue", System.Data.SqlDbType.DateTime, 0, "DateValue"), New System.Data.SqlClient.SqlParameter("@FloatValue", System.Data.SqlDbType.Float, 0, "FloatValue"), New System.Data.SqlClient.SqlParameter("@IntegerValue", System.Data.SqlDbType.Int, 0, "IntegerValue"), New System.Data.SqlClient.SqlParameter("@ItemDescription", System.Data.SqlDbType.NVarChar, 0, "ItemDescription"), New System.Data.SqlClient.SqlParameter("@ItemName", System.Data.SqlDbType.NVarChar, 0, "ItemName"), New System.Data.SqlClient.SqlParameter("@LastAltered", System.Data.SqlDbType.DateTime, 0, "LastAltered"), New System.Data.SqlClient.SqlParameter("@LastUser", System.Data.SqlDbType.NVarChar, 0, "LastUser"), New System.Data.SqlClient.SqlParameter("@StringValue", System.Data.SqlDbType.NVarChar, 0, "StringValue")})
        '
        'SqlUpdateCommand8
        '
        Me.SqlUpdateCommand8.CommandText = resources.GetString("SqlUpdateCommand8.CommandText")
        Me.SqlUpdateCommand8.Connection = Me.SqlConnection2
        Me.SqlUpdateCommand8.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@CurrencyValue", System.Data.SqlDbType.Money, 8, "CurrencyValue"), New System.Data.SqlClient.SqlParameter("@DateValue", System.Data.SqlDbType.DateTime, 8, "DateValue"), New System.Data.SqlClient.SqlParameter("@FloatValue", System.Data.SqlDbType.Float, 8, "FloatValue"), New System.Data.SqlClient.SqlParameter("@IntegerValue", System.Data.SqlDbType.Int, 4, "IntegerValue"), New System.Data.SqlClient.SqlParameter("@ItemDescription", System.Data.SqlDbType.NVarChar, 255, "ItemDescription"), New System.Data.SqlClient.SqlParameter("@ItemName", System.Data.SqlDbType.NVarChar, 254, "ItemName"), New System.Data.SqlClient.SqlParameter("@LastAltered", System.Data.SqlDbType.DateTime, 8, "LastAltered"), New System.Data.SqlClient.SqlParameter("@LastUser", System.Data.SqlDbType.NVarChar, 254, "LastUser"), New System.Data.SqlClient.SqlParameter("@StringValue", System.Data.SqlDbType.NVarChar, 255, "StringValue"), New System.Data.SqlClient.SqlParameter("@Original_ItemName", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ItemName", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlDeleteCommand8
        '
        Me.SqlDeleteCommand8.CommandText = "DELETE FROM SPI_Control" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "WHERE     (ItemName = @Original_ItemName)"
        Me.SqlDeleteCommand8.Connection = Me.SqlConnection2
        Me.SqlDeleteCommand8.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_ItemName", System.Data.SqlDbType.NVarChar, 254, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ItemName", System.Data.DataRowVersion.Original, Nothing)})
        '
        'FdaSQLSPI_Control
        '
        Me.FdaSQLSPI_Control.DeleteCommand = Me.SqlDeleteCommand8
        Me.FdaSQLSPI_Control.InsertCommand = Me.SqlInsertCommand8
        Me.FdaSQLSPI_Control.SelectCommand = Me.SqlSelectCommand8
        Me.FdaSQLSPI_Control.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "SPI_Control", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("CurrencyValue", "CurrencyValue"), New System.Data.Common.DataColumnMapping("DateValue", "DateValue"), New System.Data.Common.DataColumnMapping("FloatValue", "FloatValue"), New System.Data.Common.DataColumnMapping("IntegerValue", "IntegerValue"), New System.Data.Common.DataColumnMapping("ItemDescription", "ItemDescription"), New System.Data.Common.DataColumnMapping("ItemName", "ItemName"), New System.Data.Common.DataColumnMapping("LastAltered", "LastAltered"), New System.Data.Common.DataColumnMapping("LastUser", "LastUser"), New System.Data.Common.DataColumnMapping("StringValue", "StringValue")})})
        Me.FdaSQLSPI_Control.UpdateCommand = Me.SqlUpdateCommand8
        '
        'FSPIHidden
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(264, 22)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(37, 160)
        Me.Name = "FSPIHidden"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "FileSync Hidden Form"
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
