' AccessFlags, the type that 003's AzureBlobStorage.GetBlobStream
' takes; the two Windows access rights that 016-018 use most,
' with the Windows SDK's values.
Namespace Global.PelneVex
Partial Public Class MELRADEXEnums
  <Flags> Public Enum AccessFlags As Integer
    GENERIC_READ = &H80000000
    GENERIC_WRITE = &H40000000
    ' The file-IO service's names (016/017), with the Windows SDK's values.
    Read_Data = &H1
    Write_Data = &H2
    WRITE = &H2
    READ_CONTROL = &H20000
    WRITE_DAC = &H40000
    WRITE_OWNER = &H80000
    ACCESS_SYSTEM_SECURITY = &H1000000
    GenericRead = GENERIC_READ
    CACHE_DATA = 0 ' no bit of its own in the Windows access mask
  End Enum
End Class
End Namespace
