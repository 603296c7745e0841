' The members of the journal data that 018 ZennoRio (the change-journal service) and its
' clients read, beside JournalData.vb.

''' <summary>The path of a file that the journal names by its FRN.</summary>
<DataContract()> Public Class FilePathData
    <DataMember()> Public Path As String
End Class

''' <summary>The journal's answer to a RequestMonitor: its RequestId and the error, if any.</summary>
Partial Public Class ResponseToRequest
    <DataMember()> Public ExData As DorleTra.MELRADEXExceptionData

    Public Overrides Function ToString() As String
        Return String.Format("ResponseToRequest RequestId={0}{1}", RequestId,
                             If(ExData Is Nothing, "", ", Error=" & ExData.Message))
    End Function
End Class

''' <summary>The locks of a job, exchanged with the journal service block by block.</summary>
Partial Public Class LockList
    <Flags()> Public Enum LockList_Flags
        None = 0
        NeedFullLockList = &H1
        NewFullLockList = &H2
    End Enum

    <DataMember()> Public ComServiceId As Guid
    <DataMember()> Public Flags As LockList_Flags
    <DataMember()> Public Locks As List(Of LockStatus)

    Public Overrides Function ToString() As String
        Return String.Format("LockList JobKey={0}, BlockNumber={1}, Flags={2}, Locks={3}", JobKey, BlockNumber, Flags,
                             If(Locks Is Nothing, 0, Locks.Count))
    End Function
End Class

''' <summary>Counters of one journaled volume.</summary>
Partial Public Class JrnlVolumeStatistics
    <DataMember()> Public DriveLetter As String
    <DataMember()> Public RootsOnVolume As Integer
End Class

''' <summary>Counters of one job that the journal service watches for.</summary>
Partial Public Class JrnlJobStatistics
    <DataMember()> Public JobKey As Guid
    <DataMember()> Public JobDisplayId As String
    <DataMember()> Public RequesterMachine As String
    <DataMember()> Public RequestsQueued As Integer
    <DataMember()> Public RootPaths As Integer
    <DataMember()> Public LocksHeld As Integer
    <DataMember()> Public ExpectedLockListBlockNumber As Long
End Class

''' <summary>Shared members of the file-IO contracts: the message numbers of the journal's errors.</summary>
Public Class MELRADEXFileIOSharedClass
    ''' <summary>Message numbers (MELRADEX_Msg) that the journal reader raises.</summary>
    Public Enum eMsgs
        UnableToStartMELRADEXFileEventMonitor1s2s = 4912
        UnableToOpenRootDir1s2s = 4913
    End Enum
End Class
