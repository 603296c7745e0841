' Shows, filters, exports and deletes job log records from the product database in a ribbon
' window, and works against either a Jet file or SQL Server through cAdoNet. The job list is built
' by RefreshJobList on the m_RefreshJobList worker. That method fills JobsTable and then queues
' work on the dispatcher to rebind rcbJobs, reselect the previous run and start
' m_UpdateLogDetails. That worker builds an SPIJobLogDataRetriever for g_ExecId,
' RefreshLogCompleted sizes the virtual m_LogView, and m_LogView_ItemsLoading pulls pages on
' demand. Filter fields are written on the UI thread before a worker reads them, and
' BusyTaskMessage marshals its display to the dispatcher from any thread.
Imports Telerik.Windows.Controls
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports SyncDBLib
Imports SyncDBLib.DBTables
Imports SyviRel
Imports SyncUtilLib
Imports GalbeTec
Imports DorleTra
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Microsoft.Win32
Imports SyncCommonLib
Imports System.Windows.Input
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class SyncLog
    Inherits RadRibbonWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Delegate shapes used with Dispatcher.BeginInvoke so that worker threads can queue UI work.
    ''' NoArgDelegate serves SetNewRcbJobsItemsSource, ReselectLog and RefreshLogCompleted, and
    ''' OneParmDelegate carries the message text to DisplayAlert.
    ''' </summary>
    Private Delegate Sub NoArgDelegate()
    Private Delegate Sub OneParmDelegate(ByVal value As String)
    Private Const ModuleName As String = "MainWindow"

    ''' <summary>
    ''' Holds one row per job run for rcbJobs. RefreshJobList creates it once and afterwards clears
    ''' and refills it, so the DefaultView bound in SetNewRcbJobsItemsSource always belongs to the
    ''' same table object.
    ''' </summary>
    Protected Property JobsTable As System.Data.DataTable
    ''' <summary>
    ''' Virtual view bound to the log grid. It knows only VirtualItemCount and the pages already
    ''' loaded. It raises ItemsLoading when the grid reaches rows not yet loaded, and
    ''' m_LogView_ItemsLoading answers that from m_JobLogDataProvider.
    ''' </summary>
    Private WithEvents m_LogView As New VirtualQueryableCollectionView
    ''' <summary>
    ''' Replaced by a new instance on every log reload in RefreshLog. The sort handler and
    ''' ItemsLoading always act on whichever instance is current, so the field is Nothing until the
    ''' first reload has run.
    ''' </summary>
    Private m_JobLogDataProvider As SPIJobLogDataRetriever
    ''' <summary>
    ''' m_UpdateLogDetails rebuilds the data provider, m_DeleteJobLogEvents runs deletions, and
    ''' m_RefreshJobList rebuilds the job list. Because these are WithEvents fields, assigning a new
    ''' worker to one moves its Handles-bound DoWork and RunWorkerCompleted handlers to the new
    ''' instance, which DeleteLogEntries_Click relies on.
    ''' </summary>
    Private WithEvents m_UpdateLogDetails As New System.ComponentModel.BackgroundWorker
    Private WithEvents m_DeleteJobLogEvents As New System.ComponentModel.BackgroundWorker
    Private WithEvents m_RefreshJobList As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Set in the Finally block of m_RefreshJobList_DoWork. SwitchDatabase resets it before
    ''' starting the worker and then waits on it, so that the MRU update runs only after the job
    ''' list query has finished.
    ''' </summary>
    Private m_RefreshJobListExited As New ManualResetEvent(False)
    ''' <summary>
    ''' The job date defaults span the whole usable range, so a date picker left empty filters
    ''' nothing. SetJobFilter puts these same bounds back whenever a picker is cleared.
    ''' </summary>
    Private m_JobStartDateFilter As Date = #1/1/1900#
    Private m_JobEndDateFilter As Date = #12/31/2078#
    ''' <summary>
    ''' Zero means no filter for both values. RefreshJobList adds a schedule or relation clause only
    ''' for nonzero values, and adds the system restore runs only when both are zero.
    ''' </summary>
    Private m_JobScheduleFilter As Integer = 0
    Private m_JobRelationFilter As Integer = 0
    Private m_LogStartDateFilter As Date = #1/1/1900#
    Private m_LogEndDateFilter As Date = #12/31/2078#
    ''' <summary>
    ''' The highest EventSeverity shown in the grid. SyncLog_Loaded reads it from the DetailLevel
    ''' registry value, and SetLogDetailsFilter writes it back each time the detail filter is
    ''' applied.
    ''' </summary>
    Private m_LogLevelOfDetailsFilter As SPICommon.EventSeverity
    ''' <summary>
    ''' Raw text the user typed. Callers never read it directly; the FileNameFilter getter turns it
    ''' into a LIKE pattern.
    ''' </summary>
    Private m_LogFileNameFilter As String = ""
    ''' <summary>
    ''' Comma-separated EventCategory numbers built from the four file-event check boxes. It is
    ''' rebuilt only when the severity filter is at or below General, so at higher levels the
    ''' previous value is kept.
    ''' </summary>
    Private m_LogFileEventsFilter As String = ""
    ''' <summary>
    ''' Two separate item lists, one for the detail-level filter list box and one for the
    ''' delete-level combo. Both are filled once in SyncLog_Loaded with their own display texts.
    ''' </summary>
    Private m_FileDetailsFilterCollection As New ObservableItemCollection(Of LevelOfDetailsFilterItem)
    Private m_DetailsLevelToDeleteCollection As New ObservableItemCollection(Of LevelOfDetailsFilterItem)
    ''' <summary>
    ''' A value of -1 means no reselection is pending. Callers store an ExecId here before a
    ''' job-list refresh, and ReselectLog selects the matching row afterwards and then resets the
    ''' field to -1.
    ''' </summary>
    Private m_SelectedExecIdOnRefresh As Integer = -1
    ''' <summary>
    ''' The detail level read from the registry at startup. ClearDetailFilters_Click restores this
    ''' value rather than a fixed default.
    ''' </summary>
    Private m_LevelOfDetailsOnEntry As SPICommon.EventSeverity
    ''' <summary>
    ''' Help topic passed to DisplayHelpTopic. The drop-down open handlers switch it to the topic
    ''' for that panel, and the close handlers restore "61".
    ''' </summary>
    Private m_HelpTopicId As String = "61"
    ''' <summary>
    ''' Items of the job filter inside a schedule. The first entry always has JobId 0 and stands for
    ''' all jobs, and the schedule's jobs follow it.
    ''' </summary>
    Private m_JobsInSchedule As New ObservableCollection(Of JobInSchedule)()
    ''' <summary>
    ''' The ScheduleId of the selected run, with 0 when the row has none. A value above 0 makes
    ''' SelectedItemIsSchedule true and makes LoadJobsInSchedule list that schedule's jobs.
    ''' </summary>
    Private m_SelectedScheduleId As Integer = 0
    ''' <summary>
    ''' The JobId chosen in rcbJobFilter, where 0 means no job filter. It is handed to the data
    ''' provider as JobIdInSchedule.
    ''' </summary>
    Private m_JobIdInScheduleFilter As Integer = 0
    ''' <summary>
    ''' An empty string means all machines. It is set only when an entry after the first one in
    ''' rcbEndpointFilter is selected.
    ''' </summary>
    Private m_LoggingMachineName As String = ""
    ''' <summary>
    ''' Holds the long-running export task started by menuExport_Click.
    ''' </summary>
    Private m_ExportTask As Task = Nothing
    ''' <summary>
    ''' Backing fields for the two busy texts. They are read again inside the dispatcher lambdas, so
    ''' a queued update shows whatever the field holds when it runs.
    ''' </summary>
    Private _BusyTaskMessage As String
    Private _BusyProgressMessage As String
    ''' <summary>
    ''' The first entry is the "all machines" label. Sorted agent names follow it, and they are
    ''' filled only for schedules with DDLogging set.
    ''' </summary>
    Private _EndpointMachines As New ObservableCollection(Of String)()
    ''' <summary>
    ''' Recent databases, at most six of them, each with an MRUOrder from 1 to 6. Entries with
    ''' MRUOrder 0 are skipped when orders are shifted and when the list is saved to the registry.
    ''' </summary>
    Private m_DbMRUList As New ObservableItemCollection(Of MRUDbItem)

    ''' <summary>
    ''' Filled in SyncLog_Loaded and bound through the LevelOfDetailsFilter resource; each item's
    ''' Value is an EventSeverity.
    ''' </summary>
    Protected ReadOnly Property FileDetailsFilterCollection As ObservableItemCollection(Of LevelOfDetailsFilterItem)
        Get
            Return m_FileDetailsFilterCollection
        End Get
    End Property

    Protected ReadOnly Property LevelOfDetailsToDeleteCollection As ObservableItemCollection(Of LevelOfDetailsFilterItem)
        Get
            Return m_DetailsLevelToDeleteCollection
        End Get
    End Property

    ''' <summary>
    ''' Non-empty text turns the busy indicator on and empty text turns it off. The setter is called
    ''' from worker and task threads as well as the UI thread. For that reason the indicator, the
    ''' label and PropertyChanged are updated directly only on the dispatcher thread and are
    ''' otherwise queued with BeginInvoke.
    ''' </summary>
    Public Property BusyTaskMessage As String
        Get
            Return _BusyTaskMessage
        End Get
        Set(value As String)
            _BusyTaskMessage = value
            If Thread.CurrentThread Is Dispatcher.Thread Then
                DetailLogBusyIndicator.IsBusy = Len(_BusyTaskMessage) > 0
                lblBusyTaskMessage.Text = _BusyTaskMessage
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyTaskMessage"))
            Else
                Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                      DetailLogBusyIndicator.IsBusy = Len(_BusyTaskMessage) > 0
                                                                      lblBusyTaskMessage.Text = _BusyTaskMessage
                                                                      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyTaskMessage"))
                                                                  End Sub)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows the same thread pattern as BusyTaskMessage but updates only the progress label. It
    ''' never changes IsBusy. ExportLogFiles sets it once per exported run.
    ''' </summary>
    Public Property BusyProgressMessage As String
        Get
            Return _BusyProgressMessage
        End Get
        Set(value As String)
            _BusyProgressMessage = value
            If Thread.CurrentThread Is Dispatcher.Thread Then
                lblBusyProgressMessage.Text = _BusyProgressMessage
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyProgressMessage"))
            Else
                Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub()
                                                                      lblBusyProgressMessage.Text = _BusyProgressMessage
                                                                      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyProgressMessage"))
                                                                  End Sub)
            End If
        End Set
    End Property

    ''' <summary>
    ''' JobSelectionChanged raises the change notification after setting m_SelectedScheduleId.
    ''' Unscheduled runs, the system rows and the placeholder row carry a ScheduleId of 0 or null,
    ''' so they give False.
    ''' </summary>
    Public ReadOnly Property SelectedItemIsSchedule As Boolean
        Get
            Return m_SelectedScheduleId > 0
        End Get
    End Property

    Public ReadOnly Property LogDetails As VirtualQueryableCollectionView
        Get
            Return m_LogView
        End Get
    End Property

    Public ReadOnly Property JobsInSchedule As ObservableCollection(Of JobInSchedule)
        Get
            Return m_JobsInSchedule
        End Get
    End Property

    Public ReadOnly Property EndpointMachines As ObservableCollection(Of String)
        Get
            Return _EndpointMachines
        End Get
    End Property

    Protected Property DbMRUList As ObservableItemCollection(Of MRUDbItem)
        Get
            Return m_DbMRUList
        End Get
        Set(value As ObservableItemCollection(Of MRUDbItem))
            m_DbMRUList = value
        End Set
    End Property

    Private Property JobStartDateFilter As Date
        Get
            Return m_JobStartDateFilter
        End Get
        Set(value As Date)
            m_JobStartDateFilter = value
        End Set
    End Property

    Private Property JobEndDateFilter As Date
        Get
            Return m_JobEndDateFilter
        End Get
        Set(value As Date)
            m_JobEndDateFilter = value
        End Set
    End Property

    Private Property JobScheduleFilter As Integer
        Get
            Return m_JobScheduleFilter
        End Get
        Set(value As Integer)
            m_JobScheduleFilter = value
        End Set
    End Property

    Private Property JobRelationFilter As Integer
        Get
            Return m_JobRelationFilter
        End Get
        Set(value As Integer)
            m_JobRelationFilter = value
        End Set
    End Property

    Private Property LevelOfDetailsFilter As SPICommon.EventSeverity
        Get
            Return m_LogLevelOfDetailsFilter
        End Get
        Set(value As SPICommon.EventSeverity)
            m_LogLevelOfDetailsFilter = value
        End Set
    End Property

    Private Property EventStartDateFilter As Date
        Get
            Return m_LogStartDateFilter
        End Get
        Set(value As Date)
            m_LogStartDateFilter = value
        End Set
    End Property

    Private Property EventEndDateFitler As Date
        Get
            Return m_LogEndDateFilter
        End Get
        Set(value As Date)
            m_LogEndDateFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a SQL LIKE pattern rather than the stored text. Empty input gives "%". Otherwise
    ''' each "*" becomes "%" and "%" is added at both ends, so "rep*.doc" becomes "%rep%.doc%". The
    ''' getter never returns an empty string, which is why RefreshLog compares against "%".
    ''' </summary>
    Private Property FileNameFilter As String
        Get
            Dim Filter As String
            If String.IsNullOrEmpty(m_LogFileNameFilter) Then
                Filter = "%"
            Else
                Filter = "%" & m_LogFileNameFilter.Replace("*", "%") & "%"
            End If
            Return Filter
        End Get
        Set(value As String)
            m_LogFileNameFilter = value
        End Set
    End Property

    Public ReadOnly Property ProductName As String
        Get
            Return cSPI.ProductName
        End Get
    End Property

    ''' <summary>
    ''' Holds the list built from the check boxes. RefreshLog passes it unchanged to the data
    ''' provider.
    ''' </summary>
    Public Property FileEventFilter As String
        Get
            Return m_LogFileEventsFilter
        End Get
        Set(value As String)
            m_LogFileEventsFilter = value
        End Set
    End Property

    ''' <summary>
    ''' The shared cSPI object and its trace log are created before InitializeComponent because
    ''' every handler, including ones raised during loading, pushes routines on cSPI.
    ''' </summary>
    Public Sub New()

        ' Set the product control variables for Trace

        cSPI = New SPICommon("SureSync", SPICommon.ProductIds.Sync, MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), True, SPICommon.MELRADEXProgramIds.SyncLog)
        cSPI.cSPILog.LogFileNamePrefix = cSPI.ProductTracePrefix & "SyncLog"
        cSPI.cSPILog.StartFileNameWithDate = False
        ' Starts the trace log with the prefix and naming set just above. Those properties
        ' therefore have to be assigned before this call.
        cSPI.cSPILog.LogStart(True, True, 1000)

        ' The theme helper must exist before SetRadGridviewTheme below and before any handler that
        ' reports errors through g_WPFThemes.
        g_WPFThemes = New WPFTheme(cSPI, Application.Current, "")

        InitializeComponent()

        'Set global theme.xaml values (generic controls styled in theme.xaml)
        'Should correspond to same call (and theme.xaml) used in WPFTheme()

        g_WPFThemes.SetRadGridviewTheme(rgvLog)

        ' With the window as its own DataContext, XAML bindings resolve to properties such as
        ' LogDetails, JobsInSchedule, EndpointMachines and BusyTaskMessage.
        Me.DataContext = Me

    End Sub

    ''' <summary>
    ''' Runs on the m_RefreshJobList worker thread. It fills JobsTable with the job-list rows that
    ''' match the current filters, adds the system restore runs when no job filter is set, and
    ''' inserts a placeholder row first. The rebinding and reselection of rcbJobs are then queued on
    ''' the dispatcher, because that control may only be touched on the UI thread. Errors are
    ''' reported through DebugNotify and never reach the worker.
    ''' </summary>
    Private Sub RefreshJobList()
        Dim Rtn As Integer
        Dim SchedRow As DataRow
        Dim Sql As String
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.RefreshJobList", -2)

            ' Jet needs IIF(ISNULL(x), y, x) where SQL Server uses ISNULL(x, y). Both branches
            ' yield columns named JobName and SchedFlags, so the sort and the selection handler
            ' see one schema. Runs without a schedule get the relation name with an unscheduled
            ' suffix.
            If cAdoNet.IsJet Then
                Sql = "Select IIF(ISNULL(ScheduleName), RelationName & ' (Unscheduled Job)', ScheduleName) as JobName, "
                Sql &= "IIF(ISNULL(Schedules.Flags), 0, Schedules.Flags) as SchedFlags, "
            Else
                Sql = "Select ISNULL(ScheduleName, RelationName + ' (Unscheduled Job)') as JobName, "
                Sql &= "ISNULL(Schedules.Flags, 0) as SchedFlags, "
            End If
            Sql &= "EventTime, JobLog.ExecId, JobLog.RelationId, JobLog.ScheduleId "
            ' The left joins keep JobLog rows whose schedule or relation row is missing. The WHERE
            ' clause then requires either a schedule name or a relation name, and only rows with
            ' EventSeverity 20 and EventCategory 1 make up the job list.
            Sql &= "FROM (JobLog LEFT JOIN Schedules ON Schedules.ScheduleId = JobLog.ScheduleId) LEFT JOIN RelationRoots ON JobLog.RelationId = RelationRoots.RelationId "
            Sql &= "WHERE JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1 AND  (ScheduleName IS NOT null OR RelationName IS NOT null) "

            'Note: Deleted jobs have no records in the Schedule or RelationRoots table, so it simplifies the query to filter them on RelationId=-1 and Scheduleid=0

            If JobScheduleFilter <> 0 OrElse JobRelationFilter <> 0 Then
                ' When both filters are set they combine with OR. For example, schedule 5 and
                ' relation 9 append " AND (Schedules.ScheduleId = 5 OR RelationRoots.RelationId =
                ' 9)", so runs matching either one are listed.
                Dim ScheduleSql As String = " AND ("
                Dim AddedSchedule As Boolean = False

                If JobScheduleFilter <> 0 Then
                    ScheduleSql &= "Schedules.ScheduleId = " & JobScheduleFilter
                    AddedSchedule = True
                End If

                If JobRelationFilter <> 0 Then
                    If AddedSchedule Then
                        ScheduleSql &= " OR "
                    End If
                    ScheduleSql &= "RelationRoots.RelationId = " & JobRelationFilter
                End If
                ScheduleSql &= ")"

                Sql &= ScheduleSql

            Else
                ' Without a job filter, rows with RelationId -1 and ScheduleId 0 are kept out of
                ' the first query. The second query below adds them back under a fixed job name.
                Sql &= " AND NOT (JobLog.RelationId = -1 AND JobLog.ScheduleId = 0)"
            End If

            ' Both bounds are inclusive. The filter values are UTC, because SetJobFilter converts
            ' the picker values with ToUniversalTime.
            Sql &= " AND EventTime >= " & cAdoNet.SQLDateTime(JobStartDateFilter, False) & " AND EventTime <= " & cAdoNet.SQLDateTime(JobEndDateFilter, False)
            ' Jet sorts on the source columns and SQL Server on the computed JobName. The order
            ' shown in rcbJobs is set later by the DataView sort in SetNewRcbJobsItemsSource.
            If cAdoNet.IsJet Then
                Sql &= " ORDER BY ScheduleName, RelationName, EventTime"
            Else
                Sql &= " ORDER BY JobName, EventTime"
            End If

            ' The table is reused instead of replaced, so the columns created by the first fill
            ' remain and the later fills and the placeholder row below can rely on them.
            If JobsTable Is Nothing Then
                JobsTable = New System.Data.DataTable
            Else
                JobsTable.Clear()
            End If

            cAdoNet.FillDataTable(Sql, Nothing, CommandType.Text, 600, Nothing, Nothing, False, JobsTable, 0, Nothing, Nothing, False)

            'Add System job to beginning of list only if no schedule or job selected
            If (JobScheduleFilter = 0 AndAlso JobRelationFilter = 0) Then

                ' Selects the same six columns as the main query, with a literal job name and
                ' SchedFlags 0, so the rows fit the columns of JobsTable.
                Sql = "SELECT 'SQL Restore' AS JobName, 0 as SchedFlags, EventTime, ExecId, JobLog.RelationId, JobLog.ScheduleId FROM JobLog WHERE EventSeverity = 20 AND EventCategory = 1 AND (RelationId = -1 AND ScheduleId = 0) AND EventTime >= " & cAdoNet.SQLDateTime(JobStartDateFilter, False) & " AND EventTime <= " & cAdoNet.SQLDateTime(JobEndDateFilter, False) & " ORDER BY EventTime"

                cAdoNet.FillDataTable(Sql, Nothing, CommandType.Text, 600, Nothing, Nothing, True, JobsTable, 0, Nothing, Nothing, False)

            End If

            ' Placeholder row put first in the table. Its ExecId is 0 and its EventTime is the
            ' floor date. Selecting it sets g_ExecId to 0, and JobSelectionChanged and
            ' RefreshLogCompleted then treat it like any other run id.
            SchedRow = JobsTable.NewRow()
            SchedRow(SPI_Msg(5379)) = SPI_Msg(104)
            SchedRow("EventTime") = #1/1/1900#
            SchedRow("ExecId") = 0
            JobsTable.Rows.InsertAt(SchedRow, 0)
            ' The two BeginInvoke calls use the same priority and run in the order queued. The
            ' combo is therefore rebound before ReselectLog looks through its items.
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, New NoArgDelegate(AddressOf SetNewRcbJobsItemsSource))

            ' Clears the run id so that a run from the old list is not kept. ReselectLog sets
            ' g_ExecId again from whatever ends up selected.
            g_ExecId = -1
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, New NoArgDelegate(AddressOf ReselectLog))

            ' Starts a log reload only when none is running. While a reload is in progress, this
            ' request is dropped rather than queued.
            If Not m_UpdateLogDetails.IsBusy Then
                m_UpdateLogDetails.RunWorkerAsync()
            End If

        Catch ex As Exception
            'Do not attach errors else we will get recursive errors and license key change dialog
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread from JobSelectionChanged. For a schedule it lists the schedule's jobs
    ''' after an "all jobs" entry. When DDLogging is set it also collects the servers of root paths
    ''' flagged LargeServers as endpoint choices. For any other row it resets the job filter and
    ''' hides the endpoint panel.
    ''' </summary>
    Private Sub LoadJobsInSchedule(ByVal SchedFlags As SyncCommon.SchedulesFlags)
        Dim Rtn As Integer
        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.LoadJobsInSchedule", -2)
            ' Both lists are rebuilt from scratch on every selection, so choices from the previous
            ' schedule never remain.
            m_JobsInSchedule.Clear()
            EndpointMachines.Clear()

            ' Index 0 is always the all-machines label, and SetLogDetailsFilter sets a machine
            ' filter only for an index above 0.
            EndpointMachines.Add(SPI_Msg(6449))
            m_LoggingMachineName = ""
            rcbEndpointFilter.SelectedIndex = 0

            'Also load the relation rows
            If m_SelectedScheduleId > 0 Then
                Dim jobSet As HashSet(Of String) = New HashSet(Of String)

                'Determine if need to select Logging Server/Network
                If (CInt(SchedFlags) And SyncCommon.SchedulesFlags.DDLogging) = 0 Then
                    ' The endpoint panel is shown only for schedules whose flags include
                    ' DDLogging. Otherwise the machine filter cannot be chosen and stays empty.
                    panelEndpointFilter.Visibility = Windows.Visibility.Collapsed
                Else
                    panelEndpointFilter.Visibility = Windows.Visibility.Visible
                End If

                ' Reloads JobDefinitions and keeps the rows for the selected schedule. Each job's
                ' name comes from the RelationRoots rows already in cSyncDBAccess.Tables, and jobs
                ' whose relation is not found there are left out of the list.
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions, True, False, "")
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions, False, 0)
                Dim dbRows() As JobDefinitionsRow = CType(cSyncDBAccess.Tables.JobDefinitions.Select("ScheduleId=" & m_SelectedScheduleId), JobDefinitionsRow())
                Dim dbRow As JobDefinitionsRow
                Dim SchedRow As JobInSchedule

                ' The JobId 0 entry comes first. SetLogDetailsFilter passes 0 to the data provider
                ' as "no job filter".
                SchedRow = New JobInSchedule
                SchedRow.JobId = 0
                SchedRow.JobName = SPI_Msg(6450)
                'All jobs
                m_JobsInSchedule.Add(SchedRow)

                For Each dbRow In dbRows
                    Dim RelRoot As RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(dbRow.RelationId)
                    If RelRoot IsNot Nothing Then
                        Dim JobRow As New JobInSchedule
                        JobRow.JobName = RelRoot.RelationName
                        JobRow.JobId = RelRoot.RelationId
                        m_JobsInSchedule.Add(JobRow)

                        ' Set the hashset to the agents which we assume to be logging machine if log to disk flag is set
                        If (CInt(SchedFlags) And SyncCommon.SchedulesFlags.DDLogging) <> 0 Then
                            ' A new table is used for each relation so that server rows from one
                            ' relation do not mix into the next query's results.
                            Dim tblRelation As DataTable = New DataTable

                            ' Queries the distinct server and flag pairs of this relation's root
                            ' paths. The HashSet drops a server that appears under several
                            ' relations or paths, so each machine is listed once.
                            cAdoNet.FillDataTable(String.Format("select distinct s.ServerName, p.Flags from RootPaths as p inner join Servers as s on s.ServerId = p.AgentId where p.RelationId={0}", dbRow.RelationId), Nothing, CommandType.Text, 600, Nothing, Nothing, False, tblRelation, 0, Nothing, Nothing, False)

                            For Each row As DataRow In tblRelation.Rows

                                If (CInt(row("Flags")) And SyncCommon.RootPathsFlags.LargeServers) <> 0 Then
                                    jobSet.Add(CStr(row("ServerName")))
                                End If
                            Next
                        End If
                    End If
                Next

                ' SchedRow still refers to the "all jobs" entry created above, so the job filter
                ' returns to all jobs after every schedule change.
                Me.rcbJobFilter.SelectedItem = SchedRow

                'load the endpoint machines
                If jobSet.Count > 0 Then
                    Dim agentList As List(Of String)

                    ' Names are sorted before being added after the all-machines label. For
                    ' example, the set {"B", "A"} gives the list "all", "A", "B".
                    agentList = (From n In jobSet Order By n Select n).ToList

                    For Each agent As String In agentList
                        EndpointMachines.Add(agent)
                    Next

                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("JobsInSchedule"))
            Else
                ' For non-schedule rows the job filter is reset to its first entry and the stored
                ' JobId to 0, so no leftover schedule filter reaches RefreshLog.
                rcbJobFilter.SelectedIndex = 0
                m_JobIdInScheduleFilter = 0
                panelEndpointFilter.Visibility = Windows.Visibility.Collapsed
            End If

        Catch ex As Exception
            'Errors here can cause recursive error exceptions- don't notify
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally

            cSPI.SPI_RoutinePop(Rtn)

        End Try

    End Sub

    ''' <summary>
    ''' Setting ItemsSource to Nothing first makes the following assignment a real change even when
    ''' DefaultView is the same object as before, so the combo rebuilds its items. The sort groups
    ''' each job's runs together, oldest first. Errors are rethrown after being attached.
    ''' </summary>
    Private Sub SetNewRcbJobsItemsSource()

        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodBase.GetCurrentMethod.Name, -2)

            rcbJobs.ItemsSource = Nothing
            Dim dv As DataView = JobsTable.DefaultView
            dv.Sort = "JobName ASC, EventTime ASC"
            rcbJobs.ItemsSource = dv

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the dispatcher after SetNewRcbJobsItemsSource. A pending ExecId is matched against
    ''' the new items and then consumed, even when no match is found. g_ExecId is always taken from
    ''' the final selection, so it stays -1 if nothing is selected.
    ''' </summary>
    Private Sub ReselectLog()
        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.ReselectLog", -2)

            'After a job refresh, reselect the selected (newly refresh) log
            If m_SelectedExecIdOnRefresh <> -1 Then
                For Each drTemp As DataRowView In rcbJobs.Items
                    If CInt(drTemp.Item("ExecId")) = m_SelectedExecIdOnRefresh Then
                        rcbJobs.SelectedItem = drTemp
                        Exit For
                    End If
                Next
                m_SelectedExecIdOnRefresh = -1
            End If

            If rcbJobs.SelectedItem IsNot Nothing Then
                g_ExecId = CInt(CType(rcbJobs.SelectedItem, DataRowView).Item("ExecId"))
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub


    ''' <summary>
    ''' Runs on the m_UpdateLogDetails worker. It only builds a new data provider for g_ExecId and
    ''' copies the current filter values into it. RefreshLogCompleted reads RowCount later on the UI
    ''' thread.
    ''' </summary>
    Public Sub RefreshLog()
        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.RefreshLog", -2)

            m_JobLogDataProvider = New SPIJobLogDataRetriever(g_ExecId, cAdoNet)

            With m_JobLogDataProvider
                .LevelOfDetailFilter = LevelOfDetailsFilter
                .EventsEndDateFitler = EventEndDateFitler
                .EventsStartDateFilter = EventStartDateFilter
                .FileEventsFilter = FileEventFilter
                .JobIdInSchedule = m_JobIdInScheduleFilter
                .LoggingMachineName = m_LoggingMachineName

                ' The getter turns an empty filter into "%", so that value is mapped back to an
                ' empty string for the provider.
                If FileNameFilter = "%" Then
                    .FileNameFilter = ""
                Else
                    .FileNameFilter = FileNameFilter
                End If

            End With

            cSPI.cSPILog.InsertMsg("List loading complete. Making visible. ", True, True)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Queued on the dispatcher when the worker completes. Setting VirtualItemCount to 0 first
    ''' makes the view drop its old pages. When a run is selected, the view then takes the new count
    ''' and loads 20 rows per request. For example, 95 rows give 5 page requests through
    ''' ItemsLoading. The Finally block always clears the busy indicator.
    ''' </summary>
    Private Sub RefreshLogCompleted()
        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)

            m_LogView.VirtualItemCount = 0
            If g_ExecId <> -1 Then
                m_LogView.LoadSize = 20
                m_LogView.VirtualItemCount = m_JobLogDataProvider.RowCount
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Rtn)
            BusyTaskMessage = ""
        End Try

    End Sub

    ''' <summary>
    ''' Reads DBMRU0, DBMRU1 and so on from the Options key, creating the key if needed. A SQL entry
    ''' has the form "[server|failover]db|reg1|reg2", and any other value is a Jet path. Reading
    ''' stops at the first empty value or after six distinct entries have been added.
    ''' </summary>
    Private Sub MRUDatabaseLoad()
        Dim Rtn As Integer
        Dim LocalKey As RegistryKey = Nothing
        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.MRUDatabaseLoad", -2)

            LocalKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options", True)
            If LocalKey Is Nothing Then
                LocalKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options")
                If LocalKey Is Nothing Then
                    cSPI.SPI_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\Options", True, False, -1, False, Nothing, Nothing, Nothing, "")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            Dim Temp As String
            Dim Counter As Integer = 1
            Dim Index As Integer = 0
            ' Counter is the next MRUOrder and Index is the next registry slot. They diverge when
            ' a slot is skipped as malformed or as a duplicate, because only an added entry
            ' advances Counter.
            Do
                Temp = CStr(LocalKey.GetValue("DBMRU" & Index.ToString, ""))
                If Len(Temp) > 0 Then
                    Dim MRUDbInfo As New MRUDbItem
                    MRUDbInfo.MRUOrder = Counter
                    ' For example, "[SRV1|SRV2]Logs|a|b" gives server SRV1, failover SRV2,
                    ' database Logs, Register1 "a" and Register2 "b". The register values are used
                    ' only when there are exactly three '|' parts.
                    If Temp.StartsWith("[") Then
                        Dim Last As Integer = Temp.IndexOf("]")
                        ' An entry that starts with "[" but has no "]" is skipped. Index is
                        ' advanced here because Continue Do jumps past the increment at the end of
                        ' the loop.
                        If Last = -1 Then
                            Index += 1
                            Continue Do
                        End If
                        MRUDbInfo.IsSQL = True
                        MRUDbInfo.SqlServerName = Temp.Substring(1, Last - 1)
                        MRUDbInfo.SqlDbName = Temp.Substring(Last + 1)
                        If MRUDbInfo.SqlServerName.Contains("|") Then
                            Dim server() As String = MRUDbInfo.SqlServerName.Split(New Char() {"|"c}, 2)
                            MRUDbInfo.SqlServerName = server(0)
                            MRUDbInfo.SqlFailServer = server(1)
                        End If
                        If MRUDbInfo.SqlDbName.Contains("|") Then
                            Dim keys() As String = MRUDbInfo.SqlDbName.Split(New Char() {"|"c})
                            MRUDbInfo.SqlDbName = keys(0)
                            If keys.Length = 3 Then
                                MRUDbInfo.Register1 = keys(1)
                                MRUDbInfo.Register2 = keys(2)
                            End If
                        End If
                    Else
                        MRUDbInfo.JetPath = Temp
                    End If
                    ' An entry equal to one already in the list is not added and does not use an
                    ' order number, so the orders stay 1, 2, 3 and so on without gaps.
                    If Not DbMRUList.Contains(MRUDbInfo) Then
                        DbMRUList.Add(MRUDbInfo)
                        Counter += 1
                    End If
                End If
                Index += 1
            Loop While (Counter < 7 AndAlso Not String.IsNullOrEmpty(Temp))

            ' The dbMRUView resource is pointed at the list. MRUDatabaseUpdate later refreshes its
            ' View after changing the orders.
            CType(Resources("dbMRUView"), System.Windows.Data.CollectionViewSource).Source = DbMRUList

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            If LocalKey IsNot Nothing Then
                LocalKey.Close()
                LocalKey = Nothing
            End If
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Has two stages. The first moves the open database to MRUOrder 1, drops the entry pushed past
    ''' 6 and rewrites the registry values; Exit Try leaves only this stage. The second reloads
    ''' Schedules and the unscheduled relations into the job filter combos, each with an id 0 "do
    ''' not filter" row.
    ''' </summary>
    Private Sub MRUDatabaseUpdate()
        Dim Rtn As Integer
        Dim LocalKey As RegistryKey = Nothing
        'Assume MRU database accessible

        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.MRUDatabaseUpdate", -2)

            'Insert active database as most recent if not present else move to most recent position

            Dim MRUDbInfo As New MRUDbItem
            ' Describes the open database in the same fields MRUDatabaseLoad fills, so IndexOf can
            ' find an existing entry for it.
            With MRUDbInfo
                If cAdoNet.IsSqlServer Then
                    .IsSQL = True
                    .Register1 = cAdoNet.Register1
                    .Register2 = cAdoNet.Register2
                    .SqlDbName = cAdoNet.SQLDBName
                    .SqlServerName = cAdoNet.SQLServerName
                    .SqlFailServer = cAdoNet.SQLFailoverPartner
                Else
                    .JetPath = cAdoNet.JetPath
                End If
            End With

            Dim Index As Integer = DbMRUList.IndexOf(MRUDbInfo)
            If Index <> -1 Then
                Dim FoundDbInfo As MRUDbItem = DbMRUList(Index)
                ' The entry is already first, so no order changes and no registry rewrite are
                ' needed. The filter stage below still runs.
                If FoundDbInfo.MRUOrder = 1 Then
                    Exit Try
                End If
                ' Example: when the found entry has order 4, orders 1 to 3 become 2 to 4, the
                ' found entry becomes 1, and orders 5 and 6 are unchanged.
                For Index = 0 To DbMRUList.Count - 1
                    If DbMRUList(Index).MRUOrder <> 0 Then
                        If DbMRUList(Index).MRUOrder < FoundDbInfo.MRUOrder Then
                            DbMRUList(Index).MRUOrder += 1
                        End If
                    End If
                Next
                FoundDbInfo.MRUOrder = 1
            Else
                ' A database not in the list goes in at order 1 and every other order moves up by
                ' one. The entry that had order 6 would become 7, so it is removed instead.
                MRUDbInfo.MRUOrder = 1

                Dim Last As MRUDbItem = Nothing
                For Each db As MRUDbItem In Me.DbMRUList
                    If db.MRUOrder <> 0 Then
                        If db.MRUOrder = 6 Then
                            Last = db
                        Else
                            db.MRUOrder += 1
                        End If
                    End If
                Next

                Me.DbMRUList.Add(MRUDbInfo)

                'Remove last element in list
                If Last IsNot Nothing Then
                    Me.DbMRUList.Remove(Last)
                End If

            End If

            ' Refreshes the bound view so that it reflects the changed MRUOrder values.
            CType(Me.Resources("dbMRUView"), System.Windows.Data.CollectionViewSource).View.Refresh()

            LocalKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options", True)
            If LocalKey Is Nothing Then
                LocalKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\Options")
                If LocalKey Is Nothing Then
                    cSPI.SPI_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\Options", True, False, -1, False, Nothing, Nothing, Nothing, "")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            ' Each entry is written to the value named DBMRU(order - 1), so order 1 goes to
            ' DBMRU0. LastMaxPosition records the highest order written.
            Dim LastMaxPosition As Integer = 0
            For Each db As MRUDbItem In Me.DbMRUList
                If db.MRUOrder <> 0 AndAlso Not db.IsSeparator Then
                    Dim regstring As String = db.JetPath
                    If db.IsSQL Then
                        If Len(db.SqlFailServer) > 0 Then
                            ' Builds the bracketed server form that MRUDatabaseLoad parses. The
                            ' register values are appended with '|' only when Register1 is
                            ' non-empty.
                            regstring = String.Format("[{0}|{1}]{2}", db.SqlServerName, db.SqlFailServer, db.SqlDbName)
                        Else
                            regstring = "[" & db.SqlServerName & "] " & db.SqlDbName
                        End If
                        If Len(db.Register1) > 0 Then
                            regstring &= "|" & db.Register1 & "|" & db.Register2
                        End If
                    End If
                    LocalKey.SetValue("DBMRU" & (db.MRUOrder - 1).ToString, regstring)
                    If db.MRUOrder > LastMaxPosition Then LastMaxPosition = db.MRUOrder
                End If
            Next

            ' Deletes the registry slots above the last one written. For example, with 3 entries
            ' DBMRU3 to DBMRU6 are removed. Passing False makes a missing value not an error.
            If LastMaxPosition < 6 Then
                For Index = LastMaxPosition + 1 To 7
                    LocalKey.DeleteValue("DBMRU" & (Index - 1).ToString, False)
                Next
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            If LocalKey IsNot Nothing Then
                LocalKey.Close()
                LocalKey = Nothing
            End If
        End Try


        'Set filters to new database

        Try
            ' Constraint checking on the shared tables is switched off before the id 0 placeholder
            ' rows below are added to them.
            cSyncDBAccess.Tables.EnforceConstraints = False

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, False, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)

            ' ScheduleId 0 maps to JobScheduleFilter 0 in SetJobFilter, which means no schedule
            ' filter.
            Dim RowNullSched As SchedulesRow = cSyncDBAccess.Tables.Schedules.NewSchedulesRow
            RowNullSched.ScheduleId = 0
            RowNullSched.ScheduleName = " <Do not filter by Schedule or Monitor>"
            cSyncDBAccess.Tables.Schedules.AddSchedulesRow(RowNullSched)

            CType(Me.Resources("SchedulesView"), System.Windows.Data.CollectionViewSource).Source = cSyncDBAccess.Tables.Schedules

            cmbJobNameFilter.SelectedIndex = 0

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, False, False, "")
            ' Relations are loaded into a separate table so that removing rows does not touch
            ' cSyncDBAccess.Tables.RelationRoots. Every relation used by any job definition is
            ' then removed, so the relation combo offers only relations that belong to no
            ' schedule.
            Dim daTemp As New RelationRootsDataTable
            cSyncDBAccess.DataAdapterFill(daTemp, False, 0)

            'It's possible to have the same relation in multple jobs
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions, False, False, "")
            ' JobDefinitions may list one relation under several schedules. The Distinct in the
            ' next statement collapses those repeats before the lookup.
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions, False, 0)

            'Use Linq query to create list of distinct relationids
            Dim rels As List(Of Integer) = (From r As JobDefinitionsRow In cSyncDBAccess.Tables.JobDefinitions Select r.RelationId).Distinct.ToList()

            ' Walks backwards so that RemoveAt does not shift rows that have not been checked yet.
            For index As Integer = daTemp.Rows.Count - 1 To 0 Step -1
                If rels.Contains(daTemp(index).RelationId) Then
                    daTemp.Rows.RemoveAt(index)
                End If
            Next

            Dim rowDummy As RelationRootsRow = daTemp.NewRelationRootsRow

            ' RelationId 0 becomes JobRelationFilter 0 in SetJobFilter, which means no relation
            ' filter.
            rowDummy.RelationId = 0
            rowDummy.RelationName = " <Do not filter by Job Name>"
            daTemp.AddRelationRootsRow(rowDummy)

            CType(Me.Resources("RelationsView"), System.Windows.Data.CollectionViewSource).Source = daTemp
            cmbRelationNameFilter.SelectedIndex = 0

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Empty arguments, as from the Switch DB menu, show the location dialog only, while MRU
    ''' arguments show it with a password prompt. The current connection is saved, committed and
    ''' closed before the new one is validated and opened. On any failure the old connection is
    ''' reopened, and if that also fails the window closes. Either way the job list is then
    ''' refreshed synchronously and the MRU list updated.
    ''' </summary>
    Private Sub SwitchDatabase(ByVal NewJetPath As String, ByVal NewSQLDBName As String, ByVal NewSQLServer As String, ByVal NewSQLFailServer As String, ByVal Register1 As String, ByVal Register2 As String)

        Dim Rtn As Integer
        Dim OldJetPath As String = ""
        Dim OldSQLDBName As String = ""
        Dim OldSQLServer As String = ""
        Dim OldSQLFailServer As String = ""
        Dim OldRegister1 As String = ""
        Dim OldRegister2 As String = ""
        Dim Options As Integer
        Dim cDialog As New SPISyncUtil(cSPI, g_WPFThemes)

        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.SwitchDatabase", -2)

            'Close the current databases then open the new ones (if name given)
            m_SelectedExecIdOnRefresh = g_ExecId

            ' The old connection values are captured before anything is closed, because every
            ' failure path restores them. The run id stored just above lets the same run be
            ' reselected when the old database comes back, and it is cleared to -1 after a
            ' successful switch.
            OldJetPath = cAdoNet.JetPath
            OldSQLDBName = cAdoNet.SQLDBName
            OldSQLServer = cAdoNet.SQLServerName
            OldSQLFailServer = cAdoNet.SQLFailoverPartner
            OldRegister1 = cAdoNet.Register1
            OldRegister2 = cAdoNet.Register2

            BusyTaskMessage = "Switching databases..."
            ' Pending work is committed before CloseDB so that nothing is lost when the connection
            ' is dropped.
            cAdoNet.CommitTransaction(True)

            cSyncDBAccess.Tables.Clear()
            cAdoNet.CloseDB(False)

            cSyncDBAccess.DataAdapterFreeAll()
            ' A fresh DBTables replaces the old one, so no rows or adapters from the previous
            ' database reach the new one.
            cSyncDBAccess.Tables = New DBTables
            cSPI.MELRADEX_ErrClear()

            'Check if the password can be changed for the current user and get new password if necessary

            Dim DisplayUI As SPISyncUtil.PromptOptions = SPISyncUtil.PromptOptions.LocationsOnly
            Options = SPISyncUtil.SetPasswordOptions.DisplayForCurrentPassword
            ' A database passed in, for example from the MRU list, needs only its password
            ' confirmed. With no database given, the dialog asks for a location.
            If Len(NewJetPath) > 0 OrElse Len(NewSQLDBName) > 0 Then DisplayUI = SPISyncUtil.PromptOptions.LocationsWithPw
            Dim Message As String = ""
            ' ValidateDB returns 0 when the chosen database can be used. The message it fills is
            ' shown as the error description when it does not.
            cSPI.MELRADEXErr_Number = cDialog.ValidateDB(Message, NewJetPath, NewSQLServer, NewSQLFailServer, NewSQLDBName, Register1, Register2, "", Options, DisplayUI)

            'Continue if no new DB or valid DB was selected
            If cSPI.MELRADEXErr_Number <> 0 Then
                'Redisplay the database select dialog if db was invalid
                cSPI.MELRADEXErr_Description = Message
                ' Two result codes are not reported to the user. Every other nonzero code shows an
                ' alert before the old database is restored.
                If cSPI.MELRADEXErr_Number <> 1001 AndAlso cSPI.MELRADEXErr_Number <> -2147217842 Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(4692) & vbCrLf & SPI_Msg(1871) & cSPI.MELRADEXErr_Number & vbCrLf & cSPI.MELRADEXErr_Description, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                End If
            Else

                cAdoNet.Register1 = Register1
                cAdoNet.Register2 = Register2
                cAdoNet.SaveConnectionInfo("", NewSQLFailServer, NewJetPath, NewSQLServer, NewSQLDBName)

                ' OpenDatabase returns 0 on success. The GoTo then skips the restore block below,
                ' and clearing the pending ExecId prevents an old run id from being matched in the
                ' new database.
                If cAdoNet.OpenDatabase("", False, True) = 0 Then
                    m_SelectedExecIdOnRefresh = -1
                    GoTo SkipRestoreOldDatabase
                End If

            End If

            'Restore old database
            cAdoNet.CloseDB(False)
            ' Reached when validation failed or the new database would not open. The adapters and
            ' tables are reset again before the old connection values are saved back.
            cSyncDBAccess.DataAdapterFreeAll()
            cSyncDBAccess.Tables = New DBTables

            cAdoNet.Register1 = OldRegister1
            cAdoNet.Register2 = OldRegister2

            cAdoNet.SaveConnectionInfo("", OldSQLFailServer, OldJetPath, OldSQLServer, OldSQLDBName)

            ' If even the previous database cannot be reopened, the window has no usable
            ' connection, so it alerts and closes.
            If cAdoNet.OpenDatabase("", False, True) <> 0 Then
                'Attempt to reopen old database failed- close app
                g_WPFThemes.DisplayAlert(SPI_Msg(786) & cSPI.MELRADEXErr_Description & vbCrLf & vbCrLf & SPI_Msg(3184), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Me.Close()
            End If

SkipRestoreOldDatabase:

        Catch ex As Exception
            cSyncCommon.DebugNotify("", MsgBoxStyle.OkOnly, True, "", "", ex)

            ' After an unexpected exception the old connection is tried once more. A second
            ' failure closes the window.
            Try
                cAdoNet.Register1 = OldRegister1
                cAdoNet.Register2 = OldRegister2

                cAdoNet.SaveConnectionInfo("", OldSQLFailServer, OldJetPath, OldSQLServer, OldSQLDBName)

                If cAdoNet.OpenDatabase("", False, True) <> 0 Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(786) & cSPI.MELRADEXErr_Description & vbCrLf & vbCrLf & SPI_Msg(3184), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    Me.Close()
                End If

            Catch ex2 As Exception
                g_WPFThemes.DisplayAlert(SPI_Msg(786) & SPI_Msg(3184) & vbCrLf & SPIException.MELRADEX_ExceptionMessage(ex2), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                Me.Close()
            End Try

        Finally
            ' Setting cDialog to Nothing here turns the identical check at the top of the next
            ' block into a no-op.
            If cDialog IsNot Nothing Then
                cDialog.Dispose()
                cDialog = Nothing
            End If
        End Try

        ' Runs after success and after a restore alike, so the filter combos and the job list
        ' always match whichever database is open.
        Try
            If cDialog IsNot Nothing Then
                cDialog.Dispose()
                cDialog = Nothing
            End If

            'Load filter combo boxes with new database data

            cSyncCommon.GetDatabaseGUID(True)

            BusyTaskMessage = "Switching databases..."

            ' The event is reset only when this call starts the worker. If a refresh is already
            ' running, WaitOne returns when that run finishes, or at once if the event was still
            ' set from an earlier run.
            If Not m_RefreshJobList.IsBusy Then
                m_RefreshJobListExited.Reset()
                m_RefreshJobList.RunWorkerAsync()
            End If

            ' Blocks this thread until the Finally block of m_RefreshJobList_DoWork sets the
            ' event, so MRUDatabaseUpdate runs after the job list query.
            m_RefreshJobListExited.WaitOne()

            'Then update the Most recently used list and exit the routine

            MRUDatabaseUpdate()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' SyncLog_Loaded sets MELRADEX_TerminateProgram when AppInit fails, so the window closes on
    ''' its first activation.
    ''' </summary>
    Private Sub SyncLog_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        If cSPI.MELRADEX_TerminateProgram Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Geometry is saved only in the Normal state, so a maximized window keeps its last normal size
    ''' for the next start. LogMaximize is left unchanged when the window is minimized. cSPI is
    ''' disposed and set to Nothing in the Finally block, so nothing may use it after this handler.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        Dim Rtn As Integer
        Dim LocalKey As RegistryKey = Nothing
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.MainWindow_Closed", -2)

            LocalKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog", True)
            If LocalKey Is Nothing Then
                LocalKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                If LocalKey Is Nothing Then
                    cSPI.SPI_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\JobLog", True, False, -1, False, Nothing, Nothing, Nothing, "")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            'Set Schedule log screen dims in registry for next time

            If Me.WindowState = Windows.WindowState.Normal Then
                LocalKey.SetValue("LogWidth", CInt(Me.Width))
                LocalKey.SetValue("LogHeight", CInt(Me.Height))
                LocalKey.SetValue("LogLeft", CInt(Me.Left))
                LocalKey.SetValue("LogTop", CInt(Me.Top))
            End If

            If Me.WindowState = Windows.WindowState.Maximized Then
                LocalKey.SetValue("LogMaximize", 1)
            ElseIf Me.WindowState = Windows.WindowState.Normal Then
                LocalKey.SetValue("LogMaximize", 0)
            End If

            ' Each GridViewLength is stored in its string form. SyncLog_Loaded reads these values
            ' back, skips "auto" and parses the rest in SetColumnWidth.
            LocalKey.SetValue("WidthDate", rgvLog.Columns.Item("EventTime").Width)
            LocalKey.SetValue("WidthDesc", rgvLog.Columns.Item("EventDescription").Width)
            LocalKey.SetValue("WidthAgent", rgvLog.Columns.Item("AgentName").Width)
            LocalKey.SetValue("WidthFileName", rgvLog.Columns.Item("FileName").Width)

            LocalKey.Close()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
            cSPI.Dispose()
            cSPI = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Takes the run id, the schedule id and the schedule flags from the selected row, using -1, 0
    ''' and 0 for nulls. It then rebuilds the schedule's job and endpoint lists and starts a log
    ''' reload unless one is already running.
    ''' </summary>
    Private Sub JobSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.JobSelectionChanged", -2)

            ' Selection becomes Nothing while SetNewRcbJobsItemsSource clears ItemsSource, and
            ' that transient change is ignored.
            If rcbJobs.SelectedItem Is Nothing Then
                Exit Sub
            End If

            BusyTaskMessage = "Loading log entries..."

            Dim drCurrentStats As DataRowView = CType(rcbJobs.SelectedItem, DataRowView)
            Dim SchedFlags As SyncCommon.SchedulesFlags
            g_ExecId = -1
            If Not IsDBNull(drCurrentStats.Row.Item("ExecId")) Then g_ExecId = CInt(drCurrentStats.Row.Item("ExecId"))

            If Not IsDBNull(drCurrentStats.Row.Item("ScheduleId")) Then
                m_SelectedScheduleId = CInt(drCurrentStats.Row.Item("ScheduleId"))
            Else
                m_SelectedScheduleId = 0
            End If

            ' SchedFlags stays 0 when the column is null, so LoadJobsInSchedule hides the endpoint
            ' panel.
            If Not IsDBNull(drCurrentStats.Row.Item("SchedFlags")) Then
                SchedFlags = CType(CInt(drCurrentStats.Row.Item("SchedFlags")), SyncCommon.SchedulesFlags)
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedItemIsSchedule"))

            LoadJobsInSchedule(SchedFlags)

            If Not m_UpdateLogDetails.IsBusy Then
                m_UpdateLogDetails.RunWorkerAsync()
            End If

        Catch ex As Exception

            g_WPFThemes.DebugNotify(ex, Me, "", "")

        Finally

            cSPI.SPI_RoutinePop(Rtn)

        End Try

    End Sub

    ''' <summary>
    ''' The view asks for rows by position. For example, StartIndex 40 with ItemCount 20 fetches
    ''' rows 40 to 59 from the provider and loads them into the view at index 40.
    ''' </summary>
    Private Sub m_LogView_ItemsLoading(ByVal sender As Object, ByVal e As Telerik.Windows.Data.VirtualQueryableCollectionViewItemsLoadingEventArgs) Handles m_LogView.ItemsLoading
        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.m_LogView_ItemsLoading", -2)
            Dim dtPageOfData As DataTable = m_JobLogDataProvider.SupplyPageOfData(e.StartIndex, e.ItemCount)
            m_LogView.Load(e.StartIndex, dtPageOfData)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the two combos, where id 0 rows mean no filter, and the two date pickers, converted to
    ''' UTC. A cleared picker gets the full-range bound again. The refresh worker is started only
    ''' when idle, so while a refresh is running no second run starts.
    ''' </summary>
    Private Sub SetJobFilter(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Rtn As Integer

        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.SetJobFilter", -2)

            BusyTaskMessage = "Updating log filters..."

            ' SelectedValue is a DataRowView over the typed rows that MRUDatabaseUpdate bound to
            ' the SchedulesView and RelationsView resources.
            Dim SchedRow As SchedulesRow = CType(CType(cmbJobNameFilter.SelectedValue, DataRowView).Row, DBTables.SchedulesRow)
            Dim RelRow As RelationRootsRow = CType(CType(cmbRelationNameFilter.SelectedValue, DataRowView).Row, DBTables.RelationRootsRow)

            JobScheduleFilter = SchedRow.ScheduleId
            JobRelationFilter = RelRow.RelationId

            JobStartDateFilter = #1/1/1900#
            If rdtJobStartTime.SelectedValue.HasValue Then
                JobStartDateFilter = rdtJobStartTime.SelectedValue.Value.ToUniversalTime
            End If

            JobEndDateFilter = #12/31/2078#
            If rdtJobEndTime.SelectedValue.HasValue Then JobEndDateFilter = rdtJobEndTime.SelectedValue.Value.ToUniversalTime

            If Not m_RefreshJobList.IsBusy Then
                m_RefreshJobList.RunWorkerAsync()
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    Private Sub m_UpdateLogDetails_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_UpdateLogDetails.DoWork

        ' Only the provider is rebuilt here. Counting its rows and sizing the view happen in
        ' RefreshLogCompleted on the UI thread.
        RefreshLog()
        'Call the rowcount in the "complete" routine below

    End Sub

    Private Sub m_UpdateLogDetails_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_UpdateLogDetails.RunWorkerCompleted

        ' Queues RefreshLogCompleted on the dispatcher explicitly, so m_LogView is changed on the
        ' UI thread.
        Dispatcher.BeginInvoke(DispatcherPriority.Normal, New NoArgDelegate(AddressOf RefreshLogCompleted))

    End Sub

    ''' <summary>
    ''' Copies every detail filter control into the fields RefreshLog reads and saves the detail
    ''' level to the registry. It reloads the log only when a run is selected.
    ''' </summary>
    Private Sub SetLogDetailsFilter(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.SetLogDetailsFilter", -2)

            m_JobIdInScheduleFilter = 0

            'Check if job filter in schedule set
            If Me.rcbJobFilter.SelectedItem IsNot Nothing Then
                ' Entries in rcbJobFilter are JobInSchedule objects, and the "all jobs" entry
                ' gives 0.
                m_JobIdInScheduleFilter = DirectCast(Me.rcbJobFilter.SelectedItem, JobInSchedule).JobId
            End If

            'If All machines selected or panel hidden
            If Me.rcbEndpointFilter.SelectedIndex > 0 Then
                ' Index 0 is the all-machines label, so only a later entry sets a machine name.
                m_LoggingMachineName = Me.rcbEndpointFilter.Text
            Else
                m_LoggingMachineName = ""
            End If

            FileNameFilter = txtFileFilter.Text
            ' Each list item carries its EventSeverity in Value.
            LevelOfDetailsFilter = CType(lbLevelOfDetails.SelectedItem, LevelOfDetailsFilterItem).Value
            EventStartDateFilter = #1/1/1900#
            If rdtLogStartDate.SelectedValue.HasValue Then EventStartDateFilter = rdtLogStartDate.SelectedValue.Value.ToUniversalTime
            EventEndDateFitler = #12/31/2078#
            If rdtLogEndDate.SelectedValue.HasValue Then EventEndDateFitler = rdtLogEndDate.SelectedValue.Value.ToUniversalTime

            ' The file-event list is rebuilt only at levels up to General. Example: with Adds and
            ' Deletes checked, the numeric values of CopyFile, CopyDir, DelFile and DelDir are
            ' joined by commas and the trailing comma is removed; with nothing checked the result
            ' is an empty string. SyncLog_Loaded builds the same list, so the two blocks must stay
            ' in step.
            If (LevelOfDetailsFilter <= SPICommon.EventSeverity.General) Then
                ' Prepare query for file events to show
                Dim query As New StringBuilder(100)

                If chkAdds.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.CopyFile & "," & SPICommon.EventCategory.CopyDir & ",")
                End If

                If chkAlters.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.AlterFile & "," & SPICommon.EventCategory.AlterAttrExtFile & ",")
                End If

                If chkDeletes.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.DelFile & "," & SPICommon.EventCategory.DelDir & ",")
                End If

                If chkReplaces.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.ReplaceFile & ",")
                End If

                If query.Length <> 0 Then
                    FileEventFilter = query.ToString.Remove(query.Length - 1, 1)
                Else
                    FileEventFilter = ""
                End If
            End If

            Dim LocalKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog", True)
            If LocalKey Is Nothing Then
                LocalKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                If LocalKey Is Nothing Then
                    cSPI.SPI_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\JobLog", True, False, -1, False, Nothing, Nothing, Nothing, "")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If
            ' Saved as an integer. SyncLog_Loaded reads it back with Success as the default.
            LocalKey.SetValue("DetailLevel", CInt(LevelOfDetailsFilter))
            LocalKey.Close()

            ' Without a selected run there is no ExecId to reload, so only the filter fields
            ' change.
            If Me.rcbJobs.SelectedItem IsNot Nothing Then
                BusyTaskMessage = "Loading log entries..."
                m_UpdateLogDetails.RunWorkerAsync()
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Does not sort anything itself. It stores the column's UniqueName and the new sorting state
    ''' on the current data provider. The busy text is set and cleared within the same call.
    ''' </summary>
    Private Sub rgvLog_sorting(sender As Object, e As Telerik.Windows.Controls.GridViewSortingEventArgs)
        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.rgvLog_sorting", -2)

            BusyTaskMessage = "Sorting log entries..."

            ' just update the sorting column and direction
            m_JobLogDataProvider.SortColumn = e.Column.UniqueName
            m_JobLogDataProvider.SortDirection = e.NewSortingState

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            BusyTaskMessage = ""
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It turns the delete choices into a DeleteLogParms and runs the
    ''' deletion on a new m_DeleteJobLogEvents worker. A LogFilter of 100 is used when no level is
    ''' chosen. When no mode is chosen, only a message is set, no delete flag is set, and
    ''' DeleteLogsFromDb deletes nothing.
    ''' </summary>
    Private Sub DeleteLogEntries_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        'Get report parms in the UI thread and then start a background task
        'to actually do the deletion.

        Dim Rtn As Integer
        Dim LogFilter As Integer = 100
        Dim MsgToDisplay As String = ""
        Dim DeleteCurrentJob As Boolean = False
        Dim DeleteAll As Boolean = False
        Dim KeepUnscheduled As Boolean = False
        Dim DeleteOlderThan As DateTime = #1/1/1900#

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.DeleteLogEntries_Click", -2)

            BusyTaskMessage = "Deleting log entries..."
            If rcbLevelToDelete.SelectedIndex > -1 Then
                LogFilter = CInt(CType(rcbLevelToDelete.SelectedItem, LevelOfDetailsFilterItem).Value)
            End If

            If rbDeleteJob.IsChecked Then
                DeleteCurrentJob = True
            ElseIf rbDeleteAll.IsChecked Then
                DeleteAll = True
                If chkDontDeleteUncsheduled.IsChecked Then KeepUnscheduled = True
            ElseIf rbDeleteByAge.IsChecked Then
                ' The day count lives inside the radio button's template, so it is found by name
                ' in the visual tree. When it is missing, a message is set instead of a cutoff.
                Dim DayBox As RadNumericUpDown = FindVisualChildByName(Of Telerik.Windows.Controls.RadNumericUpDown)(rbDeleteByAge, "rnupDays")
                If DayBox IsNot Nothing Then
                    ' The cutoff is in UTC, like EventTime. For example, 30 days gives UtcNow
                    ' minus 30 days.
                    DeleteOlderThan = DateTime.UtcNow.AddDays(-DayBox.Value.Value)
                Else
                    MsgToDisplay = SPI_Msg(5381) & SPI_Msg(4721)
                End If
            Else
                MsgToDisplay = SPI_Msg(5382)
            End If

            ' Carries the UI choices to the worker as its Argument, because the worker must not
            ' read the controls.
            Dim dparm As New DeleteLogParms

            dparm.DeleteAll = DeleteAll
            dparm.DeleteCurrentJob = DeleteCurrentJob
            dparm.DeleteOlderThan = DeleteOlderThan
            dparm.KeepUnscheduled = KeepUnscheduled
            dparm.LogFilter = LogFilter
            dparm.MsgToDisplay = MsgToDisplay

            ' Assigning the new worker to the WithEvents field attaches
            ' m_DeleteJobLogEvents_DoWork to it before it starts.
            m_DeleteJobLogEvents = New BackgroundWorker
            m_DeleteJobLogEvents.RunWorkerAsync(dparm)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' One entry of the job filter inside a schedule, where JobId 0 stands for all jobs.
    ''' </summary>
    Public Class JobInSchedule
        Public Property JobName As String
        Public Property JobId As Integer
    End Class

    ''' <summary>
    ''' Parameter bag passed to the delete worker. MsgToDisplay goes in as a preset message and is
    ''' overwritten by DeleteLogsFromDb when a delete mode runs.
    ''' </summary>
    Private Class DeleteLogParms
        Public Property MsgToDisplay As String
        Public Property LogFilter As Integer
        Public Property DeleteCurrentJob As Boolean
        Public Property DeleteAll As Boolean
        Public Property KeepUnscheduled As Boolean
        Public Property DeleteOlderThan As DateTime
    End Class

    ''' <summary>
    ''' Searches depth-first and returns the first element at any depth whose Name matches, ignoring
    ''' case. It returns Nothing when no element matches. DirectCast throws when the match is not a
    ''' T.
    ''' </summary>
    Public Shared Function FindVisualChildByName(Of T As DependencyObject)(parent As DependencyObject, name As String) As T
        Dim Rtn As Integer
        Dim result As T = Nothing
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)

            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
                ' Elements without a name hold an empty Name, so they never match a non-empty
                ' search name and their children are searched instead.
                If child.GetValue(FrameworkElement.NameProperty).ToString().ToLower() = name.ToLower() Then
                    result = DirectCast(child, T)
                    Exit For
                Else
                    Dim descendent As DependencyObject = FindVisualChildByName(Of T)(child, name)
                    If descendent IsNot Nothing Then
                        result = DirectCast(descendent, T)
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

        Return result

    End Function

    Private Sub CmdHelp_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.CmdHelp_Executed", -2)

            cSyncCommon.DisplayHelpTopic(m_HelpTopicId)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' AppInit opens a database or prompts for one, and failure flags the program for termination.
    ''' After that come, in order: the MRU list and filter combos, the saved window geometry, the
    ''' two level lists, the column widths and detail level, the file-event list, the theme, any
    ''' preset job filter, and the first job-list refresh.
    ''' </summary>
    Private Sub SyncLog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.SyncLog_Loaded", -2)

            Dim bGoodDB As Boolean = False

            ' Stores this window in a global so other parts of the program can reach it.
            Globals.g_MainLogForm = Me

            ' When a specific companion executable exists beside the program, the product name and
            ' id are switched before AppInit uses them.
            If System.IO.File.Exists(AppPath & "MigratePro.exe") Then
                cSPI.ProductName = "MigratePro"
                cSPI.MELRADEX_ProductId = SPICommon.ProductIds.MigratePro
            End If

            'Startup the program - attempt to open a prior database or return prompt for a new database
            Dim CmdInit As New AppInitialize()

            ' A failed start only sets the flag; SyncLog_Activated does the actual closing.
            If CmdInit.AppInit() Then bGoodDB = True
            If Not bGoodDB Then
                cSPI.MELRADEX_TerminateProgram = True
                Exit Sub
            End If

            ' MRUDatabaseUpdate also fills the job filter combos, so it must run before any
            ' job-list query reads the filter fields.
            MRUDatabaseLoad()
            MRUDatabaseUpdate()

            ' Makes the first job-list refresh reselect the run id that AppInit left in g_ExecId.
            m_SelectedExecIdOnRefresh = g_ExecId

            Dim LocalKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog", True)
            If LocalKey Is Nothing Then
                LocalKey = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\JobLog")
                If LocalKey Is Nothing Then
                    cSPI.SPI_ErrAttach(1010, SPI_Msg(2872) & cSPI.ProductRegBaseKeyWithVer & "\JobLog", True, False, -1, False, Nothing, Nothing, Nothing, "")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            Dim Width As Double
            Double.TryParse(CStr(LocalKey.GetValue("LogWidth")), Width)

            ' A saved width of 200 or less, or a missing one, keeps the XAML size. The window
            ' properties are passed ByRef, so Visual Basic copies each parsed value back into
            ' them.
            If Width > 200 Then
                Double.TryParse(CStr(LocalKey.GetValue("LogWidth")), Me.Width)
                Double.TryParse(CStr(LocalKey.GetValue("LogHeight")), Me.Height)
                Double.TryParse(CStr(LocalKey.GetValue("LogLeft")), Me.Left)
                Double.TryParse(CStr(LocalKey.GetValue("LogTop")), Me.Top)
            End If

            ' Runs after the saved position has been applied, so the restored bounds are checked
            ' against the screens.
            WPFScreen.FitOntoScreen(Me)

            If CInt(LocalKey.GetValue("LogMaximize", 0)) <> 0 Then
                Me.WindowState = Windows.WindowState.Maximized
            End If

            Dim levelItem As LevelOfDetailsFilterItem

            ' Each display text is paired with the EventSeverity that SetLogDetailsFilter stores
            ' as the highest level shown.
            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(160)
                .Value = SPICommon.EventSeverity.FatalFailure
            End With
            FileDetailsFilterCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(161)
                .Value = SPICommon.EventSeverity.General
            End With
            FileDetailsFilterCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(50)
                .Value = SPICommon.EventSeverity.Success
            End With
            FileDetailsFilterCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(162)
                .Value = SPICommon.EventSeverity.Warning
            End With
            FileDetailsFilterCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(163)
                .Value = SPICommon.EventSeverity.Error
            End With
            FileDetailsFilterCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(52)
                .Value = SPICommon.EventSeverity.Severity7
            End With
            FileDetailsFilterCollection.Add(levelItem)

            CType(Resources("LevelOfDetailsFilter"), System.Windows.Data.CollectionViewSource).Source = FileDetailsFilterCollection

            ' The delete list has its own texts. Its Value becomes the LogFilter threshold in
            ' DeleteLogEntries_Click.
            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(5383)
                .Value = SPICommon.EventSeverity.FatalFailure
            End With
            LevelOfDetailsToDeleteCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(5384)
                .Value = SPICommon.EventSeverity.General
            End With
            LevelOfDetailsToDeleteCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(5385)
                .Value = SPICommon.EventSeverity.Success
            End With
            LevelOfDetailsToDeleteCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(3636)
                .Value = SPICommon.EventSeverity.Warning
            End With
            LevelOfDetailsToDeleteCollection.Add(levelItem)

            levelItem = New LevelOfDetailsFilterItem
            With levelItem
                .DisplayText = SPI_Msg(5386)
                .Value = SPICommon.EventSeverity.Severity9
            End With
            LevelOfDetailsToDeleteCollection.Add(levelItem)

            ' levelItem contains All Events object
            CType(Resources("LevelOfDetailsToDelete"), System.Windows.Data.CollectionViewSource).Source = LevelOfDetailsToDeleteCollection
            ' levelItem still refers to the last entry added, so IndexOf returns 4 and that entry
            ' is the default delete level.
            Dim deleteLevelIndex As Integer = LevelOfDetailsToDeleteCollection.IndexOf(levelItem)
            rcbLevelToDelete.SelectedIndex = deleteLevelIndex

            ' Values left as "auto" or missing keep the XAML width. Any other value goes through
            ' SetColumnWidth.
            Dim tempString As String = CStr(LocalKey.GetValue("WidthDate", ""))
            If Not String.IsNullOrEmpty(tempString) AndAlso String.Compare(tempString, "auto", True) <> 0 Then
                SetColumnWidth("EventTime", tempString)
            End If

            tempString = CStr(LocalKey.GetValue("WidthDesc", ""))
            If Not String.IsNullOrEmpty(tempString) AndAlso String.Compare(tempString, "auto", True) <> 0 Then
                SetColumnWidth("EventDescription", tempString)
            End If

            tempString = CStr(LocalKey.GetValue("WidthAgent", ""))
            If Not String.IsNullOrEmpty(tempString) AndAlso String.Compare(tempString, "auto", True) <> 0 Then
                SetColumnWidth("AgentName", tempString)
            End If

            tempString = CStr(LocalKey.GetValue("WidthFileName", ""))
            If Not String.IsNullOrEmpty(tempString) AndAlso String.Compare(tempString, "auto", True) <> 0 Then
                SetColumnWidth("FileName", tempString)
            End If

            ' Success is the default when nothing has been saved. The value is also kept as the
            ' on-entry level for ClearDetailFilters_Click.
            LevelOfDetailsFilter = CType(CInt(LocalKey.GetValue("DetailLevel", CInt(SPICommon.EventSeverity.Success))), SPICommon.EventSeverity)
            m_LevelOfDetailsOnEntry = LevelOfDetailsFilter
            lbLevelOfDetails.SelectedValue = LevelOfDetailsFilter

            LocalKey.Close()

            ' Prepare query for file events to show
            If (LevelOfDetailsFilter <= SPICommon.EventSeverity.General) Then
                ' Same list construction as in SetLogDetailsFilter, so the first log load uses the
                ' check boxes' initial state.
                Dim query As New StringBuilder(100)

                If chkAdds.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.CopyFile & "," & SPICommon.EventCategory.CopyDir & ",")
                End If

                If chkAlters.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.AlterFile & "," & SPICommon.EventCategory.AlterAttrExtFile & ",")
                End If

                If chkDeletes.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.DelFile & "," & SPICommon.EventCategory.DelDir & ",")
                End If

                If chkReplaces.IsChecked.GetValueOrDefault() Then
                    query.Append(SPICommon.EventCategory.ReplaceFile & ",")
                End If

                If query.Length <> 0 Then
                    FileEventFilter = query.ToString.Remove(query.Length - 1, 1)
                Else
                    FileEventFilter = ""
                End If
            End If

            rrbWebSite.DataContext = Me

            'Set global theme.xaml values (generic controls styled in theme.xaml)
            'Should correspond to same call (and theme.xaml) used in WPFTheme()

            g_WPFThemes.SetControlToTheme(Me, Nothing, Nothing, Me.rcbJobs.BorderBrush, False)
            ' The grid theme is applied again here after being applied once in New.
            g_WPFThemes.SetRadGridviewTheme(rgvLog)
            g_WPFThemes.SetPanelToTheme(Me.panelRecentDB, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(Me.panelFilterJobs, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(Me.panelFilterDetails, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(Me.panelEvents, Nothing, Nothing, Nothing, True, True, False)
            g_WPFThemes.SetPanelToTheme(Me.panelLogMaint, Nothing, Nothing, Nothing, True, True, False)

            'Try to set defaults for job and shedule filters in case of startup call from schedule properties
            If g_ExecId > 0 Then
                ' When started for a specific run, the job filters are preset from that run's
                ' first row with a nonzero schedule or relation id. Jet takes the positional "?"
                ' and SQL Server takes @ExecId.
                Dim dt As New DataTable
                If cAdoNet.IsJet Then
                    cAdoNet.FillDataTable("Select top 1 l.ScheduleId, l.RelationId from JobLog as l where l.ExecId = ? and (l.ScheduleId <> 0 or l.RelationId <> 0) ", Nothing, CommandType.Text,
                                           600, New Object() {g_ExecId}, New String() {"@ExecId"}, False, dt, 0, Nothing, Nothing, False)
                Else
                    cAdoNet.FillDataTable("Select top 1 l.ScheduleId, l.RelationId from JobLog as l where l.ExecId = @ExecId and (l.ScheduleId <> 0 or l.RelationId <> 0) ", Nothing, CommandType.Text,
                                           600, New Object() {g_ExecId}, New String() {"@ExecId"}, False, dt, 0, Nothing, Nothing, False)
                End If

                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow = dt.Rows(0)

                    ' The schedule id wins when both are set, so only one of the two filters is
                    ' preset.
                    If Not IsDBNull(dr.Item("ScheduleId")) AndAlso CInt(dr.Item("ScheduleId")) > 0 Then
                        JobScheduleFilter = CInt(dr.Item("ScheduleId"))
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("JobScheduleFilter={0}", JobScheduleFilter), True, True)
                    ElseIf Not IsDBNull(dr.Item("RelationId")) AndAlso CInt(dr.Item("RelationId")) > 0 Then
                        JobRelationFilter = CInt(dr.Item("RelationId"))
                        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("JobRelationFilter={0}", JobRelationFilter), True, True)
                    End If
                End If
            End If

            BusyTaskMessage = "Loading log entries..."
            ' The first job-list refresh after startup. The worker cannot be busy yet, so IsBusy
            ' is not checked.
            m_RefreshJobList.RunWorkerAsync()

        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Accepts widths from 50 to 1000 as they are. An out-of-range value containing "." is parsed
    ''' again with the UI culture's decimal separator. For example, under a culture whose separator
    ''' is ",", "120.5" first reads as 1205 and becomes 120.5 on the second try. Other out-of-range
    ''' values become Auto, and text that cannot be parsed leaves the width unchanged.
    ''' </summary>
    Private Sub SetColumnWidth(ByVal ColumnName As String, ByVal RegValue As String)
        Dim dWidth As Double
        If Double.TryParse(RegValue, dWidth) Then
            If dWidth < 50 OrElse dWidth > 1000 Then
                'Possible French value with . for decimal- convert
                If RegValue.Contains(".") Then
                    RegValue = RegValue.Replace(".", Thread.CurrentThread.CurrentUICulture.NumberFormat.NumberDecimalSeparator)
                    ' After the second parse only the upper bound is checked.
                    If Double.TryParse(RegValue, dWidth) AndAlso dWidth <= 1000 Then
                        rgvLog.Columns.Item(ColumnName).Width = New GridViewLength(dWidth)
                    Else
                        rgvLog.Columns.Item(ColumnName).Width = GridViewLength.Auto
                    End If
                Else
                    rgvLog.Columns.Item(ColumnName).Width = GridViewLength.Auto
                End If
            Else
                rgvLog.Columns.Item(ColumnName).Width = New GridViewLength(dWidth)
            End If
        End If
    End Sub

    Private Sub rgvLog_RowActivated(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.GridView.RowEventArgs) Handles rgvLog.RowActivated
        Dim row = TryCast(e.Row, GridViewRow)
        If row IsNot Nothing Then
            ' A row whose details state has never been set counts as collapsed, so the first
            ' activation opens its details.
            If Not row.DetailsVisibility.HasValue OrElse row.DetailsVisibility.Value = Windows.Visibility.Collapsed Then
                row.DetailsVisibility = Windows.Visibility.Visible
            Else
                row.DetailsVisibility = Windows.Visibility.Collapsed
            End If

        End If

    End Sub

    ''' <summary>
    ''' Ribbon help requests use the topic chosen by the drop-down handlers.
    ''' </summary>
    Private Sub HelpRequested(ByVal sender As Object, e As Telerik.Windows.RadRoutedEventArgs)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.HelpRequested", -2)

            cSyncCommon.DisplayHelpTopic(m_HelpTopicId)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    Private Sub Help_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        cSyncCommon.DisplayHelpTopic(m_HelpTopicId)
    End Sub

    ''' <summary>
    ''' Chooses the category text from ProductCategory and shows the About dialog with a year range
    ''' ending in the current year. The version shown is followed by the build part of the executing
    ''' assembly. RoutinePop sits after the Try block, so it runs on both paths.
    ''' </summary>
    Private Sub About_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.About_Click", -2)

            Dim ProductCat As String
            If cSPI.ProductCategory = SPICommon.ProductCategories.Migrate Then
                ProductCat = SPI_Msg(3994)
            ElseIf cSPI.ProductCategory = SPICommon.ProductCategories.Endpoint Then
                ProductCat = "SureSync Endpoint"
            Else
                ProductCat = SPI_Msg(3415)
            End If

            'Start the about dialog.
            Dim cDialog As New About(cSPI)
            cDialog.Owner = Me
            cDialog.DisplayAbout(cSPI.ProductName, ProductCat, "1997-" & Year(Now).ToString, MELRADEX_ProductVersion() & " (" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart & ")", "", "", "")

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        End Try

        cSPI.SPI_RoutinePop(Rtn)
    End Sub

    Private Sub Website_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            ' Starts the default handler for a web address built from ProductName.
            Process.Start("http://" & cSPI.ProductName & ".com")
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Marks the routed SelectionChanged event as handled so that handlers further up the tree do
    ''' not see it.
    ''' </summary>
    Private Sub CancelSelection(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Resets every detail control, with the level going back to the on-entry value rather than a
    ''' fixed one. It then reapplies the filters through SetLogDetailsFilter.
    ''' </summary>
    Private Sub ClearDetailFilters_Click(sender As Object, e As RoutedEventArgs)
        Dim Rtn As Integer

        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)
            rdtLogStartDate.SelectedValue = Nothing
            rdtLogEndDate.SelectedValue = Nothing
            txtFileFilter.Text = String.Empty
            LevelOfDetailsFilter = m_LevelOfDetailsOnEntry
            lbLevelOfDetails.SelectedValue = LevelOfDetailsFilter
            chkAdds.IsChecked = True
            chkAlters.IsChecked = True
            chkDeletes.IsChecked = True
            chkReplaces.IsChecked = True
            rcbJobFilter.SelectedIndex = 0
            rcbEndpointFilter.SelectedIndex = 0
            SetLogDetailsFilter(sender, e)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Clears both job filters and the date pickers, then calls SetJobFilter so the cleared values
    ''' are stored and a refresh starts.
    ''' </summary>
    Private Sub ClearJobFilters_Click(sender As Object, e As RoutedEventArgs)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)

            Me.cmbJobNameFilter.SelectedIndex = 0
            Me.cmbRelationNameFilter.SelectedIndex = 0
            rdtJobEndTime.SelectedValue = Nothing
            rdtJobStartTime.SelectedValue = Nothing
            SetJobFilter(sender, e)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    Private Sub RibbonApplicationMenuItem_Hover(ByVal sender As Object, e As Telerik.Windows.RadRoutedEventArgs)
        'Solution for menu item hover causing .Net Exception (sizing icon disappeared)
        RibbonBar.ApplicationMenu.HideInternalPopups()
    End Sub

    Private Sub menuExit_Click(sender As Object, e As RoutedEventArgs) Handles menuExit.Click
        Dim Rtn As Integer

        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.menuExit_Click", -2)
            Me.Close()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    Private Sub menuSwitchDB_Click(sender As Object, e As RoutedEventArgs) Handles menuSwitchDB.Click
        Dim Rtn As Integer

        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.menuSwitchDB_Click", -2)
            ' Empty arguments make SwitchDatabase show the location dialog without a preselected
            ' database.
            SwitchDatabase("", "", "", "", "", "")

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' An empty folder from the dialog means the user cancelled. An incremental export starts after
    ''' LastLogExportDate, and a full export starts at the floor date. ExportLogFiles then runs on a
    ''' long-running task so the UI stays free.
    ''' </summary>
    Private Sub menuExport_Click(sender As Object, e As RoutedEventArgs) Handles menuExport.Click
        Dim Rtn As Integer

        Try

            Rtn = cSPI.SPI_RoutinePush("MainWindow.menuExport_Click", -2)

            Dim cDialog As New ExportSelectWindow
            Dim ExportFolder As String
            Dim ExportAll As Boolean
            Dim ExportSingle As Boolean
            Dim DeleteLogs As Boolean
            cDialog.Owner = Me

            ExportFolder = cDialog.DisplayExportSelect(ExportAll, ExportSingle, DeleteLogs)

            If Len(ExportFolder) = 0 Then
                Exit Sub
            End If

            Dim ExportStartDate As DateTime = #1/1/1900#
            If Not ExportAll Then
                ExportStartDate = cAdoNet.ControlValueGet("LastLogExportDate", #1/1/1900#)
            End If

            BusyTaskMessage = "Exporting log entries..."

            m_ExportTask = Task.Factory.StartNew(Sub() ExportLogFiles(ExportStartDate, ExportFolder, ExportSingle, DeleteLogs), TaskCreationOptions.LongRunning)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a task thread. It lists the runs to export: the current g_ExecId for a single
    ''' export, or every run with events after ExportStartDate. Each run is written to tab-separated
    ''' files, one per local day, each holding at most 64000 rows plus a header. It can delete
    ''' exported rows and records the newest exported EventTime for the next incremental export.
    ''' </summary>
    Private Sub ExportLogFiles(ExportStartDate As Date, ExportFolder As String, ExportSingle As Boolean, DeleteLogs As Boolean)

        Dim Rtn As Integer
        Dim t As JobLogDataTable
        Dim EndHwm As Date

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.ExportLogFiles", -2)

            ExportFolder = cSPI.MELRADEX_BackslashAtEnd(ExportFolder, "\")

            Dim dt As New DataTable

            ' A single export covers the whole selected run regardless of the last export date.
            If ExportSingle Then
                ExportStartDate = #1/1/1900#
                If cAdoNet.IsJet Then
                    cAdoNet.FillDataTable("Select Distinct l.execid, l.ScheduleId, rr.RelationId, s.ScheduleName, rr.RelationName from (JobLog as l left join Schedules as s on s.ScheduleId = l.ScheduleId) left join RelationRoots as rr on rr.RelationId = l.RelationId where l.ExecId = ? ", Nothing, CommandType.Text, 600,
                                           New Object() {g_ExecId}, New String() {"@ExecId"}, False, dt, 0, Nothing, Nothing, False)
                Else
                    cAdoNet.FillDataTable("Select Distinct l.execid, l.ScheduleId, rr.RelationId, s.ScheduleName, rr.RelationName from (JobLog as l left join Schedules as s on s.ScheduleId = l.ScheduleId) left join RelationRoots as rr on rr.RelationId = l.RelationId where l.ExecId = @ExecId ", Nothing, CommandType.Text, 600,
                                           New Object() {g_ExecId}, New String() {"@ExecId"}, False, dt, 0, Nothing, Nothing, False)
                End If
            Else
                If cAdoNet.IsJet Then
                    cAdoNet.FillDataTable("Select Distinct l.execid, l.ScheduleId, rr.RelationId, s.ScheduleName, rr.RelationName from (JobLog as l left join Schedules as s on s.ScheduleId = l.ScheduleId) left join RelationRoots as rr on rr.RelationId = l.RelationId where l.EventTime > ? order by l.ExecId ", Nothing, CommandType.Text, 600,
                                           New Object() {ExportStartDate}, New String() {"@ExportStartDate"}, False, dt, 0, Nothing, Nothing, False)
                Else
                    cAdoNet.FillDataTable("Select Distinct l.execid, l.ScheduleId, rr.RelationId, s.ScheduleName, rr.RelationName from (JobLog as l left join Schedules as s on s.ScheduleId = l.ScheduleId) left join RelationRoots as rr on rr.RelationId = l.RelationId where l.EventTime > @ExportStartDate order by l.ExecId ", Nothing, CommandType.Text, 600,
                                           New Object() {ExportStartDate}, New String() {"@ExportStartDate"}, False, dt, 0, Nothing, Nothing, False)
                End If
            End If

            t = New JobLogDataTable
            ' Reinitializes the JobLog adapter when it has no UpdateCommand, because
            ' DataAdapterUpdate(t) below needs one to delete rows.
            If (cAdoNet.IsSqlServer AndAlso (cSyncDBAccess.daSQLJobLog Is Nothing OrElse cSyncDBAccess.daSQLJobLog.UpdateCommand Is Nothing)) OrElse
               (Not cAdoNet.IsSqlServer AndAlso (cSyncDBAccess.daOleJobLog Is Nothing OrElse cSyncDBAccess.daOleJobLog.UpdateCommand Is Nothing)) Then

                cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.JobLog)
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobLog, True, True, "")

                ' Caps the text columns at 65536 characters when the database reports a larger
                ' maximum.
                If cSyncDBAccess.Tables.JobLog.EventDescColumn.MaxLength > 65536 Then
                    'Reduce the size of variable char data- makes no sense to allocate 2GB string in joblog
                    cSyncDBAccess.Tables.JobLog.EventDescColumn.MaxLength = 65536
                    cSyncDBAccess.Tables.JobLog.EventDesc2Column.MaxLength = 65536
                    cSyncDBAccess.Tables.JobLog.EventSourceColumn.MaxLength = 65536
                    cSyncDBAccess.Tables.JobLog.FileNameColumn.MaxLength = 65536
                    cSyncDBAccess.Tables.JobLog.FileName2Column.MaxLength = 65536
                End If
            End If

            'match joblog datatable sizes, except for source which is large sql blob on MS servers
            t.EventSourceColumn.MaxLength = cSyncDBAccess.Tables.JobLog.EventSourceColumn.MaxLength

            ' The export table takes the capped sizes so that filled rows match the JobLog schema.
            t.EventDescColumn.MaxLength = cSyncDBAccess.Tables.JobLog.EventDescColumn.MaxLength
            t.EventDesc2Column.MaxLength = cSyncDBAccess.Tables.JobLog.EventDesc2Column.MaxLength

            t.FileNameColumn.MaxLength = cSyncDBAccess.Tables.JobLog.FileNameColumn.MaxLength
            t.FileName2Column.MaxLength = cSyncDBAccess.Tables.JobLog.FileName2Column.MaxLength

            ' ifile counts files written. ircd counts lines written, header lines included.
            Dim ifile As Integer = 0
            Dim ircd As Integer = 0

            ' Tracks the newest EventTime written. It stays at the floor date when nothing is
            ' exported.
            EndHwm = #1/1/1900#

            ' The Distinct query can return several rows for one ExecId when schedule or relation
            ' details differ. Only the first row of each run is processed, which works because the
            ' rows are ordered by ExecId.
            Dim PriorExecid As Integer = -2
            For Each drJob As DataRow In dt.Rows
                Dim Execid As Integer = CInt(drJob.Item("ExecId"))

                If Execid <> PriorExecid Then
                    PriorExecid = Execid
                    Dim ScheduleId As Integer = 0
                    If Not IsDBNull(drJob.Item("ScheduleId")) Then ScheduleId = CInt(drJob.Item("ScheduleId"))

                    ' The name falls back from schedule name to relation name, then to "System"
                    ' when ScheduleId is 0, and otherwise to "(Deleted job)".
                    Dim JobName As String = cSPI.SPI_StringFromObj(drJob.Item("ScheduleName"))
                    If Len(JobName) = 0 Then
                        JobName = cSPI.SPI_StringFromObj(drJob.Item("RelationName"))
                        If Len(JobName) = 0 Then
                            If ScheduleId = 0 Then JobName = "System" Else JobName = "(Deleted job)"
                        End If
                    End If

                    BusyProgressMessage = $"Exporting {JobName}, Instance={Execid}"

                    Dim StartDate As Object = Nothing

                    ' Finds the run's first event after ExportStartDate. StartDate stays Nothing
                    ' when there is none, and the run is then skipped.
                    If cAdoNet.IsJet Then
                        cAdoNet.ExecuteCmd("Select top 1 EventTime From JobLog as l Where l.ExecId=? and l.EventTime > ? Order by l.EventTime ", CommandType.Text, 600,
                                       New Object() {Execid, ExportStartDate},
                                       New String() {"@JobExecId", "@ExportStartDate"}, StartDate, True)
                    Else
                        cAdoNet.ExecuteCmd("Select top 1 EventTime From JobLog as l Where l.ExecId=@JobExecId and l.EventTime > @ExportStartDate Order by l.EventTime ", CommandType.Text, 600,
                               New Object() {Execid, ExportStartDate},
                               New String() {"@JobExecId", "@ExportStartDate"}, StartDate, True)
                    End If

                    If StartDate IsNot Nothing Then

                        Dim JobStartTime As DateTime
                        JobStartTime = CDate(StartDate)

                        If JobStartTime > #1/1/1900# Then
                            'Chunk file to under 64000 lines, one day per file
                            Dim restartCount As Integer = 0
                            ' StartEventNum is the last EventNum written for this run. Each fetch
                            ' resumes after it, across days and across 64000-row chunks.
                            Dim StartEventNum As Integer = -1

                            'Limit days per file and when a nonzero row found, quit incrementing eventtime until all joblogs are output for that day

                            While True
                                ' The window runs from the current start to the next local
                                ' midnight, converted to UTC. For example, a start at 14:30 local
                                ' ends at the following local midnight.
                                Dim JobStartLocal As DateTime = JobStartTime.ToLocalTime
                                Dim JobEndTime As DateTime = JobStartLocal.AddHours(24).Date.ToUniversalTime

                                ' Fetches up to 64000 rows of this run inside the day window and
                                ' after StartEventNum, in EventNum order.
                                If cAdoNet.IsJet Then
                                    cAdoNet.FillDataTable("Select top 64000 * from JobLog as l Where l.ExecId = ? " &
                                              "and l.EventNum > ? and l.EventTime >= ? and l.EventTime < ? order by l.EventNum ", Nothing, CommandType.Text, 600,
                                              New Object() {Execid, StartEventNum, JobStartTime, JobEndTime},
                                              New String() {"@JobExecId", "@StartEventNum", "@JobStartTimeUTC", "@JobEndTimeUTC"}, False, t, 0, Nothing, Nothing, False)
                                Else
                                    cAdoNet.FillDataTable("Select top 64000 * from JobLog as l Where l.ExecId = @JobExecId " &
                                              "and l.EventNum > @StartEventNum and l.EventTime >= @JobStartTimeUTC and l.EventTime < @JobEndTimeUTC order by l.EventNum ", Nothing, CommandType.Text, 600,
                                              New Object() {Execid, StartEventNum, JobStartTime, JobEndTime},
                                              New String() {"@JobExecId", "@StartEventNum", "@JobStartTimeUTC", "@JobEndTimeUTC"}, False, t, 0, Nothing, Nothing, False)
                                End If

                                ' When a day has no rows, the loop stops if the window reaches
                                ' past the current time or if the run has no later events.
                                ' Otherwise execution continues, so that day still gets a
                                ' header-only file before the window moves on.
                                If t.Rows.Count = 0 Then
                                    'Days with no log entries may not display log until the specified day

                                    If JobEndTime > Date.UtcNow Then Exit While
                                    Dim NextJobStartTime As Object = Nothing
                                    If cAdoNet.IsJet Then
                                        cAdoNet.ExecuteCmd("Select count(*) From JobLog as l Where l.ExecId=? and l.EventTime >= ? ", CommandType.Text, 600, New Object() {Execid, JobEndTime}, New String() {"@JobExecId", "@JobEndTimeUTC"}, NextJobStartTime, True)
                                    Else
                                        cAdoNet.ExecuteCmd("Select count(*) From JobLog as l Where l.ExecId=@JobExecId and l.EventTime >= @JobEndTimeUTC ", CommandType.Text, 600, New Object() {Execid, JobEndTime}, New String() {"@JobExecId", "@JobEndTimeUTC"}, NextJobStartTime, True)
                                    End If
                                    If StartDate Is Nothing OrElse CInt(NextJobStartTime) = 0 Then
                                        Exit While
                                    End If

                                End If

                                ' The name joins a 2-digit ScheduleId, a 3-digit ExecId, the local
                                ' date as yyMMdd and at most 50 valid characters of the job name.
                                ' For example, schedule 3 and run 42 give "03-042 yyMMdd Name".
                                Dim fn As String = $"{ScheduleId:00}-{Execid:000} {JobStartLocal:yyMMdd} {cSPI.ForceValidFileName(Strings.Left(JobName, 50))}"
                                Dim filename As String = ExportFolder & fn & ".txt"

                                ' Appends " 001", " 002" and so on until the name is unused.
                                ' restartCount is not reset within a run, so later suffixes keep
                                ' counting up.
                                While IO.File.Exists(filename)
                                    restartCount += 1
                                    filename = ExportFolder & fn & String.Format(" {0:000}.txt", restartCount)
                                End While

                                Dim sb As New StringBuilder(2048)
                                Using sw = New IO.StreamWriter(filename)
                                    ifile += 1
                                    sb.Clear()

                                    ' Header of 15 tab-separated columns. Every data line below
                                    ' writes its fields in the same order.
                                    sb.Append("ScheduleId") : sb.Append(ControlChars.Tab)
                                    sb.Append("ExecId") : sb.Append(ControlChars.Tab)
                                    sb.Append("EventNum") : sb.Append(ControlChars.Tab)
                                    sb.Append("LocalEventTime") : sb.Append(ControlChars.Tab)
                                    sb.Append("UTCEventTime") : sb.Append(ControlChars.Tab)
                                    sb.Append("RelationId") : sb.Append(ControlChars.Tab)
                                    sb.Append("EventSeverity") : sb.Append(ControlChars.Tab)
                                    sb.Append("EventCategory") : sb.Append(ControlChars.Tab)
                                    sb.Append("EventDesc") : sb.Append(ControlChars.Tab)
                                    sb.Append("AgentName") : sb.Append(ControlChars.Tab)
                                    sb.Append("FileName") : sb.Append(ControlChars.Tab)
                                    sb.Append("BytesCopied") : sb.Append(ControlChars.Tab)
                                    sb.Append("Duration") : sb.Append(ControlChars.Tab)
                                    sb.Append("Flags") : sb.Append(ControlChars.Tab)
                                    sb.Append("Source")
                                    sw.WriteLine(sb.ToString)
                                    ircd += 1

                                    For Each drData As JobLogRow In t.Rows
                                        'Substitute local time for UTC, add tabs for file names or time-based export later
                                        StartEventNum = drData.EventNum
                                        ' StartEventNum is updated for each row just above, so the
                                        ' next fetch starts after the last row written.
                                        sb.Clear()
                                        sb.Append(drData.ScheduleId) : sb.Append(ControlChars.Tab)
                                        ' EndHwm takes the largest UTC EventTime written across
                                        ' all runs.
                                        If drData.EventTime > EndHwm Then EndHwm = drData.EventTime

                                        sb.Append(drData.ExecId) : sb.Append(ControlChars.Tab)
                                        sb.Append(drData.EventNum) : sb.Append(ControlChars.Tab)
                                        ' Each event time is written twice, local first and then
                                        ' UTC, matching the two header columns.
                                        sb.Append(drData.EventTime.ToLocalTime) : sb.Append(ControlChars.Tab)
                                        sb.Append(drData.EventTime) : sb.Append(ControlChars.Tab)
                                        sb.Append(drData.RelationId) : sb.Append(ControlChars.Tab)
                                        sb.Append(drData.EventSeverity) : sb.Append(ControlChars.Tab)
                                        sb.Append(drData.EventCategory) : sb.Append(ControlChars.Tab)
                                        sb.Append(ControlChars.Quote)
                                        ' The description is quoted. CRLF becomes "; ", tabs
                                        ' become spaces and quotes are doubled, so each record
                                        ' stays on one tab-separated line.
                                        sb.Append(Replace(Replace(Replace(drData.EventDesc & drData.EventDesc2, vbCrLf, "; "), ControlChars.Tab, " "), ControlChars.Quote, ControlChars.Quote & ControlChars.Quote))
                                        sb.Append(ControlChars.Quote) : sb.Append(ControlChars.Tab)
                                        If drData.IsAgentNameNull Then
                                            sb.Append("")
                                        Else
                                            sb.Append(drData.AgentName)
                                        End If
                                        sb.Append(ControlChars.Tab)
                                        If drData.IsFileName2Null Then
                                            sb.Append(drData.FileName)
                                        Else
                                            sb.Append(drData.FileName & drData.FileName2)
                                        End If
                                        sb.Append(ControlChars.Tab)
                                        If drData.IsBytesCopiedNull Then
                                            sb.Append("0")
                                        Else
                                            sb.Append(drData.BytesCopied)
                                        End If
                                        sb.Append(ControlChars.Tab)
                                        If drData.IsDurationNull Then
                                            sb.Append("0")
                                        Else
                                            sb.Append(drData.Duration)
                                        End If
                                        sb.Append(ControlChars.Tab)
                                        sb.Append(drData.Flags) : sb.Append(ControlChars.Tab)

                                        ' The source text is written only for severities of Error
                                        ' and above.
                                        If Len(drData.EventSource) > 0 AndAlso drData.EventSeverity >= SPICommon.EventSeverity.Error Then
                                            sb.Append(ControlChars.Quote)
                                            sb.Append(Replace(Replace(drData.EventSource, vbCrLf, "; "), ControlChars.Quote, ControlChars.Quote & ControlChars.Quote))
                                            sb.Append(ControlChars.Quote)
                                        End If

                                        sw.WriteLine(sb.ToString)
                                        ircd += 1

                                    Next
                                    If DeleteLogs Then
                                        ' Rows are marked for deletion from the end so that
                                        ' indices stay valid. The Success start-job and
                                        ' job-summary rows are kept so the run still appears
                                        ' afterwards.
                                        For cx As Integer = t.Rows.Count - 1 To 0 Step -1
                                            Dim jrow As JobLogRow = t(cx)
                                            If jrow.EventSeverity = SPICommon.EventSeverity.Success AndAlso (jrow.EventCategory = SPICommon.EventCategory.StartJob OrElse jrow.EventCategory = SPICommon.EventCategory.JobSummary) Then
                                                'Do not delete start/end job lines
                                            Else
                                                jrow.Delete()
                                            End If
                                        Next
                                    End If

                                    sb = Nothing

                                End Using

                                ' Fewer than 64000 rows means the day is finished, so the window
                                ' moves to the next day. A full chunk keeps the same day, and the
                                ' next fetch continues after StartEventNum. For example, 150000
                                ' rows in one day give files of 64000, 64000 and 22000 rows. The
                                ' marked rows are then deleted through DataAdapterUpdate.
                                If t.Rows.Count < 64000 Then
                                    'Done exporting this day
                                    JobStartTime = JobEndTime
                                End If
                                'Delete rows
                                If DeleteLogs Then cSyncDBAccess.DataAdapterUpdate(t)
                            End While
                        End If
                    End If

                End If
            Next

            If t IsNot Nothing Then
                t.Dispose()
                t = Nothing
            End If

            ' Only full and incremental exports move LastLogExportDate, and the next incremental
            ' export starts after EndHwm.
            If Not ExportSingle Then cSyncDBAccess.ControlValueSet("LastLogExportDate", EndHwm, #2/1/1900#, "")
            ' The job list is refreshed on the dispatcher after deleting, because runs may have
            ' lost rows.
            If DeleteLogs Then Dispatcher.BeginInvoke(DispatcherPriority.Normal, Sub() RefreshJobList())

            ' The records count includes one header line per file. For example, 2 files with 10
            ' data rows report 12.
            g_WPFThemes.DisplayAlert("Export complete. " & vbCrLf & String.Format("{0:n0} files exported, {1:n0} records exported. ", ifile, ircd), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            BusyTaskMessage = ""
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Handles three exclusive modes: the current run, everything, or everything older than a
    ''' cutoff. Each compares against LogFilter with "&lt;=". The delete-all modes use a far-future
    ''' cutoff so that every EventTime qualifies. The job-list rows are removed separately, and only
    ''' when LogFilter reaches Success. A successful mode overwrites MsgToDisplay.
    ''' </summary>
    Private Sub DeleteLogsFromDb(ByRef MsgToDisplay As String, ByVal LogFilter As Integer, ByVal DeleteCurrentJob As Boolean, ByVal DeleteAll As Boolean, ByVal KeepUnscheduled As Boolean, ByVal DeleteOlderThan As DateTime)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.DeleteLogsFromDb", -2)

            ' Deletes only the selected run's rows at or below the chosen severity. The ExecId and
            ' LogFilter are integers put into the statement.
            If DeleteCurrentJob Then
                If cAdoNet.IsJet Then
                    cAdoNet.ExecuteCmd(String.Format("Delete * FROM JobLog WHERE ExecId = {0} And EventSeverity <= {1} ", g_ExecId, LogFilter), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                Else
                    cAdoNet.ExecuteCmd(String.Format("Delete JobLog WHERE ExecId = {0} And EventSeverity <= {1} ", g_ExecId, LogFilter), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
                End If
                MsgToDisplay = SPI_Msg(246)

            ElseIf DeleteAll Then

                If Not KeepUnscheduled Then
                    'Uses eventseverity to delete individual logs
                    DelJobLog(#1/1/2099#, LogFilter)
                    ' The job-list rows are removed only when the chosen level reaches Success, so
                    ' lower levels leave every run listed.
                    If LogFilter >= SPICommon.EventSeverity.Success Then DelJobLogStartLines(#1/1/2099#)
                Else
                    ' The variant chosen when KeepUnscheduled is set.
                    DelJobLogAndUnsched(#1/1/2099#, LogFilter)
                    If LogFilter >= SPICommon.EventSeverity.Success Then DelJobLogStartLines(#1/1/2099#)
                End If

                MsgToDisplay = SPI_Msg(247)

            ElseIf DeleteOlderThan <> #1/1/1900# Then

                If Not KeepUnscheduled Then
                    DelJobLog(DeleteOlderThan, LogFilter)
                    If LogFilter >= SPICommon.EventSeverity.Success Then DelJobLogStartLines(DeleteOlderThan)
                Else
                    DelJobLogAndUnsched(DeleteOlderThan, LogFilter)
                    If LogFilter >= SPICommon.EventSeverity.Success Then DelJobLogStartLines(DeleteOlderThan)
                End If
                ' {0:d} formats the cutoff as a short date in the current culture.
                MsgToDisplay = String.Format("Deleted log records older than {0:d}", DeleteOlderThan)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the job-list rows, EventSeverity 20 and EventCategory 1, that are older than the
    ''' cutoff. It keeps a row when its schedule's Status is 'B' or 'M' and the schedule's ExecId
    ''' equals the row's. Rows with no matching schedule have a null Status and are deleted.
    ''' </summary>
    Private Sub DelJobLogStartLines(ByVal EventTime As Date)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)

            ' Jet needs "DELETE JobLog.*" with a positional "?", while SQL Server uses "DELETE
            ' JobLog FROM" with a named parameter.
            If cAdoNet.IsJet Then
                cAdoNet.ExecuteCmd("DELETE JobLog.* FROM JobLog LEFT JOIN Schedules ON JobLog.ScheduleId = Schedules.ScheduleId " &
                "WHERE JobLog.EventTime < ? AND JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1 AND " &
                "(Schedules.Status Is Null OR NOT (Schedules.Status In('B','M') AND JobLog.ExecId = Schedules.ExecId))",
                CommandType.Text, 600, New Object() {EventTime}, New String() {"@EventTime"}, Nothing, False)
            Else
                cAdoNet.ExecuteCmd("DELETE JobLog FROM JobLog LEFT JOIN Schedules ON JobLog.ScheduleId = Schedules.ScheduleId " &
                "WHERE JobLog.EventTime < @EventTime AND JobLog.EventSeverity = 20 AND JobLog.EventCategory = 1 AND " &
                "(Schedules.Status Is Null OR NOT (Schedules.Status In('B','M') AND JobLog.ExecId = Schedules.ExecId))",
                CommandType.Text, 600, New Object() {EventTime}, New String() {"@EventTime"}, Nothing, False)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes rows older than the cutoff at or below the severity threshold and never touches the
    ''' job-list rows, which DelJobLogStartLines handles. The Jet statement also leaves rows with
    ''' ExecId 0.
    ''' </summary>
    Private Sub DelJobLogAndUnsched(ByVal EventDate As Date, ByVal EventSeverity As Integer)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)

            If cAdoNet.IsJet Then
                cAdoNet.ExecuteCmd("DELETE * FROM JobLog WHERE EventTime < ? AND EventSeverity <= ? AND NOT (EventSeverity = 20 AND EventCategory = 1) " & "AND ExecId <> 0",
                CommandType.Text, 600, New Object() {EventDate, EventSeverity}, New String() {"@EventTime", "@EventSeverity"}, Nothing, False)
            Else
                cAdoNet.ExecuteCmd("DELETE JobLog WHERE EventTime < @EventTime AND EventSeverity <= @EventSeverity AND NOT (EventSeverity = 20 AND EventCategory = 1) ",
                CommandType.Text, 600, New Object() {EventDate, EventSeverity}, New String() {"@EventTime", "@EventSeverity"}, Nothing, False)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub


    ''' <summary>
    ''' Deletes rows older than the cutoff at or below the severity threshold, except the job-list
    ''' rows and rows with ExecId 0 in both statements.
    ''' </summary>
    Private Sub DelJobLog(ByVal EventDate As Date, ByVal EventSeverity As Integer)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)

            If cAdoNet.IsJet Then
                cAdoNet.ExecuteCmd("DELETE * FROM JobLog WHERE EventTime < ? AND EventSeverity <= ? AND NOT (EventSeverity = 20 AND EventCategory = 1) " & "AND ExecId <> 0",
                CommandType.Text, 600, New Object() {EventDate, EventSeverity}, New String() {"@EventTime", "@EventSeverity"}, Nothing, False)
            Else
                cAdoNet.ExecuteCmd("DELETE JobLog WHERE EventTime < @EventTime AND EventSeverity <= @EventSeverity AND NOT (EventSeverity = 20 AND EventCategory = 1) " & "AND ExecId <> 0",
                CommandType.Text, 600, New Object() {EventDate, EventSeverity}, New String() {"@EventTime", "@EventSeverity"}, Nothing, False)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the deletion on the worker thread and then queues the result message on the dispatcher.
    ''' It also starts a job-list refresh if none is running, and that refresh chain ends by
    ''' clearing the busy text. The busy text is cleared here only when an error occurs.
    ''' </summary>
    Private Sub m_DeleteJobLogEvents_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_DeleteJobLogEvents.DoWork

        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.m_DeleteJobLogEvents_DoWork", -2)

            If e.Argument Is Nothing Then Exit Sub

            Dim Pms As DeleteLogParms = DirectCast(e.Argument, DeleteLogParms)

            ' Passing the property ByRef makes Visual Basic copy the changed message back into
            ' Pms.MsgToDisplay after the call.
            Me.DeleteLogsFromDb(Pms.MsgToDisplay, Pms.LogFilter, Pms.DeleteCurrentJob, Pms.DeleteAll, Pms.KeepUnscheduled, Pms.DeleteOlderThan)

            Dispatcher.BeginInvoke(DispatcherPriority.Normal, New OneParmDelegate(AddressOf DisplayAlert), Pms.MsgToDisplay)

            If Not m_RefreshJobList.IsBusy Then m_RefreshJobList.RunWorkerAsync()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            BusyTaskMessage = ""
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Queued by the delete worker so the alert opens on the UI thread with this window as owner.
    ''' </summary>
    Private Sub DisplayAlert(ByVal msg As String)
        g_WPFThemes.DisplayAlert(msg, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
    End Sub

    ''' <summary>
    ''' The event is set in Finally, so a caller waiting in SwitchDatabase is released even when
    ''' RefreshJobList fails.
    ''' </summary>
    Private Sub m_RefreshJobList_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_RefreshJobList.DoWork

        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.m_RefreshJobList_DoWork", -2)

            RefreshJobList()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Nothing, "", "")
            BusyTaskMessage = ""
        Finally
            m_RefreshJobListExited.Set()
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a plain-text summary of one log row and puts it on the clipboard. The summary holds
    ''' local time, a severity line, bytes copied, the description, the agent and path, the schedule
    ''' and relation names, and the source. Schedules and RelationRoots are loaded only when their
    ''' shared tables are empty. A Nothing row does nothing.
    ''' </summary>
    Private Sub CopyDetailsToClipboard(ByVal JobLogRow As JobLogRow)
        Dim Rtn As Integer

        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow." & System.Reflection.MethodInfo.GetCurrentMethod.Name, -2)

            If JobLogRow IsNot Nothing Then
                Dim clipstring As New StringBuilder(4096)
                With JobLogRow
                    ' The "F" format gives the full local date and time.
                    clipstring.AppendFormat("{0:F} ", .EventTime.ToLocalTime)
                    clipstring.Append(ControlChars.CrLf)

                    Select Case CType(.EventSeverity, SPICommon.EventSeverity)
                        Case SPICommon.EventSeverity.FatalFailure
                            clipstring.AppendLine(SPI_Msg(5387))
                        Case SPICommon.EventSeverity.General
                            clipstring.AppendLine(SPI_Msg(5388))
                        Case SPICommon.EventSeverity.Success
                            clipstring.AppendLine(SPI_Msg(5389))
                        Case SPICommon.EventSeverity.Warning
                            clipstring.AppendLine(SPI_Msg(5390))
                        Case SPICommon.EventSeverity.Error
                            clipstring.AppendLine(SPI_Msg(5391))
                        Case SPICommon.EventSeverity.Severity7
                            clipstring.AppendLine(SPI_Msg(5392))
                        Case SPICommon.EventSeverity.Severity9
                            clipstring.AppendLine(SPI_Msg(5393))
                        Case Else
                            clipstring.Append(ControlChars.CrLf)
                    End Select

                    ' Bytes are shown only when some were copied, formatted by
                    ' MELRADEX_ByteCountToString.
                    If .BytesCopied > 0 Then
                        clipstring.AppendFormat(SPI_Msg(6191), cSPI.MELRADEX_ByteCountToString(.BytesCopied))
                        clipstring.Append(ControlChars.CrLf)
                    End If


                    clipstring.Append(SPI_Msg(5394))
                    clipstring.Append(.EventDesc)
                    clipstring.AppendLine(.EventDesc2)

                    ' The path is shown as "[agent]" followed by FileName and FileName2 joined.
                    If Len(.FileName) > 0 Then
                        clipstring.AppendFormat("Path: [{0}]{1}{2}", .AgentName, .FileName, .FileName2)
                        clipstring.Append(ControlChars.CrLf)
                    End If

                    Dim schRow As SchedulesRow

                    If .ScheduleId > 0 Then
                        If cSyncDBAccess.Tables.Schedules.Rows.Count = 0 Then
                            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, False, False, "")
                            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
                        End If

                        schRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(.ScheduleId)
                        If schRow IsNot Nothing Then
                            ' ScheduleType 1 uses a different label text from other schedule
                            ' types.
                            If schRow.ScheduleType = 1 Then
                                clipstring.AppendFormat(SPI_Msg(5395), schRow.ScheduleName)
                            Else
                                clipstring.AppendFormat(SPI_Msg(5396), schRow.ScheduleName)
                            End If
                            clipstring.Append(ControlChars.CrLf)
                        End If
                    End If

                    If .RelationId > 0 Then
                        If cSyncDBAccess.Tables.RelationRoots.Rows.Count = 0 Then
                            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, False, False, "")
                            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)
                        End If

                        Dim RelRow As RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(.RelationId)
                        If RelRow IsNot Nothing Then
                            clipstring.AppendFormat(SPI_Msg(5397), RelRow.RelationName)
                            clipstring.Append(ControlChars.CrLf)
                        End If
                    End If

                    If Len(.EventSource) > 0 Then
                        clipstring.AppendFormat(SPI_Msg(5398), .EventSource)
                        clipstring.Append(ControlChars.CrLf)
                    End If
                End With

                ' The clipboard is cleared before the new text is set. Callers are UI handlers, so
                ' this runs on the dispatcher thread.
                Clipboard.Clear()
                Clipboard.SetText(clipstring.ToString)
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

    ''' <summary>
    ''' Each drop-down switches the help topic while open and restores "61" when closed.
    ''' </summary>
    Private Sub rddbFilterJobs_DropDownClosed(sender As Object, e As RoutedEventArgs) Handles rddbFilterJobs.DropDownClosed
        m_HelpTopicId = "61"
    End Sub

    Private Sub rddbFilterJobs_DropDownOpened(sender As Object, e As RoutedEventArgs) Handles rddbFilterJobs.DropDownOpened
        m_HelpTopicId = "70"
    End Sub

    Private Sub rddbFilterDetails_DropDownClosed(sender As Object, e As RoutedEventArgs) Handles rddbFilterDetails.DropDownClosed
        m_HelpTopicId = "61"
    End Sub

    Private Sub rddbFilterDetails_DropDownOpened(sender As Object, e As RoutedEventArgs) Handles rddbFilterDetails.DropDownOpened
        m_HelpTopicId = "70"
    End Sub

    Private Sub rddDeleteLogs_DropDownClosed(sender As Object, e As RoutedEventArgs) Handles rddDeleteLogs.DropDownClosed
        m_HelpTopicId = "61"
    End Sub

    Private Sub rddDeleteLogs_DropDownOpened(sender As Object, e As RoutedEventArgs) Handles rddDeleteLogs.DropDownOpened
        m_HelpTopicId = "69"

    End Sub

    Private Sub btnCopyDetails_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.btnCopyDetails_Click", -2)

            ' The button sits in a row's details, so its DataContext is that row. Any other
            ' context gives Nothing, which CopyDetailsToClipboard ignores.
            Dim drv = TryCast(CType(sender, RadButton).DataContext, JobLogRow)
            CopyDetailsToClipboard(drv)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

    ''' <summary>The Copy command (Ctrl+C, the grid's context menu) copies the selected row's details.</summary>
    Private Sub menuCopyDetails_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' TryCast yields Nothing when nothing is selected or the item is not a JobLogRow, and
        ' CopyDetailsToClipboard then does nothing.
        CopyDetailsToClipboard(TryCast(rgvLog.SelectedItem, JobLogRow))
    End Sub

#Region "Public access routines for toolbars and screen/form status"

    ''' <summary>
    ''' Remembers the selected run so that ReselectLog can select it again after the job list is
    ''' rebuilt.
    ''' </summary>
    Private Sub RefreshCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim Rtn As Integer
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindowRefreshCommand_Executed.", -2)

            BusyTaskMessage = "Refreshing display..."

            If Me.rcbJobs.SelectedItem IsNot Nothing Then
                m_SelectedExecIdOnRefresh = CInt(CType(Me.rcbJobs.SelectedItem, DataRowView).Item("ExecId"))
            End If

            m_RefreshJobList.RunWorkerAsync()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try

    End Sub

#End Region

#Region "DP properties"

    ''' <summary>
    ''' Raised by the busy-text setters, by JobSelectionChanged for SelectedItemIsSchedule and by
    ''' LoadJobsInSchedule for JobsInSchedule.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

    ''' <summary>
    ''' Closes the backstage and switches to a recent database. The database comes either from a
    ''' "mrulist|" command parameter matched to an item's MRUCommandParm, or from the MRUDbItem
    ''' behind the ribbon button that raised the command.
    ''' </summary>
    Private Sub SwitchDatabase_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim Rtn As Integer
        Dim fromDbItem As MRUDbItem = Nothing
        Try
            Rtn = cSPI.SPI_RoutinePush("MainWindow.SwitchDatabase_Executed", -2)

            ' The backstage is closed first so that the database dialog and busy indicator are not
            ' hidden behind it.
            RibbonBar.IsBackstageOpen = False
            Dim paramString As String = CStr(e.Parameter)

            If paramString.StartsWith("mrulist|") Then
                For Each item As MRUDbItem In Me.DbMRUList
                    If item.MRUCommandParm = paramString Then
                        Dim jetPath As String = ""
                        Dim sqlServer As String = ""
                        Dim sqlFailover As String = ""
                        Dim sqlDb As String = ""

                        If item.IsSQL Then
                            sqlServer = item.SqlServerName
                            sqlDb = item.SqlDbName
                            sqlFailover = item.SqlFailServer
                        Else
                            jetPath = item.JetPath
                        End If
                        SwitchDatabase(jetPath, sqlDb, sqlServer, sqlFailover, item.Register1, item.Register2)
                        ' Refreshes the view after SwitchDatabase has run MRUDatabaseUpdate, so
                        ' the recent list shows the new order.
                        CType(Me.Resources("dbMRUView"), System.Windows.Data.CollectionViewSource).View.Refresh()
                        Exit For
                    End If
                Next
            ElseIf TypeOf e.OriginalSource Is Telerik.Windows.Controls.RadRibbonButton Then
                Dim radButton = CType(e.OriginalSource, Telerik.Windows.Controls.RadRibbonButton)
                If radButton.DataContext IsNot Nothing AndAlso TypeOf radButton.DataContext Is MRUDbItem Then
                    fromDbItem = CType(radButton.DataContext, MRUDbItem)
                    Dim jetPath, sqlDb, sqlServer, sqlFailover As String
                    jetPath = ""
                    sqlDb = ""
                    sqlServer = ""
                    sqlFailover = ""

                    ' An item with MRUOrder 0 passes empty locations, so SwitchDatabase shows the
                    ' location dialog. Its register values are still passed through.
                    If fromDbItem.MRUOrder <> 0 Then
                        If fromDbItem.IsSQL Then
                            sqlServer = fromDbItem.SqlServerName
                            sqlDb = fromDbItem.SqlDbName
                            sqlFailover = fromDbItem.SqlFailServer
                        Else
                            jetPath = fromDbItem.JetPath
                        End If
                    End If

                    SwitchDatabase(jetPath, sqlDb, sqlServer, sqlFailover, fromDbItem.Register1, fromDbItem.Register2)
                End If
            End If


        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            cSyncCommon.DebugNotify("", MsgBoxStyle.OkOnly, False, "", "", Nothing)
        Finally
            cSPI.SPI_RoutinePop(Rtn)
        End Try
    End Sub

End Class
