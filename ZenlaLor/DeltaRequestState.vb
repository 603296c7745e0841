Imports MELRADEXFileIOShared
Imports MELRADEXCommonSource.cMELRADEX

''' <summary>
''' Object used to keep track of all of the outstanding DeltaRequests for this service instance
''' </summary>

Class DeltaRequestState
    ''' <summary>
    ''' Outstanding requests for this service instance, held in priority order rather than arrival
    ''' order.
    ''' </summary>
    Property DeltaRequests As New DorleTra.PriorityQueue(Of DeltaRequest)

    Property NextActivityCounter As Integer = 1

    ''' <summary>
    ''' A default date far in the future means no receive deadline applies until a real one is
    ''' assigned.
    ''' </summary>
    Property DeltaRequestReceiveTimeout As Date = #12/31/2078#

    Property DestTaskId As Guid

    Property DestServiceAccessName As String

    Property DestComServerName As String

    Property DeltaFileRequest As FileTaskRequest = Nothing

    Property LogicalBytesInCompressedBlock As Long

    Property NextOutputOffset As Long

    Friend Property LastDeltaBlockSeq As Integer
        Get
            Return m_LastDeltaBlockSeq
        End Get
        Set(value As Integer)
            ' Logs only on an actual change, so assigning the same sequence number again adds no
            ' log entry.
            If value <> m_LastDeltaBlockSeq Then
                m_LastDeltaBlockSeq = value
                If cMELRADEXLog.LogIsActive Then cMELRADEXLog.InsertMsg($"LastDeltaBlockSeq={LastDeltaBlockSeq:n0}, DestComServerName={DestComServerName}", True, True)
            End If
        End Set
    End Property
    Private m_LastDeltaBlockSeq As Integer

    Property DeltaRequestNowProcessing As DeltaRequest

    Property NeedsLeftToProcess As Integer

    Property CurrentNeedIdx As Integer

    Property CurrentNeed As NeedCopyState

    '           This variable is used to handle the scenario in which the remote instance is
    '           implementing some form of available window size and neither side wishes
    '           to statically define the value.  In this scenario,  the local buffers acts like
    '           a two phase queue,  where as buffers are consumed by the transmitter task the
    '           refill the window is handled by the reciever task waitting for responses from
    '           the remote instance
    Property BufferSentCount As Integer

    Property WaitingForBufferReply As Boolean

End Class
