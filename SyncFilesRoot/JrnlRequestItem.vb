Option Strict On
Option Explicit On

Imports SPIStdBaseLib
Imports SPIComServiceSetLib
Imports SPIFileIOShared
Imports System.Threading

Namespace SyncFilesRoot
''' <summary>
''' One journal request: its id, the event that is set when the request completes, and the responses
''' or exception that come back.
''' </summary>
Friend Class JrnlRequestItem
    Implements IDisposable

    Friend Property CompletionEvent As ManualResetEvent
    Friend Ex As SPIException

    Private m_RequestId As Guid
    Friend ReadOnly Property RequestId As Guid
        Get
            Return m_RequestId
        End Get
    End Property

    Friend Property ResponseReq As ResponseToRequest
    Friend Property ResponseQuery As ResponseQueryJournal

    Private disposedValue As Boolean        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposedValue Then
            If disposing Then
                ' WaitOne(0) only tests whether the event is set and returns at once without
                ' blocking.
                If CompletionEvent IsNot Nothing Then

                    ' ----------------------------------------------------------
                    ' These are ManualResetEvents.
                    ' ----------------------------------------------------------
                    If CompletionEvent.WaitOne(0) Then
                        ' A set event means the wait is over, so nothing still needs the event.
                        CompletionEvent.Dispose()
                    Else
                        ' This event is not signaled indicating that the waiting 
                        ' process has disappeared probably because the subscription
                        ' was cancelled.  However, neither we nor the com server
                        ' can safely call the Dispose method since the waiting
                        ' process may still be referencing the ManualResetEvent.
                        ComServiceSet.OrphanManualResetEvent(CompletionEvent)
                    End If

                    ' Cleared in both branches, so this item holds no reference to the event after
                    ' disposal.
                    CompletionEvent = Nothing

                End If
            End If

        End If

        Me.disposedValue = True

    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Sub New(ByVal RequestId As Guid)

        ' Starts unsignaled, so a wait on it blocks until it is set.
        CompletionEvent = New ManualResetEvent(False)

        m_RequestId = RequestId

    End Sub

End Class
End Namespace
