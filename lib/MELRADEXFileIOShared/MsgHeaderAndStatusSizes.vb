Imports System.ServiceModel.Channels

''' <summary>
''' A header of the messages between the services and their clients (SourceMachine, SourceId,
''' JobId, DestMachine, Action, ClassSize, ...): a value of type T under its name. Current sets
''' it on the outgoing message of the current OperationContext (inside an OperationContextScope)
''' and reads it from the incoming one.
''' </summary>
Public Class MELRADEXMsgHeader(Of T)
    Public Const HeaderNamespace As String = "http://vendor.example/MELRADEXMsgHeader"

    Public Shared Property Current(Name As String) As T
        Get
            Return ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, Name)
        End Get
        Set(value As T)
            Dim Headers As MessageHeaders = OperationContext.Current.OutgoingMessageHeaders
            Dim Index As Integer = Headers.FindHeader(Name, HeaderNamespace)
            If Index >= 0 Then Headers.RemoveAt(Index)
            Headers.Add(MessageHeader.CreateHeader(Name, HeaderNamespace, value))
        End Set
    End Property

    ''' <summary>The header's value; the type's default when the message has no such header.</summary>
    Public Shared Function ValueFromHeaders(Headers As MessageHeaders, Name As String) As T
        Dim Index As Integer = Headers.FindHeader(Name, HeaderNamespace)
        If Index < 0 Then Return Nothing
        Return Headers.GetHeader(Of T)(Index)
    End Function
End Class

' Members of the status hub's data that 020 reads.

''' <summary>The size of a contract object as the channel serializes it (DataContractSerializer).</summary>
Friend Module ContractSize
    Public Function SerializedSize(Item As Object) As Integer
        If Item Is Nothing Then Return 0
        Using Buffer As New IO.MemoryStream()
            Call New DataContractSerializer(Item.GetType()).WriteObject(Buffer, Item)
            Return CInt(Buffer.Length)
        End Using
    End Function
End Module

Partial Public Class StatusPackage
    ''' <summary>Bytes this package takes in a message (the hub splits its sends by it).</summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Return SerializedSize(Me)
        End Get
    End Property
End Class

Partial Public Class StatusAlert
    Public ReadOnly Property ClassSize As Integer
        Get
            Return SerializedSize(Me)
        End Get
    End Property
End Class

Partial Public Class LogRecord
    Public ReadOnly Property ClassSize As Integer
        Get
            Return SerializedSize(Me)
        End Get
    End Property
End Class

Partial Public Class CommandRequest
    ''' <summary>The query of a status-alert request; a response clears it.</summary>
    <DataMember()> Public StatusAlertQuery As String
End Class

''' <summary>Status packages for one subscriber, as one serialized object.</summary>
<DataContract()> Public Class StatusPackages
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public Packages As StatusPackage()
End Class

Partial Public Class StatusServiceStatus
    <Flags()> Public Enum Status_Flags
        None = 0
        ClientTooOld = &H1
        ClientReady = &H2
        Refresh = &H4
        GetLicense = &H8
        RefreshLicenses = &H10
    End Enum

    <DataMember()> Public Flags As Status_Flags
    <DataMember()> Public CurrentUTCTime As DateTime
    <DataMember()> Public DBDateZero As DateTime
    <DataMember()> Public ServiceStartTime As DateTime
    <DataMember()> Public ServiceVersionString As String
    <DataMember()> Public ServiceVersion As Integer
    <DataMember()> Public ServiceRelease As Integer
    <DataMember()> Public TimeZoneUtcOffset As Integer
    ''' <summary>Seconds the client waits before its next job request.</summary>
    <DataMember()> Public JobRequestDelay As Integer

    Public Overrides Function ToString() As String
        Return String.Format("Flags={0}, ServiceVersionString={1}, ServiceStartTime={2:yyyy-MM-dd HH:mm:ss}, JobRequestDelay={3}", Flags, ServiceVersionString, ServiceStartTime, JobRequestDelay)
    End Function
End Class

''' <summary>
''' An object sent in serialized form (for clients that take it): its kind, the method and the
''' bytes. Protocol buffers (protobuf-net) serialize only types that carry member numbers.
''' </summary>
Partial Public Class MELRADEXSerialized
    Public Enum Methods
        None = 0
        ProtoBuf = 1
    End Enum
    Public Enum ObjectTypes
        None = 0
        StatusPackages = 1
    End Enum

    <DataMember()> Public Method As Methods
    <DataMember()> Public ObjectType As ObjectTypes
    <DataMember()> Public Data As Byte()

    Public ReadOnly Property ClassSize As Integer
        Get
            Return If(Data Is Nothing, 0, Data.Length)
        End Get
    End Property

    Public Sub SerializeObjectWithProtoBuf(Item As Object)
        Using Buffer As New IO.MemoryStream()
            ProtoBuf.Serializer.NonGeneric.Serialize(Buffer, Item)
            Data = Buffer.ToArray()
        End Using
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Method={0}, ObjectType={1}, ClassSize={2:n0}", Method, ObjectType, ClassSize)
    End Function
End Class
