' Copies the Licenses, JobDefinitions and RelationRules tables, plus each rule's RelationRulePaths
' rows, from an older database into typed tables in Globals.cSyncDBAccess, which are written out
' through its data adapters. The old database is reached through Globals.OldDB_SQLConnection or
' Globals.OldDB_OleConnection. Each routine takes the schema version being upgraded from and uses
' it to pick which columns exist and how to convert them, filling defaults for columns the older
' schema lacks. Rows are buffered in the shared typed tables and flushed once 200 rows are held
' and once more at the end, after which the adapter is freed and the table cleared. Each routine
' brackets its work with SPI_RoutinePush and SPI_RoutinePop, popping in Finally so the pair stays
' matched when an error is rethrown.
Imports DorleTra.SPISource
Imports Microsoft.VisualBasic.CompilerServices

Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports DorleTra
Imports PelneVex.WinAPIs
Imports SyviRel
Imports PelneVex
Imports SPIComConfigLib
Imports SPIFileIOShared
Imports SPIFileIOShared.SPIFIOConstants
Imports SPIFileIOShared.SPIFIOSource
Imports SPILicenseLib4
Imports QuaroTo
Imports SPISyncUtil.DBTables
Imports SPISyncUtil.FileIO
Imports SPISyncUtil.FileIO_ADSI
Imports SPISyncUtil.SyncCenter
Imports GalbeTec
Imports Telerik.Windows.Controls


Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

    ''' <summary>
    ''' Copies the Licenses rows, but only when UpgradeFrom is at least m_CurrentDBVersion. With the
    ''' default argument that test holds, while any lower value skips the whole body and copies
    ''' nothing. The same typed table is reused as a buffer, so it is cleared before the adapter is
    ''' set up and again after each flush.
    ''' </summary>
    Private Sub CopyLicensesTable(Optional ByVal UpgradeFrom As Integer = m_CurrentDBVersion)
        Dim RoutineId As Integer
        ' Declared outside the Try so the Finally block can close it when reading or writing fails
        ' partway.
        Dim Reader As System.Data.Common.DbDataReader = Nothing
        Try
            RoutineId = SPICommonSource.cSPI.SPI_RoutinePush("SPISyncUtil.CopyLicensesTable", -2)
            If UpgradeFrom >= m_CurrentDBVersion Then
                m_WelcomeForm.WelcomeMessage = SPICommonSource.SPI_Msg(3264)
                Copy_ResetCounter()
                Globals.cSyncDBAccess.Tables.Licenses.Clear()
                Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.Licenses, True, False, "")
                Copy_ResetCounter()
                Dim LicenseRow As SyncDBLib.DBTables.LicensesRow
                Dim SqlText As String = "SELECT * from Licenses"
                ' IsSqlServer picks the provider: SqlCommand on the SQL Server connection,
                ' OleDbCommand on the OLE DB connection. Both readers are then handled through the
                ' common DbDataReader type.
                If Globals.cOldAdoNet.IsSqlServer Then
                    Dim SqlCmd As New SqlCommand(SqlText, Globals.OldDB_SQLConnection)
                    Reader = SqlCmd.ExecuteReader()
                Else
                    Dim OleCmd As New OleDbCommand(SqlText, Globals.OldDB_OleConnection)
                    Reader = OleCmd.ExecuteReader()
                End If
                With Reader
                    ' Ordinals are looked up once before the loop rather than by name on every
                    ' row. GetOrdinal throws if the old table lacks the column, so the version
                    ' test below must match the source schema.
                    Dim SerialOrd As Integer = .GetOrdinal("Serial")
                    Dim FlagsOrd As Integer = .GetOrdinal("Flags")
                    Dim AlterDateOrd, AlterUserOrd As Integer
                    Dim LicenseOrd As Integer = .GetOrdinal("License")
                    ' Schemas from version 80 name the audit columns AlterDate and AlterUser,
                    ' while older ones use LastAlterDate and LastAlterUser. Both map to the same
                    ' destination fields.
                    If UpgradeFrom >= 80 Then
                        AlterDateOrd = .GetOrdinal("AlterDate")
                        AlterUserOrd = .GetOrdinal("AlterUser")
                    Else
                        AlterDateOrd = .GetOrdinal("LastAlterDate")
                        AlterUserOrd = .GetOrdinal("LastAlterUser")
                    End If
                    While Reader.Read()
                        Copy_TestCancel(100)
                        LicenseRow = Globals.cSyncDBAccess.Tables.Licenses.NewLicensesRow()
                        ' Serial, Flags, AlterDate and AlterUser are read with typed getters that
                        ' throw on a database null, so only License is allowed to be null in the
                        ' source.
                        LicenseRow.Serial = .GetString(SerialOrd)
                        LicenseRow.Flags = .GetInt32(FlagsOrd)
                        LicenseRow.AlterDate = .GetDateTime(AlterDateOrd)
                        LicenseRow.AlterUser = .GetString(AlterUserOrd)
                        ' A null License is carried over as null through SetLicenseNull instead of
                        ' being turned into an empty string.
                        If .IsDBNull(LicenseOrd) Then
                            LicenseRow.SetLicenseNull()
                        Else
                            LicenseRow.License = .GetString(LicenseOrd)
                        End If
                        Globals.cSyncDBAccess.Tables.Licenses.AddLicensesRow(LicenseRow)
                        ' Flushes once 200 rows are buffered and clears the table so memory stays
                        ' bounded. For example, 450 source rows are written as 200, 200, and the
                        ' last 50 by the update after the loop.
                        If Globals.cSyncDBAccess.Tables.Licenses.Rows.Count >= 200 Then
                            Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.Licenses)
                            Globals.cSyncDBAccess.Tables.Licenses.Clear()
                        End If
                    End While
                End With
                ' The reader is closed before the final update. Setting it to Nothing keeps the
                ' Finally block from closing it a second time.
                If Reader IsNot Nothing Then
                    Reader.Close()
                    Reader = Nothing
                End If
                ' Writes whatever is left below the batch size (possibly nothing), then releases
                ' the adapter and empties the shared table.
                Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.Licenses)
                Globals.cSyncDBAccess.DataAdapterFree(Globals.cSyncDBAccess.Tables.Licenses)
                Globals.cSyncDBAccess.Tables.Licenses.Clear()
            End If
        Catch ex As Exception
            Throw
        Finally
            If Reader IsNot Nothing Then
                Reader.Close()
                Reader = Nothing
            End If
            ' Popped in Finally so the push is matched even when an exception is rethrown.
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Copies JobDefinitions unconditionally, after first removing orphaned rows from the old
    ''' database when upgrading from below version 70. Audit columns are read when the source has
    ''' them and filled in otherwise.
    ''' </summary>
    Private Sub CopyJobDefinitionsTable(Optional ByVal UpgradeFrom As Integer = m_CurrentDBVersion)
        Dim RoutineId As Integer
        Dim Reader As System.Data.Common.DbDataReader = Nothing
        Try
            RoutineId = SPICommonSource.cSPI.SPI_RoutinePush("SPISyncUtil.CopyJobDefinitionsTable", -2)
            m_WelcomeForm.WelcomeMessage = SPICommonSource.SPI_Msg(973)
            Copy_ResetCounter()
            Globals.cSyncDBAccess.Tables.JobDefinitions.Clear()
            Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.JobDefinitions, True, False, "")
            Copy_ResetCounter()
            Dim JobRow As SyncDBLib.DBTables.JobDefinitionsRow
            Dim SqlText As String
            Dim DeletedCount As Integer
            ' Before version 70 these deletions run against the old source database itself, so
            ' they change the data being upgraded from, not only what is copied. The SQL Server
            ' form is "Delete Table where", while the OLE DB form uses "Delete * from".
            If UpgradeFrom < 70 Then
                If Globals.cOldAdoNet.IsSqlServer Then
                    DeletedCount = New SqlCommand("Delete JobDefinitions where RelationId not in (Select RelationId from RelationRoots)", Globals.OldDB_SQLConnection).ExecuteNonQuery()
                Else
                    DeletedCount = New OleDbCommand("Delete * from JobDefinitions where RelationId not in (Select RelationId from RelationRoots)", Globals.OldDB_OleConnection).ExecuteNonQuery()
                End If
                ' The count is logged only when rows were removed. The n0 format groups thousands,
                ' so 1234 deleted rows log as "Deleted 1,234 orphaned ...".
                If DeletedCount > 0 Then
                    SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Deleted {0:n0} orphaned JobDefinitions records due to RelationId.", DeletedCount), True, True)
                End If
                ' Rows whose ScheduleId has no Schedules row are removed in a second pass, after
                ' the RelationId pass, and counted separately.
                If Globals.cOldAdoNet.IsSqlServer Then
                    DeletedCount = New SqlCommand("Delete JobDefinitions where ScheduleId not in (Select ScheduleId from Schedules)", Globals.OldDB_SQLConnection).ExecuteNonQuery()
                Else
                    DeletedCount = New OleDbCommand("Delete * from JobDefinitions where ScheduleId not in (Select ScheduleId from Schedules)", Globals.OldDB_OleConnection).ExecuteNonQuery()
                End If
                If DeletedCount > 0 Then
                    SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Deleted {0:n0} orphaned JobDefinitions records due to ScheduleId.", DeletedCount), True, True)
                End If
            End If
            SqlText = "SELECT * from JobDefinitions"
            If Globals.cOldAdoNet.IsSqlServer Then
                ' CommandTimeout is raised to 300 seconds for the full-table read, above the
                ' provider's default of 30 seconds.
                Reader = (New SqlCommand(SqlText, Globals.OldDB_SQLConnection) With {.CommandTimeout = 300}).ExecuteReader()
            Else
                Reader = (New OleDbCommand(SqlText, Globals.OldDB_OleConnection) With {.CommandTimeout = 300}).ExecuteReader()
            End If
            With Reader
                Dim ScheduleIdOrd As Integer = .GetOrdinal("ScheduleId")
                Dim JobStepOrd As Integer = .GetOrdinal("JobStep")
                Dim RelationIdOrd As Integer = .GetOrdinal("RelationId")
                Dim FlagsOrd As Integer = .GetOrdinal("Flags")
                Dim AlterDateOrd, AlterUserOrd As Integer
                ' Before version 50 the source has no audit columns, so neither ordinal is looked
                ' up and both stay 0. They are only read inside the matching version test in the
                ' loop.
                If UpgradeFrom >= 50 Then
                    If UpgradeFrom >= 80 Then
                        AlterDateOrd = .GetOrdinal("AlterDate")
                        AlterUserOrd = .GetOrdinal("AlterUser")
                    Else
                        AlterDateOrd = .GetOrdinal("LastAlterDate")
                        AlterUserOrd = .GetOrdinal("LastAlterUser")
                    End If
                End If
                While Reader.Read()
                    Copy_TestCancel(100)
                    JobRow = Globals.cSyncDBAccess.Tables.JobDefinitions.NewJobDefinitionsRow()
                    JobRow.ScheduleId = .GetInt32(ScheduleIdOrd)
                    ' JobStep is read with GetInt16, so the source column must be a small integer
                    ' type or the getter throws.
                    JobRow.JobStep = .GetInt16(JobStepOrd)
                    JobRow.RelationId = .GetInt32(RelationIdOrd)
                    JobRow.Flags = .GetInt32(FlagsOrd)
                    If UpgradeFrom >= 50 Then
                        JobRow.AlterDate = .GetDateTime(AlterDateOrd)
                        JobRow.AlterUser = .GetString(AlterUserOrd)
                    Else
                        JobRow.AlterDate = DateTime.UtcNow
                        JobRow.AlterUser = "Upgrade"
                    End If
                    Globals.cSyncDBAccess.Tables.JobDefinitions.AddJobDefinitionsRow(JobRow)
                    ' Uses the same 200-row batching as the licenses copy: flush, clear, and keep
                    ' reading.
                    If Globals.cSyncDBAccess.Tables.JobDefinitions.Rows.Count >= 200 Then
                        Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.JobDefinitions)
                        Globals.cSyncDBAccess.Tables.JobDefinitions.Clear()
                    End If
                End While
            End With
            If Reader IsNot Nothing Then
                Reader.Close()
                Reader = Nothing
            End If
            ' Flushes the remainder, then frees the adapter and empties the buffer.
            Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.JobDefinitions)
            Globals.cSyncDBAccess.DataAdapterFree(Globals.cSyncDBAccess.Tables.JobDefinitions)
            Globals.cSyncDBAccess.Tables.JobDefinitions.Clear()
        Catch ex As Exception
            Throw
        Finally
            If Reader IsNot Nothing Then
                Reader.Close()
                Reader = Nothing
            End If
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Copies RelationRules and, for each rule, its RelationRulePaths rows, translating columns
    ''' across schema versions 41, 50, 51, 55, 70 and 80. Each table gets its own adapter, and both
    ''' are written together in one transaction per batch.
    ''' </summary>
    Private Sub CopyRelationRulesTable(Optional ByVal UpgradeFrom As Integer = m_CurrentDBVersion)
        Dim RoutineId As Integer
        Dim Reader As System.Data.Common.DbDataReader = Nothing
        ' PathReader and the two private connections are declared here so Finally can close them
        ' whichever step fails.
        Dim PathReader As System.Data.Common.DbDataReader = Nothing
        Dim OleConn As OleDbConnection = Nothing
        Dim SqlConn As SqlConnection = Nothing
        ' RowCount counts rule rows and path rows together and drives the batch flush.
        Dim RowCount As Integer
        Try
            RoutineId = SPICommonSource.cSPI.SPI_RoutinePush("SPISyncUtil.CopyRelationRulesTable", -2)
            m_WelcomeForm.WelcomeMessage = SPICommonSource.SPI_Msg(951)
            Copy_ResetCounter()
            Globals.cSyncDBAccess.Tables.RelationRules.Clear()
            Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.RelationRules, True, False, "")
            Globals.cSyncDBAccess.Tables.RelationRulePaths.Clear()
            Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.RelationRulePaths, True, False, "")
            Copy_ResetCounter()
            Dim RuleRow As SyncDBLib.DBTables.RelationRulesRow
            Dim PathRow As SyncDBLib.DBTables.RelationRulePathsRow
            Dim SqlText As String
            Dim DeletedCount As Integer
            ' Only the RelationId orphan check applies to rules. As with job definitions, it
            ' deletes from the old database before the copy.
            If UpgradeFrom < 70 Then
                If Globals.cOldAdoNet.IsSqlServer Then
                    DeletedCount = New SqlCommand("Delete RelationRules where RelationId not in (Select RelationId from RelationRoots)", Globals.OldDB_SQLConnection).ExecuteNonQuery()
                Else
                    DeletedCount = New OleDbCommand("Delete * from RelationRules where RelationId not in (Select RelationId from RelationRoots)", Globals.OldDB_OleConnection).ExecuteNonQuery()
                End If
                If DeletedCount > 0 Then
                    SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Deleted {0:n0} orphaned RelationRules records due to RelationId.", DeletedCount), True, True)
                End If
            End If
            SqlText = "SELECT * from RelationRules"
            If Globals.cOldAdoNet.IsSqlServer Then
                Reader = (New SqlCommand(SqlText, Globals.OldDB_SQLConnection) With {.CommandTimeout = 300}).ExecuteReader()
            Else
                Reader = (New OleDbCommand(SqlText, Globals.OldDB_OleConnection) With {.CommandTimeout = 300}).ExecuteReader()
            End If
            With Reader
                Dim RelationIdOrd As Integer = .GetOrdinal("RelationId")
                Dim RuleNumberOrd As Integer = .GetOrdinal("RuleNumber")
                Dim MethodOrd As Integer = .GetOrdinal("Method")
                Dim SaveHistoryOrd As Integer = .GetOrdinal("SaveHistory")
                Dim DoSubsOrd As Integer = .GetOrdinal("DoSubs")
                Dim IncludeAttrOrd As Integer = .GetOrdinal("IncludeAttr")
                Dim ExcludeAttrOrd As Integer = .GetOrdinal("ExcludeAttr")
                Dim ForceAttrOnOrd As Integer = .GetOrdinal("ForceAttrOn")
                Dim ForceAttrOffOrd As Integer = .GetOrdinal("ForceAttrOff")
                Dim DateRelativeOrd As Integer = .GetOrdinal("DateRelative")
                Dim RetryBusyCountOrd As Integer = .GetOrdinal("RetryBusyCount")
                Dim FilterFileSizeOrd As Integer = .GetOrdinal("FilterFileSize")
                Dim DeleteFileSizeOrd As Integer = .GetOrdinal("DeleteFileSize")
                Dim FlagsOrd As Integer = .GetOrdinal("Flags")
                Dim SubDirOrd As Integer = .GetOrdinal("SubDir")
                Dim FileMaskOrd As Integer = .GetOrdinal("FileMask")
                Dim DateLowOrd As Integer = .GetOrdinal("DateLow")
                Dim DateHighOrd As Integer = .GetOrdinal("DateHigh")
                Dim RetryBusyWaitOrd As Integer = .GetOrdinal("RetryBusyWait")
                ' These ordinals stay 0 when their version test fails. Each is read only inside
                ' the same test in the loop, so the zero is never used as a real column.
                Dim ArchiveRuleIdOrd, RestoreDateOrd As Integer
                If UpgradeFrom >= 41 Then
                    ArchiveRuleIdOrd = .GetOrdinal("ArchiveRuleId")
                    RestoreDateOrd = .GetOrdinal("RestoreDate")
                End If
                ' There are three audit layouts. Version 80 and up has AlterDate, AlterUser and
                ' PriorityAdjust. Versions 50 to 79 have LastAlterDate and LastAlterUser. Below 50
                ' the date is in LastAlter while the user is still in LastAlterUser.
                Dim AlterDateOrd, AlterUserOrd, LastAlterOrd, PriorityAdjustOrd As Integer
                If UpgradeFrom >= 50 Then
                    If UpgradeFrom >= 80 Then
                        AlterDateOrd = .GetOrdinal("AlterDate")
                        AlterUserOrd = .GetOrdinal("AlterUser")
                        PriorityAdjustOrd = .GetOrdinal("PriorityAdjust")
                    Else
                        AlterDateOrd = .GetOrdinal("LastAlterDate")
                        AlterUserOrd = .GetOrdinal("LastAlterUser")
                    End If
                Else
                    LastAlterOrd = .GetOrdinal("LastAlter")
                    AlterUserOrd = .GetOrdinal("LastAlterUser")
                End If
                Dim Flags2Ord, NewShareNameOrd, NewUserNameOrd, MigratedUserPasswordOrd, NewGroupNameOrd As Integer
                If UpgradeFrom >= 55 Then
                    Flags2Ord = .GetOrdinal("Flags2")
                    NewShareNameOrd = .GetOrdinal("NewShareName")
                    NewUserNameOrd = .GetOrdinal("NewUserName")
                    MigratedUserPasswordOrd = .GetOrdinal("MigratedUserPassword")
                    NewGroupNameOrd = .GetOrdinal("NewGroupName")
                End If
                Dim FolderIncludeAttrOrd, FolderExcludeAttrOrd, FolderForceAttrOnOrd, FolderForceAttrOffOrd As Integer
                If UpgradeFrom >= 70 Then
                    FolderIncludeAttrOrd = .GetOrdinal("FolderIncludeAttr")
                    FolderExcludeAttrOrd = .GetOrdinal("FolderExcludeAttr")
                    FolderForceAttrOnOrd = .GetOrdinal("FolderForceAttrOn")
                    FolderForceAttrOffOrd = .GetOrdinal("FolderForceAttrOff")
                End If
                ' Path ordinals are declared outside the loop but looked up again for each
                ' PathReader, since each rule opens a fresh reader.
                Dim PathAlterUserOrd, PathAlterDateOrd As Integer
                While Reader.Read()
                    Copy_TestCancel(100)
                    RuleRow = Globals.cSyncDBAccess.Tables.RelationRules.NewRelationRulesRow()
                    RuleRow.RelationId = .GetInt32(RelationIdOrd)
                    RuleRow.RuleNumber = .GetInt16(RuleNumberOrd)
                    RuleRow.Method = .GetInt16(MethodOrd)
                    RuleRow.SaveHistory = .GetBoolean(SaveHistoryOrd)
                    RuleRow.DoSubs = .GetBoolean(DoSubsOrd)
                    RuleRow.IncludeAttr = .GetInt32(IncludeAttrOrd)
                    RuleRow.ExcludeAttr = .GetInt32(ExcludeAttrOrd)
                    RuleRow.ForceAttrOn = .GetInt32(ForceAttrOnOrd)
                    RuleRow.ForceAttrOff = .GetInt32(ForceAttrOffOrd)
                    RuleRow.DateRelative = .GetBoolean(DateRelativeOrd)
                    ' AlterUser is the only text audit field that may be null here, and a null
                    ' becomes an empty string.
                    If .IsDBNull(AlterUserOrd) Then
                        RuleRow.AlterUser = ""
                    Else
                        RuleRow.AlterUser = .GetString(AlterUserOrd)
                    End If
                    RuleRow.RetryBusyCount = .GetInt16(RetryBusyCountOrd)
                    RuleRow.FilterFileSize = .GetDecimal(FilterFileSizeOrd)
                    RuleRow.DeleteFileSize = .GetDecimal(DeleteFileSizeOrd)
                    RuleRow.Flags = .GetInt32(FlagsOrd)
                    ' For Method 10 the flag bits in &HC0000 are cleared and then &H80000 is set,
                    ' so only the higher of the two bits remains on. For example, &H40005 becomes
                    ' &H00005 and then &H80005, and &HC0001 becomes &H80001.
                    If RuleRow.Method = 10 Then
                        RuleRow.Flags = RuleRow.Flags And Not &HC0000
                        RuleRow.Flags = RuleRow.Flags Or &H80000
                    End If
                    ' Before version 51 the SubDir and FileMask lists use ";" as the separator,
                    ' which is rewritten to " |", so "*.doc;*.txt" becomes "*.doc |*.txt". From
                    ' version 51 the text is copied as it is.
                    If UpgradeFrom < 51 Then
                        RuleRow.SubDir = Replace(.GetString(SubDirOrd), ";", " |")
                        RuleRow.FileMask = Replace(.GetString(FileMaskOrd), ";", " |")
                    Else
                        RuleRow.SubDir = .GetString(SubDirOrd)
                        RuleRow.FileMask = .GetString(FileMaskOrd)
                    End If
                    ' Sources before version 41 have no archive columns, so ArchiveRuleId is 0 and
                    ' RestoreDate is 1 January 1900, the same date used for missing DateLow and
                    ' DateHigh below.
                    If UpgradeFrom < 41 Then
                        RuleRow.ArchiveRuleId = 0
                        RuleRow.RestoreDate = #1/1/1900#
                    Else
                        RuleRow.ArchiveRuleId = .GetInt32(ArchiveRuleIdOrd)
                        RuleRow.RestoreDate = MELRADEX_UseDBDateZero(.GetValue(RestoreDateOrd), False)
                    End If
                    ' From version 50, DateLow, DateHigh and RetryBusyWait are read with typed
                    ' getters and copied as they are. The older branch handles null dates and a
                    ' RetryBusyWait stored as a date.
                    If UpgradeFrom >= 50 Then
                        RuleRow.AlterDate = .GetDateTime(AlterDateOrd)
                        RuleRow.DateLow = .GetDateTime(DateLowOrd)
                        RuleRow.DateHigh = .GetDateTime(DateHighOrd)
                        RuleRow.RetryBusyWait = .GetDouble(RetryBusyWaitOrd)
                    Else
                        RuleRow.AlterDate = .GetDateTime(LastAlterOrd)
                        ' Before version 50 a null bound becomes 1 January 1900. Any other value
                        ' passes through MELRADEX_UseDBDateZero and is then capped at 31 December
                        ' 2099, so a stored 1 January 2150 is copied as 31 December 2099.
                        If .IsDBNull(DateLowOrd) Then
                            RuleRow.DateLow = #1/1/1900#
                        Else
                            RuleRow.DateLow = MELRADEX_UseDBDateZero(.GetValue(DateLowOrd), False)
                            If RuleRow.DateLow > #12/31/2099# Then
                                RuleRow.DateLow = #12/31/2099#
                            End If
                        End If
                        If .IsDBNull(DateHighOrd) Then
                            RuleRow.DateHigh = #1/1/1900#
                        Else
                            RuleRow.DateHigh = MELRADEX_UseDBDateZero(.GetValue(DateHighOrd), False)
                            If RuleRow.DateHigh > #12/31/2099# Then
                                RuleRow.DateHigh = #12/31/2099#
                            End If
                        End If
                        ' The old RetryBusyWait is read as a DateTime, and MELRADEX_DBDuration
                        ' turns it into the Double that the newer column holds.
                        RuleRow.RetryBusyWait = SPICommonSource.cSPI.MELRADEX_DBDuration(.GetDateTime(RetryBusyWaitOrd))
                    End If
                    ' Before version 55 the share, user and group fields are empty and Flags2 is
                    ' 0. Flags2 must be set here, before the folder-attribute step below reads it.
                    If UpgradeFrom < 55 Then
                        RuleRow.Flags2 = 0
                        RuleRow.NewShareName = ""
                        RuleRow.NewUserName = ""
                        RuleRow.MigratedUserPassword = ""
                        RuleRow.NewGroupName = ""
                    Else
                        RuleRow.Flags2 = .GetInt32(Flags2Ord)
                        RuleRow.NewShareName = .GetString(NewShareNameOrd)
                        RuleRow.NewUserName = .GetString(NewUserNameOrd)
                        ' The stored password passes through UpgradeTranslations with mode 2
                        ' rather than being copied directly.
                        RuleRow.MigratedUserPassword = UpgradeTranslations(.GetString(MigratedUserPasswordOrd), 2)
                        RuleRow.NewGroupName = .GetString(NewGroupNameOrd)
                    End If
                    Dim FolderAttrMask As IO.FileAttributes
                    If UpgradeFrom >= 70 Then
                        RuleRow.FolderIncludeAttr = .GetInt32(FolderIncludeAttrOrd)
                        RuleRow.FolderExcludeAttr = .GetInt32(FolderExcludeAttrOrd)
                        RuleRow.FolderForceAttrOn = .GetInt32(FolderForceAttrOnOrd)
                        RuleRow.FolderForceAttrOff = .GetInt32(FolderForceAttrOffOrd)
                    Else
                        RuleRow.FolderForceAttrOn = 0
                        RuleRow.FolderForceAttrOff = 0
                        If (RuleRow.Flags2 And &H100000) = 0 Then
                            RuleRow.FolderIncludeAttr = 134
                            RuleRow.FolderExcludeAttr = 0
                        Else
                            ' The mask keeps only Hidden, System, Normal, ReparsePoint, Offline
                            ' and NotContentIndexed (2, 4, 128, 1024, 4096 and 8192). For example,
                            ' IncludeAttr 35 And the mask gives 2, and Or 16 gives 18, while an
                            ' ExcludeAttr of 4 stays 4.
                            FolderAttrMask = IO.FileAttributes.Hidden Or IO.FileAttributes.System Or IO.FileAttributes.Normal Or IO.FileAttributes.ReparsePoint Or IO.FileAttributes.Offline Or IO.FileAttributes.NotContentIndexed
                            RuleRow.FolderIncludeAttr = (RuleRow.IncludeAttr And FolderAttrMask) Or 16
                            RuleRow.FolderExcludeAttr = RuleRow.ExcludeAttr And FolderAttrMask
                        End If
                    End If
                    ' PriorityAdjust exists only from version 80, so older rules start at 0.
                    If UpgradeFrom >= 80 Then
                        RuleRow.PriorityAdjust = .GetInt16(PriorityAdjustOrd)
                    Else
                        RuleRow.PriorityAdjust = 0
                    End If
                    Globals.cSyncDBAccess.Tables.RelationRules.AddRelationRulesRow(RuleRow)
                    RowCount += 1

                    ' The path query is keyed on the rule's RelationId and RuleNumber, both
                    ' integers taken from the current rule row. RuleNumber is a Short and goes
                    ' through CInt before CStr.
                    SqlText = "Select * From RelationRulePaths Where RelationId=" & CStr(RuleRow.RelationId) & " and RuleNumber=" & CStr(CInt(RuleRow.RuleNumber))
                    ' The path query runs on a second connection, built from the old database's
                    ' connection string and opened on first use, while the outer Reader is still
                    ' open on the main connection. The same connection is reused for every later
                    ' rule and is closed in Finally.
                    If Globals.cOldAdoNet.IsSqlServer Then
                        If SqlConn Is Nothing Then
                            SqlConn = New SqlConnection(Globals.cOldAdoNet.SQLDBConnection.ConnectionString)
                            SqlConn.Open()
                        End If
                        PathReader = (New SqlCommand(SqlText, SqlConn) With {.CommandTimeout = 300}).ExecuteReader()
                    Else
                        If OleConn Is Nothing Then
                            OleConn = New OleDbConnection(Globals.cOldAdoNet.OleDBConnection.ConnectionString)
                            OleConn.Open()
                        End If
                        PathReader = (New OleDbCommand(SqlText, OleConn) With {.CommandTimeout = 300}).ExecuteReader()
                    End If
                    With PathReader
                        Dim RootNumberOrd As Integer = .GetOrdinal("RootNumber")
                        Dim ActionOrd As Integer = .GetOrdinal("Action")
                        Dim PathFlagsOrd As Integer = .GetOrdinal("Flags")
                        If UpgradeFrom >= 50 Then
                            If UpgradeFrom >= 80 Then
                                PathAlterUserOrd = .GetOrdinal("AlterUser")
                                PathAlterDateOrd = .GetOrdinal("AlterDate")
                            Else
                                PathAlterUserOrd = .GetOrdinal("LastAlterUser")
                                PathAlterDateOrd = .GetOrdinal("LastAlterDate")
                            End If
                        End If
                        While .Read()
                            Copy_TestCancel(100)
                            PathRow = Globals.cSyncDBAccess.Tables.RelationRulePaths.NewRelationRulePathsRow()
                            ' The key is copied from the parent rule rather than read from the
                            ' path row, so every path row matches a rule added in the same batch.
                            PathRow.RelationId = RuleRow.RelationId
                            PathRow.RuleNumber = RuleRow.RuleNumber
                            PathRow.RootNumber = .GetInt16(RootNumberOrd)
                            PathRow.Action = .GetByte(ActionOrd)
                            PathRow.Flags = .GetInt32(PathFlagsOrd)
                            ' From version 50 the path audit fields are read. Older sources get
                            ' "Upgrade" and the current UTC time, as job definitions do.
                            If UpgradeFrom >= 50 Then
                                PathRow.AlterUser = .GetString(PathAlterUserOrd)
                                PathRow.AlterDate = MELRADEX_UseDBDateZero(.GetValue(PathAlterDateOrd), False)
                            Else
                                PathRow.AlterUser = "Upgrade"
                                PathRow.AlterDate = DateTime.UtcNow
                            End If
                            Globals.cSyncDBAccess.Tables.RelationRulePaths.AddRelationRulePathsRow(PathRow)
                            RowCount += 1
                        End While
                    End With
                    ' Each rule's PathReader is closed before the next rule's query, since that
                    ' query reuses the same private connection.
                    If PathReader IsNot Nothing Then
                        PathReader.Close()
                        PathReader = Nothing
                    End If

                    ' Flushing happens only after a rule and all its paths are buffered, so a rule
                    ' never lands in a different batch from its paths. A batch can therefore
                    ' exceed 200; for example, 198 buffered rows plus a rule with 5 paths flushes
                    ' 204.
                    If RowCount >= 200 Then
                        ' Both tables are written inside one transaction on Globals.cAdoNet, rules
                        ' before paths, so each batch of rules and their paths is committed
                        ' together.
                        Globals.cAdoNet.BeginTransaction(System.Transactions.IsolationLevel.Unspecified, -1)
                        Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.RelationRules)
                        Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.RelationRulePaths)
                        Globals.cAdoNet.CommitTransaction(False)
                        RowCount = 0
                        Globals.cSyncDBAccess.Tables.RelationRules.Clear()
                        Globals.cSyncDBAccess.Tables.RelationRulePaths.Clear()
                    End If
                End While
            End With
            If Reader IsNot Nothing Then
                Reader.Close()
                Reader = Nothing
            End If
            ' Commits the remainder in the same way, then frees both adapters and clears both
            ' buffers.
            Globals.cAdoNet.BeginTransaction(System.Transactions.IsolationLevel.Unspecified, -1)
            Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.RelationRules)
            Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.RelationRulePaths)
            Globals.cAdoNet.CommitTransaction(False)
            Globals.cSyncDBAccess.DataAdapterFree(Globals.cSyncDBAccess.Tables.RelationRulePaths)
            Globals.cSyncDBAccess.DataAdapterFree(Globals.cSyncDBAccess.Tables.RelationRules)
            Globals.cSyncDBAccess.Tables.RelationRules.Clear()
            Globals.cSyncDBAccess.Tables.RelationRulePaths.Clear()
        Catch ex As Exception
            Throw
        Finally
            If Reader IsNot Nothing Then
                Reader.Close()
                Reader = Nothing
            End If
            If PathReader IsNot Nothing Then
                PathReader.Close()
                PathReader = Nothing
            End If
            ' Closes and disposes the private connections opened for the path queries.
            If OleConn IsNot Nothing Then
                OleConn.Close()
                OleConn.Dispose()
                OleConn = Nothing
            End If
            If SqlConn IsNot Nothing Then
                SqlConn.Close()
                SqlConn.Dispose()
                SqlConn = Nothing
            End If
            SPICommonSource.cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

End Class
