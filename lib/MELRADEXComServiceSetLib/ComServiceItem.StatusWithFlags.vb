Imports MELRADEXFileIOShared

' The form in which the licence library (025) asks the local service for its
' status with a request flag (Refresh, GetLicense, RefreshLicenses).
Partial Public Class ComServiceItem
    ''' <summary>The service's status for this program (no job), the request given as ClientFlags.</summary>
    Public Function StatusGetServiceStatus(ClientFlags As StatusServiceStatus.Status_Flags) As StatusServiceStatus
        Return StatusGetServiceStatus(Guid.Empty, ParentClass.m_clsMELRADEX.MELRADEXProgramId, ClientFlags)
    End Function
End Class
