Imports DorleTra
Imports SPIClientConfigLib
Imports SPICommonSource
Imports SyncCommonLib
Imports SyncDBLib
Imports SPIComConfigLib
Imports PelneVex
Imports PelneVex.SPIEnums
Imports SPIComServiceSetLib
Imports System.Timers
Imports GalbeTec
Imports SPIFileIOShared
Imports SPILicenseLib4
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Collections.ObjectModel

''' <summary>
''' The window is its own DataContext, so XAML bindings read Servers, MonitorJobs and the Trace
''' properties directly. Most working state is held in shared globals such as g_Servers,
''' g_MonitorJobs, ServiceSet and g_UtilityLock rather than in instance fields.
''' </summary>
Public Class SyncEndpointWindow
   Implements IDisposable

   ''' <summary>
   ''' Prefixed to each routine name pushed onto cSPI's routine stack, so trace entries read as
   ''' SyncEndpointWindow followed by the method name.
   ''' </summary>
   Private Const ModuleName As String = "SyncEndpointWindow"

   ''' <summary>
   ''' Assigned in BuildNotifyIcon. WithEvents attaches NotifyIcon_DoubleClick to whichever instance
   ''' is assigned. Its ContextMenuStrip.Enabled doubles as a ready gate: the constructor enables it
   ''' last, handlers disable it while they run, and double-clicks are ignored while it is off.
   ''' </summary>
   Friend WithEvents NotifyIcon As System.Windows.Forms.NotifyIcon

   ''' <summary>
   ''' Set once in the constructor from GetLocalMachineSID.
   ''' </summary>
   Private m_LocalMachineSID As String
   ''' <summary>
   ''' Created and started in the constructor. The Closing handler stops and disposes it once
   ''' StartingShutDown is set. WithEvents wires m_Timer_Elapsed, which fires on a thread-pool
   ''' thread rather than the UI thread.
   ''' </summary>
   Private WithEvents m_Timer As Timers.Timer

   ''' <summary>
   ''' Held only in memory, unlike the other trace flags, so it starts as False on every run.
   ''' SendTraceCommands reads it through TraceTransmissionHeaders to add header detail bits.
   ''' </summary>
   Private _TraceTransmissionHeaders As Boolean

   ''' <summary>
   ''' Nothing means the trace folder has not been touched in this session. Otherwise it holds a
   ''' pending folder that is committed to the config on txtTracePath LostFocus, or in ShutdownApp
   ''' if it still differs from the saved value.
   ''' </summary>
   Private _TracePath As String = Nothing

   ''' <summary>
   ''' Exposes the shared g_Servers collection for binding. An empty collection triggers the forced
   ''' server setup in the constructor and in Loaded.
   ''' </summary>
   Public ReadOnly Property Servers As ObservableCollection(Of SchedulerServiceItem)
      Get
         Return g_Servers
      End Get
   End Property

   ''' <summary>
   ''' Exposes g_MonitorJobs. SendTraceCommands and VerifyJobStatus enumerate this same collection
   ''' under g_UtilityLock.
   ''' </summary>
   Public ReadOnly Property MonitorJobs As ObservableCollection(Of MonitorJob)
      Get
         Return g_MonitorJobs
      End Get
   End Property

   ''' <summary>
   ''' Startup order matters. cSPI must exist before any SPI_RoutinePush call, the globals must be
   ''' set before the code that reads them, and the tray menu stays disabled until every other step
   ''' has run. The busy indicator is cleared in the Finally whichever path is taken.
   ''' </summary>
   Sub New()
      Dim RoutineId As Integer

      ' Naming the UI thread lets its log entries be told apart from the timer thread and the task
      ' threads this window starts.
      System.Threading.Thread.CurrentThread.Name = "Main Thread"

      ' cSPI is the shared logging and utility object that every method below depends on, so it is
      ' created before the Try block that first pushes a routine id.
      cSPI = New SPICommon("SyncEndpoint", DorleTra.MELRADEXCommon.ProductIds.SyncEndpoint, MELRADEX_ProductVersion(), _
                           MELRADEX_AssemblyFileVersion(), True, DorleTra.MELRADEXCommon.MELRADEXProgramIds.SyncEndpoint)
      ' The log file name carries no date and is built from the product trace prefix plus the
      ' program name, so each run writes to the same file name.
      cSPI.cSPILog.StartFileNameWithDate = False
      cSPI.cSPILog.LogFileNamePrefix = cSPI.ProductTracePrefix & "SyncEndpoint"

      ' Call on the main programs entry point to setup any interruptdetection code
      cSPI.cSPILog.LogStart(True, True, 1000)  ' Setup to be able to Stop and Start local logging and trace

      Try

         ' Every method in this window pushes a routine id on entry and pops it in its Finally.
         ' The push and pop must stay paired on all exit paths.
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".New")

         ' Creates the theme helper before any other step uses it. Alerts, debug notifications and
         ' every SetXTheme call go through g_WPFThemes.
         g_WPFThemes = New WPFTheme(cSPI, Application.Current)

         ' Publishes this instance so that other modules and background work can reach it, for
         ' example to dispatch SetAppStatusIcon as CancelMonitorJob and VerifyJobStatus do.
         g_SyncEndpointWindow = Me

         InitializeComponent()

         g_WPFThemes.SetRadTabTheme(tabStatus)

         ' The busy indicator is raised while initialisation runs, and the window is hidden so it
         ' does not flash on screen before the tray icon exists.
         BusyIndicator.BusyContent = SPI_Msg(6289)
         BusyIndicator.IsBusy = True
         Me.Hide()

         m_LocalMachineSID = GetLocalMachineSID()
         Dim appInit As New SyncEndpointAppInitialize()
         ' If application initialisation fails, the window is closed and the application is shut
         ' down before any tray icon or timer is created. The Finally still pops the routine id
         ' and clears the busy indicator.
         If Not appInit.AppInit(NotifyIcon, Me.Dispatcher, Me.Icon) Then
            Me.Close()
            Application.Current.Shutdown()
            Exit Sub
         End If

         ' BuildNotifyIcon leaves the context menu disabled. It is enabled only after the status
         ' icon is set, so no menu click is handled before initialisation finishes.
         BuildNotifyIcon()

         ' The app lives in the tray, so the window never gets a taskbar button even when it is
         ' shown.
         Me.ShowInTaskbar = False
         NotifyIcon.Visible = True

         ' Makes this window its own binding source for the Trace properties and collections that
         ' the XAML uses.
         Me.DataContext = Me

         SetAppStatusIcon()

         NotifyIcon.ContextMenuStrip.Enabled = True

         ' Trace settings saved from an earlier run are reapplied to the local services at
         ' startup. Each Send method connects to its service before it changes the trace state.
         If AppInitUtil.LocalServiceConfig.TraceStatus Then
            SendStatusServiceTraceCommand(True)
         End If

         If AppInitUtil.LocalServiceConfig.TraceJournal Then
            SendJrnlServiceTraceCommand(True)
         End If

         If AppInitUtil.LocalServiceConfig.TraceIO Then
            SendIOServiceTraceCommand(True)
         End If

         ' The interval is in milliseconds: 300000 ms is 5 minutes. With AutoReset on, the timer
         ' repeats until the Closing handler stops it. Each tick only queues VerifyJobStatus.
         m_Timer = New Timers.Timer
         m_Timer.Interval = 300000 'Job Monitor timer checks every 5 minutes
         m_Timer.AutoReset = True
         m_Timer.Start()

         'If we have no Schedule Server Servers setup yet force setup
         If Servers.Count <= 0 Then
            ' When the endpoint is disabled, an empty server list is tolerated and the window
            ' stays hidden.
            If g_SyncEndpointEnabled Then  'We're not going to force specifying a scheduler if we don't run on this server
               tabServers.IsSelected = True
               Me.Visibility = Visibility.Visible
               WindowState = WindowState.Normal
               Show()
            End If
         End If

      Catch ex As Exception
         ' Startup errors are reported, and the constructor still completes, so the window object
         ' exists even after a partial failure.
         SPI_AssertNotify(ex)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
         BusyIndicator.IsBusy = False
      End Try
   End Sub

   'Called from the SyncEndpointWindow Box once it has been opened!!!
   Friend Sub PromptForJobDetailsServerConfig()
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".PromptForJobDetailsServerConfig")

         g_WPFThemes.DisplayAlert(SPI_Msg(6290) & SPI_Msg(6291), Me, Nothing, WindowStartupLocation.CenterOwner, SPI_Msg(6292), 400)
         tabServers.IsSelected = True
         btnConnections_Click(Nothing, Nothing)
      Catch ex As Exception
         SPI_AssertNotify(ex)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Builds the tray icon with the disconnected image, because no connection exists yet. It adds
   ''' four menu items in the order Jobs, servers, options and shutdown. SetAppStatusIcon replaces
   ''' the image later.
   ''' </summary>
   Private Sub BuildNotifyIcon()
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".BuildNotifyIcon")

         NotifyIcon = New System.Windows.Forms.NotifyIcon()

         ' The resource set name is the executing assembly's name plus ".SyncEndpointResources".
         ' LoadIconFromResources uses the same lookup, so every icon name that SetAppStatusIcon
         ' picks must exist in that resource set.
         Dim rm As New System.Resources.ResourceManager(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".SyncEndpointResources", System.Reflection.Assembly.GetExecutingAssembly)
         NotifyIcon.Icon = CType(rm.GetObject("SyncEndpointDisconnectedIcon"), Drawing.Icon)

         ' Menu start
         Dim nextmnu As System.Windows.Forms.ToolStripMenuItem
         Dim cmnustrp As New System.Windows.Forms.ContextMenuStrip

         ' Only this item has a fixed caption; the other captions come from SPI_Msg.
         nextmnu = New System.Windows.Forms.ToolStripMenuItem("Jobs")
         nextmnu.ToolTipText = SPI_Msg(6202)
         AddHandler nextmnu.Click, AddressOf MenuDisplayJobs_Click
         cmnustrp.Items.Add(nextmnu)

         nextmnu = New System.Windows.Forms.ToolStripMenuItem(SPI_Msg(5364))
         nextmnu.ToolTipText = SPI_Msg(5365)
         AddHandler nextmnu.Click, AddressOf MenuDisplayServers_Click
         cmnustrp.Items.Add(nextmnu)

         nextmnu = New System.Windows.Forms.ToolStripMenuItem(SPI_Msg(2940))
         nextmnu.ToolTipText = SPI_Msg(5368)
         AddHandler nextmnu.Click, AddressOf MenuDisplayOptions_Click
         cmnustrp.Items.Add(nextmnu)

         nextmnu = New System.Windows.Forms.ToolStripMenuItem(SPI_Msg(5369))
         nextmnu.ToolTipText = SPI_Msg(6203)
         AddHandler nextmnu.Click, AddressOf MenuShutdown_Click
         cmnustrp.Items.Add(nextmnu)

         NotifyIcon.ContextMenuStrip = cmnustrp
         ' Stays disabled until the constructor has finished its setup and enables the menu.
         NotifyIcon.ContextMenuStrip.Enabled = False

         NotifyIcon.Visible = True
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' The menu is disabled while this handler runs and is re-enabled in the Finally. The job check
   ''' is queued with BeginInvoke so the window is shown first and VerifyJobStatus runs after the
   ''' click returns. The check is skipped while a scheduler connect is under way or after shutdown.
   ''' </summary>
   Private Sub MenuDisplayJobs_Click(ByVal sender As Object, ByVal e As EventArgs)
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".MenuDisplayJobs_Click")

         NotifyIcon.ContextMenuStrip.Enabled = False

         tabJobs.IsSelected = True
         Me.Visibility = Visibility.Visible
         WindowState = WindowState.Normal

         Activate()

         If Not g_ConnectingToScheduler AndAlso Not ShutDown Then
            Me.Dispatcher.BeginInvoke(Sub() VerifyJobStatus())
         End If
      Catch ex As Exception
         SPI_AssertNotify(ex)
      Finally
         NotifyIcon.ContextMenuStrip.Enabled = True
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Works like MenuDisplayJobs_Click but opens the Servers tab. Errors go to DebugNotify rather
   ''' than SPI_AssertNotify.
   ''' </summary>
   Private Sub MenuDisplayServers_Click(ByVal sender As Object, ByVal e As EventArgs)
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".MenuDisplayServers_Click")
         NotifyIcon.ContextMenuStrip.Enabled = False

         tabServers.IsSelected = True
         Me.Visibility = Visibility.Visible
         WindowState = WindowState.Normal

         Activate()

         If Not g_ConnectingToScheduler AndAlso Not ShutDown Then
            Me.Dispatcher.BeginInvoke(Sub() VerifyJobStatus())
         End If

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         NotifyIcon.ContextMenuStrip.Enabled = True
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Handles both the tray shutdown item and the window's cmdShutdown button. ShutdownApp(False)
   ''' closes the window itself. The Finally restores the cursor and IsEnabled that ShutdownApp
   ''' changed, in case closing did not complete.
   ''' </summary>
   Private Sub MenuShutdown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdShutdown.Click
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".MenuShutdown_Click")

         ShutdownApp(False)
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         Me.Cursor = Cursors.Arrow
         Me.IsEnabled = True
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   'Shutdown the app the best we can
   Friend Sub ShutdownApp(ByVal IsClosing As Boolean)
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ShutdownApp")

         Me.Cursor = Cursors.Wait
         Me.IsEnabled = False
         NotifyIcon.ContextMenuStrip.Enabled = False

         StartingShutDown = True

         ' Commits a trace folder that was typed but never committed by LostFocus. The folder is
         ' written to the config, used as the live log folder and saved to the XML store.
         If _TracePath IsNot Nothing AndAlso _TracePath <> AppInitUtil.LocalServiceConfig.TracePath Then
            AppInitUtil.LocalServiceConfig.TracePath = _TracePath
            cSPI.cSPILog.LogFolder = _TracePath
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()
         End If

         ' Cancels every monitored job. Because StartingShutDown is already True, successful
         ' cancels show no alert, and only failures are reported.
         CancelActiveMonitorJobs()

         ' Raised only after the jobs are cancelled. The menu handlers check it before queuing
         ' VerifyJobStatus.
         ShutDown = True

         ' Blocks the UI thread for at most three minutes while a pending scheduler connect task
         ' finishes. If the task is still running after that, shutdown goes on regardless.
         If g_SchedConnectTask IsNot Nothing Then g_SchedConnectTask.Wait(TimeSpan.FromMinutes(3))

         ' Close triggers the Closing handler with StartingShutDown already True, so that handler
         ' disposes resources instead of hiding the window.
         If Not IsClosing Then Me.Close()
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Works like the other menu handlers but opens the Options tab. Unlike them, it does not reset
   ''' WindowState to Normal.
   ''' </summary>
   Private Sub MenuDisplayOptions_Click(ByVal sender As Object, ByVal e As EventArgs)
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".MenuDisplayOptions_Click")
         NotifyIcon.ContextMenuStrip.Enabled = False

         tabOptions.IsSelected = True
         Me.Visibility = Visibility.Visible

         Activate()

         If Not g_ConnectingToScheduler AndAlso Not ShutDown Then
            Me.Dispatcher.BeginInvoke(Sub() VerifyJobStatus())
         End If

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         NotifyIcon.ContextMenuStrip.Enabled = True
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

#Region "Server"
   ''' <summary>
   ''' Both help buttons open the same fixed general help page through the shell, which hands the
   ''' URL to the default browser.
   ''' </summary>
   Private Sub cmdHelpComm_Click(sender As Object, e As RoutedEventArgs) Handles cmdHelpComm.Click, cmdHelpOptions.Click
      Dim helplink As String

      helplink = "http://www.bravador.example/suresync/HelpFile_v7/#endpoint/about_suresync_endpoint.htm%3FTocPath%3DEndpoint|_____4"
      System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(helplink))
   End Sub

   ''' <summary>
   ''' SuppressConnectEventHandler is raised only while ConfigureConnections runs. The client config
   ''' receives this window's current icon before it opens its screens. Afterwards, connection
   ''' attempts run on a LongRunning task so that blocking service connects do not freeze the UI.
   ''' </summary>
   Private Sub btnConnections_Click(sender As Object, e As RoutedEventArgs) Handles btnConnections.Click
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".btnConnections_Click")

         SuppressConnectEventHandler = True

         'Make sure screen picks the current Icon
         g_ClientConfig.ClientAppIcon = Me.Icon

         g_ClientConfig.ConfigureConnections()
         SuppressConnectEventHandler = False

         'Try connecting to our servers & Schedulers
         Task.Factory.StartNew(Sub() ConnectToAgents(), TaskCreationOptions.LongRunning)
      Catch ex As Exception
         SPI_AssertNotify(ex)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub
   ''' <summary>
   ''' Runs on a background task started by btnConnections_Click. It walks ServiceSet from the last
   ''' index to the first. Disconnected items get a plain service connect, and connected items that
   ''' host a scheduler are passed to ProcessServiceSet with True. Errors are attached to the log
   ''' rather than shown, because this code runs off the UI thread.
   ''' </summary>
   Private Sub ConnectToAgents()
      Dim RoutineId As Integer

      Dim i As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ConnectToAgents")

         ' Try connecting to any Agents that are not connected 
         For i = ServiceSet.Count - 1 To 0 Step -1
            With ServiceSet.Values(i)
               If Not .StatusConnected Then
                  .StatusConnectToService(Nothing)
               Else
                  'If its already connected then at least try connecting to the Scheduler service if installed 
                  If .HasScheduler Then
                     ProcessServiceSet(ServiceSet.Values(i), True)
                  End If
               End If
            End With
         Next
      Catch ex As Exception
         SPI_AssertErrAttach(ex)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub
