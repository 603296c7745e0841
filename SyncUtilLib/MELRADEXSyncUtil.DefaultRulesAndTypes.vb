' Seeds the server's archive-rule tables with five built-in rules when none exist yet, and holds
' helper types used elsewhere in the class: a license tally, a record for upgrading alert filter
' schedules, and enums for prompts, options and older flag layouts. The seeding routine reads
' ArchiveRules through cSyncDBAccess and stops if any row came back. Otherwise it adds rule rows
' and their interval rows to the shared in-memory tables, writes both back, then empties them
' again. The work is wrapped in a routine push on cMELRADEX, and the matching pop sits in Finally
' so it runs on every exit path.
Imports System.ComponentModel
Imports System.IO
Imports System.Security
Imports Microsoft.Win32
Imports SyviRel
Imports QuaroTo
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Partial Class MELRADEXSyncUtil
    Implements IDisposable

#Region "DEFAULT RULES"

    ''' <summary>
    ''' Rows are only added in memory until the two updates near the end. Any exception on the way
    ''' is passed to DebugNotify and not rethrown, so the caller cannot tell whether seeding
    ''' succeeded.
    ''' </summary>
    Private Sub CreateDefaultArchiveRules()
        Dim RoutineId As Integer
        Dim lngRowCount As Integer

        Try
            ' The id returned here is what the Finally block pops, so push and pop stay paired
            ' even on the early Return below and on exceptions.
            RoutineId = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CreateDefaultArchiveRules", -2)

            ' load data from server
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRules, True, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.ArchiveRules, False, lngRowCount)
            ' Any count above zero returns at once, so defaults are only created for an empty rule
            ' table and are not added on top of existing rules; Finally still runs the pop.
            If lngRowCount > 0 Then Return

            ' The welcome form may be Nothing, in which case seeding runs without a progress
            ' message.
            If m_WelcomeForm IsNot Nothing Then
                m_WelcomeForm.WelcomeMessage = "Creating default Archive Rules..."
                Copy_ResetCounter()
            End If

            ' create normal documents rule
            cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()

            ' Emptying the interval table first and initialising it without a fill means the later
            ' update sends only the interval rows added below.
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRuleIntervals, True, False, "")

            ' Every rule follows one pattern: an ArchiveRules row, then interval rows that copy
            ' its AlterDate, AlterUser and ArchiveRuleId so they link back to it and share its
            ' timestamp. Durations are products counted in seconds at 3600 per hour, e.g. 90 * 24
            ' * 3600 = 7,776,000 for this ArchiveRetention.
            Dim oRule As SyncDBLib.DBTables.ArchiveRulesRow = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow()
            oRule.AlterDate = System.DateTime.UtcNow
            oRule.AlterUser = "System"
            oRule.ArchiveRetention = 90 * 24 * 3600
            oRule.ArchiveRuleId = Guid.NewGuid
            oRule.ArchiveRuleName = "Normal Documents"
            oRule.Flags = 0
            oRule.RecentVersions = 3
            cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(oRule)

            Dim oRuleInterval As SyncDBLib.DBTables.ArchiveRuleIntervalsRow = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                ' The interval id is stored as the text of a new Guid, while ArchiveRuleId above
                ' takes the Guid value itself.
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 1
                ' 3600 * 24 = 86,400, one day; this rule's three intervals end at one day, seven
                ' days (604,800) and three 365-day years (94,608,000).
                .IntervalEnd = 3600 * 24
                .MaxVersions = 3
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 2
                .IntervalEnd = 3600 * 24 * 7
                .MaxVersions = 5
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 8
                .IntervalEnd = 3 * 365 * 24 * 3600
                .MaxVersions = 5
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)


            ' create 3 year rule
            oRule = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow()
            oRule.AlterDate = System.DateTime.UtcNow
            oRule.AlterUser = "System"
            oRule.ArchiveRetention = 90 * 24 * 3600
            oRule.ArchiveRuleId = Guid.NewGuid
            oRule.ArchiveRuleName = "3-Year Documents"
            oRule.Flags = 0
            ' Differs from the first rule in keeping 2 recent versions and in its middle interval,
            ' which ends at 90 days (7,776,000) with six versions.
            oRule.RecentVersions = 2
            cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(oRule)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 1
                .IntervalEnd = 3600 * 24
                .MaxVersions = 3
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 4
                .IntervalEnd = 90 * 24 * 3600
                .MaxVersions = 6
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 8
                .IntervalEnd = 3 * 365 * 24 * 3600
                .MaxVersions = 3
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)


            ' create 7 year rule
            oRule = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow()
            oRule.AlterDate = System.DateTime.UtcNow
            oRule.AlterUser = "System"
            oRule.ArchiveRetention = 90 * 24 * 3600
            oRule.ArchiveRuleId = Guid.NewGuid
            oRule.ArchiveRuleName = "7-Year Documents"
            oRule.Flags = 0
            oRule.RecentVersions = 3
            cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(oRule)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 2
                ' The seven-year rule starts at two weeks, 14 * 24 * 3600 = 1,209,600, and its
                ' last interval ends at 7 * 365 * 24 * 3600 = 220,752,000.
                .IntervalEnd = 14 * 24 * 3600
                .MaxVersions = 5
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 4
                .IntervalEnd = 90 * 24 * 3600
                .MaxVersions = 5
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 8
                .IntervalEnd = 7 * 365 * 24 * 3600
                .MaxVersions = 4
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)


            ' create temporary file rule
            oRule = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow()
            oRule.AlterDate = System.DateTime.UtcNow
            oRule.AlterUser = "System"
            ' Retention is one day (86,400) instead of 90 days, and this rule gets a single
            ' one-day interval.
            oRule.ArchiveRetention = 24 * 3600
            oRule.ArchiveRuleId = Guid.NewGuid
            oRule.ArchiveRuleName = "Temporary Files"
            oRule.Flags = 0
            oRule.RecentVersions = 1
            cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(oRule)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 1
                .IntervalEnd = 3600 * 24
                .MaxVersions = 3
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)


            ' create keep forever rule
            oRule = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow()
            oRule.AlterDate = System.DateTime.UtcNow
            oRule.AlterUser = "System"
            ' 50 * 365 * 24 * 3600 = 1,576,800,000 still fits in Integer (max 2,147,483,647);
            ' these constant products are evaluated as Integer, so a span of more than 68 such
            ' years would not compile.
            oRule.ArchiveRetention = 50 * 365 * 24 * 3600
            oRule.ArchiveRuleId = Guid.NewGuid
            oRule.ArchiveRuleName = "All Copies Forever"
            oRule.Flags = 0
            oRule.RecentVersions = 1
            cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(oRule)

            oRuleInterval = cSyncDBAccess.Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow()
            oRuleInterval.AlterDate = oRule.AlterDate
            oRuleInterval.AlterUser = oRule.AlterUser
            oRuleInterval.ArchiveRuleId = oRule.ArchiveRuleId
            With oRuleInterval
                .ArchiveRuleIntervalId = Guid.NewGuid.ToString
                .Flags = 8
                .IntervalEnd = 50 * 365 * 24 * 3600
                ' Integer.MaxValue is the largest count this field can hold, so the interval sets
                ' no lower cap on versions.
                .MaxVersions = Integer.MaxValue
            End With
            cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(oRuleInterval)

            ' Rules are sent before the interval rows that carry their ArchiveRuleId.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)

            ' Both tables are emptied after saving so the shared cSyncDBAccess.Tables keep none of
            ' the seeded rows for later callers.
            cSyncDBAccess.Tables.ArchiveRuleIntervals.Clear()
            cSyncDBAccess.Tables.ArchiveRules.Clear()
            cSyncDBAccess.ControlValueSet("ArchiveRuleId", 10, Integer.MinValue, "")

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

    End Sub

#End Region

#Region "LICENSE SUMMARY"

    ''' <summary>
    ''' Being a structure, assigning an instance copies the counters and date, but the four name
    ''' arrays remain shared references between the copies.
    ''' </summary>
    Friend Structure MELRADEX_LicenseSummary
        Public Product As Integer
        Public Servers As Integer
        Public Workstations As Integer
        Public TrialServers As Integer
        Public TrialWrksta As Integer
        Public UsedServers As Integer
        Public UsedWrksta As Integer
        Public UsedUndetermined As Integer
        Public Expiration As System.DateTime
        Public Options As Integer
        Public ServerNames() As String
        Public WrkstaNames() As String
        Public UnlicServerNames() As String
        Public UnlicWrkstaNames() As String

        ''' <summary>
        ''' A new structure's array fields start as Nothing; this replaces all four with zero-length
        ''' arrays (upper bound -1) so code can read Length or loop over them without a null check.
        ''' Call it before adding names.
        ''' </summary>
        Public Sub Initialize()
            ServerNames = New String(-1) {}
            WrkstaNames = New String(-1) {}
            UnlicServerNames = New String(-1) {}
            UnlicWrkstaNames = New String(-1) {}
        End Sub
    End Structure

