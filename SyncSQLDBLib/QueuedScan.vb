''' <summary>
''' A folder scan waiting to run, a row of QueuedScans.
''' </summary>
Public Class QueuedScan
    Public Property Flags As Integer
    Public Property FolderId As Long
    Public Property OpenRetryCount As Short
    Public Property OrigWhenToScan As Date
    Public Property Priority As Integer
    Public Property QueuedScanId As Guid
    Public Property RelationId As Integer
    Public Property RelativeScanPath As String
    Public Property RelativeScanPathKey As String
    Public Property RetryCount As Short
    Public Property ScanReason As Short
    Public Property TriggerRootPathId As Guid
    Public Property WhenToScan As Date
End Class
