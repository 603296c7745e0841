' Copies archive-rule and agent networking tables from an old database into the new schema. Each
' routine reads the old rows through a SQL Server or OLE DB data reader and writes them through
' the typed tables and data adapters of cSyncDBAccess. The pattern is the same in every routine:
' clear and init the target table, resolve column ordinals once, convert each row, write to the
' database every 200 rows, then do a final update and free the adapter. The UpgradeFrom number
' decides which old column names are read, which conversions apply, and which routines return at
' once. CopyArchiveRulesTable builds interval rows itself for sources below 70, and
' CopyAgentConfigsTable builds AgentConnections rows for sources below 80 from the two fields,
' which are only read here.
Imports SyviRel
Imports DorleTra
Imports SyncDBLib
Imports System.Windows.Forms
Imports MELRADEXLicenseLib4
Imports MELRADEXServerSetTypes
Imports SyncCommonLib
Imports SyncSQLDBLib
Imports MELRADEXComConfigLib
Imports GalbeTec
Imports MELRADEXFileIOShared

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable
    ''' <summary>
    ''' Source agent ids. In CopyAgentConfigsTable each connection template is copied once per id in
    ''' this list, so an empty list means no AgentConnections rows are written for pre-80 sources.
    ''' </summary>
    Private m_SchedulerServerIds As New List(Of Integer)
    ''' <summary>
    ''' Keys are agent ids whose old AgentConfigs rows are skipped entirely in
    ''' CopyAgentConfigsTable, along with any connection template or companion row for them; only
    ''' ContainsKey is used in this file, and the values are not read.
    ''' </summary>
    Private m_ServerIdsToReplace As New Dictionary(Of Integer, Integer)

#Region "Copy Items---------------------------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' The default UpgradeFrom of 84 selects the newest column layout. For sources below 70, each
    ''' old row is treated as one interval and several rows can share an ArchiveRuleId, so this
    ''' routine collapses them into one ArchiveRules row per id and makes one ArchiveRuleIntervals
    ''' row per old row. CopyArchiveRuleIntervalsTable does nothing for those versions. The routine
    ''' also records the highest integer rule id as a control value.
    ''' </summary>
    Private Sub CopyArchiveRulesTable(Optional ByVal UpgradeFrom As Integer = 84)
        Dim RoutineId As Integer
        Dim OldDataReader As System.Data.Common.DbDataReader = Nothing
        ' Highest old rule id that came back as an Integer; it stays 0 when no old id is an
        ' Integer value.
        Dim iMaxArchiveRuleId As Integer = 0

        Try
            ' Pushed here and popped in Finally, so the pop runs on normal exit, on an exception
            ' and on an early Exit Sub alike.
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyArchiveRulesTable", -2)

            'Update Welcome Message----------
            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(978)

            'Initialize Loop-------------------------
            Copy_ResetCounter()

            'Initialize the Tables-------
            cSyncDBAccess.Tables.ArchiveRules.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRules, True)

            ' Below 70 the interval table is prepared here as well, because the interval rows are
            ' created in this routine rather than copied.
            If UpgradeFrom < 70 Then
                cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRuleIntervals, True)
            End If

            'Init the loop Counter-------
            Copy_ResetCounter()

            Dim Copy_CommandText As String
            ' Sorting by ArchiveRuleId keeps all old rows of one rule next to each other. The
            ' duplicate check below only compares against the previous row, so without this order
            ' one rule could produce several ArchiveRules rows with the same id.
            Copy_CommandText = "SELECT * from ArchiveRules Order by ArchiveRuleId"

            ' Both branches yield a DbDataReader, so everything after this point is the same for
            ' either old database type.
            If cOldAdoNet.IsSqlServer Then
                Dim cmdSql As New SqlClient.SqlCommand(Copy_CommandText, OldDB_SQLConnection)
                OldDataReader = cmdSql.ExecuteReader()

            Else
                Dim cmdOle As New OleDb.OleDbCommand(Copy_CommandText, OldDB_OleConnection)
                OldDataReader = cmdOle.ExecuteReader()
            End If

            With OldDataReader
                ' Ordinals are resolved once before the loop, and GetOrdinal throws if a column is
                ' missing, so each version threshold below must match the columns the old schema
                ' really has.
                Dim iArchiveRuleIdOrdinal As Integer = .GetOrdinal("ArchiveRuleId")
                Dim iArchiveRuleNameOrdinal As Integer = .GetOrdinal("ArchiveRuleName")
                Dim iFlagsOrdinal As Integer = .GetOrdinal("Flags")
                Dim iLastAlterDateOrdinal As Integer
                Dim iLastAlterUserOrdinal As Integer
                Dim iMaxVersions As Integer
                Dim iIntervalEnd As Integer
                Dim iLastAlter As Integer
                Dim iRecentVersions As Integer
                Dim iArchiveRetention As Integer

                ' Below 70 each old row carries its own IntervalEnd and MaxVersions, and the
                ' recent-version count is read from MaxDailyVersions. From 70 on, only
                ' RecentVersions is read here.
                If UpgradeFrom < 70 Then
                    iIntervalEnd = .GetOrdinal("IntervalEnd")
                    iMaxVersions = .GetOrdinal("MaxVersions")
                    iRecentVersions = .GetOrdinal("MaxDailyVersions")
                Else
                    iRecentVersions = .GetOrdinal("RecentVersions")
                End If
                ' Audit column bands: 80 and up read AlterDate/AlterUser, 50 to 79 read
                ' LastAlterDate/LastAlterUser, and below 50 only LastAlterUser exists, plus
                ' LastAlter from 41. Ordinals not assigned in a band stay 0 and are not read in
                ' that band.
                If UpgradeFrom >= 50 Then
                    iArchiveRetention = .GetOrdinal("ArchiveRetention")
                    If UpgradeFrom >= 80 Then
                        iLastAlterDateOrdinal = .GetOrdinal("AlterDate")
                        iLastAlterUserOrdinal = .GetOrdinal("AlterUser")

                    Else
                        iLastAlterDateOrdinal = .GetOrdinal("LastAlterDate")
                        iLastAlterUserOrdinal = .GetOrdinal("LastAlterUser")
                    End If
                Else
                    iLastAlterUserOrdinal = .GetOrdinal("LastAlterUser")
                    If UpgradeFrom >= 41 Then
                        iLastAlter = .GetOrdinal("LastAlter")
                    End If
                End If


                ' Id of the previous rule written. It starts empty, so the first row always
                ' creates a rule.
                Dim iLastArchiveRuleId As Guid = Guid.Empty
                Dim rowArchiveRule As SyncDBLib.DBTables.ArchiveRulesRow = Nothing
                Dim iCount As Integer = 0

                ' Copy_TestCancel is called once for every old row read.
                Do While OldDataReader.Read
                    Copy_TestCancel(100)

                    'create the Table row----------
                    If ArchiveRuleGuid(.GetValue(iArchiveRuleIdOrdinal)) <> iLastArchiveRuleId Then
                        ' A new ArchiveRules row is made only when the id differs from the
                        ' previous row's. Later rows with the same id only add an interval row,
                        ' below 70.
                        rowArchiveRule = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow
                        rowArchiveRule.ArchiveRuleId = ArchiveRuleGuid(.GetValue(iArchiveRuleIdOrdinal))
                        rowArchiveRule.ArchiveRuleName = .GetString(iArchiveRuleNameOrdinal)
                        ' Flags are copied here, but for sources below 70 they are reset to 0
                        ' further down, and the old value moves to the interval row instead.
                        rowArchiveRule.Flags = .GetInt32(iFlagsOrdinal)
                        rowArchiveRule.RecentVersions = OldDataReader.GetInt32(iRecentVersions)

                        If UpgradeFrom >= 50 Then
                            rowArchiveRule.ArchiveRetention = .GetDouble(iArchiveRetention)
                            rowArchiveRule.AlterDate = .GetDateTime(iLastAlterDateOrdinal)
                            rowArchiveRule.AlterUser = .GetString(iLastAlterUserOrdinal)
                        Else        '50 upgrades LastAlter to ArchiveRetention. Before that, LastAlter was really LastExecute.
                            ' From 41 to 49 the LastAlter date is read as a span from 1/1/1900;
                            ' for example, 1/31/1900 gives 30 days, or 2,592,000 seconds. A null,
                            ' a date outside the open range 1900 to 2003, or a source below 41
                            ' takes the default instead.
                            If UpgradeFrom >= 41 AndAlso Not .IsDBNull(iLastAlter) AndAlso .GetDateTime(iLastAlter) > #1/1/1900# AndAlso .GetDateTime(iLastAlter) < #1/1/2003# Then
                                rowArchiveRule.ArchiveRetention = .GetDateTime(iLastAlter).Subtract(#1/1/1900#).TotalSeconds
                            Else
                                ' The default retention in seconds is 90 × 86,400 = 7,776,000.
                                rowArchiveRule.ArchiveRetention = 7776000.0   '90 days
                            End If
                            ' Sources below 50 have no alter date, so the upgrade time is stamped.
                            ' A null LastAlterUser becomes "Upgrade".
                            rowArchiveRule.AlterDate = DateTime.UtcNow
                            If .IsDBNull(iLastAlterUserOrdinal) Then
                                rowArchiveRule.AlterUser = "Upgrade"
                            Else
                                rowArchiveRule.AlterUser = .GetString(iLastAlterUserOrdinal)
                            End If
                        End If
                        If UpgradeFrom < 70 Then
                            rowArchiveRule.Flags = 0
                        End If

                        ' Remembered so that following old rows with the same id reuse
                        ' rowArchiveRule instead of adding a duplicate rule.
                        iLastArchiveRuleId = rowArchiveRule.ArchiveRuleId

                        cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(rowArchiveRule)
                        ' iCount counts rows added to either table, and it drives the 200-row
                        ' write below.
                        iCount += 1
                    End If


                    ' Below 70 every old row, including the first of each rule, becomes one
                    ' interval row tied to the current rowArchiveRule. For example, a rule with
                    ' three old rows yields one ArchiveRules row and three interval rows.
                    If UpgradeFrom < 70 Then
                        Dim rowArchiveIntervalRule As DBTables.ArchiveRuleIntervalsRow = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow
                        rowArchiveIntervalRule.ArchiveRuleId = rowArchiveRule.ArchiveRuleId
                        With rowArchiveIntervalRule
                            ' Interval ids are new Guid strings, since these rows have no old
                            ' interval id to carry over.
                            .ArchiveRuleIntervalId = System.Guid.NewGuid.ToString
                            .Flags = OldDataReader.GetInt32(iFlagsOrdinal)
                            ' Placeholder only; IntervalEnd is overwritten below in both version
                            ' branches.
                            .IntervalEnd = 0
                            ' These audit values stay for sources below 50 and are replaced from
                            ' the old audit columns from 50 on.
                            .AlterDate = DateTime.UtcNow
                            .AlterUser = DorleTra.MELRADEXCommon.UserAndMachineNames
                            .MaxVersions = OldDataReader.GetInt32(iMaxVersions)
                        End With
                        ' Keeps the rule's Flags at 0 while the old flags live on the interval
                        ' row.
                        rowArchiveRule.Flags = 0


                        If UpgradeFrom >= 50 Then
                            rowArchiveIntervalRule.AlterDate = .GetDateTime(iLastAlterDateOrdinal)
                            rowArchiveIntervalRule.AlterUser = .GetString(iLastAlterUserOrdinal)
                            ' From 50 to 69 IntervalEnd is already a number and is copied
                            ' unchanged.
                            rowArchiveIntervalRule.IntervalEnd = .GetDouble(iIntervalEnd)
                        Else        '50 upgrades LastAlter to ArchiveRetention. Before that, LastAlter was really LastExecute.
                            ' Below 50 IntervalEnd is a date, converted by MELRADEX_DBDuration.
                            ' The result is then capped at the number of seconds from 1/1/1900 to
                            ' 8/15/2089.
                            rowArchiveIntervalRule.IntervalEnd = cMELRADEX.MELRADEX_DBDuration(.GetDateTime(iIntervalEnd))
                            If rowArchiveIntervalRule.IntervalEnd > #8/15/2089#.Subtract(#1/1/1900#).TotalSeconds Then
                                rowArchiveIntervalRule.IntervalEnd = #8/15/2089#.Subtract(#1/1/1900#).TotalSeconds
                            End If
                        End If

                        cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(rowArchiveIntervalRule)
                        ' The interval row also counts toward the batch, so the first old row of a
                        ' pre-70 rule adds 2 to iCount.
                        iCount += 1
                    End If

                    'Update the Max ID
                    If TypeOf .GetValue(iArchiveRuleIdOrdinal) Is Integer AndAlso .GetInt32(iArchiveRuleIdOrdinal) > iMaxArchiveRuleId Then
                        ' Only Integer ids are considered. If the old ids come back as any other
                        ' type, the maximum is left unchanged.
                        iMaxArchiveRuleId = .GetInt32(iArchiveRuleIdOrdinal)
                    End If

                    'Every so often, do the update
                    If iCount >= 200 Then
                        ' Write every 200 added rows. Below 70 only the interval table is cleared
                        ' afterwards, so ArchiveRules keeps its rows and rowArchiveRule stays in
                        ' its table for further intervals of the same rule. From 70 on, the rules
                        ' table is cleared instead.
                        iCount = 0
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)
                        If UpgradeFrom < 70 Then
                            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)
                            cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()
                        Else
                            cSyncDBAccess.Tables.ArchiveRules.Clear()
                        End If
                    End If

                Loop
            End With   'oldDataReader

            ' Closing here and setting the variable to Nothing lets the Finally block skip a
            ' second close.
            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If

            ' Writes whatever is left after the last 200-row batch, then releases the adapter.
            ' Below 70 the same is done for the interval table.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.ArchiveRules)
            cSyncDBAccess.Tables.ArchiveRules.Clear()

            If UpgradeFrom < 70 Then
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)
                cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.ArchiveRuleIntervals)
                cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()
            End If

            ' Stores the highest integer rule id, or 0 if there was none, under the ArchiveRuleId
            ' control value.
            cSyncDBAccess.ControlValueSet("ArchiveRuleId", iMaxArchiveRuleId)

        Catch ex As Exception
            ' Rethrows unchanged; the Try exists so that Finally closes the reader and pops the
            ' routine.
            Throw
        Finally
            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub
    ''' <summary>
    ''' Copies ArchiveRuleIntervals row for row for sources 70 and newer. For older sources
    ''' CopyArchiveRulesTable has already built the intervals, so this returns at once, with Finally
    ''' still popping the routine. The rule id goes through ArchiveRuleGuid, as it does in
    ''' CopyArchiveRulesTable.
    ''' </summary>
    Private Sub CopyArchiveRuleIntervalsTable(Optional ByVal UpgradeFrom As Integer = 84)
        Dim RoutineId As Integer
        Dim OldDataReader As System.Data.Common.DbDataReader = Nothing

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyArchiveRuleIntervalsTable", -2)

            'Nothing to do-------
            If UpgradeFrom < 70 Then Exit Sub

            'Update Welcome Message----------
            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(5640)   'Copying ArchiveRuleIntervals Table

            'Initialize Loop-------------------------
            Copy_ResetCounter()

            'Initialize the Tables-------
            cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRuleIntervals, True)

            'Init the loop Counter-------
            Copy_ResetCounter()

            Dim Copy_CommandText As String
            ' The ORDER BY groups intervals by rule, although each row here is copied
            ' independently.
            Copy_CommandText = "SELECT * from ArchiveRuleIntervals Order by ArchiveRuleId"

            If cOldAdoNet.IsSqlServer Then
                Dim cmdSql As New SqlClient.SqlCommand(Copy_CommandText, OldDB_SQLConnection)
                OldDataReader = cmdSql.ExecuteReader()
            Else
                Dim cmdOle As New OleDb.OleDbCommand(Copy_CommandText, OldDB_OleConnection)
                OldDataReader = cmdOle.ExecuteReader()
            End If

            With OldDataReader
                Dim iArchiveRuleIntervalIdOrdinal As Integer = .GetOrdinal("ArchiveRuleIntervalId")
                Dim iArchiveRuleIdOrdinal As Integer = .GetOrdinal("ArchiveRuleId")
                Dim iIntervalEnd As Integer = .GetOrdinal("IntervalEnd")
                Dim iMaxVersions As Integer = .GetOrdinal("MaxVersions")
                Dim iFlagsOrdinal As Integer = .GetOrdinal("Flags")
                Dim iLastAlterDateOrdinal As Integer
                Dim iLastAlterUserOrdinal As Integer
                ' The audit columns are AlterDate/AlterUser from 80 on and
                ' LastAlterDate/LastAlterUser from 70 to 79.
                If UpgradeFrom >= 80 Then
                    iLastAlterDateOrdinal = .GetOrdinal("AlterDate")
                    iLastAlterUserOrdinal = .GetOrdinal("AlterUser")
                Else
                    iLastAlterDateOrdinal = .GetOrdinal("LastAlterDate")
                    iLastAlterUserOrdinal = .GetOrdinal("LastAlterUser")
                End If

                Do While OldDataReader.Read
                    Copy_TestCancel(100)

                    'create the Table row----------
                    Dim row As SyncDBLib.DBTables.ArchiveRuleIntervalsRow = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow
                    With row
                        ' The old interval id is kept, unlike the new Guids minted for pre-70
                        ' sources in CopyArchiveRulesTable.
                        .ArchiveRuleIntervalId = OldDataReader.GetString(iArchiveRuleIntervalIdOrdinal)
                        .ArchiveRuleId = ArchiveRuleGuid(OldDataReader.GetValue(iArchiveRuleIdOrdinal))

                        ' Typed getters need the old column to hold exactly that type (Double,
                        ' Int32, DateTime or String). A null in any of these columns makes the
                        ' getter throw and ends the copy.
                        .IntervalEnd = OldDataReader.GetDouble(iIntervalEnd)
                        .MaxVersions = OldDataReader.GetInt32(iMaxVersions)

                        .Flags = OldDataReader.GetInt32(iFlagsOrdinal)

                        .AlterDate = OldDataReader.GetDateTime(iLastAlterDateOrdinal)
                        .AlterUser = OldDataReader.GetString(iLastAlterUserOrdinal)
                    End With

                    cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(row)

                    'Every so often, do the update
                    If cSyncDBAccess.Tables.ArchiveRuleIntervals.Rows.Count >= 200 Then
                        ' This batch is based on the table's own row count, so each write sends at
                        ' most 200 rows and the table is then emptied.
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)
                        cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()
                    End If

                Loop
            End With   'oldDataReader

            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If

            ' Writes the remaining rows (fewer than 200), then releases the adapter.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.ArchiveRuleIntervals)
            cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()

        Catch ex As Exception
            Throw
        Finally
            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub
    
    ''' <summary>
    ''' Copies AgentAdapters unchanged for sources 80 and newer. For older sources it returns at
    ''' once, and Finally still pops the routine.
    ''' </summary>
    Private Sub CopyAgentAdaptersTable(Optional ByVal UpgradeFrom As Integer = 84)
        Dim RoutineId As Integer
        Dim OldDataReader As System.Data.Common.DbDataReader = Nothing

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyAgentAdaptersTable", -2)

            'Nothing to do-------
            If UpgradeFrom < 80 Then Exit Sub

            'Update Welcome Message----------
            m_WelcomeForm.WelcomeMessage = "Copying AgentAdapters Table..."

            'Initialize Loop-------------------------
            Copy_ResetCounter()

            'Initialize the Tables-------
            cSyncDBAccess.Tables.AgentAdapters.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AgentAdapters, True)

            'Init the loop Counter-------
            Copy_ResetCounter()

            ' There is no ORDER BY here, because each adapter row is copied on its own with no
            ' grouping.
            Dim Copy_CommandText As String = "SELECT * from AgentAdapters"

            If cOldAdoNet.IsSqlServer Then
                Dim cmdSql As New SqlClient.SqlCommand(Copy_CommandText, OldDB_SQLConnection)
                ' Allows the query up to 300 seconds; this is set on both providers.
                cmdSql.CommandTimeout = 300
                OldDataReader = cmdSql.ExecuteReader()
            Else
                Dim cmdOle As New OleDb.OleDbCommand(Copy_CommandText, OldDB_OleConnection)
                cmdOle.CommandTimeout = 300
                OldDataReader = cmdOle.ExecuteReader()
            End If

            With OldDataReader
                Dim AgentAdapterIdOrdinal As Integer = .GetOrdinal("AgentAdapterId")
                Dim AgentIdOrdinal As Integer = .GetOrdinal("AgentId")
                Dim AdapterNameOrdinal As Integer = .GetOrdinal("AdapterName")
                Dim AdapterIdOrdinal As Integer = .GetOrdinal("AdapterId")
                Dim NetworkInterfaceTypeOrdinal As Integer = .GetOrdinal("NetworkInterfaceType")

                Do While OldDataReader.Read
                    Copy_TestCancel(100)

                    'create the Table row----------
                    Dim row As SyncDBLib.DBTables.AgentAdaptersRow = cSyncDBAccess.Tables.AgentAdapters.NewAgentAdaptersRow
                    With row
                        ' Each getter needs a non-null value of exactly that type in the old row,
                        ' or it throws.
                        .AgentAdapterId = OldDataReader.GetString(AgentAdapterIdOrdinal)
                        .AgentId = OldDataReader.GetInt32(AgentIdOrdinal)
                        .AdapterName = OldDataReader.GetString(AdapterNameOrdinal)
                        .AdapterId = OldDataReader.GetString(AdapterIdOrdinal)
                        .NetworkInterfaceType = OldDataReader.GetInt32(NetworkInterfaceTypeOrdinal)
                    End With

                    cSyncDBAccess.Tables.AgentAdapters.AddAgentAdaptersRow(row)

                    'Every so often, do the update
                    If cSyncDBAccess.Tables.AgentAdapters.Rows.Count >= 200 Then
                        ' Writes and clears every 200 rows to keep the in-memory table small.
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentAdapters)
                        cSyncDBAccess.Tables.AgentAdapters.Clear()
                    End If
                Loop
            End With

            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If

            ' Final write of the remaining rows, then the adapter is released.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentAdapters)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AgentAdapters)
            cSyncDBAccess.Tables.AgentAdapters.Clear()

        Catch ex As Exception
            Throw
        Finally
            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub
    ''' <summary>
    ''' Copies AgentConfigs for sources 70 and newer and reshapes pre-80 rows. Their timeout and
    ''' bandwidth limits move into AgentConnections templates, and a config without bit 64 gets a
    ''' companion row with bit 64 and default settings. Configs of agents in m_ServerIdsToReplace
    ''' are dropped. The templates are written only after all configs, once per scheduler server id.
    ''' </summary>
    Private Sub CopyAgentConfigsTable(Optional ByVal UpgradeFrom As Integer = 84)
        Dim RoutineId As Integer
        Dim OldDataReader As System.Data.Common.DbDataReader = Nothing

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyAgentConfigsTable", -2)

            'Nothing to do-------
            If UpgradeFrom < 70 Then Exit Sub

            'Update Welcome Message----------
            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(5641)   'Copying AgentConfigs Table

            'Initialize Loop-------------------------
            Copy_ResetCounter()

            'Initialize the Tables-------
            cSyncDBAccess.Tables.AgentConfigs.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AgentConfigs, True)

            'Init the loop Counter-------
            Copy_ResetCounter()
            ' Connection templates. They are created from the AgentConnections table but never
            ' added to it; only their copies are added at the end.
            Dim list As New List(Of DBTables.AgentConnectionsRow)

            Dim Copy_CommandText As String
            Copy_CommandText = "SELECT * from AgentConfigs"

            If cOldAdoNet.IsSqlServer Then
                Dim cmdSql As New SqlClient.SqlCommand(Copy_CommandText, OldDB_SQLConnection)
                cmdSql.CommandTimeout = 300
                OldDataReader = cmdSql.ExecuteReader()
            Else
                Dim cmdOle As New OleDb.OleDbCommand(Copy_CommandText, OldDB_OleConnection)
                cmdOle.CommandTimeout = 300
                OldDataReader = cmdOle.ExecuteReader()
            End If

            ' These ordinals are set only for some versions. Unset ones stay 0 and are read only
            ' inside the matching version checks.
            Dim iTimeoutSecondsOrdinal As Integer
            Dim iLimitBytesPerMSOrdinal As Integer
            Dim iLimitPercentOfNetOrdinal As Integer
            With OldDataReader
                Dim iAgentConfigIdOrdinal As Integer = .GetOrdinal("AgentConfigId")
                Dim iAgentIdOrdinal As Integer = .GetOrdinal("AgentId")
                Dim iPortNumberOrdinal As Integer = .GetOrdinal("PortNumber")
                Dim iBindingTypeOrdinal As Integer = .GetOrdinal("BindingType")
                Dim iEncryptionTypeOrdinal As Integer = .GetOrdinal("EncryptionType")
                Dim iFlagsOrdinal As Integer = .GetOrdinal("Flags")
                Dim iAlterDateOrdinal As Integer = .GetOrdinal("AlterDate")
                Dim iAlterUserOrdinal As Integer = .GetOrdinal("AlterUser")
                Dim iListenAccessNameOrdinal As Integer
                ' Column layout by version: from 80 on, ListenAccessName is read. Below 80 the
                ' name column is AccessName, TimeoutSeconds exists from 74, and the two limit
                ' columns exist from 73.
                If UpgradeFrom >= 80 Then
                    iListenAccessNameOrdinal = .GetOrdinal("ListenAccessName")
                Else
                    If UpgradeFrom >= 74 Then
                        iTimeoutSecondsOrdinal = .GetOrdinal("TimeoutSeconds")
                    End If
                    If UpgradeFrom >= 73 Then
                        iLimitBytesPerMSOrdinal = .GetOrdinal("LimitBytesPerMS")
                        iLimitPercentOfNetOrdinal = .GetOrdinal("LimitPercentOfNet")
                    End If

                    iListenAccessNameOrdinal = .GetOrdinal("AccessName")
                End If

                Do While OldDataReader.Read
                    Copy_TestCancel(100)

                    'create the Table row----------
                    Dim row As SyncDBLib.DBTables.AgentConfigsRow = cSyncDBAccess.Tables.AgentConfigs.NewAgentConfigsRow
                    With row
                        .AgentConfigId = OldDataReader.GetString(iAgentConfigIdOrdinal)
                        .AgentId = OldDataReader.GetInt32(iAgentIdOrdinal)

                        ' Agents being replaced are skipped completely: no config, template or
                        ' companion row is added, and the 200-row check does not run for them.
                        If Not m_ServerIdsToReplace.ContainsKey(.AgentId) Then
                            .PortNumber = OldDataReader.GetInt32(iPortNumberOrdinal)
                            If UpgradeFrom < 80 Then
                                ' Below 80, port 9033 is stored as 0.
                                If .PortNumber = 9033 Then
                                    .PortNumber = 0
                                End If
                            End If
                            .BindingType = OldDataReader.GetInt32(iBindingTypeOrdinal)
                            .EncryptionType = OldDataReader.GetInt32(iEncryptionTypeOrdinal)
                            .Flags = OldDataReader.GetInt32(iFlagsOrdinal)
                            If UpgradeFrom < 80 Then
                                ' Below 80, a config with the default encryption type gets bit 64
                                ' set, so Flags 3 becomes 67. Bit 64 then decides below whether a
                                ' companion row is added.
                                If .EncryptionType = CInt(ConnectionConfig.DefaultConfigEncryptionType) Then
                                    .Flags = .Flags Or 64
                                End If
                            End If
                            .ListenAccessName = OldDataReader.GetString(iListenAccessNameOrdinal)

                            .AlterDate = OldDataReader.GetDateTime(iAlterDateOrdinal)
                            .AlterUser = OldDataReader.GetString(iAlterUserOrdinal)

                            ' The row is added before the pre-80 extras, so any companion row
                            ' follows it in the table.
                            cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(row)

                            If UpgradeFrom < 80 Then
                                ' Defaults for versions without these columns are timeout 0, byte
                                ' limit 0 and percent 1, and these defaults produce no template.
                                Dim iTimeoutSeconds As Integer = 0
                                If UpgradeFrom >= 74 Then
                                    iTimeoutSeconds = OldDataReader.GetInt32(iTimeoutSecondsOrdinal)
                                End If
                                Dim dLimitBytesPerMS As Double = 0
                                Dim dLimitPercentOfNet As Double = 1
                                If UpgradeFrom >= 73 Then
                                    dLimitBytesPerMS = OldDataReader.GetDouble(iLimitBytesPerMSOrdinal)
                                    dLimitPercentOfNet = OldDataReader.GetDouble(iLimitPercentOfNetOrdinal)
                                    ' A stored percent of 0 is read as 1, so an unset column does
                                    ' not count as a real limit.
                                    If dLimitPercentOfNet = 0 Then dLimitPercentOfNet = 1
                                End If
                                ' A template is made only when some value differs from the
                                ' defaults. For example, TimeoutSeconds 30 with no limits gives
                                ' one template with timeout 30, LimitBytesPerMS 0 and
                                ' LimitPercentOfNet 1.
                                If iTimeoutSeconds <> 0 _
                                    OrElse dLimitBytesPerMS <> 0 _
                                    OrElse dLimitPercentOfNet <> 1 Then

                                    Dim rowK As DBTables.AgentConnectionsRow = cSyncDBAccess.Tables.AgentConnections.NewAgentConnectionsRow
                                    With rowK
                                        .AccessName = row.ListenAccessName  'not using OldDataReader.GetString(iAccessNameOrdinal) because it is not filled for each row of the old file
                                        .AgentConfigId = row.AgentConfigId
                                        .AlterDate = row.AlterDate
                                        .AlterUser = row.AlterUser
                                        .BestBytesPerMS = 0
                                        .Compression = 0
                                        ' This ConnectionId is a placeholder; each copy made at
                                        ' the end gets its own new id.
                                        .ConnectionId = System.Guid.NewGuid.ToString
                                        .DestAgentId = row.AgentId
                                        .Flags = 0
                                        .Latency = 0
                                        ' The connection columns hold Single and Short values, so
                                        ' the Double limits and the Integer timeout are narrowed
                                        ' here.
                                        .LimitBytesPerMS = CSng(dLimitBytesPerMS)
                                        .LimitPercentOfNet = CSng(dLimitPercentOfNet)
                                        ' The template starts with no performance data: a 1/1/1900
                                        ' test date, zero latency and best throughput, and
                                        ' priority 100.
                                        .PerformanceTestDate = #1/1/1900#
                                        .Priority = 100
                                        .RoutingAgentId = row.AgentId
                                        .SendIPAddress = ""
                                        .SourceAgentId = 0  'leave out so that we don't have conflicting relations
                                        .TimeoutSeconds = CShort(iTimeoutSeconds)
                                    End With
                                    list.Add(rowK)
                                End If

                                ' A companion is added only when bit 64 is still clear. After the
                                ' step above, that means the encryption was not the default and
                                ' the old flags lacked bit 64.
                                If CBool(row.Flags And 64) = False Then
                                    'If it is not the same for all connections, add an addional Row that is
                                    '  the same for all connections
                                    Dim rowSame As SyncDBLib.DBTables.AgentConfigsRow = cSyncDBAccess.Tables.AgentConfigs.NewAgentConfigsRow
                                    With rowSame
                                        ' The companion gets a new id, binding type 2, the default
                                        ' encryption and bit 64. It keeps the agent, listen name
                                        ' and port of the original, and the original row is left
                                        ' as it was.
                                        .AgentConfigId = Guid.NewGuid.ToString
                                        .AgentId = row.AgentId
                                        .AlterDate = DateTime.UtcNow
                                        .AlterUser = "Upgrade"
                                        .BindingType = 2
                                        .EncryptionType = CInt(ConnectionConfig.DefaultConfigEncryptionType)
                                        .Flags = row.Flags Or 64
                                        .ListenAccessName = row.ListenAccessName
                                        .PortNumber = row.PortNumber

                                    End With

                                    cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(rowSame)
                                End If
                            End If

                            'Every so often, do the update
                            If cSyncDBAccess.Tables.AgentConfigs.Rows.Count >= 200 Then
                                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)
                                cSyncDBAccess.Tables.AgentConfigs.Clear()
                            End If
                        End If
                    End With
                Loop
            End With

            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If
            ' Final write of the configs and release of their adapter, before any connection rows
            ' are created; the config table is cleared only at the end.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AgentConfigs)


            ' Each template is copied once per scheduler id. For example, 2 templates and 3
            ' scheduler ids give 6 rows, all written in a single update with no 200-row batching.
            If list.Count > 0 Then
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AgentConnections, True)
                For Each iSourceAgentId As Integer In m_SchedulerServerIds
                    For Each rowL As DBTables.AgentConnectionsRow In list
                        Dim rowM As DBTables.AgentConnectionsRow = cSyncDBAccess.Tables.AgentConnections.NewAgentConnectionsRow
                        ' CopyDataRow fills rowM from the template rowL. The two assignments after
                        ' it replace the template's placeholder ConnectionId and its SourceAgentId
                        ' of 0.
                        SyviRel.MELRADEXAdoNet.CopyDataRow(cSyncDBAccess.Tables.AgentConnections,
                                                 rowL, rowM)
                        rowM.ConnectionId = System.Guid.NewGuid.ToString
                        rowM.SourceAgentId = iSourceAgentId

                        cSyncDBAccess.Tables.AgentConnections.AddAgentConnectionsRow(rowM)

                    Next
                Next

                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConnections)
                cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AgentConnections)
            End If

            cSyncDBAccess.Tables.AgentConfigs.Clear()

        Catch ex As Exception
            Throw
        Finally
            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub

    ''' <summary>
    ''' Copies AgentConnections column for column for sources 80 and newer. Below 80 it returns at
    ''' once; in this file, the only connection rows for those sources are the ones
    ''' CopyAgentConfigsTable builds from templates.
    ''' </summary>
    Private Sub CopyAgentConnectionsTable(Optional ByVal UpgradeFrom As Integer = 84)
        Dim RoutineId As Integer
        Dim OldDataReader As System.Data.Common.DbDataReader = Nothing

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyAgentConnectionsTable", -2)

            'Nothing to do-------
            If UpgradeFrom < 80 Then Exit Sub

            'Update Welcome Message----------
            m_WelcomeForm.WelcomeMessage = "Copying AgentConnections Table..."

            'Initialize Loop-------------------------
            Copy_ResetCounter()

            'Initialize the Tables-------
            cSyncDBAccess.Tables.AgentConnections.Clear()
            ' Clears and inits the table, so no rows from an earlier routine stay in it.
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AgentConnections, True)

            'Init the loop Counter-------
            Copy_ResetCounter()

            Dim Copy_CommandText As String = "SELECT * from AgentConnections"

            If cOldAdoNet.IsSqlServer Then
                Dim cmdSql As New SqlClient.SqlCommand(Copy_CommandText, OldDB_SQLConnection)
                cmdSql.CommandTimeout = 300
                OldDataReader = cmdSql.ExecuteReader()
            Else
                Dim cmdOle As New OleDb.OleDbCommand(Copy_CommandText, OldDB_OleConnection)
                cmdOle.CommandTimeout = 300
                OldDataReader = cmdOle.ExecuteReader()
            End If

            With OldDataReader
                Dim ConnectionIdOrdinal As Integer = .GetOrdinal("ConnectionId")
                Dim SourceAgentIdOrdinal As Integer = .GetOrdinal("SourceAgentId")
                Dim DestAgentIdOrdinal As Integer = .GetOrdinal("DestAgentId")
                Dim RoutingAgentIdOrdinal As Integer = .GetOrdinal("RoutingAgentId")
                Dim AgentConfigIdOrdinal As Integer = .GetOrdinal("AgentConfigId")
                Dim AccessNameOrdinal As Integer = .GetOrdinal("AccessName")
                Dim PriorityOrdinal As Integer = .GetOrdinal("Priority")
                Dim CompressionOrdinal As Integer = .GetOrdinal("Compression")
                Dim PerformanceTestDateOrdinal As Integer = .GetOrdinal("PerformanceTestDate")
                Dim LatencyOrdinal As Integer = .GetOrdinal("Latency")
                Dim BestBytesPerMSOrdinal As Integer = .GetOrdinal("BestBytesPerMS")
                Dim LimitPercentOfNetOrdinal As Integer = .GetOrdinal("LimitPercentOfNet")
                Dim LimitBytesPerMSOrdinal As Integer = .GetOrdinal("LimitBytesPerMS")
                Dim TimeoutSecondsOrdinal As Integer = .GetOrdinal("TimeoutSeconds")
                Dim SendIPAddressOrdinal As Integer = .GetOrdinal("SendIPAddress")
                Dim iFlagsOrdinal As Integer = .GetOrdinal("Flags")
                Dim iLastAlterDateOrdinal As Integer = .GetOrdinal("AlterDate")
                Dim iLastAlterUserOrdinal As Integer = .GetOrdinal("AlterUser")

                Do While OldDataReader.Read
                    Copy_TestCancel(100)

                    'create the Table row----------
                    Dim row As SyncDBLib.DBTables.AgentConnectionsRow = cSyncDBAccess.Tables.AgentConnections.NewAgentConnectionsRow
                    With row
                        .ConnectionId = OldDataReader.GetString(ConnectionIdOrdinal)
                        .SourceAgentId = OldDataReader.GetInt32(SourceAgentIdOrdinal)
                        .DestAgentId = OldDataReader.GetInt32(DestAgentIdOrdinal)
                        .RoutingAgentId = OldDataReader.GetInt32(RoutingAgentIdOrdinal)
                        .AgentConfigId = OldDataReader.GetString(AgentConfigIdOrdinal)
                        .AccessName = OldDataReader.GetString(AccessNameOrdinal)
                        ' The getters need the old types to match exactly: Priority and
                        ' Compression as Byte, Latency and the rate columns as Single, and
                        ' TimeoutSeconds as Int16. A mismatch or a null throws and ends the copy.
                        .Priority = OldDataReader.GetByte(PriorityOrdinal)
                        .Compression = OldDataReader.GetByte(CompressionOrdinal)
                        .PerformanceTestDate = OldDataReader.GetDateTime(PerformanceTestDateOrdinal)
                        .Latency = OldDataReader.GetFloat(LatencyOrdinal)
                        .BestBytesPerMS = OldDataReader.GetFloat(BestBytesPerMSOrdinal)
                        .LimitPercentOfNet = OldDataReader.GetFloat(LimitPercentOfNetOrdinal)
                        .LimitBytesPerMS = OldDataReader.GetFloat(LimitBytesPerMSOrdinal)
                        .TimeoutSeconds = OldDataReader.GetInt16(TimeoutSecondsOrdinal)
                        .SendIPAddress = OldDataReader.GetString(SendIPAddressOrdinal)
                        .Flags = OldDataReader.GetInt32(iFlagsOrdinal)
                        .AlterDate = OldDataReader.GetDateTime(iLastAlterDateOrdinal)
                        .AlterUser = OldDataReader.GetString(iLastAlterUserOrdinal)
                    End With

                    cSyncDBAccess.Tables.AgentConnections.AddAgentConnectionsRow(row)

                    'Every so often, do the update
                    If cSyncDBAccess.Tables.AgentConnections.Rows.Count >= 200 Then
                        ' Writes and clears every 200 rows, based on the table's own row count.
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConnections)
                        cSyncDBAccess.Tables.AgentConnections.Clear()
                    End If
                Loop
            End With

            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If

            ' Writes the remaining rows, releases the adapter and empties the table.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConnections)
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AgentConnections)
            cSyncDBAccess.Tables.AgentConnections.Clear()

        Catch ex As Exception
            Throw
        Finally
            If OldDataReader IsNot Nothing Then
                OldDataReader.Close()
                OldDataReader = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub

#End Region

End Class