#End Region

#Region "ALERT  FILTER UPGRADE CLASS"

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' INTERNAL CLASS USED DURING THE UPGRADE OF ALERT FILTER SCHEDULE DEFINITIONS
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------
    Private Class AlertFilterUpgrade
        ''' <summary>
        ''' Each property below only reads or writes its backing field, with no checks or change
        ''' notification.
        ''' </summary>
        Private _ScheduleId As Integer
        Public Property ScheduleId As Integer
            Get
                Return _ScheduleId
            End Get
            Set(value As Integer)
                _ScheduleId = value
            End Set
        End Property
        Private _AlertUserId As String
        Public Property AlertUserId As String
            Get
                Return _AlertUserId
            End Get
            Set(value As String)
                _AlertUserId = value
            End Set
        End Property
        Private _AlertThreshold As Short
        Public Property AlertThreshold As Short
            Get
                Return _AlertThreshold
            End Get
            Set(value As Short)
                _AlertThreshold = value
            End Set
        End Property

        Private _ScheduleType As SyncCommonLib.SyncCommon.ScheduleTypes
        Public Property ScheduleType As SyncCommonLib.SyncCommon.ScheduleTypes
            Get
                Return _ScheduleType
            End Get
            Set(value As SyncCommonLib.SyncCommon.ScheduleTypes)
                _ScheduleType = value
            End Set
        End Property


    End Class

