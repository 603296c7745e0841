' Upgrades an existing MELRADEX database to the current schema version. Adjacent versions are
' changed in place with ALTER TABLE statements, and older releases are moved by copying every
' table into a freshly prepared database. The in-place steps run SQL through cAdoNet and then
' stamp the new version; ConvertDatabase72to74 chains into ConvertDatabase73to74. The
' whole-database converters call CopyDatabasePrepare with the m_New* settings, copy tables in a
' fixed order, create defaults and call CopyDatabaseFinish. On failure their Finally blocks swap
' cAdoNet back to cOldAdoNet, re-point cSyncDBAccess and delete a new Jet file. Every method
' brackets its work with MELRADEX_RoutinePush and MELRADEX_RoutinePop.
#Region "MELRADEXSyncUtil namespace imports"

Imports MELRADEXCommonSource
Imports SyncCommonSource

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Transactions
Imports System.Reflection

Imports MELRADEXSec

Imports SyviRel
Imports SyncDBLib

Imports Telerik.Windows.Controls

Imports Microsoft.Win32

#End Region 'MELRADEXSyncUtil namespace imports

Partial Public Class MELRADEXSyncUtil : Implements IDisposable

  ''' <summary>
  ''' Schema version this code treats as current; ConvertDatabase83to84 writes this value into
  ''' DBVersion, so it must equal the target of the last in-place step.
  ''' </summary>
  Private Const m_CurrentDBVersion As Integer = 84 'current local database version
  ''' <summary>
  ''' When a whole-database conversion fails and m_NewDBFormat is "Jet", the file at this path is
  ''' deleted.
  ''' </summary>
  Private m_NewDataSource As String = "" 'path and filename for existing database as entered into MELRADEX UI 
  Private m_NewSQLServer As String = "" 'server for SQL database as entered into MELRADEX UI
  ''' <summary>
  ''' Passed to CopyDatabasePrepare alongside m_NewSQLServer by every whole-database converter.
  ''' </summary>
  Private m_NewSQLFailServer As String = ""
  Private m_NewSQLDatabase As String = "" 'database name for SQL database as entered into MELRADEX UI 
  Private m_NewRegister1 As String = "" 'first registry entry if MELRADEX started at startup
  Private m_NewRegister2 As String = "" 'second registry entry if MELRADEX started at startup
  ''' <summary>
  ''' In this file it is compared only with the literal "Jet", to decide whether a failed conversion
  ''' removes the new file at m_NewDataSource.
  ''' </summary>
  Private m_NewDBFormat As String 'database format
  ''' <summary>
  ''' When True, ConvertDatabase32ToCurrent shows an alert built from messages 945, 5606 and 5607
  ''' before finishing.
  ''' </summary>
  Private m_MonitorUpgrade As Boolean 'upgrade from presync circa build 821 to at least build 2007 needed
  ''' <summary>
  ''' Read only when m_MonitorUpgrade is True; it appends message 5608 after a blank line to that
  ''' alert.
  ''' </summary>
  Private m_MonitorHeld As Boolean

#Region "Move to current database version for MELRADEX version 8.0 (see method bodies for comments)"

  ''' <summary>
  ''' Convert 83 database to 84
  ''' Changes required:
  '''   Add Servers.TimeoutSeconds column
  '''     Default 0
  '''   Update  MELRADEX_Control.DBVersion  to 84
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ConvertDatabase83to84() As Boolean
    ' Holds the id returned by RoutinePush; it is popped in Finally so the routine stack stays
    ' balanced on success and on exception.
    Dim RoutineId As Integer
    Dim Ok As Boolean = False
    Try
      ' The routine name comes from reflection here, giving
      ' "MELRADEXSyncUtil.ConvertDatabase83to84", while the other methods pass a literal name.
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil." & System.Reflection.MethodBase.GetCurrentMethod().Name)

      ' This Servers column is a smallint, while the matching AgentConfigs column added by
      ' ConvertDatabase73to74 is an int.
      cAdoNet.ExecuteCmd("ALTER TABLE Servers ADD TimeoutSeconds smallint Not NULL DEFAULT 0 ") 'Default Timeout in Seconds

      ' The version is written through cSyncDBAccess from m_CurrentDBVersion, so after this step
      ' DBVersion reads 84.
      cSyncDBAccess.ControlValueSet("DBVersion", m_CurrentDBVersion)

      ' Ok becomes True only after both statements ran without throwing; any exception skips this
      ' line and the method returns False.
      Ok = True

    Catch ex As Exception
      ' The exception is recorded but not rethrown, so callers learn of the failure only through
      ' the False result.
      MELRADEX_AssertErrAttach(ex, "", "")
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
    Return Ok
  End Function

  ''' <summary>
  ''' Convert 73 database to 74
  ''' Changes required:
  '''   Add AgentConfig.TimeoutSeconds column
  '''     Default 0
  '''   Update  MELRADEX_Control.DBVersion  to 74
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ConvertDatabase73to74() As Boolean
    Dim RoutineId As Integer
    Dim Ok As Boolean = False
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.ConvertDatabase73to74")

      cAdoNet.ExecuteCmd("ALTER TABLE AgentConfigs ADD TimeoutSeconds int Not NULL DEFAULT 0 ") 'Default Timeout in Seconds

      ' Unlike ConvertDatabase83to84, the version is written with a direct UPDATE and the fixed
      ' number 74, not through ControlValueSet.
      cAdoNet.ExecuteCmd("Update MELRADEX_Control Set IntegerValue=74 where ItemName='DBVersion' ")

      Ok = True

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
    Return Ok
  End Function

  ''' <summary>
  ''' Convert 72 database to 74
  ''' Changes required:
  '''   Add AgentConfigs.LimitBytesPerMS   column
  '''     Default 0
  '''   Add AgentConfigs.LimitPercentOfNet  column
  '''     Default  1.0
  '''   Add Servers.SystemLimitBytesPerMS  column
  '''     Default 0
  '''   Add Servers.SystemLimitPercentOfNet  column
  '''     Default  1.0
  '''   Call ConvertDatabase73to74 to add AgentConfigs.TimeoutSeconds and update MELRADEX_Control.DBVersion to 74
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ConvertDatabase72to74() As Boolean
    Dim RoutineId As Integer
    Dim Ok As Boolean = False
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.ConvertDatabase72to74")

      cAdoNet.ExecuteCmd("ALTER TABLE AgentConfigs ADD LimitBytesPerMS float NOT NULL DEFAULT 0, LimitPercentOfNet float NOT NULL DEFAULT 1 ")
      'set all existing to same values
      cAdoNet.ExecuteCmd("Update AgentConfigs Set LimitBytesPerMS = 0, LimitPercentOfNet = 1 ")

      cAdoNet.ExecuteCmd("ALTER TABLE Servers ADD SystemLimitBytesPerMS float NOT NULL DEFAULT 0, SystemLimitPercentOfNet float NOT NULL DEFAULT 1 ")
      'set all existing to same values
      cAdoNet.ExecuteCmd("Update Servers Set SystemLimitBytesPerMS = 0, SystemLimitPercentOfNet = 1 ")

      'change final table from 73 to 74
      Ok = ConvertDatabase73to74()

    Catch ex As Exception
      ' An exception from the four statements above lands here with Ok still False. A failure
      ' inside ConvertDatabase73to74 is caught there and arrives here only as its False result.
      MELRADEX_AssertErrAttach(ex, "", "")
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
    Return Ok

  End Function

#End Region

#Region "Database Merger"

  ''' <summary>
  ''' Convert 6.x and 7.x database to current
  ''' </summary>
  ''' <param name="UpgradeFrom"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ConvertDatabase6x7xtoCurrent(UpgradeFrom As Integer) As Boolean
    Dim RoutineId As Integer
    Dim ok As Boolean = False
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.ConvertDatabase6x7xtoCurrent")
      ' Resets CancelRequested before the copy begins; among the converters, only this one resets
      ' it.
      CancelRequested = False

      ' Sources older than 62 first go through ConvertDatabase60to62 with the original
      ' UpgradeFrom, so 61 goes through it while 62 and later skip it; its result is not checked.
      If UpgradeFrom < 62 Then
        ConvertDatabase60to62(UpgradeFrom)
      End If

      ' The new database is prepared before any table is copied, and every call below follows it;
      ' the same seven arguments are used by all four whole-database converters.
      CopyDatabasePrepare(m_NewSQLDatabase, m_NewSQLServer, m_NewSQLFailServer, m_NewDataSource, m_NewRegister1, m_NewRegister2, "~~New.mdb")

      ' Tables are copied in a fixed sequence, and each copy receives the source version
      ' UpgradeFrom.
      CopyControlTable(UpgradeFrom)
      CopyDesktopFoldersTable(UpgradeFrom)
      CopyServersTable(UpgradeFrom)
      CopyAgentLogonsTable(UpgradeFrom)
      CopyAgentConfigsTable(UpgradeFrom)
      CopyAgentAdaptersTable(UpgradeFrom)
      CopyAgentConnectionsTable(UpgradeFrom)
      CopyLicensesTable(UpgradeFrom)
      CopyRelationRootsTable(UpgradeFrom)
      CopyRootPathsTable(UpgradeFrom)
      CopySecurityTable(UpgradeFrom)
      CopySchedulesTable(UpgradeFrom)
      CopyJobDefinitionsTable(UpgradeFrom)
      CopyArchiveRulesTable(UpgradeFrom)
      CopyArchiveRuleIntervalsTable(UpgradeFrom)
      ' Default archive rules are created after the old rules and intervals have been copied and
      ' before the relation rules.
      CreateDefaultArchiveRules()
      CopyRelationRulesTable(UpgradeFrom)
      CopyJobLogTable(UpgradeFrom)

      CopySmtpProfilesTable(UpgradeFrom)
      CopyAlertDefnsTable(UpgradeFrom)
      CopyFtpProfilesTable(UpgradeFrom)
      CopyPriorityDefinitionsTable(UpgradeFrom)
      CopyMonitorIntervalsTable(UpgradeFrom)
      CopyJobStatisticsTable(UpgradeFrom)

      ' False is passed here; only ConvertDatabase32ToCurrent passes True.
      CopyJobTables(False, UpgradeFrom)

      ' Default security is created after all the copied tables, including the job tables.
      CreateDefaultSecurity()

      ' Alert filters and alerts are copied after CreateDefaultSecurity; the 4x and 5x converters
      ' do not copy these two tables.
      CopyAlertFiltersTable(UpgradeFrom)
      CopyAlertsTable(UpgradeFrom)

      ' ok carries CopyDatabaseFinish's result; an exception before this line leaves ok False.
      ok = CopyDatabaseFinish()

      ' Runs after CopyDatabaseFinish and only for sources below 70; for example, UpgradeFrom 65
      ' runs it and 72 does not.
      If UpgradeFrom < 70 Then RemoveLocalAgentReferences() 'Phase One 8.0 databases already have no references

    Catch ex As Exception
      ' The error is recorded first, and the debug notification is raised only when the recorded
      ' number is not SIError_MsgAlreadyPosted, so a message already shown is not shown twice.
      MELRADEX_AssertErrAttach(ex, "", "")
      If cMELRADEX.MELRADEXErr_Number <> ENums.SPIERR_NUMBER.SIError_MsgAlreadyPosted Then
        'check for error not already posted (should always be the case)
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End If
    Finally
      ' Rollback runs only on failure and only when both connection objects exist. The new
      ' connection is closed and disposed, cAdoNet is pointed back at the old one, and
      ' cSyncDBAccess is told to use it again.
      If ok = False Then
        If cAdoNet IsNot Nothing AndAlso cOldAdoNet IsNot Nothing Then
          cAdoNet.CloseDB()
          cAdoNet.Dispose()
          cAdoNet = cOldAdoNet
          cOldAdoNet = Nothing
          cSyncDBAccess.SetAdoNet(cAdoNet)
          ' For a Jet target the new file is removed; a SQL target is left in place.
          If m_NewDBFormat = "Jet" Then DeleteFileWithRetry(m_NewDataSource)
        End If
      End If
      ' The old-database OLE DB and SQL connections are closed if open and then disposed, whether
      ' or not the conversion succeeded.
      If OldDB_OleConnection IsNot Nothing Then
        If OldDB_OleConnection.State = ConnectionState.Open Then
          OldDB_OleConnection.Close()
        End If
        OldDB_OleConnection.Dispose()
        OldDB_OleConnection = Nothing
      End If
      If OldDB_SQLConnection IsNot Nothing Then
        If OldDB_SQLConnection.State = ConnectionState.Open Then
          OldDB_SQLConnection.Close()
        End If
        OldDB_SQLConnection.Dispose()
        OldDB_SQLConnection = Nothing
      End If
      ' On success cOldAdoNet is still set and is closed and disposed here; after a rollback it
      ' was cleared above, so this block is skipped.
      If cOldAdoNet IsNot Nothing Then
        cOldAdoNet.CloseDB()
        cOldAdoNet.Dispose()
        cOldAdoNet = Nothing
      End If
      ' Popped last, so the routine frame also covers the cleanup.
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
    Return ok
  End Function

  ''' <summary>
  ''' Convert 5x database to current database
  ''' </summary>
  ''' <param name="UpgradeFrom"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ConvertDatabase5xToCurrent(ByRef UpgradeFrom As Integer) As Boolean
    Dim RoutineId As Integer
    Dim ok As Boolean = False
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.ConvertDatabase5xToCurrent")

      CopyDatabasePrepare(m_NewSQLDatabase, m_NewSQLServer, m_NewSQLFailServer, m_NewDataSource, m_NewRegister1, m_NewRegister2, "~~New.mdb")
      'CopyDatabasePrepare specifies the new database

      CopyControlTable(UpgradeFrom)
      ' Unlike the 6x/7x converter, this path copies no agent adapters, agent connections, alert
      ' filters or alerts, and it does not call ConvertDatabase60to62.
      CopyDesktopFoldersTable(UpgradeFrom)
      CopyServersTable(UpgradeFrom)
      CopyAgentLogonsTable(UpgradeFrom)
      CopyAgentConfigsTable(UpgradeFrom)
      CopyLicensesTable(UpgradeFrom)
      CopyRelationRootsTable(UpgradeFrom)
      CopyRootPathsTable(UpgradeFrom)
      CopySecurityTable(UpgradeFrom)
      CopySchedulesTable(UpgradeFrom)
      CopyJobDefinitionsTable(UpgradeFrom)
      CopyArchiveRulesTable(UpgradeFrom)
      CopyArchiveRuleIntervalsTable(UpgradeFrom)
      CreateDefaultArchiveRules()
      CopyRelationRulesTable(UpgradeFrom)
      CopyJobLogTable(UpgradeFrom)

      CopySmtpProfilesTable(UpgradeFrom)
      CopyAlertDefnsTable(UpgradeFrom)
      CopyFtpProfilesTable(UpgradeFrom)
      CopyPriorityDefinitionsTable(UpgradeFrom)
      CopyMonitorIntervalsTable(UpgradeFrom)
      CopyJobStatisticsTable(UpgradeFrom)

      CopyJobTables(False, UpgradeFrom)

      CreateDefaultSecurity()

      ok = CopyDatabaseFinish()

      ' Runs whenever CopyDatabaseFinish returned without throwing, with no version test, unlike
      ' the 6x/7x path.
      RemoveLocalAgentReferences()

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      If cMELRADEX.MELRADEXErr_Number <> ENums.SPIERR_NUMBER.SIError_MsgAlreadyPosted Then
        'check for error not already posted (should always be the case)
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End If
    Finally
      ' Same rollback and connection cleanup as in ConvertDatabase6x7xtoCurrent.
      If ok = False Then
        'Upgrade did not succeed, so reopen old database and restore
        If cAdoNet IsNot Nothing AndAlso cOldAdoNet IsNot Nothing Then
          'Close cAdoNet (pointing to new database) then Dispose, reset both instances, and delete destination file
          cAdoNet.CloseDB()
          cAdoNet.Dispose()
          cAdoNet = cOldAdoNet
          cOldAdoNet = Nothing
          cSyncDBAccess.SetAdoNet(cAdoNet)
          If m_NewDBFormat = "Jet" Then DeleteFileWithRetry(m_NewDataSource)
        End If
      End If
      If OldDB_OleConnection IsNot Nothing Then
        If OldDB_OleConnection.State = ConnectionState.Open Then
          OldDB_OleConnection.Close()
        End If
        OldDB_OleConnection.Dispose()
        OldDB_OleConnection = Nothing
      End If
      If OldDB_SQLConnection IsNot Nothing Then
        If OldDB_SQLConnection.State = ConnectionState.Open Then
          OldDB_SQLConnection.Close()
        End If
        OldDB_SQLConnection.Dispose()
        OldDB_SQLConnection = Nothing
      End If
      If cOldAdoNet IsNot Nothing Then
        cOldAdoNet.CloseDB()
        cOldAdoNet.Dispose()
        cOldAdoNet = Nothing
      End If
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
    Return ok
  End Function

  ''' <summary>
  ''' Convert 32 database to current database
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ConvertDatabase32ToCurrent() As Boolean
    Dim RoutineId As Integer
    Dim ok As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.ConvertDatabase32ToCurrent")

      CopyDatabasePrepare(m_NewSQLDatabase, m_NewSQLServer, m_NewSQLFailServer, m_NewDataSource, m_NewRegister1, m_NewRegister2, "~~New.mdb")

      ' Every copy call on this path uses the fixed source version 32; there is no UpgradeFrom
      ' parameter.
      CopyControlTable(32)
      ' The desktop folders table is created rather than copied; the 4x converter does the same.
      CreateDesktopFoldersTable()
      CopyServersTable(32)
      CopyRelationRootsTable(32)
      CopyRootPathsTable(32)
      CopySchedulesTable(32)
      CopyJobDefinitionsTable(32)
      CreateDefaultArchiveRules()
      CopyRelationRulesTable(32)
      CopyJobLogTable(32)

      CopySmtpProfilesTable(32)
      CopyAlertDefnsTable(32)
      CopyFtpProfilesTable(32)
      CopyPriorityDefinitionsTable(32)
      CopyMonitorIntervalsTable(32)

      ' This is the only path that passes True as the first argument.
      CopyJobTables(True, 32)

      CreateDefaultSecurity()

      ' The alert is shown before CopyDatabaseFinish, so it appears even if finishing later fails.
      ' With both flags True, the text is messages 945, 5606 and 5607, then two line breaks, then
      ' 5608.
      If m_MonitorUpgrade Then
        Dim BMsg As String = MELRADEX_Msg(945)
        BMsg &= MELRADEX_Msg(5606)
        BMsg &= MELRADEX_Msg(5607)
        If m_MonitorHeld Then
          BMsg &= Environment.NewLine & Environment.NewLine &
            MELRADEX_Msg(5608)
        End If
        g_WPFThemes.DisplayAlert(BMsg)
      End If

      ok = CopyDatabaseFinish()
      RemoveLocalAgentReferences()

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      If cMELRADEX.MELRADEXErr_Number <> ENums.SPIERR_NUMBER.SIError_MsgAlreadyPosted Then
        'check for error not already posted (should always be the case)
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End If
    Finally
      ' The whole cleanup is wrapped so that any exception it raises is discarded and the method
      ' still returns ok; such an exception ends the cleanup at the step that threw.
      Try
        If ok = False Then
          'Upgrade did not succeed, so reopen old database and restore
          If cAdoNet IsNot Nothing AndAlso cOldAdoNet IsNot Nothing Then
            'Close cAdoNet (pointing to new database) then Dispose, reset both instances, and delete destination file
            cAdoNet.CloseDB()
            cAdoNet.Dispose()
            cAdoNet = cOldAdoNet
            cOldAdoNet = Nothing
            cSyncDBAccess.SetAdoNet(cAdoNet)
            If m_NewDBFormat = "Jet" Then DeleteFileWithRetry(m_NewDataSource)
          End If
        End If
        If OldDB_OleConnection IsNot Nothing Then
          If OldDB_OleConnection.State = ConnectionState.Open Then
            OldDB_OleConnection.Close()
          End If
          OldDB_OleConnection.Dispose()
          OldDB_OleConnection = Nothing
        End If
        If OldDB_SQLConnection IsNot Nothing Then
          If OldDB_SQLConnection.State = ConnectionState.Open Then
            OldDB_SQLConnection.Close()
          End If
          OldDB_SQLConnection.Dispose()
          OldDB_SQLConnection = Nothing
        End If
        If cOldAdoNet IsNot Nothing Then
          cOldAdoNet.CloseDB()
          cOldAdoNet.Dispose()
          cOldAdoNet = Nothing
        End If
        cMELRADEX.MELRADEX_RoutinePop(RoutineId)
      Catch ex As Exception
      End Try
    End Try
    Return ok
  End Function

  ''' <summary>
  ''' Convert 4x database to current database
  ''' </summary>
  ''' <param name="UpgradeFrom"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function ConvertDatabase4xToCurrent(ByRef UpgradeFrom As Integer) As Boolean

    Dim RoutineId As Integer
    Dim ok As Boolean = False

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.ConvertDatabase4xToCurrent")

      CopyDatabasePrepare(m_NewSQLDatabase, m_NewSQLServer, m_NewSQLFailServer, m_NewDataSource, m_NewRegister1, m_NewRegister2, "~~New.mdb")
      'CopyDatabasePrepare specifies the new database

      CopyControlTable(UpgradeFrom)
      CreateDesktopFoldersTable()
      CopyServersTable(UpgradeFrom)
      ' For 4x sources, AgentConfigs and Licenses are copied but AgentLogons and Security are not;
      ' security rows come only from CreateDefaultSecurity.
      CopyAgentConfigsTable(UpgradeFrom)
      CopyLicensesTable(UpgradeFrom)
      CopyRelationRootsTable(UpgradeFrom)
      CopyRootPathsTable(UpgradeFrom)
      CopySchedulesTable(UpgradeFrom)
      CopyJobDefinitionsTable(UpgradeFrom)
      ' Archive rules, their intervals and job statistics are copied only from version 41 up. For
      ' example, UpgradeFrom 40 skips them but still gets CreateDefaultArchiveRules below.
      If UpgradeFrom >= 41 Then
        CopyArchiveRulesTable(UpgradeFrom)
        CopyArchiveRuleIntervalsTable(UpgradeFrom)
      End If
      CreateDefaultArchiveRules()
      CopyRelationRulesTable(UpgradeFrom)
      CopyJobLogTable(UpgradeFrom)

      CopySmtpProfilesTable(UpgradeFrom)
      CopyAlertDefnsTable(UpgradeFrom)
      CopyFtpProfilesTable(UpgradeFrom)
      CopyPriorityDefinitionsTable(UpgradeFrom)
      CopyMonitorIntervalsTable(UpgradeFrom)
      If UpgradeFrom >= 41 Then
        CopyJobStatisticsTable(UpgradeFrom)
      End If

      CopyJobTables(False, UpgradeFrom)

      CreateDefaultSecurity()

      ok = CopyDatabaseFinish()

      RemoveLocalAgentReferences()

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      If cMELRADEX.MELRADEXErr_Number <> ENums.SPIERR_NUMBER.SIError_MsgAlreadyPosted Then
        'check for error not already posted (should always be the case)
        g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      End If
    Finally
      ' Same rollback and connection cleanup as in ConvertDatabase6x7xtoCurrent.
      If ok = False Then
        'Upgrade did not succeed, so reopen old database and restore
        If cAdoNet IsNot Nothing AndAlso cOldAdoNet IsNot Nothing Then
          'Close cAdoNet (pointing to new database) then Dispose, reset both instances, and delete destination file
          cAdoNet.CloseDB()
          cAdoNet.Dispose()
          cAdoNet = cOldAdoNet
          cOldAdoNet = Nothing
          cSyncDBAccess.SetAdoNet(cAdoNet)
          If m_NewDBFormat = "Jet" Then DeleteFileWithRetry(m_NewDataSource)
        End If
      End If
      If OldDB_OleConnection IsNot Nothing Then
        If OldDB_OleConnection.State = ConnectionState.Open Then
          OldDB_OleConnection.Close()
        End If
        OldDB_OleConnection.Dispose()
        OldDB_OleConnection = Nothing
      End If
      If OldDB_SQLConnection IsNot Nothing Then
        If OldDB_SQLConnection.State = ConnectionState.Open Then
          OldDB_SQLConnection.Close()
        End If
        OldDB_SQLConnection.Dispose()
        OldDB_SQLConnection = Nothing
      End If
      If cOldAdoNet IsNot Nothing Then
        cOldAdoNet.CloseDB()
        cOldAdoNet.Dispose()
        cOldAdoNet = Nothing
      End If
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
    Return ok

  End Function

#End Region

#Region "Set Default Priorities"

  ''' <summary>
  ''' Seeds the PriorityDefinitions table with Low, Normal and High rows when the loaded table holds
  ''' no rows.
  ''' </summary>
  Private Sub SetDefaultPriorities()
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.SetDefaultPriorities")

      ' Exit Sub inside Try still runs Finally, so the routine id is popped on this early return.
      If cSyncDBAccess.Tables.PriorityDefinitions.Rows.Count > 0 Then Exit Sub
      ' Called only after the emptiness check, so a table that already has rows is left untouched.
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, True)
      Dim NewPri As DBTables.PriorityDefinitionsRow = cSyncDBAccess.Tables.PriorityDefinitions.NewPriorityDefinitionsRow
      NewPri.PriorityName = "Low"
      ' Ids come from ControlNumIncrement in call order, so Low, Normal and High receive the
      ' counter's values in that order.
      NewPri.PriorityId = cSyncDBAccess.ControlNumIncrement("PriorityId")
      ' Low differs from Normal and High in MaxNetLoad 50, EventDelay 180 and TaskPriority 0; the
      ' QOS-related fields match in all three rows.
      NewPri.MaxNetLoad = 50
      NewPri.EventDelay = 180
      NewPri.TaskPriority = 0
      NewPri.NumThreads = 0
      NewPri.UseQOS = False
      NewPri.DelayVariation = -1
      NewPri.Latency = -1
      NewPri.MaxSduSize = 0
      NewPri.MinPolicedSize = -1
      NewPri.PeakBandwidth = 0
      NewPri.ServiceType = 2
      NewPri.TokenBucketSize = 8192
      NewPri.TokenRate = 1310720
      NewPri.AlterDate = Date.UtcNow
      NewPri.AlterUser = "System"
      NewPri.Flags = 0
      cSyncDBAccess.Tables.PriorityDefinitions.AddPriorityDefinitionsRow(NewPri)

      NewPri = cSyncDBAccess.Tables.PriorityDefinitions.NewPriorityDefinitionsRow
      With NewPri
        .PriorityName = "Normal"
        .PriorityId = cSyncDBAccess.ControlNumIncrement("PriorityId")
        ' Normal's newly issued id is stored as DefaultPriorityId, which makes Normal the default
        ' priority.
        cSyncDBAccess.ControlValueSet("DefaultPriorityId", NewPri.PriorityId)
        .MaxNetLoad = 100
        .EventDelay = 5
        .TaskPriority = 2
        .NumThreads = 0
        .UseQOS = False
        .DelayVariation = -1
        .Latency = -1
        .MaxSduSize = 0
        .MinPolicedSize = -1
        .PeakBandwidth = 0
        .ServiceType = 2
        .TokenBucketSize = 8192
        .TokenRate = 1310720
        .AlterDate = Date.UtcNow
        .AlterUser = "System"
        .Flags = 0
      End With
      cSyncDBAccess.Tables.PriorityDefinitions.AddPriorityDefinitionsRow(NewPri)

      NewPri = cSyncDBAccess.Tables.PriorityDefinitions.NewPriorityDefinitionsRow
      With NewPri
        .PriorityName = "High"
        .PriorityId = cSyncDBAccess.ControlNumIncrement("PriorityId")
        .MaxNetLoad = 100
        .EventDelay = 5
        ' High matches Normal in every field except TaskPriority, which is 3 instead of 2.
        .TaskPriority = 3
        .NumThreads = 0
        .UseQOS = False
        .DelayVariation = -1
        .Latency = -1
        .MaxSduSize = 0
        .MinPolicedSize = -1
        .PeakBandwidth = 0
        .ServiceType = 2
        .TokenBucketSize = 8192
        .TokenRate = 1310720
        .AlterDate = Date.UtcNow
        .AlterUser = "System"
        .Flags = 0
      End With
      cSyncDBAccess.Tables.PriorityDefinitions.AddPriorityDefinitionsRow(NewPri)

      'write out changes to database and clear changes out of the working table
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.PriorityDefinitions)
      ' Clearing after the update empties the in-memory table, so the rows just written are not
      ' kept in cSyncDBAccess.Tables.
      cSyncDBAccess.Tables.PriorityDefinitions.Clear()
    Catch ex As Exception
      ' Rethrown with Throw, which keeps the original stack trace; unlike the converters, this
      ' method leaves failure handling to its caller.
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try
  End Sub

#End Region

End Class
