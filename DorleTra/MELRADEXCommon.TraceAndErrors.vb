Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports PelneVex
Imports PelneVex.MELRADEX_Enums

Partial Public Class MELRADEXCommon

#Region "PROCEDURES"

	Public Function MELRADEX_ByteCountToString(ByVal NumBytes As Decimal) As String
		Dim RetStr As String
		' 1073741824 is 2^30 and 1048576 is 2^20, so 1,572,864 gives "1.5MB" and 5000 gives "5KB".
		If NumBytes >= 1073741824D Then
			RetStr = String.Format("{0:n1}GB", NumBytes / 1073741824D)
		ElseIf NumBytes >= 1048576D Then
			RetStr = String.Format("{0:n1}MB", NumBytes / 1048576D)
		ElseIf NumBytes >= 1024D Then
			RetStr = String.Format("{0:n0}KB", NumBytes / 1024D)
		Else
			RetStr = String.Format("{0:n0}B", NumBytes)
		End If
		Return RetStr
	End Function

	Public Function MELRADEX_ByteCountToString(ByVal NumBytes As Long) As String
		Dim RetStr As String
		If NumBytes >= 1073741824L Then
			' VB's / divides in Double, so the fraction is kept for the n1 format.
			RetStr = String.Format("{0:n1}GB", NumBytes / 1073741824)
		ElseIf NumBytes >= 1048576L Then
			RetStr = String.Format("{0:n1}MB", NumBytes / 1048576)
		ElseIf NumBytes >= 1024L Then
			RetStr = String.Format("{0:n0}KB", NumBytes / 1024)
		Else
			RetStr = String.Format("{0:n0}B", NumBytes)
		End If
		Return RetStr
	End Function

	Public Function MELRADEX_TimerValue() As Double
		Return HighResTimer()
	End Function

	Public Shared Function HighResTimer() As Double
		Static Initialized As Boolean
		Static Frequency As Long
		Static Exists As Boolean
		Dim ThisTime As Long
		Static RolloverMS As Double
		Static LastTick As Integer

		If Not Initialized Then
			Initialized = True
			' Queried once per process. If no performance counter exists, every later call uses
			' the tick-count path.
			Exists = Stopwatch.IsHighResolution
			Frequency = Stopwatch.Frequency
		End If
		If Exists Then
			ThisTime = Stopwatch.GetTimestamp()
			' Multiplying by the Double 1000.0 before dividing keeps the math in floating point,
			' so the Long count cannot overflow and sub-millisecond precision is kept. For
			' example, 25,000,000 counts at 10,000,000 per second give 2500 ms.
			Return (ThisTime * 1000.0 / Frequency)
		Else
			'Since GetTickCount is only accurate to 15ms, maintain a rollover count which adds 2^32 ms every time the Tick rolls over.
			Dim NewTick As Integer = Environment.TickCount
			' A tick below the previous one means the counter wrapped, so 2^32 ms are carried into
			' RolloverMS. A wrap is only detected if the timer is read at least once per wrap
			' period.
			If NewTick < LastTick Then RolloverMS += 4294967296.0 'ms in 2^32 (49.7 days)
			Dim Milliseconds As Double = RolloverMS + NewTick
			LastTick = NewTick

			Return Milliseconds
		End If
	End Function

	''' <summary>
	''' Create a file with options: SharedRead, DeleteOnClose. If file already exists, then the open succeeds.
	''' </summary>
	''' <param name="Path">Path of the lock file.</param>
	''' <returns>File stream of the lock file.</returns>
	''' <remarks>Deleting the lock file before exiting or after deleting the file have no effect on the file lock.</remarks>
	Public Function MELRADEX_FileLockSet(ByVal Path As String) As FileStream
		Dim RetVal As FileStream = Nothing
		Dim StackLevels As Int32

		Try
			StackLevels = MELRADEXEnter("MELRADEXCommon.MELRADEX_FileLockSet")
			' FileShare.Read lets others read but refuses a second writer, so another open of this
			' path with write access fails with a sharing violation. DeleteOnClose has the OS
			' remove the file when the last handle closes, which also happens when the process
			' ends.
			RetVal = New FileStream(Path, FileMode.Create, FileAccess.ReadWrite, FileShare.Read, 16, FileOptions.DeleteOnClose)
			cMELRADEXLog.InsertMsg("MELRADEX_FileLockSet Locked Path=" & Path, True, True)
		Catch ex As DirectoryNotFoundException
			' DirectoryNotFoundException derives from IOException, so this Catch must stay ahead
			' of the IOException one.
			Dim ex1 As MELRADEXException
			ex1 = New MELRADEXException("", ex)
			If Not MELRADEX_MsgEnabled Then
				ex1.SetMessage("Unable to access lock folder. Path=" & Path)
			Else
				ex1.SetMessage(MELRADEX_Msg(eMsgID.MELRADEX_ServerKeyPath_4069_comment) & MELRADEX_Msg(eMsgID.MELRADEX_Directory_NotFound_3335_msg) & Path)
			End If
			ex1.EventCategory = EventCategory.NotFound
			ex1.EventSeverity = EventSeverity.Event_JobFail
			Throw ex1
		Catch ioex As IOException
			'SharingViolation is common if the client reboots and restarts the process before the lock file is removed by the OS. Resolve with 10-60 second pause.
			MELRADEX_ErrAttach(0, MELRADEX_Msg(eMsgID.MELRADEX_FileLocked_4104_msg) & Path, True, , , , , , ioex)
		Catch ex As Exception
			MELRADEX_ErrAttach(0, , , , , , , , ex)
			Throw
		Finally
			' Runs on every path, including the rethrow, so the stack entry pushed above is always
			' popped.
			MELRADEXExit(StackLevels)
		End Try

		' A sharing violation is recorded but not rethrown, so this returns Nothing and callers
		' must test for it.
		Return RetVal
	End Function

	''' <summary>If duration exceeds 1073741823 msec (12 days), then sleep 12 days.</summary>
	Public Sub MELRADEX_Sleep(ByVal Duration As Int32, Optional ByVal ReturnOnAnyEvent As Boolean = False)
		Dim EndTime As Double
		Dim TimeLeft As Int32

		' Negative durations return at once, and zero only pumps messages once.
		If Duration < 0 Then Exit Sub
		If Duration = 0 Then MELRADEX_DoEvents() : Exit Sub

		'Small durations (<=20 milliseconds) have a low percentage chance of returning early, so just spin the CPU with DoEvents.
		'Open Task Manager to view CPU resource utilization of this app while thread is sleeping to see the cost before using this for long CPU-intensive sleeps.
		If Duration <= 20 Then
			' Spinning keeps short waits from overshooting by a whole timer tick, at the cost of a
			' busy CPU.
			EndTime = HighResTimer() + Duration
			Do While HighResTimer() < EndTime
				MELRADEX_DoEvents()
			Loop
			Exit Sub
		End If

		'Large durations (>=21 milliseconds) suspend the CPU to conserve resources. CPU utilization is nearly 0 throughout the sleep duration.
		If Duration > 1073741823 Then Duration = 1073741823
		' Capping at 2^30 - 1 ms keeps the end time minus now within Int32 for the conversion
		' below.
		EndTime = HighResTimer() + Duration
		Do
			MELRADEX_DoEvents()
			' CType rounds to the nearest integer, so less than half a millisecond left counts as
			' done.
			TimeLeft = CType(EndTime - HighResTimer(), Int32)
			If TimeLeft <= 0 Then Exit Sub
			' Wakes on timeout or on any queued input. Without ReturnOnAnyEvent the loop pumps
			' messages and waits again for the rest of the time; with it, the first wake ends the
			' sleep.
			MsgWaitForMultipleObjectsEx(0, IntPtr.Zero, TimeLeft, QS_ALLINPUT, MWMO_ALERTABLE)
		Loop Until ReturnOnAnyEvent
	End Sub

	''' <summary>Sleep for Duration milliseconds. The part of the wait that is shorter than the minimum timer period is spent spinning with SleepEx(0).</summary>
	Public Shared Sub SleepHighRes(ByVal Duration As Double, Optional ByVal ReturnOnAnyEvent As Boolean = False)
		Static TimeCaps As TIMECAPS
		Dim EndTime As Double
		Dim LoopTimeLeft As Double
		Dim TimeLeft As Int32

		' PeriodMin 0 marks the caps as not yet read. A failed query falls back to 15 ms, so this
		' block does not run again.
		If TimeCaps.PeriodMin = 0 Then
			Dim RetCode As Int32 = timeGetDevCaps(TimeCaps, Marshal.SizeOf(TimeCaps))
			If RetCode <> 0 Then TimeCaps.PeriodMin = 15
			If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive() Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SleepHighRes RetCode={0}, TimeCaps.PeriodMin={1:n2}, TimeCaps.PeriodMax={2:n2}", RetCode, TimeCaps.PeriodMin, TimeCaps.PeriodMax), True, True)

		End If
		' Non-positive durations return without sleeping, but only after the caps have been read.
		If Duration <= 0 Then Exit Sub

		If Duration > 1073741823.0 Then Duration = 1073741823.0
		EndTime = HighResTimer() + Duration
		' SleepEx returns nonzero only when an alertable wait is cut short by a callback. With
		' ReturnOnAnyEvent that ends the sleep early; otherwise the wait is not alertable and the
		' loop runs to the end time.
		Do
			LoopTimeLeft = EndTime - HighResTimer()

			' With less than one timer period left, spin with SleepEx(0) so the end time is not
			' overshot by a tick.
			If LoopTimeLeft < TimeCaps.PeriodMin Then
				Do While HighResTimer() < EndTime
					SleepEx(0, True)
				Loop
				Exit Sub
			End If

			' With PeriodMin 15 and 100 ms left, the request is Int(100 - 22.5) = 77 ms. The loop
			' then re-measures and sleeps or spins for the rest.
			If TimeCaps.PeriodMin > 1 Then
				'PeriodMin Sleeps are 1.5*TimeCaps.PeriodMin, so reduce the sleep time so we will not oversleep
				TimeLeft = SleepEx(CType(Math.Max(0.0, Int(LoopTimeLeft - (TimeCaps.PeriodMin * 1.5))), Int32), ReturnOnAnyEvent)
			Else
				TimeLeft = SleepEx(CType(Int(LoopTimeLeft), Int32), ReturnOnAnyEvent)
			End If
		Loop Until ReturnOnAnyEvent AndAlso (TimeLeft <> 0)
	End Sub

	''' <summary>Sleep for random duration between inclusive range of Min and Max Duration</summary>
	Public Sub MELRADEX_SleepRandom(ByVal MinDuration As Int32, ByVal MaxDuration As Int32, Optional ByVal ReturnOnAnyEvent As Boolean = False)
		MELRADEX_Sleep(GetRandomNumber(MinDuration, MaxDuration), ReturnOnAnyEvent)
	End Sub

	Public Shared Function EnabledEventWait(ByVal EventItem As EventWaitHandle, Optional ByVal millisecondsTimeout As Int32 = System.Threading.Timeout.Infinite, Optional ByVal SleepMilliseconds As Int32 = 500) As Boolean
		Dim Started As Double

		' Short timeouts poll in quarters with a 15 ms floor, so 200 ms gives 50 ms slices and 40
		' ms gives 15 ms. Infinite (-1) also lands here and polls every 15 ms.
		If millisecondsTimeout < 500 Then SleepMilliseconds = millisecondsTimeout \ 4
		If SleepMilliseconds < 15 Then SleepMilliseconds = 15

		Started = HighResTimer()
		' Waiting in slices lets the thread pump messages between checks. The event is checked at
		' least once, and the total wait can exceed the timeout by up to one slice.
		Do
			If EventItem.WaitOne(SleepMilliseconds) Then
				Return True
			Else
				MELRADEX_DoEvents()
			End If
		Loop While millisecondsTimeout = System.Threading.Timeout.Infinite OrElse HighResTimer() < Started + millisecondsTimeout

		Return False
	End Function

	Public Shared Sub MELRADEX_DoEvents()
		' Only foreground threads outside the thread pool pump messages; other threads return
		' without doing anything.
		If Not Thread.CurrentThread.IsThreadPoolThread AndAlso Not Thread.CurrentThread.IsBackground Then
			Try
				Application.DoEvents()
			Catch ex As Exception
				'Swallow a rare instance of Error in ProcessMessagesInQueue (For i = 0 To GetCheckStackFunction().Length - 1), likely due to multiple threads/apps sharing queue.
			End Try
		End If
	End Sub
	''' <summary>Write to Windows Event Viewer.</summary>
	Public Sub MELRADEX_LogEvent(ByVal LogMessage As String, ByVal EventType As EventLogEntryType, Optional ByVal EventID As Int32 = 0)
		MELRADEX_LogEvent(LogMessage, True, EventType, EventID)
	End Sub

	''' <summary>
	''' Write to event log.
	''' </summary>
	''' <param name="LogMessage">Error message to be written to log.</param>
	''' <param name="EventType">Information, Error, Warning</param>
	''' <param name="EventID">Event ID</param>
	''' <remarks>
	''' Use Windows Event Viewer to look at event log that is written to by this routine.
	''' </remarks>
	Friend Sub MELRADEX_LogEvent(ByVal LogMessage As String, ByVal AllowTrace As Boolean, ByVal EventType As EventLogEntryType, Optional ByVal EventID As Int32 = 0)
		' Any failure while writing is swallowed, so logging never throws to the caller.
		Try
			' An empty source name is filled from the program name once and kept for later calls.
			If MELRADEX_LogEventAppName.Length = 0 Then MELRADEX_LogEventAppName = MELRADEX_ProgramName

			Using oLogEvent As New EventLog("Application")
				oLogEvent.Source = MELRADEX_LogEventAppName
				oLogEvent.MachineName = MELRADEX_GetComputerName()
				LogMessage = String.Format("{0} ({1}): ", MELRADEX_ProgramName, AssemblyVersion) & Environment.NewLine & LogMessage
				' EventID 0 means no ID, so the overload without one is used.
				If EventID <> 0 Then
					oLogEvent.WriteEntry(LogMessage, EventType, EventID)
					If AllowTrace Then cMELRADEXLog.InsertMsg("MELRADEX_LogEvent: EventType=" & EventType.ToString & ", EventId=" & CType(EventID, String) & ", Message=" & LogMessage, True, True)
				Else
					oLogEvent.WriteEntry(LogMessage, EventType)
					If AllowTrace Then cMELRADEXLog.InsertMsg("MELRADEX_LogEvent: EventType=" & EventType.ToString & ", Message=" & LogMessage, True, True)
				End If
			End Using
		Catch ex As Exception
			'swallow it
		End Try
	End Sub

	''' <summary>
	''' Add Routine name to procedure level list.
	''' Start the stopwatch which measures the time spent in the routine.
	''' Check for ForceTracing argument and enable procedure level trace.
	''' Returns ProgFlow.Count after pushing this entry, so MELRADEXExit can pop it and everything above it.
	''' </summary>
	Public Function MELRADEXEnter(ByVal RoutineName As String, Optional ByVal Trace As EnterExitTraceLevels = EnterExitTraceLevels.Normal) As Int32
		'm_TraceStack can be ON(True) or OFF(False) or SystemDefault(-2) or ForceTraceNext(0 or 1).
		'Teach function to supress trace on Normal entry so long as system is on and vice versa.
		Dim AllowTrace As Int32 = -2
		' Maps the trace level onto RoutinePush codes: 0 turns tracing off, ForceTracing turns it
		' on, and anything else passes -2 to inherit.
		If Trace = 0 Then
			AllowTrace = 0
		ElseIf Trace = EnterExitTraceLevels.ForceTracing Then
			AllowTrace = 1
		End If

		' The returned count is this entry's 1-based level. Pass it to MELRADEXExit so that this
		' entry and anything left above it are removed.
		Return MELRADEX_RoutinePush(RoutineName, AllowTrace)
	End Function

	''' <summary>
	''' Add Routine name to procedure level list.
	''' Start the stopwatch which measures the time spent in the routine.
	''' With the system default trace level, the new entry inherits the trace flag of the previous entry.
	''' </summary>
	Public Function MELRADEX_RoutinePush(ByVal RoutineName As String, Optional ByVal Trace As Int32 = -2) As Integer
		Dim ThreadInfo As ThreadStatus = CurrentThreadStatus	'The object that holds everything about this thread
		Dim NewEntry As New ProgFlowStackEntry
		With NewEntry
			.RoutineName = RoutineName
			.RoutineStartTime = HighResTimer()

			Select Case Trace
				Case -2
					'We are in a normally traced routine if this is the only thing on the stack.
					If ThreadInfo.ProgFlow.Count > 0 Then
						' The flag is inherited from the top entry whenever one exists. With an
						' empty stack, the new routine is always traced.
						.TraceStack = ThreadInfo.ProgFlow.Item(ThreadInfo.ProgFlow.Count - 1).TraceStack
					Else
						.TraceStack = True
					End If
				Case 0
					.TraceStack = False
				Case Else
					.TraceStack = True
			End Select

			If cMELRADEXLog.LogIsActive AndAlso .TraceStack Then cMELRADEXLog.InsertMsg("Enter " & RoutineName, True, True)
		End With
		ThreadInfo.ProgFlow.Add(NewEntry)
		Dim RetVal As Integer = ThreadInfo.ProgFlow.Count

		' The first cleanup runs seven minutes after the first push, then at most once per seven
		' minutes, and only when some routine is pushed.
		Static LastCleanUp As DateTime = DateTime.UtcNow.AddMinutes(7)
		If DateTime.UtcNow > LastCleanUp Then
			LastCleanUp = DateTime.UtcNow.AddMinutes(7)
			ReleaseInactiveThreads()
		End If

		Return RetVal
	End Function

	Public Property MELRADEX_TraceStack() As Boolean
		Get
			With CurrentThreadStatus
				If .ProgFlow.Count < 1 Then Return False
				Return .ProgFlow.Item(.ProgFlow.Count - 1).TraceStack
			End With
		End Get
		Set(ByVal Value As Boolean)
			With CurrentThreadStatus
				If .ProgFlow.Count < 1 Then Exit Property
				.ProgFlow.Item(.ProgFlow.Count - 1).TraceStack = Value
			End With
		End Set
	End Property

	''' <summary>
	''' Remove the routine pushed by MELRADEXEnter, and everything above it, from the procedure level stack.
	''' </summary>
	Public Sub MELRADEXExit(ByVal RoutinePushLevel As Int32)
		MELRADEX_RoutinePop(RoutinePushLevel)
	End Sub

	''' <summary>
	''' Remove the specified routine name from the procedure level stack.
	''' Lookup the time spent in the routine which was pushed to the stack.
	''' If method exit with normal flow, then will execute Exit subroutine, or will encounter Return statement.
	''' If method exit prematurely with Exceptions, or EndTask() with KillAllThreads, then this code does not always execute.
	''' </summary>
	Public Sub MELRADEX_RoutinePop(ByVal RoutinePushLevel As Int32)
		With CurrentThreadStatus
			If .ProgFlow.Count < 1 Then Exit Sub
			' A level above the current count means the entry was already removed, so nothing
			' happens. A level of 0 or less pops only the top entry.
			If RoutinePushLevel > 0 Then
				'If RoutinePushLevel is legit, then we will clean up the entire stack from here on up.
				If RoutinePushLevel > .ProgFlow.Count Then Exit Sub
			Else
				'If value is 0, then we will clean up just the last entry on the stack.
				RoutinePushLevel = .ProgFlow.Count
			End If
			Dim PoppedEntry As ProgFlowStackEntry = .ProgFlow.Item(RoutinePushLevel - 1)
			' Removes the entry and everything above it, clearing routines that skipped their
			' exit. For example, with 5 entries and level 3, RemoveRange(2, 3) drops entries 3 to
			' 5.
			.ProgFlow.RemoveRange(RoutinePushLevel - 1, .ProgFlow.Count - RoutinePushLevel + 1)

			If cMELRADEXLog.LogIsActive Then
				With PoppedEntry
					If .TraceStack Then
						Dim Duration As Double = HighResTimer() - .RoutineStartTime
						' Durations over two seconds print as a TimeSpan such as 00:00:02.5000000;
						' shorter ones print as milliseconds such as 12.345ms.
						If Duration > 2000 Then
							cMELRADEXLog.InsertMsg("Exit  " & .RoutineName & " Dur=" & TimeSpan.FromMilliseconds(Duration).ToString(), True, True)
						Else
							cMELRADEXLog.InsertMsg("Exit  " & .RoutineName & " Dur=" & Duration.ToString("n3") & "ms", True, True)
						End If
					End If
				End With
			End If
		End With
	End Sub

	Public ReadOnly Property MELRADEX_StackEntries() As Int32
		Get
			Return CurrentThreadStatus.ProgFlow.Count
		End Get
	End Property

	Public ReadOnly Property MELRADEX_RoutineStartTime() As Double
		Get
			With CurrentThreadStatus
				' With an empty stack the current time is returned, so an elapsed time measured
				' from it is about zero.
				If .ProgFlow.Count < 1 Then Return HighResTimer()
				Return .ProgFlow.Item(.ProgFlow.Count - 1).RoutineStartTime
			End With
		End Get
	End Property
	''' <summary>Returns True if all routines exited fully, otherwise returns False if some code is still waiting to return.</summary>
	Public Function MELRADEX_VerifyEmptyRoutineTrace() As Boolean
		Return (CurrentThreadStatus.ProgFlow.Count < 1)
	End Function

	Public Function MELRADEX_DumpRoutineTrace() As String
		Dim Result As String = ""
		With CurrentThreadStatus
			If .ProgFlow.Count > 0 Then
				Dim n As Int32
				' Prepending while walking down from the top lists the oldest entry first, so
				' entries A, B, C give "A, B, C".
				For n = .ProgFlow.Count - 1 To 0 Step -1
					Result = ", " & .ProgFlow.Item(n).RoutineName & Result
				Next n
				If Left(Result, 2) = ", " Then Result = Right(Result, Len(Result) - 2)
			End If
		End With
		Return Result
	End Function
	Public Sub MELRADEX_DebugNotify(ByVal ex As Exception, Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
		MELRADEX_ErrAttach(0, OptMsg, True, False, -1, False, , , ex)
		If TypeOf ex Is MELRADEXException Then
			Dim SPIex As MELRADEXException = CType(ex, MELRADEXException)
			' The first matching Case wins, so Warning and Exception get Exclamation even if their
			' values are below 30. Other severities of 30 or more keep the passed icon.
			Select Case SPIex.EventSeverity
				Case EventSeverity.Event_Warning, EventSeverity.Event_Exception
					OptIcon = MsgBoxStyle.Exclamation
				Case Is < EventSeverity.Event_Exception
					OptIcon = MsgBoxStyle.Information
			End Select
		End If
		' The error was already attached above, so the other overload is told not to attach it
		' again.
		MELRADEX_DebugNotify("", OptIcon, False)
	End Sub

	''' <summary>
	''' Notify the user of the current error and count it.
	''' </summary>
	''' <param name="OptMsg">Text of the error message.</param>
	''' <param name="OptIcon">Type of error message: vbCritical, vbExclamation, vbInformation</param>
	''' <remarks>Too many critical errors or warnings set MELRADEX_TerminateProgram.</remarks>
	Public Sub MELRADEX_DebugNotify(Optional ByVal OptMsg As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical, Optional ByVal CallErrAttach As Boolean = True)
		Dim ErrMsg As String = ""
		Dim MsgCaption As String = ""

		If CallErrAttach Then
			MELRADEX_ErrAttach(0, OptMsg)
		Else
			ErrMsg = OptMsg
		End If

		Select Case OptIcon
			Case MsgBoxStyle.Critical
				MELRADEX_ErrorCountCritical += 1
				If MELRADEX_ErrorCountCritical >= MELRADEX_ErrorCountMaxCritical Then
					MELRADEX_TerminateProgram = True
				End If
			Case MsgBoxStyle.Exclamation
				MELRADEX_ErrorCountWarnings += 1
				If MELRADEX_ErrorCountWarnings >= MELRADEX_ErrorCountMaxWarnings Then
					MELRADEX_TerminateProgram = True
				End If
			Case MsgBoxStyle.Information
				MELRADEX_ErrClear()
			Case Else
				' Unrecognised icons are treated as Critical for counting, caption and display.
				OptIcon = MsgBoxStyle.Critical
				MELRADEX_ErrorCountCritical += 1
				If MELRADEX_ErrorCountCritical >= MELRADEX_ErrorCountMaxCritical Then
					MELRADEX_TerminateProgram = True
				End If
		End Select

		If OptIcon = MsgBoxStyle.Critical Then
			If Not MELRADEX_MsgEnabled Then
				ErrMsg &= "An internal application error has occurred. " & Environment.NewLine & Environment.NewLine
				MsgCaption = m_ProductName & " " & m_ProductVersion & " Application Error: " & m_ProgramName
			Else
				ErrMsg &= MELRADEX_Msg(eMsgID.MELRADEX_InternalEAppErrorOccurred_3955_msg) & Environment.NewLine & Environment.NewLine
				MsgCaption = m_ProductName & " " & m_ProductVersion & " " & MELRADEX_Msg(eMsgID.MELRADEX_Error_3676_msg) & m_ProgramName
			End If
		End If

		If Not (MELRADEXErr_Number = 0) Then
			If MELRADEXErr_Number > 0 Then
				ErrMsg &= "Error Number: " & MELRADEXErr_Number.ToString & Environment.NewLine
			ElseIf MELRADEXErr_Number < 0 Then
				' Negative numbers hold negated API codes, so -5 is shown as "Error Number: 5 0x5"
				' followed by the decoded text.
				ErrMsg &= String.Format("Error Number: {0} 0x{0:x} {1}", -MELRADEXErr_Number, DecodeAPIError(-MELRADEXErr_Number)) & Environment.NewLine
			End If
		End If
		If (Len(MELRADEXErr_Description) <> 0) Then
			ErrMsg &= MELRADEXErr_Description & Environment.NewLine & Environment.NewLine
		End If
		If (Len(MELRADEXErr_Source) <> 0) Then
			ErrMsg &= "Error StackTrace: " & MELRADEXErr_Source & Environment.NewLine
		End If

		' The thread's error is copied before the message box and put back after it, so anything
		' recorded while the box is open does not replace it.
		Dim ThreadException As MELRADEXException = MELRADEX_ThreadException.Clone
		MELRADEXMsgBox(ErrMsg, OptIcon, MsgCaption, MsgBoxResult.Cancel)
		MELRADEX_ThreadException = ThreadException

		If Not cMELRADEXLog.LogIsOpen() Then cMELRADEXLog.DumpWrapTrace(False)
	End Sub

	''' <summary>Decode API Error Code.</summary>
	''' <returns>Error message string.</returns>
	Public Shared Function DecodeAPIError(ByVal APIErrorCode As Int32) As String
		Dim RetStr As String = ""
		Dim StackLevels As Int32, RetVal As Int32

		Try
			StackLevels = cMELRADEX.MELRADEXEnter("MELRADEXCommon." & Reflection.MethodBase.GetCurrentMethod().Name)

			Dim sBuffer As New StringBuilder(4096)
			' Only the low 16 bits are decoded, so a value such as &H80070002 becomes 2.
			APIErrorCode = Math.Abs(APIErrorCode And &HFFFF)
			' Zero decodes to an empty string; Exit Try still runs the Finally.
			If APIErrorCode = 0 Then Exit Try

			' 12003 must stay ahead of the 12000 To 12999 range, which would otherwise catch it.
			Select Case APIErrorCode
				Case 12003    'an extended error was returned, get the extended error text
					RetVal = sBuffer.Capacity
					' The leading newline separates the response text and becomes a space at the
					' end.
					sBuffer.Append(Environment.NewLine)
					Err.Clear()
					If InternetGetLastResponseInfo(0, sBuffer, RetVal) = 0 Then
						If Marshal.GetLastWin32Error = 122 Then	'ERROR_INSUFFICIENT_BUFFER
							sBuffer.Capacity = RetVal + 2
							'Call the API again to get the extended error text
							RetVal = sBuffer.Capacity
							If InternetGetLastResponseInfo(0, sBuffer, RetVal) = 0 Then
							End If
						End If
					End If
				Case 12000 To 12999   'load wininet.dll and use FormatMessage to get the message text.
					' WinINet messages live in wininet.dll, not the system table. GetModuleHandle
					' finds the module only if the process has already loaded it.
					Dim dllModule As IntPtr = GetModuleHandle("wininet.dll")
					If dllModule <> IntPtr.Zero Then
						RetVal = FormatMessageFromHandle(6144, dllModule, APIErrorCode, 0, sBuffer, sBuffer.Capacity, Nothing)
					Else
						sBuffer.Append("(Cannot decode error because cannot load wininet.dll. ")
					End If
				Case 1208
					sBuffer.Append(MELRADEX_GetNetError())
				Case Else
					RetVal = FormatMessageFromHandle(FORMAT_MESSAGE_FROM_SYSTEM, IntPtr.Zero, APIErrorCode, 0, sBuffer, sBuffer.Capacity, Nothing)
			End Select

			' Newlines become spaces so the result fits on one line.
			RetStr = Trim(Replace(sBuffer.ToString, Environment.NewLine, " "))
		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex, "", "")
			RetStr = "(Unable to decode API Error Code.) "
		Finally
			cMELRADEX.MELRADEXExit(StackLevels)
		End Try

		Return RetStr
	End Function

	Private Shared Function MELRADEX_GetNetError() As String
		Dim RetStr As String = ""
		Dim msg As New StringBuilder(2048)
		Dim provider As New StringBuilder(256)
		Dim NetErrorCode As Int32

		' An empty string is returned when the provider error cannot be read.
		If WNetGetLastError(NetErrorCode, msg, msg.Capacity, provider, provider.Capacity) = 0 Then
			RetStr = String.Format(" Provider={0}, ProviderError={1} 0x{1:x}, {2}", provider.ToString(), NetErrorCode, msg.ToString())
		End If

		Return RetStr
	End Function

	Public Sub MELRADEX_ErrClear()
		CurrentThreadStatus.ThreadException = New MELRADEXException(Me, "", False, 0)
		Err.Clear()
	End Sub

	''' <summary>Attaches Error Info to either errMain or errSub</summary>
	''' <param name="Number">=APIerr.ErrNumber, set propErrNumber=APIerr.ErrNumber.</param>
	''' <param name="Desc">Use only if sprintf not available to substitute %s in prototype for System.Err.Description. CAUTION: VB Err.Description is not reliable BECAUSE it is the last string defined for that error number and not the one you defined here.</param>
	''' <param name="ClearIt">System.Err.Clear as soon as you can from within error proc.</param>
	''' <remarks>May be problem if VB error works but API error should be ignored</remarks>
	Public Sub MELRADEX_ErrAttach(Optional ByVal Number As Int32 = 0, Optional ByVal Desc As String = "", Optional ByVal ClearIt As Boolean = True,
													 Optional ByVal RaiseIt As Boolean = False, Optional ByVal DLLErrorCode As Int32 = -1, Optional ByVal AddToSaved As Boolean = False,
													 Optional ByVal EventSeverity As EventSeverity = EventSeverity.Event_None,
													 Optional ByVal EventCategory As EventCategory = EventCategory.None,
													 Optional ByVal Exception As System.Exception = Nothing,
													 Optional ByVal Suffix As String = "")
		' -1 means no DLL code. A DLL code is stored negated, so 5 becomes -5, and only when
		' Number is 0.
		If DLLErrorCode <> -1 AndAlso Number = 0 Then Number = -Math.Abs(DLLErrorCode)

		If Not AddToSaved Then
			' An exception with no severity is recorded as an Exception-category warning.
			If Not (Exception Is Nothing) AndAlso EventSeverity = 0 Then
				EventSeverity = EventSeverity.Event_Warning
				EventCategory = EventCategory.Exception
			End If

			' An existing MELRADEXException becomes the thread error as is; Number, Desc and
			' Suffix are not applied to it.
			If Not (Exception Is Nothing) AndAlso TypeOf Exception Is MELRADEXException Then
				MELRADEX_ThreadException = CType(Exception, MELRADEXException)
				If cMELRADEXLog.LogIsActive Then
					Dim LogMsg As String = MELRADEX_ThreadException.ToString()
					' Process statistics are added only for severity 50 or more and skipped when
					' the message already carries them. Below that severity nothing is logged
					' here.
					If (CType(MELRADEX_ThreadException.EventSeverity, Int32) >= 50) And Not MELRADEX_ThreadException.Message.Contains("Threads=") Then
						Dim prc As Process = Process.GetCurrentProcess()
						LogMsg &= Environment.NewLine & String.Format("Threads={0:n0}, HandleCount={1:n0}, PrivateMemorySize={2}, WorkingSet={3}", prc.Threads.Count, prc.HandleCount, FormatByteCount(prc.PrivateMemorySize64, False, False, False), FormatByteCount(prc.WorkingSet64, False, False, False))
						cMELRADEXLog.InsertMsg(LogMsg, True, True)
					End If
				End If
				If RaiseIt Then
					Throw MELRADEX_ThreadException
				End If
			Else
				Dim ex As New MELRADEXException(Me, True, Exception, Number, Desc, EventSeverity, EventCategory, Suffix)
				MELRADEX_ThreadException = ex
				If RaiseIt Then
					Throw ex
				End If
			End If
		Else
			With MELRADEX_ThreadException
				' AddToSaved appends to the thread's current error instead of replacing it.
				.AddNew(Exception, Number, Desc, EventSeverity, EventCategory, Suffix)
				If RaiseIt Then Throw MELRADEX_ThreadException
			End With
		End If
	End Sub

	''' <summary>
	''' Raise the error saved for the current thread.
	''' </summary>
	''' <remarks>Might make more sense to have error code range from intMELRADEX_APIRange to intMELRADEX_APIRange+65535, but I cannot get .ErrNumber property set correct when err.raise number is negative</remarks>
	Public Sub MELRADEX_ErrRaise()
		With CurrentThreadStatus
			With .ThreadException
				' A zero number becomes 1010, so the raised error is never numbered 0.
				If .ErrNumber = 0 Then .ErrNumber = 1010
				If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("Raising error #{0}: {1}; StackTrace={2}", .ErrNumber, MELRADEXException.MELRADEX_ExceptionMessage(CurrentThreadStatus.ThreadException), .StackTrace), True, True)
			End With
			Throw .ThreadException
		End With
	End Sub

	''' <summary>
	''' Convert an API error code to a Visual Basic error code then raise the error.
	''' </summary>
	''' <param name="Number">DLL API error code.</param>
	''' <param name="DescPrefix">String prepended to decoded DLL error message.</param>
	''' <param name="DescSuffix">String appended to decoded DLL error message.</param>
	Public Sub MELRADEX_ApiRaise(ByVal Number As Int32, Optional ByVal DescPrefix As String = "", Optional ByVal DescSuffix As String = "", Optional ByVal ForceError As Boolean = True)
		Dim ErrDescription As String
		Dim ErrNumber As Int32

		' Number 0 is turned into -1 before decoding. A nonzero Number whose low 16 bits are zero
		' yields 0, and ForceError then chooses between raising 1005 and returning quietly.
		If Not (Number = 0) Then ErrNumber = Math.Abs(Number) And &HFFFF Else ErrNumber = -1
		ErrDescription = DecodeAPIError(ErrNumber)
		If ErrNumber = 0 Then
			If ForceError Then
				ErrNumber = 1005
			Else
				Exit Sub
			End If
		Else
			' Negated to follow the rule that negative error numbers are API codes.
			ErrNumber = -ErrNumber
		End If
		If Not (Len(DescPrefix) = 0) Then ErrDescription = Trim(DescPrefix & " " & ErrDescription)
		If Not (Len(DescSuffix) = 0) Then ErrDescription = Trim(ErrDescription & " " & DescSuffix)
		If Len(ErrDescription) = 0 Then ErrDescription = "Unknown error."
		If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg(String.Format("Raising error #{0}: {1}", CStr(ErrNumber), ErrDescription), True, True)
		Throw New MELRADEXException(Me, ErrDescription, ErrNumber)
	End Sub

	Public Function MELRADEX_StringFromObj(ByVal ObjVal As Object) As String
		' Nothing and DBNull both read as an empty string.
		If ObjVal Is Nothing Then
			Return ""
		ElseIf IsDBNull(ObjVal) Then
			Return ""
		Else
			Return CType(ObjVal, String)
		End If
	End Function

	Public Function MELRADEX_GetAppPath(Optional ByVal UNC As Boolean = True) As String
		Try
			' The path is cached on the first call and UNC is applied only then, so later calls
			' return the cached form whatever UNC is.
			If Len(m_AppPath) > 0 Then Exit Try
			If Len(m_AppPath) = 0 Then
				m_AppPath = MELRADEX_BackslashAtEnd(Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName), "\")
			End If
			If UNC Then m_AppPath = MELRADEX_UNCPath(m_AppPath)
		Catch ex As Exception
			MELRADEX_ErrAttach(0, "", True, False, -1, False, , , ex)
			Throw
		End Try
		Return m_AppPath
	End Function

	''' <summary>
	''' Convert a DateTime to a number of seconds for storing as a duration.
	''' </summary>
	''' <remarks>
	''' Code the solution to run quickly and be independent of the DB server's value for DateTime.MinValue.
	''' </remarks>
	Public Function MELRADEX_DBDuration(ByVal DateVal As DateTime) As Double
		' Dates before 1900 count from DateTime.MinValue. From 1/1 to 1/3/1900 they count from
		' 1/1/1900, so 1/1/1900 01:30 gives 5400. After 2000 only the time of day counts.
		' Everything else counts from 1/3/1900, so 1/5/1900 00:00:10 gives 172810.
		If DateVal < #1/1/1900# Then
			Return DateVal.Subtract(DateTime.MinValue).TotalSeconds '== (DateVal - DateTime.MinValue).TotalSeconds
		ElseIf DateVal < #1/3/1900# Then
			Return DateVal.Subtract(#1/1/1900#).TotalSeconds '== (DateVal - #1/1/1900#).TotalSeconds
		ElseIf DateVal > #1/1/2000# Then
			Return DateVal.TimeOfDay.TotalSeconds
		Else
			Return DateVal.Subtract(#1/3/1900#).TotalSeconds '== (DateVal - #1/3/1900#).TotalSeconds)
		End If
	End Function

	Public Function MELRADEX_MarshalString(ByVal ptrString As IntPtr, Optional ByVal NumCharacters As Int32 = -1) As String
		Dim lpString As String
		' A negative count reads up to the first null, and 0 returns "" without reading the
		' pointer. Otherwise one trailing null is dropped.
		If NumCharacters < 0 Then
			lpString = Marshal.PtrToStringUni(ptrString)
		ElseIf NumCharacters = 0 Then
			Return ""
		Else
			lpString = Marshal.PtrToStringUni(ptrString, NumCharacters)
			If lpString.EndsWith(vbNullChar) Then
				lpString = Mid(lpString, 1, Len(lpString) - 1)
			End If
		End If
		Return lpString
	End Function

	Public Function MELRADEX_MarshalMultiString(ByVal ptrBuffer As IntPtr, ByVal BufferSize As Int32) As String()
		Dim Start As Int32, FoundAt As Int32
		Dim lpString As String = Marshal.PtrToStringUni(ptrBuffer, BufferSize \ 2)
		Dim StringArray As String() = New String(-1) {}
		' Start is 1-based for InStr and Mid. An empty string (two nulls in a row) or no further
		' null ends the list, so "ab\0cd\0\0" gives {"ab", "cd"}.
		Start = 1
		Do While Start < BufferSize \ 2
			FoundAt = InStr(Start, lpString, vbNullChar)
			If FoundAt = Start Then Exit Do
			If FoundAt <= 0 Then Exit Do
			ReDim Preserve StringArray(UBound(StringArray) + 1)
			StringArray(UBound(StringArray)) = Mid(lpString, Start, FoundAt - Start)
			Start = FoundAt + 1
		Loop
		Dim RetVal(StringArray.Length - 1) As String
		Array.Copy(StringArray, RetVal, StringArray.Length)
		Return RetVal
	End Function

	''' <summary>Format a string array for display.</summary>
	Public Function MELRADEX_DisplayArray(ByVal StringArray() As String, Optional ByVal SingleLine As Boolean = False) As String
		Return DisplayArray(StringArray, SingleLine)
	End Function
#End Region

End Class
