' The product bit of a Servers row's ProductUse that the database utility (031 SyncUtilLib)
' names. 019's MELRADEXServerItem.ProductFlags holds the other bits and leaves
' 64 free; Scheduler takes it.
Partial Public Class DBTables
    Partial Public Class ServersDataTable
        <Flags> Public Enum ProductUseEnum As Integer
            Scheduler = 64
        End Enum
    End Class
End Class
