''' <summary>
''' Holds one record as settable auto-properties, with no logic. Source and destination fields come
''' in matching pairs: attributes, create and modify dates, Decimal sizes and root indexes.
''' OrigFileAction, OrigSourceRootIdx and OrigDestRootIdx sit beside FileAction, SourceRootIdx and
''' DestRootIdx, so both the current and the original values can be held at once. Only DestRootIdx
''' is nullable, and QID and USN are held as strings rather than numbers.
''' </summary>
Public Class Preview

    Public Property ArchiveFileVerNum As Integer
    Public Property ArchiveSelVerNum As Integer
    Public Property ArchiveType As Byte
    Public Property ArchiveVerPrior As Integer
    Public Property DestAttr As Integer
    Public Property DestCreateDate As DateTime
    Public Property DestFileSize As Decimal
    Public Property DestModDate As DateTime
    Public Property DestRootIdx As Short?
    Public Property EventId As Integer
    Public Property FileAction As Byte
    Public Property FileHistoryFlags As Integer
    Public Property FileId As Integer
    Public Property FileName As String
    Public Property Flags As Integer
    Public Property NewFileName As String
    Public Property NewNodeId As Integer
    Public Property NodeId As Integer
    Public Property NumVersions As Short
    Public Property OrigDestRootIdx As Short
    Public Property OrigFileAction As Byte
    Public Property OrigSourceRootIdx As Short
    Public Property QID As String
    Public Property RelationId As Integer
    Public Property RuleNum As Short
    Public Property ScheduleId As Integer
    Public Property SourceAttr As Integer
    Public Property SourceCreateDate As DateTime
    Public Property SourceFileSize As Decimal
    Public Property SourceModDate As DateTime
    Public Property SourceRootIdx As Short
    Public Property TriggerRootIdx As Short
    Public Property USN As String

End Class
