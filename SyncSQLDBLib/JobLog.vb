''' <summary>
''' Holds one logged event in plain properties, with no logic. BytesCopied, Duration and MsgNum are
''' Nullable and stay Nothing until set, whereas ErrNum, EventNum and the other value-type fields
''' default to zero. RelationId and ScheduleId share their names with JobDefinition's fields.
''' </summary>
Public Class JobLog
    Public Property AgentName As String
    Public Property BytesCopied As Decimal?
    Public Property Duration As Double?
    Public Property ErrNum As Int32
    Public Property EventCategory As Int16
    Public Property EventDesc As String
    Public Property EventDesc2 As String
    Public Property EventNum As Int32
    Public Property EventSeverity As Int16
    Public Property EventSource As String
    Public Property EventTime As DateTime
    Public Property ExecId As Int32
    Public Property FileName As String
    Public Property FileName2 As String
    Public Property Flags As Int32
    Public Property MsgNum As Int32?
    Public Property RelationId As Int32
    Public Property ScheduleId As Int32
    Public Property UserId As String
End Class
