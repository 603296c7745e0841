''' <summary>
''' The change-journal position saved for one root path, a row of RootCheckpoints.
''' </summary>
Public Class RootCheckpoint
    Public Property Flags As Integer
    Public Property JournalId As Long
    Public Property LastJournalEventTime As Date
    Public Property RootPathId As Guid
    Public Property USNCheckpoint As Long
End Class
