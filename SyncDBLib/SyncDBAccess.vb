' Holds one SqlDataAdapter and one OleDbDataAdapter slot for each typed table in Tables and routes
' adapter work for a table to the cADONet helper. DataAdapterGet finds a table's slots from its
' DataTable type name and DataAdapterSet writes them back, so the Init, Fill, Update and Free
' methods stay generic. The constructor sets up tracing and may seed the shared data folder; the
' cADONet object is either supplied or created on first use, and Dispose frees every adapter and
' any cADONet this class created.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO

Public Class SyncDBAccess
    Implements IDisposable

    ''' <summary>
    ''' Prefix of every trace name pushed with SPI_RoutinePush in this class.
    ''' </summary>
    Const ModuleName As String = "SyncDBAccess"

#Region "Member Data Declarations"
    ''' <summary>
    ''' Starts True and is cleared by DataAdapterInit when adapter setup fails.
    ''' </summary>
    Public Property AllowDBUse As Boolean = True
    ''' <summary>
    ''' Typed tables used by the adapter methods; DataAdapterFreeAll disposes it and sets it to
    ''' Nothing.
    ''' </summary>
    Public Property Tables As DBTables = New DBTables

    ''' <summary>
    ''' Paired adapter slots, one SQL and one OleDb per table; SetSelectCommandText picks the side
    ''' from cADONet.IsSqlServer. Each pair needs a matching case in both DataAdapterGet and
    ''' DataAdapterSet.
    ''' </summary>
    Public Property daSQLAgentAdapters As SqlDataAdapter
    Public Property daOleAgentAdapters As OleDbDataAdapter
    Public Property daSQLAgentConfigs As SqlDataAdapter
    Public Property daOleAgentConfigs As OleDbDataAdapter
    Public Property daSQLAgentConnections As SqlDataAdapter
    Public Property daOleAgentConnections As OleDbDataAdapter
    Public Property daSQLAlertDefns As SqlDataAdapter
    Public Property daOleAlertDefns As OleDbDataAdapter
    Public Property daSQLAlertFilters As SqlDataAdapter
    Public Property daOleAlertFilters As OleDbDataAdapter
    Public Property daSQLAlerts As SqlDataAdapter
    Public Property daOleAlerts As OleDbDataAdapter
    Public Property daSQLArchiveRuleIntervals As SqlDataAdapter
    Public Property daOleArchiveRuleIntervals As OleDbDataAdapter
    Public Property daSQLArchiveRules As SqlDataAdapter
    Public Property daOleArchiveRules As OleDbDataAdapter
    Public Property daSQLDesktopFolders As SqlDataAdapter
    Public Property daOleDesktopFolders As OleDbDataAdapter
    Public Property daSQLFtpProfiles As SqlDataAdapter
    Public Property daOleFtpProfiles As OleDbDataAdapter
    Public Property daSQLJobDefinitions As SqlDataAdapter
    Public Property daOleJobDefinitions As OleDbDataAdapter
    Public Property daSQLJobLog As SqlDataAdapter
    Public Property daOleJobLog As OleDbDataAdapter
    Public Property daSQLJobStatistics As SqlDataAdapter
    Public Property daOleJobStatistics As OleDbDataAdapter
    Public Property daSQLLicenses As SqlDataAdapter
    Public Property daOleLicenses As OleDbDataAdapter
    Public Property daSQLMonitorIntervals As SqlDataAdapter
    Public Property daOleMonitorIntervals As OleDbDataAdapter
    Public Property daSQLPreview As SqlDataAdapter
    Public Property daOlePreview As OleDbDataAdapter
    Public Property daSQLPriorityDefinitions As SqlDataAdapter
    Public Property daOlePriorityDefinitions As OleDbDataAdapter
    Public Property daSQLQueue As SqlDataAdapter
    Public Property daOleQueue As OleDbDataAdapter
    Public Property daSQLRelationRoots As SqlDataAdapter
    Public Property daOleRelationRoots As OleDbDataAdapter
    Public Property daSQLRelationRulePaths As SqlDataAdapter
    Public Property daOleRelationRulePaths As OleDbDataAdapter
    Public Property daSQLRelationRules As SqlDataAdapter
    Public Property daOleRelationRules As OleDbDataAdapter
    Public Property daSQLRootPaths As SqlDataAdapter
    Public Property daOleRootPaths As OleDbDataAdapter
    Public Property daSQLSchedules As SqlDataAdapter
    Public Property daOleSchedules As OleDbDataAdapter
    Public Property daSQLSecurity As SqlDataAdapter
    Public Property daOleSecurity As OleDbDataAdapter
    Public Property daSQLServers As SqlDataAdapter
    Public Property daOleServers As OleDbDataAdapter
    Public Property daSQLSmtpProfiles As SqlDataAdapter
    Public Property daOleSmtpProfiles As OleDbDataAdapter
    Public Property daSQLNodes As SqlDataAdapter
    Public Property daOleNodes As OleDbDataAdapter
    Public Property daSQLFileActions As SqlDataAdapter
    Public Property daOleFileActions As OleDbDataAdapter
    Public Property daSQLFileHistory As SqlDataAdapter
    Public Property daOleFileHistory As OleDbDataAdapter
    ''' <summary>
    ''' The MELRADEX_Control table's pair; its name differs from the table name, so both lookup
    ''' methods map it explicitly.
    ''' </summary>
    Public Property daSQLSPI_Control As SqlDataAdapter
    Public Property daOleSPI_Control As OleDbDataAdapter

#End Region

#Region "Data Adapter Code"

    ''' <summary>
    ''' Disposes the adapters of every table listed below, then the Tables set itself. Errors are
    ''' reported with SPI_AssertNotify and not rethrown, so a caller such as Dispose carries on.
    ''' </summary>
    Public Sub DataAdapterFreeAll()
        Const ProcName As String = "DataAdapterFreeAll"
        Dim Entry_Level As Integer

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            ' DataAdapterFree takes the same lock again on this thread; a mutex already owned by
            ' the thread is re-entered rather than blocking, and each WaitOne is matched by its
            ' own ReleaseMutex.
            cADONet.LockAdoNet.WaitOne()
            ' Exit Sub still runs Finally, so the lock is released; a second call after Tables
            ' became Nothing ends here.
            If Tables Is Nothing Then Exit Sub
            DataAdapterFree(Tables.AgentAdapters)
            DataAdapterFree(Tables.AgentConfigs)
            DataAdapterFree(Tables.AgentConnections)
            DataAdapterFree(Tables.AlertDefns)
            DataAdapterFree(Tables.AlertFilters)
            DataAdapterFree(Tables.Alerts)
            DataAdapterFree(Tables.ArchiveRuleIntervals)
            DataAdapterFree(Tables.ArchiveRules)
            DataAdapterFree(Tables.DesktopFolders)
            DataAdapterFree(Tables.FileActions)
            DataAdapterFree(Tables.FileHistory)
            DataAdapterFree(Tables.FtpProfiles)
            DataAdapterFree(Tables.JobDefinitions)
            DataAdapterFree(Tables.JobLog)
            DataAdapterFree(Tables.JobStatistics)
            DataAdapterFree(Tables.Licenses)
            DataAdapterFree(Tables.MonitorIntervals)
            DataAdapterFree(Tables.Nodes)
            DataAdapterFree(Tables.Preview)
            DataAdapterFree(Tables.PriorityDefinitions)
            DataAdapterFree(Tables.Queue)
            DataAdapterFree(Tables.RelationRoots)
            DataAdapterFree(Tables.RelationRulePaths)
            DataAdapterFree(Tables.RelationRules)
            DataAdapterFree(Tables.RootPaths)
            DataAdapterFree(Tables.Schedules)
            DataAdapterFree(Tables.Security)
            DataAdapterFree(Tables.Servers)
            DataAdapterFree(Tables.SmtpProfiles)
            DataAdapterFree(Tables.MELRADEX_Control)
            ' From here on Tables is Nothing, and DataAdapterFill passes Tables on as it stands.
            Tables.Dispose()
            Tables = Nothing
        Catch ex As Exception
            SPI_AssertNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Derives the table name by cutting the trailing "DataTable" from the typed table's class
    ''' name, so FileHistoryDataTable gives FileHistory, and returns that table's two slots through
    ''' ByRef.
    ''' </summary>
    Private Sub DataAdapterGet(Tbl As DataTable, ByRef TableName As String, ByRef daSQL As SqlDataAdapter, ByRef daOle As OleDbDataAdapter)

        TableName = Tbl.GetType.Name
        TableName = Left(TableName, Len(TableName) - Len("DataTable"))

        Select Case TableName
            Case "AgentAdapters"
                daSQL = daSQLAgentAdapters
                daOle = daOleAgentAdapters
            Case "AgentConfigs"
                daSQL = daSQLAgentConfigs
                daOle = daOleAgentConfigs
            Case "AgentConnections"
                daSQL = daSQLAgentConnections
                daOle = daOleAgentConnections
            Case "AlertDefns"
                daSQL = daSQLAlertDefns
                daOle = daOleAlertDefns
            Case "AlertFilters"
                daSQL = daSQLAlertFilters
                daOle = daOleAlertFilters
            Case "Alerts"
                daSQL = daSQLAlerts
                daOle = daOleAlerts
            Case "ArchiveRuleIntervals"
                daSQL = daSQLArchiveRuleIntervals
                daOle = daOleArchiveRuleIntervals
            Case "ArchiveRules"
                daSQL = daSQLArchiveRules
                daOle = daOleArchiveRules
            Case "DesktopFolders"
                daSQL = daSQLDesktopFolders
                daOle = daOleDesktopFolders
            Case "FileActions"
                daSQL = daSQLFileActions
                daOle = daOleFileActions
            Case "FileHistory"
                daSQL = daSQLFileHistory
                daOle = daOleFileHistory
            Case "FtpProfiles"
                daSQL = daSQLFtpProfiles
                daOle = daOleFtpProfiles
            Case "JobDefinitions"
                daSQL = daSQLJobDefinitions
                daOle = daOleJobDefinitions
            Case "JobLog"
                daSQL = daSQLJobLog
                daOle = daOleJobLog
            Case "JobStatistics"
                daSQL = daSQLJobStatistics
                daOle = daOleJobStatistics
            Case "Licenses"
                daSQL = daSQLLicenses
                daOle = daOleLicenses
            Case "MonitorIntervals"
                daSQL = daSQLMonitorIntervals
                daOle = daOleMonitorIntervals
            Case "Nodes"
                daSQL = daSQLNodes
                daOle = daOleNodes
            Case "Preview"
                daSQL = daSQLPreview
                daOle = daOlePreview
            Case "PriorityDefinitions"
                daSQL = daSQLPriorityDefinitions
                daOle = daOlePriorityDefinitions
            Case "Queue"
                daSQL = daSQLQueue
                daOle = daOleQueue
            Case "RelationRoots"
                daSQL = daSQLRelationRoots
                daOle = daOleRelationRoots
            Case "RelationRulePaths"
                daSQL = daSQLRelationRulePaths
                daOle = daOleRelationRulePaths
            Case "RelationRules"
                daSQL = daSQLRelationRules
                daOle = daOleRelationRules
            Case "RootPaths"
                daSQL = daSQLRootPaths
                daOle = daOleRootPaths
            Case "Schedules"
                daSQL = daSQLSchedules
                daOle = daOleSchedules
            Case "Security"
                daSQL = daSQLSecurity
                daOle = daOleSecurity
            Case "Servers"
                daSQL = daSQLServers
                daOle = daOleServers
            Case "SmtpProfiles"
                daSQL = daSQLSmtpProfiles
                daOle = daOleSmtpProfiles
            Case "MELRADEX_Control"
                daSQL = daSQLSPI_Control
                daOle = daOleSPI_Control
            ' Any typed table without a case lands here, including one added to DBTables without a
            ' matching case, and raises ApplicationException with SPI_Msg(2843) followed by the
            ' name.
            Case Else
                Throw New ApplicationException(SPI_Msg(2843) & TableName)
        End Select

    End Sub

    ''' <summary>
    ''' Mirror of DataAdapterGet that writes two adapters into the table's slots; a new table needs
    ''' a case here, a case there and its pair of properties, or both methods throw.
    ''' </summary>
    Private Sub DataAdapterSet(Tbl As DataTable, daSQL As SqlDataAdapter, daOle As OleDbDataAdapter)

        Dim TableName As String

        TableName = Tbl.GetType.Name
        TableName = Left(TableName, Len(TableName) - Len("DataTable"))

        Select Case TableName
            Case "AgentAdapters"
                daSQLAgentAdapters = daSQL
                daOleAgentAdapters = daOle
            Case "AgentConfigs"
                daSQLAgentConfigs = daSQL
                daOleAgentConfigs = daOle
            Case "AgentConnections"
                daSQLAgentConnections = daSQL
                daOleAgentConnections = daOle
            Case "AlertDefns"
                daSQLAlertDefns = daSQL
                daOleAlertDefns = daOle
            Case "AlertFilters"
                daSQLAlertFilters = daSQL
                daOleAlertFilters = daOle
            Case "Alerts"
                daSQLAlerts = daSQL
                daOleAlerts = daOle
            Case "ArchiveRuleIntervals"
                daSQLArchiveRuleIntervals = daSQL
                daOleArchiveRuleIntervals = daOle
            Case "ArchiveRules"
                daSQLArchiveRules = daSQL
                daOleArchiveRules = daOle
            Case "DesktopFolders"
                daSQLDesktopFolders = daSQL
                daOleDesktopFolders = daOle
            Case "FileActions"
                daSQLFileActions = daSQL
                daOleFileActions = daOle
            Case "FileHistory"
                daSQLFileHistory = daSQL
                daOleFileHistory = daOle
            Case "FtpProfiles"
                daSQLFtpProfiles = daSQL
                daOleFtpProfiles = daOle
            Case "JobDefinitions"
                daSQLJobDefinitions = daSQL
                daOleJobDefinitions = daOle
            Case "JobLog"
                daSQLJobLog = daSQL
                daOleJobLog = daOle
            Case "JobStatistics"
                daSQLJobStatistics = daSQL
                daOleJobStatistics = daOle
            Case "Licenses"
                daSQLLicenses = daSQL
                daOleLicenses = daOle
            Case "MonitorIntervals"
                daSQLMonitorIntervals = daSQL
                daOleMonitorIntervals = daOle
            Case "Nodes"
                daSQLNodes = daSQL
                daOleNodes = daOle
            Case "Preview"
                daSQLPreview = daSQL
                daOlePreview = daOle
            Case "PriorityDefinitions"
                daSQLPriorityDefinitions = daSQL
                daOlePriorityDefinitions = daOle
            Case "Queue"
                daSQLQueue = daSQL
                daOleQueue = daOle
            Case "RelationRoots"
                daSQLRelationRoots = daSQL
                daOleRelationRoots = daOle
            Case "RelationRulePaths"
                daSQLRelationRulePaths = daSQL
                daOleRelationRulePaths = daOle
            Case "RelationRules"
                daSQLRelationRules = daSQL
                daOleRelationRules = daOle
            Case "RootPaths"
                daSQLRootPaths = daSQL
                daOleRootPaths = daOle
            Case "Schedules"
                daSQLSchedules = daSQL
                daOleSchedules = daOle
            Case "Security"
                daSQLSecurity = daSQL
                daOleSecurity = daOle
            Case "Servers"
                daSQLServers = daSQL
                daOleServers = daOle
            Case "SmtpProfiles"
                daSQLSmtpProfiles = daSQL
                daOleSmtpProfiles = daOle
            Case "MELRADEX_Control"
                daSQLSPI_Control = daSQL
                daOleSPI_Control = daOle
            Case Else
                Throw New ApplicationException(SPI_Msg(2844) & TableName)
        End Select

    End Sub

    ''' <summary>
    ''' Looks up the table's current adapters, lets cADONet.DataAdapterInit build or configure them
    ''' with BuildCmds, LoadSchema and SelectStmt passed straight through, then stores whatever the
    ''' two variables hold back into the slots.
    ''' </summary>
    Public Sub DataAdapterInit(Tbl As DataTable, BuildCmds As Boolean, Optional LoadSchema As Boolean = False, Optional SelectStmt As String = "")
        Const ProcName As String = "DataAdapterInit"
        Dim TableName As String = ""
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim Entry_Level As Integer

        Try
            ' The lock is taken before the lookup so the trace name can include the table name;
            ' Fill and Update use the same order.
            cADONet.LockAdoNet.WaitOne()
            DataAdapterGet(Tbl, TableName, daSQL, daOle)
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName & " " & TableName)
            cADONet.DataAdapterInit(Tbl, BuildCmds, daSQL, daOle, LoadSchema, SelectStmt)
            DataAdapterSet(Tbl, daSQL, daOle)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ' Any failure clears AllowDBUse before the exception is rethrown.
            AllowDBUse = False
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Fills Tbl through the table's adapters; Append and RecordsLoaded go straight to
    ''' cADONet.DataAdapterFill together with the Tables set.
    ''' </summary>
    Public Sub DataAdapterFill(Tbl As DataTable,
                               Optional Append As Boolean = False,
                               Optional ByRef RecordsLoaded As Integer = 0)
        Const ProcName As String = "DataAdapterFill"
        Dim daSql As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        Dim Entry_Level As Integer

        Try
            cADONet.LockAdoNet.WaitOne()
            DataAdapterGet(Tbl, TableName, daSql, daOle)
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName & " " & TableName)

            cADONet.DataAdapterFill(Tbl, Tables, daSql, daOle, Append, RecordsLoaded)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Writes Tbl's pending changes through its adapters and returns the count from
    ''' cADONet.DataAdapterUpdate; Finally still runs after the Return.
    ''' </summary>
    Public Function DataAdapterUpdate(Tbl As DataTable) As Integer
        Const ProcName As String = "DataAdapterUpdate"
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        Dim Entry_Level As Integer

        Try
            cADONet.LockAdoNet.WaitOne()
            DataAdapterGet(Tbl, TableName, daSQL, daOle)
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName & " " & TableName)

            Return cADONet.DataAdapterUpdate(Tbl, daSQL, daOle)

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Disposes and clears the table's adapters. The first lookup, made outside the lock and the
    ''' trace, returns early when neither slot holds an adapter.
    ''' </summary>
    Public Sub DataAdapterFree(Tbl As DataTable)
        Const ProcName As String = "DataAdapterFree"
        Dim daSQL As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        Dim Entry_Level As Integer

        DataAdapterGet(Tbl, TableName, daSQL, daOle)
        If daSQL Is Nothing AndAlso daOle Is Nothing Then Exit Sub

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName & " " & TableName)
            cADONet.LockAdoNet.WaitOne()
            ' Read again under the lock, so the adapters disposed are the ones held at that moment
            ' rather than those seen by the unlocked check.
            DataAdapterGet(Tbl, TableName, daSQL, daOle)
            If Not daSQL Is Nothing Then
                daSQL.Dispose()
                daSQL = Nothing
            End If
            If Not daOle Is Nothing Then
                daOle.Dispose()
                daOle = Nothing
            End If
            ' Both variables are Nothing here, so this clears the slots and a later call returns
            ' at the early check.
            DataAdapterSet(Tbl, daSQL, daOle)
        Catch ex As Exception
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the select text of the table's adapter on the active side: the SQL one when
    ''' cADONet.IsSqlServer is true, otherwise the OleDb one. That adapter and its SelectCommand
    ''' must already exist, or the resulting NullReferenceException is rethrown.
    ''' </summary>
    Public Sub SetSelectCommandText(Tbl As DataTable, CommandText As String)
        Const ProcName As String = "SetSelectCommandText"
        Dim daSql As SqlDataAdapter = Nothing
        Dim daOle As OleDbDataAdapter = Nothing
        Dim TableName As String = ""
        Dim Entry_Level As Integer

        Try
            DataAdapterGet(Tbl, TableName, daSql, daOle)
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName & " " & TableName)
            If cADONet.IsSqlServer Then
                daSql.SelectCommand.CommandText = CommandText
            Else
                daOle.SelectCommand.CommandText = CommandText
            End If
        Catch ex As Exception
            Throw
        End Try

        cSPI.SPI_RoutinePop(Entry_Level)

    End Sub
