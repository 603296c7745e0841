' Added by the worker helper (009): the keys under which the worker gathers FileAction and
' FileHistory rows to write (the entity keys of the model: RelationId and FileId, and RootPathId
' for a history row), and the count of history deletes not yet written with its change event.
Partial Public Class FileAction
    Public Structure FileActionKey
        Public RelationId As Int32
        Public FileId As Int64
    End Structure

    Public ReadOnly Property FileActionKeyValue As FileActionKey
        Get
            Return New FileActionKey With {.RelationId = RelationId, .FileId = FileId}
        End Get
    End Property
End Class

Partial Public Class FileHistory
    Public Structure FileHistoryKey
        Public RelationId As Int32
        Public FileId As Int64
        Public RootPathId As Guid
    End Structure

    Public ReadOnly Property FileHistoryKeyValue As FileHistoryKey
        Get
            Return New FileHistoryKey With {.RelationId = RelationId, .FileId = FileId, .RootPathId = RootPathId}
        End Get
    End Property
End Class

Partial Public Class SyncSQLDB
    Public Event PendingDeleteCountChanged(ByVal NewCount As Long)

    Private m_PendingDeleteCount As Long
    ''' <summary>History record deletes queued and not yet written; a change raises PendingDeleteCountChanged.</summary>
    Public Property PendingDeleteCount As Long
        Get
            Return m_PendingDeleteCount
        End Get
        Set(value As Long)
            If value <> m_PendingDeleteCount Then
                m_PendingDeleteCount = value
                RaiseEvent PendingDeleteCountChanged(value)
            End If
        End Set
    End Property
End Class

' Added by the worker helper (009): flag names the worker tests on the model's rows.
<Flags> Public Enum RelationRulePaths_Flags As Integer
    Selected = &H1
End Enum

''' <summary>FtpProfiles.Flags: bits 2 and 4 choose the TLS cipher set (RootPathItem); the next bit
''' lets the connection ignore certificate errors.</summary>
<Flags> Public Enum FTPProfileFlags As Integer
    FTP_IgnoreCertificateErrors = &H8
End Enum

' Added by the worker helper (009): the bit of RelationRoots.Flags that marks a read-only job; the
' worker's MakeJobBusy tests the same bit as 524288.
<Flags> Public Enum RelationJobFlags As Integer
    RelJob_Flags_ReadOnly = 524288
End Enum

Namespace Entity
    ''' <summary>Bits of Schedules.Flags that the worker's scheduling tests (values ours).</summary>
    <Flags> Public Enum ScheduleFlags As Integer
        ''' <summary>The primary schedule of a SQL backup, which its subordinate log and differential
        ''' schedules trigger (the worker's Flags_CustomSQLBackup bit): its end date does not hold it.</summary>
        sfIncludeSubordinateTriggers = PelneVex.SureSyncEnums.SchedulesFlags.Flags_CustomSQLBackup
    End Enum
End Namespace
