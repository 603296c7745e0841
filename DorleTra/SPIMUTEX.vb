' Wraps a System.Threading.Mutex so that one thread can take it more than once, and writes a log
' line on each wait, acquisition, timeout and release. Every WaitOne overload has three phases. It
' first checks under SyncLock whether the calling thread already holds the mutex, and if so only
' raises the nest count. Otherwise it tries and, if needed, blocks on the underlying mutex outside
' the SyncLock. It then records ownership under the SyncLock. ReleaseMutex lowers the count and
' frees the underlying mutex only when the count reaches zero. MELRADEXMutexWait takes a mutex in
' its constructor and releases it in Dispose, so a Using block bounds the hold.
Imports System.Threading
Imports MELRADEXCommonSource.cMELRADEX

Public Class MELRADEXMutexTraced
  Implements IDisposable

  ''' <summary>
  ''' The single-argument constructor keeps this unnamed, unowned instance, and the other
  ''' constructors replace it. The same object is the SyncLock target that guards the nest level,
  ''' owner thread and lock id across all methods.
  ''' </summary>
  Private m_Mutex As New Mutex() ' only to avoid warnings
  ''' <summary>
  ''' Timer value taken at the outermost acquisition. ReleaseMutex subtracts it from the current
  ''' timer value and reads the difference as milliseconds for the logged hold duration.
  ''' </summary>
  Private m_LockStartTime As Double
  Private m_MutexName As String
  ''' <summary>
  ''' Raised once per outermost acquisition, so every log line of one hold, including nested levels,
  ''' carries the same id. The first hold gets id 1.
  ''' </summary>
  Private m_LockId As Long
  ''' <summary>
  ''' Number of acquisitions the owning thread has not yet released; 0 means the wrapper holds
  ''' nothing. A thread that calls WaitOne twice reaches 2 and must call ReleaseMutex twice before
  ''' the underlying mutex is freed.
  ''' </summary>
  Private m_NestLevel As Int32
  ''' <summary>
  ''' ManagedThreadId of the holder, reset to 0 on the final release. Together with m_NestLevel &gt;
  ''' 0, it decides whether a WaitOne call is a re-entry.
  ''' </summary>
  Private m_MutexThreadId As Int32
  ''' <summary>
  ''' When True, AddCaller appends a stack frame to each log line.
  ''' </summary>
  Private _DisplayCaller As Boolean

  ''' <summary>
  ''' MutexName only labels the log text; the underlying mutex is the field's default instance.
  ''' </summary>
  Public Sub New(ByVal MutexName As String)
    m_MutexName = MutexName
  End Sub

  Public Sub New(ByVal MutexName As String, ByVal initiallyOwned As Boolean)
    m_MutexName = MutexName
    m_Mutex = New Mutex(initiallyOwned)
  End Sub

  ''' <summary>
  ''' The name argument becomes the underlying Mutex's system name, which is separate from
  ''' MutexName, the label used in log lines.
  ''' </summary>
  Public Sub New(ByVal MutexName As String, ByVal initiallyOwned As Boolean, ByVal name As String)
    m_MutexName = MutexName
    m_Mutex = New Mutex(initiallyOwned, name)
  End Sub

  ''' <summary>
  ''' createdNew is ByRef, so the caller receives the value set by the Mutex constructor.
  ''' </summary>
  Public Sub New(ByVal MutexName As String, ByVal initiallyOwned As Boolean, ByVal name As String, ByRef createdNew As Boolean)
    m_MutexName = MutexName
    m_Mutex = New Mutex(initiallyOwned, name, createdNew)
  End Sub

  Public Sub New(ByVal MutexName As String, ByVal initiallyOwned As Boolean, ByVal name As String, ByRef createdNew As Boolean, ByVal mutexSecurity As System.Security.AccessControl.MutexSecurity)
    m_MutexName = MutexName
    m_Mutex = New Mutex(initiallyOwned, name, createdNew, mutexSecurity)
  End Sub

  Public Property MutexName() As String
    Get
      Return m_MutexName
    End Get
    Set(ByVal value As String)
      m_MutexName = value
    End Set
  End Property

  Public Property DisplayCaller() As Boolean
    Get
      Return _DisplayCaller
    End Get
    Set(ByVal value As Boolean)
      _DisplayCaller = value
    End Set
  End Property

  ''' <summary>
  ''' Reads and writes the handle of the wrapped mutex directly, bypassing the nest and owner
  ''' bookkeeping.
  ''' </summary>
  Public Property SafeWaitHandle() As Microsoft.Win32.SafeHandles.SafeWaitHandle
    Get
      Return m_Mutex.SafeWaitHandle
    End Get
    Set(ByVal value As Microsoft.Win32.SafeHandles.SafeWaitHandle)
      m_Mutex.SafeWaitHandle = value
    End Set
  End Property

  ''' <summary>
  ''' Returns an empty string when DisplayCaller is False; otherwise returns ", " followed by the
  ''' frame that MELRADEXCommon.StackFrame reports at depth 3.
  ''' </summary>
  Private Function AddCaller() As String
    Dim caller As String
    If DisplayCaller Then
      caller = ", " & MELRADEXCommon.StackFrame(True, 3)
      ' When the lock was taken or released through MELRADEXMutexWait, the frame one step further
      ' out is used, so the log shows the code that opened the scope rather than the helper.
      If caller.Contains("MELRADEXMutexWait") Then
        caller = ", " & MELRADEXCommon.StackFrame(True, 4)
      End If
    Else
      caller = ""
    End If
    Return caller
  End Function

  ''' <summary>
  ''' Must be called once for every successful WaitOne. The log line shows the hold duration on the
  ''' outermost release and the level before decrement on inner ones. For example, at level 2 it
  ''' logs NestLevel=2, drops to 1 and keeps the mutex. The next call logs the duration, drops to 0,
  ''' clears the owner and frees the underlying mutex.
  ''' </summary>
  Public Sub ReleaseMutex()
    SyncLock m_Mutex
      If m_NestLevel = 1 Then
        Dim LockDuration As TimeSpan = TimeSpan.FromMilliseconds(MELRADEX_TimerValue() - m_LockStartTime)
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Releasing Mutex {0}, LockId={1:n0}, LockDuration={2:g}", m_MutexName, m_LockId, LockDuration) & AddCaller(), True, True)
        End If
      Else
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Releasing Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) & AddCaller(), True, True)
        End If
      End If
      m_NestLevel -= 1
      ' The owner id is cleared in the same locked step that reaches zero, so no thread can pass
      ' the re-entry check against a stale owner. Per Mutex rules, the underlying release must run
      ' on the thread that acquired it.
      If m_NestLevel = 0 Then
        m_MutexThreadId = 0
        m_Mutex.ReleaseMutex()
      End If
    End SyncLock

  End Sub

  ''' <summary>
  ''' Waits without a limit and always returns True. The blocking wait sits between the two SyncLock
  ''' blocks because holding the lock while blocked would keep the owner out of ReleaseMutex's
  ''' SyncLock, and the mutex could never be freed.
  ''' </summary>
  Public Function WaitOne() As Boolean

    Dim callerThreadId As Int32 = System.Threading.Thread.CurrentThread.ManagedThreadId

    Dim waitTime As Double

    SyncLock m_Mutex

      If m_NestLevel > 0 AndAlso m_MutexThreadId = callerThreadId Then
        ' This allows the same thread to wait more than once
        m_NestLevel += 1
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) & AddCaller(), True, True)
        End If
        Return True
      End If
    End SyncLock

    waitTime = 0
    ' The zero-wait probe lets an uncontended acquisition skip the "Waiting" line and leaves
    ' waitTime at 0, so the acquisition log reports LockWait as 0.
    If Not m_Mutex.WaitOne(0) Then
      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) & AddCaller(), True, True)
      End If
      waitTime = MELRADEX_TimerValue()
      m_Mutex.WaitOne()
    End If

    SyncLock m_Mutex
      RecordOwnership(callerThreadId)
      If cMELRADEXLog.LogIsActive Then
        ' LockWait is the timer difference since just before the blocking wait. If the lock was
        ' taken at once, waitTime is still 0 and the value logged is 0.
        cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2:n2}ms, NestLevel={3:n0}", m_MutexName, m_LockId,
             If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime), m_NestLevel) & AddCaller(), True, True)
      End If
    End SyncLock

    Return True
  End Function

  ''' <summary>
  ''' Records the caller as the owner once the underlying mutex is taken; called under
  ''' SyncLock m_Mutex. Only the outermost acquisition starts a new LockId and hold timer; nested
  ''' levels share them.
  ''' </summary>
  Private Sub RecordOwnership(ByVal callerThreadId As Int32)
    m_MutexThreadId = callerThreadId
    m_NestLevel += 1
    If m_NestLevel = 1 Then
      ' Only a fresh hold gets a new id and start time. For example, when m_NestLevel goes from 0
      ' to 1, the id moves from 4 to 5; later nested levels leave both unchanged.
      m_LockId += 1
      m_LockStartTime = MELRADEX_TimerValue()
    End If
  End Sub

  ''' <summary>
  ''' Single try on the underlying mutex; on success records ownership like the other waits.
  ''' </summary>
  Private Function WaitZero(ByVal callerThreadId As Int32) As Boolean
    ' The try runs outside the SyncLock, the same order the blocking overloads use.
    If Not m_Mutex.WaitOne(0) Then Return False
    SyncLock m_Mutex
      RecordOwnership(callerThreadId)
    End SyncLock
    Return True
  End Function

  ''' <summary>
  ''' Returns False on timeout and leaves the nest level, owner and lock id unchanged. For example,
  ''' with a 500 ms timeout under contention, it logs "Waiting", blocks up to 500 ms, then either
  ''' records ownership or logs "Timed out" and returns False. A value of -1 is not 0, so it takes
  ''' the blocking path, which WaitHandle treats as an infinite wait.
  ''' </summary>
  Public Function WaitOne(ByVal millisecondsTimeout As Integer) As Boolean

    Dim callerThreadId As Int32 = System.Threading.Thread.CurrentThread.ManagedThreadId

    SyncLock m_Mutex
      If m_NestLevel > 0 AndAlso callerThreadId = m_MutexThreadId Then
        ' This allows the same thread to wait more than once
        m_NestLevel += 1
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) & AddCaller(), True, True)
        End If
        Return True
      End If
    End SyncLock

    ' A zero timeout tries the underlying mutex once and writes no log entries.
    If millisecondsTimeout = 0 Then
      Return WaitZero(callerThreadId)
    End If

    Dim waitTime As Double = 0
    Dim Inited As Boolean

    ' An immediate success skips the "Waiting" line and the wait timer.
    If m_Mutex.WaitOne(0) Then
      Inited = True
    Else
      Inited = False

      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) & AddCaller(), True, True)
      End If
      waitTime = MELRADEX_TimerValue()
      Inited = m_Mutex.WaitOne(millisecondsTimeout)
    End If

    If Inited Then
      SyncLock m_Mutex
        RecordOwnership(callerThreadId)
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2:n2}ms, NestLevel={3:n0}", m_MutexName, m_LockId,
               If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime), m_NestLevel) & AddCaller(), True, True)
        End If
      End SyncLock
    Else
      If cMELRADEXLog.LogIsActive Then
        ' The Timeout field holds the measured elapsed milliseconds since waiting began, not the
        ' requested millisecondsTimeout.
        cMELRADEXLog.InsertMsg(String.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime)) & AddCaller(), True, True)
      End If
    End If

    Return Inited
  End Function

  ''' <summary>
  ''' Same flow as the integer overload, with exitContext passed only to the blocking wait. A zero
  ''' timeout goes to WaitZero, which ignores exitContext.
  ''' </summary>
  Public Function WaitOne(ByVal millisecondsTimeout As Integer, ByVal exitContext As Boolean) As Boolean
    Dim callerThreadId As Int32 = System.Threading.Thread.CurrentThread.ManagedThreadId

    SyncLock m_Mutex
      If m_NestLevel > 0 AndAlso callerThreadId = m_MutexThreadId Then
        ' This allows the same thread to wait more than once
        m_NestLevel += 1
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) & AddCaller(), True, True)
        End If
        Return True
      End If
    End SyncLock

    If millisecondsTimeout = 0 Then
      Return WaitZero(callerThreadId)
    End If

    Dim waitTime As Double = 0
    Dim Inited As Boolean

    If m_Mutex.WaitOne(0) Then
      Inited = True
    Else
      Inited = False
      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) & AddCaller(), True, True)
      End If
      waitTime = MELRADEX_TimerValue()
      Inited = m_Mutex.WaitOne(millisecondsTimeout, exitContext)
    End If


    If Inited Then
      SyncLock m_Mutex
        RecordOwnership(callerThreadId)
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2:n2}ms, NestLevel={3:n0}", m_MutexName, m_LockId,
               If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime), m_NestLevel) & AddCaller(), True, True)
        End If
      End SyncLock
    Else
      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime)) & AddCaller(), True, True)
      End If
    End If
    Return Inited
  End Function

  ''' <summary>
  ''' Only exactly TimeSpan.Zero takes the single-try path with no logging. A timeout of one tick
  ''' goes through the logging path like any other.
  ''' </summary>
  Public Function WaitOne(ByVal timeout As TimeSpan) As Boolean
    Dim callerThreadId As Int32 = System.Threading.Thread.CurrentThread.ManagedThreadId

    SyncLock m_Mutex
      If m_NestLevel > 0 AndAlso callerThreadId = m_MutexThreadId Then
        ' This allows the same thread to wait more than once
        m_NestLevel += 1
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) & AddCaller(), True, True)
        End If
        Return True
      End If
    End SyncLock

    If timeout = TimeSpan.Zero Then
      Return WaitZero(callerThreadId)
    End If

    Dim waitTime As Double = 0
    Dim Inited As Boolean

    If m_Mutex.WaitOne(0) Then
      Inited = True
    Else
      Inited = False
      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) & AddCaller(), True, True)
      End If
      waitTime = MELRADEX_TimerValue()
      Inited = m_Mutex.WaitOne(timeout)
    End If


    If Inited Then
      SyncLock m_Mutex
        RecordOwnership(callerThreadId)
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2:n2}ms, NestLevel={3:n0}", m_MutexName, m_LockId,
               If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime), m_NestLevel) & AddCaller(), True, True)
        End If
      End SyncLock
    Else
      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime)) & AddCaller(), True, True)
      End If
    End If
    Return Inited
  End Function

  ''' <summary>
  ''' Combines the TimeSpan timeout with exitContext; the flow matches the other timed overloads.
  ''' </summary>
  Public Function WaitOne(ByVal timeout As TimeSpan, ByVal exitContext As Boolean) As Boolean
    Dim callerThreadId As Int32 = System.Threading.Thread.CurrentThread.ManagedThreadId

    SyncLock m_Mutex
      If m_NestLevel > 0 AndAlso callerThreadId = m_MutexThreadId Then
        ' This allows the same thread to wait more than once
        m_NestLevel += 1
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, NestLevel={2:n0}", m_MutexName, m_LockId, m_NestLevel) & AddCaller(), True, True)
        End If
        Return True
      End If
    End SyncLock

    If timeout = TimeSpan.Zero Then
      Return WaitZero(callerThreadId)
    End If

    Dim waitTime As Double = 0
    Dim Inited As Boolean

    If m_Mutex.WaitOne(0) Then
      Inited = True
    Else
      Inited = False
      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Waiting for Mutex {0}, LockId={1:n0}", m_MutexName, m_LockId) & AddCaller(), True, True)
      End If
      waitTime = MELRADEX_TimerValue()
      Inited = m_Mutex.WaitOne(timeout, exitContext)
    End If


    If Inited Then
      SyncLock m_Mutex
        RecordOwnership(callerThreadId)
        If cMELRADEXLog.LogIsActive Then
          cMELRADEXLog.InsertMsg(String.Format("Locked Mutex {0}, LockId={1:n0}, LockWait={2:n2}ms, NestLevel={3:n0}", m_MutexName, m_LockId,
               If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime), m_NestLevel) & AddCaller(), True, True)
        End If
      End SyncLock
    Else
      If cMELRADEXLog.LogIsActive Then
        cMELRADEXLog.InsertMsg(String.Format("Timed out on Mutex {0}, LockId={1:n0}, Timeout={2:n0}ms", m_MutexName, m_LockId, If(waitTime = 0, 0, MELRADEX_TimerValue() - waitTime)) & AddCaller(), True, True)
      End If
    End If
    Return Inited
  End Function

#Region " IDisposable Support "
  Private disposedValue As Boolean = False        ' To detect redundant calls
  ''' <summary>
  ''' Disposes the wrapped mutex at most once; disposedValue blocks a second disposal. The field is
  ''' then Nothing, so later calls that use m_Mutex cannot reach the old instance.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If m_Mutex IsNot Nothing Then
          m_Mutex.Dispose()
          m_Mutex = Nothing
        End If
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class

