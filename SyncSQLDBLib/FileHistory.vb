''' <summary>
''' Holds one file record in plain properties, with no logic of its own. Several values sit beside
''' an Orig-prefixed counterpart (OrigAttr, OrigDate, OrigFileAction, OrigDirAction). Dates use
''' Decimal, except ModificationDate, which is a DateTime.
''' </summary>
Public Class FileHistory
    Public Property AlterDate As Decimal
    Public Property Attributes As Int32
    Public Property CreateDate As Decimal
    Public Property DirAction As Byte
    Public Property FileAction As Byte
    Public Property FileId As Int64
    Public Property FileName As String
    Public Property FileSize As Decimal
    Public Property Flags As Int32
    Public Property ModificationDate As DateTime
    Public Property NodeId As Int32
    Public Property OrigAttr As Int32
    Public Property OrigDate As Decimal
    Public Property OrigDirAction As Byte
    Public Property OrigFileAction As Byte
    Public Property RelationId As Int32
    Public Property RootNumber As Int16
    Public Property RootPathId As Guid
End Class
