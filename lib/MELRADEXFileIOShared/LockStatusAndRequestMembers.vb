' The members of the contracts that the worker (009, newer engine)
' reads and sets.

''' <summary>What the worker's lock list names of each lock: the agent that holds it, the job and its root.</summary>
Partial Public Class LockStatus
    <DataMember()> Public ComputerName As String
    <DataMember()> Public LockingServiceSID As String
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public RootIndex As Integer
    <DataMember()> Public RuleIndex As Integer
End Class

Partial Public Class MELRADEXFindData
    <DataMember()> Public Flags As SPIFindData_Flags
    <DataMember()> Public SecurityToReturn As PelneVex.WinAPIs.SECURITY_INFORMATION
    <DataMember()> Public IsArchivePath As Boolean
End Class

Partial Public Class MELRADEXFtpProperties
    <DataMember()> Public UserName As String
    <DataMember()> Public UserPassword As String
    <DataMember()> Public FtpPathIsAbsolute As Boolean
    <DataMember()> Public AllowedTlsCipherSuites As Long
    <DataMember()> Public AllowedTlsProtocols As Integer
    <DataMember()> Public FtpConnectionType As Integer
    <DataMember()> Public FtpSecurityType As Integer
    <DataMember()> Public IgnoreCertificateErrors As Boolean
    <DataMember()> Public UsePassive As Boolean
    <DataMember()> Public UseClearChannelCmds As Boolean
    <DataMember()> Public ProxyType As Integer
    <DataMember()> Public ProxyHostName As String
    <DataMember()> Public ProxyPortNumber As Integer
    <DataMember()> Public ProxyUserName As String
    <DataMember()> Public ProxyPassword As String
    <DataMember()> Public ProxyBypass As String
    <DataMember()> Public TargetTransferRate As Integer?
End Class

Partial Public Class CopyStats
    <DataMember()> Public NumFolders As Integer
End Class

Partial Public Class MELRADEXCredentials
    ''' <summary>The worker's spelling of CredentialFlags.</summary>
    <Flags()> Public Enum CredentialsFlags As Integer
        None = CredentialFlags.None
        UseCallersPermissions = CredentialFlags.UseCallersPermissions
        SentienceAdminChecked = CredentialFlags.SentienceAdminChecked
    End Enum
End Class

Partial Public Class FileTaskRequest
    ''' <summary>What a request acts on, by the number of paths it carries (a file: one).</summary>
    Public Enum RequestTypes As Integer
        File = 1
    End Enum

    ''' <summary>The queue's keys of the jobs' items that kept this request from running.</summary>
    <DataMember()> Public NodeInUseConflicts As List(Of String)
    <DataMember()> Public TransmissionTime As Double

    Public Sub New()
    End Sub

    ''' <summary>A request with NumPaths empty action paths.</summary>
    Public Sub New(ByVal NumPaths As Integer)
        ReDim ActionPaths(NumPaths - 1)
        For Idx As Integer = 0 To NumPaths - 1
            ActionPaths(Idx) = New ActionPath
        Next
    End Sub
End Class


''' <summary>Error numbers of the file-IO service's directory deletes that the worker tells apart:
''' a directory that is not empty (Windows' ERROR_DIR_NOT_EMPTY) and one that was deleted only in
''' part (next after MELRADEXErrCodes' numbers).</summary>
Public Enum FileIOErrorCodes As Integer
    SPI_File_NotEmptyDirectory = 145
    SPI_File_DeletePartialDirectory = 1067
End Enum
