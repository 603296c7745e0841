' Data of the change-journal service (018 MELRADEXFileJrnl).

''' <summary>The journal service's answer to GetServiceStatus.</summary>
<DataContract()> Public Class JrnlServiceStatus
    <Flags()> Public Enum JrnlStatusRq_ClientFlags
        None = 0
        ReturnStatistics = &H1
    End Enum

    <Flags()> Public Enum JrnlStatus_Flags
        None = 0
        InvalidClientVersion = &H1
    End Enum

    <DataMember()> Public Flags As JrnlStatus_Flags
    <DataMember()> Public ServiceVersion As Integer
    <DataMember()> Public ServiceRelease As Integer
    <DataMember()> Public ServiceVersionString As String
    <DataMember()> Public ServiceStartTime As DateTime
    <DataMember()> Public CurrentUTCTime As DateTime
    <DataMember()> Public DBDateZero As DateTime
    <DataMember()> Public TimeZoneUtcOffset As Integer
    <DataMember()> Public Volumes As List(Of JrnlVolumeStatistics)
    <DataMember()> Public Jobs As List(Of JrnlJobStatistics)
End Class

''' <summary>Counters of one journaled volume.</summary>
<DataContract()> Partial Public Class JrnlVolumeStatistics
End Class

''' <summary>Counters of one job that the journal service watches for.</summary>
<DataContract()> Partial Public Class JrnlJobStatistics
End Class

''' <summary>A rule of a monitored root: which subfolders and file masks it covers.</summary>
<DataContract()> Public Class MonitorRule
    <DataContract()> Public Class TSubfolder
        <DataMember()> Public SubfolderMask As String
        <DataMember()> Public Exclude As Boolean
    End Class

    <DataContract()> Public Class TFileMask
        <DataMember()> Public Mask As String
        <DataMember()> Public Exclude As Boolean
    End Class

    <Flags()> Public Enum MonitorRule_Flags
        None = 0
        DoOnDemandSource = &H1
        DoSubs = &H2
        NoSyncRule = &H4
        UsePermissionMask = &H8
    End Enum

    <DataMember()> Public RuleNumber As Integer
    <DataMember()> Public Flags As MonitorRule_Flags
    <DataMember()> Public IncludeAttr As Integer
    <DataMember()> Public ExcludeAttr As Integer
    <DataMember()> Public ReturnPermissionChanges As Boolean
    <DataMember()> Public Subfolders As TSubfolder()
    <DataMember()> Public FileMasks As TFileMask()
End Class

''' <summary>Flags of a CurrentState request (RequestMonitor.Flags).</summary>
<Flags()> Public Enum CurrentState_RequestorFlags
    None = 0
    StartEndMessages = &H10000
End Enum

''' <summary>A job's request to the journal service: start or stop watching a root, query its state.</summary>
<DataContract()> Public Class RequestMonitor
    Public Enum RequestTypes
        None = 0
        StartMonitoring
        EndRelation
        CurrentState
        GetJournalMonitor
        GetSpecificFiles
        JournalResize
        RoleReversal
        eQueryJournal
        requestcore_Remove
    End Enum

    <Flags()> Public Enum RequestFlags
        None = 0
        Flags_None = 0
        IncludeAclChanges = &H1
        ReturnAgeOldest = &H2
        ReturnAllLocalDirs = &H4
        ReturnLockMsgs = &H8
        SeparateAdmin = &H10
        UseLockController = &H20
        UseReducedUSNQueueSize = &H40
    End Enum

    <DataMember()> Public RequestId As Guid
    <DataMember()> Public RequestType As RequestTypes
    <DataMember()> Public Flags As RequestFlags
    <DataMember()> Public JobId As Guid
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public JobDisplayId As String
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public RequesterMachine As String
    <DataMember()> Public RootKey As String
    <DataMember()> Public RootPath As String
    <DataMember()> Public Rules As MonitorRule()
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public RootIndex As Integer
    <DataMember()> Public StartJournalId As Long
    <DataMember()> Public StartUSN As Long
    <DataMember()> Public StopUSN As Long
    <DataMember()> Public MaxJournalSize As Long
    <DataMember()> Public ViaServiceBus As Boolean

    Public Function Clone() As RequestMonitor
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>The locks that a job holds, exchanged with the journal service block by block.</summary>
<DataContract()> Partial Public Class LockList
    <DataMember()> Public RequestId As Guid
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public BlockNumber As Integer
    <DataMember()> Public ClientVersion As Integer
    <DataMember()> Public ViaServiceBus As Boolean

    Public Function Clone() As LockList
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>The journal service's answer to a request.</summary>
<DataContract()> Partial Public Class ResponseToRequest
    <DataMember()> Public RequestId As Guid

    Public Function Clone() As ResponseToRequest
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>The journal's changes for a job, sent back to it.</summary>
<DataContract()> Public Class ResponseQueryJournal
    <DataMember()> Public RequestId As Guid
    <DataMember()> Public ExData As DorleTra.MELRADEXExceptionData
    <DataMember()> Public JournalId As Long
    <DataMember()> Public FirstUSN As Long
    <DataMember()> Public USNCurrentEnd As Long
    <DataMember()> Public JournalSize As Long
    <DataMember()> Public MaximumSize As Long
    <DataMember()> Public AgeOldest As TimeSpan

    Public Function Clone() As ResponseQueryJournal
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>Monitor events for a job.</summary>
<DataContract()> Partial Public Class ResponseMonitorEvents
    <DataMember()> Public RequestId As Guid
    <DataMember()> Public JobId As Guid
    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public NumRecsRead As Integer
    <DataMember()> Public NumRecsReturned As Integer
    <DataMember()> Public Events As List(Of MonitorEvent)

    Public Function Clone() As ResponseMonitorEvents
        Return DeepCopy(Me)
    End Function
End Class

''' <summary>One change the journal service saw on a watched root, or a request to scan it.</summary>
<DataContract()> Public Class MonitorEvent
    ''' <summary>Single bits, and in ScanRequestMask the number of the scan that is asked for.</summary>
    <Flags()> Public Enum EventFlags
        None = 0
        Checkpoint = &H1
        FileClosed = &H2
        StopUSN = &H4
        ScanArchiveVersionsChanged = &H100
        ScanJournalUnwanted = &H200
        ScanEventFilterLost = &H300
        ScanJournalWrapped = &H400
        ScanBackupThin = &H500
        ScanJournalMissing = &H600
        ScanRequestMask = &HF00
    End Enum

    <DataMember()> Public Flags As EventFlags
    <DataMember()> Public RelationId As Integer
    <DataMember()> Public RootIndex As Integer
    <DataMember()> Public RuleIndex As Integer
    <DataMember()> Public Subfolder As String
    <DataMember()> Public FileName As String
    <DataMember()> Public FileAttributes As Integer
    <DataMember()> Public FRN As FRN
    <DataMember()> Public USN As Long
    <DataMember()> Public NextUSN As Long
    <DataMember()> Public USN_ReasonCode As Integer
    ''' <summary>When the change happened, as a file time (UTC): the worker reads and writes it so, as the journal keeps its times.</summary>
    <DataMember()> Public EventTimestamp As Long
    <DataMember()> Public SPIEx As DorleTra.MELRADEXExceptionData

    Public ReadOnly Property FileIOAttributes As IO.FileAttributes
        Get
            Return CType(FileAttributes, IO.FileAttributes)
        End Get
    End Property
End Class