#End Region

#Region "ENUMS"

    ''' <summary>
    ''' The values match the Windows process priority class constants, 0x20, 0x40, 0x80, 0x100,
    ''' 0x4000 and 0x8000.
    ''' </summary>
    Private Enum OldTaskPriorities As Integer
        NORMAL_PRIORITY_CLASS = 32
        IDLE_PRIORITY_CLASS = 64
        HIGH_PRIORITY_CLASS = 128
        REALTIME_PRIORITY_CLASS = 256
        BELOW_NORMAL_PRIORITY_CLASS = 16384
        ABOVE_NORMAL_PRIORITY_CLASS = 32768
    End Enum

    ''' <summary>
    ''' The two aliases share numbers with members above, so a stored 1 or 3 cannot show which name
    ''' was meant, and ToString on such a value may return either name.
    ''' </summary>
    Public Enum PromptOptions As Integer
        PromptAlways = 1
        PromptNever = 2
        PromptOnError = 3
        ' The log viewer's (026) names: with no database named it always asks for one; with one
        ' named it asks only when that database does not open.
        LocationsOnly = PromptAlways
        LocationsWithPw = PromptOnError
    End Enum

    ''' <summary>
    ''' Single-bit values meant to be combined; 4096, 8192 and 32768 through 262144 have no name
    ''' here.
    ''' </summary>
    <Flags()>
    Private Enum ServersFlags_Before71 As Integer
        ValidStdLic = 1
        Workstation = 2
        ValidBlockLevel = 4
        AgentRunning = 8
        ValidMProLic = 16
        DFS_Root = 32
        FTP = 64
        ValidAgentLic = 128
        ValidArchiveLic = 256
        LockingDriverInstalled = 512
        ValidSQLProtect = 1024
        ValidSQLProtectPro = 2048
        ArchiveSource = 16384
        ValidLocking = 524288
        UsesBlockLevel = 1048576
        UsesLocking = 2097152
        UsesAgent = 4194304
        RequiresActivation = 8388608
        UsesSQLProtect = 16777216
        ''' <summary>
        ''' 527765 = 1 + 4 + 16 + 128 + 256 + 1024 + 2048 + 524288, the eight Valid* bits together,
        ''' so a value holds all of them only when (value And ValidAllLicenses) = ValidAllLicenses.
        ''' </summary>
        ValidAllLicenses = 527765
    End Enum

    ''' <summary>
    ''' Bits are combined with Or, e.g. OpenExistingDB Or AskLockFilePath = 36; bits 1 and 2 are not
    ''' named.
    ''' </summary>
    <Flags()>
    Public Enum SyncUtilOptions As Integer
        OpenExistingDB = 4
        CopyIsSQL = 8
        AskDBOpenType = 16
        AskLockFilePath = 32
    End Enum

#End Region

End Class
