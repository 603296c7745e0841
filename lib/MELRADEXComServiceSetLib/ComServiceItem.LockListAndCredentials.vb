Imports System.ServiceModel
Imports DorleTra
Imports MELRADEXFileIOShared

' The worker (009) handles a change of an agent's DelayFileCopies
' (ComServiceItem.DelayFileCopies) through this event of the set.
Partial Public Class ComServiceSet
    Public Event DelayFileCopiesChanged(ByVal ComService As ComServiceItem)
End Class

' What the worker keeps per agent for its lock list and names in
' its traces, and its calls to the agent's journal and file-IO services.
Partial Public Class ComServiceItem
    ''' <summary>Lock changes waiting to go to this agent's journal service.</summary>
    Public Property PendingLockStatus As New List(Of LockStatus)
    ''' <summary>Set when the agent is to be sent the job's whole lock list.</summary>
    Public Property NeedFullLockList As Boolean
    ''' <summary>The agent's version and the oldest remote differential compression it takes, as it reported them.</summary>
    Public Property AgentVersion As Integer
    Public Property MinimumRDCVersion As Integer

    Public ReadOnly Property DisplayTraceName As String
        Get
            Return DisplayName(True)
        End Get
    End Property

    Public ReadOnly Property OnLocalMachine As Boolean
        Get
            Return String.Compare(ComServerName, MachineName.LocalMachine.ComputerName, True) = 0
        End Get
    End Property

    ''' <summary>Sends one block of the job's lock list to the agent's journal service.</summary>
    Public Sub JrnlSendLockList(ByVal LockList As LockList)
        JrnlCall(Function(Channel)
                     Channel.ExchangeLockLists(LockList)
                     Return True
                 End Function)
    End Sub

    ''' <summary>Gives the agent's file-IO service the credentials of the job's paths; its refusal comes back.</summary>
    Public Function FileIOSetCredentials(ByVal Credentials As MELRADEXCredentials) As MELRADEXExceptionData
        Dim Channel As IFileIOService = FileIOChannel()
        Using New OperationContextScope(CType(Channel, IContextChannel))
            SetSourceHeaders()
            SyncLock m_FileIOCallLock
                Return Channel.SetCredentials(Credentials)
            End SyncLock
        End Using
    End Function
End Class