#End Region

    ''' <summary>
    ''' Stores clsSPI in cSPI and keeps clsAdo when one is given; with none, the cADONet property
    ''' creates one on first use. When cSPI.SPI_IsVista is true it then seeds the shared data folder
    ''' for the product version.
    ''' </summary>
    Public Sub New(clsSPI As DorleTra.MELRADEXCommon,
                   Optional clsAdo As SyviRel.MELRADEXAdoNet = Nothing)

        Const ProcName As String = "New"
        Dim Entry_Level As Integer

        Try
            cSPI = clsSPI
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cSPI.TraceDLLVersion()
            m_cADONet = clsAdo

            ' Copy any database files from the Microsoft folder to the SPI folder, if SPI doesn't have any files yet.
            If cSPI.SPI_IsVista Then
                ' Seeding happens only when that folder is missing: it is created, and the product
                ' folder under the common application data folder is copied into it when that
                ' source exists.
                Dim SPIFolder As String = cSPI.SharedDataFolderForProductVersion
                If Directory.Exists(SPIFolder) = False Then
                    Directory.CreateDirectory(SPIFolder)
                    Dim MicrosoftFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & cSPI.BaseFolderForProduct
                    ' If the Microsoft folder exists, copy it to the new SPI folder.
                    If Directory.Exists(MicrosoftFolder) Then
                        ' If there are any XML files already there, skip the copy.
                        If Directory.GetFiles(SPIFolder, "*.xml").Length = 0 Then
                            Try
                                ' A failed copy is recorded with SPI_AssertErrAttach but not
                                ' rethrown, so construction still succeeds, possibly with a partly
                                ' filled folder.
                                My.Computer.FileSystem.CopyDirectory(MicrosoftFolder, SPIFolder)
                            Catch ex As Exception
                                SPI_AssertErrAttach(ex)
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
        End Try

    End Sub

    ''' <summary>
    ''' Lazy accessor: with no object supplied it creates one from cSPI, calls SaveConnectionInfo on
    ''' it and marks it as created here, so SetAdoNet and Dispose dispose it later.
    ''' </summary>
    Public ReadOnly Property cADONet() As SyviRel.MELRADEXAdoNet
        Get
            If m_cADONet Is Nothing Then
                m_LocalAdoNetClass = True
                m_cADONet = New SyviRel.MELRADEXAdoNet(cSPI)
                m_cADONet.SaveConnectionInfo()
            End If
            Return m_cADONet
        End Get
    End Property
    <ThreadStatic> Private m_cADONet As SyviRel.MELRADEXAdoNet
    <ThreadStatic> Private m_LocalAdoNetClass As Boolean
    ''' <summary>
    ''' Swaps in a caller-supplied object. The previous one is disposed only if this class created
    ''' it, and the new one is marked as not created here, so Dispose leaves it to the caller.
    ''' </summary>
    Public Sub SetAdoNet(clsAdoNet As SyviRel.MELRADEXAdoNet)

        Const ProcName As String = "SetAdoNet"
        Dim Entry_Level As Integer

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            If (Not m_cADONet Is Nothing) AndAlso m_LocalAdoNetClass Then
                m_cADONet.Dispose()
                m_cADONet = Nothing
            End If
            m_LocalAdoNetClass = False
            m_cADONet = clsAdoNet
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
        End Try

    End Sub
#Region "IDisposable Support"

    ''' <summary>
    ''' Runs the full cleanup by passing False for FromFinalize, then suppresses finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        System.GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
        Const ProcName As String = "Dispose"
        Dim Entry_Level As Integer

        Try
            ' With FromFinalize True only a log line is written; the adapters and cADONet are not
            ' touched.
            If FromFinalize Then
                cSPI.cSPILog.InsertMsg(ModuleName & ".Finalize called", True)
            Else

                Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)

                ' Adapters are freed before a cADONet created by this class is disposed.
                DataAdapterFreeAll()
                If m_LocalAdoNetClass Then
                    m_LocalAdoNetClass = False
                    m_cADONet.Dispose()
                    m_cADONet = Nothing
                End If

                cSPI.SPI_RoutinePop(Entry_Level)

            End If
        Catch ex As Exception
            ' Cleanup errors are recorded and signalled through SPI_DebugNotify but not rethrown,
            ' so Dispose does not throw to its caller.
            SPI_AssertErrAttach(ex)
            cSPI.SPI_DebugNotify()
        End Try

    End Sub
#End Region

End Class
