' Keeps an in-memory list of server items in step with the Servers, AgentConfigs, AgentAdapters
' and AgentConnections tables, and turns them into the configuration dataset that the
' communication service set receives. InitializeFromDatabase refills the shared tables through
' per-table data adapters and creates or reuses one server item per row. It then attaches agent
' configuration rows, writes pending edits through UpdateDatabase and calls BuildDBConfigDataset.
' UpdateDatabase writes edits back in one transaction and rebuilds the configuration, and
' FindOrAddServer may start a full reload when a name is unknown. Mutating calls made from another
' thread re-run themselves on the Dispatcher's thread, and the last constructed instance is
' published in shared fields with the database wrapper and the tables dataset.
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows.Threading
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXException
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports PelneVex.MELRADEXEnums
Imports PelneVex.MFTEnums
Imports SyviRel
Imports MELRADEXFileIOShared
Imports BindingTypes = MELRADEXComConfigLib.BindingTypes

Public Class MELRADEXServerSet
    Implements IDisposable

    Private Const ModuleName As String = "MELRADEXServerSet"

    ''' <summary>
    ''' Earliest UTC time at which FindOrAddServer may force a reload for an unknown name.
    ''' InitializeFromDatabase pushes it ten seconds ahead every time it finishes, including early
    ''' exits and failures.
    ''' </summary>
    Private m_NextTableReload As DateTime = DateTime.UtcNow.AddSeconds(10) '    extra load of tables at this time could slow a test down
    ''' <summary>
    ''' Communication service set that receives the built configuration; the caller either hands it
    ''' in or the constructor creates it.
    ''' </summary>
    Friend m_ComServiceSet As ComServiceSet

    ''' <summary>
    ''' True only when the constructor created m_ComServiceSet itself, in which case Dispose also
    ''' disposes it.
    ''' </summary>
    Private m_LocalAgentSet As Boolean

    ''' <summary>
    ''' Each table has one SQL Server slot and one OLE DB adapter slot. DataAdapterInit fills the
    ''' pair, the same pair is passed to every fill and update for that table, and each pair is
    ''' disposed and rebuilt on every reload.
    ''' </summary>
    Private m_daSQLServers As System.Data.SqlClient.SqlDataAdapter
    Private m_daOLEServers As System.Data.OleDb.OleDbDataAdapter
    Private m_daSQLAgentConfigs As System.Data.SqlClient.SqlDataAdapter
    Private m_daOLEAgentConfigs As System.Data.OleDb.OleDbDataAdapter
    Private m_daSQLAgentAdapters As System.Data.SqlClient.SqlDataAdapter
    Private m_daOLEAgentAdapters As System.Data.OleDb.OleDbDataAdapter
    Private m_daSQLAgentConnections As System.Data.SqlClient.SqlDataAdapter
    Private m_daOLEAgentConnections As System.Data.OleDb.OleDbDataAdapter

    ''' <summary>
    ''' Lookup by ServerId over the same items held in Servers; every add and removal below changes
    ''' both collections so they stay in step.
    ''' </summary>
    Private m_ServersById As New Dictionary(Of Integer, MELRADEXServerItem)
    ''' <summary>
    ''' Most recently constructed instance; each constructor call overwrites it.
    ''' </summary>
    Friend Shared g_ServerSet As MELRADEXServerSet

    ''' <summary>
    ''' Database wrapper shared by all instances; the constructor replaces it, so a second instance
    ''' also switches the database used by the first.
    ''' </summary>
    Friend Shared Property cAdoNet As SyviRel.MELRADEXAdoNet
    ''' <summary>
    ''' Shared typed dataset holding the four tables that the adapters fill and update.
    ''' </summary>
    Friend Shared g_ServersTables As New DBServers


    ' ===========================================================================
    ' Servers collection
    ' ===========================================================================
    Public ReadOnly Property Servers As ObservableCollection(Of MELRADEXServerItem)
        Get
            Return _Servers
        End Get
    End Property

    Private WithEvents _Servers As New ObservableCollection(Of MELRADEXServerItem)

    ''' <summary>
    ''' Default indexer. An id not in the map raises the dictionary's KeyNotFoundException rather
    ''' than returning Nothing.
    ''' </summary>
    Default Public ReadOnly Property ServersById(ServerId As Integer) As MELRADEXServerItem
        Get
            Return m_ServersById(ServerId)
        End Get
    End Property

    Public ReadOnly Property SyncEndpointClients() As MELRADEXServerItem()
        Get
            ' Bit test on Flags: a server counts when the SyncEndpointClient bit is set, whatever
            ' other bits are present. A new array is built on every read.
            SyncEndpointClients = (From fn In Servers Where (fn.Flags And MELRADEXServerItem.ServersFlags.SyncEndpointClient) <> 0).ToArray
        End Get
    End Property

    ''' <summary>
    ''' When set, InitializeFromDatabase, FindOrAddServer, Remove and UpdateDatabase move calls that
    ''' arrive on other threads onto this dispatcher's thread with a blocking Invoke.
    ''' </summary>
    Public Dispatcher As Dispatcher

    Public Event ServerSet_LogEvent(ByVal EventSeverity As EventSeverity, ByVal EventCategory As EventCategory, ByVal EventDesc As String, ByVal FileName As String, ByVal ForceEntry As Boolean, ByVal AgentName As String, ByVal MELRADEXException As MELRADEXException)
    Public Event GettingServerInfo(ByVal ServerName As String)
    Public ServerRecReChecks As Integer

    ''' <summary>
    ''' Resets every server's PrivilegesEnabled to zero in memory; nothing reaches the database
    ''' until UpdateDatabase runs.
    ''' </summary>
    Public Sub ClearServerPrivileges()
        For Each Server As MELRADEXServerItem In Servers
            Server.PrivilegesEnabled = 0
        Next
    End Sub

    Friend Property ConfigTables As New MELRADEXComConfigLib.DBAgentConfig

    Public ReadOnly Property HasChanges As Boolean
        Get
            ' Returns True as soon as one server item reports changes. Edits that live only in the
            ' shared tables are not seen here, whereas UpdateDatabase also checks
            ' g_ServersTables.HasChanges.
            For Each oServer In Servers
                If oServer.HasChanges Then Return True
            Next
            Return False
        End Get
    End Property

    Private _LocalServer As MELRADEXServerItem

    Public ReadOnly Property LocalServer As MELRADEXServerItem
        Get
            ' The lookup is cached only once it finds a match; while no server has the local
            ' computer's name, each read searches again.
            If _LocalServer Is Nothing Then _LocalServer = FindServer(MachineName.LocalMachine.ComputerName)
            Return _LocalServer
        End Get
    End Property

    ' ------------------------------------------------------------------------
    Public Sub InitializeFromDatabase()
        ' Full load, which also writes pending edits and replaces the whole service configuration.
        InitializeFromDatabase(False)
    End Sub

    ' ------------------------------------------------------------------------
    Public Sub InitializeFromDatabase(ByVal OnlySchedulers As Boolean)
        Dim Routine As Integer
        Dim LogFlush As Boolean
        Dim ServersRecCount As Long
        Dim SvcSecurity As Long

        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.InitializeFromDatabase", -2)
            ' Re-runs the whole load synchronously on the dispatcher thread and returns. The
            ' tables and the observable Servers list are therefore only changed on that thread.
            If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                Dispatcher.Invoke(CType(Sub() Me.InitializeFromDatabase(OnlySchedulers), Action), New Object() {})
                Return
            End If
            ' The reload is skipped when nothing appears changed. Two checks must hold: the local
            ' total of Security2 plus SchedBusyProcessId over all server rows equals the same
            ' total computed by the database, and the newest AgentConfigs AlterDate matches. For
            ' example, local rows (100, 0) and (250, 3) give 353; if the database also returns 353
            ' and the same newest date, the method exits. The check only runs once something has
            ' been loaded.
            If Servers.Count > 0 AndAlso g_ServersTables.Servers.Rows.Count > 0 Then
                'Update scenario
                ServersRecCount = (From s In g_ServersTables.Servers).Sum(Function(s) CLng(s.Security2) + CLng(s.SchedBusyProcessId))
                ' The same sum in two SQL dialects: bigint casts for SQL Server and clng for the
                ' other provider, matching the CLng sum computed locally.
                If cAdoNet.IsSqlServer Then
                    Dim oCount As Object = Nothing
                    cAdoNet.ExecuteCmd("Select sum(cast(Security2 as bigint) + cast(SchedBusyProcessId as bigint)) from Servers", CommandType.Text, 600, Nothing, Nothing, oCount, True)
                    If oCount IsNot Nothing Then SvcSecurity = CLng(oCount)
                Else
                    Dim oCount As Object = Nothing
                    cAdoNet.ExecuteCmd("Select sum(clng(Security2) + clng(SchedBusyProcessId)) from Servers", CommandType.Text, 600, Nothing, Nothing, oCount, True)
                    If oCount IsNot Nothing Then SvcSecurity = CLng(oCount)
                End If
                If SvcSecurity = ServersRecCount Then
                    Dim SQL As String
                    Dim TimeNoChanges As DateTime
                    Dim MaxDate As DateTime = (From a In g_ServersTables.AgentConfigs Order By a.AlterDate Descending Select a.AlterDate).FirstOrDefault
                    Dim oResult As Object = Nothing
                    SQL = "Select top 1 AlterDate from AgentConfigs Order by AlterDate Desc "
                    cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600, Nothing, Nothing, oResult, True)
                    ' With an empty table TimeNoChanges stays at the default Date, which equals
                    ' the FirstOrDefault default of an empty local table, so two empty tables
                    ' count as unchanged.
                    If oResult IsNot Nothing Then TimeNoChanges = CDate(oResult)
                    If TimeNoChanges = MaxDate Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring initialize request because no change was detected in the database. ", True, True)
                        ' Exit Sub still runs the Finally block, so the reload time is reset even
                        ' though nothing was reloaded.
                        Exit Sub
                    End If
                End If
            End If
            ' Adapters are rebuilt on each load, and the previous ones are disposed first.
            If m_daOLEServers IsNot Nothing Then
                m_daOLEServers.Dispose()
                m_daOLEServers = Nothing
            End If
            If m_daSQLServers IsNot Nothing Then
                m_daSQLServers.Dispose()
                m_daSQLServers = Nothing
            End If
            cAdoNet.DataAdapterInit(g_ServersTables.Servers, True, m_daSQLServers, m_daOLEServers, False, "")

            ' The generated update command is cut back to a WHERE clause on the key alone. A row
            ' is then matched by ServerId rather than by every original column value, so edits
            ' made elsewhere to other columns don't stop the update. " WHERE " is seven
            ' characters, hence i + 7. The loop runs backwards so RemoveAt doesn't shift entries
            ' not yet visited.
            If cAdoNet.IsSqlServer Then
                With m_daSQLServers.UpdateCommand
                    Dim i As Integer = .CommandText.IndexOf(" WHERE ")
                    .CommandText = .CommandText.Substring(0, i + 7) & "[ServerId] = @Original_ServerId"
                    For i = .Parameters.Count - 1 To 0 Step -1
                        If .Parameters(i).ParameterName.StartsWith("@Original_") AndAlso .Parameters(i).ParameterName <> "@Original_ServerId" Then
                            .Parameters.RemoveAt(i)
                        End If
                    Next
                End With
            Else
                ' OLE DB uses positional ? markers, so parameters are chosen by SourceVersion and
                ' SourceColumn. Every Original-version parameter is removed except the ServerId
                ' value, and the ServerId null-mapping parameter goes too. That leaves one
                ' parameter for the single key marker.
                With m_daOLEServers.UpdateCommand
                    Dim i As Integer = .CommandText.IndexOf(" WHERE ")
                    .CommandText = .CommandText.Substring(0, i + 7) & "[ServerId] = ?"
                    For i = .Parameters.Count - 1 To 0 Step -1
                        If .Parameters.Item(i).SourceVersion = DataRowVersion.Original AndAlso
                            (.Parameters.Item(i).SourceColumn <> "ServerId" OrElse .Parameters.Item(i).SourceColumnNullMapping) Then
                            .Parameters.RemoveAt(i)
                        End If
                    Next
                End With
            End If
            Dim recCount As Integer
            cAdoNet.DataAdapterFill(g_ServersTables.Servers, g_ServersTables, m_daSQLServers, m_daOLEServers, False, recCount)
            ' Rows are visited sorted by ServerName then ServerId, so new items are appended to
            ' Servers in that order.
            Dim ServerRows() As DBServers.ServersRow = CType(g_ServersTables.Servers.Select("", "ServerName, ServerId"), DBServers.ServersRow())
            For i = 0 To ServerRows.Length - 1
                With ServerRows(i)
                    ' Scheduler-only loads create items only for rows with a scheduler; the other
                    ' rows stay in the table without an item.
                    If OnlySchedulers AndAlso Not .HasScheduler Then Continue For
                    ' Existing items are reused by id and receive the fresh row. AllowReload False
                    ' keeps FindOrAddServer from starting a nested reload, and bit 64 of Flags is
                    ' passed as IsFTP. Agent configs are cleared here and rebuilt from the
                    ' refilled table further down.
                    With FindOrAddServer(.ServerName, .ServerId, .SID, ServerRows(i), Nothing, (.Flags And 64) <> 0, False, False)
                        .AgentConfigs.Clear()
                    End With
                End With
            Next
            ' Walks backwards because items are removed by index. Any item whose row is detached
            ' after the refill is dropped from both collections and disposed.
            For i = Servers.Count - 1 To 0 Step -1
                With Servers(i)

                    If .ServersRow.RowState = DataRowState.Detached Then
                        m_ServersById.Remove(.ServerId)
                        .Dispose()
                        Servers.RemoveAt(i)
                    End If
                End With
            Next

            ' Constraints on the shared dataset are enforced for full loads and switched off for
            ' scheduler-only loads.
            g_ServersTables.EnforceConstraints = Not OnlySchedulers

            ' The same dispose-and-rebuild pattern applies to AgentConfigs, AgentAdapters and
            ' AgentConnections; all four tables are filled before any agent config is attached.
            If m_daOLEAgentConfigs IsNot Nothing Then
                m_daOLEAgentConfigs.Dispose()
                m_daOLEAgentConfigs = Nothing
            End If
            If m_daSQLAgentConfigs IsNot Nothing Then
                m_daSQLAgentConfigs.Dispose()
                m_daSQLAgentConfigs = Nothing
            End If
            cAdoNet.DataAdapterInit(g_ServersTables.AgentConfigs, True, m_daSQLAgentConfigs, m_daOLEAgentConfigs, False, "")
            cAdoNet.DataAdapterFill(g_ServersTables.AgentConfigs, g_ServersTables, m_daSQLAgentConfigs, m_daOLEAgentConfigs, False, recCount)

            If m_daOLEAgentAdapters IsNot Nothing Then
                m_daOLEAgentAdapters.Dispose()
                m_daOLEAgentAdapters = Nothing
            End If
            If m_daSQLAgentAdapters IsNot Nothing Then
                m_daSQLAgentAdapters.Dispose()
                m_daSQLAgentAdapters = Nothing
            End If
            cAdoNet.DataAdapterInit(g_ServersTables.AgentAdapters, True, m_daSQLAgentAdapters, m_daOLEAgentAdapters, False, "")
            cAdoNet.DataAdapterFill(g_ServersTables.AgentAdapters, g_ServersTables, m_daSQLAgentAdapters, m_daOLEAgentAdapters, False, recCount)

            If m_daOLEAgentConnections IsNot Nothing Then
                m_daOLEAgentConnections.Dispose()
                m_daOLEAgentConnections = Nothing
            End If
            If m_daSQLAgentConnections IsNot Nothing Then
                m_daSQLAgentConnections.Dispose()
                m_daSQLAgentConnections = Nothing
            End If
            cAdoNet.DataAdapterInit(g_ServersTables.AgentConnections, True, m_daSQLAgentConnections, m_daOLEAgentConnections, False, "")
            cAdoNet.DataAdapterFill(g_ServersTables.AgentConnections, g_ServersTables, m_daSQLAgentConnections, m_daOLEAgentConnections, False, recCount)

            ' Each AgentConfigs row is wrapped and attached to its server through AgentId. Rows
            ' whose agent has no item, such as non-scheduler servers in a scheduler-only load, are
            ' skipped.
            For Each AgentConfig As DBServers.AgentConfigsRow In g_ServersTables.AgentConfigs
                Dim oAgent As MELRADEXServerItem = Nothing
                If m_ServersById.TryGetValue(AgentConfig.AgentId, oAgent) Then
                    oAgent.AgentConfigs.Add(New AgentConfig(m_ServersById(AgentConfig.AgentId), AgentConfig))
                End If
            Next
            ' A running agent that ends up with no configuration rows gets its default listen
            ' connections.
            For Each oAgent In m_ServersById.Values
                If oAgent.AgentConfigs.Count = 0 AndAlso oAgent.AgentRunning Then oAgent.AddDefaultListenConnections()
            Next

            ' Only full loads write pending edits back. UpdateDatabase rebuilds the configuration
            ' itself when it writes, and the call below builds it again.
            If Not OnlySchedulers Then
                UpdateDatabase()
            End If

            If LogFlush Then cAdoNet.CloseDB(False)

            ' Built last, from the tables just loaded, so the service set sees the reloaded state.
            BuildDBConfigDataset(OnlySchedulers)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Reset on success, early exit and failure alike.
            m_NextTableReload = DateTime.UtcNow.AddSeconds(10) '    extra load of tables at this time could slow a test down
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh DBAgentConfig dataset from the loaded tables. It holds one SourceDatabases
    ''' row for this database, one ServiceConfigs row per eligible server with its AgentConfigs
    ''' rows, and the AgentConnections rows whose three endpoints all resolved to a service config.
    ''' </summary>
    Private Sub BuildDBConfigDataset(ByVal OnlySchedulers As Boolean)
        Dim Routine As Integer
        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.BuildDBConfigDataset", -2)
            Dim ConfigSet As DBAgentConfig = New DBAgentConfig
            Dim DBGUID As Guid
            ' The database is identified by a GUID kept in the control table under DatabaseGUID.
            ' When none is stored, the default parses to Guid.Empty, and a new GUID is generated
            ' and inserted so later builds reuse it.
            DBGUID = New Guid(cAdoNet.ControlValueGet("DatabaseGUID", Guid.Empty.ToString()))
            If DBGUID = Guid.Empty Then
                'set up DBGUID in DB
                DBGUID = Guid.NewGuid
                Dim oResult As Object = Nothing
                cAdoNet.ExecuteCmd("INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [Integer2Value], [ItemDescription], [ItemName], [AlterDate], [AlterUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @Integer2Value, @ItemDescription, @ItemName, @AlterDate, @AlterUser, @StringValue)", CommandType.Text, 600,
                    New Object() {0D, New Date(1900, 1, 1, 0, 0, 0, 0), 0.0#, 0, 0, "", "DatabaseGUID", DateTime.UtcNow, cMELRADEX.MELRADEX_GetLogonId, DBGUID.ToString},
                    New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"},
                    oResult, False)
            End If
            ' The source database AlterDate is the newest AlterDate across AgentConfigs and
            ' AgentConnections, starting from the 1900 floor when both are empty. A connection
            ' altered after every config therefore supplies the date.
            Dim ConfigAlterDate As New Date(1900, 1, 1, 0, 0, 0, 0)
            For Each oServerCfg As DBServers.AgentConfigsRow In g_ServersTables.AgentConfigs.Rows
                If oServerCfg.AlterDate > ConfigAlterDate Then ConfigAlterDate = oServerCfg.AlterDate
            Next
            Dim CfgConnectionDate As New Date(1900, 1, 1, 0, 0, 0, 0)
            If g_ServersTables.AgentConnections.Count > 0 Then CfgConnectionDate = g_ServersTables.AgentConnections.Select(Function(c) c.AlterDate).Max
            If CfgConnectionDate > New Date(1900, 1, 1, 0, 0, 0, 0) AndAlso
                    CfgConnectionDate > ConfigAlterDate Then
                ConfigAlterDate = CfgConnectionDate
            End If

            Dim DBName As String
            ' Sets the database description. A Jet path with a drive letter gives the database
            ' name plus "on" and this computer's name, and a UNC path gives the name plus "in" and
            ' its folder. Any other Jet path keeps just the name, and non-Jet databases use
            ' DatabasePath.
            If cAdoNet.IsJet Then
                DBName = cAdoNet.DatabaseName
                ' Substring(1, 1) needs a JetPath of at least two characters.
                If cAdoNet.JetPath.Substring(1, 1) = ":" Then
                    DBName = DBName + " on " & MachineName.LocalMachine.ComputerName
                ElseIf cAdoNet.JetPath.StartsWith("\\") Then
                    Dim JetFolder As String = cMELRADEX.MELRADEX_GetDirFromPath(cAdoNet.JetPath, False)
                    DBName = DBName + " in " & JetFolder
                End If
            Else
                DBName = cAdoNet.DatabasePath
            End If

            Dim oConfigDB As DBAgentConfig.SourceDatabasesRow = ConfigSet.SourceDatabases.FindByDBGUID(DBGUID)
            If oConfigDB Is Nothing Then
                oConfigDB = ConfigSet.SourceDatabases.NewSourceDatabasesRow
                oConfigDB.AlterDate = ConfigAlterDate
                oConfigDB.DBDateZero = New Date(1900, 1, 1, 0, 0, 0, 0)
                oConfigDB.DBGUID = DBGUID
                oConfigDB.Description = DBName
                oConfigDB.Flags = 0
                oConfigDB.SchemaVersion = m_ComServiceSet.clsMELRADEXComConfig.DBSchemaVersion
                ConfigSet.SourceDatabases.AddSourceDatabasesRow(oConfigDB)
            End If

            Dim ServerIdToServiceConfigId As New Dictionary(Of Integer, Guid)
            For Each oServer As MELRADEXServerItem In Servers
                ' Service configs are built only for servers with a running agent and for the
                ' local server; scheduler-only builds also skip servers without a scheduler.
                If Not oServer.AgentRunning AndAlso oServer IsNot LocalServer Then Continue For
                If OnlySchedulers AndAlso Not oServer.HasScheduler Then Continue For
                Dim ComputerName As String = oServer.ServerName.ToUpperInvariant
                ' Matched case-insensitively by upper-casing both names, within this database GUID
                ' only.
                Dim ServiceConfig As DBAgentConfig.ServiceConfigsRow = (From s In ConfigSet.ServiceConfigs Where s.DBGUID = DBGUID AndAlso s.ComputerName.ToUpperInvariant = ComputerName Select s).FirstOrDefault
                If ServiceConfig Is Nothing Then
                    ' Defaults for a new row; the fields assigned after the If are then
                    ' overwritten from the server item in every case.
                    ServiceConfig = ConfigSet.ServiceConfigs.NewServiceConfigsRow
                    ServiceConfig.ServiceConfigId = Guid.NewGuid
                    ServiceConfig.SystemLimitBytesPerMS = 0.0#
                    ServiceConfig.SystemLimitPercentOfNet = 1.0#
                    ServiceConfig.ServerId = oServer.ServerId
                    ServiceConfig.TimeoutSeconds = oServer.TimeoutSeconds
                    ServiceConfig.ComputerName = oServer.ServerName
                    ServiceConfig.DBGUID = DBGUID
                    ServiceConfig.MaxDiskBusy = 0
                    ServiceConfig.MaxFileCopies = 0
                Else
                    With ServiceConfig
                        If .IsSystemLimitBytesPerMSNull() Then .SystemLimitBytesPerMS = 0.0#
                        If .IsSystemLimitPercentOfNetNull() Then .SystemLimitPercentOfNet = 100.0#    '    the service has this unlimited setting in it's local config file
                        If .IsTimeoutSecondsNull() Then .TimeoutSeconds = 0
                        If .IsMaxDiskBusyNull Then .MaxDiskBusy = 0
                        If .IsMaxFileCopiesNull() Then .MaxFileCopies = 0
                    End With
                End If
                ServiceConfig.AgentOptions = oServer.AgentOptions
                ServiceConfig.AlterDate = oServer.ServersRow.AlterDate
                ServiceConfig.AlterUser = oServer.AlterUser
                ServiceConfig.CertFindType = oServer.CertFindType
                ServiceConfig.CertMatchValue = oServer.CertMatchValue
                ServiceConfig.ComputerName = oServer.ServerName
                ServiceConfig.Flags = oServer.ServersRow.ServiceConfigFlags
                ' The server's MaxDiskBusy is scaled by 100 into a Short, so 0.75 becomes 75.
                ServiceConfig.MaxDiskBusy = CShort(oServer.MaxDiskBusy * 100)
                ServiceConfig.MaxFileCopies = oServer.MaxFileCopies
                ServiceConfig.SendIPAddress = oServer.SendIPAddresses
                ServiceConfig.ServerId = oServer.ServerId
                ServiceConfig.SID = oServer.SID
                ServiceConfig.SystemLimitBytesPerMS = oServer.SystemLimitBytesPerMS
                ServiceConfig.SystemLimitPercentOfNet = CDbl(oServer.SystemLimitPercentOfNet)
                ServiceConfig.TimeoutSeconds = oServer.TimeoutSeconds
                ServiceConfig.TracePath = oServer.ServersRow.AgentTracePath
                ServiceConfig.VersionMajor = oServer.ServersRow.VersionMajor
                ServiceConfig.VersionMinor = oServer.ServersRow.VersionMinor

                ' New rows stay detached until added here; rows found in the dataset are already
                ' attached.
                If ServiceConfig.RowState = DataRowState.Detached Then ConfigSet.ServiceConfigs.AddServiceConfigsRow(ServiceConfig)

                ' Dictionary.Add throws on a repeated ServerId, so each server may appear only
                ' once in Servers.
                ServerIdToServiceConfigId.Add(oServer.ServerId, ServiceConfig.ServiceConfigId)

                ' Only wrappers with a backing AgentConfigs row are copied. Each keeps its own
                ' AgentConfigId, converted to a Guid, and points at the service config built
                ' above. The limits and timeout are written as fixed values rather than taken from
                ' the agent.
                For Each oAgent As AgentConfig In oServer.AgentConfigs
                    If oAgent.AgentConfigsRow IsNot Nothing Then
                        Dim AgentConfigId As Guid = New Guid(oAgent.AgentConfigsRow.AgentConfigId)
                        Dim AgentConfig As DBAgentConfig.AgentConfigsRow = ConfigSet.AgentConfigs.FindByAgentConfigId(AgentConfigId)
                        If AgentConfig Is Nothing Then
                            AgentConfig = ConfigSet.AgentConfigs.NewAgentConfigsRow
                            AgentConfig.AgentConfigId = AgentConfigId
                        End If
                        AgentConfig.AccessName = oAgent.ListenAccessName
                        AgentConfig.AlterDate = oAgent.AgentConfigsRow.AlterDate
                        AgentConfig.AlterUser = oAgent.AgentConfigsRow.AlterUser
                        AgentConfig.BindingType = oAgent.BindingType
                        AgentConfig.EncryptionType = oAgent.EncryptionType
                        AgentConfig.Flags = oAgent.Flags
                        AgentConfig.LimitBytesPerMS = 0.0#
                        AgentConfig.LimitPercentOfNet = 1.0#
                        AgentConfig.PortNumber = oAgent.PortNumber
                        AgentConfig.ServiceConfigId = ServiceConfig.ServiceConfigId
                        AgentConfig.TimeoutSeconds = 0
                        ' When a server has several Listen configs, the last one visited ends up
                        ' as PrimaryAgentConfig.
                        If oAgent.BindingType = BindingTypes.Listen Then oServer.PrimaryAgentConfig = oAgent

                        If AgentConfig.RowState = DataRowState.Detached Then ConfigSet.AgentConfigs.AddAgentConfigsRow(AgentConfig)
                    End If
                Next
            Next
            ' Accepting here marks the service and agent rows unchanged before the connections are
            ' added.
            ConfigSet.AcceptChanges()
            For Each oConnection As DBServers.AgentConnectionsRow In g_ServersTables.AgentConnections
                With oConnection
                    ' Each connection needs service configs for its source, destination and
                    ' routing agents. FirstOrDefault on a Guid yields Guid.Empty when a server has
                    ' none, and the connection is then left out.
                    Dim SourceServiceConfigId As Guid = (From s In ConfigSet.ServiceConfigs Where s.ServerId = .SourceAgentId Select s.ServiceConfigId).FirstOrDefault
                    If SourceServiceConfigId = Guid.Empty Then Continue For
                    Dim DestServiceConfigId As Guid = (From s In ConfigSet.ServiceConfigs Where s.ServerId = .DestAgentId Select s.ServiceConfigId).FirstOrDefault
                    If DestServiceConfigId = Guid.Empty Then Continue For
                    Dim RoutingServiceConfigId As Guid = (From s In ConfigSet.ServiceConfigs Where s.ServerId = .RoutingAgentId Select s.ServiceConfigId).FirstOrDefault
                    If RoutingServiceConfigId = Guid.Empty Then Continue For
                    Dim AgentConfigId As Guid = New Guid(oConnection.AgentConfigId)
                    Dim oConn As DBAgentConfig.AgentConnectionsRow = ConfigSet.AgentConnections.NewAgentConnectionsRow
                    oConn.AccessName = oConnection.AccessName
                    oConn.AlterDate = oConnection.AlterDate
                    oConn.BestBytesPerMS = oConnection.BestBytesPerMS
                    oConn.Compression = oConnection.Compression
                    oConn.ConnectionId = New Guid(oConnection.ConnectionId)
                    oConn.DestServiceConfigId = DestServiceConfigId
                    oConn.Flags = oConnection.Flags
                    oConn.Latency = oConnection.Latency
                    oConn.LimitBytesPerMS = oConnection.LimitBytesPerMS
                    oConn.LimitPercentOfNet = oConnection.LimitPercentOfNet
                    oConn.PerformanceTestDate = oConnection.PerformanceTestDate
                    oConn.Priority = oConnection.Priority
                    oConn.RouteAgentConfigId = AgentConfigId
                    oConn.RouteServiceConfigId = RoutingServiceConfigId
                    oConn.SendIPAddress = oConnection.SendIPAddress
                    oConn.SourceServiceConfigId = SourceServiceConfigId
                    oConn.TimeoutSeconds = oConnection.TimeoutSeconds

                    ConfigSet.AgentConnections.AddAgentConnectionsRow(oConn)
                End With
            Next
            ' Accepted again so the dataset handed over carries no pending changes.
            ConfigSet.AcceptChanges()

            ' Scheduler-only builds merge into the existing configuration through
            ' UpdateConfiguration; full builds replace the whole dataset.
            If OnlySchedulers Then
                Dim ConfigChanges As List(Of String) = Nothing
                m_ComServiceSet.clsMELRADEXComConfig.UpdateConfiguration(ConfigSet, ConfigChanges)
            Else
                m_ComServiceSet.clsMELRADEXComConfig.ReplaceDataset(ConfigSet)
            End If

            If LocalServer IsNot Nothing Then
                Dim LocalComService As ComServiceItem = m_ComServiceSet.LocalServiceItem
            End If
            ' Loops over a copied list of the set's values, so refresh calls that change the set
            ' cannot disturb the enumeration.
            For Each ComService As ComServiceItem In New List(Of ComServiceItem)(m_ComServiceSet.Values)
                ComService.RefreshComputerConfig()
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Sub

    ' ------------------------------------------------------------------------
    Public ReadOnly Property Item(ByVal ServerId As Integer) As MELRADEXServerItem
        Get
            ' Same lookup as the default indexer; an unknown id throws.
            Return (m_ServersById(ServerId))
        End Get
    End Property

    ' ------------------------------------------------------------------------
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Public Dispose runs the full cleanup path, with FromFinalize False, and suppresses
        ' finalization.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ' ------------------------------------------------------------------------
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Dim Routine As Integer

        Try
            ' A call flagged as coming from finalization only logs and releases nothing.
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEXServerSet.Finalize called", True, True)
                Exit Sub
            End If
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.Dispose", -2)
            ' Each item is unhooked from the GettingServerInfo forwarder before it is disposed,
            ' and then both collections are emptied.
            For Each oServer In Servers
                RemoveHandler oServer.GettingServerInfo, AddressOf m_Server_GettingServerInfo
                oServer.Dispose()
            Next
            Servers.Clear()
            m_ServersById.Clear()
            If m_daOLEServers IsNot Nothing Then
                m_daOLEServers.Dispose()
                m_daOLEServers = Nothing
            End If
            If m_daSQLServers IsNot Nothing Then
                m_daSQLServers.Dispose()
                m_daSQLServers = Nothing
            End If

            If m_daOLEAgentConfigs IsNot Nothing Then
                m_daOLEAgentConfigs.Dispose()
                m_daOLEAgentConfigs = Nothing
            End If
            If m_daSQLAgentConfigs IsNot Nothing Then
                m_daSQLAgentConfigs.Dispose()
                m_daSQLAgentConfigs = Nothing
            End If

            If m_daSQLAgentAdapters IsNot Nothing Then
                m_daSQLAgentAdapters.Dispose()
                m_daSQLAgentAdapters = Nothing
            End If
            If m_daOLEAgentAdapters IsNot Nothing Then
                m_daOLEAgentAdapters.Dispose()
                m_daOLEAgentAdapters = Nothing
            End If

            If m_daSQLAgentConnections IsNot Nothing Then
                m_daSQLAgentConnections.Dispose()
                m_daSQLAgentConnections = Nothing
            End If
            If m_daOLEAgentConnections IsNot Nothing Then
                m_daOLEAgentConnections.Dispose()
                m_daOLEAgentConnections = Nothing
            End If

            ' The service set is disposed only when this instance created it; one passed in by the
            ' caller stays with the caller.
            If m_LocalAgentSet AndAlso m_ComServiceSet IsNot Nothing Then
                m_ComServiceSet.Dispose()
                m_ComServiceSet = Nothing
            End If
            _LocalServer = Nothing

            GC.SuppressFinalize(Me)

            cMELRADEX.MELRADEX_RoutinePop(Routine)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Exit Sub
        End Try
    End Sub

    ' ------------------------------------------------------------------------
    Public Function FindServer(ByVal ServerName As String) As MELRADEXServerItem
        Dim Routine As Integer

        ' Linear, case-insensitive search by name that returns the first match, or Nothing; every
        ' request is logged.
        FindServer = Nothing
        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.FindServer", -2)
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Requesting ServerName={0}", ServerName), True, True)

            For Each Server In Servers
                If Server.ServerName.Equals(ServerName, StringComparison.InvariantCultureIgnoreCase) Then
                    FindServer = Server
                    cMELRADEX.cMELRADEXLog.InsertMsg("Matched on ServerName", True, True)
                    Exit For
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Function

    ''' <summary>
    ''' Returns the existing item for ServerId, or for ServerName when ServerId is zero; otherwise
    ''' it creates, registers and returns a new item. A non-zero ServerId missing from the map never
    ''' triggers a reload. A failed name lookup may reload the tables once, when m_NextTableReload
    ''' has passed and AllowReload is True.
    ''' </summary>
    Public Function FindOrAddServer(ByVal ServerName As String, ByVal ServerId As Integer, ByVal SID As String, _
            Optional ByVal ServersRow As System.Data.DataRow = Nothing, Optional ByVal ComService As ComServiceItem = Nothing, _
            Optional ByVal IsFTP As Boolean = False, Optional ByVal AllowReload As Boolean = True, _
            Optional ByVal IsSyncEndpointClient As Boolean = False) As MELRADEXServerItem
        Dim Routine As Integer

        FindOrAddServer = Nothing
        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.FindOrAddServer " + ServerName, -2)
            ' The name is mapped through ComServiceSet.MapToLocalMachine before any lookup, so
            ' both the lookups and any new item use the mapped name.
            ServerName = ComServiceSet.MapToLocalMachine(ServerName)
            Dim ReTry As Boolean = True
            While ReTry
                ' For an Integer, comparing with Nothing compares with zero.
                If ServerId <> Nothing Then
                    ' An item found by id receives the new row when one is given.
                    If m_ServersById.TryGetValue(ServerId, FindOrAddServer) Then
                        If ServersRow IsNot Nothing Then FindOrAddServer.ServersRow = CType(ServersRow, DBServers.ServersRow)
                        Exit Function
                    End If
                    Exit While
                Else
                    FindOrAddServer = FindServer(ServerName)
                    If FindOrAddServer IsNot Nothing Then
                        If ServerId <> Nothing Then FindOrAddServer.ServerId = ServerId
                        If ServersRow IsNot Nothing Then FindOrAddServer.ServersRow = CType(ServersRow, DBServers.ServersRow)
                        Exit Function
                    End If
                End If
                ' After UpdateDatabase and a full reload the loop tries again.
                ' InitializeFromDatabase moves m_NextTableReload ten seconds ahead, so the second
                ' pass cannot reload and the loop ends.
                If DateTime.UtcNow >= m_NextTableReload AndAlso AllowReload Then
                    UpdateDatabase()
                    InitializeFromDatabase()
                Else
                    ReTry = False
                End If
            End While

            ' Creation happens on the dispatcher thread; the whole call, lookups included, is
            ' re-run there.
            If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                FindOrAddServer = TryCast(Dispatcher.Invoke(CType(Function() Me.FindOrAddServer(ServerName, ServerId, SID, ServersRow, ComService, IsFTP, AllowReload, IsSyncEndpointClient), Func(Of MELRADEXServerItem)), New Object() {}), MELRADEXServerItem)
                Exit Function
            End If
            ' With no id, the new id is one above the highest in Servers: items with ids 3 and 7
            ' give 8, and an empty list gives 1.
            If ServerId = Nothing Then
                For Each Server In Servers
                    If Server.ServerId > ServerId Then ServerId = Server.ServerId
                Next
                ServerId = ServerId + 1
            End If
            ' The new item is hooked to the forwarder and added to both collections;
            ' Dictionary.Add throws if the id is already taken.
            FindOrAddServer = New MELRADEXServerItem(ServerName, ServerId, CType(ServersRow, DBServers.ServersRow), IsFTP, Me, m_ComServiceSet, IsSyncEndpointClient)
            AddHandler FindOrAddServer.GettingServerInfo, AddressOf m_Server_GettingServerInfo
            Servers.Add(FindOrAddServer)
            m_ServersById.Add(ServerId, FindOrAddServer)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Function

    ''' <summary>
    ''' Unknown ids are ignored. The item leaves both collections first. With DeleteServerRow, it
    ''' deletes its row and UpdateDatabase writes the deletion before the item is unhooked and
    ''' disposed.
    ''' </summary>
    Public Sub Remove(ByVal ServerId As Integer, Optional ByVal DeleteServerRow As Boolean = False)
        Dim Routine As Integer
        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.Remove", -2)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"ServerId={ServerId}, DeleteServerRow={DeleteServerRow}", True, True)

            If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                Dispatcher.Invoke(CType(Sub() Me.Remove(ServerId, DeleteServerRow), Action), New Object() {})
                Return
            End If

            Dim Server As MELRADEXServerItem = Nothing
            If m_ServersById.TryGetValue(ServerId, Server) Then
                With Server
                    m_ServersById.Remove(ServerId)
                    Servers.Remove(Server)
                    If DeleteServerRow Then
                        .DeleteServer()
                        UpdateDatabase()
                    End If
                    RemoveHandler Server.GettingServerInfo, AddressOf m_Server_GettingServerInfo
                    .Dispose()
                End With
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Sub

    ''' <summary>
    ''' Writes pending edits of all four tables in one transaction and returns True only when at
    ''' least one row was processed. Each server's PrepareForWrite is called first, and its result,
    ''' or changes in the shared tables, decides whether anything is written.
    ''' </summary>
    Public Function UpdateDatabase() As Boolean
        Dim Routine As Integer
        Dim DBOpened As Boolean

        UpdateDatabase = False
        Dim InTNS As Boolean = False
        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.UpdateDatabase", -2)
            If Dispatcher IsNot Nothing AndAlso Dispatcher.Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                Dim oResult As Object = Dispatcher.Invoke(CType(Function() Me.UpdateDatabase(), Func(Of Boolean)), New Object() {})
                If oResult IsNot Nothing Then UpdateDatabase = CBool(oResult)
                Exit Function
            End If

            ' A configuration must be loaded before writing; if none is, it is first built from
            ' the current tables.
            If m_ComServiceSet.clsMELRADEXComConfig Is Nothing OrElse Not m_ComServiceSet.clsMELRADEXComConfig.DBConfigLoaded Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Loading the configuration because it is not yet loaded. ", True, True)
                BuildDBConfigDataset(False)
            End If


            Dim HasChanges As Boolean
            ' Every server's PrepareForWrite runs, even after one has already reported changes.
            For Each Server As MELRADEXServerItem In Servers
                If Server.PrepareForWrite Then HasChanges = True
            Next
            If Not HasChanges AndAlso g_ServersTables.HasChanges Then HasChanges = True

            If Not HasChanges Then Exit Function

            ' A transaction is opened only when none is active; inside a caller's transaction, the
            ' commit and rollback are left to the caller.
            If Not cAdoNet.TransactionActive Then
                cAdoNet.OpenDatabase("", DBOpened, True)
                cAdoNet.BeginTransaction(System.Transactions.IsolationLevel.Unspecified, -1)
                InTNS = True
            End If
            Dim l_ProcessedCount As Integer
            ' Tables are written in a fixed order: Servers, AgentConfigs, AgentAdapters, then
            ' AgentConnections.
            l_ProcessedCount = l_ProcessedCount + cAdoNet.DataAdapterUpdate(g_ServersTables.Servers, m_daSQLServers, m_daOLEServers)
            l_ProcessedCount = l_ProcessedCount + cAdoNet.DataAdapterUpdate(g_ServersTables.AgentConfigs, m_daSQLAgentConfigs, m_daOLEAgentConfigs)
            l_ProcessedCount = l_ProcessedCount + cAdoNet.DataAdapterUpdate(g_ServersTables.AgentAdapters, m_daSQLAgentAdapters, m_daOLEAgentAdapters)
            l_ProcessedCount = l_ProcessedCount + cAdoNet.DataAdapterUpdate(g_ServersTables.AgentConnections, m_daSQLAgentConnections, m_daOLEAgentConnections)

            If InTNS Then cAdoNet.CommitTransaction(True)
            UpdateDatabase = l_ProcessedCount > 0
            If DBOpened Then cAdoNet.CloseDB(False)

            ' After the commit, items whose row is detached are dropped from both collections and
            ' disposed.
            For i = Servers.Count - 1 To 0 Step -1
                Dim Server = Servers(i)
                If Server.SvrRowState = DataRowState.Detached Then
                    m_ServersById.Remove(Server.ServerId)
                    Server.Dispose()
                    Servers.RemoveAt(i)
                Else
                    If Server.PrepareForWrite Then HasChanges = True
                End If
            Next
            ' Rebuilt after each successful write so the service configuration follows the
            ' database.
            BuildDBConfigDataset(False)

        Catch ex As DBConcurrencyException
            cMELRADEX.cMELRADEXLog.InsertMsg(ex.ToString, True, True)
            ex.Row.RejectChanges()
            LogEvent(90, 137, MELRADEX_Msg(2924) & vbCrLf & MELRADEX_ExceptionMessage(ex), "", False, "", False, Nothing)
            If Not cMELRADEX.NoUserInterface Then cMELRADEX.MELRADEXMsgBox(MELRADEX_Msg(2925) & MELRADEX_Msg(2846), MsgBoxStyle.OkOnly, "", MsgBoxResult.Cancel)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' A write that failed before the commit ends the transaction it began and closes
            ' what it opened.
            If InTNS AndAlso cAdoNet.TransactionActive Then
                cAdoNet.RollbackTransaction(True)
                If DBOpened Then cAdoNet.CloseDB(False)
            End If
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Function

    ''' <summary>
    ''' Counts RootPaths rows that refer to AgentId, leaving out the given RootNumber and
    ''' RelationId, and returns True when any remain. An AgentId of zero never counts. With no
    ''' database wrapper, or a null result, the answer is False.
    ''' </summary>
    Public Function IsAgent(ByRef AgentId As Integer, Optional ByVal ExcludeRootNum As Short = 0, Optional ByVal ExcludeRelId As Integer = 0) As Boolean
        Dim Result As Object
        Dim Routine As Integer
        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.IsAgent", -2)
            If cAdoNet IsNot Nothing Then
                Result = Nothing
                ' Jet takes positional ? markers filled in the order of the values array; the
                ' names are passed for both dialects.
                If cAdoNet.IsJet Then
                    cAdoNet.ExecuteCmd("SELECT Count(RootNumber) AS AgentReferences from RootPaths Where AgentId=? " & _
                        " and AgentId <> 0 " & _
                        " and RootNumber <> ? " & _
                        " and RelationId <> ? ", CommandType.Text, 600, New Object() {AgentId, ExcludeRootNum, _
                        ExcludeRelId}, New String() {"@AgentId", "@RootNumber", _
                        "@RelationId"}, Result, True)
                Else
                    cAdoNet.ExecuteCmd("SELECT Count(RootNumber) AS AgentReferences from RootPaths Where AgentId=@AgentId" & _
                        " and AgentId <> 0 " & _
                        " and RootNumber <> @RootNumber" & _
                        " and RelationId <> @RelationId", CommandType.Text, 600, New Object() {AgentId, ExcludeRootNum, _
                        ExcludeRelId}, New String() {"@AgentId", "@RootNumber", _
                        "@RelationId"}, Result, True)
                End If
                If Result IsNot Nothing AndAlso Not IsDBNull(Result) Then IsAgent = CInt(Result) > 0
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Function

    ' ------------------------------------------------------------------------
    Public Sub ParsePath(ByVal Path As String, ByRef PathInfo As MELRADEXPathInfo, ByVal ComService As ComServiceItem, Optional ByVal GetServerName As Boolean = False, Optional ByVal SubVariables As Boolean = True, Optional ByVal ConvertToUNC As Boolean = False, Optional ByVal RequireComSvc As Boolean = True)
        ' Produces a MELRADEXPathInfo for Path. When the path names a server in this set, through
        ' a UNC prefix or a c: path on the given ComService, a plain PathInfo is built without
        ' asking the service. Otherwise the ComService resolves the path, and a service error also
        ' falls back to a plain PathInfo.
        Dim ServerName As String = ""
        Dim SlashLoc As Integer
        Dim isLocal As Boolean
        Dim Routine As Integer

        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.ParsePath", -2)
            ' With RequireComSvc True, a missing ComService throws at once, before any server name
            ' is looked up.
            If ComService Is Nothing Then
                If RequireComSvc Then Throw New ArgumentNullException("ComServer")
            End If
            ' The server name is the text between the leading \\ and the next backslash. For
            ' \\HOST\share the next backslash is at position 7, so Mid(Path, 3, 4) gives HOST. A
            ' bare \\HOST uses its length plus one as the end and gives the same name.
            If Left(Path, 2) = "\\" Then    '  wants to go to a ServerName so strip off UNC name
                SlashLoc = InStr(3, Path, "\")
                If SlashLoc = 0 Then SlashLoc = Len(Path) + 1
                ServerName = Mid(Path, 3, SlashLoc - 3)
            ElseIf Path.ToLower.StartsWith("c:") AndAlso ComService IsNot Nothing Then
                ServerName = ComService.ComServerName
            End If
            If Len(ServerName) > 0 AndAlso FindServer(ServerName) IsNot Nothing Then
                isLocal = False
                RequireComSvc = False
            End If
            If RequireComSvc Then
                If ComService Is Nothing Then Throw New ArgumentNullException("ComService")
                ' Registry values and privileges come from the ComService's own server item when
                ' it is known; otherwise empty strings and no privileges are passed.
                Dim ComServiceServer As MELRADEXServerItem = FindServer(ComService.ComServerName)
                Dim ComServiceReg1 As String = ""
                Dim ComServiceReg2 As String = ""
                Dim PrivilegesEnabled As TokenPrivileges = 0
                If ComServiceServer IsNot Nothing Then
                    ComServiceReg1 = ComServiceServer.AgentReg1
                    ComServiceReg2 = ComServiceServer.AgentReg2
                    PrivilegesEnabled = ComServiceServer.PrivilegesNeeded
                End If
                Dim ComException As MELRADEXException = Nothing
                PathInfo = ComService.GetFilePathInfo(Path, isLocal, False, False, 0, 0, "", PrivilegesEnabled, ComServiceReg1, ComServiceReg2, ComException)
                If ComException IsNot Nothing Then PathInfo = New MELRADEXPathInfo(Path, False, False, 0, False, 0, "")
            Else
                PathInfo = New MELRADEXPathInfo(Path, False, False, 0, False, 0, "")
            End If
            ' On request, the server name found above is copied into PathInfo.
            If GetServerName AndAlso Not isLocal Then PathInfo.SetServerName(ServerName)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Sub

    ' ------------------------------------------------------------------------
    Public Shared Function Servers_Security2_Calc(ByVal ServerId As Integer, _
        ByVal NetType As Short, _
        ByVal NetSubType As Integer, _
        ByVal DateChecked As DateTime, _
        ByVal Flags As Integer, _
        ByVal VersionMajor As Integer, _
        ByVal VersionMinor As Integer, _
        ByVal SV_Type As Integer, _
        ByVal SV_Flags As Integer, _
        ByVal LicensedUse As Integer, _
        ByVal ProductUse As Integer) As Integer
        ' Derives an integer check value from the given server fields using fixed integer
        ' arithmetic carried out in Decimal.
        Try

            ' VB applies Mod before + and -, so ProductUse * 17 Mod 13 is (ProductUse * 17) Mod
            ' 13. Worked example: ServerId 1, every other number 0, and a date with year 2000,
            ' month 1, day 1 give a first sum of 2003. Then 13 * 2000 = 26000 and 26000 Mod 37 =
            ' 26, so the factor is 27 and Value = 54081. Adding Day * ServerId gives 54082, and
            ' 54082 Mod 17 = 5, so the result is 54082 + 13 + 5 = 54100.
            Dim Value As Decimal = CDec(ServerId + NetType + NetSubType + LicensedUse * 2 - ProductUse * 17 Mod 13 + Flags Mod 4800 _
                + DateChecked.Year + DateChecked.Month + DateChecked.Day + VersionMajor + VersionMinor _
                + SV_Type Mod 800 + SV_Flags Mod 613) 'day has to be at least 1
            ' Brings the multiplier into Integer range by repeated subtraction; 13 * Year stays
            ' far below Integer.MaxValue for four-digit years, so the loop body then doesn't run.
            Dim LargeMultiplier As Decimal = CDec(13 * DateChecked.Year)
            While LargeMultiplier > Integer.MaxValue
                LargeMultiplier = LargeMultiplier - (Integer.MaxValue - 21) 'enough to deal with once
            End While
            Value = Value * (LargeMultiplier Mod 37 + DateChecked.Month)

            Value = Value + CDec(Flags * 3) + CDec(DateChecked.Day * ServerId)
            Value = Value + ((VersionMinor * 4) + SV_Flags * 7) \ 3
            Value = Value Mod 16777216 'keep it small so sums won't overflow

            ' Value Mod 17 is evaluated before the additions, and the result must fit an Integer
            ' for CInt.
            Servers_Security2_Calc = CInt(Value + 13 + Value Mod 17)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        End Try

    End Function

    ' ------------------------------------------------------------------------
    Friend Sub LogEvent(Optional ByVal EventSeverity As EventSeverity = Nothing, _
            Optional ByVal EventCategory As EventCategory = Nothing, Optional ByVal EventDesc As String = "", _
            Optional ByVal FileName As String = "", Optional ByVal ForceEntry As Boolean = False, _
            Optional ByVal AgentName As String = "", Optional ByVal ForceErrUse As Boolean = False, _
            Optional ByVal MELRADEXException As MELRADEXException = Nothing)

        ' When no exception is given, a severity of 20 or more, or ForceErrUse, picks up the last
        ' recorded exception.
        If MELRADEXException Is Nothing Then
            If EventSeverity >= 20 OrElse ForceErrUse Then
                MELRADEXException = cMELRADEX.MELRADEXErr_LastException
            End If
        End If
        If MELRADEXException IsNot Nothing Then
            ' Enum parameters left at Nothing are zero, and a zero severity or category is then
            ' taken from the exception.
            If EventSeverity = Nothing Then EventSeverity = MELRADEXException.EventSeverity
            If EventCategory = Nothing Then EventCategory = MELRADEXException.EventCategory
        End If
        RaiseEvent ServerSet_LogEvent(EventSeverity, EventCategory, EventDesc, FileName, ForceEntry, AgentName, MELRADEXException)
    End Sub

    ''' <summary>
    ''' The worker's form (009 passes its database class): the ADO.NET wrapper of a DataSet
    ''' access, or else one on the saved connection.
    ''' </summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal ComServiceSet As ComServiceSet, ByVal DBAccess As Object)
        ' Delegates to the main constructor after resolving the database wrapper through AdoNetOf.
        Me.New(clsMELRADEX, ComServiceSet, AdoNetOf(clsMELRADEX, DBAccess))
    End Sub

    ''' <summary>
    ''' A wrapper is used as given, and a SyncDBAccess yields its cADONet. Anything else, including
    ''' Nothing, gets a new wrapper that saves the connection information.
    ''' </summary>
    Private Shared Function AdoNetOf(ByVal clsMELRADEX As MELRADEXCommon, ByVal DBAccess As Object) As MELRADEXAdoNet
        If TypeOf DBAccess Is MELRADEXAdoNet Then Return DirectCast(DBAccess, MELRADEXAdoNet)
        If TypeOf DBAccess Is SyncDBLib.SyncDBAccess Then Return DirectCast(DBAccess, SyncDBLib.SyncDBAccess).cADONet
        Dim Ado As New MELRADEXAdoNet(clsMELRADEX)
        Ado.SaveConnectionInfo()
        Return Ado
    End Function

    ''' <summary>
    ''' cMELRADEX is assigned before the Try because the routine push and pop inside it call that
    ''' object.
    ''' </summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal ComServiceSet As ComServiceSet, ByVal clsAdo As MELRADEXAdoNet)
        Dim Routine As Integer
        'activate modlog and cMELRADEX for the legacy functions
        cMELRADEX = clsMELRADEX
        Try
            Routine = cMELRADEX.MELRADEX_RoutinePush("MELRADEXServerSet.New", -2)

            cMELRADEX.TraceDLLVersion()
            ' Publishes this instance and the wrapper in the shared fields, replacing any earlier
            ' instance's values.
            g_ServerSet = Me

            cAdoNet = clsAdo
            m_ComServiceSet = ComServiceSet
            ' Without a caller's service set, one is built on a new configuration and marked as
            ' owned so that Dispose releases it.
            If m_ComServiceSet Is Nothing Then
                m_LocalAgentSet = True
                Dim ConfigSet As New MELRADEXComConfig(cMELRADEX)
                m_ComServiceSet = New ComServiceSet(cMELRADEX, ConfigSet)
            End If
            MELRADEX_MsgToken(5179994158829308045L, True) 'just to load the first common token into memory

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Routine)
        End Try
    End Sub

    ' ===========================================================================
    ' Handle passing requests from Server object
    ' ===========================================================================
    Private Sub m_Server_GettingServerInfo(ByVal ServerItem As MELRADEXServerItem)
        ' Forwards an item's request as this set's own event, passing the item's DisplayName.
        RaiseEvent GettingServerInfo(ServerItem.DisplayName)
    End Sub
End Class
