''' <summary>
''' Holds one record of job figures as settable auto-properties, with no logic, validation or
''' defaults beyond the language's own. Counters and Decimal byte totals start at zero, strings at
''' Nothing and dates at DateTime.MinValue. FileAction is the only nullable member, so only it can
''' tell an unset value from zero. Nothing here keeps the totals in line with the counts, or
''' StartTime, CompletionTime and Duration in line with each other.
''' </summary>
Public Class JobStatistic
    Public Property BytesCopied As Decimal
    Public Property BytesDeleted As Decimal
    Public Property BytesTransmitted As Decimal
    Public Property CompletionTime As DateTime
    Public Property DeltaEfficiency As Single
    Public Property Duration As Double
    Public Property EventNum As Integer
    Public Property ExecId As Integer
    Public Property FileAction As Integer?
    Public Property FileName As String
    Public Property FilesAdded As Integer
    Public Property FilesAltered As Integer
    Public Property FilesRemoved As Integer
    Public Property FilesReplaced As Integer
    Public Property FilesScanned As Integer
    Public Property Flags As Integer
    Public Property FoldersAdded As Integer
    Public Property FoldersAltered As Integer
    Public Property FoldersRemoved As Integer
    Public Property FoldersScanned As Integer
    Public Property IsSource As Boolean
    Public Property LocalDeltaBytes As Decimal
    Public Property NumErrors As Integer
    Public Property NumExceptions As Integer
    Public Property RelationId As Integer
    Public Property RootNum As Integer
    Public Property ScheduleId As Integer
    Public Property Server As String
    Public Property SourceBytes As Decimal
    Public Property SourceBytesForDelta As Decimal

    Public Property StartTime As DateTime
    Public Property Subfolder As String
    Public Property UsedDeltas As Boolean
    Public Property UserId As String
End Class
