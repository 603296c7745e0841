Imports System.ServiceModel.Channels
Imports DorleTra

''' <summary>
''' Wraps an endpoint's message encoder and counts the encoded bytes that it reads and writes,
''' per remote endpoint (the address authority), into MELRADEXThrottle.cMELRADEXThrottle.
''' Messages larger than MaxMessageSize are logged.
''' </summary>
Public Class CountingEncoderBindingElement
    Inherits MessageEncodingBindingElement

    ''' <summary>
    ''' Owner of the log. It may be Nothing: Counted then skips both log messages but still adds the
    ''' bytes.
    ''' </summary>
    Private ReadOnly m_clsMELRADEX As MELRADEXCommon
    Private ReadOnly m_Inner As MessageEncodingBindingElement
    ''' <summary>
    ''' Key for the endpoint totals. MELRADEXThrottle upper-cases it and cuts it at its last colon
    ''' unless it ends in ']', so "srv:808" and "SRV" add to one entry.
    ''' </summary>
    Private ReadOnly m_Authority As String
    Private ReadOnly m_EndpointName As String
    ''' <summary>
    ''' Size above which Counted logs a message. A value of 0 or less turns that log off.
    ''' </summary>
    Private ReadOnly m_MaxMessageSize As Integer

    ''' <summary>
    ''' InnerElement must be a MessageEncodingBindingElement. For any other binding element, CType
    ''' throws InvalidCastException.
    ''' </summary>
    Public Sub New(clsMELRADEX As MELRADEXCommon, InnerElement As BindingElement, Authority As String, EndpointName As String, MaxMessageSize As Integer)
        m_clsMELRADEX = clsMELRADEX
        m_Inner = CType(InnerElement, MessageEncodingBindingElement)
        m_Authority = Authority
        m_EndpointName = EndpointName
        m_MaxMessageSize = MaxMessageSize
    End Sub

    ''' <summary>
    ''' The version is kept only by the inner element, so setting it here changes the inner
    ''' encoder's version.
    ''' </summary>
    Public Overrides Property MessageVersion As MessageVersion
        Get
            Return m_Inner.MessageVersion
        End Get
        Set(value As MessageVersion)
            m_Inner.MessageVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Under Mono the TCP transport frames only its own encoder types, so there the inner
    ''' encoder is handed out as it is and nothing is counted.
    ''' </summary>
    Private Shared ReadOnly RunsOnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>
    ''' The factory made here wraps the inner element's own factory, so the encoders it hands out
    ''' report to this element's Counted.
    ''' </summary>
    Public Overrides Function CreateMessageEncoderFactory() As MessageEncoderFactory
        If RunsOnMono Then Return m_Inner.CreateMessageEncoderFactory
        Return New CountingEncoderFactory(Me, m_Inner.CreateMessageEncoderFactory)
    End Function

    ''' <summary>
    ''' The copy gets a clone of the inner element, so setting the copy's MessageVersion leaves this
    ''' one alone. The common object is shared.
    ''' </summary>
    Public Overrides Function Clone() As BindingElement
        Return New CountingEncoderBindingElement(m_clsMELRADEX, m_Inner.Clone, m_Authority, m_EndpointName, m_MaxMessageSize)
    End Function

    ''' <summary>
    ''' Properties are answered by the inner element, so callers see its settings as if no wrapper
    ''' were there.
    ''' </summary>
    Public Overrides Function GetProperty(Of T As Class)(context As BindingContext) As T
        Return m_Inner.GetProperty(Of T)(context)
    End Function

    ''' <summary>
    ''' The transport below finds its message encoder by looking for this element in
    ''' BindingParameters. Without it, the transport would use its default encoder and nothing would
    ''' be counted.
    ''' </summary>
    Public Overrides Function BuildChannelFactory(Of TChannel)(context As BindingContext) As IChannelFactory(Of TChannel)
        context.BindingParameters.Add(Me)
        Return context.BuildInnerChannelFactory(Of TChannel)()
    End Function

    Public Overrides Function CanBuildChannelFactory(Of TChannel)(context As BindingContext) As Boolean
        Return context.CanBuildInnerChannelFactory(Of TChannel)()
    End Function

    ''' <summary>
    ''' As for channel factories, the listener's transport picks this element up from
    ''' BindingParameters.
    ''' </summary>
    Public Overrides Function BuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As IChannelListener(Of TChannel)
        context.BindingParameters.Add(Me)
        Return context.BuildInnerChannelListener(Of TChannel)()
    End Function

    Public Overrides Function CanBuildChannelListener(Of TChannel As {Class, IChannel})(context As BindingContext) As Boolean
        Return context.CanBuildInnerChannelListener(Of TChannel)()
    End Function

    ''' <summary>
    ''' Called after each buffered read and write, with the encoded size of one message. Endpoint
    ''' totals are always added. Task totals are added only when the message is open and carries a
    ''' non-empty task id header.
    ''' </summary>
    Private Sub Counted(Bytes As Integer, IsRead As Boolean, Message As Message)
        MELRADEXThrottle.cMELRADEXThrottle.AddEndpointBytes(m_Authority, Bytes, IsRead)
        ' A file task's message (its headers name the job and task) is counted for the task too.
        Dim JobId As Guid = Guid.Empty, TaskId As Guid = Guid.Empty
        ' A closed message's headers can no longer be read. A message that has just been written
        ' is in the Written state, not Closed, so writes still reach the header check.
        If Message IsNot Nothing AndAlso Message.State <> MessageState.Closed Then
            JobId = MELRADEXFileIOShared.MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, MELRADEXFileIOShared.SharedHelper.JobIdHeader)
            TaskId = MELRADEXFileIOShared.MELRADEXMsgHeader(Of Guid).ValueFromHeaders(Message.Headers, MELRADEXFileIOShared.SharedHelper.FileTaskIdHeader)
            ' JobId is recorded as found, even Guid.Empty. A message without the task header
            ' counts for its endpoint only.
            If TaskId <> Guid.Empty Then MELRADEXThrottle.cMELRADEXThrottle.AddTaskBytes(TaskId, JobId, Bytes, IsRead)
        End If
        If MELRADEXFileIOShared.SharedHelper.TraceSerializedSizes AndAlso m_clsMELRADEX IsNot Nothing AndAlso m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Endpoint={0}, {1} {2:n0} bytes, TaskId={3}", m_EndpointName, If(IsRead, "read", "wrote"), Bytes, TaskId), True, True)
        End If
        ' Example: with MaxMessageSize 65536, a 70,000-byte message is logged and a 65,536-byte
        ' one is not. With 0, nothing is logged.
        If Bytes > m_MaxMessageSize AndAlso m_MaxMessageSize > 0 AndAlso m_clsMELRADEX IsNot Nothing AndAlso m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Endpoint={0}, message of {1:n0} bytes exceeds MaxMessageSize={2:n0}", m_EndpointName, Bytes, m_MaxMessageSize), True, True)
        End If
    End Sub

    ''' <summary>
    ''' Hands out one shared counting encoder, plus a new one for each session encoder the inner
    ''' factory creates.
    ''' </summary>
    Private Class CountingEncoderFactory
        Inherits MessageEncoderFactory
        Private ReadOnly m_Encoder As CountingEncoder
        Private ReadOnly m_InnerFactory As MessageEncoderFactory
        Public Sub New(Owner As CountingEncoderBindingElement, InnerFactory As MessageEncoderFactory)
            m_InnerFactory = InnerFactory
            ' The shared encoder is made once, over the inner factory's Encoder at construction
            ' time.
            m_Encoder = New CountingEncoder(Owner, InnerFactory.Encoder)
        End Sub
        Public Overrides ReadOnly Property Encoder As MessageEncoder
            Get
                Return m_Encoder
            End Get
        End Property
        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return m_InnerFactory.MessageVersion
            End Get
        End Property
        ''' <summary>
        ''' The factory keeps no owner of its own, so the shared encoder's Owner ties the session
        ''' encoder to the same element.
        ''' </summary>
        Public Overrides Function CreateSessionEncoder() As MessageEncoder
            Return New CountingEncoder(m_Encoder.Owner, m_InnerFactory.CreateSessionEncoder)
        End Function
    End Class

    ''' <summary>
    ''' Delegates everything to the inner encoder and adds counting only on the buffered read and
    ''' write.
    ''' </summary>
    Private Class CountingEncoder
        Inherits MessageEncoder
        Friend ReadOnly Owner As CountingEncoderBindingElement
        Private ReadOnly m_Inner As MessageEncoder
        Public Sub New(Owner As CountingEncoderBindingElement, Inner As MessageEncoder)
            Me.Owner = Owner
            m_Inner = Inner
        End Sub
        Public Overrides ReadOnly Property ContentType As String
            Get
                Return m_Inner.ContentType
            End Get
        End Property
        Public Overrides ReadOnly Property MediaType As String
            Get
                Return m_Inner.MediaType
            End Get
        End Property
        Public Overrides ReadOnly Property MessageVersion As MessageVersion
            Get
                Return m_Inner.MessageVersion
            End Get
        End Property
        Public Overrides Function IsContentTypeSupported(contentType As String) As Boolean
            Return m_Inner.IsContentTypeSupported(contentType)
        End Function
        Public Overrides Function GetProperty(Of T As Class)() As T
            Return m_Inner.GetProperty(Of T)()
        End Function
        ''' <summary>
        ''' Counts the size of the incoming segment after decoding, so Counted can read the task
        ''' headers of the decoded message. If the inner encoder throws, nothing is counted.
        ''' </summary>
        Public Overloads Overrides Function ReadMessage(buffer As ArraySegment(Of Byte), bufferManager As System.ServiceModel.Channels.BufferManager, contentType As String) As Message
            Dim Count As Integer = buffer.Count
            Dim Result As Message = m_Inner.ReadMessage(buffer, bufferManager, contentType)
            Owner.Counted(Count, True, Result)
            Return Result
        End Function
        ''' <summary>
        ''' Streamed reads go straight to the inner encoder and add to no count.
        ''' </summary>
        Public Overloads Overrides Function ReadMessage(stream As IO.Stream, maxSizeOfHeaders As Integer, contentType As String) As Message
            Return m_Inner.ReadMessage(stream, maxSizeOfHeaders, contentType)
        End Function
        ''' <summary>
        ''' Result.Count is the length of the encoded message, not including the messageOffset bytes
        ''' left free before it in the segment.
        ''' </summary>
        Public Overloads Overrides Function WriteMessage(message As Message, maxMessageSize As Integer, bufferManager As System.ServiceModel.Channels.BufferManager, messageOffset As Integer) As ArraySegment(Of Byte)
            Dim Result = m_Inner.WriteMessage(message, maxMessageSize, bufferManager, messageOffset)
            Owner.Counted(Result.Count, False, message)
            Return Result
        End Function
        ''' <summary>
        ''' Streamed writes, like streamed reads, are not counted.
        ''' </summary>
        Public Overloads Overrides Sub WriteMessage(message As Message, stream As IO.Stream)
            m_Inner.WriteMessage(message, stream)
        End Sub
    End Class
End Class
