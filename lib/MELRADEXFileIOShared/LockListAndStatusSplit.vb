' A job's status and lock lists split into pieces that fit the services' message buffers, as the
' worker (009: Progress.SendStatus and LockingController.SendLockLists) sends them.
Partial Public Class LockList
    ''' <summary>
    ''' Moves locks from the front of this list into a new Destination.Locks until about MaxBytes
    ''' of them are there (at least one, while this list has any), and numbers the block: the
    ''' destination takes this list's BlockNumber, which moves on by one.
    ''' </summary>
    Public Sub MoveLockStatus(Destination As LockList, MaxBytes As Integer)
        Dim Count As Integer = 0
        Dim Bytes As Integer = 0
        If Locks IsNot Nothing Then
            Do While Count < Locks.Count
                Dim Size As Integer = SerializedSize(Locks(Count))
                If Count > 0 AndAlso Bytes + Size > MaxBytes Then Exit Do
                Bytes += Size
                Count += 1
            Loop
            Destination.Locks = Locks.GetRange(0, Count)
            Locks.RemoveRange(0, Count)
        Else
            Destination.Locks = New List(Of LockStatus)
        End If
        Destination.BlockNumber = BlockNumber
        BlockNumber += 1
    End Sub
End Class

Partial Public Class PublisherInfo
    ''' <summary>The parts of a status that travel in members of their own, in the order the pieces take them.</summary>
    Private Shared ReadOnly PieceParts As StatusChangeFlags() = {
        StatusChangeFlags.JobStatus, StatusChangeFlags.JobStatistics, StatusChangeFlags.JobStatisticsL,
        StatusChangeFlags.RelationStatistics, StatusChangeFlags.Messages, StatusChangeFlags.DBInfo,
        StatusChangeFlags.ClientMachines, StatusChangeFlags.ObjectChangeListChange, StatusChangeFlags.QueuedForRetry,
        StatusChangeFlags.FileActionStatuses, StatusChangeFlags.PendingActions}

    ''' <summary>
    ''' The next piece of this status to publish, of about MaxBytes at most, moved out of this
    ''' status: the first piece takes the change bits that have no member of their own, then each
    ''' changed part goes whole (ObjectChange with the relation part), as long as it fits, and then
    ''' the lock changes one by one. A piece takes at least one part, so a part larger than MaxBytes
    ''' goes alone. The lock changes are this status's LockStatusList against what the subscriber
    ''' was sent (LockStatusSent, kept up to date here): new and changed locks, and a LockId-only
    ''' entry for each lock gone; without AllLocks only the locks that block users count. A piece
    ''' with no change bits means that nothing is left.
    ''' </summary>
    Public Function MoveStatus(MaxBytes As Integer, LockStatusSent As Dictionary(Of Guid, LockStatus), AllLocks As Boolean) As PublisherInfo
        Dim Piece As PublisherInfo = CType(MemberwiseClone(), PublisherInfo)
        Dim MemberBits As StatusChangeFlags = StatusChangeFlags.LockStatus
        For Each Part In PieceParts
            MemberBits = MemberBits Or Part
            SetPart(Piece, Part, Nothing)
        Next
        Piece.ObjectChange = Nothing
        Piece.LockStatuses = Nothing
        Piece.LockStatusList = Nothing
        Piece.StatusChange = StatusChange And Not MemberBits
        StatusChange = StatusChange And MemberBits
        Dim Bytes As Integer = SerializedSize(Piece)
        Dim Moved As Boolean = Piece.StatusChange <> 0

        For Each Part In PieceParts
            If (StatusChange And Part) = 0 Then Continue For
            Dim Value As Object = GetPart(Me, Part)
            Dim Size As Integer = SerializedSize(Value)
            If Part = StatusChangeFlags.RelationStatistics Then Size += SerializedSize(ObjectChange)
            If Moved AndAlso Bytes + Size > MaxBytes Then Return Piece
            SetPart(Piece, Part, Value)
            SetPart(Me, Part, Nothing)
            If Part = StatusChangeFlags.RelationStatistics Then
                Piece.ObjectChange = ObjectChange
                ObjectChange = Nothing
            End If
            Piece.StatusChange = Piece.StatusChange Or Part
            StatusChange = StatusChange And Not Part
            Bytes += Size
            Moved = True
        Next

        If LockStatuses Is Nothing Then LockStatuses = LockChanges(LockStatusSent, AllLocks)
        If LockStatuses.Length > 0 Then
            Dim Locks As New List(Of LockStatus)
            Dim Count As Integer = 0
            Do While Count < LockStatuses.Length
                Dim Size As Integer = SerializedSize(LockStatuses(Count))
                If Moved AndAlso Bytes + Size > MaxBytes Then Exit Do
                Dim Lock As LockStatus = LockStatuses(Count)
                Locks.Add(Lock)
                If LockStatusSent IsNot Nothing Then
                    If Len(Lock.FileName) = 0 Then
                        LockStatusSent.Remove(Lock.LockId)
                    Else
                        LockStatusSent(Lock.LockId) = Lock
                    End If
                End If
                Bytes += Size
                Count += 1
                Moved = True
            Loop
            If Count > 0 Then
                Piece.LockStatuses = Locks.ToArray
                Piece.StatusChange = Piece.StatusChange Or StatusChangeFlags.LockStatus
                LockStatuses = LockStatuses.Skip(Count).ToArray
            End If
        End If
        If LockStatuses.Length = 0 Then StatusChange = StatusChange And Not StatusChangeFlags.LockStatus
        Return Piece
    End Function

    ''' <summary>The lock changes of LockStatusList against LockStatusSent (see MoveStatus).</summary>
    Private Function LockChanges(LockStatusSent As Dictionary(Of Guid, LockStatus), AllLocks As Boolean) As LockStatus()
        Dim Changes As New List(Of LockStatus)
        If LockStatusList Is Nothing OrElse LockStatusSent Is Nothing Then Return Changes.ToArray
        Dim Current As New HashSet(Of Guid)
        For Each Item In LockStatusList.Values
            If Not AllLocks AndAlso (Item.BlockedUsers Is Nothing OrElse Item.BlockedUsers.Length = 0) Then Continue For
            Current.Add(Item.LockId)
            Dim Sent As LockStatus = Nothing
            If Not LockStatusSent.TryGetValue(Item.LockId, Sent) OrElse Sent.LockOwner <> Item.LockOwner OrElse
                    Sent.Flags <> Item.Flags OrElse Sent.FileName <> Item.FileName OrElse Sent.Folder <> Item.Folder OrElse
                    String.Join("|", If(Sent.BlockedUsers, {})) <> String.Join("|", If(Item.BlockedUsers, {})) Then
                Changes.Add(Item)
            End If
        Next
        For Each LockId In LockStatusSent.Keys
            If Not Current.Contains(LockId) Then Changes.Add(New LockStatus With {.LockId = LockId})
        Next
        Return Changes.ToArray
    End Function

    Private Shared Function GetPart(Status As PublisherInfo, Part As StatusChangeFlags) As Object
        Select Case Part
            Case StatusChangeFlags.JobStatus : Return Status.JobStatus
            Case StatusChangeFlags.JobStatistics : Return Status.JobStatistics
            Case StatusChangeFlags.JobStatisticsL : Return Status.JobStatisticsL
            Case StatusChangeFlags.RelationStatistics : Return Status.RelationStatistics
            Case StatusChangeFlags.Messages : Return Status.Messages
            Case StatusChangeFlags.DBInfo : Return Status.DBConnectInfo
            Case StatusChangeFlags.ClientMachines : Return Status.ClientMachines
            Case StatusChangeFlags.ObjectChangeListChange : Return Status.ObjectChangeList
            Case StatusChangeFlags.QueuedForRetry : Return Status.QueuedForRetry
            Case StatusChangeFlags.FileActionStatuses : Return Status.FileActionStatuses
            Case Else : Return Status.PendingActions
        End Select
    End Function

    Private Shared Sub SetPart(Status As PublisherInfo, Part As StatusChangeFlags, Value As Object)
        Select Case Part
            Case StatusChangeFlags.JobStatus : Status.JobStatus = CType(Value, JobStatus)
            Case StatusChangeFlags.JobStatistics : Status.JobStatistics = CType(Value, JobStatistics)
            Case StatusChangeFlags.JobStatisticsL : Status.JobStatisticsL = CType(Value, JobStatisticsL)
            Case StatusChangeFlags.RelationStatistics : Status.RelationStatistics = CType(Value, JobStatistics)
            Case StatusChangeFlags.Messages : Status.Messages = CType(Value, String)
            Case StatusChangeFlags.DBInfo : Status.DBConnectInfo = CType(Value, DBConnectInfo)
            Case StatusChangeFlags.ClientMachines : Status.ClientMachines = CType(Value, List(Of String))
            Case StatusChangeFlags.ObjectChangeListChange : Status.ObjectChangeList = CType(Value, List(Of ObjectChange))
            Case StatusChangeFlags.QueuedForRetry : Status.QueuedForRetry = CType(Value, String())
            Case StatusChangeFlags.FileActionStatuses : Status.FileActionStatuses = CType(Value, FileActionStatus())
            Case Else : Status.PendingActions = CType(Value, FileActionStatus())
        End Select
    End Sub
End Class
