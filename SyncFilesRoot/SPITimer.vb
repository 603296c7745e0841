' Wraps a System.Timers.Timer as a one-shot timer whose Elapsed event goes to one of two handlers,
' chosen at construction. Alarm timers call cSyncWatch.SPIAlarm_Alarm with their AlarmType, while
' progress timers call cProgress.StatusTimer_Elapsed and then restart themselves. Callers set
' AlarmType or EventType and an Interval, then call StartTimer; StopTimer halts the timer and
' raises a shared cancel flag that keeps a running progress callback from restarting it. Each
' handler skips its work when the program is terminating or cProgress is Nothing, and otherwise
' ends by flushing buffered log lines and calling cSPI.ThreadRelease.
Imports System.Threading
Imports System.Timers

Namespace SyncFilesRoot
Friend Class SPITimer : Implements IDisposable

    Private Const ModuleName As String = "SPITimer"

    Private m_Timer As New System.Timers.Timer

    Private m_AlarmType As SyncWatch.EnumTimerAlarms
    Private m_EventType As Progress.EnumTimers
    Private m_TimerType As TimerTypes
    ''' <summary>
    ''' Set by StopTimer and cleared at the start of each Elapsed handler, so only a StopTimer call
    ''' made while TimerFired runs its callback stops the restart.
    ''' </summary>
    Private m_CancelTimer As Boolean

    ''' <summary>
    ''' TimerType picks the Elapsed handler, and an Interval of 0 leaves the timer's own default
    ''' interval in place (100 ms for System.Timers.Timer).
    ''' </summary>
    Public Sub New(Optional ByVal Interval As Double = 0, Optional ByVal TimerType As TimerTypes = TimerTypes.SyncWatchAlarm)
        Dim lSPIEnteredFuncID As Integer

        Try

            lSPIEnteredFuncID = cSPI.SPIEnter(String.Format("{0}.New Interval={1}, TimerType={2}", ModuleName, Interval, TimerType.ToString), SPIBase.EnterExitTraceLevels.Brief)

            m_Timer.Enabled = False
            ' AutoReset ends up False on every path, so each Start raises Elapsed once; progress
            ' timers repeat only because TimerFired restarts them.
            m_Timer.AutoReset = False

            If TimerType = TimerTypes.SyncWatchAlarm Then
                AddHandler m_Timer.Elapsed, AddressOf AlarmFired
            Else
                ' m_TimerType is assigned only here, so alarm timers keep the default 0, which
                ' equals SyncWatchAlarm; Dispose reads it to choose which handler to unhook.
                m_TimerType = TimerType
                m_Timer.AutoReset = False
                AddHandler m_Timer.Elapsed, AddressOf TimerFired
            End If

            If Interval > 0 Then

                m_Timer.AutoReset = True
                m_Timer.Interval = Interval
                m_Timer.AutoReset = False
            End If

        Finally
            cSPI.SPIExit(lSPIEnteredFuncID)
        End Try

    End Sub


    Public Property AlarmType() As SyncWatch.EnumTimerAlarms
        Get
            Return m_AlarmType
        End Get

        Set(ByVal value As SyncWatch.EnumTimerAlarms)
            m_Timer.AutoReset = False
            m_AlarmType = value
            cSPI.cSPILog.InsertMsg("SPITimer AlarmType set to " & value.ToString, True, True)
        End Set
    End Property

    Public Property EventType() As Progress.EnumTimers
        Get
            Return m_EventType
        End Get

        Set(ByVal value As Progress.EnumTimers)
            m_EventType = value
            cSPI.cSPILog.InsertMsg("SPITimer EventType set to " & value.ToString, True, True)
        End Set
    End Property

    Public Property Interval() As Double
        Get
            If m_Timer Is Nothing Then
                Return 0
            Else
                Return m_Timer.Interval
            End If
        End Get

        Set(ByVal Value As Double)
            If Not m_Timer Is Nothing Then
                ' Values under 15 ms are raised to 15, so setting 5 stores 15, and the log line
                ' records the adjusted value.
                If Value < 15 Then Value = 15
                m_Timer.AutoReset = True
                m_Timer.Interval = Value
                m_Timer.AutoReset = False
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(ModuleName & String.Format(" EventType={0}, AlarmType={1}, Interval set to {2}", m_EventType.ToString, m_AlarmType.ToString, Value), True, True)
                End If
            End If
        End Set

    End Property

    Public ReadOnly Property Enabled() As Boolean
        Get
            If m_Timer Is Nothing Then
                Return False
            Else
                Return m_Timer.Enabled
            End If
        End Get
    End Property

    Public Enum TimerTypes
        SyncWatchAlarm = 0
        SyncProgressTimer = 2
    End Enum


    ''' <summary>
    ''' A running timer is stopped first, so its countdown restarts from now instead of keeping the
    ''' old expiry.
    ''' </summary>
    Public Sub StartTimer(Optional ByVal Interval As Double = 0)
        If Not m_Timer Is Nothing Then

            If m_Timer.Enabled Then m_Timer.Stop()

        End If

        ' During termination, or before cProgress exists, the timer is left stopped.
        If cSPI.MELRADEX_TerminateProgram Then Return
        If cProgress Is Nothing Then Return

        ' Clamps to 15 through Integer.MaxValue ms, the largest interval System.Timers.Timer
        ' accepts; StartTimer(5) runs at 15 ms, while StartTimer() or StartTimer(0) keeps the
        ' current Interval, read back only for the log line.
        If Interval > 0 Then
            If Interval < 15 Then
                Interval = 15
            ElseIf Interval > Integer.MaxValue Then
                Interval = Integer.MaxValue
            End If
            m_Timer.AutoReset = True
            m_Timer.Interval = Interval
            m_Timer.AutoReset = False
        Else
            Interval = m_Timer.Interval
        End If

        m_Timer.Start()

        ' The logged expiry is the local clock plus the interval, e.g. 15 ms after Now for a 15 ms
        ' timer.
        If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(ModuleName & String.Format("Timer Started for EventType={0}, AlarmType={1}" &
                vbCrLf & "Interval={2:n0}, ExpireTime.ToLocalTime={3:HH:mm:ss.fff}", m_EventType.ToString, m_AlarmType.ToString, Interval, Now.AddMilliseconds(Interval)), True, True)

    End Sub

    Public Sub StopTimer()
        If Not m_Timer Is Nothing Then
            ' Set even when the timer isn't enabled, because TimerFired stops the timer before its
            ' callback; the flag is what keeps a running progress callback from restarting it.
            m_CancelTimer = True
            If m_Timer.Enabled Then
                If Not m_Timer Is Nothing Then m_Timer.Stop()
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(ModuleName & String.Format(" Timer Stopped for EventType={0}, AlarmType={1}", m_EventType.ToString, m_AlarmType.ToString), True, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The handler never restarts the timer, so an alarm fires once per StartTimer.
    ''' </summary>
    Private Sub AlarmFired(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        m_CancelTimer = False
        If Not m_Timer Is Nothing Then

            If cSPI.MELRADEX_TerminateProgram Then Return
            If cProgress Is Nothing Then
                Return
            End If

            m_Timer.Enabled = False

            ' A thread's Name can be set only once, so it is named only while still unnamed.
            If Threading.Thread.CurrentThread.Name Is Nothing Then
                Threading.Thread.CurrentThread.Name = m_AlarmType.ToString
            End If

            If Not cSyncWatch Is Nothing Then
                cSyncWatch.SPIAlarm_Alarm(Me, m_AlarmType)
            End If

            ' Runs even when cSyncWatch is Nothing, so the log flush and thread release happen
            ' after every alarm that passes the checks above.
            cSPI.cSPILog.FlushBufferedLines()

            cSPI.ThreadRelease()
        End If

    End Sub


    Private Sub TimerFired(ByVal sender As Object, ByVal e As ElapsedEventArgs)

        m_CancelTimer = False

        If Not m_Timer Is Nothing Then

            If cSPI.MELRADEX_TerminateProgram Then Return
            If cProgress Is Nothing Then Return

            If m_Timer.Enabled Then m_Timer.Stop()

            If Not cProgress Is Nothing Then

                If Threading.Thread.CurrentThread.Name Is Nothing Then
                    Threading.Thread.CurrentThread.Name = "SPITimer for Progress"
                End If

                cProgress.StatusTimer_Elapsed(Me)
                ' Checked again after the callback, because it may have called StopTimer, or
                ' termination may have begun while it ran.
                If Not m_CancelTimer AndAlso Not cSPI.MELRADEX_TerminateProgram AndAlso Not cProgress Is Nothing Then
                    m_Timer.Start()
                End If
            End If

            cSPI.cSPILog.FlushBufferedLines()
            cSPI.ThreadRelease()

        End If


    End Sub
    ''' <summary>
    ''' Makes every Dispose call after the first do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim lSPIEnteredFuncID As Integer

        ' Only Dispose(True) releases the timer; Dispose(False) just marks the object disposed.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    lSPIEnteredFuncID = cSPI.SPIEnter("SPITimer.Dispose", SPIBase.EnterExitTraceLevels.Brief)
                    If Not m_Timer Is Nothing Then
                        m_Timer.Stop()
                        If m_TimerType = TimerTypes.SyncWatchAlarm Then
                            RemoveHandler m_Timer.Elapsed, AddressOf AlarmFired
                        Else
                            AddHandler m_Timer.Elapsed, AddressOf TimerFired
                            RemoveHandler m_Timer.Elapsed, AddressOf TimerFired
                        End If
                        ' m_Timer becomes Nothing afterward, and the Nothing checks in Interval,
                        ' Enabled, StopTimer and both handlers then treat the object as stopped.
                        m_Timer.Dispose()
                        m_Timer = Nothing
                    End If
                Catch ex As Exception
                    SPI_AssertNotify(ex, "", "")
                Finally
                    cSPI.SPIExit(lSPIEnteredFuncID)
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
