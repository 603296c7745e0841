' Added by the small-parts helper: AccessFlags, the type that 003's AzureBlobStorage.GetBlobStream
' takes (its members in the build name none); the two Windows access rights that 016-018 use most,
' with the Windows SDK's values. Callers that come into the build add the members they name.
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  <Flags> Public Enum AccessFlags As Integer
    GENERIC_READ = &H80000000
    GENERIC_WRITE = &H40000000
  End Enum
End Class
End Namespace
