' The keys under which the worker (009) gathers FileAction and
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

' Flag names the worker tests on the model's rows.
<Flags> Public Enum RelationRulePaths_Flags As Integer
    Selected = &H1
End Enum

''' <summary>FtpProfiles.Flags: bits 2 and 4 choose the TLS cipher set (RootPathItem); the next bit
''' lets the connection ignore certificate errors.</summary>
<Flags> Public Enum FTPProfileFlags As Integer
    FTP_IgnoreCertificateErrors = &H8
End Enum

' The bit of RelationRoots.Flags that marks a read-only job; the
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

' The largest block a priority's copies send (0: the service's own).
Partial Public Class PriorityDefinition
    Public Property MaxBlockSize As Integer
End Class

' The history that must be purged before a root path is used (the worker's root path validation
' asks for it), and the deletes that purge it in the background.
Partial Public Class SureSyncEntities
    ''' <summary>
    ''' The root paths whose history purge is pending: marked for delete
    ''' (MFTEnums.RootPath_Flags.RootIsBeingDeleted) while FileHistories still holds rows of them.
    ''' ProgId is the program that asks (MELRADEXProgramIds); every program sees the same pending purges.
    ''' </summary>
    Public Function HistPurgeNeeded(ByVal ProgId As Integer) As IQueryable(Of RootPath)
        Dim Marked As Integer = PelneVex.MFTEnums.RootPath_Flags.RootIsBeingDeleted
        Return From r In RootPaths
               Where (r.Flags And Marked) <> 0 AndAlso FileHistories.Any(Function(h) h.RootPathId = r.RootPathId)
               Select r
    End Function
End Class

Partial Public Class SyncSQLDB
    Private m_BackgroundDeletes As Threading.Thread
    Private ReadOnly m_BackgroundDeletesLock As New Object

    ''' <summary>
    ''' Starts the background deletes of the history whose purge is pending (HistPurgeNeeded),
    ''' unless they run already: one root path at a time, PendingDeleteCount telling the history
    ''' rows still to go, until none is left.
    ''' </summary>
    Public Sub StartBackgroundDeletes()
        SyncLock m_BackgroundDeletesLock
            If m_BackgroundDeletes IsNot Nothing AndAlso m_BackgroundDeletes.IsAlive Then Return
            m_BackgroundDeletes = New Threading.Thread(AddressOf RunBackgroundDeletes) With {.IsBackground = True, .Name = "HistoryPurge"}
            m_BackgroundDeletes.Start()
        End SyncLock
    End Sub

    Private Sub RunBackgroundDeletes()
        Try
            Do
                Using Context As SureSyncEntities = CreateDBContext()
                    Dim Pending = (From r In Context.HistPurgeNeeded(cSPI.MELRADEXProgramId)
                                   Select r.RootPathId, Rows = Context.FileHistories.Count(Function(h) h.RootPathId = r.RootPathId)).ToList
                    PendingDeleteCount = Pending.Sum(Function(p) CLng(p.Rows))
                    If Pending.Count = 0 Then Exit Do
                    Dim Deleted As Integer = ExecuteSqlCommand(Context, "DELETE FROM FileHistory WHERE RootPathId = @p0", Pending(0).RootPathId)
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("History of RootPathId={0} purged: {1:n0} records deleted.", Pending(0).RootPathId, Deleted), True)
                End Using
            Loop
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        End Try
    End Sub
End Class

' Bits of RootPaths.Flags that the worker tests by these names
' (values ours, on bits of the 32-bit column that MFTEnums.RootPath_Flags and the
' worker's other root flags leave free).
<Flags> Public Enum RootPaths_Flags As Integer
    ''' <summary>A row added for the relation that is not one of its roots yet.</summary>
    Added = &H800000
    ''' <summary>The root is a SQL database (RootPath.SQLDatabase names it).</summary>
    SQLDatabase = &H20000000
End Enum
