''' <summary>
''' A named reader/writer lock (the status hub's subscription locks, the file tasks' job lock).
''' TraceReadLocks logs each read lock taken when the log is active.
''' </summary>
Public Class MELRADEXReaderWriterLockSlim
    Inherits System.Threading.ReaderWriterLockSlim

    Public Property LockName As String
    ''' <summary>
    ''' Checked only when a read lock is entered; upgradeable and write locks are never logged,
    ''' whatever this is set to.
    ''' </summary>
    Public Property TraceReadLocks As Boolean

    Public Sub New(LockName As String, RecursionPolicy As System.Threading.LockRecursionPolicy)
        ' The recursion policy goes to the base lock unchanged, so with NoRecursion a thread that
        ' enters this lock again through a second holder gets a LockRecursionException from
        ' ReaderWriterLockSlim.
        MyBase.New(RecursionPolicy)
        Me.LockName = LockName
    End Sub

    ''' <summary>
    ''' Each Create method returns a new holder that already owns the lock. It must be disposed on
    ''' the thread that created it, because ReaderWriterLockSlim only lets the entering thread exit.
    ''' </summary>
    Public Function CreateReadLock() As MELRADEXReaderWriterWait
        Return MELRADEXReaderWriterWait.CreateReadLock(Me)
    End Function
    Public Function CreateUpgradableReadLock() As MELRADEXReaderWriterWait
        Return MELRADEXReaderWriterWait.CreateUpgradableReadLock(Me)
    End Function
    Public Function CreateWriteLock() As MELRADEXReaderWriterWait
        Return MELRADEXReaderWriterWait.CreateWriteLock(Me)
    End Function
End Class

''' <summary>
''' Holds one lock of a MELRADEXReaderWriterLockSlim from its creation until it is disposed
''' (Using MELRADEXReaderWriterWait.CreateWriteLock(TheLock) ... End Using).
''' </summary>
Public NotInheritable Class MELRADEXReaderWriterWait
    Implements IDisposable

    Private Enum Modes
        Read
        UpgradableRead
        Write
    End Enum

    ''' <summary>
    ''' Nothing means this holder owns no lock. It is set only after the enter call returns and is
    ''' cleared by the first Dispose.
    ''' </summary>
    Private m_Lock As MELRADEXReaderWriterLockSlim
    Private ReadOnly m_Mode As Modes

    ''' <summary>
    ''' If the enter call throws, no holder is returned and m_Lock was never set, so there is
    ''' nothing left to release.
    ''' </summary>
    Private Sub New(Lock As MELRADEXReaderWriterLockSlim, Mode As Modes)
        m_Mode = Mode
        Select Case Mode
            Case Modes.Read
                Lock.EnterReadLock()
                ' The log call runs with the read lock already held, so CurrentReadCount includes
                ' this reader; a lone first reader logs readers=1.
                If Lock.TraceReadLocks AndAlso IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Read lock {0}, readers={1}", Lock.LockName, Lock.CurrentReadCount), True, True)
                End If
            Case Modes.UpgradableRead
                Lock.EnterUpgradeableReadLock()
            Case Modes.Write
                Lock.EnterWriteLock()
        End Select
        m_Lock = Lock
    End Sub

    Public Shared Function CreateReadLock(Lock As MELRADEXReaderWriterLockSlim) As MELRADEXReaderWriterWait
        Return New MELRADEXReaderWriterWait(Lock, Modes.Read)
    End Function
    Public Shared Function CreateUpgradableReadLock(Lock As MELRADEXReaderWriterLockSlim) As MELRADEXReaderWriterWait
        Return New MELRADEXReaderWriterWait(Lock, Modes.UpgradableRead)
    End Function
    Public Shared Function CreateWriteLock(Lock As MELRADEXReaderWriterLockSlim) As MELRADEXReaderWriterWait
        Return New MELRADEXReaderWriterWait(Lock, Modes.Write)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The field is copied and cleared before the exit, so a second Dispose finds Nothing and
        ' returns instead of exiting the lock twice.
        Dim Lock As MELRADEXReaderWriterLockSlim = m_Lock
        m_Lock = Nothing
        If Lock Is Nothing Then Return
        ' m_Mode selects the Exit call that matches the Enter call the constructor made.
        Select Case m_Mode
            Case Modes.Read : Lock.ExitReadLock()
            Case Modes.UpgradableRead : Lock.ExitUpgradeableReadLock()
            Case Modes.Write : Lock.ExitWriteLock()
        End Select
    End Sub
End Class
