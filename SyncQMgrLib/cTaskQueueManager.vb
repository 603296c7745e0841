' Keeps a pool of background worker threads, each of which passes a list of FileTaskRequest
' objects to TaskQueueManager.cTaskQueueManager.AsyncSendRequests. StartTask takes the most
' recently idled thread or creates a new one, moves it to the active list, stores the requests and
' signals its ManualResetEvent. ThreadWork waits on that event and sends. Under the shared lock it
' then resets the event and moves itself back to the idle list with a two-minute expiry. Expired
' idle threads are retired only during a later StartTask call, once the earliest recorded expiry
' has passed. TerminateAllThreads flags and wakes every thread, then joins each one.
Imports System.Threading
Imports SPICommonSource

Partial Public Class TaskQueueManager : Implements IDisposable

#Region "Callbacks"

    ''' <summary>
    ''' Determine whether any tasks are pending for the file specified in the FileTaskRequest object.
    ''' </summary>
    ''' <param name="ftRequest">FileTaskRequest object identifying the ItemNodeId value.</param>
    ''' <returns>True if any scan pending for the specified ItemNodeId; otherwise, False.</returns>
    Public Delegate Function AnyScanPending(ByVal ftRequest As FileTaskRequest) As Boolean

    ''' <summary>
    ''' Release a lock for the file specified in the FileTaskRequest object.
    ''' </summary>
    ''' <param name="ftRequest">FileTaskRequest object identifying the ItemNodeId value.</param>
    Public Delegate Sub ReleaseFileLock(ByVal ftRequest As FileTaskRequest)

#End Region

End Class

Friend Class WorkerThreadItem : Implements IDisposable
    Private Const ModuleName As String = "WorkerThreadItem"

    ''' <summary>
    ''' Threads that have been handed work and have not yet gone idle. Both lists and
    ''' m_NextIdleExpire are read and changed only under m_LockThreadPool.
    ''' </summary>
    Private Shared m_ActiveWorkerThreads As New LinkedList(Of WorkerThreadItem)
    ''' <summary>
    ''' ThreadWork adds idle threads at the front and StartTask takes from the front, so the
    ''' longest-idle threads collect at the end.
    ''' </summary>
    Private Shared m_IdleThreadPool As New LinkedList(Of WorkerThreadItem)
    Private Shared m_LockThreadPool As New Object
    ''' <summary>
    ''' Earliest idle expiry known so far. Its far-future starting value keeps the scan in StartTask
    ''' from running until ThreadWork lowers it.
    ''' </summary>
    Private Shared m_NextIdleExpire As Date = #8/15/2089#

    Public Sub New()
        ' The event starts unsignaled, so a new thread blocks in ThreadWork until StartTask has
        ' stored its requests and calls Set.
        m_WaitForWork = New ManualResetEvent(False)
    End Sub

    Friend Shared Sub StartTask(ByVal RequestsToSend As List(Of FileTaskRequest))
        Dim wti As WorkerThreadItem = Nothing

        SyncLock (m_LockThreadPool)
            If (m_IdleThreadPool.Count > 0) Then
                wti = m_IdleThreadPool(0)
                m_IdleThreadPool.RemoveFirst()
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("Idle thread re-used. ThreadId={0}, m_IdleThreadPool.Count={1:n0}", wti.m_Thread.ManagedThreadId, m_IdleThreadPool.Count), True, True)
                End If
            Else
                wti = New WorkerThreadItem
                wti.m_Thread = New Thread(New ThreadStart(AddressOf wti.ThreadWork))
                wti.m_Thread.IsBackground = True
                ' The thread starts at once but waits on the unsignaled event, so it is fine to
                ' assign the fields below after Start.
                wti.m_Thread.Start()
                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg(String.Format("New worker thread created. ThreadId={0}", wti.m_Thread.ManagedThreadId), True, True)
                End If
            End If

            m_ActiveWorkerThreads.AddLast(wti)
            wti.TerminateThread = False
            wti.m_RequestsToSend = RequestsToSend
            ' A busy thread is not in the idle list, so this far-future value only matters until
            ' ThreadWork sets a real expiry.
            wti.m_IdleExpiration = #12/31/2078#

            'Search for any idle threads to close.
            If Date.UtcNow >= m_NextIdleExpire Then
                ' The marker is rebuilt as the minimum of the expiries that remain. For example,
                ' if idle expiries are 10:02 and 10:05 and it is now 10:03, the first thread is
                ' released and the marker becomes 10:05.
                m_NextIdleExpire = #8/15/2089#
                ' The loop walks backward so that removing an item does not shift the indices
                ' still to be visited.
                For idx2 As Integer = m_IdleThreadPool.Count - 1 To 0 Step -1
                    Dim wtiIdle As WorkerThreadItem = m_IdleThreadPool(idx2)

                    With wtiIdle
                        If Date.UtcNow >= .m_IdleExpiration Then
                            m_IdleThreadPool.Remove(wtiIdle)
                            If cSPI.cSPILog.LogIsActive Then
                                cSPI.cSPILog.InsertMsg(String.Format("Releasing idle ThreadId={0}, m_IdleThreadPool.Count={1:n0}", wtiIdle.m_Thread.ManagedThreadId, m_IdleThreadPool.Count), True, True)
                            End If
                            ' The woken thread sees the flag, leaves its loop and disposes itself.
                            .TerminateThread = True
                            .m_WaitForWork.Set()
                        ElseIf .m_IdleExpiration < m_NextIdleExpire Then
                            m_NextIdleExpire = .m_IdleExpiration
                        End If
                    End With
                Next
            End If
        End SyncLock

        ' Set is called outside the lock. ThreadWork resets the event only under the lock after it
        ' finishes sending, so this signal cannot be wiped out.
        wti.m_WaitForWork.Set()
    End Sub

    Friend Shared Sub TerminateAllThreads()
        Dim PrevStack As Integer
        Try
            Const CallName As String = ModuleName & ".TerminateAllThreads"
            PrevStack = cSPI.SPI_RoutinePush(CallName, -2)

            Dim lstThreads As New List(Of WorkerThreadItem)

            ' Flags are set under the lock so no thread can move between the lists during the
            ' loops. The copy is needed because the lists change as threads exit.
            SyncLock m_LockThreadPool
                For Each wti In m_ActiveWorkerThreads
                    lstThreads.Add(wti)

                    wti.TerminateThread = True
                    wti.m_WaitForWork.Set()
                Next
                For Each wti In m_IdleThreadPool
                    lstThreads.Add(wti)

                    wti.TerminateThread = True
                    wti.m_WaitForWork.Set()
                Next
            End SyncLock

            Dim lstAllThreads As New List(Of WorkerThreadItem)
            For Each wti In lstThreads
                Dim t As Thread

                SyncLock (m_LockThreadPool)
                    t = wti.m_Thread
                End SyncLock

                If t IsNot Nothing Then
                    ' A thread busy in AsyncSendRequests checks its flag only afterwards, so each
                    ' Join can give up after five seconds while that thread is still running.
                    t.Join(5000)
                End If
            Next
        Catch ex As Exception
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.SPI_RoutinePop(PrevStack)
        End Try
    End Sub

    Private Property m_WaitForWork As ManualResetEvent
    Private Property m_IdleExpiration As Date

    Friend Property TerminateThread As Boolean
    Protected Property m_Thread As Thread
    Private Sub ThreadWork()
        If Len(Thread.CurrentThread.Name) = 0 Then
            Thread.CurrentThread.Name = "ThreadWork"
        End If

        Dim PrevStack As Integer
        Try
            Const CallName As String = ModuleName & ".ThreadWork"
            PrevStack = cSPI.SPI_RoutinePush(CallName, -2)

            ' The flag is checked after the wait and again after the send, so a stop request skips
            ' the move back to idle.
            While TerminateThread = False
                m_WaitForWork.WaitOne()
                If TerminateThread Then Exit While
                TaskQueueManager.cTaskQueueManager.AsyncSendRequests(m_RequestsToSend)
                If TerminateThread Then Exit While

                SyncLock (m_LockThreadPool)
                    ' The reset happens under the lock, before the thread becomes visible as idle,
                    ' so a later Set from StartTask is never erased.
                    m_WaitForWork.Reset()
                    m_IdleExpiration = Date.UtcNow.AddMinutes(2)
                    ' Lowering the marker makes the first StartTask after this time scan the idle
                    ' pool.
                    If m_IdleExpiration < m_NextIdleExpire Then m_NextIdleExpire = m_IdleExpiration
                    m_ActiveWorkerThreads.Remove(Me)
                    m_IdleThreadPool.AddFirst(Me)
                End SyncLock
            End While

            ' On a normal exit, the thread removes itself from whichever list still holds it, for
            ' example the active list when TerminateAllThreads woke it.
            SyncLock (m_LockThreadPool)
                m_WaitForWork.Reset()
                If m_ActiveWorkerThreads.Contains(Me) Then
                    m_ActiveWorkerThreads.Remove(Me)
                End If

                If m_IdleThreadPool.Contains(Me) Then
                    m_IdleThreadPool.Remove(Me)
                End If
            End SyncLock

        Catch ex As Exception
            SyncLock (m_LockThreadPool)
                m_ActiveWorkerThreads.Remove(Me)
                m_IdleThreadPool.Remove(Me)
            End SyncLock
            SPI_AssertNotify(ex, "", "")
        Finally
            cSPI.SPI_RoutinePop(PrevStack)

            ' Each thread disposes its own item when it ends, which frees its event and requests,
            ' so the item cannot be reused after that.
            Me.Dispose()
            cSPI.ThreadRelease()
        End Try
    End Sub

    Private m_RequestsToSend As List(Of FileTaskRequest)

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim PrevStack As Integer
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Const CallName As String = ModuleName & ".Dispose"
                    PrevStack = cSPI.SPI_RoutinePush(CallName, -2)
                    SyncLock (m_LockThreadPool)
                        ' Clear empties the same list instance that was passed to StartTask, so
                        ' any other holder of that reference also sees an empty list.
                        If m_RequestsToSend IsNot Nothing Then
                            m_RequestsToSend.Clear()
                            m_RequestsToSend = Nothing
                        End If

                        If m_WaitForWork IsNot Nothing Then
                            m_WaitForWork.Dispose
                            m_WaitForWork = Nothing
                        End If
                    End SyncLock
                Catch ex As Exception
                    SPI_AssertNotify(ex, "", "")
                Finally
                    cSPI.SPI_RoutinePop(PrevStack)
                End Try
            End If
        End If
        ' The flag is set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