#End Region

   ''' <summary>
   ''' Closing has two modes. When Windows reports that it is shutting down, ShutdownApp(True) runs
   ''' first, so StartingShutDown becomes True and the close is allowed to proceed. Otherwise,
   ''' unless shutdown has already started, the close is cancelled and the window is hidden, so the
   ''' close button only sends the app back to the tray.
   ''' </summary>
   Private Sub SyncEndpointWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SyncEndpointWindow_Closing")

         ' Check if we are starting a windows shutdown, before allowing the form to close
         If WinAPIs.GetSystemMetrics(WinAPIs.SystemMetricsRequest.SM_SHUTTINGDOWN) <> 0 Then
            ShutdownApp(True)
         End If


         If StartingShutDown Then
            ' The timer is disposed first so no further VerifyJobStatus can be queued against the
            ' database access objects that are disposed below. Each shared object is set to
            ' Nothing after disposal so that later code can detect it through the IsNot Nothing
            ' checks.
            If m_Timer IsNot Nothing Then
               ' Stop the Timer from Running another Job
               m_Timer.Stop()
               m_Timer.Dispose()
               m_Timer = Nothing
            End If

            If NotifyIcon IsNot Nothing Then
               ' Hiding the icon before disposing it removes it from the notification area at
               ' once.
               NotifyIcon.Visible = False
               NotifyIcon.Dispose()
            End If

            If cSyncCommon IsNot Nothing Then
               cSyncCommon.Dispose()
               cSyncCommon = Nothing
            End If

            If cSyncDBAccess IsNot Nothing Then
               cSyncDBAccess.Dispose()
               cSyncDBAccess = Nothing
            End If

            If ServiceSet IsNot Nothing Then
               ServiceSet.Dispose()
               ServiceSet = Nothing
            End If

            If g_ClientConfig IsNot Nothing Then
               g_ClientConfig.Dispose()
               g_ClientConfig = Nothing
            End If

         Else
            e.Cancel = True     ' If we do not want to exit, just hide the window
            Me.Hide()
         End If


      Catch ex As Exception
         SPI_AssertNotify(ex)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub


   ''' <summary>
   ''' Applies the theme once the visual tree exists. The Jobs, Servers and Options tab headers copy
   ''' tabStatus's themed foreground so that they match it.
   ''' </summary>
   Private Sub SyncEndpointWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SyncEndpointWindow_Loaded")

         g_WPFThemes.SetWindowToTheme(Me)
         tabJobs.Foreground = tabStatus.Foreground
         tabServers.Foreground = tabStatus.Foreground
         tabOptions.Foreground = tabStatus.Foreground

         g_WPFThemes.SetRadGridviewTheme(MonitorGridView)
         g_WPFThemes.SetRadGridviewTheme(ServerGridView)
         g_WPFThemes.SetPanelToTheme(panelOptions)

         lblCopyright.Text = String.Format("SureSync Endpoint Version {0}" & vbNewLine & "Copyright © 2013-{1} by BravaDor, Inc.", SPI_ProductVersion, Today.Year)


         'If we have no Schedule Server Servers setup yet force setup
         If Servers.Count <= 0 Then
            If g_SyncEndpointEnabled Then  'We're not going to force specifying a scheduler if we don't run on this server
               ' The forced server prompt is queued with InvokeAsync, so it runs after Loaded
               ' returns and the window has rendered, and the alert can centre on its owner.
               Me.Dispatcher.InvokeAsync(Sub() PromptForJobDetailsServerConfig())
            End If
         End If

      Catch ex As Exception
         SPI_AssertNotify(ex)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Controls this application's own log. Start or stop runs only when the value changes, and the
   ''' choice is then saved as TraceTrayApp. Setting the value it already has does nothing and
   ''' writes nothing.
   ''' </summary>
   Public Property TraceSyncEndpoint As Boolean
      Get
         Return AppInitUtil.LocalServiceConfig.TraceTrayApp
      End Get
      Set(ByVal value As Boolean)
         If value <> AppInitUtil.LocalServiceConfig.TraceTrayApp Then
            If value Then
               cSPI.cSPILog.LogStart(True, True, 0)
            Else
               cSPI.cSPILog.LogStop()
            End If

            AppInitUtil.LocalServiceConfig.TraceTrayApp = value
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()
         End If
      End Set
   End Property

   ''' <summary>
   ''' The Nothing checks cover double-clicks that arrive before BuildNotifyIcon has run or after
   ''' disposal. The Enabled check ignores double-clicks during startup, while a menu handler runs,
   ''' and after ShutdownApp has disabled the menu.
   ''' </summary>
   Private Sub NotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon.DoubleClick
      Dim RoutineId As Integer

      If NotifyIcon Is Nothing Then Exit Sub
      If NotifyIcon.ContextMenuStrip Is Nothing Then Exit Sub

      If NotifyIcon.ContextMenuStrip.Enabled Then
         Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".NotifyIcon_DoubleClick")
            tabJobs.IsSelected = True
            Me.Visibility = Visibility.Visible

            Activate()
         Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
         Finally
            cSPI.SPI_RoutinePop(RoutineId)
         End Try
      End If
   End Sub

