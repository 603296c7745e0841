''' <summary>
''' A plain data holder: NextBackupThin is nullable but NextArchiveThin is not, so only the former
''' can be left unset.
''' </summary>
Public Class Node
    Public Property Flags As Integer
    Public Property NextArchiveThin As DateTime
    Public Property NextBackupThin As DateTime?
    Public Property NodeId As Integer
    Public Property NodeName As String
    Public Property ParentNodeId As Integer
    Public Property RelationId As Integer
End Class