''' <summary>
''' Scoped holder: the constructor blocks until the mutex is taken and Dispose releases it once.
''' Exactly one of the two fields is set, depending on which constructor ran.
''' </summary>
Public Class MELRADEXMutexWait
  Implements IDisposable

  ''' <summary>
  ''' Blocks without a timeout on the plain Mutex, with no nesting count or logging.
  ''' </summary>
  Public Sub New(ByVal Mutex As System.Threading.Mutex)
    m_Mutex = Mutex
    m_Mutex.WaitOne()
  End Sub

  ''' <summary>
  ''' Goes through the traced WaitOne, so a thread that already holds the mutex only raises its nest
  ''' level. Dispose then lowers it by one level.
  ''' </summary>
  Public Sub New(ByVal Mutex As MELRADEXMutexTraced)
    m_MutexTraced = Mutex
    m_MutexTraced.WaitOne()
  End Sub

  Private m_Mutex As System.Threading.Mutex
  Private m_MutexTraced As MELRADEXMutexTraced

#Region " IDisposable Support "
  Private disposedValue As Boolean = False        ' To detect redundant calls
  ''' <summary>
  ''' Releases whichever mutex the constructor took and clears the field, so a repeated Dispose
  ''' releases nothing further. It must run on the thread that built this object, since the release
  ''' must come from the acquiring thread.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If m_Mutex IsNot Nothing Then
          m_Mutex.ReleaseMutex()
          m_Mutex = Nothing
        End If
        If m_MutexTraced IsNot Nothing Then
          m_MutexTraced.ReleaseMutex()
          m_MutexTraced = Nothing
        End If
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
