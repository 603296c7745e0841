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
