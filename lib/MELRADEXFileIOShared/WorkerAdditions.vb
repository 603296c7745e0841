' Added by the worker helper (009): the members of the contracts that the worker (newer engine)
' reads and sets, written from its callers.

''' <summary>One change that the journal service reports for a job's root: the file, its USN
''' record's reason and attributes, and the job's rule that it falls under.</summary>
<DataContract()> Public Class MonitorEvent
    <Flags()> Public Enum EventFlags As Integer
        None = 0
        FileClosed = &H1
        StopUSN = &H2
        Checkpoint = &H4
        ' Events that ask the job for a scan instead of naming a change.
        ScanArchiveVersionsChanged = &H100
        ScanJournalUnwanted = &H200
        ScanEventFilterLost = &H400
        ScanJournalWrapped = &H800
        ScanBackupThin = &H1000
        ScanJournalMissing = &H2000
        ScanRequestMask = ScanArchiveVersionsChanged Or ScanJournalUnwanted Or ScanEventFilterLost Or ScanJournalWrapped Or ScanBackupThin Or ScanJournalMissing
    End Enum

    <DataMember()> Public Flags As EventFlags
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public RootIndex As Integer
    <DataMember()> Public RuleIndex As Integer
    <DataMember()> Public Subfolder As String
    <DataMember()> Public FileName As String
    <DataMember()> Public FileAttributes As Integer
    <DataMember()> Public USN_ReasonCode As Integer
    <DataMember()> Public USN As Long
    <DataMember()> Public NextUSN As Long
    <DataMember()> Public FRN As FRN
    ''' <summary>When the change happened, as a file time (UTC).</summary>
    <DataMember()> Public EventTimestamp As Long
    <DataMember()> Public SPIEx As DorleTra.MELRADEXExceptionData

    Public ReadOnly Property FileIOAttributes As IO.FileAttributes
        Get
            Return CType(FileAttributes, IO.FileAttributes)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("MonitorEvent RelationId={0}, RootIndex={1}, Flags={2}, Reason={3:X}, USN={4}, Path={5}{6}",
                             RelationId, RootIndex, Flags, USN_ReasonCode, USN, Subfolder, FileName)
    End Function
End Class

Partial Public Class ResponseMonitorEvents
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public JobId As Guid
    <DataMember()> Public Events As List(Of MonitorEvent)
    <DataMember()> Public NumRecsRead As Integer
    <DataMember()> Public NumRecsReturned As Integer
End Class

''' <summary>What the worker's lock list names of each lock: the agent that holds it, the job and its root.</summary>
Partial Public Class LockStatus
    <DataMember()> Public ComputerName As String
    <DataMember()> Public LockingServiceSID As String
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public RootIndex As Integer
    <DataMember()> Public RuleIndex As Integer
End Class

''' <summary>The trace items a trace request (RequestTrace.LogDetailLevel) turns on or off, as bits of
''' the log detail levels.</summary>
<Flags()> Public Enum LogTraceItems As Long
    None = 0
    eTrace = PelneVex.MELRADEXEnums.LogDetailLevels.DebugTrace
    eLockDriver = PelneVex.MELRADEXEnums.LogDetailLevels.Driver
    eJournalJob = PelneVex.MELRADEXEnums.LogDetailLevels.JournalDetail
    eJournalIO = PelneVex.MELRADEXEnums.LogDetailLevels.TraceJournal
    eLogMemory = PelneVex.MELRADEXEnums.LogDetailLevels.logMemory
End Enum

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

Partial Public Class CommandRequest
    ''' <summary>The worker's spelling of RequestorGroups.</summary>
    Public Property RequesterGroups As String
        Get
            Return RequestorGroups
        End Get
        Set(value As String)
            RequestorGroups = value
        End Set
    End Property
    ''' <summary>A browse's answer: the versions of the files in the folder browsed.</summary>
    <DataMember()> Public FileVerisons As FileVersion()
End Class

''' <summary>Error numbers of the file-IO service's directory deletes that the worker tells apart:
''' a directory that is not empty (Windows' ERROR_DIR_NOT_EMPTY) and one that was deleted only in
''' part (next after MELRADEXErrCodes' numbers).</summary>
Public Enum FileIOErrorCodes As Integer
    SPI_File_NotEmptyDirectory = 145
    SPI_File_DeletePartialDirectory = 1067
End Enum
