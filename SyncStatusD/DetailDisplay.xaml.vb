' Shows live per-file transfer progress and file-lock status for one sync job, using status that
' other code places in the shared g_CurrentStatus under g_LockCurrentStatus. When the window is
' initialized, application setup runs, then InitializeForm binds two sorted DataViews, restores
' the window size from the registry, subscribes to the status server, and either sends a Start
' command or launches a local worker process. A one-second timer hands each tick to the UI thread
' through ProcessTimerEvent, which checks for completion and for five-minute timeouts, then calls
' UpdateFormDisplay to merge the latest status into the grid tables. The timer is re-armed only
' while ProcessTimerEvent returns True. Ribbon commands send Stop, ReScan and ReleaseLock requests
' through StatusServer, and closing the window saves its geometry and disposes the shared objects.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Threading

Imports Microsoft.Win32

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Imports DorleTra
Imports DBStatusDetail

Imports PelneVex.SPIEnums

Imports SPIFileIOShared
Imports SPIFileIOShared.FileTaskRequest
Imports SPIFileIOShared.CommandRequest
Imports SPIFileIOShared.SubscribeRequest

Imports GalbeTec


''' <summary>
''' Code-behind for the window; controls such as gridFiles, gridLockedFiles, comboMachine,
''' btnStopJob and the lock radio buttons are referenced here by name.
''' </summary>
Class DetailDisplay

    Private Const ModuleName As String = "DetailDisplay"

    Private Structure DatabaseLocation
        Dim AgentGUID As System.Guid
        Dim JetPath As String
        Dim SQLServer As String
        Dim SQLDBName As String
    End Structure

    Private Structure CumDriverStats
        Dim AgentName As String
        Dim AgentGUID As System.Guid
    End Structure

    ''' <summary>
    ''' Declared WithEvents so TimerElapsed_Elapsed is attached as soon as InitializeForm assigns a
    ''' timer. Its Enabled flag doubles as a pause while a tick is being processed, and
    ''' SyncStatusDetail_Closed disposes it and sets it to Nothing.
    ''' </summary>
    Private WithEvents m_Timer As System.Timers.Timer
    Private m_DriverStats As CumDriverStats
	''' <summary>
	''' Backing table for the file grid. UpdateFormDisplay reconciles it with
	''' g_CurrentStatus.FileActionStatuses on each refresh instead of rebuilding it, and relies on
	''' RowState to tell touched rows from stale ones.
	''' </summary>
	Private m_GridDataTable As New DBStatusDetail.FileStatusDataTable
    ''' <summary>
    ''' Sorted view over m_GridDataTable that is bound to gridFiles. It shows current rows only, so
    ''' rows marked Deleted disappear from the grid at once.
    ''' </summary>
    Private m_GridDataView As System.Data.DataView
	''' <summary>
	''' Backing table for the locked-files grid, keyed by StatusKey so that FindByStatusKey can
	''' locate an existing lock in one lookup.
	''' </summary>
	Private m_GridLockTable As New DBStatusDetail.LockStatusDataTable
	Private m_GridLockView As System.Data.DataView
	''' <summary>
	''' While True, UpdateFormDisplay returns immediately and the grids keep their last snapshot.
	''' The timer still runs its completion and timeout checks during that time.
	''' </summary>
	Private m_FreezeDisplay As Boolean
    ''' <summary>
    ''' Becomes True only at the end of a successful InitializeForm. It gates the Stop and Alerts
    ''' commands and the machine combo handler, so the SelectedIndex assignment made during startup
    ''' does not resubscribe.
    ''' </summary>
    Private m_Initialized As Boolean

#Region " Form Initialization and closing "
    ''' <summary>
    ''' Runs once from SyncStatusDetail_Initialized after application setup has succeeded. The order
    ''' matters: views are bound, the window is shown, the subscription is sent, the job is started,
    ''' and only then is the timer started and m_Initialized set.
    ''' </summary>
    Private Sub InitializeForm()

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.InitializeForm")

            ' Bindings such as Messages and ElapsedTimeDisplay read from the shared form data
            ' source, so assigning its properties anywhere updates this window.
            Me.DataContext = g_FormDataSource
            g_FormDataSource.Messages = SPI_Msg(msgs.msg6230_JobRunningWait)

            ' Publishes this window through a global so that code outside this class can reach it.
            g_frmStatus = Me

            If System.Windows.SystemParameters.HighContrast Then
                cSPI.cSPILog.InsertMsg("Using High Contrast mode. ", True)
            End If
            ' An empty filter shows every row, and CurrentRows leaves out Deleted ones. Sorting
            ' puts the longest-running transfer first, and ties are ordered by file name, then by
            ' source path.
            m_GridDataView = New System.Data.DataView(m_GridDataTable, "", "Duration desc, FileName, SourcePath", System.Data.DataViewRowState.CurrentRows)
            Me.gridFiles.ItemsSource = m_GridDataView

            ' Lock rows sort by duration as well, but ties are broken by path before file name,
            ' the reverse of the file grid.
            m_GridLockView = New System.Data.DataView(m_GridLockTable, "", "Duration desc, SourcePath, FileName", System.Data.DataViewRowState.CurrentRows)
            Me.gridLockedFiles.ItemsSource = m_GridLockView

            ' Called before Show so the saved size and maximized state apply before the first
            ' paint.
            RegistryValuesGet()

            ' Fire a request to start the job...

            g_StartJobSent = System.DateTime.UtcNow

			' A one-second interval is the normal rate. TimerElapsed_Elapsed and SetShortTimer
			' both compare against 1000 to tell it apart from the short 250 ms interval. The timer
			' is left stopped here so the five-minute start timeout begins only after the start
			' request.
			m_Timer = New System.Timers.Timer()
			m_Timer.Interval = 1000

			' The first refresh happens while m_Initialized is still False, so the commands it
			' makes re-evaluate remain disabled.
			UpdateFormDisplay()

            Me.Show()

            ' Fills in the subscription with an empty database guid, a fixed set of detail flags,
            ' this job's id and the caller's security groups. The lock radio buttons and the
            ' machine combo later edit g_SubscriptionRequest and subscribe again.
            Dim subscribeReq As SPIFileIOShared.SubscribeRequest = g_SubscriptionRequest

            subscribeReq.DBGuid = System.Guid.Empty
            subscribeReq.DetailsNeeded = CType(3334, StatusDetailFlags)
            subscribeReq.JobId = g_JobIdForJob

            subscribeReq.RequestorGroups = SecurityUserGroups

            StatusServer.StatusSubscribe(g_SubscriptionRequest)

            ' m_Initialized is still False at this point, so comboMachine_SelectionChanged ignores
            ' this assignment and no second subscription is sent.
            comboMachine.SelectedIndex = 0

            ' A scheduler-started run asks the server to start the job with the same operands a
            ' local launch would pass on the command line.
            If g_ViaScheduler Then
                Dim commandReq As New CommandRequest
                commandReq.CommandText = g_StartCmdOperands.ToString
                commandReq.CommandType = CommandTypes.Start
                commandReq.DBGuid = g_DBGuid
                commandReq.FolderId = 0
                commandReq.JobId = g_JobIdForJob
                commandReq.PermissionsGranted = 0
                commandReq.RelationId = 0
                commandReq.RequestorGroups = SecurityUserGroups

                StatusServer.StatusSendCommand(commandReq)
                ' A non-null ExData carries the server's reply. At Errmsg severity or higher, the
                ' job is marked completed now, and Exit Sub skips starting the timer and setting
                ' m_Initialized, so Stop and Alerts stay disabled.
                If (Not commandReq.ExData Is Nothing) Then
                    With commandReq.ExData

                        g_FormDataSource.Messages = .Message
                        If .EventSeverity >= SPICommon.EventSeverity.Errmsg Then
                            g_CurrentStatus.JobStatus.JobCompletedTime = System.DateTime.UtcNow
                            Exit Sub
                        End If

                    End With
                End If
            Else
                ' Without an active job, the worker executable in AppPath is started directly. The
                ' 64-bit build is used only when the OS is 64-bit and g_Launch64 is set.
                If Not g_ActiveJob Then
                    Dim spiProcessPath As String

                    If cSPI.Is_x64() AndAlso g_Launch64 Then
                        spiProcessPath = AppPath & "SyncFiles64.exe"
                    Else
                        spiProcessPath = AppPath & "SyncFiles.exe"
                    End If

                    Dim pInfo As System.Diagnostics.ProcessStartInfo
                    pInfo = New System.Diagnostics.ProcessStartInfo()
                    pInfo.Arguments = g_StartCmdOperands.ToString
                    pInfo.FileName = spiProcessPath
                    pInfo.WindowStyle = ProcessWindowStyle.Normal
                    pInfo.WorkingDirectory = AppPath

                    cSPI.cSPILog.InsertMsg("Starting Process: " & spiProcessPath & " " + g_StartCmdOperands.ToString)

                    ' The Using block disposes the Process object at once. The child keeps
                    ' running, and nothing here waits for it or watches its exit.
                    Using startedProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(pInfo)
                    End Using
                    ' Restamped after the launch, so the five-minute no-start timeout in
                    ' ProcessTimerEvent is measured from this moment.
                    g_StartJobSent = System.DateTime.UtcNow
                End If
            End If

            ' Now prepare to start processing timer events:
            m_Timer.Enabled = True
            ' Enabled is already True here. With AutoReset still at its default, repeat ticks are
            ' held back by TimerElapsed_Elapsed disabling the timer on entry.
            m_Timer.Start()

            ' From here on, the Stop and Alerts CanExecute handlers and the machine combo can act.
            m_Initialized = True

            ' This refresh runs with m_Initialized True, so the command state it triggers reflects
            ' a fully started window.
            UpdateFormDisplay()

            ' This hack is necessary because the Updates above seem to cause focus to be reset back to the Ribbon.
            '    My belief is that this would go away if we hooked the Keyboard focus-related events and did our hack then (and probably if the grid kept focus while updating) -- just disabled for simplicity. Tab to Options Button is fine in the meantime.
			Me.gridFiles.Focus()

            ' Forces WPF to re-query CanExecute now that m_Initialized has changed; otherwise Stop
            ' would wait for the next input event to enable.
            CommandManager.InvalidateRequerySuggested()

        Catch exSPI As SPIException
            ' SPI exceptions only raise an alert. Other exceptions are also logged and their text
            ' is placed in the status message line.
            g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg5550_UnexpectedException) & vbCrLf & SPIException.MELRADEX_ExceptionMessage(ex), Me)
            g_FormDataSource.Messages = SPIException.MELRADEX_ExceptionMessage(ex)

        Finally
			cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub


    ''' <summary>
    ''' Set on the first pass through SyncStatusDetail_Closed so the teardown below runs only once.
    ''' </summary>
    Private mClosed As Boolean = False

    ''' <summary>
    ''' Sets the terminate flag first, so a tick already queued exits ProcessTimerEvent with False
    ''' and is not re-armed. The timer is stopped before the window state is saved and the shared
    ''' objects are disposed. cSPI is disposed last, in Finally, because RoutinePop still needs it.
    ''' </summary>
    Private Sub SyncStatusDetail_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed

        Dim RoutineId As Integer

        If mClosed Then

            ' We've already done stuff here once.  No need to do it again, and prevent looping on terminate.
        Else
            Try
                mClosed = True
                cSPI.MELRADEX_TerminateProgram = True

                RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.SyncStatusDetail_Closed")

                ' Stopped before disposal so no new tick starts while cSyncCommon and ServiceSet
                ' are being torn down.
                If Not m_Timer Is Nothing Then m_Timer.Stop()

                g_FormDataSource.Messages = SPI_Msg(msgs.msg3414_Closing)
                RegistryValuesSet()
                If Not m_Timer Is Nothing Then
                    m_Timer.Dispose()
                    m_Timer = Nothing
                End If

                cSyncCommon.Dispose()
				cSyncCommon = Nothing
				If Not ServiceSet Is Nothing Then
					ServiceSet.Dispose()
					ServiceSet = Nothing
				End If

            Catch ex As System.Exception
                SPI_AssertErrAttach(ex)
                ' Rethrows after logging. The Finally block still pops the routine and disposes
                ' cSPI.
                Throw

            Finally
                cSPI.SPI_RoutinePop(RoutineId)
                cSPI.Dispose()
                cSPI = Nothing

            End Try
        End If

    End Sub

    ''' <summary>
    ''' A close request is cancelled while the window is disabled, so the window can only close
    ''' while it is enabled.
    ''' </summary>
    Private Sub DetailDisplay_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.DetailDisplay_Closing")

            If Not Me.IsEnabled Then e.Cancel = True

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try

    End Sub


    ''' <summary>
    ''' Logging is configured before anything else so that application setup and InitializeForm are
    ''' traced. If AppInit fails, the window closes and InitializeForm never runs.
    ''' </summary>
    Private Sub SyncStatusDetail_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized

        Dim AppInit As New AppInitialize
        Dim RoutineId As Integer

        Try

            ' A thread's name can be set only once, and this handler runs a single time on the UI
            ' thread.
            Thread.CurrentThread.Name = "Main Thread"
            cSPI.cSPILog.StartFileNameWithDate = False
            cSPI.cSPILog.LogFileNamePrefix = cSPI.ProductTracePrefix & "SyncStatusD"
            cSPI.cSPILog.LogStart(True, True, 1000)

            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.SyncStatusDetail_Initialized")

            ' A False result closes the window, which also runs the Closed teardown, and returns
            ' without initializing the form.
            If AppInit.AppInit() Then
                AppInit = Nothing
            Else
                Me.Close()
                Exit Sub
            End If

			g_WPFThemes.SetWindowToTheme(Me)
			g_WPFThemes.SetNonRadControlToTheme(Me.radioLockNone)
			g_WPFThemes.SetNonRadControlToTheme(Me.radioLockBlocked)

            ' All exceptions from here on are reported but deliberately swallowed so the window
            ' stays usable.
            InitializeForm()

        Catch exSPI As SPIException
            g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(exSPI), Me)
            ' Do NOT rethrow.

        Catch ex As Exception
            SPI_AssertNotify(ex)
            ' Do NOT rethrow

        Finally
            ' RoutinePop is skipped when common initialization never finished, because the push
            ' above may not have happened against a usable cSPI.
            If IsMELRADEXCommonInitialized() Then
                cSPI.SPI_RoutinePop(RoutineId)
            End If

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds the "copied of total" text for a file row. A connection-failure flag wins first, then
    ''' a negative BytesTransmitted marks a skipped file, then zero size and zero bytes give empty
    ''' text. For example, 500 copied of 2000 shows both formatted counts. When 3000 bytes are
    ''' copied of a 2000-byte size, the display becomes 3000 of 3000, so the copied count never
    ''' exceeds the total.
    ''' </summary>
    Private Function BytesCopiedForDisplay(BytesCopied As Long, BytesTransmitted As Long, FileSize As Long, _
                                           Flags As SPIFileIOShared.FileActionStatus.FileActionFlags) _
     As String

        Dim RoutineId As Integer

        ' Pushed before the Try so the Finally pop always has a matching push. The result is
        ' preset to empty text so any caught exception returns "".
        RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.BytesCopiedForDisplay")
        BytesCopiedForDisplay = ""

        Try

            ' The bitwise And is nonzero only when the ConnectionFailure bit is set, and VB treats
            ' nonzero as True.
            If Flags And FileActionStatus.FileActionFlags.ConnectionFailure Then
                Return SPI_Msg(msgs.msg6231_FailedConnect)
            ElseIf BytesTransmitted < 0 Then
                Return SPI_Msg(msgs.msg6479_FileSkipped)
            End If

            If FileSize = 0 AndAlso BytesCopied = 0 Then
                BytesCopiedForDisplay = ""
            ElseIf FileSize >= BytesCopied Then
                BytesCopiedForDisplay = cSPI.MELRADEX_FormatByteCount(BytesCopied) & " of " & cSPI.MELRADEX_FormatByteCount(FileSize)
            Else
                BytesCopiedForDisplay = cSPI.MELRADEX_FormatByteCount(BytesCopied) & " of " & cSPI.MELRADEX_FormatByteCount(BytesCopied)
            End If

        Catch exSPI As SPIException
            g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
			cSPI.SPI_RoutinePop(RoutineId)

        End Try

    End Function

	''' <summary>
	''' Merges the latest shared status into both grid tables, then refreshes durations and the
	''' elapsed-time text. It is called from InitializeForm and from every timer tick on the UI
	''' thread, and it does nothing while frozen or while a refresh is already in progress.
	''' </summary>
	Private Sub UpdateFormDisplay()

		Dim RoutineId As Integer
		' This is the same lock that the status-receiving code and the timer use, so the whole
		' merge reads one consistent snapshot of g_CurrentStatus.
		Dim lockObj As Object = g_LockCurrentStatus
		' This static flag persists across calls. A nested call made while a refresh is running
		' returns at once without touching the tables.
		Static inUpdateFormDisplay As Boolean
		' Remembers the last JobStatus seen, so command states are re-queried only when the status
		' actually changes.
		Static oldJobObjStatus As JobObjectStatus

		' This SyncLock will block a recursive call to our timer event...
		If Not m_FreezeDisplay AndAlso Not inUpdateFormDisplay Then

			inUpdateFormDisplay = True
			Try
				RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.UpdateFormDisplay")
				SyncLock lockObj

					Dim gotLockInfo As Boolean = False
					Dim updateTimer As System.DateTime = System.DateTime.UtcNow

					' Once a status carries UsesLocking, the lock pane and splitter are made
					' visible. Nothing in this method hides them again.
					If (g_CurrentStatus.Flags And SPIFileIOShared.StatusFlags.UsesLocking) Then
						g_UsesLocking = True
						Me.gridLockSplitter.Visibility = System.Windows.Visibility.Visible
						Me.gridLocksPanel.Visibility = System.Windows.Visibility.Visible
						' A height of 10 pixels or less means the pane became visible after its
						' row height had already been set. Re-applying the height through
						' SetLockDisplayHeight restores a usable size.
						If Me.gridLocksPanel.ActualHeight <= 10 Then
							' We seem to have made it visible after the heights has already been set (if the grid is already visible, setting attempting to set a new height will be ignored). Force it.
							If Me.gridPanes.RowDefinitions(2).Height.IsAbsolute Then
								SetLockDisplayHeight()
							End If
						End If

					End If

					' Grouped jobs hide Stop except in the folder-compare category. A hidden Stop
					' button also turns off the timeout aborts in ProcessTimerEvent and the error
					' completion in CmdForceScan, since both test its visibility.
					If (g_CurrentStatus.Flags And SPIFileIOShared.StatusFlags.Grouped) AndAlso cSPI.ProductCategory <> SPICommon.ProductCategories.scFolderCompare Then
						Me.btnStopJob.Visibility = System.Windows.Visibility.Collapsed

					End If

					' After AcceptChanges every row is Unchanged. Each row the loop below matches
					' or adds has fields assigned, so it is no longer Unchanged. Any row still
					' Unchanged afterwards was absent from this update and is deleted. When
					' FileActionStatuses is Nothing, the file grid keeps its previous rows.
					If (Not g_CurrentStatus.FileActionStatuses Is Nothing) Then

						' Perform an AcceptChanges to clear the RowState RowChanged flag.  This enables GetChanges to return only the changed rows.
						m_GridDataTable.AcceptChanges()
						' This doesn't need to happen inside the Synclock, but this Call is itself synchronous.

						' Now, add new rows for anything that doesn't exist, and copy the current data into the DS.
						'   We need to find the max number of destinations that we're aware of for a given file in half-assed MultiDest...
						'   So, for now, assume that each display row is one file, but the actual bytes is that transfer byte count times the total destinations for which we copy that file.
						For Each fileAction In g_CurrentStatus.FileActionStatuses

							' Joins each destination root with the subfolder, one per line. Roots
							' "\\A\" and "\\B\" with subfolder "x\" give "\\A\x\" CRLF "\\B\x\"
							' with numDests 2. The joined text is also part of the row's identity.
							Dim destinationFolders As New System.Text.StringBuilder(1024)
							Dim numDests As Integer = 0

							If Not fileAction.DestRoots Is Nothing Then
								numDests = fileAction.DestRoots.Length
								For Each destRoot In fileAction.DestRoots
									If destinationFolders.Length > 0 Then destinationFolders.Append(vbCrLf)
									destinationFolders.Append(destRoot)
									destinationFolders.Append(fileAction.SubFolder)
								Next

							End If

							Dim tableRow As DBStatusDetail.FileStatusRow = Nothing

							' This is a linear search, so the cost grows with rows times entries.
							' A row matches on file name, then on source path, or on any path for
							' a ShellDelete, then on identical destination text. The ShellDelete
							' exception is needed because those rows are stored with an empty
							' SourcePath.
							For Each r As DBStatusDetail.FileStatusRow In m_GridDataTable.Rows
								' This does potentially mean that for DontCopy actions we conclude that a file with a different Attrib is the same file and just update the display.
								With r

									If .FileName = fileAction.FileName Then
										If .SourcePath = fileAction.SourceRoot & fileAction.SubFolder OrElse fileAction.FileAction = FileTaskRequest.ActionRequests.ShellDelete Then
											If .DestinationFolders = destinationFolders.ToString Then
												tableRow = r
												Exit For
											End If
										End If
									End If
								End With
							Next

							If tableRow Is Nothing Then
								' The new row stays detached while its fields are filled, and it
								' is added to the table only at the end of the With block.
								tableRow = m_GridDataTable.NewFileStatusRow()

								With tableRow
									If fileAction.FileAction = FileTaskRequest.ActionRequests.ShellDelete Then
										.SourcePath = ""
									Else
										.SourcePath = fileAction.SourceRoot & fileAction.SubFolder
									End If
									.FileName = fileAction.FileName
									.DestinationFolders = destinationFolders.ToString
									.NumDests = numDests
									' Each new row gets a fresh guid, so RecordId is unique even
									' when two rows show the same file.
									.RecordId = System.Guid.NewGuid()
								End With
							End If
							' Else, Update row with new data (but preserve start time).
							With tableRow

								Dim usePercentComplete As Boolean = False

								' Only a replace-copy carrying a newer, older or size-difference
								' flag uses the percentage path. There BytesCopied is divided by
								' 100, so 4500 becomes 45, and the byte columns are zeroed, which
								' leaves the byte text blank.
								If fileAction.FileAction = FileTaskRequest.ActionRequests.CopyFileReplaceExisting Then
									If fileAction.Flags And FileActionStatus.FileActionFlags.NewerAtDest Then
										usePercentComplete = True
									ElseIf fileAction.Flags And FileActionStatus.FileActionFlags.OlderAtDest Then
										usePercentComplete = True
									ElseIf fileAction.Flags And FileActionStatus.FileActionFlags.SizeDifferenceAtDest Then
										usePercentComplete = True
									End If
								End If
								.Action = fileAction.FileActionTypeDisplay

								If usePercentComplete Then
									.PercentComplete = CType(fileAction.BytesCopied / 100, Single)
									.BytesCopied = 0
									.BytesTransmitted = 0
									.DisplayBytesCopied = ""
									.FileSize = 0
								Else
									.BytesCopied = fileAction.BytesCopied
									Dim totalBytesToTransfer As Long
									' The total is the single-file size times the number of
									' destinations, raised to BytesCopied if smaller. With size
									' 1000, 3 destinations and 1500 copied, the total is 3000 and
									' (1500*100)\3000 = 50 gives 0.5. Integer division truncates,
									' so 1 of 3 gives 0.33.
									totalBytesToTransfer = fileAction.FileSize * numDests
									If totalBytesToTransfer < .BytesCopied Then totalBytesToTransfer = .BytesCopied
									.BytesTransmitted = fileAction.BytesTransmitted
									.DisplayBytesCopied = BytesCopiedForDisplay(.BytesCopied, .BytesTransmitted, totalBytesToTransfer, fileAction.Flags)
									.FileSize = fileAction.FileSize
									' A zero total happens only when BytesCopied is also zero, for
									' example a row with no destinations and nothing copied.
									' Percent is then 0 rather than a division by zero.
									If totalBytesToTransfer > 0 Then
										.PercentComplete = CType(((.BytesCopied * 100) \ totalBytesToTransfer) / 100.0F, Single)
									Else
										.PercentComplete = 0
									End If
								End If

								' The start time is taken only when the status supplies a real
								' one. Duration is measured against this refresh's single
								' timestamp, and a skipped file with negative BytesTransmitted is
								' held at zero.
								If fileAction.StartTime > cSPI.DateNullValue Then
									.StartTime = fileAction.StartTime
									If fileAction.BytesTransmitted >= 0 Then
										.Duration = (updateTimer - .StartTime)
									Else
										.Duration = TimeSpan.Zero
									End If
								Else
									.Duration = TimeSpan.Zero
								End If

								' Rounding to whole seconds before the "g" format keeps the column
								' from showing fractional seconds.
								.DurationFormatted = SPICommon.RoundSeconds(.Duration).ToString("g")

								' Adding the row only now makes it Added, so the stale-row sweep
								' below leaves it alone.
								If .RowState = DataRowState.Detached Then
									m_GridDataTable.AddFileStatusRow(tableRow)
								End If

							End With
						Next

						' Now, delete rows
						' This should work because a Delete on a row is reversible as long as we have not yet performed an AcceptChanges (and that interferes with us anyway)...
						For i As Integer = m_GridDataTable.Rows.Count - 1 To 0 Step -1
							' The sweep walks backwards so that any removal from Rows cannot shift
							' indexes not yet visited. Deleted rows stay in the table, hidden by
							' the CurrentRows view, until the next AcceptChanges removes them.
							Dim dRow As DBStatusDetail.FileStatusRow = m_GridDataTable(i)
							If dRow.RowState = DataRowState.Unchanged Then dRow.Delete()
							dRow = Nothing
						Next

					End If

					' If we have a .LockStatusList then we should update the locks grid...
					If (Not g_CurrentStatus.LockStatusList Is Nothing) Then
						' Perform an AcceptChanges to clear the RowState RowChanged flag.  This enables GetChanges to return only the changed rows.
						m_GridLockTable.AcceptChanges()
						' This doesn't need to happen inside the Synclock, but this Call is itself synchronous.

						' Now, add new rows for anything that doesn't exist, and copy the current data into the DS.
						For Each fileLock In g_CurrentStatus.LockStatusList.Values

							Dim tableRow As DBStatusDetail.LockStatusRow = Nothing
							' The key is upper-cased with the invariant culture, so locks that
							' differ only in letter case share a row. For example,
							' "pc1|C:\Data\a.txt" becomes "PC1|C:\DATA\A.TXT".
							Dim keyText As String = (fileLock.ComputerName & "|" & fileLock.Folder & fileLock.FileName).ToUpperInvariant

							tableRow = m_GridLockTable.FindByStatusKey(keyText)

							If tableRow Is Nothing Then
								tableRow = m_GridLockTable.NewLockStatusRow()

								With tableRow
									.StatusKey = keyText
									.SourcePath = "[" & fileLock.ComputerName & "]" & fileLock.Folder
									.FileName = fileLock.FileName
									' A new lock row starts timing from this refresh. A real
									' LockStartTime, when one is supplied below, replaces it.
									.StartTime = updateTimer
									.Duration = TimeSpan.Zero
									.DurationFormatted = SPICommon.RoundSeconds(.Duration).ToString("g")
								End With
							End If

							' Else, Update row with new data (but preserve start time).
							With tableRow
								' Blocked users are shown one per line, and an absent list becomes
								' empty text rather than a null value.
								If (Not fileLock.BlockedUsers Is Nothing) Then
									.BlockedUsers = String.Join(vbCrLf, fileLock.BlockedUsers)
								Else
									.BlockedUsers = ""
								End If
								.LockId = fileLock.LockId
								.LockingUser = fileLock.LockOwner
								' Rows without a real lock start time keep their earlier
								' StartTime, so their duration keeps growing from first sight.
								If fileLock.LockStartTime > cSPI.DateNullValue Then
									.StartTime = fileLock.LockStartTime
									.Duration = (updateTimer - .StartTime)
									.DurationFormatted = SPICommon.RoundSeconds(.Duration).ToString("g")
								End If

								' Adding only detached rows here keeps existing lock rows in place
								' and leaves them marked as touched for the sweep.
								If .RowState = DataRowState.Detached Then
									m_GridLockTable.AddLockStatusRow(tableRow)
								End If
							End With
						Next

						' Now, delete rows
						' This should work because a Delete on a row is reversible as long as we have not yet performed an AcceptChanges (and that interferes with us anyway)...
						For i As Integer = m_GridLockTable.Rows.Count - 1 To 0 Step -1
							' Lock rows not reported in this update are still Unchanged and are
							' marked Deleted, as in the file sweep.
							Dim dRow As DBStatusDetail.LockStatusRow = m_GridLockTable(i)
							If dRow.RowState = DataRowState.Unchanged Then dRow.Delete()
							dRow = Nothing

						Next

					End If
					' Now, update Duration for anything which isn't "DataRowState.Deleted"

					For Each fRow As DBStatusDetail.FileStatusRow In m_GridDataTable.Rows
						With fRow
							' A Deleted row's fields cannot be read, so touching it would throw.
							' Such rows are skipped.
							If .RowState = DataRowState.Deleted Then Continue For

							' Skipped files with negative BytesTransmitted keep a zero duration.
							' Every other row has its duration recomputed against this refresh's
							' timestamp, which makes the grid count up between status updates.
							If .BytesTransmitted >= 0 Then
								.Duration = updateTimer - .StartTime
								.DurationFormatted = SPICommon.RoundSeconds(.Duration).ToString("g")
							End If
						End With
					Next

					' Lock durations are always recomputed, because lock rows have no skip marker.
					For Each fRow As DBStatusDetail.LockStatusRow In m_GridLockTable.Rows
						With fRow
							If .RowState = DataRowState.Deleted Then Continue For

							.Duration = updateTimer - .StartTime
							.DurationFormatted = SPICommon.RoundSeconds(.Duration).ToString("g")

						End With
					Next

					' For a completed job, elapsed time is completion minus start, or zero if the
					' start is unknown, and commands are re-queried so Stop disables. For a
					' running job it is now minus start; before the job starts it is zero.
					With g_CurrentStatus.JobStatus
						If .JobCompletedTime > cSPI.DateNullValue Then
							If .JobStartTime > cSPI.DateNullValue Then
								g_FormDataSource.ElapsedTimeDisplay = SPICommon.RoundSeconds(.JobCompletedTime - .JobStartTime).ToString
                            Else
                                g_FormDataSource.ElapsedTimeDisplay = TimeSpan.Zero.ToString
                            End If
							CommandManager.InvalidateRequerySuggested()
                        ElseIf .JobStartTime > cSPI.DateNullValue Then
                            g_FormDataSource.ElapsedTimeDisplay = SPICommon.RoundSeconds(updateTimer - .JobStartTime).ToString
                        Else
                            g_FormDataSource.ElapsedTimeDisplay = TimeSpan.Zero.ToString
                        End If

                        ' Commands re-evaluate only when JobStatus changes, not on every tick.
                        If oldJobObjStatus <> .JobStatus Then
                            oldJobObjStatus = .JobStatus
                            CommandManager.InvalidateRequerySuggested()
                        End If

                    End With

                End SyncLock
            Catch exSPI As SPIException
                g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

            Catch ex As Exception
                g_WPFThemes.DebugNotify(ex)

            Finally
                ' The guard is cleared in Finally, so an exception during one refresh does not
                ' block every later one.
                cSPI.SPI_RoutinePop(RoutineId)
                inUpdateFormDisplay = False

            End Try
        End If
	End Sub


    ''' <summary>
    ''' Restores the window size and maximized state from a per-user key, creating the key when it
    ''' is missing. A stored 0 or a missing value means nothing was saved, so the XAML size stays.
    ''' </summary>
    Private Sub RegistryValuesGet()

        Dim regKeyObj As RegistryKey = Nothing
        Dim RoutineId As Integer
        Dim regValue As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.RegistryValuesGet")

            ' Registry Settings
            regKeyObj = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusD", False)
            ' If the key cannot be opened or created, the error is raised and then reported by the
            ' outer Catch, and the window keeps its default size.
            If (regKeyObj Is Nothing) Then
                regKeyObj = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusD")
                If regKeyObj Is Nothing Then
                    cSPI.SPI_ErrAttach(ERRUNABLETOWRITEREGISTRYBECAUSE, SPI_Msg(msgs.msg2872_SwitchNotSupported) & cSPI.ProductRegBaseKeyWithVer & "\SyncStatusD")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            ' Forcing Normal first makes the saved height and width apply to the restored bounds.
            Me.WindowState = WindowState.Normal

            ' Bad or unreadable values are only logged. The outer Finally still closes the key.
            Try
                regValue = regKeyObj.GetValue("WinHeight", 0)
                If regValue > 0 Then Me.Height = regValue
                regValue = regKeyObj.GetValue("WinWidth", 0)
                If regValue > 0 Then Me.Width = regValue

                ' The window is fitted after the saved size is applied, so a size from a larger
                ' screen is pulled back onto the available area.
                WPFScreen.FitOntoScreen(Me)

                regValue = regKeyObj.GetValue("WinStateNum", 0)
                ' WindowState.Maximized has the value 2, which is what RegistryValuesSet writes
                ' through CInt. A saved Minimized value (1) is ignored, so the window never
                ' reopens minimized.
                If regValue = 2 Then Me.WindowState = WindowState.Maximized
            Catch ex As Exception
				SPI_AssertErrAttach(ex)
			End Try
        Catch ex As Exception
            SPI_AssertNotify(ex)

        Finally
            If Not (regKeyObj Is Nothing) Then
                regKeyObj.Close()
                regKeyObj = Nothing

            End If

            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub


    ''' <summary>
    ''' Saves the window geometry when the window closes.
    ''' </summary>
    Private Sub RegistryValuesSet()

        Dim regKeyObj As RegistryKey = Nothing
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.RegistryValuesSet")

            ' Registry Settings
            regKeyObj = Registry.CurrentUser.OpenSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusD", True)
            If (regKeyObj Is Nothing) Then
                regKeyObj = Registry.CurrentUser.CreateSubKey(cSPI.ProductRegBaseKeyWithVer & "\SyncStatusD")
                If regKeyObj Is Nothing Then
                    cSPI.SPI_ErrAttach(ERRUNABLETOWRITEREGISTRYBECAUSE, SPI_Msg(msgs.msg2872_SwitchNotSupported) & cSPI.ProductRegBaseKeyWithVer & "\SyncStatusD")
                    cSPI.MELRADEX_ErrRaise()
                End If
            End If

            ' Size is saved only in the Normal state, so maximized bounds never overwrite the
            ' remembered restored size. The state itself is always written.
            If Me.WindowState = WindowState.Normal Then
                regKeyObj.SetValue("WinHeight", CType(Me.Height, Integer))
                regKeyObj.SetValue("WinWidth", CType(Me.Width, Integer))
            End If
            regKeyObj.SetValue("WinStateNum", CInt(Me.WindowState))

        Catch ex As Exception
            SPI_AssertNotify(ex)

        Finally
            If Not (regKeyObj Is Nothing) Then
                regKeyObj.Close()
                regKeyObj = Nothing

            End If

            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It disables the timer under the shared lock, then blocks on
    ''' Dispatcher.Invoke while ProcessTimerEvent runs on the UI thread. The timer is re-enabled
    ''' only if that returns True, so at most one tick is being processed at any time.
    ''' </summary>
    Private Sub TimerElapsed_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_Timer.Elapsed

        Dim lockObj As Object = g_LockCurrentStatus
        SyncLock lockObj
            m_Timer.Enabled = False
        End SyncLock

        ' We must do our work on the UI-owning thread, for a couple of reasons but primarily because of Grid commit errors.
        If Me.Dispatcher.Invoke(Of Boolean)(Function() ProcessTimerEvent()) Then

            SyncLock lockObj
                ' The timer can be Nothing here if the window closed while the UI-thread work was
                ' running.
                If Not (m_Timer Is Nothing) Then
                    ' An interval other than 1000 means SetShortTimer shortened it. This tick
                    ' restores the one-second interval and leaves the timer in one-shot mode.
                    If m_Timer.Interval <> 1000 Then
                        ' Must set this flag back to true, or subsequent calls to Start will fail.
                        m_Timer.AutoReset = True
                        m_Timer.Interval = 1000

                        ' Turn off AutoRest so it just runs once per Start, to avoid reentrancy
                        m_Timer.AutoReset = False
                    End If

                    m_Timer.Enabled = True
                End If
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Brings the next refresh forward to 250 ms, for one tick only. It acts only while the timer
    ''' is armed at the normal interval, which means it is not mid-tick and not already shortened.
    ''' The following tick restores the 1000 ms interval.
    ''' </summary>
    Friend Sub SetShortTimer()

        Dim lockObj As Object = g_LockCurrentStatus

        SyncLock lockObj
            If (m_Timer.Enabled AndAlso m_Timer.Interval = 1000) Then
                m_Timer.Stop()

                ' Must set this flag back to true, or subsequent calls to Start will fail.
                m_Timer.AutoReset = True
                m_Timer.Interval = 250

                ' Turn off AutoRest so it just runs once per Start, to avoid reentrancy
                m_Timer.AutoReset = False

                m_Timer.Start()
            End If
        End SyncLock
    End Sub

    ' Return value indicates whether timer should be reset.
    Private Function ProcessTimerEvent() As Boolean

        ' Decides whether polling continues. It watches for completion, a job that never starts
        ' and a silent server, updates the elapsed time and refreshes the grids. The Finally block
        ' turns the two flags into the return value.
        Dim RoutineId As Integer
        Dim jobKilledDueToTimeout As Boolean
        Dim jobCompletedNormally As Boolean
        Dim jobStartTime As System.DateTime

        Try

            ' During closing, the tick counts as a kill, so the Finally block returns False and
            ' the timer is never re-armed.
            If cSPI.MELRADEX_TerminateProgram Then

                jobKilledDueToTimeout = True
                Exit Function
            End If

            ' Start and completion times are read under the lock. On completion, both tables are
            ' emptied and the pending-start stamp is cleared.
            SyncLock g_LockCurrentStatus
                jobStartTime = g_CurrentStatus.JobStatus.JobStartTime
                If g_CurrentStatus.JobStatus.JobCompletedTime > cSPI.DateNullValue Then
                    jobCompletedNormally = True
                    g_StartJobSent = cSPI.DateNullValue
                    m_GridDataTable.Clear()
                    m_GridLockTable.Clear()
                End If
            End SyncLock

            ' After completion, server connections are dropped on a background task after a 500 ms
            ' pause, so the UI thread never waits on the network.
            If jobCompletedNormally AndAlso Not StatusServer Is Nothing AndAlso StatusServer.StatusConnected Then
                Task.Factory.StartNew(
                    Sub()
                        cSPI.MELRADEX_Sleep(500)
                        StatusServer.DropConnections(False)
                    End Sub)
            End If

            ' A start request is pending. Seeing a real JobStartTime clears it. Otherwise, once
            ' more than five minutes pass outside debug mode with Stop visible, the job is
            ' aborted. A request sent 301 seconds ago gives 5.02 minutes and triggers the abort.
            If g_StartJobSent > cSPI.DateNullValue Then
                ' If we never received a job then timeout at 5 minutes.
                If g_CurrentStatus.JobStatus.JobStartTime > cSPI.DateNullValue Then
                    g_StartJobSent = cSPI.DateNullValue
                ElseIf (System.DateTime.UtcNow - g_StartJobSent).TotalMinutes > 5 AndAlso Not cSPI.DebugMode Then
                    If btnStopJob.Visibility <> System.Windows.Visibility.Collapsed Then
                        ' The Job Status Detail display is not configured on this machine - abort.
                        jobKilledDueToTimeout = True
                        cSPI.cSPILog.InsertMsg("The Job Package initialization timed out.")

                        ' This modal alert runs on the UI thread while the timer is disabled, so
                        ' ticks do not pile up behind it.
                        g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg5566_JobStartTimeout) & SPI_Msg(msgs.msg3835_MayCauseProblems), Me)

                        g_FormDataSource.Messages = SPI_Msg(msgs.msg4389_JobAbortAfter5Min) & SPI_Msg(msgs.msg3835_MayCauseProblems)
                        SyncLock g_LockCurrentStatus
                            g_CurrentStatus.JobStatus.JobCompletedTime = System.DateTime.UtcNow
                        End SyncLock
                        g_StartJobSent = cSPI.DateNullValue
                    End If

                End If
            Else
                ' When no start is pending, this branch detects silence. No contact from the
                ' server for over five minutes marks an unfinished job as completed, unless debug
                ' mode is on or Stop is hidden.
                SyncLock g_LockCurrentStatus
                    ' Check to see that we've heard from the Server in the last 5 minutes...
                    If (System.DateTime.UtcNow - g_LastPingTime).TotalMinutes > 5 AndAlso Not cSPI.DebugMode Then
                        If btnStopJob.Visibility <> System.Windows.Visibility.Collapsed AndAlso Not jobCompletedNormally Then
                            ' The Job Status Display isn't configured on this machine - not sure how we might have started the job!
                            jobKilledDueToTimeout = True
                            g_CurrentStatus.JobStatus.JobCompletedTime = System.DateTime.UtcNow
                            g_FormDataSource.Messages = SPI_Msg(msgs.msg3837_FiveMinTimeoutExpired) & SPI_Msg(msgs.msg3835_MayCauseProblems)
                        End If
                    End If
                End SyncLock

				' The running elapsed time is refreshed here as well, from the start time captured
				' under the lock at the top.
				If Not jobCompletedNormally AndAlso Not jobKilledDueToTimeout AndAlso jobStartTime > cSPI.DateNullValue Then
					Dim elapsedTime As TimeSpan
					elapsedTime = SPICommon.RoundSeconds(System.DateTime.UtcNow - jobStartTime)
					g_FormDataSource.ElapsedTimeDisplay = elapsedTime.ToString
				End If
			End If
			' The grids refresh on every tick, after the completion and timeout checks.
			UpdateFormDisplay()
		Catch ex As Exception
			' Errors are sent to the event log as warnings. The Finally block still decides
			' whether the timer continues.
			SPI_AssertErrAttach(ex)
			' Transmit error message to a place where it might gain somebody's attention.
			cSPI.MELRADEX_LogEvent(SPI_Msg(msgs.msg2357_UnresolvedError) & vbCrLf & SPIException.MELRADEX_ExceptionMessage(ex), EventLogEntryType.Warning)
		Finally
			' Check for Termination
			If jobKilledDueToTimeout OrElse jobCompletedNormally Then
                ' Completion or a kill returns False, which leaves the timer disabled for good.
                ProcessTimerEvent = False
            Else
                ProcessTimerEvent = True
            End If
        End Try
	End Function

#Region " Ribbon Menu Handlers "
	''' <summary>
	''' Sets every column in both grids to width 0 and then to Auto. Passing through 0 makes the
	''' Auto assignment a real change even for columns already set to Auto, so they re-measure.
	''' </summary>
	Private Sub btnResetGrid_Click(sender As Object, e As RoutedEventArgs)

		Dim RoutineId As Integer
		Dim col As GridViewColumn


		Try
			RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.btnResetGrid_Click")

			For Each col In DirectCast(Me.gridFiles, telerik.Windows.Controls.GridView.GridViewDataControl).Columns
				col.Width = New Telerik.Windows.Controls.GridViewLength(0)
				col.Width = Telerik.Windows.Controls.GridViewLength.Auto
			Next

			For Each col In DirectCast(Me.gridLockedFiles, telerik.Windows.Controls.GridView.GridViewDataControl).Columns
				col.Width = New Telerik.Windows.Controls.GridViewLength(0)
				col.Width = Telerik.Windows.Controls.GridViewLength.Auto
			Next
        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the user how to stop the job, and IgnoreRequest cancels. The request comes from
    ''' StopJobCommand with the chosen option, message and forever flag. A reply at Errmsg severity
    ''' or higher marks the job completed, so the timer winds down. Replies of lower severity are
    ''' shown in an alert.
    ''' </summary>
    Private Sub CmdStop_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.CmdStop_Executed")

            Dim waitBox As New StopJobPrompt
            waitBox.Owner = Me

            Dim msg As String = ""
            Dim userResp As SyncCancelChoices, isForever As Boolean

            userResp = waitBox.GetUserResponse(msg, isForever)
            If userResp = SyncCancelChoices.IgnoreRequest Then Return

            Dim commandReq As CommandRequest = StopJobCommand(userResp, msg, isForever)

            StatusServer.StatusSendCommand(commandReq)

            If Not commandReq.ExData Is Nothing Then
                With commandReq.ExData
                    g_FormDataSource.Messages = .Message

                    If .EventSeverity >= SPICommon.EventSeverity.Errmsg Then
                        SyncLock g_LockCurrentStatus
                            g_CurrentStatus.JobStatus.JobCompletedTime = System.DateTime.UtcNow
                        End SyncLock
                    Else
                        g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg4388_CantStartJob) & vbCrLf & .Message, Me)
                    End If
                End With
            End If

        Catch exSPI As SPIException
            g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
			cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

	''' <summary>
	''' Stop is enabled only after initialization, while the job has started and not completed, and
	''' when the NoTerminateAllowed flag is clear. The lock is taken because those fields change on
	''' another thread.
	''' </summary>
	Private Sub CmdStop_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
		SyncLock g_LockCurrentStatus
			e.CanExecute = (m_Initialized AndAlso g_CurrentStatus.JobStatus.JobCompletedTime = SPICommon.DateNullValue) AndAlso
				(g_CurrentStatus.JobStatus.JobStartTime > SPICommon.DateNullValue) AndAlso
				(g_CurrentStatus.Flags And SPIFileIOShared.StatusFlags.NoTerminateAllowed) = 0
		End SyncLock
	End Sub

    ''' <summary>
    ''' Opens the trace options dialog modally, owned by this window.
    ''' </summary>
    Private Sub CmdTrace_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.CmdTrace_Executed")

            Dim frmTrace As New TraceOptions
            frmTrace.Owner = Me
            frmTrace.ShowDialog()

        Catch exSPI As SPIException
            g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg3894_UnableToStartTrace) & SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

        Catch ex As Exception
            SPI_AssertNotify(ex, "Unable to send Start Trace request. ")

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

    ''' <summary>
    ''' Sends a ReScan request after the user confirms. For a multi-step file-system job, the prompt
    ''' names the current step, and the request carries that step's RelationId. Otherwise RelationId
    ''' stays 0.
    ''' </summary>
    Private Sub CmdForceScan_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)

        Dim RoutineId As Integer
        Dim commandReq As CommandRequest
        Dim retVal As Boolean

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.CmdForceScan_Executed")

            commandReq = New CommandRequest()
            With commandReq
                .CommandText = ""
                .CommandType = CommandTypes.ReScan
                .DBGuid = g_DBGuid
                .FolderId = 0
                .JobId = g_JobIdForJob
                .PermissionsGranted = 0
                .RelationId = 0
                .RequestorGroups = SecurityUserGroups
            End With

            If g_CurrentStatus.JobStatus.JobType <> SyncObjectTypes.FileSystem OrElse g_CurrentStatus.JobStatus.NumSteps <= 1 Then
                retVal = g_WPFThemes.DisplayConfirm(SPI_Msg(msgs.msg5567_ReScanRequestSent) & SPI_Msg(msgs.msg5568_ChangeMayRescanWait), Me)
            Else
                retVal = g_WPFThemes.DisplayConfirm(SPI_Msg(msgs.msg5569_ReScanWillApplyToCurrentStep) & SPI_Msg(msgs.msg5568_ChangeMayRescanWait), Me)
                ' We cancel this step only if the rescan request is appropriate (i.e. "Yes" on something data changes all cases, RelationId > 0 only case).
                SyncLock g_LockCurrentStatus
                    commandReq.RelationId = g_CurrentStatus.JobStatus.RelationId
                End SyncLock
            End If

            If retVal Then
                StatusServer.StatusSendCommand(commandReq)

                If (Not commandReq.ExData Is Nothing) Then
                    With commandReq.ExData
                        g_FormDataSource.Messages = .Message

                        ' An error reply marks the job completed only while Stop is visible. Any
                        ' other reply, including an error when Stop is hidden, is shown as a
                        ' rescan failure. A request with no reply confirms that it was sent.
                        If .EventSeverity >= SPICommon.EventSeverity.Errmsg AndAlso Me.btnStopJob.Visibility <> Visibility.Collapsed Then
                            SyncLock g_LockCurrentStatus
                                g_CurrentStatus.JobStatus.JobCompletedTime = System.DateTime.UtcNow
                            End SyncLock
                        Else
                            g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg5570_CantStartRescan) & vbCrLf & .Message, Me)
                        End If
                    End With
                Else
                    g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg5571_RescanRequestSent), Me)
                End If
            End If

        Catch exSPI As SPIException
            g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg5572_CantStartRescan) & SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

        Catch ex As Exception
            SPI_AssertNotify(ex, "Unable to send re-scan request. ")

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

	''' <summary>
	''' Launches the status executable and passes on the current logging setup as switches. For an
	''' active, open log in C:\Logs at Trivial detail, args are " &lt;switch&gt;P"C:\Logs"
	''' &lt;switch&gt;T &lt;switch&gt;TTB", where &lt;switch&gt; is the value of SPIStartSwitch.
	''' Each switch starts with a space.
	''' </summary>
	Private Sub CmdEntStatus_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
		Dim RoutineId As Integer
		Try
			RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.CmdEntStatus_Executed")

			Dim args As String = ""
			Dim strSyncStatusPath As String

			strSyncStatusPath = AppPath & "SyncStatus.exe"
			If Len(cSPI.cSPILog.LogFolder) > 0 Then
                args = args & " " & SPIStartSwitch & "P""" & cSPI.cSPILog.LogFolder & """"
            End If

            If cSPI.cSPILog.LogIsActive Then
                ' TW is passed when logging is active but the log file is not yet open; T is
                ' passed when it is already open.
                If Not cSPI.cSPILog.LogIsOpen Then
                    args = args & " " & SPIStartSwitch & "TW"
                Else
					args = args & " " & SPIStartSwitch & "T"
				End If
				' Trivial is tested first, so it wins when both detail bits are set.
				If (cSPI.cSPILog.DetailLevel And SPICommon.EventSeverity.Trivial) Then
					args = args & " " & SPIStartSwitch & "TTB"
				ElseIf (cSPI.cSPILog.DetailLevel And SPICommon.EventSeverity.ServiceComm) Then
					args = args & " " & SPIStartSwitch & "TTH"
				End If
			End If

			' Runs asynchronously, so this window does not wait for the status executable.
			cSyncCommon.AsyncShell(strSyncStatusPath & args)

		Catch exSPI As SPIException
			g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me)

		Finally
			cSPI.SPI_RoutinePop(RoutineId)

		End Try
	End Sub

	''' <summary>
	''' Opens the log for the current execution. Database connection details are copied from the
	''' status into the globals before the log is opened. The switch is X followed by the execution
	''' id, so id 42 gives " &lt;switch&gt;X42".
	''' </summary>
	Private Sub CmdJobLog_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
		Dim RoutineId As Integer = cSPI.SPI_RoutinePush("DetailDisplay.CmdJobLog_Executed")

		Try
			Dim execId As Integer

			SyncLock g_LockCurrentStatus
				execId = g_CurrentStatus.JobStatus.ExecId

				If (g_CurrentStatus.DBConnectInfo IsNot Nothing AndAlso execId <> 0) Then
					With g_CurrentStatus.DBConnectInfo
						g_JetPath = .JetPath
						g_SQLDBName = .SQLDBName
						g_SQLDBServerName = .SQLServerName
						g_SQLFailServer = If(.SQLFailServer IsNot Nothing, .SQLFailServer, "")
						g_Register1 = .Register1
						g_Register2 = .Register2
					End With
				End If
			End SyncLock

			' A zero execution id or missing connection info means there is no log to show, and
			' the user is told so.
			If execId = 0 OrElse g_CurrentStatus.DBConnectInfo Is Nothing Then
				g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg6480_NoDBLocations), Me)
				Return
			End If

			' Probably we can guarantee it is already dbName\Archive\Log, but conceivably the CfgRow's archive folder could be somewhere else...
			ShowJobLog(" " & SPIStartSwitch & "X" & execId)

		Catch exSPI As SPIException
			g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg6481_CantGetJobLog) & SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

		Catch ex As Exception
			SPI_AssertNotify(ex, SPI_Msg(msgs.msg6481_CantGetJobLog))

		Finally
			cSPI.SPI_RoutinePop(RoutineId)

		End Try
	End Sub

    ''' <summary>
    ''' Opens the same help topic as the ribbon's help request.
    ''' </summary>
    Private Sub CmdHelp_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        cSyncCommon.DisplayHelpTopic("201")
    End Sub

    ''' <summary>
    ''' Toggles freezing. Only the grid and elapsed-time refresh stops; the timer keeps checking for
    ''' completion and timeouts.
    ''' </summary>
    Private Sub CmdToggleFreeze_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.CmdToggleFreeze_Executed")
            m_FreezeDisplay = Not m_FreezeDisplay

            If m_FreezeDisplay Then
                lblFrozen.Visibility = System.Windows.Visibility.Visible
            Else
                lblFrozen.Visibility = System.Windows.Visibility.Collapsed
            End If

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub


    ''' <summary>
    ''' Fits the window again once layout is done, and hides the enterprise status button in the
    ''' folder-compare category.
    ''' </summary>
    Private Sub SyncStatusDetail_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.SyncStatusDetail_Loaded")

            ' As our last task, fit the window size onto the current available screen space so we don't wind up cut off.
            WPFScreen.FitOntoScreen(Me)

            If cSPI.ProductCategory = SPICommon.ProductCategories.scFolderCompare Then btnEntStatus.Visibility = Visibility.Collapsed
        Catch ex As System.Exception
            SPI_AssertNotify(ex)

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

#End Region

#Region " Grid Handlers "

    Private Sub gridFiles_RowLoaded(sender As Object, e As RowLoadedEventArgs) Handles gridFiles.RowLoaded

    End Sub

#End Region
    ''' <summary>
    ''' cSPI is created before InitializeComponent because the theme object, and every handler that
    ''' pushes routines, depend on it. The Initialized handler runs during InitializeComponent and
    ''' already uses it.
    ''' </summary>
    Public Sub New()

        ' cSPI must be initialized once and not freed until WM_CLOSE...
        cSPI = New SPICommon("SureSync", SPICommon.ProductIds.ProdSureSync,
            MELRADEX_ProductVersion,
            MELRADEX_AssemblyFileVersion,
            True,
            SPICommon.MELRADEXProgramIds.SyncStatusD)

        ' When this executable exists beside the application, the product name and id are switched
        ' before anything is logged or themed.
        If System.IO.File.Exists(AppPath & "MigratePro.exe") Then
            cSPI.ProductName = "MigratePro"
            cSPI.MELRADEX_ProductId = SPICommon.ProductIds.ProdMigratePro
        End If

        ' The theme helper needs cSPI and the running WPF Application, so it is created after cSPI
        ' and before any control is themed.
        g_WPFThemes = New GalbeTec.WPFTheme(cSPI, System.Windows.Application.Current)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        g_WPFThemes.SetRadGridviewTheme(Me.gridFiles)

		g_WPFThemes.SetRadGridviewTheme(Me.gridLockedFiles)
	End Sub

	''' <summary>
	''' The Start Trace menu item appears only when either Shift key is held as the options menu
	''' opens.
	''' </summary>
	Private Sub btnOptions_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOptions.Click
		Dim RoutineId As Integer
		Try
			RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.btnOptions_Click")
			If Keyboard.IsKeyDown(Key.LeftShift) OrElse Keyboard.IsKeyDown(Key.RightShift) Then
				MenuActionsStartTrace.Visibility = Windows.Visibility.Visible
			Else
				MenuActionsStartTrace.Visibility = Windows.Visibility.Collapsed
			End If
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me)

		Finally
			cSPI.SPI_RoutinePop(RoutineId)
		End Try
	End Sub

	Private Sub ribbonBar_HelpRequested(sender As System.Object, e As Telerik.Windows.RadRoutedEventArgs) Handles ribbonBar.HelpRequested
		cSyncCommon.DisplayHelpTopic("201")
	End Sub

	''' <summary>
	''' Handles both lock radio buttons. None removes the lock and blocked-user detail flags and
	''' empties the lock rows. Blocked adds Locks and removes BlockedUsers. The pane height is then
	''' adjusted, and the subscription is resent if a server exists.
	''' </summary>
	Private Sub chkShowLocks_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles radioLockNone.Checked, radioLockBlocked.Checked
		Dim RoutineId As Integer

		Try
			RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.chkShowLocks_Click")
			' Checked can fire while the XAML is still loading, before gridLockedFiles is
			' assigned, so the handler leaves early in that case.
			If gridLockedFiles Is Nothing Then Exit Sub

			With g_SubscriptionRequest
				If radioLockNone.IsChecked Then
					.DetailsNeeded = .DetailsNeeded And Not StatusDetailFlags.BlockedUsers And Not StatusDetailFlags.Locks
					' Rows.Clear removes the rows outright rather than marking them Deleted, so
					' the next refresh starts the lock table empty.
					Me.m_GridLockView.Table.Rows.Clear()
				ElseIf radioLockBlocked.IsChecked Then
					.DetailsNeeded = (.DetailsNeeded Or StatusDetailFlags.Locks) And Not StatusDetailFlags.BlockedUsers
				End If
			End With

			SetLockDisplayHeight()
			If Not StatusServer Is Nothing Then
				StatusServer.StatusSubscribe(g_SubscriptionRequest)
			End If

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me)

		Finally
			cSPI.SPI_RoutinePop(RoutineId)

		End Try
	End Sub

	''' <summary>
	''' Shows or hides the lock grid. The static savedHeight remembers the pane's last height above
	''' 30 pixels, so hiding shrinks the row to 24 pixels and showing it again returns to that
	''' height.
	''' </summary>
	Private Sub SetLockDisplayHeight()
		Static savedHeight As Double

		If gridLockedFiles Is Nothing Then Return

		If radioLockNone.IsChecked Then
			If gridPanes.RowDefinitions(2).ActualHeight > 30 Then savedHeight = gridPanes.RowDefinitions(2).ActualHeight

			gridPanes.RowDefinitions(2).Height = New System.Windows.GridLength(24, System.Windows.GridUnitType.Pixel)
			gridLockedFiles.Visibility = System.Windows.Visibility.Collapsed
		ElseIf radioLockBlocked.IsChecked Then
			gridLockedFiles.Visibility = System.Windows.Visibility.Visible
			' When no height was saved yet and the row is still a small fixed size, switching to
			' 1.2 star lets the lock pane share the space with the file grid.
			If savedHeight > 0 Then
				gridPanes.RowDefinitions(2).Height = New System.Windows.GridLength(savedHeight, System.Windows.GridUnitType.Pixel)
			Else
				If gridPanes.RowDefinitions(2).ActualHeight <= 30 Then
					If gridPanes.RowDefinitions(2).Height.IsAbsolute Then
						gridPanes.RowDefinitions(2).Height = New System.Windows.GridLength(1.2, System.Windows.GridUnitType.Star)
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Finds the lock row through the button's parent cell, whose DataContext is the row's
	''' DataRowView. It sends a ReleaseLock request for that row's LockId. Any reply data is shown
	''' as an unlock error, and a cast failure is caught and reported.
	''' </summary>
	Private Sub btnReleaseLock_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
		Dim RoutineId As Integer

		Try
			RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.btnReleaseLock_Click")

			Dim item As DBStatusDetail.LockStatusRow = DirectCast(DirectCast(DirectCast(sender, RadButton).Parent, GridViewCell).DataContext, System.Data.DataRowView).Row


			Dim commandReq As New CommandRequest

			With commandReq
				.CommandText = ""
				.CommandType = CommandTypes.ReleaseLock
				.DBGuid = g_DBGuid
				.FolderId = 0
				.JobId = g_JobIdForJob
				.LockId = item.LockId
				.PermissionsGranted = 0
				.RelationId = 0
				.RequestorGroups = SecurityUserGroups
			End With


            StatusServer.StatusSendCommand(commandReq)

            If (Not commandReq.ExData Is Nothing) Then
                With commandReq.ExData
                    g_WPFThemes.DisplayAlert(SPI_Msg(msgs.msg6232_ErrUnlocking) & vbCrLf & .Message, Me)
                End With
            End If

        Catch exSPI As SPIException
            g_WPFThemes.DisplayAlert(SPIException.MELRADEX_ExceptionMessage(exSPI), Me)

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

    ''' <summary>
    ''' Ignored until initialization is done. Index 0 clears the machine filter, and any other index
    ''' filters on the selected name before resubscribing.
    ''' </summary>
    Private Sub comboMachine_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles comboMachine.SelectionChanged

        Dim RoutineId As Integer

        If m_Initialized Then
            Try
                RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.comboMachine_SelectionChanged")
                ' A negative index, for example after the selected entry was removed, is reset to
                ' 0. That raises this event again, and the second pass does the resubscribe.
                If comboMachine.SelectedIndex < 0 Then
                    comboMachine.SelectedIndex = 0
                    Exit Sub
                End If

                If comboMachine.SelectedIndex <= 0 Then

                    g_SubscriptionRequest.ClientMachine = Nothing
                Else
                    g_SubscriptionRequest.ClientMachine = CStr(comboMachine.SelectedItem)
                End If

                If Not StatusServer Is Nothing Then StatusServer.StatusSubscribe(g_SubscriptionRequest)

			Catch ex As Exception
				g_WPFThemes.DebugNotify(ex, Me)

			Finally
				cSPI.SPI_RoutinePop(RoutineId)

			End Try
		End If
	End Sub

    ''' <summary>
    ''' Entry 0 is a fixed first entry and is never removed or moved. Names no longer reported are
    ''' removed from the end backwards, and new names are inserted in &lt; order after entry 0. For
    ''' example, adding "C" to [entry0, "B", "D"] stops at index 2 and gives [entry0, "B", "C",
    ''' "D"]. A name greater than all others ends the loop at Count and is appended.
    ''' </summary>
    Friend Sub UpdateClientMachineList(ClientMachines As List(Of String))

        For i As Integer = g_FormDataSource.EndpointClients.Count - 1 To 1 Step -1
            If Not ClientMachines.Contains(g_FormDataSource.EndpointClients(i)) Then g_FormDataSource.EndpointClients.RemoveAt(i)
        Next i

        For Each machineName As String In ClientMachines
            If Not g_FormDataSource.EndpointClients.Contains(machineName) Then
                Dim newIdx As Integer
                For newIdx = 1 To g_FormDataSource.EndpointClients.Count - 1
                    If machineName < g_FormDataSource.EndpointClients(newIdx) Then Exit For
                Next newIdx
                g_FormDataSource.EndpointClients.Insert(newIdx, machineName)
            End If
        Next machineName
    End Sub

    ''' <summary>
    ''' Opens the alerts window for this single job. It builds one schedule item from the current
    ''' status, with this server's name and the job package line as the schedule name.
    ''' </summary>
    Private Sub cmdAlerts_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush("DetailDisplay.cmdAlerts_Executed")
            e.Handled = True

            ' The watermark image is loaded from the application's own resources through a pack
            ' URI.
            Dim imageSrc As BitmapFrame = BitmapFrame.Create(New Uri("pack://application:,,,/SyncStatusD;component/Graphics/SureSync Watermark-128.png", UriKind.RelativeOrAbsolute))

            Dim mgr As New SPIAlertsDisplayLib.AlertsManager(cSPI, ServiceSet, SecurityUserGroups, imageSrc, g_WPFThemes)

            Dim wind As New SPIAlertsDisplayLib.AlertsWindow(Me.Icon, mgr)

            Dim itemList As New List(Of SPIAlertsDisplayLib.ScheduleListItem)

            Dim item As New SPIAlertsDisplayLib.ScheduleListItem
            item.DBGUID = g_DBGuid
            item.DBGUIDList = Nothing
            item.ExecId = g_CurrentStatus.JobStatus.ExecId
            item.JobStartTime = g_CurrentStatus.JobStatus.JobStartTime
            item.RuleSetId = Guid.Empty
            item.ScheduleId = g_CurrentStatus.ScheduleId
            item.JobKey = g_CurrentStatus.JobKey
            item.ScheduleName = g_FormDataSource.JobPackageLine
            item.ServerName = StatusServer.ComServerNameUpper

            itemList.Add(item)

            wind.DisplayWindow(StatusServer.ComServerNameUpper, g_CurrentStatus.ScheduleId, Guid.Empty, itemList)

        Catch ex As System.Exception
            g_WPFThemes.DebugNotify(ex, Me)

        Finally
            cSPI.SPI_RoutinePop(RoutineId)

        End Try
    End Sub

    ''' <summary>
    ''' Alerts are available after initialization unless the status has NoTerminateAllowed set.
    ''' Unlike Stop, they do not depend on the job having started.
    ''' </summary>
    Private Sub CmdAlerts_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        SyncLock g_LockCurrentStatus
            e.CanExecute = m_Initialized AndAlso (g_CurrentStatus.Flags And SPIFileIOShared.StatusFlags.NoTerminateAllowed) = 0
        End SyncLock
    End Sub

End Class
