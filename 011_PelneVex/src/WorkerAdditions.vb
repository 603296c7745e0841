' Added by the worker helper (009): the file attributes that the worker tests and masks, under
' the names it uses, with the Windows SDK's FILE_ATTRIBUTE_* values.
Namespace Global.PelneVex
Partial Public Class WinAPIs
  <Flags()> Public Enum FileAttributes As Integer
    FILE_ATTRIBUTE_READONLY = &H1
    FILE_ATTRIBUTE_HIDDEN = &H2
    FILE_ATTRIBUTE_SYSTEM = &H4
    System = FILE_ATTRIBUTE_SYSTEM
    FILE_ATTRIBUTE_DIRECTORY = &H10
    Directory = FILE_ATTRIBUTE_DIRECTORY
    Archive = &H20
    FILE_ATTRIBUTE_NORMAL = &H80
    FILE_ATTRIBUTE_TEMPORARY = &H100
    FILE_ATTRIBUTE_SPARSE_FILE = &H200
    FILE_ATTRIBUTE_REPARSE_POINT = &H400
    ReparsePoint = FILE_ATTRIBUTE_REPARSE_POINT
    FILE_ATTRIBUTE_COMPRESSED = &H800
    Compressed = FILE_ATTRIBUTE_COMPRESSED
    FILE_ATTRIBUTE_OFFLINE = &H1000
    FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = &H2000
    FILE_ATTRIBUTE_ENCRYPTED = &H4000
    Encrypted = FILE_ATTRIBUTE_ENCRYPTED
  End Enum
End Class
End Namespace
