' Copies the job log, alert definitions and alert filters from the old database into the new sync
' tables during an upgrade, mapping each column by the schema version given in UpgradeFrom. Each
' routine pushes a routine handle, reads the old table through a SqlClient or OleDb reader that
' matches the old database, builds typed rows in cSyncDBAccess.Tables, and writes them with
' DataAdapterUpdate. JobLog rows are flushed in batches, and the user may limit a very large log
' to its last day. For upgrades from below 80, CopyAlertDefnsTable leaves its rows in memory.
' CopyAlertFiltersTable then builds filters from m_AlertFiltersToUpgrade by looking up those rows,
' so the definitions must be copied first.
Imports DorleTra
Imports MELRADEXLicenseLib4
Imports PelneVex
Imports PelneVex.Enums
Imports GalbeTec
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib
Imports QuaroTo
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports System.Transactions
Imports System.Data
Imports SyviRel

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

#Region "class data"
    ''' <summary>
    ''' Pending alert filter settings, each with AlertUserId, AlertThreshold, ScheduleType and
    ''' ScheduleId. CopyAlertFiltersTable turns each entry into filter rows only when UpgradeFrom is
    ''' below 80. When the list is empty, that path returns without writing anything.
    ''' </summary>
    Private m_AlertFiltersToUpgrade As New List(Of AlertFilterUpgrade)
#End Region

#Region "Copy JobLog Table"
    ''' <summary>
    ''' Applies to Archived Flag version 41-1
    ''' </summary>
    ''' <param name="UpgradeFrom">The upgradefrom version to use in Copy</param>
    Private Sub CopyJobLogTable(Optional ByVal UpgradeFrom As Integer = 84)
        Const OldTableName As String = "JobLog"
        Dim CmdRead As DbDataReader = Nothing
        Dim RoutineHdl As Integer
        Try
            ' The handle is popped in the Finally block, so the routine stack stays balanced even
            ' when a copy step throws.
            RoutineHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyJobLogTable")
            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(943)     'Copy JobLog Table
            Copy_ResetCounter()
            '+++++++++++++++++++++force all of the rows to be copied on Upgrade
            cSyncDBAccess.Tables.JobLog.Clear()
            ' The adapter is freed before DataAdapterInit, so re-initialization starts from the
            ' emptied table rather than one the adapter already tracked.
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.JobLog)
            'have these reinitialized to force entire table to be copied
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobLog, True, True)

            'has the size of these field changed in the new table?
            If cSyncDBAccess.Tables.JobLog.EventDescColumn.MaxLength > 65536 Then
                cSyncDBAccess.Tables.JobLog.EventDescColumn.MaxLength = 65536
                cSyncDBAccess.Tables.JobLog.EventDesc2Column.MaxLength = 65536
                cSyncDBAccess.Tables.JobLog.EventSourceColumn.MaxLength = 65536
                cSyncDBAccess.Tables.JobLog.FileNameColumn.MaxLength = 65536
                cSyncDBAccess.Tables.JobLog.FileName2Column.MaxLength = 65536
            End If
            Copy_ResetCounter()
            ' By default every row is copied. The query is narrowed only if the user accepts the
            ' prompt below.
            Dim Sql As String = "SELECT * from " & OldTableName
            'Pull JobLog only for Past Day
            Dim oNumJobLogRows As Object = Nothing
            ' The count uses a 600-second timeout and returns through oNumJobLogRows. If that
            ' stays Nothing, no prompt is shown and the full table is copied.
            cOldAdoNet.ExecuteCmd("Select count(*) as NumLogRecs from " & OldTableName, CommandType.Text, 600, Nothing, Nothing, oNumJobLogRows)
            ' The past-day option is offered only when the old table has
            ' EventSeverity/EventCategory (UpgradeFrom 60 or later) and holds more than 50000
            ' rows. For example, 120000 rows from version 70 triggers the prompt, while the same
            ' count from version 50 copies everything.
            If Not oNumJobLogRows Is Nothing AndAlso UpgradeFrom >= 60 AndAlso CInt(oNumJobLogRows) > 50000 Then
                Dim numRows As Integer = CInt(oNumJobLogRows)
                Dim numAllToCopy As Integer
                ' Counts rows from the last 24 hours (UTC) that are not severity 20 with category
                ' 1, to show how many would remain. oNumJobLogRows is reused here, so numAllToCopy
                ' stays 0 if this returns Nothing.
                cOldAdoNet.ExecuteCmd("Select count(*) as NumLogRecs from " & OldTableName & " where (not (JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1)) and EventTime >= " & cOldAdoNet.SQLDateTime(DateTime.UtcNow.AddDays(-1), False), CommandType.Text, 600, Nothing, Nothing, oNumJobLogRows)
                If Not (oNumJobLogRows Is Nothing) Then
                    numAllToCopy = CInt(oNumJobLogRows)
                End If
                ' The confirmation text joins three message entries: the first is formatted with
                ' the total row count and the third with the reduced count. Declining keeps the
                ' unfiltered SELECT.
                If g_WPFThemes.DisplayConfirm(String.Format(MELRADEX_Msg(6254), numRows) & MELRADEX_Msg(6255) & String.Format(MELRADEX_Msg(6256), numAllToCopy)) Then
                    ' Accepting appends the same severity/category exclusion and one-day UTC
                    ' window that was used for the count above.
                    Sql &= " where (not (JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1)) and EventTime > " & cOldAdoNet.SQLDateTime(DateTime.UtcNow.AddDays(-1), False)
                End If
            End If
            ' The old database is read through its own connection: SqlClient for SQL Server,
            ' otherwise OleDb. Both commands get a 300-second timeout for a potentially large
            ' scan.
            If cOldAdoNet.IsSqlServer Then
                'have to use the old Db connection
                Dim OldSqlCmd As New SqlClient.SqlCommand(Sql, OldDB_SQLConnection)
                OldSqlCmd.CommandTimeout = 300
                CmdRead = OldSqlCmd.ExecuteReader()
            Else
                Dim OldOleCmd As New OleDb.OleDbCommand(Sql, OldDB_OleConnection)
                OldOleCmd.CommandTimeout = 300
                CmdRead = OldOleCmd.ExecuteReader()
            End If
            ' Ordinals are resolved once before the loop. Columns added in later schemas are
            ' looked up only when UpgradeFrom reaches the version that introduced them; otherwise
            ' their ordinals stay 0, and they are read only under the same thresholds.
            With CmdRead
                Dim colErrNum As Integer = .GetOrdinal("ErrNum")
                Dim colEventDesc As Integer = .GetOrdinal("EventDesc")
                Dim colEventDesc2 As Integer = .GetOrdinal("EventDesc2")
                Dim colFileName As Integer = .GetOrdinal("FileName")
                Dim colUserId As Integer = .GetOrdinal("UserId")
                Dim colExecId As Integer = .GetOrdinal("ExecId")
                Dim colEventNum As Integer = .GetOrdinal("EventNum")
                Dim colEventTime As Integer = .GetOrdinal("EventTime")
                Dim colScheduleId As Integer = .GetOrdinal("ScheduleId")
                Dim colRelationId As Integer = .GetOrdinal("RelationId")
                Dim colEventSource As Integer = .GetOrdinal("EventSource")

                Dim colFlags As Integer = .GetOrdinal("Flags")
                Dim colAgentName As Integer
                Dim colFileName2 As Integer
                Dim colMsgNum As Integer
                If UpgradeFrom >= 40 Then
                    colAgentName = .GetOrdinal("AgentName")
                    colFileName2 = .GetOrdinal("FileName2")
                    colMsgNum = .GetOrdinal("MsgNum")
                End If

                Dim colDuration As Integer
                Dim colBytesCopied As Integer
                If UpgradeFrom >= 41 Then
                    colDuration = .GetOrdinal("Duration")
                    colBytesCopied = .GetOrdinal("BytesCopied")
                End If
                Dim colEventSeverity As Integer
                Dim colEventCategory As Integer
                ' Below 60, severity and category come from EventClass and EventSubClass and are
                ' stored in the same new fields.
                If UpgradeFrom >= 60 Then
                    colEventSeverity = .GetOrdinal("EventSeverity")
                    colEventCategory = .GetOrdinal("EventCategory")
                Else
                    colEventSeverity = .GetOrdinal("EventClass")
                    colEventCategory = .GetOrdinal("EventSubClass")
                End If
                Do While .Read
                    Copy_TestCancel(100)

                    ' Rows whose ErrNum is null are skipped entirely and not copied.
                    If Not .IsDBNull(colErrNum) Then
                        ' The two description parts are joined into one string so it can be
                        ' re-split at the new column widths below.
                        Dim EventDesc As String = .GetString(colEventDesc) & .GetString(colEventDesc2)
                        Dim AgentName As String
                        Dim FileName As String = .GetString(colFileName)
                        Dim UserId As String = .GetString(colUserId)
                        Dim MsgNum As Integer
                        If UpgradeFrom < 40 Then
                            AgentName = "" 'no AgentId in RegFile
                            MsgNum = 0
                        Else
                            ' A null AgentName becomes an empty string instead of failing in
                            ' GetString.
                            If .IsDBNull(colAgentName) Then
                                AgentName = ""
                            Else
                                AgentName = .GetString(colAgentName)
                            End If
                            If Not .IsDBNull(colFileName2) Then
                                FileName &= .GetString(colFileName2)
                            End If
                            MsgNum = .GetInt32(colMsgNum)
                        End If
                        Dim BytesCopied As Decimal
                        Dim Duration As Double
                        ' There are three source formats. Below 41 there are no Duration or
                        ' BytesCopied columns, so both are zero. From 50 they are stored as Double
                        ' and Decimal. From 41 through 49, Duration is a DateTime that
                        ' MELRADEX_DBDuration converts to the numeric form.
                        If UpgradeFrom < 41 Then
                            BytesCopied = 0
                            Duration = 0
                        ElseIf UpgradeFrom >= 50 Then
                            'Duration and BytesCopied are already in new format
                            Duration = .GetDouble(colDuration)
                            BytesCopied = .GetDecimal(colBytesCopied)
                        Else
                            'convert BytesCopied and Duration to new format
                            BytesCopied = .GetDecimal(colBytesCopied)
                            Duration = cMELRADEX.MELRADEX_DBDuration(.GetDateTime(colDuration))
                        End If
                        Dim NewRow As DBTables.JobLogRow = cSyncDBAccess.Tables.JobLog.NewJobLogRow
                        ' EventDesc takes the first MaxLength characters and EventDesc2 the next
                        ' MaxLength. With both at 65536, a 70000-character description puts 65536
                        ' in EventDesc and 4464 in EventDesc2; anything past 131072 characters is
                        ' dropped.
                        NewRow.EventDesc = Left(EventDesc, cSyncDBAccess.Tables.JobLog.EventDescColumn.MaxLength)
                        NewRow.EventDesc2 = Left(Mid(EventDesc, cSyncDBAccess.Tables.JobLog.EventDescColumn.MaxLength + 1), cSyncDBAccess.Tables.JobLog.EventDesc2Column.MaxLength)
                        NewRow.AgentName = AgentName
                        ' FileName is split the same way as the description, across FileName and
                        ' FileName2 at FileNameColumn.MaxLength.
                        NewRow.FileName = Left(FileName, cSyncDBAccess.Tables.JobLog.FileNameColumn.MaxLength)
                        NewRow.FileName2 = Left(Mid(FileName, cSyncDBAccess.Tables.JobLog.FileNameColumn.MaxLength + 1), cSyncDBAccess.Tables.JobLog.FileName2Column.MaxLength)
                        NewRow.UserId = UserId
                        NewRow.MsgNum = MsgNum
                        NewRow.BytesCopied = BytesCopied
                        NewRow.Duration = Duration
                        NewRow.ExecId = .GetInt32(colExecId)
                        NewRow.EventNum = .GetInt32(colEventNum)
                        NewRow.EventTime = .GetDateTime(colEventTime)
                        ' Read as Int16 whether the ordinal points to EventSeverity or to the
                        ' older EventClass column.
                        NewRow.EventSeverity = .GetInt16(colEventSeverity)
                        NewRow.EventCategory = .GetInt16(colEventCategory)
                        NewRow.ErrNum = .GetInt32(colErrNum)
                        NewRow.ScheduleId = .GetInt32(colScheduleId)
                        NewRow.RelationId = .GetInt32(colRelationId)
                        ' EventSource is cut with Right, so an overlong source keeps its last
                        ' characters rather than its first.
                        NewRow.EventSource = Right(.GetString(colEventSource), cSyncDBAccess.Tables.JobLog.EventSourceColumn.MaxLength)
                        NewRow.Flags = .GetInt32(colFlags)
                        cSyncDBAccess.Tables.JobLog.AddJobLogRow(NewRow)
                        ' Rows are written in batches of 200, and the table is cleared after each
                        ' batch to keep memory bounded for large logs. The final partial batch is
                        ' written after the loop.
                        If cSyncDBAccess.Tables.JobLog.Rows.Count >= 200 Then
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobLog)
                            cSyncDBAccess.Tables.JobLog.Clear()
                        End If
                    End If
                Loop
            End With

            ' The reader is closed before the final update. The Finally block closes it only if an
            ' exception left it open.
            If CmdRead IsNot Nothing Then
                CmdRead.Close()
                CmdRead = Nothing
            End If
            ' Writes the remaining rows, then frees the adapter and clears the table so no JobLog
            ' rows stay in memory.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobLog)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.JobLog)
            cSyncDBAccess.Tables.JobLog.Clear()
        Catch ex As Exception
            Throw
        Finally
            If CmdRead IsNot Nothing Then
                CmdRead.Close()
                CmdRead = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineHdl)
        End Try
    End Sub
#End Region

#Region "Copy AlertDefns Table"
    ''' <summary>
    ''' Applies to Archived Flag version 40, 41
    ''' </summary>
    ''' <param name="UpgradeFrom">The Upgrade From version for Copy</param>
    Private Sub CopyAlertDefnsTable(Optional ByVal UpgradeFrom As Integer = 84)
        Const OldTableName As String = "AlertDefns"
        Dim CmdRead As DbDataReader = Nothing
        Dim RoutineHdl As Integer
        Try
            RoutineHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyAlertDefnsTable")
            m_WelcomeForm.WelcomeMessage = "Copying AlertDefns Table..."
            Copy_ResetCounter()

            ' Cleared before loading, so DataAdapterUpdate inserts only the rows read in this
            ' call.
            cSyncDBAccess.Tables.AlertDefns.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AlertDefns, True, False)
            Copy_ResetCounter()
            Dim NewRow As DBTables.AlertDefnsRow
            Dim AlertDataTable As String = "AlertDefns"
            'DB installed at 80 with the old table name.
            If UpgradeFrom < 80 Then
                ' Installations below 80 keep their definitions in AlertData. The column names
                ' read below also change with the version.
                AlertDataTable = "AlertData"
            End If
            If cOldAdoNet.IsSqlServer Then
                'have to use the old Db connection
                Dim OldSqlCmd As New SqlClient.SqlCommand("SELECT * from " & AlertDataTable, OldDB_SQLConnection)
                CmdRead = OldSqlCmd.ExecuteReader()
            Else
                Dim OldOleCmd As New OleDb.OleDbCommand("SELECT * from " & AlertDataTable, OldDB_OleConnection)
                CmdRead = OldOleCmd.ExecuteReader()
            End If
            With CmdRead
                Dim colAlertName As Integer = .GetOrdinal("AlertName")
                Dim colAlertAddress As Integer = .GetOrdinal("AlertAddress")
                Dim colFlags As Integer = .GetOrdinal("Flags")
                Dim colAlertDefnId As Integer
                ' AlertDefnId exists only from version 80. Rows from earlier versions each receive
                ' a newly generated GUID string in the loop.
                If UpgradeFrom >= 80 Then
                    colAlertDefnId = .GetOrdinal("AlertDefnId")
                End If

                Dim colAlterDate As Integer
                Dim colAlterUser As Integer
                Dim colAlertProfile As Integer
                Dim colSMTPProfileId As Integer
                ' Column names by version: from 80 there are AlterDate, AlterUser and
                ' SMTPProfileId; from 50 to 79, AlertProfile with LastAlterDate and LastAlterUser;
                ' below 50, only AlertProfile.
                If UpgradeFrom >= 50 Then
                    If UpgradeFrom >= 80 Then
                        colAlterDate = .GetOrdinal("AlterDate")
                        colAlterUser = .GetOrdinal("AlterUser")
                        colSMTPProfileId = .GetOrdinal("SMTPProfileId")
                    Else
                        colAlertProfile = .GetOrdinal("AlertProfile")
                        colAlterDate = .GetOrdinal("LastAlterDate")
                        colAlterUser = .GetOrdinal("LastAlterUser")
                    End If
                Else
                    colAlertProfile = .GetOrdinal("AlertProfile")
                End If
                Do While .Read
                    Copy_TestCancel(100)
                    NewRow = cSyncDBAccess.Tables.AlertDefns.NewAlertDefnsRow
                    If UpgradeFrom >= 80 Then
                        NewRow.AlertDefnId = .GetString(colAlertDefnId)
                    Else
                        NewRow.AlertDefnId = Guid.NewGuid.ToString
                    End If

                    NewRow.AlertName = .GetString(colAlertName)
                    NewRow.AlertAddress = .GetString(colAlertAddress)
                    NewRow.Flags = .GetInt32(colFlags)
                    ' From 80 the profile id is copied directly. Earlier versions store a profile
                    ' name, which is resolved to SMTPProfileId by querying SmtpProfiles through
                    ' cAdoNet (the new database), not cOldAdoNet.
                    If UpgradeFrom >= 80 Then
                        NewRow.SMTPProfileId = .GetString(colSMTPProfileId)
                    Else
                        'get SmtpProfileId from SmtpProfile

                        Dim SmtpProfileName As String = .GetString(colAlertProfile)
                        Dim oSMTPProfileId As Object = Nothing
                        If cAdoNet.IsJet Then
                            ' Jet takes positional ? placeholders, while the other branch uses the
                            ' named @ProfileName. The same value and parameter name are passed in
                            ' both cases.
                            cAdoNet.ExecuteCmd("Select SMTPProfileId from SmtpProfiles Where ProfileName=?", CommandType.Text, 600, New Object() {SmtpProfileName}, New String() {"@ProfileName"}, oSMTPProfileId)
                        Else
                            cAdoNet.ExecuteCmd("Select SMTPProfileId from SmtpProfiles Where ProfileName=@ProfileName", CommandType.Text, 600, New Object() {SmtpProfileName}, New String() {"@ProfileName"}, oSMTPProfileId)
                        End If
                        ' When no profile matches, the definition is logged (if logging is active)
                        ' and skipped with Continue Do. A filter that later names this alert then
                        ' fails its lookup in CopyAlertFiltersTable.
                        If oSMTPProfileId Is Nothing Then
                            'profile was deleted
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to file SMTP profile={0}", SmtpProfileName))
                            Continue Do
                        Else
                            NewRow.SMTPProfileId = CStr(oSMTPProfileId)
                        End If
                    End If


                    ' Versions below 50 have no audit columns, so the row is stamped with the
                    ' current UTC time and the user "Upgrade".
                    If UpgradeFrom >= 50 Then
                        NewRow.AlterDate = .GetDateTime(colAlterDate)
                        NewRow.AlterUser = .GetString(colAlterUser)
                    Else
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "Upgrade"
                    End If
                    cSyncDBAccess.Tables.AlertDefns.AddAlertDefnsRow(NewRow)
                Loop
            End With

            If CmdRead IsNot Nothing Then
                CmdRead.Close()
                CmdRead = Nothing
            End If
            ' All definitions are sent in a single update after the whole table is read, without
            ' batching.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertDefns)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AlertDefns)
            ' From 80 the in-memory rows are cleared. Below 80 they are kept, because
            ' CopyAlertFiltersTable resolves AlertDefnId by AlertName from this table.
            If UpgradeFrom >= 80 Then
                cSyncDBAccess.Tables.AlertDefns.Clear()
            End If
        Catch ex As Exception
            Throw
        Finally
            If CmdRead IsNot Nothing Then
                CmdRead.Close()
                CmdRead = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineHdl)
        End Try
    End Sub

    ''' <summary>
    ''' Applies to Archived Flag version 40
    ''' </summary>
    ''' <param name="UpgradeFrom"></param>
    Private Sub CopyAlertFiltersTable(Optional ByVal UpgradeFrom As Integer = 84)
        Const OldTableName As String = "AlertFilters"
        Dim CmdRead As DbDataReader = Nothing
        Dim RoutineHdl As Integer
        Try
            RoutineHdl = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyAlertFiltersTable")
            m_WelcomeForm.WelcomeMessage = "Copying AlertFilters Table..."
            Copy_ResetCounter()

            ' Cleared first so DataAdapterUpdate sends only the filter rows created in this call.
            cSyncDBAccess.Tables.AlertFilters.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AlertFilters, True, False)
            Copy_ResetCounter()
            Dim NewRow As DBTables.AlertFiltersRow
            ' Below 80 there is no old filter table to read. Filters are generated from
            ' m_AlertFiltersToUpgrade and the AlertDefns rows still held in memory, so
            ' CopyAlertDefnsTable must run first with the same UpgradeFrom.
            If UpgradeFrom < 80 Then
                If m_AlertFiltersToUpgrade.Count = 0 Then
                    ' The early Return still runs Finally, which frees the adapter and clears the
                    ' table.
                    Return
                End If
                Dim sAlertDefnId As String
                For Each AlertFilterRow As AlertFilterUpgrade In m_AlertFiltersToUpgrade
                    ' Matches the entry's AlertUserId against AlertName and takes the first
                    ' AlertDefnId. FirstOrDefault yields Nothing when nothing matches, and
                    ' Len(Nothing) is 0.
                    sAlertDefnId = (From ad As DBTables.AlertDefnsRow In cSyncDBAccess.Tables.AlertDefns
                                  Where ad.AlertName = AlertFilterRow.AlertUserId
                                  Select ad.AlertDefnId).FirstOrDefault
                    If Len(sAlertDefnId) = 0 Then
                        ' A missing definition is reported to the user, and that entry is skipped
                        ' while the remaining entries are still processed.
                        g_WPFThemes.DisplayAlert(String.Format("Alert Name={0} was not found and Alert Filter was not created. ", AlertFilterRow.AlertUserId))
                        Continue For
                    End If
                    '0-Non System Files, FilterType 10
                    '1-Non System Files and Critical Files, FilterType 9
                    '2-All Events, FilterTypes: All, 8, 7, 6, 4, 2, 5
                    '3-No Alerts
                    If AlertFilterRow.AlertThreshold <= 20 AndAlso AlertFilterRow.ScheduleType = ScheduleTypes.System Then
                        'Non Schedule Events
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        ' Each generated filter gets a fresh GUID, the current UTC time, AlterUser
                        ' "System", and zero FilterValue, Flags and RelationId. Only FilterType
                        ' differs between the blocks.
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 10
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                    End If
                    If AlertFilterRow.AlertThreshold <= 30 Then
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 9
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                    End If
                    If AlertFilterRow.AlertThreshold <= 50 Then
                        ' A threshold of 50 or less adds six filter types in this fixed order: 8,
                        ' 7, 6, 4, 2, 5.
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 8
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 7
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 6
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 4
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 2
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                        NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                        NewRow.AlertDefnId = sAlertDefnId
                        NewRow.AlertFilterId = Guid.NewGuid.ToString
                        NewRow.AlterDate = DateTime.UtcNow
                        NewRow.AlterUser = "System"
                        NewRow.FilterType = 5
                        NewRow.FilterValue = 0
                        NewRow.Flags = 0
                        NewRow.RelationId = 0
                        NewRow.ScheduleId = AlertFilterRow.ScheduleId
                        cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                    End If
                    'All Scheduled and System Events
                    NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                    ' Types 3 and 1 are added for every matched entry, whatever its threshold.
                    NewRow.AlertDefnId = sAlertDefnId
                    NewRow.AlertFilterId = Guid.NewGuid.ToString
                    NewRow.AlterDate = DateTime.UtcNow
                    NewRow.AlterUser = "System"
                    NewRow.FilterType = 3
                    NewRow.FilterValue = 0
                    NewRow.Flags = 0
                    NewRow.RelationId = 0
                    NewRow.ScheduleId = AlertFilterRow.ScheduleId
                    cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                    'Archived3
                    NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                    NewRow.AlertDefnId = sAlertDefnId
                    NewRow.AlertFilterId = Guid.NewGuid.ToString
                    NewRow.AlterDate = DateTime.UtcNow
                    NewRow.AlterUser = "System"
                    NewRow.FilterType = 1
                    NewRow.FilterValue = 0
                    NewRow.Flags = 0
                    NewRow.RelationId = 0
                    NewRow.ScheduleId = AlertFilterRow.ScheduleId
                    cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                Next
                ' The generated rows go out in one update, and Return skips the old-table read.
                ' Finally then releases the adapter and the in-memory rows.
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertFilters)
                Return
            End If
            ' From 80, rows are copied one-to-one from the old AlertFilters table, keeping their
            ' ids, filter values and audit fields.
            If cOldAdoNet.IsSqlServer Then
                'have to use the old Db connection
                Dim OldSqlCmd As New SqlClient.SqlCommand("SELECT * from " & OldTableName, OldDB_SQLConnection)
                OldSqlCmd.CommandTimeout = 300
                CmdRead = OldSqlCmd.ExecuteReader()
            Else
                Dim OldOleCmd As New OleDb.OleDbCommand("SELECT * from " & OldTableName, OldDB_OleConnection)
                OldOleCmd.CommandTimeout = 300
                CmdRead = OldOleCmd.ExecuteReader()
            End If
            With CmdRead
                Dim colAlertFilterId As Integer = .GetOrdinal("AlertFilterId")
                Dim colAlertDefnId As Integer = .GetOrdinal("AlertDefnId")
                Dim colScheduleId As Integer = .GetOrdinal("ScheduleId")
                Dim colRelationId As Integer = .GetOrdinal("RelationId")
                Dim colFilterType As Integer = .GetOrdinal("FilterType")
                Dim colFilterValue As Integer = .GetOrdinal("FilterValue")
                Dim colFlags As Integer = .GetOrdinal("Flags")
                Dim colAlterDate As Integer = .GetOrdinal("AlterDate")
                Dim colAlterUser As Integer = .GetOrdinal("AlterUser")
                Do While .Read
                    Copy_TestCancel(100)
                    NewRow = cSyncDBAccess.Tables.AlertFilters.NewAlertFiltersRow
                    NewRow.AlertFilterId = .GetString(colAlertFilterId)
                    NewRow.AlertDefnId = .GetString(colAlertDefnId)
                    NewRow.ScheduleId = .GetInt32(colScheduleId)
                    NewRow.RelationId = .GetInt32(colRelationId)
                    ' FilterType and FilterValue are read with GetInt16, which expects the old
                    ' columns to hold 16-bit integers.
                    NewRow.FilterType = .GetInt16(colFilterType)
                    NewRow.FilterValue = .GetInt16(colFilterValue)
                    NewRow.Flags = .GetInt32(colFlags)
                    NewRow.AlterDate = .GetDateTime(colAlterDate)
                    NewRow.AlterUser = .GetString(colAlterUser)

                    cSyncDBAccess.Tables.AlertFilters.AddAlertFiltersRow(NewRow)
                Loop
            End With

            If CmdRead IsNot Nothing Then
                CmdRead.Close()
                CmdRead = Nothing
            End If
            ' Written once after the whole read. The adapter and in-memory table are released in
            ' Finally rather than here.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertFilters)
        Catch ex As Exception
            Throw
        Finally
            If CmdRead IsNot Nothing Then
                CmdRead.Close()
                CmdRead = Nothing
            End If
            ' Runs on both the generated and the copied path, and after an exception, so no filter
            ' rows or adapter remain after this call.
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AlertFilters)
            cSyncDBAccess.Tables.AlertFilters.Clear()
            cMELRADEX.MELRADEX_RoutinePop(RoutineHdl)
        End Try
    End Sub

#End Region

End Class
