' Runs the endpoint agent as a Windows service. The constructor creates the shared cSPI object and
' opens a log. OnStart turns the start arguments into trace settings, then builds the config, the
' service set, and the journal, file IO and status services in that order. OnStop or OnShutdown
' disposes them and clears cSPI. If another agent service exists on the local machine, OnStart
' returns before building anything, and a timer later stops this service. The trace fields are
' passed to the three services when they are constructed, so ProcessCommandLine must run before
' them.
Imports System
Imports System.Threading
Imports System.ServiceProcess
Imports DorleTra
Imports DorleTra.SPICommon
Imports SPIComConfigLib
Imports ZennoRio
Imports GalveZo
Imports LormeVio
Imports SPIComServiceSetLib
Imports AltaNix
Imports RalveTec
Imports SPIFileIOShared
Imports PelneVex
Imports System.Text
Imports System.Timers

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SyncEndpointAgent : Inherits ServiceBase

	Private Const ModuleName As String = "SyncEndpointAgent"
	Private m_Config As ServiceConfig

	Private m_FileJrnl As ZennoRio.MELRADEXFileJrnl
	Private m_FileIOService As FileIOService
	Private m_StatusService As LormeVio.MELRADEXStatus
	Private m_ServiceSet As ComServiceSet
	''' <summary>
	''' Created in OnStart right after the certificate step. OnStart returns before this point when
	''' the other agent is found, so the field can stay Nothing.
	''' </summary>
	Private WithEvents m_ServiceBus As RalveTec.ServiceBus

	''' <summary>
	''' The three RequestTypes fields and m_TraceRequestFlags are filled only by ProcessCommandLine.
	''' They are read when OnStart constructs the services, so changing them later has no effect on
	''' running services.
	''' </summary>
	Private m_TraceIOServices As RequestTrace.RequestTypes = RequestTrace.RequestTypes.None
	Private m_TraceJrnlServices As RequestTrace.RequestTypes = RequestTrace.RequestTypes.None
	Private m_TraceStatusServices As RequestTrace.RequestTypes = RequestTrace.RequestTypes.None
	Private m_TraceMemory As Boolean
	Private m_TraceRequestFlags As PelneVex.MELRADEXEnums.LogDetailLevels

	''' <summary>
	''' Enabled only on the early-exit path of OnStart, where it polls every 5000 ms until the
	''' service is stopped.
	''' </summary>
	Private WithEvents m_timer As New System.Timers.Timer

	Protected Overrides Sub OnStart(ByVal args As String())
		Dim RoutineId As Integer
		Try
			cSPI.LogTaskId = ModuleName
			' Asks the service control manager for 8000 ms more before the start is judged hung.
			' The Shadows wrapper below skips this on non-Windows platforms.
			RequestAdditionalTime(8000)
			If Len(System.Threading.Thread.CurrentThread.Name) = 0 Then
				System.Threading.Thread.CurrentThread.Name = "Service Thread"
			End If
			RoutineId = cSPI.SPI_RoutinePush("SyncEndpointAgent.OnStart", SPI_LogPriority.LowLevelTest)

			' The arguments are rejoined with spaces and split again by ProcessCommandLine, so a
			' single argument that contains spaces is treated as several options.
			Dim CmdOperands As String = Join(args, " ")
			ProcessCommandLine(CmdOperands)

			AutoLog = True

			'If the sureSync agent is installed, this service should shutdown
			Dim stopThisService As Boolean = False
			' Reading Status on a ServiceController whose service is not installed throws
			' InvalidOperationException. The empty Catch therefore means "not installed, carry
			' on", and reaching the InsertMsg line means the other service exists.
			Using sc = New ServiceController
				Try
					sc.MachineName = MachineName.LocalMachine.ComputerName
					sc.ServiceName = "SPIComService8"
					Dim status = sc.Status
					cSPI.cSPILog.InsertMsg("Stopping service because the SureSync agent will be used instead. ", True, True)
					stopThisService = True
					' m_FileJrnl is never created on this path, so the first Elapsed event finds
					' it Nothing and calls Stop. Stopping from inside OnStart would fail the start
					' instead.
					m_timer.Interval = 5000
					m_timer.Enabled = True
				Catch ex As Exception
				End Try
			End Using
			If stopThisService Then
				Exit Sub
			End If

			'Here is the list fo services to be started
			SPIServiceBase.CreateCert(cSPI)
			m_ServiceBus = New ServiceBus(cSPI)

			Dim cfg As New SPIComConfig(cSPI, ProductIds.Unknown)
			cfg.InitServiceConfig2(True, True)
			Dim cfgcmp As ComputerConfig = cfg.FindOrCreateComputerConfig(MachineName.LocalMachine.ComputerName)
			' The config only opens the log when the command line left it closed.
			' ProcessCommandLine calls LogStop when no service trace option was given, so in that
			' case the config decides.
			If cSPI.cSPILog.LogIsOpen = False Then
				With cfgcmp
					' The log is opened if any of the four enable bits is set. Each enable bit is
					' then paired with the next bit up. For example, flags &H5 have &H1 set and
					' &H2 clear, which gives LogStart(True, True, 0). Flags &H3 have both bits of
					' the only enabled pair set, which gives 1000. This mirrors the Service and
					' ServiceWrap choice in ProcessCommandLine.
					If (.ServiceConfigsFlags And (&H20000 _
								Or &H10 _
								Or &H4 _
								Or &H1)) <> &H0 Then
						' An existing log folder, such as one set by /P, takes precedence over the
						' configured trace path.
						If Len(cSPI.cSPILog.LogFolder) = 0 Then
							cSPI.cSPILog.LogFolder = .TracePath
						End If
						If ((.ServiceConfigsFlags And &H20000) <> &H0 AndAlso (.ServiceConfigsFlags And &H40000) = &H0) _
								OrElse ((.ServiceConfigsFlags And &H1) <> &H0 AndAlso (.ServiceConfigsFlags And &H2) = &H0) _
								OrElse ((.ServiceConfigsFlags And &H4) <> &H0 AndAlso (.ServiceConfigsFlags And &H8) = &H0) _
								OrElse ((.ServiceConfigsFlags And &H10) <> &H0 AndAlso (.ServiceConfigsFlags And &H20) = &H0) Then
							cSPI.cSPILog.LogStart(True, True, 0)
						Else
							cSPI.cSPILog.LogStart(True, True, 1000)
						End If
					End If
				End With
			End If

			m_ServiceSet = New ComServiceSet(cSPI, cfg)

			' The journal, file IO and status services all take m_ServiceSet, so it must be built
			' first. LogTaskId is reset after each constructor so that later OnStart log lines
			' carry this module's id, whatever the constructor left set.
			m_FileJrnl = New SPIFileJrnl(m_TraceJrnlServices, m_TraceRequestFlags, m_ServiceSet.clsSPIComConfig, cSPI.cSPILog.MemoryStatsActive, cSPI, m_ServiceSet)
			cSPI.LogTaskId = ModuleName
			m_FileIOService = New FileIOService(m_TraceIOServices, m_TraceRequestFlags, cSPI.cSPILog.MemoryStatsActive, cSPI, m_ServiceSet)
			cSPI.LogTaskId = ModuleName
			m_StatusService = New SPIStatus(m_TraceStatusServices, m_TraceRequestFlags, cSPI.cSPILog.MemoryStatsActive, _
																m_ServiceSet.clsSPIComConfig, cSPI, m_ServiceSet)
			cSPI.LogTaskId = ModuleName
		Catch e As Exception
			SPI_AssertNotify(e, "", "")
			' Any failure during start stops the service. OnStop may then dispose and clear cSPI,
			' which is why the Finally checks IsMELRADEXCommonInitialized before popping.
			Me.Stop()
		Finally
			' Stop (OnStop) may have disposed and cleared cSPI already.
			If IsMELRADEXCommonInitialized Then cSPI.SPI_RoutinePop(RoutineId)
		End Try
	End Sub

	Protected Overrides Sub OnStop()
		Dim RoutineId As Integer
		Try
			If IsMELRADEXCommonInitialized Then
				cSPI.LogTaskId = ModuleName
				RoutineId = cSPI.SPI_RoutinePush("SyncEndpointAgent.OnStop", SPI_LogPriority.LowLevelTest)
				' Raised before any service is disposed, so that worker code polling this flag can
				' begin winding down.
				cSPI.MELRADEX_TerminateProgram = True
			End If

			' Gives 20000 ms for disposal, which is longer than the start allowance.
			RequestAdditionalTime(20000)
			ExitCode = 0

			' The services are disposed in the reverse of their dependency order: the three
			' services first and m_ServiceSet last, because each was built on the service set.
			' Each reference is cleared so that a second teardown path skips it.
			If m_FileIOService Is Nothing = False Then
				m_FileIOService.Dispose()
				m_FileIOService = Nothing
			End If

			If m_FileJrnl Is Nothing = False Then
				m_FileJrnl.Dispose()
				m_FileJrnl = Nothing
			End If

			If m_StatusService Is Nothing = False Then
				m_StatusService.Dispose()
				m_StatusService = Nothing
			End If
			If m_ServiceSet Is Nothing = False Then
				m_ServiceSet.Dispose()
				m_ServiceSet = Nothing
			End If

		Catch e As Exception
			If IsMELRADEXCommonInitialized Then
				SPI_AssertErrAttach(e, "", "")
			End If
		Finally
			' cSPI is disposed and cleared here, so the IsMELRADEXCommonInitialized checks guard
			' against OnStop and OnShutdown both running.
			If IsMELRADEXCommonInitialized Then
				cSPI.SPI_RoutinePop(RoutineId)
				cSPI.Dispose()
				cSPI = Nothing
			End If
		End Try
	End Sub

	''' <summary>
	''' Returns True only when every option was recognised. Each token is split into a two-character
	''' option, uppercased, and the rest of the token up to the next space. For example, "/tJSW"
	''' gives option "/T" with parameter "JSW", which sets journal tracing to ServiceWrap. A bare
	''' "/T" gives parameter "", which is handled like "A". OnStart ignores the return value.
	''' </summary>
	Private Function ProcessCommandLine(ByVal CmdOperands As String) As Boolean
		Dim RoutineId As Integer
		Dim strGotcha As String
		Dim strParameter As String
		Dim strOption As String
		Dim strError As String = ""
		Dim sb As New StringBuilder(512)
		Dim savedCmdOperands As String = CmdOperands

		ProcessCommandLine = False
		Try
			RoutineId = cSPI.SPI_RoutinePush("SyncEndpointAgent.ProcessCommandLine", SPI_LogPriority.LowLevelTest)
			' The loop ends only when CmdOperands becomes empty, so each parse call has to consume
			' text from it.
			Do While Len(CmdOperands)
				strGotcha = Trim(cSPI.MELRADEX_ParseDelimitedString(CmdOperands, " "))
				If Len(strGotcha) Then
					strOption = UCase(Left(strGotcha, 2))
					If Len(strGotcha) > 2 Then
						strParameter = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(strGotcha, 3), " "))
					Else
						strParameter = ""
					End If
					Select Case strOption
						Case "/T"
							' For a single service, a later /T option overwrites the earlier
							' request type. The flag options are combined with Or, so they
							' accumulate.
							Select Case UCase(strParameter)
								Case "JS"
									Me.m_TraceJrnlServices = RequestTrace.RequestTypes.Service
								Case "JSW"
									Me.m_TraceJrnlServices = RequestTrace.RequestTypes.ServiceWrap
								Case "JJ"
									Me.m_TraceRequestFlags = m_TraceRequestFlags Or PelneVex.MELRADEXEnums.LogDetailLevels.TraceJournal

								Case "IS"
									Me.m_TraceIOServices = RequestTrace.RequestTypes.Service
								Case "ISW"
									Me.m_TraceIOServices = RequestTrace.RequestTypes.ServiceWrap

								Case "IJ"
									m_TraceRequestFlags = m_TraceRequestFlags Or PelneVex.MELRADEXEnums.LogDetailLevels.TraceIOSvc

								Case "SS"
									Me.m_TraceStatusServices = RequestTrace.RequestTypes.Service
								Case "SSW"
									Me.m_TraceStatusServices = RequestTrace.RequestTypes.ServiceWrap
								Case "A", ""
									Me.m_TraceJrnlServices = RequestTrace.RequestTypes.Service
									m_TraceIOServices = RequestTrace.RequestTypes.Service
									m_TraceStatusServices = RequestTrace.RequestTypes.Service
									m_TraceRequestFlags = m_TraceRequestFlags Or
										PelneVex.MELRADEXEnums.LogDetailLevels.TraceJournal Or
										PelneVex.MELRADEXEnums.LogDetailLevels.TraceIOSvc

								Case "AW"
									Me.m_TraceJrnlServices = RequestTrace.RequestTypes.ServiceWrap
									m_TraceIOServices = RequestTrace.RequestTypes.ServiceWrap
									m_TraceStatusServices = RequestTrace.RequestTypes.ServiceWrap
									m_TraceRequestFlags = m_TraceRequestFlags Or
										PelneVex.MELRADEXEnums.LogDetailLevels.TraceJournal Or
										PelneVex.MELRADEXEnums.LogDetailLevels.TraceIOSvc
								Case "M"
									cSPI.cSPILog.MemoryStatsStart()
									Me.m_TraceRequestFlags = m_TraceRequestFlags Or PelneVex.MELRADEXEnums.LogDetailLevels.Memory
								Case "D"
									Me.m_TraceRequestFlags = m_TraceRequestFlags Or PelneVex.MELRADEXEnums.LogDetailLevels.DebugTrace
								Case "S"
									Me.m_TraceRequestFlags = m_TraceRequestFlags Or PelneVex.MELRADEXEnums.LogDetailLevels.InternalStatus
								Case "TB" 'Transaction begin
									m_TraceRequestFlags = m_TraceRequestFlags Or
								PelneVex.MELRADEXEnums.LogDetailLevels.ClientIrp Or
								PelneVex.MELRADEXEnums.LogDetailLevels.TraceTransStarts Or
								PelneVex.MELRADEXEnums.LogDetailLevels.TraceTransStopped
								Case "TH" 'Halt
									m_TraceRequestFlags = m_TraceRequestFlags Or
								PelneVex.MELRADEXEnums.LogDetailLevels.TraceTransStarts Or
								PelneVex.MELRADEXEnums.LogDetailLevels.TraceTransStopped
								Case "TS" 'detail in Trace Stopped
									m_TraceRequestFlags = m_TraceRequestFlags Or PelneVex.MELRADEXEnums.LogDetailLevels.TraceTransStopped

								Case Else
									sb.Append(String.Format(SPI_Msg(2825), strOption, strParameter) & vbCrLf)
							End Select
						' strError holds the /P folder. Only the first /P is kept, and a repeated
						' /P adds a message instead.
						Case "/P" 'Log Folder
							If Len(strError) > 0 Then
								sb.Append(String.Format(SPI_Msg(2838), strOption))
								sb.Append(vbCrLf)
							Else
								strError = strParameter
							End If
						Case "/D" 'DebugMode
							cSPI.DebugMode = True
						Case "/M"
							If strParameter.ToUpper() = "T" Then
								cSPI.MELRADEXAppOptions = cSPI.MELRADEXAppOptions Or SPIAppOption.RunAsBackGroundService
							End If
						Case Else
							sb.Append(String.Format(SPI_Msg(2841), strGotcha))
							sb.Append(vbCrLf)
					End Select
				End If
			Loop

			' The folder is applied before any LogStart below, so the log opens there.
			If Len(strError) > 0 Then
				cSPI.cSPILog.LogFolder = strError
			End If
			' Service tracing for any of the three services wins over ServiceWrap and gives
			' LogStart with 0. ServiceWrap alone gives 1000. With neither, the log opened by the
			' constructor is stopped.
			If m_TraceIOServices = RequestTrace.RequestTypes.Service OrElse _
		m_TraceJrnlServices = RequestTrace.RequestTypes.Service OrElse _
		m_TraceStatusServices = RequestTrace.RequestTypes.Service Then
				cSPI.cSPILog.LogStart(True, True, 0)
			ElseIf m_TraceIOServices = RequestTrace.RequestTypes.ServiceWrap OrElse _
		m_TraceJrnlServices = RequestTrace.RequestTypes.ServiceWrap OrElse _
		m_TraceStatusServices = RequestTrace.RequestTypes.ServiceWrap Then
				cSPI.cSPILog.LogStart(True, True, 1000)
			Else
				cSPI.cSPILog.LogStop()
			End If
			cSPI.cSPILog.InsertMsg("Command Line: " & savedCmdOperands, True, True)
			' All collected option errors are reported in a single notification. The return value
			' stays False.
			If sb.Length > 0 Then
				Err.Clear()
				cSPI.SPI_DebugNotify(sb.ToString(), MsgBoxStyle.Exclamation, True)
			Else
				ProcessCommandLine = True
			End If
		Catch e As Exception
			SPI_AssertErrAttach(e, "", "")
			cSPI.SPI_DebugNotify("", MsgBoxStyle.Critical, False)
		Finally
		End Try
		cSPI.SPI_RoutinePop(RoutineId)

	End Function 'ProcessCommandLine

	''' <summary>
	''' Follows the same disposal order as OnStop, but only when cSPI is still alive. It clears cSPI
	''' in its Finally, so a later OnStop skips its cSPI calls.
	''' </summary>
	Protected Overrides Sub OnShutdown()
		MyBase.OnShutdown()
		Dim RoutineId As Integer

		If IsMELRADEXCommonInitialized Then
			Try
				cSPI.LogTaskId = ModuleName
				RoutineId = cSPI.SPI_RoutinePush("SyncEndpointAgent.OnShutdown", SPI_LogPriority.LowLevelTest)
				cSPI.MELRADEX_TerminateProgram = True

				If m_FileIOService Is Nothing = False Then
					m_FileIOService.Dispose()
					m_FileIOService = Nothing
				End If
				If m_FileJrnl Is Nothing = False Then
					m_FileJrnl.Dispose()
					m_FileJrnl = Nothing
				End If
				If m_StatusService Is Nothing = False Then
					m_StatusService.Dispose()
					m_StatusService = Nothing
				End If
			Catch e As Exception
				SPI_AssertErrAttach(e, "", "")
			Finally
				cSPI.SPI_RoutinePop(RoutineId)
				cSPI.Dispose()
				cSPI = Nothing
			End Try
		End If
	End Sub

	Sub New()
		MyBase.New()
		Dim RoutineId As Integer
		InitializeComponent()

		Try
			' cSPI must exist before OnStart runs, because OnStart and ProcessCommandLine use it
			' without checking.
			cSPI = New DorleTra.MELRADEXCommon("SyncEndpoint", ProductIds.SyncEndpoint, _
				MELRADEX_ProductVersion(), MELRADEX_AssemblyFileVersion(), False, SPIProgramIds.SyncEndpoint)

			cSPI.LogTaskId = ModuleName
			cSPI.cSPILog.StartFileNameWithDate = False
			cSPI.cSPILog.LogFileNamePrefix = cSPI.ProductTracePrefix & "EndpointAgent"
			' The log is opened at once, so that the constructor and argument parsing are
			' recorded. ProcessCommandLine may stop it again.
			cSPI.cSPILog.LogStart(True, True, 1000)

			RoutineId = cSPI.SPI_RoutinePush("SyncEndpointAgent.New", SPI_LogPriority.LowLevelTest)
			' Without this flag, OnShutdown would not be called at system shutdown.
			CanShutdown = True
			AddHandler TaskScheduler.UnobservedTaskException, AddressOf HandleUnobserveredTaskExceptions

		Catch e As Exception
			SPI_AssertNotify(e, "", "")

		Finally
			cSPI.SPI_RoutinePop(RoutineId)
		End Try
	End Sub

	''' <summary>
	''' The timer is disabled while the check runs, so that events do not overlap. It is enabled
	''' again only while the journal exists.
	''' </summary>
	Private Sub m_timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_timer.Elapsed
		' Stop this timer
		m_timer.Enabled = False
		'Is our service running...
		If Me.m_FileJrnl Is Nothing Then
			cSPI.cSPILog.InsertMsg("Requesting termination of this service since our service threads are not running. ", True, True)
			Me.Stop()
		Else
			m_timer.Enabled = True
		End If

	End Sub

	''' <summary>
	''' SetObserved marks the task exception as handled, so the runtime does not escalate it to a
	''' process crash. It is then logged as a warning, and the task traces are dumped.
	''' </summary>
	Private Sub HandleUnobserveredTaskExceptions(ByVal sender As Object, ByVal args As UnobservedTaskExceptionEventArgs)
		Try
			If IsMELRADEXCommonInitialized Then
				args.SetObserved()
				cSPI.MELRADEX_LogEvent($"UnobservedTaskException caught - {args.Exception}", EventLogEntryType.Warning, 0)

				cSPI.DumpWrapTracesForAllTasks()
			End If
		Catch ex As Exception
			'Ignore this since we are closing anyway or SPICommon is not initialized
		End Try
	End Sub


	'UserService overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' MyBase.Dispose runs in the Finally, so it still runs if disposing the components throws.
		Try
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	' The main entry point for the process
	<MTAThread()> _
	<System.Diagnostics.DebuggerNonUserCode()> _
	Shared Sub Main()
		' More than one NT Service may run within the same process. To add 
		' another service to this process, change the following line to 
		' create a second service object. For example,
		'
		'   Dim ServicesToRun() As System.ServiceProcess.ServiceBase = {New Service1, New MySecondUserService}
		'
		Dim ServicesToRun() As System.ServiceProcess.ServiceBase

		' NOTE: All other initialization code occurs in the OnStart() method
		' below.
		ServicesToRun = New System.ServiceProcess.ServiceBase() {New SyncEndpointAgent()}

		' Run blocks until every service in the array has stopped.
		System.ServiceProcess.ServiceBase.Run(ServicesToRun)
	End Sub

	' Mono's ServiceBase has no service control manager to ask for more time (it throws
	' NotImplementedException), so the request is made on Windows only.
	Private Shadows Sub RequestAdditionalTime(ByVal milliseconds As Integer)
		' RequestAdditionalTime is called only when the platform is Win32NT.
		If Environment.OSVersion.Platform = PlatformID.Win32NT Then MyBase.RequestAdditionalTime(milliseconds)
	End Sub

	'Required by the Service Component Designer
	Private components As System.ComponentModel.IContainer

	' NOTE: The following procedure is required by the Component Designer
	' It can be modified using the Component Designer.  Do not modify it
	' using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
		Me.ServiceName = ModuleName
	End Sub
End Class
