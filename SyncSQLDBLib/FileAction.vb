''' <summary>
''' Holds one file action row as plain auto-properties; FileActionKeyValue, declared in the other
''' Partial FileAction, builds its FileActionKey from this class's RelationId and FileId.
''' </summary>
Public Class FileAction
    Public Property ArchiveVersion As Int32
    Public Property FileId As Int64
    Public Property FileName As String
    Public Property FileNameKey As String
    Public Property IsFolder As Boolean
    Public Property NextArchiveThin As DateTime?
    Public Property NextBackupThin As DateTime?
    ''' <summary>
    ''' Nullable, so Nothing records that no parent id is stored, distinct from a ParentFileId of
    ''' zero.
    ''' </summary>
    Public Property ParentFileId As Int64?
    Public Property Flags As Int32
    ''' <summary>
    ''' Byte, so the stored method code must lie between 0 and 255.
    ''' </summary>
    Public Property Method As Byte
    Public Property NodeId As Int32
    Public Property RelationId As Int32
    Public Property RuleNumber As Int16
    Public Property SaveHistory As Boolean
End Class
