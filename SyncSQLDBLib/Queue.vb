''' <summary>
''' Plain data carrier for one queue entry, with no behavior, where only the three Nullable
''' properties can hold Nothing.
''' </summary>
Public Class Queue
    Public Property EventType As Short
    Public Property FileRetries As Nullable(Of Integer)
    Public Property Flags As Integer
    Public Property OpenRetries As Nullable(Of Integer)
    ''' <summary>
    ''' Unlike QRunTime, this can be Nothing, which tells an unset time apart from Date.MinValue.
    ''' </summary>
    Public Property OrigQRunTime As Nullable(Of Date)
    Public Property QID As String
    Public Property QItemSubPath As String
    Public Property QItemSubPath2 As String
    Public Property QItemSubPath3 As String
    Public Property QItemSubPath4 As String
    Public Property QRunTime As Date
    Public Property RelationId As Integer
    Public Property RootIdx As Short

End Class
