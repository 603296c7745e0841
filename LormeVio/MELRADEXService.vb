' Declares an empty partial MELRADEXStatus service class and the Subscription class, which keeps
' one subscription's state: the subscribe request, queued and partial commands, publisher and
' endpoint status, object changes and permission maps. A recursion-capable reader/writer lock
' named after the key is kept with the instance. Capability properties compare
' Request.ClientVersion with packed version thresholds, so they depend on Request being set.
' ToString dumps the whole state as text, and Dispose takes the write lock, clears the lock
' property and then disposes the old lock.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Text
Imports System.Threading

Imports AltaNix
Imports MELRADEXComConfigLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXReaderWriterWait
Imports SyviRel
Imports PelneVex
Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports RalveTec

Partial Public Class MELRADEXStatus
    Inherits MELRADEXServiceBase

End Class

''' <summary>
''' This class holds a subscription that is identified by itself and also holds the definition
''' of the request that subscribed
''' </summary>
''' <remarks></remarks>
Friend Class Subscription
    Implements Global.System.IDisposable

    ''' <summary>
    ''' Has no setter, so it is assigned only through its backing field in the constructor.
    ''' </summary>
    Friend ReadOnly Property Key As Guid

    ''' <summary>
    ''' SupportsRecursion lets a thread that already holds this lock enter it again; the constructor
    ''' replaces this generic name with one ending in the key.
    ''' </summary>
    Friend Property SubscriptionLock As New MELRADEXReaderWriterLockSlim("SubscriptionLock_", Threading.LockRecursionPolicy.SupportsRecursion)
    Friend Property PublishersJobKey As Guid 'This is a single value and should only be used as a key to the instance
    ''' <summary>
    ''' Starts at 1900-01-01, earlier than any time set at run time, as does LastUpdateTime below.
    ''' </summary>
    Friend Property LastMsgSent As DateTime = New DateTime(1900, 1, 1)
    Friend Property LastUpdateTime As DateTime = New DateTime(1900, 1, 1)
    Friend Property ChangesPending As Boolean
    Friend Property ReportingEndpointSummary As Boolean
    Friend Property Request As SubscribeRequest

    ''' <summary>
    ''' Packed with cMELRADEX.BytesToInt and compared with Request.ClientVersion; a client at or
    ''' above this value gets two-way callbacks.
    ''' </summary>
    Private Shared _SupportsTwoWayCallsMinVersion As Integer = cMELRADEX.BytesToInt(New Byte() {7, 2, 10, 21})

    ''' <summary>
    ''' Gives False while Request is Nothing, so checking it before a request is attached raises no
    ''' exception.
    ''' </summary>
    Friend ReadOnly Property ClientSupportsTwoWayCallbacks As Boolean
        Get
            ' Integer comparison against the packed threshold; a version packed to the same value
            ' as the threshold counts as supported.
            Return (Not Request Is Nothing) AndAlso (Request.ClientVersion >= _SupportsTwoWayCallsMinVersion)
        End Get
    End Property
    ''' <summary>
    ''' Packed and compared the same way as the two-way callback threshold.
    ''' </summary>
    Private Shared _SupportsMELRADEXSerialize As Integer = cMELRADEX.BytesToInt(New Byte() {8, 1, 1, 1})

    Friend ReadOnly Property ClientSupportsMELRADEXSerialize As Boolean
        Get
            Return (Not Request Is Nothing) AndAlso (Request.ClientVersion >= _SupportsMELRADEXSerialize)
        End Get
    End Property
    ''' <summary>
    ''' Packed and compared the same way; ClientSupportsObjectChangeList is also False while Request
    ''' is Nothing.
    ''' </summary>
    Private Shared _SupportsObjectChangeList As Integer = cMELRADEX.BytesToInt(New Byte() {8, 0, 26, 1})

    Friend ReadOnly Property ClientSupportsObjectChangeList As Boolean
        Get
            Return (Not Request Is Nothing) AndAlso (Request.ClientVersion >= _SupportsObjectChangeList)
        End Get
    End Property
    Friend Property OpContext As OperationContext
    Friend Property CallbackContext As ISPIStatusCallback
    ''' <summary>
    ''' Commands others want sent to the publisher
    '''  -Timeout: two weeks
    '''  -can be deleted when...
    '''     --read and sent to the publisher
    '''     --deleted by a subscriber
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property Commands As Queue(Of CommandRequest)

    ''' <summary>
    ''' Pieces of a command are grouped by Guid, and within each group the SortedList keeps them in
    ''' ascending order of their Short key.
    ''' </summary>
    Friend Property PartialCommands As New Dictionary(Of Guid, SortedList(Of Short, CommandRequest))

    Friend Property PublisherStatus As Dictionary(Of String, StatusPackage)
    Friend Property PublisherLockStatus As New Dictionary(Of Guid, LockStatus)
    Friend Property PublisherCurrentStatus As PublisherInfo
    Friend Property EndpointClientStatus As Dictionary(Of String, PublisherInfo)
    ''' <summary>
    ''' Empty strings rather than Nothing, so these can be compared or appended without a null
    ''' check.
    ''' </summary>
    Friend Property LastClientReported As String = ""
    Friend Property LastClientMachineListReported As String = ""
    Friend Property EndpointCounterClearTime As New DateTime(1900, 1, 1)

    Friend Property PublisherDetailLevel As SubscribeRequest.StatusDetailFlags
    Friend Property PublisherNeedsRefresh As Boolean

    Friend Property ObjectChanges As List(Of ObjectChange)

    ''' <summary>
    ''' Created with the instance, so ToString reads its Count without checking for Nothing; adding
    ''' a key already present leaves the set unchanged.
    ''' </summary>
    Friend Property SubscriberKeys As New HashSet(Of Guid)

    Friend Property EffectivePermissionsForMFT As New Dictionary(Of Guid, PermissionGrantedFlags)
    Friend Property EffectivePermissionsForSureSync As New Dictionary(Of Integer, PermissionGrantedFlags)

    Public Sub New(ByVal Key As Guid)
        _Key = Key
        ' Putting the key in the lock name tells one subscription's lock from another in lock
        ' diagnostics.
        SubscriptionLock.LockName = "SubscriptionLock_" & Key.ToString
        ' The message is built and written only when logging is active.
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("New Subscription for Key={0}", Key), True, True)
    End Sub

    Public Overrides Function ToString() As String
        ' Capacity is only a starting size; the builder grows if the state dumps past 8192
        ' characters.
        Dim RtnValue As New StringBuilder(8192)
        Try
            RtnValue.AppendFormat("Subscription Key={0}", Key)
            RtnValue.AppendFormat(", PublishersJobKey={0}", PublishersJobKey)
            ' LastMsgSent and LastUpdateTime are converted to local time, but
            ' EndpointCounterClearTime below is printed as stored.
            RtnValue.AppendFormat(", LastMsgSent.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastMsgSent.ToLocalTime)
            RtnValue.AppendFormat(", LastUpdateTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastUpdateTime.ToLocalTime)
            RtnValue.Append(Environment.NewLine)
            RtnValue.AppendFormat("ChangesPending={0}", ChangesPending)
            RtnValue.AppendFormat(", PublisherNeedsRefresh={0}", PublisherNeedsRefresh)
            RtnValue.AppendFormat(", PublisherDetailLevel={0}", PublisherDetailLevel.ToString)
            RtnValue.AppendFormat(", EndpointCounterClearTime={0:yyyy-MM-dd HH:mm:ss}", EndpointCounterClearTime)
            ' Each section is written only when its collection or object is not Nothing, so a
            ' partly filled subscription still prints.
            If Not Request Is Nothing Then
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append("Request: ")
                RtnValue.Append(Request.ToString)
            End If
            If Not Commands Is Nothing Then
                RtnValue.Append(Environment.NewLine)
                For Each C As CommandRequest In Commands
                    RtnValue.Append(Environment.NewLine)
                    RtnValue.Append(C.ToString)
                Next
            End If
            If Not PublisherStatus Is Nothing Then
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append("PublisherStatus: ")
                For Each KVP As KeyValuePair(Of String, StatusPackage) In PublisherStatus
                    RtnValue.Append(Environment.NewLine)
                    RtnValue.AppendFormat("Key={0}", KVP.Key)
                    RtnValue.Append(Environment.NewLine)
                    RtnValue.Append(KVP.Value.ToString)
                Next
            End If
            If Not PublisherCurrentStatus Is Nothing Then
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append("PublisherCurrentStatus: ")
                RtnValue.Append(PublisherCurrentStatus.ToString)
            End If
            If Not PublisherLockStatus Is Nothing Then
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append("PublisherLockStatus: ")
                For Each KVP As KeyValuePair(Of Guid, LockStatus) In PublisherLockStatus
                    RtnValue.Append(Environment.NewLine)
                    RtnValue.AppendFormat("Key={0}", KVP.Key)
                    RtnValue.Append(Environment.NewLine)
                    RtnValue.Append(KVP.Value.ToString)
                Next
            End If
            If Not ObjectChanges Is Nothing Then
                RtnValue.Append(Environment.NewLine)
                For Each O As ObjectChange In ObjectChanges
                    RtnValue.Append(Environment.NewLine)
                    RtnValue.Append(O.ToString)
                Next
            End If
            If Not EndpointClientStatus Is Nothing Then
                RtnValue.Append(Environment.NewLine)
                For Each P As PublisherInfo In EndpointClientStatus.Values
                    RtnValue.Append(Environment.NewLine)
                    RtnValue.Append("EndpointClientStatus: ")
                    RtnValue.Append(P.ToString)
                Next
            End If
            If SubscriberKeys.Count > 0 Then
                RtnValue.Append(Environment.NewLine)
                RtnValue.Append("SubscriberKeys=")
                RtnValue.Append(String.Join(",", SubscriberKeys))
            End If
        Catch ex As System.Exception
        End Try

        ' If any ToString above throws, the empty Catch lets the text built so far be returned
        ' instead of an exception.
        Return RtnValue.ToString
    End Function


    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Runs the cleanup only once, only for an explicit Dispose, and only when a lock is still
        ' present.
        If Not Me.disposedValue AndAlso disposing AndAlso Not SubscriptionLock Is Nothing Then
            Try
                ' Keeps a reference because the property is cleared while its write lock is still
                ' held.
                Dim OldLock As MELRADEXReaderWriterLockSlim = SubscriptionLock
                ' The Using expression is evaluated before the assignment inside it, so the write
                ' lock is released on the old lock even though the property is then Nothing.
                Using SubscriptionLock.CreateWriteLock
                    SubscriptionLock = Nothing
                End Using
                ' Called after the Using block has released the write lock.
                OldLock.Dispose()
            Catch ex As Exception
                ' Failures are reported through MELRADEX_AssertErrAttach and not rethrown, so
                ' Dispose does not throw from here.
                MELRADEX_AssertErrAttach(ex, "", "")
            Finally
                ' Clears the property even when taking or releasing the lock failed.
                SubscriptionLock = Nothing
            End Try
        End If
        ' Set even when disposing is False, so any later Dispose call skips the cleanup.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements Global.System.IDisposable.Dispose
        ' Passes True so the lock cleanup in Dispose(Boolean) runs.
        Dispose(True)
    End Sub
#End Region

End Class 'Subscription