#Region "Monitor Jobs"
   ''' <summary>
   ''' One grid button both stops and starts a job, depending on IsRunning. When the endpoint is
   ''' disabled, an alert is shown and the handler exits; the Finally still restores the cursor and
   ''' IsEnabled. If no job can be resolved from the clicked row, nothing happens.
   ''' </summary>
   Private Sub StopStartJob_Click(sender As Object, e As RoutedEventArgs)

      Dim RoutineId As Integer
      Dim JobPackage As MonitorJob = Nothing

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".StopStartJob_Click")

         Me.Cursor = Cursors.Wait
         Me.IsEnabled = False

         If Not g_SyncEndpointEnabled Then
            g_WPFThemes.DisplayAlert(SPI_Msg(6293) & SPI_Msg(6294), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If

         JobPackage = GetMonitorJobObjFromGridRow(e.OriginalSource)
         If JobPackage IsNot Nothing Then
            ' If the job is running then stop it, otherwise start it
            If JobPackage.IsRunning Then
               ' CancelMonitorJob marks the job StoppedByClient, which keeps VerifyJobStatus from
               ' restarting it.
               CancelMonitorJob(JobPackage)
            Else    'Start MonitorJob
               ' This start runs on the UI thread, whereas VerifyJobStatus starts jobs on
               ' LongRunning tasks.
               SyncEndpointGlobals.StartMonitorJob(JobPackage)
            End If
         End If
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         Me.Cursor = Cursors.Arrow
         Me.IsEnabled = True

         cSPI.SPI_RoutinePop(RoutineId)
      End Try

   End Sub

   ''' <summary>
   ''' Detailed status is only offered for Running jobs. The SyncStatusD.exe path from AppPath is
   ''' wrapped in double quotes (Chr(34)) so that spaces in the path survive. Shell is called with
   ''' Wait False, and the call runs on a task so that the process launch does not hold the UI
   ''' thread.
   ''' </summary>
   Private Sub DetailedStatus_Click(sender As Object, e As RoutedEventArgs)
      Dim RoutineId As Integer
      Dim JobPackage As MonitorJob = Nothing

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".DetailedStatus_Click")

         Me.Cursor = Cursors.Wait
         Me.IsEnabled = False

         JobPackage = GetMonitorJobObjFromGridRow(e.OriginalSource)
         If JobPackage IsNot Nothing Then
            If JobPackage.Status = JobObjectStatus.Running Then
               Dim cmd As String = AppPath & "SyncStatusD.exe"
               Dim startargs As String = JobPackage.SyncStatusDShellCommand

               Task.Factory.StartNew(Sub() Interaction.Shell(Chr(34) + cmd + Chr(34) + " " + startargs, AppWinStyle.NormalFocus, False, -1))
            End If
         End If
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         If JobPackage IsNot Nothing Then JobPackage = Nothing
         Me.Cursor = Cursors.Arrow
         Me.IsEnabled = True

         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' The job log is opened by passing "/X" plus the job's ExecID and a trailing space to
   ''' cSyncCommon.ShowJobLog. For example, ExecID 42 gives "/X42 ".
   ''' </summary>
   Private Sub JobLog_Click(sender As Object, e As RoutedEventArgs)
      Dim RoutineId As Integer
      Dim JobPackage As MonitorJob = Nothing

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".JobLog_Click")

         Me.Cursor = Cursors.Wait
         Me.IsEnabled = False

         JobPackage = GetMonitorJobObjFromGridRow(e.OriginalSource)
         Dim q As String = String.Format("/X{0} ", JobPackage.ExecID.ToString)
         cSyncCommon.ShowJobLog(q)
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         If JobPackage IsNot Nothing Then JobPackage = Nothing
         Me.Cursor = Cursors.Arrow
         Me.IsEnabled = True

         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Walks from the clicked button's Parent up to the enclosing GridViewRow and casts the row's
   ''' bound item to MonitorJob. It returns Nothing for any other source type, when no row is found,
   ''' when the item is not a MonitorJob, or when an exception occurs, because the Return comes
   ''' after the Try block.
   ''' </summary>
   Private Function GetMonitorJobObjFromGridRow(OriginalSource As Object) As MonitorJob
      Dim RoutineId As Integer
      Dim JobPackage As MonitorJob = Nothing

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".GetMonitorJobObjFromGridRow")

         ' The RadButton and RadToggleButton branches do the same lookup. Other button types in a
         ' row yield Nothing.
         If TypeOf OriginalSource Is RadButton Then
            Dim row = (CType(OriginalSource, FrameworkElement)).Parent.ParentOfType(Of Telerik.Windows.Controls.GridView.GridViewRow)()
            If row IsNot Nothing Then
               JobPackage = TryCast(CType(row, RadRowItem).Item, MonitorJob)
            End If
         ElseIf TypeOf OriginalSource Is RadToggleButton Then
            Dim row = (CType(OriginalSource, FrameworkElement)).Parent.ParentOfType(Of Telerik.Windows.Controls.GridView.GridViewRow)()
            If row IsNot Nothing Then
               JobPackage = TryCast(CType(row, RadRowItem).Item, MonitorJob)
            End If
         End If

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
      Return JobPackage
   End Function

   ''' <summary>
   ''' Used both when disabling the endpoint and at shutdown. CreateMonitorJobs runs first so that
   ''' the list reflects current configuration. Every job in the list is then cancelled, whether or
   ''' not it is running.
   ''' </summary>
   Private Sub CancelActiveMonitorJobs()
      Dim RoutineId As Integer
      Dim JobPackage As MonitorJob

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".CancelActiveMonitorJobs")

         'Create any monitorjobs and start them
         CreateMonitorJobs()

         ' A ToList snapshot is enumerated, so changes made to g_MonitorJobs during a cancel do
         ' not invalidate the loop.
         For Each JobPackage In MonitorJobs.ToList
            CancelMonitorJob(JobPackage)
         Next
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Cancel returns Nothing on success or an SPIExceptionData on failure. On failure, the job is
   ''' set to CancelledByClient, an icon refresh is queued and the error is shown. On success, an
   ''' alert is shown except during shutdown.
   ''' </summary>
   Private Sub CancelMonitorJob(ByVal JobPackage As MonitorJob)
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".CancelMonitorJob")

         ' Stop the currently running Job. 
         Dim cex As SPIExceptionData

         ' StoppedByClient is written under g_UtilityLock because VerifyJobStatus reads it under
         ' the same lock when it decides which jobs to restart.
         SyncLock g_UtilityLock
            JobPackage.StoppedByClient = True
         End SyncLock

         cex = JobPackage.Cancel()
         If cex IsNot Nothing Then
            'Need to reset the schedule for retry
            JobPackage.Status = JobObjectStatus.CancelledByClient
            Dim SPIException = cex.CreateSPIException(cSPI)

            ' Queued rather than called directly, so the icon is recomputed after the job's status
            ' change has taken effect and this method has returned.
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub() g_SyncEndpointWindow.SetAppStatusIcon)

            g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6295), JobPackage.JobName) & ControlChars.NewLine & SPIException.MELRADEX_ExceptionMessage(SPIException), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
         Else
            If Not StartingShutDown Then
               g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6296), JobPackage.JobName), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            End If
         End If
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Toggles g_SyncEndpointEnabled. Disabling clears the flag first, cancels all jobs, and queues
   ''' a connection drop for each connected service. Enabling clears the job list, loads servers if
   ''' none are present, and connects to every service that hosts a scheduler. The first connect
   ''' failure shows an alert, reverts the flag to disabled, refreshes the icon and exits.
   ''' </summary>
   Private Sub EnableDisable_Click(sender As Object, e As RoutedEventArgs) Handles cmdEnableDisable.Click
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".EnableDisable_Click")

         Me.Cursor = Cursors.Wait
         Me.IsEnabled = False

         If g_SyncEndpointEnabled Then
            g_SyncEndpointEnabled = False
            CancelActiveMonitorJobs()

            For Each serv As SPIComServiceSetLib.ComServiceItem In ServiceSet.Values
               If serv.StatusConnected Then
                  ' The current log task id is captured before the lambda so that the queued
                  ' DropConnections call logs under the task that requested it.
                  Dim LogTaskId As String = cSPI.LogTaskId
                  Me.Dispatcher.BeginInvoke(Sub()
                                               serv.DropConnections(False, False, False, LogTaskId)

                                               ' Scheduler items are matched to the dropped service
                                               ' by DisplayName, and each match is told that its
                                               ' connection status changed so that the Servers grid
                                               ' updates.
                                               For Each sched As SchedulerServiceItem In g_Servers
                                                  If (sched.DisplayName = serv.DisplayName) Then
                                                     sched.ConnectionStatusChanged()
                                                  End If
                                               Next

                                            End Sub
                                           )

               End If
            Next

            cmdEnableDisable.Content = SPI_Msg(6297)
         Else
            g_SyncEndpointEnabled = True

            ' The monitored job list starts empty after re-enabling. Nothing in this handler
            ' repopulates it.
            g_MonitorJobs.Clear()

            If ServiceSet.Values.Count = 0 Then
               LoadServersList()
            End If

            For Each serv As SPIComServiceSetLib.ComServiceItem In ServiceSet.Values
               If serv.HasScheduler Then
                  Dim SPIException As SPIException = Nothing

                  If Not serv.StatusConnectToService(SPIException) Then
                     g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(6298), serv.DisplayName) & ControlChars.NewLine & _
                                              SPIException.MELRADEX_ExceptionMessage(SPIException), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                     g_SyncEndpointEnabled = False
                     SetAppStatusIcon()
                     Exit Sub
                  End If
               End If
            Next

            cmdEnableDisable.Content = SPI_Msg(6299)
         End If

         SetAppStatusIcon()

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         Me.Cursor = Cursors.Arrow
         Me.IsEnabled = True

         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Picks the icon in this order: disabled, local service not connected, no scheduler service in
   ''' the Opened state (all three show a disconnected-style icon), and otherwise the normal icon
   ''' unless something downgrades it to the stopped icon. Only the first Opened scheduler service
   ''' is evaluated. Example: jobs A (running), B (enabled but not running) and C (disabled) give
   ''' the stopped icon with B's tooltip, then C's tooltip, after which the loop exits at C.
   ''' </summary>
   Friend Sub SetAppStatusIcon()
      Dim RoutineId As Integer
      Dim IconFileName As String
      Dim ToolTip As String

      ' Once shutdown has started, the icon is left as it is, because the Closing handler is about
      ' to dispose it.
      If StartingShutDown Then Exit Sub

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SetAppStatusIcon")

         ToolTip = ""

         If Not g_SyncEndpointEnabled Then
            IconFileName = "SyncEndpointDisabledIcon"
            ToolTip = SPI_Msg(6300)
            cmdEnableDisable.Content = SPI_Msg(6297)
         ElseIf Not ServiceSet.LocalServiceItem.StatusConnected Then
            IconFileName = "SyncEndpointDisconnectedIcon"
            ToolTip = SPI_Msg(6301)
         Else
            ' If the loop below finds no scheduler-hosting service whose client state is Opened,
            ' these disconnected values remain.
            IconFileName = "SyncEndpointDisconnectedIcon"
            ToolTip = SPI_Msg(6302)

            For Each servicerow As SPIComServiceSetLib.ComServiceItem In ServiceSet.Values
               If servicerow.HasScheduler AndAlso servicerow.StatusClientState = CommunicationState.Opened Then
                  IconFileName = "SyncEndpointIcon"
                  ToolTip = SPI_Msg(6303)

                  ' No monitored jobs at all still counts as stopped, even though a scheduler is
                  ' reachable.
                  If MonitorJobs.Count = 0 Then
                     IconFileName = "SyncEndpointStoppedIcon"
                     ToolTip = SPI_Msg(6433)
                  End If

                  For Each servrow As SchedulerServiceItem In g_Servers
                     'If we have any errors on the server copy then change our status
                     If servrow.JobStartsArePending Then
                        IconFileName = "SyncEndpointStoppedIcon"
                        ToolTip = SPI_Msg(6434)
                     End If
                  Next

                  ' Pending job starts on any server take precedence, and the per-job checks are
                  ' skipped.
                  If IconFileName = "SyncEndpointStoppedIcon" Then Exit For

                  For Each Job As MonitorJob In MonitorJobs
                     ' A disabled job ends the scan at once. A job that is enabled but not running
                     ' sets the stopped icon while the scan continues, so a later disabled job's
                     ' tooltip replaces it.
                     If Not Job.IsEnabled Then
                        IconFileName = "SyncEndpointStoppedIcon"
                        ToolTip = SPI_Msg(6305)
                        Exit For
                     End If

                     If Not Job.IsRunning Then
                        IconFileName = "SyncEndpointStoppedIcon"
                        ToolTip = SPI_Msg(6435)
                     End If
                  Next

                  Exit For
               End If
            Next
         End If

         If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("IconFileName={0}, ToolTipText={1}", IconFileName, ToolTip))

         ' The tray icon and the window icon are both switched to the chosen image.
         LoadIconFromResources(IconFileName, ToolTip)

         'See if we have any Forms opened that need updating icons
         If g_ClientConfig IsNot Nothing Then g_ClientConfig.SetFormsIcons(Icon)

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' The same IconFileName drives two lookups. The tray icon comes from the embedded resource set,
   ''' and the window icon comes from the pack URI Resources/&lt;name&gt;.ico. Both must exist under
   ''' that name, and a failure in either goes to DebugNotify.
   ''' </summary>
   Private Sub LoadIconFromResources(ByVal IconFileName As String, ByVal ToolTip As String)

      Dim RoutineId As Integer

      If NotifyIcon Is Nothing Then Exit Sub

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".LoadIconFromResources")

         ' Load the new icon
         Dim rm As New System.Resources.ResourceManager(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".SyncEndpointResources", System.Reflection.Assembly.GetExecutingAssembly)
         NotifyIcon.Icon = CType(rm.GetObject(IconFileName), Drawing.Icon)
         NotifyIcon.Text = ToolTip
         NotifyIcon.Visible = True

         ' So we have the same icon in this window
         ' Other Windows need to set their own icons in their own load routine
         Dim uri As New System.Uri("pack://application:,,,/Resources/" & IconFileName & ".ico", UriKind.RelativeOrAbsolute)
         Icon = System.Windows.Media.Imaging.BitmapFrame.Create(uri)

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub
#End Region

   ''' <summary>
   ''' Sends one trace command to each running job. Each pass takes g_UtilityLock only long enough
   ''' to pick the next unvisited running job, then sends outside the lock. JobsChecked marks every
   ''' job it looks at, so the loop ends after at most one more pass than there are jobs. Send
   ''' errors are shown per job and the loop continues.
   ''' </summary>
   Private Sub SendTraceCommands(ByVal RequestType As RequestTrace.RequestTypes, ByVal LogDetailLevel As SPIEnums.LogDetailLevels)
      Dim RoutineId As Integer
      Dim JobsChecked As List(Of MonitorJob)
      Dim RunningJob As MonitorJob
      Dim CmdRequest As CommandRequest

      With ServiceSet.LocalServiceItem
         Try
            RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SendTraceCommands")

            JobsChecked = New List(Of MonitorJob)

            Do
               RunningJob = Nothing

               'Find the next running job we have not sent the trace command to yet
               SyncLock g_UtilityLock
                  For Each Job As MonitorJob In g_MonitorJobs
                     If Not JobsChecked.Contains(Job) Then
                        JobsChecked.Add(Job)

                        If Job.IsRunning Then
                           RunningJob = Job
                           Exit For
                        End If
                     End If
                  Next
               End SyncLock

               ' No unvisited running job remains, so every running job has been sent a command.
               If RunningJob Is Nothing Then Exit Do

               CmdRequest = New CommandRequest
               ' Each command and its inner trace request get fresh GUIDs, so repeated toggles are
               ' separate requests.
               CmdRequest.RequestId = Guid.NewGuid
               CmdRequest.CommandText = ""
               CmdRequest.CommandType = CommandRequest.CommandTypes.TraceCommand
               CmdRequest.DBGuid = g_LocalDBGuid
               CmdRequest.JobId = RunningJob.JobID
               CmdRequest.PermissionsGranted = SPIEnums.PermissionGrantedFlags.None
               CmdRequest.RelationId = 0
               CmdRequest.RequestorGroups = ""
               CmdRequest.RequestTrace = New RequestTrace

               With CmdRequest.RequestTrace
                  .RequestId = Guid.NewGuid
                  ' The display id is the ExecID padded to five digits. For example, ExecID 7
                  ' gives "00007".
                  .JobDisplayId = RunningJob.ExecID.ToString("00000")
                  .JobId = RunningJob.JobID
                  ' Job traces are written to this client's current log folder.
                  .TraceFolder = cSPI.cSPILog.LogFolder
                  .LogDetailLevel = LogDetailLevel

                  ' Stop is passed through unchanged. A start becomes StartWrap when
                  ' TraceClientWrap is set, and Start otherwise.
                  If RequestType = RequestTrace.RequestTypes.Stop Then
                     .RequestType = RequestType
                  ElseIf TraceClientWrap Then
                     .RequestType = RequestTrace.RequestTypes.StartWrap
                  Else
                     .RequestType = RequestTrace.RequestTypes.Start
                  End If

                  If TraceTransmissionHeaders Then
                     ' Header detail bits are ORed onto the requested level. They are added only
                     ' while TraceTransmissionHeaders is True, which holds for its own start
                     ' request but not for its stop request.
                     .LogDetailLevel = .LogDetailLevel Or SPIEnums.LogDetailLevels.SendHeadersDetail Or SPIEnums.LogDetailLevels.ReceiveHeadersDetail
                  End If
               End With

               ' The command goes through the local service item. Errors come back in
               ' CmdRequest.ExData rather than as an exception.
               ServiceSet.LocalServiceItem.StatusSendCommand(CmdRequest)

               If CmdRequest.ExData IsNot Nothing Then
                  With CmdRequest.ExData
                     g_WPFThemes.DisplayAlert(SPI_Msg(5545) & ControlChars.NewLine & .Message, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                  End With
               End If
            Loop
         Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)
         Finally
            cSPI.SPI_RoutinePop(RoutineId)
         End Try
      End With
   End Sub

   ''' <summary>
   ''' Sets the local status service's trace state. ForceSendingTraceCommand stays True across the
   ''' connect and the assignment, and the Finally resets it on every path, including the early exit
   ''' after a failed connect. On that exit the trace state is left unchanged.
   ''' </summary>
   Private Sub SendStatusServiceTraceCommand(ByVal StartTrace As Boolean)
      Dim RoutineId As Integer
      Dim SPIException As SPIException = Nothing

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SendStatusServiceTraceCommand")

         ' Link to newly created Service configurations
         ServiceSet.LocalServiceItem.ComputerConfig = ServiceSet.clsSPIComConfig.ReloadComputerConfig(ServiceSet.LocalServiceItem.ComServerName)

         ' Set before connecting, so the connect itself also sends the trace command.
         ServiceSet.LocalServiceItem.ForceSendingTraceCommand = True   'force the sending of a trace command

         If Not ServiceSet.LocalServiceItem.StatusConnectToService(SPIException, False) Then
            g_WPFThemes.DisplayAlert(SPI_Msg(6287), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If

         ' Start becomes StartWrap when TraceServiceWrap is set. The stop request ignores the wrap
         ' setting.
         If StartTrace Then
            If TraceServiceWrap Then
               ServiceSet.LocalServiceItem.StatusTracingService = SPIFileIOShared.RequestTrace.RequestTypes.StartWrap
            Else
               ServiceSet.LocalServiceItem.StatusTracingService = SPIFileIOShared.RequestTrace.RequestTypes.Start
            End If

         Else
            ServiceSet.LocalServiceItem.StatusTracingService = SPIFileIOShared.RequestTrace.RequestTypes.Stop
         End If
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         ServiceSet.LocalServiceItem.ForceSendingTraceCommand = False

         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Follows the same pattern as SendStatusServiceTraceCommand but targets the journal service. It
   ''' does not reload the computer config first.
   ''' </summary>
   Private Sub SendJrnlServiceTraceCommand(ByVal StartTrace As Boolean)
      Dim RoutineId As Integer
      Dim SPIException As SPIException = Nothing

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SendJrnlServiceTraceCommand")

         ServiceSet.LocalServiceItem.ForceSendingTraceCommand = True
         If Not ServiceSet.LocalServiceItem.JrnlConnectToService(SPIException) Then
            g_WPFThemes.DisplayAlert(SPI_Msg(6287), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If

         If StartTrace Then
            If TraceServiceWrap Then
               ServiceSet.LocalServiceItem.JrnlTracingService = SPIFileIOShared.RequestTrace.RequestTypes.StartWrap
            Else
               ServiceSet.LocalServiceItem.JrnlTracingService = SPIFileIOShared.RequestTrace.RequestTypes.Start
            End If
         Else
            ServiceSet.LocalServiceItem.JrnlTracingService = SPIFileIOShared.RequestTrace.RequestTypes.Stop
         End If
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         ServiceSet.LocalServiceItem.ForceSendingTraceCommand = False

         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' Follows the same pattern but targets the file IO service, through FileIOConnectToService and
   ''' TracingIOService.
   ''' </summary>
   Private Sub SendIOServiceTraceCommand(ByVal StartTrace As Boolean)
      Dim RoutineId As Integer
      Dim SPIException As SPIException = Nothing

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".SendIOServiceTraceCommand")

         ServiceSet.LocalServiceItem.ForceSendingTraceCommand = True
         If Not ServiceSet.LocalServiceItem.FileIOConnectToService(SPIException) Then
            g_WPFThemes.DisplayAlert(SPI_Msg(6287), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
            Exit Sub
         End If

         If StartTrace Then
            If TraceServiceWrap Then
               ServiceSet.LocalServiceItem.TracingIOService = SPIFileIOShared.RequestTrace.RequestTypes.StartWrap
            Else
               ServiceSet.LocalServiceItem.TracingIOService = SPIFileIOShared.RequestTrace.RequestTypes.Start
            End If
         Else
            ServiceSet.LocalServiceItem.TracingIOService = SPIFileIOShared.RequestTrace.RequestTypes.Stop
         End If
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         ServiceSet.LocalServiceItem.ForceSendingTraceCommand = False

         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ' Define Trace Related Fields and Properties
   Public Property TraceClientWrap As Boolean
      Get
         ' The wrap setting is saved on every assignment, even when the value is unchanged. No
         ' command is sent; the setting takes effect at the next start request from
         ' SendTraceCommands.
         Return AppInitUtil.LocalServiceConfig.TraceClientWrap
      End Get
      Set(ByVal value As Boolean)
         AppInitUtil.LocalServiceConfig.TraceClientWrap = value
         ServiceSet.clsSPIComConfig.WriteXMLDatabase()
      End Set
   End Property

   Public Property TraceClientJob As Boolean
      Get
         ' A change is saved and then sent as a start or stop at job-log detail level to every
         ' running job. Jobs that start later are not sent this command from here.
         Return AppInitUtil.LocalServiceConfig.TraceClientJob
      End Get
      Set(ByVal value As Boolean)
         If value <> AppInitUtil.LocalServiceConfig.TraceClientJob Then
            AppInitUtil.LocalServiceConfig.TraceClientJob = value
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()

            If value Then
               SendTraceCommands(RequestTrace.RequestTypes.Start, SPIEnums.LogDetailLevels.JobLogDetail)
            Else
               SendTraceCommands(RequestTrace.RequestTypes.Stop, SPIEnums.LogDetailLevels.JobLogDetail)
            End If
         End If
      End Set
   End Property

   Public Property TraceClientIO As Boolean
      Get
         ' Works like TraceClientJob but uses the IO detail level.
         Return AppInitUtil.LocalServiceConfig.TraceClientIO
      End Get
      Set(ByVal value As Boolean)
         If value <> AppInitUtil.LocalServiceConfig.TraceClientIO Then
            AppInitUtil.LocalServiceConfig.TraceClientIO = value
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()

            If value Then
               SendTraceCommands(RequestTrace.RequestTypes.Start, SPIEnums.LogDetailLevels.IODetail)

            Else
               SendTraceCommands(RequestTrace.RequestTypes.Stop, SPIEnums.LogDetailLevels.IODetail)

            End If
         End If
      End Set
   End Property

   Public Property TraceClientJournal As Boolean
      Get
         ' Works like TraceClientJob but uses the journal detail level.
         Return AppInitUtil.LocalServiceConfig.TraceClientJournal
      End Get
      Set(ByVal value As Boolean)
         If value <> AppInitUtil.LocalServiceConfig.TraceClientJournal Then
            AppInitUtil.LocalServiceConfig.TraceClientJournal = value
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()

            If value Then
               SendTraceCommands(RequestTrace.RequestTypes.Start, SPIEnums.LogDetailLevels.JournalDetail)

            Else
               SendTraceCommands(RequestTrace.RequestTypes.Stop, SPIEnums.LogDetailLevels.JournalDetail)

            End If
         End If
      End Set
   End Property

   Public Property TraceServiceWrap As Boolean
      Get
         ' Read by the three service trace methods to choose StartWrap over Start. It is saved on
         ' every assignment, and setting it sends no command.
         Return AppInitUtil.LocalServiceConfig.TraceWrap
      End Get
      Set(ByVal value As Boolean)
         AppInitUtil.LocalServiceConfig.TraceWrap = value
         ServiceSet.clsSPIComConfig.WriteXMLDatabase()
      End Set
   End Property

   Public Property TraceStatus As Boolean
      Get
         ' A change is saved, then applied to the local status service through
         ' SendStatusServiceTraceCommand.
         Return AppInitUtil.LocalServiceConfig.TraceStatus
      End Get
      Set(ByVal value As Boolean)
         If value <> AppInitUtil.LocalServiceConfig.TraceStatus Then
            AppInitUtil.LocalServiceConfig.TraceStatus = value
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()

            SendStatusServiceTraceCommand(value)
         End If
      End Set
   End Property

   Public Property TraceTransmissionHeaders As Boolean
      Get
         ' Not persisted. Toggling it sends job-log-level start or stop commands to running jobs,
         ' and only the start request carries the header bits.
         Return _TraceTransmissionHeaders
      End Get
      Set(ByVal value As Boolean)
         If value <> _TraceTransmissionHeaders Then
            _TraceTransmissionHeaders = value

            If value Then
               SendTraceCommands(RequestTrace.RequestTypes.Start, SPIEnums.LogDetailLevels.JobLogDetail)

            Else
               SendTraceCommands(RequestTrace.RequestTypes.Stop, SPIEnums.LogDetailLevels.JobLogDetail)

            End If
         End If
      End Set
   End Property

   Public Property TraceIO As Boolean
      Get
         ' A change is saved, then applied to the file IO service.
         Return AppInitUtil.LocalServiceConfig.TraceIO
      End Get
      Set(ByVal value As Boolean)
         If value <> AppInitUtil.LocalServiceConfig.TraceIO Then
            AppInitUtil.LocalServiceConfig.TraceIO = value
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()

            SendIOServiceTraceCommand(value)
         End If
      End Set
   End Property

   Public Property TraceJournal As Boolean
      Get
         ' A change is saved, then applied to the journal service.
         Return AppInitUtil.LocalServiceConfig.TraceJournal
      End Get
      Set(ByVal value As Boolean)
         If value <> AppInitUtil.LocalServiceConfig.TraceJournal Then
            AppInitUtil.LocalServiceConfig.TraceJournal = value
            ServiceSet.clsSPIComConfig.WriteXMLDatabase()

            SendJrnlServiceTraceCommand(value)
         End If
      End Set
   End Property


   Public Property TracePath As String
      Get
         ' Len of Nothing is 0, so both Nothing and an empty string make the getter load the saved
         ' folder. The setter only records a pending value, and nothing is saved until LostFocus
         ' or shutdown.
         If Len(_TracePath) = 0 Then _TracePath = AppInitUtil.LocalServiceConfig.TracePath
         Return _TracePath
      End Get
      Set(ByVal value As String)
         _TracePath = value
      End Set
   End Property

   Private Sub CmdHelp_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
      ShowHelp()
   End Sub

   ''' <summary>
   ''' Chooses a help page from the Name of the selected tab, and any other tab gets the general
   ''' page. If the selected item is not a RadTabItem, the CType fails and the error goes to
   ''' DebugNotify.
   ''' </summary>
   Private Sub ShowHelp()
      Dim RoutineId As Integer
      Dim helplink As String

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".ShowHelp")

         Select Case CType(tabStatus.SelectedItem, RadTabItem).Name
            Case "tabJobs" : helplink = "http://www.bravador.example/suresync/HelpFile_v7/#endpoint/endpoint_client/jobs.htm%3FTocPath%3DEndpoint|Endpoint%2520Client|_____2 "
            Case "tabServers" : helplink = "http://www.bravador.example/suresync/HelpFile_v7/#endpoint/endpoint_client/communications.htm%3FTocPath%3DEndpoint|Endpoint%2520Client|_____1"
            Case "tabOptions" : helplink = "http://www.bravador.example/suresync/HelpFile_v7/#endpoint/endpoint_client/options.htm%3FTocPath%3DEndpoint|Endpoint%2520Client|_____3"
            Case Else : helplink = "http://www.bravador.example/suresync/HelpFile_v7/#endpoint/about_suresync_endpoint.htm%3FTocPath%3DEndpoint|_____4"
         End Select

         System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(helplink))
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' ShutDown and StartingShutDown are shared across instances. StartingShutDown is raised first
   ''' in ShutdownApp and checked by SetAppStatusIcon, VerifyJobStatus, CancelMonitorJob and the
   ''' Closing handler. ShutDown is raised only after the jobs are cancelled and is checked by the
   ''' menu handlers.
   ''' </summary>
   Friend Shared Property ShutDown As Boolean
   Friend Shared Property StartingShutDown As Boolean

   Private _PopUpDisplayTime As Integer
   ''' <summary>
   ''' Zero means not yet loaded. The getter reads HKCU under the versioned product key, using 4
   ''' when the value is missing. A missing key makes GetValue return Nothing, which converts to 0
   ''' and is also replaced by 4, as is any value below 3. Example: a stored 6 reads as 6, and a
   ''' stored 2 reads as 4.
   ''' </summary>
   Public Property PopUpDisplayTime As Integer
      Get
         If _PopUpDisplayTime = 0 Then
            _PopUpDisplayTime = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & cSPI.ProductRegBaseKeyWithVer, "PopUpDisplayTime", 4)
            If _PopUpDisplayTime < 3 Then _PopUpDisplayTime = 4
         End If

         Return _PopUpDisplayTime
      End Get
      Set(ByVal value As Integer)
         ' Zero and negative values are ignored, and other changes are written to the registry. A
         ' value of 1 or 2 is accepted for this session but reads back as 4 after a restart.
         If value <> _PopUpDisplayTime AndAlso value > 0 Then
            _PopUpDisplayTime = value
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & cSPI.ProductRegBaseKeyWithVer, "PopUpDisplayTime", _PopUpDisplayTime)
         End If
      End Set
   End Property

   Public Property DisplayUACPrompt As Boolean
      Get
         ' The flag bit is masked out of LocalServiceConfig.Flags, and any non-zero result
         ' converts to True.
         DisplayUACPrompt = AppInitUtil.LocalServiceConfig.Flags And MFTEnums.Server_ServiceConfigsFlags.ServiceFlag_AlwaysPromptUserForElevation
      End Get

      Set(value As Boolean)
         Dim IsLaunchedFromJob As Boolean
         IsLaunchedFromJob = AppInitUtil.LocalServiceConfig.Flags And MFTEnums.Server_ServiceConfigsFlags.ServiceFlag_AlwaysPromptUserForElevation
         ' Acts only on a change. Setting the value sets the bit with Or and shows an
         ' informational alert; clearing it uses And Not. Either change is then saved.
         If value <> IsLaunchedFromJob Then
            If value Then
               AppInitUtil.LocalServiceConfig.Flags = AppInitUtil.LocalServiceConfig.Flags Or MFTEnums.Server_ServiceConfigsFlags.ServiceFlag_AlwaysPromptUserForElevation
               g_WPFThemes.DisplayAlert(SPI_Msg(6288), , , WindowStartupLocation.CenterOwner, , 400)
            Else
               AppInitUtil.LocalServiceConfig.Flags = AppInitUtil.LocalServiceConfig.Flags And Not MFTEnums.Server_ServiceConfigsFlags.ServiceFlag_AlwaysPromptUserForElevation
            End If

            ServiceSet.clsSPIComConfig.WriteXMLDatabase()
         End If
      End Set
   End Property

#Region "IDisposable Support"
   ''' <summary>
   ''' Marks that Dispose(Boolean) has already run.
   ''' </summary>
   Private disposedValue As Boolean ' To detect redundant calls

   ' IDisposable
   Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
         If disposing Then
         End If
      End If
      Me.disposedValue = True
   End Sub

#Region " IDisposable Support "
   ' Do not change or add Overridable to these methods.
   ' Put cleanup code in Dispose(ByVal disposing As Boolean).
   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      ' Tells the runtime that no finalizer needs to run for this instance.
      GC.SuppressFinalize(Me)
   End Sub
#End Region

   ''' <summary>
   ''' Commits the trace folder when the text box loses focus. If the folder was never edited, it
   ''' starts from the saved value. A non-empty path is passed through MELRADEX_BackslashAtEnd
   ''' before it is compared. When the result differs from the saved value, it becomes the saved
   ''' folder and the live log folder, and is written to the XML store.
   ''' </summary>
   Private Sub txtTracePath_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtTracePath.LostFocus
      If _TracePath Is Nothing Then
         _TracePath = AppInitUtil.LocalServiceConfig.TracePath
      End If

      If Len(_TracePath) > 0 Then _TracePath = cSPI.MELRADEX_BackslashAtEnd(_TracePath)

      If _TracePath <> AppInitUtil.LocalServiceConfig.TracePath Then
         AppInitUtil.LocalServiceConfig.TracePath = _TracePath
         cSPI.cSPILog.LogFolder = _TracePath
         ServiceSet.clsSPIComConfig.WriteXMLDatabase()
      End If
   End Sub

   ''' <summary>
   ''' Serves both hyperlinks by opening each link's own NavigateUri through the shell. The sender
   ''' must be a Hyperlink, otherwise the cast fails and the error goes to DebugNotify.
   ''' </summary>
   Private Sub linkSPIWebsite_Click(sender As Object, e As RoutedEventArgs) Handles linkSPIWebsite.Click, linkGetUpdates.Click
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".linkSPIWebsite_Click")

         System.Diagnostics.Process.Start(CType(sender, Documents.Hyperlink).NavigateUri.AbsoluteUri)
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

#End Region

   ''' <summary>
   ''' The Elapsed event fires on a thread-pool thread, so VerifyJobStatus is marshalled onto the UI
   ''' dispatcher. This keeps it on the same thread as the menu-triggered runs and the UI
   ''' collections it updates.
   ''' </summary>
   Private Sub m_Timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles m_Timer.Elapsed
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".m_Timer_Elapsed")

         Me.Dispatcher.BeginInvoke(Sub() VerifyJobStatus())
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

	' If any Agent are currently Cancelled, try to Reconnect back to them and set their status appropriately
	' So we can have more code which only calls the Scheduler database when there is evidence that we need to
	' At least is the Scheduler Server is available. 
	Private Sub VerifyJobStatus()
		' Runs on the dispatcher. LockDBUpdates is paired with g_LockDBUpdates.ReleaseMutex in the
		' Finally. The method reads fresh DesktopFolders and Schedules data, copies each schedule
		' status onto its MonitorJob, picks at most one scheduler to reconnect and collects
		' stalled jobs to restart.
		Dim RoutineId As Integer
		Dim JobSchedRecord As DBTables.SchedulesRow
		Dim SchedSvcItem As SchedulerServiceItem
		Dim SchedulerFound As Boolean
		' At most one scheduler item is chosen for a reconnect in each run.
		Dim ReConnectSched As SchedulerServiceItem = Nothing
		' Becomes True once a connected scheduler-hosting service is seen. Without it, no job is
		' queued for restart.
		Dim HasConnection As Boolean
      Dim JobPackage As MonitorJob = Nothing
      ' Holds the jobs that will be restarted individually at the end, unless a full scheduler
      ' reconnect succeeds first.
      Dim JobsToKeepCheckingStatus As List(Of MonitorJob)

      ' This check sits outside the Try, so an early exit here takes no lock and has no mutex to
      ' release.
      If StartingShutDown Then Exit Sub

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".VerifyJobStatus")

         ' Shutdown can begin while this call waits for the lock, so the flag is checked again
         ' right after it.
         LockDBUpdates()

         'If we are shutting down we don't need to go through any of this below
         If StartingShutDown Then Exit Sub

         'Lets start grabing the Desktop Schedules & DesktopFolder Data
         cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False)  'Fill the data table

         'Lets start grabing the Schedule Data
         cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False)  'Fill the data table

         JobPackage = Nothing
         ReConnectSched = Nothing

         'Has to be SyncLock because we can get into a situation where a Schedule is running and two SchedSvcItem occur in the collection 
         SyncLock g_UtilityLock
            ' AndAlso binds tighter than OrElse, so a connected scheduler ends the scan unchosen
            ' when it is before NextConnectionAttempt, or when it is both Licensed and
            ' ConfiguredOnServer; otherwise it is chosen. A disconnected scheduler that is due is
            ' chosen, but the scan continues. Example: S1 disconnected and due, then S2 connected,
            ' licensed and configured, gives ReConnectSched = S1 and HasConnection = True.
            For Each SchedSvcItem In g_Servers
               With SchedSvcItem
                  If .ComService.HasScheduler Then
                     If .ComService.StatusConnected Then
                        'If our connected Schedulers Servers Schedule is not in the list of tasks or matches 
                        'the time this server was last started then lets pull a recent copy of the Schedule
                        HasConnection = True

                        'There could not be a Schedule or we just start the client we should check this Server
                        If DateTime.UtcNow < .NextConnectionAttempt OrElse .Licensed AndAlso .ConfiguredOnServer Then Exit For

                        ReConnectSched = SchedSvcItem
                        Exit For
                     Else
                        'If not connected setup to try again now
                        If DateTime.UtcNow >= .NextConnectionAttempt Then
                           ReConnectSched = SchedSvcItem
                        End If
                     End If
                  End If
               End With
            Next
         End SyncLock

         ' Each ScheduleId is processed once across all passes. If two jobs share a ScheduleId,
         ' only the first one found is examined.
         Dim HaveCheckedScheduleIds As New HashSet(Of Integer)

         JobsToKeepCheckingStatus = New List(Of MonitorJob)

         'Catching the fact that a job may have been removed from the Scheduler
         Do
            ' Each pass selects at most one job to examine outside the lock. The Do loop repeats
            ' until a pass selects none.
            JobPackage = Nothing    'if our JobObject is no Longer in our monitored Jobs list then cancel
            JobSchedRecord = Nothing   'if our JobObject is no Longer in our monitored Jobs list then cancel

            If StartingShutDown Then Exit Sub

            SyncLock g_UtilityLock
               ' A job whose ScheduleId has no matching schedule row is marked as visited and left
               ' unchanged.
               For Each Job As MonitorJob In g_MonitorJobs
                  If Not HaveCheckedScheduleIds.Contains(Job.ScheduleId) Then
                     HaveCheckedScheduleIds.Add(Job.ScheduleId)

                     'Lets start grabing the Schedule associated with our Job.ScheduleId
                     JobSchedRecord = (From s In cSyncDBAccess.Tables.Schedules Where s.ScheduleId = Job.ScheduleId Select s).FirstOrDefault

                     If JobSchedRecord IsNot Nothing Then
                        Dim JobStatus As JobObjectStatus
                        'We found our Scheduler Server
                        JobStatus = JobObjectStatus.Idle
                        If JobSchedRecord.Status = "B" Then
                           JobStatus = JobObjectStatus.Running
                        ElseIf JobSchedRecord.Status = "M" Then
                           JobStatus = JobObjectStatus.CancelledByScheduler   'CancelPendingByScheduler
                        ElseIf JobSchedRecord.Status = "H" Then
                           JobStatus = JobObjectStatus.CancelledByClient   'Disabled !!!!
                        ElseIf JobSchedRecord.Status = "R" Then
                           JobStatus = JobObjectStatus.Warning
                        ElseIf JobSchedRecord.Status = "W" Then
                           JobStatus = JobObjectStatus.Waiting
                        End If

                        'Lets keep checking this job package because we think the status might change again
                        If Job.IsEnabled AndAlso Not Job.StoppedByClient Then
                           If DateTime.UtcNow > Job.LastStarted.AddMinutes(3) Then    'Lets allow time for our Job to Start
                              JobPackage = Job
                           End If
                        End If

                        'Change our status to the current Jobs status or our monitored job status to disabled
                        If Job.Status <> JobStatus Then
                           If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Schedule DB Status={0}, expected status={1}", JobStatus, Job.Status))
                           Job.Status = JobStatus
                           g_SyncEndpointWindow.Dispatcher.BeginInvoke(Sub() g_SyncEndpointWindow.SetAppStatusIcon)
                        End If

                        ' Ends the pass early so the candidate can be checked without holding
                        ' g_UtilityLock. The next pass rescans the list and skips schedule ids
                        ' already visited.
                        If JobPackage IsNot Nothing Then
                           Exit For     'exit our loop processing the next Schedule
                        End If
                     End If
                  End If
               Next
            End SyncLock


            'If there is no Job left to check then we are done
            If JobPackage Is Nothing Then Exit Do

            'Now lets check if we should set the status of this Job record to something else
            Dim BusyRoutines As New SPISyncBusy(cSyncCommon)
            ' Because of OrElse, ScheduleResetBusy is called only for jobs that are Running or
            ' CancelledByScheduler. A job in any other status qualifies directly. Qualifying jobs
            ' are added only when some scheduler service is connected and the job is still
            ' enabled.
            If (JobPackage.Status <> JobObjectStatus.Running AndAlso JobPackage.Status <> JobObjectStatus.CancelledByScheduler) OrElse _
               BusyRoutines.ScheduleResetBusy(JobSchedRecord, False, SchedulerFound) Then

               If HasConnection AndAlso JobPackage.IsEnabled Then
                  JobsToKeepCheckingStatus.Add(JobPackage)
               End If
            End If
         Loop While JobPackage IsNot Nothing

         If StartingShutDown Then Exit Sub

         'Try to connect to a scheduler service if we need to
         'Spin off a connect task which will catch up rescheduling of all the jobs
         If ReConnectSched IsNot Nothing AndAlso Not g_ConnectingToScheduler Then
            ' Raised before the call, so overlapping runs and the menu handlers skip their own
            ' checks while this connect is in progress.
            g_ConnectingToScheduler = True

            If ConnectToScheduler(ReConnectSched.ComService, False, True) Then
               'Since this is a full reschedule we don't need to individually reschedule
               JobsToKeepCheckingStatus.Clear()
            End If
         End If

         'If we arn't attempting to connect to a scheduler service lets try to start monitor jobs which haven't started if we have connectivity
         If Not g_ConnectingToScheduler Then
            ' Re-checked here because the block above may have raised g_ConnectingToScheduler.
            ' Each restart runs on its own LongRunning task, and each lambda captures the Job of
            ' its own iteration.
            For Each Job As MonitorJob In JobsToKeepCheckingStatus
               If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Starting StartMonitorJob thread for job {0}", Job.JobName))
               'If we get here we should have at least a Connection to the Scheduler MFT service
               Task.Factory.StartNew(Sub() StartMonitorJob(Job), TaskCreationOptions.LongRunning)
            Next
         End If

      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
         ' Runs on every path after the lock was requested, including the Exit Sub statements
         ' inside the Try.
         g_LockDBUpdates.ReleaseMutex()
      End Try
   End Sub

#Region "Version Checking and Updates"

   ''' <summary>
   ''' Selecting the Jobs tab rebuilds the monitored job list through CreateMonitorJobs.
   ''' </summary>
   Private Sub tabStatus_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.RadSelectionChangedEventArgs) Handles tabStatus.SelectionChanged
      Dim RoutineId As Integer

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".tabStatus_SelectionChanged")

         If CType(tabStatus.SelectedItem, RadTabItem).Name = "tabJobs" Then CreateMonitorJobs()
      Catch ex As Exception
         g_WPFThemes.DebugNotify(ex, Me)
      Finally
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

   ''' <summary>
   ''' After each resize, the window is moved and sized back onto the visible screen.
   ''' </summary>
   Private Sub SyncEndpointWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
      WPFScreen.FitOntoScreen(Me, e)
   End Sub

   ''' <summary>
   ''' Every path, including the early exit when no network is available, reaches the Finally, which
   ''' shows Response and re-enables the window. Any failure replaces Response with a fixed
   ''' connection-failure text followed by the exception message.
   ''' </summary>
   Private Sub cmdCkUpdates_Click(sender As Object, e As RoutedEventArgs) Handles cmdCkUpdates.Click
      Dim RoutineId As Integer
      Dim Response As String = ""
      Dim UpdateAvaialble As Boolean

      Try
         RoutineId = cSPI.SPI_RoutinePush(ModuleName & ".btnCkUpdates_Click")

         If Not My.Computer.Network.IsAvailable Then
            Response = "You are not currently connected to a network. "
            Exit Sub
         End If

         Me.IsEnabled = False
         Me.Cursor = Cursors.Wait

         ' Call the CheckLicense procedure for non-interactive version checking support
         Using cSPILicense = New SPILicense(cSPI)
            Response = cSPILicense.ReportOnLatestVersion(UpdateAvaialble, MELRADEX_ProductVersion(), False)
         End Using

      Catch ex As Exception
         SPI_AssertErrAttach(ex)
         Response = "Unable to connect to the BravaDor servers to determine the latest product versions. " & Environment.NewLine & _
                     SPIException.MELRADEX_ExceptionMessage(ex)
      Finally
         g_WPFThemes.DisplayAlert(Response, , , WindowStartupLocation.CenterOwner, , 400)
         Me.IsEnabled = True
         Me.Cursor = Cursors.Arrow
         cSPI.SPI_RoutinePop(RoutineId)
      End Try
   End Sub

#End Region

End Class
