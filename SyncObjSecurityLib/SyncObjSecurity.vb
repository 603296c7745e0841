Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Threading
' SyncObjSecurity

Public Class SyncObjSecurity
    Implements IDisposable
    Const ModuleName = "SyncObjSecurity"
    ''' <summary>
    ''' Per-instance lock that serializes EffectiveRights and JobPermissions and guards the Static
    ''' cache in EffectiveRights, which VB keeps per object for an instance method; Dispose disposes
    ''' it and sets it to Nothing, so neither method may be called after disposal.
    ''' </summary>
    Dim m_LockSecurity As New DorleTra.MELRADEXMutexTraced("m_LockSecurity")
    ''' <summary>
    ''' Shared helper supplied by the constructor; used here for DebugNotify error reporting and for
    ''' setting SyncStatus when a signature check fails unexpectedly.
    ''' </summary>
    Private cSyncCommon As SyncCommonLib.SyncCommon
    ''' <summary>
    ''' Taken from cSyncCommon in the constructor; every table, adapter and control value used below
    ''' goes through it, so most methods need it to be non-Nothing.
    ''' </summary>
    Private cSyncDBAccess As SyncDBLib.SyncDBAccess

    ''' <summary>
    ''' Computes the rights the current user, or the group list in GroupString, holds on a folder,
    ''' schedule or relation. Allow bits and deny bits are OR-ed from every matching row in
    ''' SecurityTbl, then denied bits are removed; with Inherit, the folder's own rows are applied
    ''' first for a schedule or relation. A negative ScheduleId is read as a relation id, and the
    ''' last non-zero result is reused for identical arguments.
    ''' </summary>
    Function EffectiveRights(ByVal FolderId As Int32, ByVal ScheduleId As Int32, ByVal RelationId As Int32, ByVal SecurityTbl As SyncDBLib.DBTables.SecurityDataTable, ByVal Inherit As Boolean, Optional ByVal GroupString As String = Nothing) As PelneVex.MELRADEXEnums.PermissionGrantedFlags

        ' These Static locals form a one-entry cache keyed on the lower-cased group string and the
        ' four arguments; they live per object and are read and written only while m_LockSecurity
        ' is held.
        Static LastGroupString As String = ""
        Static LastScheduleId As Int32
        Static LastRelationId As Int32
        Static LastFolderId As Int32
        Static LastInherit As Boolean

        Static LastPermissionsGranted As PelneVex.MELRADEXEnums.PermissionGrantedFlags
        Dim PermissionsGranted As PelneVex.MELRADEXEnums.PermissionGrantedFlags
        ' Deny bits are gathered apart from grants and are never cleared between the inherited
        ' pass and the direct pass, so a deny found on the folder still masks the same right
        ' granted on the schedule or relation.
        Dim DenyGranted As PelneVex.MELRADEXEnums.PermissionGrantedFlags

        Dim DV As DataView = Nothing
        'now we retrieve all of the permissions that are exist,
        'then enumerate through them in the appropriate order.
        Dim Filter As New System.Text.StringBuilder(512)
        Dim DomainName As String = ""
        Dim SID As String = ""
        Dim SPI_RoutineNumber As Int32
        Try

            Dim DataRow As DataRowView
            Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
            Dim DomainUserGroup As String
            Dim GroupName As String
            Dim pos As Int32

            EffectiveRights = 0
            ' The routine number returned by the push is handed to the pop in Finally, so the
            ' routine stack stays balanced on every exit, including the early one below.
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.EffectiveRights", -2)
            ' Callers may pass a relation as a negative schedule id: ScheduleId=-7 becomes
            ' RelationId=7, ScheduleId=0 before any filter or cache key is built.
            If ScheduleId < 0 Then
                RelationId = -ScheduleId
                ScheduleId = 0
            End If
            ' The list is wrapped in commas so each entry can be found with a ",name," search;
            ' "DOM/USER,DOM/ADMINS" becomes ",dom/user,dom/admins," after lower-casing, and
            ' ",dom/admins," then matches only a whole entry, not a prefix of a longer name.
            If GroupString Is Nothing Then
                DomainUserGroup = "," & GetUserGroups() & ","
            Else
                DomainUserGroup = "," & GroupString & ","
            End If
            If Len(DomainUserGroup) = 0 Then
                DomainUserGroup = "'<NoGroup>'"
            End If
            DomainUserGroup = DomainUserGroup.ToLower
            ' The lock is taken before the cache is read, so no other caller can change the Last
            ' values between the comparison and the update; the Finally block releases it on every
            ' path.
            m_LockSecurity.WaitOne()
            ' A cached result is reused only when it is non-zero, so a query that produced no
            ' rights is always recomputed.
            If DomainUserGroup = LastGroupString AndAlso RelationId = LastRelationId AndAlso ScheduleId = LastScheduleId AndAlso FolderId = LastFolderId AndAlso Inherit = LastInherit AndAlso LastPermissionsGranted <> 0 Then
                EffectiveRights = LastPermissionsGranted
                ' Exit Function still runs the Finally block, which writes the same value back to
                ' LastPermissionsGranted, logs, releases the mutex and pops the routine stack.
                Exit Function
            End If
            ' The key is stored before the result is known; LastPermissionsGranted is set in
            ' Finally, so after an exception the cache holds whatever EffectiveRights had reached,
            ' and a zero there disables reuse at the next call.
            LastGroupString = DomainUserGroup
            LastFolderId = FolderId
            LastScheduleId = ScheduleId
            LastRelationId = RelationId
            LastInherit = Inherit
            ' One view over SecurityTbl serves both passes; assigning RowFilter refilters the same
            ' view, and Finally disposes it.
            DV = New DataView(SecurityTbl)
            ' Inheritance only matters for a child object; for a plain folder the direct pass
            ' below already reads the folder rows, so this pass would only repeat them.
            If Inherit AndAlso (ScheduleId <> 0 OrElse RelationId <> 0) Then
                '-- we are accesing a child with relation or schedule ID.
                '-- set order of processing to inherit permissions first
                Filter.Append("ScheduleID = 0 AND RelationId = 0")
                Filter.Append(" AND DeskTopFolderId=" & FolderId)
                DV.RowFilter = Filter.ToString
                ' The builder is cleared so the direct-pass filter below starts empty.
                Filter.Remove(0, Filter.Length)


                For Each DataRow In DV
                    SecurityRow = DataRow.Row

                    ' Stored group names have the form "DOMAIN/name"; the part before the first
                    ' slash is needed to build the SID-based match key.
                    pos = SecurityRow.GroupName.IndexOf("/")
                    If pos <> -1 Then
                        DomainName = SecurityRow.GroupName.Substring(0, pos)
                        GroupName = SecurityRow.GroupName.Substring(pos + 1)
                    Else
                        GroupName = SecurityRow.GroupName
                    End If
                    ' The stored SID field holds the plain SID followed by "|" and a signature
                    ' (see EncryptSID); only the part before the first "|" is compared.
                    SID = SecurityRow.SID.Split("|".ToCharArray)(0)
                    Dim Match1 As String = String.Format(",{0},", SecurityRow.GroupName.ToLower)
                    ' A row matches either by name, ",dom/admins,", or by its domain and SID in
                    ' braces, "dom/{s-1-5-32-544},", which GetUserGroups adds for non-account SIDs
                    ' so a builtin group still matches when its display name differs between
                    ' machines.
                    Dim Match2 As String = String.Format("{0}/{{{1}}},", DomainName.ToLower, SID.ToLower)
                    If DomainUserGroup.Contains(Match1) OrElse DomainUserGroup.Contains(Match2) Then
                        With SecurityRow  'use this to reduce the length of statements below
                            ' Override flags are only honoured for folder and schedule queries; on
                            ' a relation query they are neither granted nor denied.
                            If RelationId = 0 Then
                                If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.OverrideAdd) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideAdd
                                If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.OverrideDelete) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideDelete

                                If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyOverrideAdd) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideAdd
                                If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyOverrideDelete) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideDelete
                            End If
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.Enable) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Enable
                            ' Reads the same Permissions column through the untyped row indexer;
                            ' the value tested is the same as .Permissions.
                            If (CInt(DataRow("Permissions")) And PelneVex.MELRADEXEnums.Permissions_.Read) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Read
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.Write) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Write
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.FullControl) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl

                            ' Each Deny bit is mapped to the granted flag it cancels, so the final
                            ' And Not removes exactly that right.
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyEnable) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Enable
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyRead) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Read
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyWrite) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Write
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyFullControl) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl
                        End With
                    End If
                Next
                ' The inherited result is reduced by its denies here, and DenyGranted keeps those
                ' bits, so they are applied again at the end together with any denies from the
                ' direct rows.
                PermissionsGranted = PermissionsGranted And Not DenyGranted
            End If

            ' Exactly one target is filtered: a relation wins over a schedule, and only when both
            ' are zero are the folder's own rows read; the other two id columns must be zero so
            ' rows of sibling objects are not mixed in.
            If RelationId <> 0 Then
                Filter.Append(" RelationId = " & RelationId)
                Filter.Append(" AND ScheduleId=0 AND DesktopFolderId=0")
            ElseIf ScheduleId <> 0 Then
                Filter.Append(" ScheduleID = " & ScheduleId)
                Filter.Append(" AND RelationId=0 AND DesktopFolderId=0")
            Else
                Filter.Append(" DeskTopFolderId=" & FolderId)
                Filter.Append(" AND ScheduleID = 0 AND RelationId = 0")
            End If
            DV.RowFilter = Filter.ToString

            ' Same matching and bit mapping as the inherited pass above, now for rows that belong
            ' directly to the target object.
            For Each DataRow In DV
                SecurityRow = DataRow.Row

                pos = SecurityRow.GroupName.IndexOf("/")
                If pos <> -1 Then
                    DomainName = SecurityRow.GroupName.Substring(0, pos)
                    GroupName = SecurityRow.GroupName.Substring(pos + 1)
                Else
                    GroupName = SecurityRow.GroupName
                End If
                SID = SecurityRow.SID.Split("|".ToCharArray)(0)
                Dim Match1 As String = String.Format(",{0},", SecurityRow.GroupName.ToLower)
                Dim Match2 As String = String.Format("{0}/{{{1}}},", DomainName.ToLower, SID.ToLower)
                If DomainUserGroup.Contains(Match1) OrElse DomainUserGroup.Contains(Match2) Then
                    With SecurityRow 'use this to reduce the length of statements below
                        If RelationId = 0 Then
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.OverrideAdd) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideAdd
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.OverrideDelete) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideDelete

                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyOverrideAdd) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideAdd
                            If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyOverrideDelete) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.OverrideDelete
                        End If
                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.Enable) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Enable
                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.Read) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Read
                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.Write) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Write
                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.FullControl) <> 0 Then PermissionsGranted = PermissionsGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl

                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyEnable) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Enable
                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyRead) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Read
                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyWrite) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.Write
                        If (.Permissions And PelneVex.MELRADEXEnums.Permissions_.DenyFullControl) <> 0 Then DenyGranted = DenyGranted Or PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl
                    End With
                End If
            Next
            ' Worked example: matching rows grant Read and Write and another matching row has
            ' DenyWrite, so PermissionsGranted=Read|Write, DenyGranted=Write and the result is
            ' Read.
            EffectiveRights = PermissionsGranted And Not DenyGranted
            ' Full control that survives deny removal is widened to every right in
            ' cSPI.SPI_CONST_ENABLE_ALL_RIGHTS instead of being returned as the single flag.
            If (EffectiveRights And PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl) Then
                EffectiveRights = cSPI.SPI_CONST_ENABLE_ALL_RIGHTS
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If Not DV Is Nothing Then DV.Dispose() : DV = Nothing

            ' Runs on every exit, so the cache key recorded above always gets a result to go with
            ' it.
            LastPermissionsGranted = EffectiveRights
            If cSPI.cSPILog.LogIsActive Then
                cSPI.cSPILog.InsertMsg(String.Format("EffectiveRights={0}, FolderId={1}, ScheduleId={2}, RelationId={3}", EffectiveRights.ToString, FolderId, ScheduleId, RelationId))
            End If

            m_LockSecurity.ReleaseMutex()
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try

    End Function
    ''' <summary>
    ''' Returns, as two parallel arrays, the permission value each group holds on an object. Folder
    ''' rows come first when Inherit is set, and the first row for a key wins; schedule or relation
    ''' rows follow and overwrite inherited entries. Each row is recorded under its upper-cased
    ''' "DOMAIN/NAME" and under "DOMAIN/{SID}". No user matching or deny masking is done, and the
    ''' stored Permissions value is copied as is, unlike in EffectiveRights.
    ''' </summary>
    Sub JobPermissions(ByVal FolderId As Int32, ByVal ScheduleId As Int32, ByVal RelationId As Int32, ByVal Inherit As Boolean, ByRef PermissionGroups() As String, ByRef PermissionsGranted() As PelneVex.MELRADEXEnums.PermissionGrantedFlags, ByVal SecurityTbl As SyncDBLib.DBTables.SecurityDataTable)
        Dim DomainName As String = ""
        Dim SID As String = ""

        Dim DV As DataView = Nothing
        Dim SPI_RoutineNumber As Int32
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.JobPermissions", -2)
            ' Same negative-schedule convention as in EffectiveRights.
            If ScheduleId < 0 Then
                RelationId = -ScheduleId
                ScheduleId = 0
            End If
            m_LockSecurity.WaitOne()
            DV = New DataView(SecurityTbl)

            ' Keys compare case-insensitively, so "Dom/Admins" and "DOM/ADMINS" from different
            ' rows fall into one entry.
            Dim Permissions As Dictionary(Of String, PelneVex.MELRADEXEnums.PermissionGrantedFlags) = New Dictionary(Of String, PelneVex.MELRADEXEnums.PermissionGrantedFlags)(256, StringComparer.OrdinalIgnoreCase)
            Dim Filter As New System.Text.StringBuilder(512)

            '--- inherit the folder permissions
            If Inherit Then
                ' Unlike in EffectiveRights, this pass also runs when both ScheduleId and
                ' RelationId are zero, so a plain folder gets its own rows here.
                Filter.Append("ScheduleID = 0 AND RelationId = 0")
                Filter.Append(" AND DeskTopFolderId=" & FolderId)
                DV.RowFilter = Filter.ToString
                Filter.Remove(0, Filter.Length)

                For Each DataRow As DataRowView In DV
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow = DataRow.Row
                    Dim Domain As String = SecurityRow.GroupName.ToUpperInvariant
                    ' A name without a slash leaves DomainName empty, so its SID key becomes
                    ' "/{SID}".
                    Dim pos As Int32 = Domain.IndexOf("/")
                    If pos <> -1 Then
                        DomainName = Domain.Substring(0, pos).ToUpperInvariant
                    Else
                        DomainName = ""
                    End If
                    SID = SecurityRow.SID.Split("|".ToCharArray)(0).ToUpperInvariant
                    ' Full control in the stored value is widened to all rights before the entry
                    ' is recorded.
                    Dim Granted As PelneVex.MELRADEXEnums.PermissionGrantedFlags = SecurityRow.Permissions
                    If (Granted And PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl) Then
                        Granted = cSPI.SPI_CONST_ENABLE_ALL_RIGHTS
                    End If
                    ' we take the first occurance of the Domain/SID
                    If Not Permissions.ContainsKey(Domain) Then Permissions.Add(Domain, Granted)
                    ' The second key lets callers look a group up by SID, in the same
                    ' "DOMAIN/{SID}" shape that GetUserGroups produces.
                    Dim DomainSID As String = String.Format("{0}/{{{1}}}", DomainName, SID)
                    If Not Permissions.ContainsKey(DomainSID) Then Permissions.Add(DomainSID, Granted)
                Next
            End If
            ' Here a schedule is checked before a relation, the reverse order of EffectiveRights;
            ' after the negative-id conversion only one of them is non-zero unless the caller
            ' passed both.
            If ScheduleId <> 0 Then
                Filter.Append(" ScheduleID = " & ScheduleId)
                Filter.Append(" AND RelationId=0 AND DesktopFolderId=0")
            ElseIf RelationId <> 0 Then
                Filter.Append(" RelationId = " & RelationId)
                Filter.Append(" AND ScheduleId=0 AND DesktopFolderId=0")
            Else
                ' With no schedule or relation the direct pass is skipped and only the inherited
                ' folder rows are returned; with Inherit False as well, both arrays come back
                ' empty.
                GoTo L1
            End If
            DV.RowFilter = Filter.ToString

            For Each DataRow As DataRowView In DV
                Dim SecurityRow As SyncDBLib.DBTables.SecurityRow = DataRow.Row
                Dim Domain As String = SecurityRow.GroupName.ToUpperInvariant
                Dim pos As Int32 = Domain.IndexOf("/")
                If pos <> -1 Then
                    DomainName = Domain.Substring(0, pos).ToUpperInvariant
                Else
                    DomainName = ""
                End If
                SID = SecurityRow.SID.Split("|".ToCharArray)(0).ToUpperInvariant
                Dim Granted As PelneVex.MELRADEXEnums.PermissionGrantedFlags = SecurityRow.Permissions
                If (Granted And PelneVex.MELRADEXEnums.PermissionGrantedFlags.FullControl) Then
                    Granted = cSPI.SPI_CONST_ENABLE_ALL_RIGHTS
                End If
                ' Direct rows replace any inherited value for the same key, so a schedule's own
                ' entry overrides the folder's; among direct rows, the last one read wins.
                If Not Permissions.ContainsKey(Domain) Then
                    Permissions.Add(Domain, Granted)
                Else
                    Permissions(Domain) = Granted
                End If
                Dim DomainSID As String = String.Format("{0}/{{{1}}}", DomainName, SID)
                If Not Permissions.ContainsKey(DomainSID) Then
                    Permissions.Add(DomainSID, Granted)
                Else
                    Permissions(DomainSID) = Granted
                End If
            Next
L1:
            ' Dictionary keys and values enumerate in the same order, so PermissionGroups(i) and
            ' PermissionsGranted(i) describe the same entry.
            PermissionGroups = Permissions.Keys.ToArray
            PermissionsGranted = Permissions.Values.ToArray

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If Not DV Is Nothing Then DV.Dispose() : DV = Nothing

            m_LockSecurity.ReleaseMutex()
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Sub

    ''' <summary>
    ''' Ensures default security rows exist for the Computers folder, whose id comes from the
    ''' ComputerFolderId control value, and for every loaded desktop folder. It then saves and
    ''' re-verifies the Security table. Errors are reported through DebugNotify and not rethrown.
    ''' </summary>
    Sub BuildDefaultSecurity()
        Dim SPI_RoutineNumber As Int32 = cSPI.SPI_RoutinePush("SyncObjSecurity.BuildDefaultSecurity", -2)

        Try
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)

            Dim rowFolderDesktop As SyncDBLib.DBTables.DesktopFoldersRow
            Dim ComputerFolderId As Int32 = cSyncDBAccess.ControlValueGet("ComputerFolderId", -9)
            ' The Computers folder row is built in memory to supply a DesktopFolderId and a
            ' NextSecurityId counter to AddDefaultSecurity.
            rowFolderDesktop = cSyncDBAccess.Tables.DesktopFolders.NewDesktopFoldersRow()
            rowFolderDesktop.DesktopFolderId = ComputerFolderId
            rowFolderDesktop.Flags = 0
            rowFolderDesktop.FolderDescription = "This node contains the list of Servers and Workstations that are available."
            rowFolderDesktop.FolderName = "Computers"
            rowFolderDesktop.AlterDate = Date.UtcNow
            rowFolderDesktop.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
            rowFolderDesktop.NextSecurityId = 1
            Dim Security As New SyncDBLib.DBTables.SecurityDataTable
            ' Reads the Computers folder's existing rows straight from the database, so new ids
            ' start above any id already used there.
            cSyncDBAccess.cADONet.FillDataTable(String.Format("Select * from Security Where DesktopFolderId={0}", ComputerFolderId), False, , , , , , , Security)
            ' With stored ids 1, 4 and 9 the counter becomes 10; with no rows, FirstOrDefault
            ' yields 0 and the counter starts at 1.
            rowFolderDesktop.NextSecurityId = (From s In Security Order By s.SecurityId Descending Select s.SecurityId).FirstOrDefault + 1
            AddDefaultSecurity(rowFolderDesktop)

            ' The same variable is reused as the loop variable for each loaded folder row.
            For Each rowFolderDesktop In cSyncDBAccess.Tables.DesktopFolders.Rows
                AddDefaultSecurity(rowFolderDesktop)
            Next

            ' Each AddDefaultSecurity call has already saved its own rows; this update writes
            ' anything still pending before the final verification.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)

            VerifySecurityRecords()
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the rows returned by CreateDefaultSecurityRows to the Security table, saves them and
    ''' verifies signatures; CreateDefaultSecurityRows only builds the rows, so this method is what
    ''' puts them in the table.
    ''' </summary>
    Sub AddDefaultSecurity(ByVal DeskTopFolderRow As SyncDBLib.DBTables.DesktopFoldersRow)
        Dim SPI_RoutineNumber As Int32
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.AddDefaultSecurity", -2)

            For Each SecurityRow As SyncDBLib.DBTables.SecurityRow In CreateDefaultSecurityRows(DeskTopFolderRow)
                cSyncDBAccess.Tables.Security.AddSecurityRow(SecurityRow)
            Next

            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)
            VerifySecurityRecords()

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Sub

    ''' <summary>
    ''' Returns new, unsaved Security rows giving full rights on a folder to the current user, to
    ''' the local builtin administrators group and, on a domain, to the domain administrators group,
    ''' plus a world row for one program id. A group that already has a row on the folder gets no
    ''' new row; SecurityRecordExists instead raises the existing row's permissions to all rights.
    ''' On failure, DebugNotify reports the error and the rows built so far are returned.
    ''' </summary>
    Public Function CreateDefaultSecurityRows(ByVal DesktopFolderRow As SyncDBLib.DBTables.DesktopFoldersRow) As List(Of SyncDBLib.DBTables.SecurityRow)
        Dim SPI_RoutineNumber As Int32
        CreateDefaultSecurityRows = New List(Of SyncDBLib.DBTables.SecurityRow)
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.CreateDefaultSecurityRows", -2)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)

            'query for builtin administrators, this is a aspect of WinSystem.Profile.EveryoneIsAdmin
            Dim UserComputerName As String
            Dim UserName As String = Environment.UserDomainName
            UserComputerName = DorleTra.MachineName.LocalMachine.ComputerName
            Dim OnDomain As Boolean = False
            ' A user whose domain name equals the computer name (case-insensitively) has a local
            ' account; the computer name then serves as the domain, and domain administrators are
            ' not looked up.
            If UserName Is Nothing OrElse String.Compare(UserName, UserComputerName, True) = 0 Then
                UserName = UserComputerName
            Else
                OnDomain = True
            End If
            cSPI.cSPILog.InsertMsg(String.Format("DomainName = {0},ComputerName = {1}, OnDomain = {2}", UserName, UserComputerName, OnDomain))

            ' Group names use "/" between domain and account, for example "DOM/user".
            Dim DefaultUser As String = UserName & "/" & Environment.UserName

            Dim DefaultSystemAccount As String
            Dim WellKnowSidInfo As PelneVex.WinAPIs.WellKnownSidInfo
            ' If the builtin administrators lookup fails, the account string stays empty and the
            ' Length test below skips that row.
            Try
                WellKnowSidInfo = GetAccountBySIDType(PelneVex.WinAPIs.WELL_KNOWN_SID_TYPE.WinBuiltinAdministratorsSid, "")

                DefaultSystemAccount = UserComputerName & "/" & WellKnowSidInfo.UserName
            Catch ex As Exception
                DefaultSystemAccount = ""
            End Try

            Dim DefaultAdmins As String = ""
            If OnDomain Then
                Try
                    WellKnowSidInfo = GetAccountBySIDType(PelneVex.WinAPIs.WELL_KNOWN_SID_TYPE.WinAccountDomainAdminsSid, UserName)
                    DefaultAdmins = UserName & "/" & WellKnowSidInfo.UserName
                Catch ex As Exception
                    DefaultAdmins = ""
                End Try
            End If

            ' Each row is initialised, then named, and only then signed: EncryptSID hashes
            ' GroupName, Permissions and the ids, so a signature made before GroupName is set
            ' would be rejected by VerifySecurityRecords.
            If Not SecurityRecordExists(DefaultUser, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, DesktopFolderRow.DesktopFolderId) Then
                Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                InitNewSecurityRow(DesktopFolderRow, SecurityRow)
                SecurityRow.GroupName = DefaultUser
                ' The SID is resolved from the directory by the "DOMAIN/name" path; an unresolved
                ' account yields an empty SID, which is still signed.
                SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                CreateDefaultSecurityRows.Add(SecurityRow)
            End If
            ' String.Length serves as a Boolean here: zero means the account could not be
            ' resolved, and the row is skipped.
            If DefaultSystemAccount.Length AndAlso Not SecurityRecordExists(DefaultSystemAccount, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, DesktopFolderRow.DesktopFolderId) Then
                Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                InitNewSecurityRow(DesktopFolderRow, SecurityRow)
                SecurityRow.GroupName = DefaultSystemAccount
                SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                CreateDefaultSecurityRows.Add(SecurityRow)
            End If
            If DefaultAdmins.Length AndAlso Not SecurityRecordExists(DefaultAdmins, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, DesktopFolderRow.DesktopFolderId) Then
                Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                InitNewSecurityRow(DesktopFolderRow, SecurityRow)
                SecurityRow.GroupName = DefaultAdmins
                SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                CreateDefaultSecurityRows.Add(SecurityRow)
            End If
            ' The world row is created only for this program id, and it uses the well-known SID
            ' string "S-1-1-0" directly instead of a directory lookup.
            If cSPI.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.SyncMover4 Then

                Dim Everyone As String = "Everyone"
                If Everyone.Length AndAlso Not SecurityRecordExists(Everyone, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, DesktopFolderRow.DesktopFolderId) Then
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                    SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(DesktopFolderRow, SecurityRow)
                    SecurityRow.GroupName = Everyone
                    SecurityRow.SID = EncryptSID("S-1-1-0", SecurityRow)
                    CreateDefaultSecurityRows.Add(SecurityRow)
                End If
            End If
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Function


    ''' <summary>
    ''' Reports whether a row for this group already exists on the given folder, schedule and
    ''' relation, matched by exact GroupName. As a side effect, the first match is given
    ''' NewPermissions and re-signed when its permissions differ.
    ''' </summary>
    Private Function SecurityRecordExists(ByVal GroupName As String, ByVal NewPermissions As Int32, ByVal FolderId As Int32, Optional ByVal ScheduleId As Int32 = 0, Optional ByVal RelationId As Int32 = 0) As Boolean
        ' does permission exists?
        Dim SPI_RoutineNumber As Int32
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.SecurityRecordExists", -2)

            If ScheduleId < 0 Then
                RelationId = -ScheduleId
                ScheduleId = 0
            End If

            ' Single quotes in the group name are doubled so the DataTable filter literal stays
            ' well formed; Sales'Team becomes 'Sales''Team'.
            Dim Records() As SyncDBLib.DBTables.SecurityRow = cSyncDBAccess.Tables.Security.Select(String.Format("DesktopFolderId={0} and ScheduleId={1} and RelationId={2} and GroupName='{3}'", FolderId, ScheduleId, RelationId, Replace(GroupName, "'", "''")))
            SecurityRecordExists = Records.Length > 0
            ' Changing Permissions invalidates the signature, which embeds the permission value,
            ' so the SID is recomputed at once; otherwise VerifySecurityRecords would delete the
            ' row.
            If SecurityRecordExists AndAlso Records(0).Permissions <> NewPermissions Then
                Records(0).Permissions = NewPermissions
                Records(0).SID = EncryptSID(GetAccountSIDFromDE(Records(0).GroupName), Records(0))
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Function
    ''' <summary>
    ''' Returns the plain SID, then "|", then an encrypted check string
    ''' "code|GroupName|Permissions", where the code comes from the row's ids, flags and AlterDate.
    ''' Any signature after the first "|" of the input is dropped first, so a stored SID field can
    ''' be re-signed directly. On any error, arithmetic overflow included, DebugNotify reports it
    ''' and an empty string is returned.
    ''' </summary>
    Function EncryptSID(ByVal SID As String, ByVal SecurityRow As SyncDBLib.DBTables.SecurityRow) As String
        EncryptSID = ""

        Try
            ' "S-1-5-18|abc" becomes "S-1-5-18"; a value that starts with "|" has no SID part and
            ' becomes empty.
            If SID.IndexOf("|") > 0 Then
                SID = Split(SID, "|")(0)
            ElseIf SID.IndexOf("|") = 0 Then
                SID = ""
            End If
            Using SPILicense As New SPILicenseLib4.SPILicense(cSPI)
                ' VB evaluates the arithmetic before the & joins it: (sum of ids and
                ' flags)*(SecurityId Mod 7000) + (Day*Month*Year Mod 13) + (Day*Year \ 57). With
                ' DesktopFolderId=3, SecurityId=2 and zero relation, schedule and flags, the first
                ' term is (3+2)*2=10, and the two date terms are added to it. Each field used must
                ' already hold its final value, because DecryptSID recomputes the same number.
                EncryptSID = SID & "|" &
                    SPILicenseLib4.SPICrypto.Symmetric.TranslateTo(
                    (SecurityRow.DesktopFolderId + SecurityRow.RelationId + SecurityRow.ScheduleId + SecurityRow.Flags + SecurityRow.SecurityId) *
                    (SecurityRow.SecurityId Mod 7000) +
                    SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Month * SecurityRow.AlterDate.Year Mod 13 +
                    SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Year \ 57 & "|" & SecurityRow.GroupName & "|" & SecurityRow.Permissions)
            End Using
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)
        End Try
    End Function
    ''' <summary>
    ''' Checks a row's signature: it recomputes the code from the row, then compares it, the group
    ''' name and the permissions with the decrypted values. An empty or unsigned field is accepted
    ''' and copied into SID as is, so VerifySecurityRecords can sign it. Any mismatch returns False.
    ''' </summary>
    Private Function DecryptSID(ByRef SID As String, ByVal SecurityRow As SyncDBLib.DBTables.SecurityRow) As Boolean

        DecryptSID = False
        Try
            If Len(SecurityRow.SID) = 0 OrElse SecurityRow.SID.IndexOf("|") < 0 Then
                SID = SecurityRow.SID 'set the temp id to the current id
                Return True
            End If
            ' Items(0) is the SID and Items(1) the encrypted part; the separators inside the
            ' encrypted part only appear after decryption.
            Dim Items() As String = Split(SecurityRow.SID, "|")
            SID = Items(0)
            Dim E As String = Items(1)
            Using SPILicense As New SPILicenseLib4.SPILicense(cSPI)
                Try
                    E = SPILicenseLib4.SPICrypto.Symmetric.TranslateFrom(E)
                Catch ex As Exception
                    cSyncCommon.DebugNotify(ex)
                    Return False
                End Try
            End Using
            Items = Split(E, "|")
            ' The decrypted text must have exactly three parts; a group name containing "|" would
            ' add a part and fail here.
            If Items.Length <> 3 Then Return False
            Dim ECode As Int32
            Try
                ' Same formula as in EncryptSID; an overflow means the stored code cannot be
                ' reproduced, so the row is treated as invalid.
                ECode = (SecurityRow.DesktopFolderId + SecurityRow.RelationId + SecurityRow.ScheduleId + SecurityRow.Flags + SecurityRow.SecurityId) * (SecurityRow.SecurityId Mod 7000) + SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Month * SecurityRow.AlterDate.Year Mod 13 + SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Year \ 57
            Catch ex As OverflowException
                Return False
            End Try
            Dim StoredCode As Int32
            Dim StoredPermissions As Int32
            If Not Int32.TryParse(Items(0), StoredCode) OrElse StoredCode <> ECode Then Return False
            If Items(1) <> SecurityRow.GroupName Then Return False
            ' Bit &H1000 is masked out on both sides, so stored and current permissions that
            ' differ only in that bit still pass.
            If Not Int32.TryParse(Items(2), StoredPermissions) OrElse (StoredPermissions And Not &H1000) <> (SecurityRow.Permissions And Not &H1000) Then Return False
            Return True
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)
            ' An unexpected error keeps the row (True) but marks the whole sync as fatally failed.
            DecryptSID = True
            cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.SyncFatalError
        End Try
    End Function

    ''' <summary>
    ''' Ensures default full-rights rows on every desktop folder (through BuildDefaultSecurity), on
    ''' every schedule not flagged deleted and on every relation root not flagged deleted. It then
    ''' saves the Security table and re-verifies signatures. The default accounts are found as in
    ''' CreateDefaultSecurityRows, and errors are reported through DebugNotify and not rethrown.
    ''' </summary>
    Sub AddDefaultSecurity()
        Dim SPI_RoutineNumber As Int32
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.AddDefaultSecurity", -2)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)

            'query for builtin administrators, this is a aspect of WinSystem.Profile.EveryoneIsAdmin
            Dim UserName As String
            Dim UserComputerName As String
            Dim DefaultAdmins As String = ""
            Dim OnDomain As Boolean
            Dim WellKnownSidInfo As PelneVex.WinAPIs.WellKnownSidInfo
            Dim ComputersRow As SyncDBLib.DBTables.DesktopFoldersRow
            UserName = Environment.UserDomainName
            UserComputerName = DorleTra.MachineName.LocalMachine.ComputerName
            If UserName Is Nothing OrElse String.Compare(UserComputerName, UserName, True) = 0 Then
                OnDomain = False
                UserName = UserComputerName
            Else
                OnDomain = True
            End If
            cSPI.cSPILog.InsertMsg(String.Format("DomainName = {0},ComputerName = {1}, OnDomain = {2}", UserName, UserComputerName, OnDomain))
            Dim DefaultUser As String = UserName & "/" & Environment.UserName

            Dim DefaultSystemAccount As String
            Try
                WellKnownSidInfo = GetAccountBySIDType(PelneVex.WinAPIs.WELL_KNOWN_SID_TYPE.WinBuiltinAdministratorsSid, "")
                DefaultSystemAccount = UserComputerName & "/" & WellKnownSidInfo.UserName
            Catch ex As Exception
                DefaultSystemAccount = ""
            End Try

            If OnDomain Then
                Try
                    WellKnownSidInfo = GetAccountBySIDType(PelneVex.WinAPIs.WELL_KNOWN_SID_TYPE.WinAccountDomainAdminsSid, UserName)
                    DefaultAdmins = UserName & "/" & WellKnownSidInfo.UserName
                Catch ex As Exception
                    DefaultAdmins = ""
                End Try
            End If

            ' Constraints are suspended while DesktopFolders and Schedules are refilled, and the
            ' previous setting is restored before the relation pass.
            Dim Enforce As Boolean = cSyncDBAccess.Tables.EnforceConstraints
            cSyncDBAccess.Tables.EnforceConstraints = False
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, True)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False)

            ' BuildDefaultSecurity loops over DesktopFolders, so it must run after the fill above.
            BuildDefaultSecurity()


            ' Schedules are loaded only when the table is empty; a table that is already loaded is
            ' used as it stands.
            If cSyncDBAccess.Tables.Schedules.Rows.Count = 0 Then
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, False)
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False)
            End If

            For Each ScheduleRow As SyncDBLib.DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules.Rows
                If (ScheduleRow.Flags And SyncDBLib.DBTables.SchedulesRow.FlagsEnum.MaskDeleted) <> 0 Then Continue For

                ' The schedule's folder row supplies the folder id and the NextSecurityId counter
                ' for the new rows.
                ComputersRow = cSyncDBAccess.Tables.DesktopFolders.FindByDesktopFolderId(ScheduleRow.DesktopFolderId)

                ' The schedule id is part of the existence check, so a folder-level row for the
                ' same user does not count.
                If Not SecurityRecordExists(DefaultUser, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, ScheduleRow.DesktopFolderId, ScheduleRow.ScheduleId) Then
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                    SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(ComputersRow, SecurityRow)
                    ' ScheduleId is set after InitNewSecurityRow, which zeroes it, and before
                    ' EncryptSID, because the signature includes the schedule id.
                    SecurityRow.ScheduleId = ScheduleRow.ScheduleId
                    SecurityRow.GroupName = DefaultUser
                    SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                    cSyncDBAccess.Tables.Security.AddSecurityRow(SecurityRow)
                End If

                If DefaultSystemAccount.Length AndAlso Not SecurityRecordExists(DefaultSystemAccount, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, ScheduleRow.DesktopFolderId, ScheduleRow.ScheduleId) Then
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                    SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(ComputersRow, SecurityRow)
                    SecurityRow.ScheduleId = ScheduleRow.ScheduleId
                    SecurityRow.GroupName = DefaultSystemAccount
                    SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                    cSyncDBAccess.Tables.Security.AddSecurityRow(SecurityRow)
                End If
                If DefaultAdmins.Length AndAlso Not SecurityRecordExists(DefaultAdmins, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, ScheduleRow.DesktopFolderId, ScheduleRow.ScheduleId) Then
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                    SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(ComputersRow, SecurityRow)
                    SecurityRow.ScheduleId = ScheduleRow.ScheduleId
                    SecurityRow.GroupName = DefaultAdmins
                    SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                    cSyncDBAccess.Tables.Security.AddSecurityRow(SecurityRow)
                End If
            Next

            If cSyncDBAccess.Tables.RelationRoots.Rows.Count = 0 Then
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, False)
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False)
            End If

            cSyncDBAccess.Tables.EnforceConstraints = Enforce


            For Each RelationRow As SyncDBLib.DBTables.RelationRootsRow In cSyncDBAccess.Tables.RelationRoots.Rows
                If (RelationRow.Flags And SyncDBLib.DBTables.RelationRootsRow.FlagsEnum.MaskDeleted) <> 0 Then Continue For

                Dim DesktopFolderRow As SyncDBLib.DBTables.DesktopFoldersRow
                DesktopFolderRow = cSyncDBAccess.Tables.DesktopFolders.FindByDesktopFolderId(RelationRow.DesktopFolderId)

                ' The schedule argument is 0 and the relation id is passed fifth, so only rows
                ' with ScheduleId=0 for this relation match.
                If Not SecurityRecordExists(DefaultUser, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, RelationRow.DesktopFolderId, 0, RelationRow.RelationId) Then
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                    SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(DesktopFolderRow, SecurityRow)
                    ' As for schedules, RelationId must be set before signing.
                    SecurityRow.RelationId = RelationRow.RelationId
                    SecurityRow.GroupName = DefaultUser
                    SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                    cSyncDBAccess.Tables.Security.AddSecurityRow(SecurityRow)
                End If

                If DefaultSystemAccount.Length AndAlso Not SecurityRecordExists(DefaultSystemAccount, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, RelationRow.DesktopFolderId, 0, RelationRow.RelationId) Then
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                    SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(DesktopFolderRow, SecurityRow)
                    SecurityRow.RelationId = RelationRow.RelationId
                    SecurityRow.GroupName = DefaultSystemAccount
                    SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                    cSyncDBAccess.Tables.Security.AddSecurityRow(SecurityRow)
                End If
                If DefaultAdmins.Length AndAlso Not SecurityRecordExists(DefaultAdmins, cSPI.SPI_CONST_ENABLE_ALL_RIGHTS, RelationRow.DesktopFolderId, 0, RelationRow.RelationId) Then
                    Dim SecurityRow As SyncDBLib.DBTables.SecurityRow
                    SecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(DesktopFolderRow, SecurityRow)
                    SecurityRow.RelationId = RelationRow.RelationId
                    SecurityRow.GroupName = DefaultAdmins
                    SecurityRow.SID = EncryptSID(GetAccountSIDFromDE(SecurityRow.GroupName), SecurityRow)
                    cSyncDBAccess.Tables.Security.AddSecurityRow(SecurityRow)
                End If

            Next

            ' Rows added in both loops are saved in a single update here.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)
            VerifySecurityRecords()

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Sub
    ''' <summary>
    ''' Fills a new Security row with the folder id, zero schedule and relation, a newly reserved
    ''' SecurityId, zero flags, the current UTC time and user, and full rights; callers then set
    ''' GroupName and any schedule or relation id before signing.
    ''' </summary>
    Private Sub InitNewSecurityRow(ByVal DeskFolderRow As SyncDBLib.DBTables.DesktopFoldersRow, ByVal rowSecurity As SyncDBLib.DBTables.SecurityRow)
        Dim SPI_RoutineNumber As Int32 = cSPI.SPI_RoutinePush("SyncObjSecurity.InitNewSecurityRow", -2)
        Try

            rowSecurity.DesktopFolderId = DeskFolderRow.DesktopFolderId
            rowSecurity.RelationId = 0
            rowSecurity.ScheduleId = 0
            ' Reserving the id may save the folder row to the database (see NextSecurityId).
            rowSecurity.SecurityId = NextSecurityId(DeskFolderRow)
            rowSecurity.Flags = 0
            rowSecurity.AlterDate = Date.UtcNow
            rowSecurity.AlterUser = Environment.UserDomainName & "\" & Environment.UserName
            rowSecurity.Permissions = cSPI.SPI_CONST_ENABLE_ALL_RIGHTS

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the folder's next SecurityId and advances its counter. For a folder row that is
    ''' added but not yet saved, only the in-memory counter is bumped. Otherwise the folder table is
    ''' saved at once; on a concurrency conflict the table is reloaded and the id is taken again
    ''' from the fresh row until a save succeeds.
    ''' </summary>
    Private Function NextSecurityId(ByVal DeskFolderRow As SyncDBLib.DBTables.DesktopFoldersRow) As Int32
        'we need to grab a safe Id that is unique to the folder because we are pushing this entry to another computer
        Dim SPI_RoutineNumber As Int32
        Dim FolderRow As SyncDBLib.DBTables.DesktopFoldersRow = DeskFolderRow
        Dim RowAdded As Boolean
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.NextSecurityId", -2)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)
            Do Until RowAdded
                ' With a counter of 5, the result is 5 and 6 is left for the next call; if the
                ' save then conflicts because another writer took 5, the reloaded row's counter is
                ' used on the next pass.
                NextSecurityId = FolderRow.NextSecurityId
                FolderRow.NextSecurityId += 1
                FolderRow.AlterDate = Date.UtcNow
                FolderRow.AlterUser = Environment.UserDomainName & "\" & Environment.UserName

                ' An Added row has no database copy to conflict with, so no save is needed.
                If FolderRow.RowState = DataRowState.Added Then
                    RowAdded = True
                    Exit Do
                End If
                Try
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.DesktopFolders)
                    RowAdded = True
                Catch ex As DBConcurrencyException
                    SPI_AssertErrAttach(ex)
                    'if we got a concurrancy error, filltable with the latest information and try again
                    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False)
                    ' The reloaded row replaces the local reference, and the next loop pass reads
                    ' its counter.
                    FolderRow = cSyncDBAccess.Tables.DesktopFolders.FindByDesktopFolderId(DeskFolderRow.DesktopFolderId)
                    If FolderRow Is Nothing Then Throw New Exception(SPICommonSource.SPI_Msg(DorleTra.MELRADEXCommon.MsgNums.DeskTopFolderRowNotFound) & DeskFolderRow.DesktopFolderId)
                Catch ex As Exception
                    ' Only concurrency conflicts are retried; any other save error ends the loop
                    ' and is rethrown.
                    Throw
                End Try
            Loop


        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Function

    ''' <summary>
    ''' Resolves "DOMAIN/name" through the WinNT directory provider and returns its SID in "S-1-..."
    ''' string form, or an empty string if the account cannot be found or read.
    ''' </summary>
    Function GetAccountSIDFromDE(ByRef AccountName As String) As String
        Dim Ent As DirectoryEntry = Nothing
        Dim SPI_RoutineNumber As Int32 = cSPI.SPI_RoutinePush("SyncObjSecurity.GetAccountSIDFromDE", -2)
        Try
            Ent = New DirectoryEntry("WinNT://" & AccountName)
            ' objectSid holds a binary SID; SecurityIdentifier reads it from offset 0, and Value
            ' gives the string form.
            Return (New System.Security.Principal.SecurityIdentifier(Ent.Properties("objectSid").Value, 0)).Value
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Return ""
        Finally
            If Not Ent Is Nothing Then Ent.Dispose()
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try

    End Function


    ''' <summary>
    ''' Builds a well-known SID, either for the local machine when DomainName is empty or relative
    ''' to a domain's SID found through its domain controller, and resolves it to an account.
    ''' Returns the name, referenced domain, use type and SID string; after a failed lookup the SID
    ''' string is empty. Win32 failures while finding the domain raise an exception, which is
    ''' rethrown.
    ''' </summary>
    Public Function GetAccountBySIDType(ByVal SidType As PelneVex.WinAPIs.WELL_KNOWN_SID_TYPE, ByVal DomainName As String) As PelneVex.WinAPIs.WellKnownSidInfo
        Dim SidLength As Int32 = 512
        Dim SPI_RoutineNumber As Int32
        Dim infoPtr As IntPtr
        Dim infoDCPtr As IntPtr
        Dim sidPtr As IntPtr
        Dim infoBuf As PelneVex.WinAPIs.USER_MODALS_INFO_2
        Dim Status As Int32
        Dim s As String
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.GetAccountBySIDType", -2)

            GetAccountBySIDType = New PelneVex.WinAPIs.WellKnownSidInfo
            ' String.Length serves as a Boolean: a non-empty domain means a domain-relative SID
            ' such as domain admins needs that domain's own SID.
            If DomainName.Length Then
                ' The domain controller name buffer is copied to a .NET string and freed at once.
                Status = PelneVex.WinAPIs.NetGetDCName(Nothing, DomainName, infoDCPtr)
                If Status = 0 Then
                    s = System.Runtime.InteropServices.Marshal.PtrToStringUni(infoDCPtr)
                    PelneVex.WinAPIs.NetApiBufferFree(infoDCPtr)
                    infoDCPtr = IntPtr.Zero
                Else
                    Throw New Exception(String.Format("NetGetDcname error:{0}, DomainName={1} ", Status, DomainName))
                End If
                ' Level 2 user modals info carries the domain SID; the buffer stays allocated
                ' because infoBuf.ptrDomainId points into it, and Finally frees it only after
                ' CreateWellKnownSid has used it.
                Status = PelneVex.WinAPIs.NetUserModalsGet(s, 2, infoPtr)
                If Status = 0 Then
                    infoBuf = System.Runtime.InteropServices.Marshal.PtrToStructure(infoPtr, GetType(PelneVex.WinAPIs.USER_MODALS_INFO_2))
                Else
                    Throw New Exception(String.Format("NetUserModalsGet error:{0}, DCName={1}", Status, s))
                End If
            Else
                ' Builtin SIDs need no domain, so a null domain SID is passed.
                infoBuf = New PelneVex.WinAPIs.USER_MODALS_INFO_2
                infoBuf.ptrDomainId = IntPtr.Zero
            End If

            Dim UserName As New System.Text.StringBuilder(255)
            Dim DomainName2 As New System.Text.StringBuilder(255)
            Dim PeUse As PelneVex.WinAPIs.SID_NAME_USE = PelneVex.WinAPIs.SID_NAME_USE.SidTypeInvalid
            ' The 512-byte buffer is larger than any Windows SID; Finally frees it.
            sidPtr = cSPI.MELRADEX_MemoryAllocate(SidLength)
            If PelneVex.WinAPIs.CreateWellKnownSid(SidType, infoBuf.ptrDomainId, sidPtr, SidLength) Then

                If PelneVex.WinAPIs.LookupAccountSid(vbNullString, sidPtr, UserName, 255, DomainName2, 255, PeUse) Then
                    Dim SIDString As IntPtr = IntPtr.Zero
                    ' ConvertSidToStringSid allocates the string, which must be released with
                    ' LocalFree.
                    PelneVex.WinAPIs.ConvertSidToStringSid(sidPtr, SIDString)
                    GetAccountBySIDType.SIDString = Runtime.InteropServices.Marshal.PtrToStringUni(SIDString).Trim
                    PelneVex.WinAPIs.LocalFree(SIDString)
                    SIDString = IntPtr.Zero
                Else
                    ' Records the Win32 error of the failed lookup; the name fields copied below
                    ' may then be empty.
                    cSPI.SPI_ErrAttach(0, , , , Err.LastDllError)
                    GetAccountBySIDType.SIDString = ""
                End If

                GetAccountBySIDType.UserName = UserName.ToString
                GetAccountBySIDType.RefDomainName = DomainName2.ToString
                GetAccountBySIDType.PeUse = PeUse
            Else
                GetAccountBySIDType.SIDString = ""
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If infoPtr <> IntPtr.Zero Then PelneVex.WinAPIs.NetApiBufferFree(infoPtr) : infoPtr = IntPtr.Zero
            If sidPtr <> IntPtr.Zero Then cSPI.MELRADEX_MemoryFree(sidPtr) : sidPtr = IntPtr.Zero
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try


    End Function
    ''' <summary>
    ''' Returns the current user and manager's groups, always in domain/groupname format 
    ''' </summary>
    ''' <returns>Domain\groupname seperated by commas</returns>
    ''' <remarks></remarks>
    Function GetUserGroups() As String
        Dim WindowsIdentity As WindowsIdentity
        ' Cache of the last identity name and its group list, kept per object; the list is reused
        ' only when it is non-empty.
        Static LastUserName As String = ""
        Static LastUserDomainGroups As String = ""

        Dim UserDomainGroups As New System.Text.StringBuilder(512)

        GetUserGroups = ""
        Dim SPI_RoutineNumber As Int32
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.GetUserGroups", -2)

            WindowsIdentity = WindowsIdentity.GetCurrent
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Retrieving groups for '{0}'", WindowsIdentity.Name), True, True)
            If WindowsIdentity.Name = LastUserName AndAlso Len(LastUserDomainGroups) > 0 Then
                GetUserGroups = LastUserDomainGroups
                Return GetUserGroups 'we have already retrieved the groups for this user!
            End If


            'WindowsPrincipal.Groups returns just group names, so we will create a Domainname\GroupName string with the name of the user
            'then append each group name in turn to get the fully qualified name of the group.  This is done to satisfy the backward
            'compatible string method of comparing groups.

            Dim Domain() As String = WindowsIdentity.Name.Split("\"c)
            ' The domain part of the identity name, upper-cased; it is compared with the computer
            ' name below to tell whether the user belongs to another domain than this machine.
            Dim DomainName As String = Domain(0).ToUpperInvariant

            'GroupIdentity is read from this principle
            Dim UserPrincipal As UserPrincipal = Nothing
            ' The user's own name comes first, as "DOMAIN/user", so EffectiveRights can match rows
            ' granted to the user directly.
            UserDomainGroups.Append(WindowsIdentity.Name.Replace("\"c, "/"c))

            '--- set the windows principal identity to the passed login identity

            Thread.GetDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)
            ' The WindowsPrincipal policy set just above makes the thread principal a
            ' WindowsPrincipal for the current identity, so the cast holds.
            Dim wp As System.Security.Principal.WindowsPrincipal = Thread.CurrentPrincipal

            '--- check if running as adminstrator
            If Not cSPI.NoUserInterface AndAlso Not wp.IsInRole(WindowsBuiltInRole.Administrator) Then
                ' Without a user interface, or for an administrator, the groups of the process
                ' identity are used; otherwise an identity built from the user principal name
                ' supplies them.
                Dim UserPrincipalName As String = ""

                Try
                    UserPrincipalName = UserPrincipal.Current.UserPrincipalName
                    If Len(UserPrincipalName) = 0 Then
                        UserPrincipalName = String.Format("{0}@{1}.com", Environment.UserName, Environment.UserDomainName)
                    End If
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Creating NewId with UserPrincipalName={0}", UserPrincipalName))
                    UserPrincipal = Nothing
                    ' If the new identity cannot be created, the exception is logged below and the
                    ' original identity is kept.
                    Dim WindowsIdentity2 As WindowsIdentity = New WindowsIdentity(UserPrincipalName)
                    If Not WindowsIdentity2 Is Nothing Then WindowsIdentity = WindowsIdentity2

                Catch ex As Exception
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Unable to use new identity of '{0}' to get security groups. ", UserPrincipalName) & Environment.NewLine & ex.Message)
                End Try

            End If

            If Not UserPrincipal Is Nothing Then
                'Use .Net 3.5 method to get groups
                Dim ps As PrincipalSearchResult(Of Principal) = UserPrincipal.GetAuthorizationGroups()
                Dim groups As List(Of Principal) = ps.Where(Function(g) g.Guid <> Guid.Empty).Select(Function(g) g).ToList()

                For Each group As Principal In groups
                    Try
                        UserDomainGroups.Append(",")
                        If group.DistinguishedName.ToUpperInvariant.Contains("DC=" & DomainName & ",") Then
                            UserDomainGroups.Append(DomainName)
                            UserDomainGroups.Append("/")
                            UserDomainGroups.Append(group.SamAccountName)
                            If Not group.Sid.IsAccountSid Then 'whe have a Well Known GroupName translate to proper name and sid
                                UserDomainGroups.Append(",")
                                UserDomainGroups.Append(DomainName)
                                UserDomainGroups.Append("/")
                                UserDomainGroups.Append("{" & group.Sid.Value & "}")
                                If DorleTra.MachineName.LocalMachine.ComputerNameUpper <> DomainName Then
                                    'We need to duplicate the security to add member of local machine and the sid of the domain user because the domain could be different on both computers
                                    UserDomainGroups.Append(",")
                                    UserDomainGroups.Append(DorleTra.MachineName.LocalMachine.ComputerNameUpper)
                                    UserDomainGroups.Append("/")
                                    UserDomainGroups.Append("{" & group.Sid.Value & "}")
                                End If
                            End If
                        Else 'we have a Well Known GroupName, convert to sid and make it
                            UserDomainGroups.Append(group.SamAccountName)
                            If Not group.Sid.IsAccountSid Then 'whe have a Well Known GroupName translate to proper name and sid
                                cSPI.cSPILog.InsertMsg($"Well Known GroupName='{group.Name}' is groupSecurityID={group.Sid.Value}")

                            End If
                        End If
                    Catch ex As Exception
                        cSPI.SPI_ErrAttach(Exception:=ex)
                    End Try

                Next
            Else
                ' Under Mono the identity's groups are not implemented: the user's own name then
                ' stands alone, as a group that cannot be translated is skipped below.
                Dim IdentityGroups As IEnumerable(Of IdentityReference) = New IdentityReference() {}
                Try
                    IdentityGroups = WindowsIdentity.Groups
                Catch ex As NotImplementedException
                    cSPI.SPI_ErrAttach(0, "The groups of the user are not available here.", Exception:=ex)
                End Try
                ' Each group is appended as ",DOMAIN/name"; a non-account SID also adds
                ' ",DOMAIN/{SID}" and, when the machine name differs from the user's domain,
                ' ",COMPUTER/{SID}". For BUILTIN\Administrators on machine PC1 this adds
                ' ",BUILTIN/Administrators,BUILTIN/{S-1-5-32-544},PC1/{S-1-5-32-544}", so a row
                ' stored as "PC1/Administrators" with that SID matches by SID.
                For Each group As IdentityReference In IdentityGroups

                    Try
                        'This code has been modified for Windows 10 where the SID's no longer support translation to account names
                        Dim translatedGroup As String = group.Translate(GetType(NTAccount)).Value
                        Dim SecurityID As SecurityIdentifier = group.Translate(GetType(SecurityIdentifier))
                        UserDomainGroups.Append(",")
                        ' The separator may be "\" or "/"; a name with neither is appended bare.
                        Dim Pos As Int32 = translatedGroup.IndexOf("\")
                        If Pos = -1 Then Pos = translatedGroup.IndexOf("/")
                        If Pos <> -1 Then
                            UserDomainGroups.Append(translatedGroup.Substring(0, Pos))
                            UserDomainGroups.Append("/")
                            UserDomainGroups.Append(translatedGroup.Substring(Pos + 1))
                            If Not SecurityID.IsAccountSid Then 'whe have a Well Known GroupName translate to proper name and sid
                                UserDomainGroups.Append(",")
                                UserDomainGroups.Append(translatedGroup.Substring(0, Pos))
                                UserDomainGroups.Append("/")
                                UserDomainGroups.Append("{" & SecurityID.Value & "}")
                                If DorleTra.MachineName.LocalMachine.ComputerNameUpper <> DomainName Then 'well we are on a computer that is not a member of the users domain
                                    'We need to duplicate the security to add member of local machine and the sid of the domain user because the domain could be different on both computers
                                    UserDomainGroups.Append(",")
                                    UserDomainGroups.Append(DorleTra.MachineName.LocalMachine.ComputerNameUpper)
                                    UserDomainGroups.Append("/")
                                    UserDomainGroups.Append("{" & SecurityID.Value & "}")
                                End If
                            End If
                        Else 'we have a Well Known GroupName, convert to sid and make it
                            UserDomainGroups.Append(translatedGroup)
                            If Not SecurityID.IsAccountSid Then 'whe have a Well Known GroupName translate to proper name and sid
                                cSPI.cSPILog.InsertMsg($"Well Known GroupName='{translatedGroup}' is groupSecurityID={SecurityID.Value}")
                            End If
                        End If
                    Catch ex As Exception
                        ' A group that fails to translate is logged and left out, and the rest of
                        ' the list is still built.
                        cSPI.SPI_ErrAttach(0, $"Unable to translate GroupIdentity from {group.Value}.", Exception:=ex)
                    End Try
                Next
            End If

            ' The list is upper-cased here; EffectiveRights lower-cases both sides before
            ' comparing.
            GetUserGroups = UserDomainGroups.ToString.ToUpperInvariant
            ' The cache is written only after a successful build; an exception leaves the previous
            ' entry in place and returns an empty string.
            LastUserName = WindowsIdentity.Name
            LastUserDomainGroups = GetUserGroups
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
        Finally
            ' Outside debug mode only the length is logged, which keeps group names out of normal
            ' logs.
            If cSPI.DebugMode Then
                cSPI.cSPILog.InsertMsg("UserId and Groups=" & GetUserGroups)
            Else
                cSPI.cSPILog.InsertMsg(String.Format("UserId and Groups length={0:n0}", Len(GetUserGroups)))
            End If
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Function

    ''' <summary>
    ''' Checks each Security row's signature with DecryptSID. Invalid rows are logged, reported as a
    ''' warning event and deleted; unsigned rows are signed; the table is then saved. Errors are
    ''' reported through DebugNotify and not rethrown.
    ''' </summary>
    Sub VerifySecurityRecords()
        Dim SPI_RoutineNumber As Int32

        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.VerifySecurityRecords", -2)
            Dim CurrentSid As String = ""
            Dim row As SyncDBLib.DBTables.SecurityRow
            For Each row In cSyncDBAccess.Tables.Security.Rows
                If Not DecryptSID(CurrentSid, row) Then 'an invalid row
                    ' Logging is started first, so the invalid row is always recorded.
                    cSPI.cSPILog.LogStart()
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("Invalid SecurityRow.SID={0}, GroupName={1}", row.SID, row.GroupName))
                    cSPI.MELRADEX_LogEvent(SPICommonSource.SPI_Msg(DorleTra.MELRADEXCommon.MsgNums.DisplayInvalidSecurityRecord) & "Group=" & row.GroupName, EventLogEntryType.Warning)
                    ' The deletion reaches the database with the update below.
                    row.Delete()
                Else
                    ' Rows accepted only because they had no signature get one, built from their
                    ' own current values.
                    If Len(row.SID) = 0 OrElse row.SID.IndexOf("|") < 0 Then row.SID = EncryptSID(CurrentSid, row)
                End If
            Next

            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a stored group name into display form. A name of the form "&lt;&lt;NAME{{SID" is
    ''' resolved by its SID and shown as "NAME\account", or as "DOMAIN\account" from the lookup when
    ''' NAME is empty. Any other name, and any failure, comes back with "/" replaced by "\".
    ''' </summary>
    Public Shared Function GroupNameDisplayFromSID(ByVal GroupName As String) As String
        Dim SIDString As IntPtr = IntPtr.Zero
        Dim PeUse As PelneVex.WinAPIs.SID_NAME_USE
        Try
            If GroupName.StartsWith("<<") Then
                Dim GroupNameOnly As String = "" '<D{Sid}
                ' For "<<SALES{{S-1-5-32-544", StartOfSID=7, SID="S-1-5-32-544" and
                ' GroupNameOnly=Substring(2,5)="SALES".
                Dim StartOfSID As Int32 = GroupName.IndexOf("{{")

                Dim SID As String = GroupName.Substring(StartOfSID + 2)
                ' When "{{" directly follows "<<" (StartOfSID=2) there is no prefix, and the
                ' domain from the lookup is used.
                If StartOfSID > 2 Then GroupNameOnly = GroupName.Substring(2, StartOfSID - 2)

                If Not PelneVex.WinAPIs.ConvertStringSidToSid(SID, SIDString) Then
                    cSPI.SPI_ErrAttach(0, , , , Err.LastDllError)
                    Return Replace(GroupName, "/", "\")
                End If
                Dim UserName As New System.Text.StringBuilder(256)
                Dim DomainName2 As New System.Text.StringBuilder(256)
                If PelneVex.WinAPIs.LookupAccountSid(Nothing, SIDString, UserName, 255, DomainName2, 255, PeUse) Then
                    If Len(GroupNameOnly) > 0 Then
                        Return GroupNameOnly & "\" & UserName.ToString
                    ElseIf DomainName2.Length > 0 Then
                        Return DomainName2.ToString() & "\" & UserName.ToString
                    Else
                        Return UserName.ToString
                    End If
                Else
                    cSPI.SPI_ErrAttach(0, , , , Err.LastDllError)
                    Return Replace(GroupName, "/", "\")
                End If
            Else
                Return Replace(GroupName, "/", "\")
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Return Replace(GroupName, "/", "\")
        Finally
            ' The SID from ConvertStringSidToSid is released with LocalFree on every path.
            If SIDString <> IntPtr.Zero Then PelneVex.WinAPIs.LocalFree(SIDString) : SIDString = IntPtr.Zero
        End Try
    End Function

    ''' <summary>The worker's form (009): the Windows helper object it passes is not used here.</summary>
    Public Sub New(clsSPI As DorleTra.MELRADEXCommon, clsSPIW As Object, clsSyncCommon As SyncCommonLib.SyncCommon)
        Me.New(clsSPI, clsSyncCommon)
    End Sub

    ''' <summary>
    ''' Stores the shared objects and, when database access exists, prepares the Security table
    ''' adapter and verifies every row's signature, so rows that fail the check are removed before
    ''' any rights are computed.
    ''' </summary>
    Public Sub New(clsSPI As DorleTra.MELRADEXCommon, clsSyncCommon As SyncCommonLib.SyncCommon)
        Dim SPI_RoutineNumber As Int32

        Try
            ' cSPI must be set first, because the routine push on the next line uses it.
            cSPI = clsSPI
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.New", -2)

            cSPI.TraceDLLVersion()
            cSyncCommon = clsSyncCommon
            cSyncDBAccess = cSyncCommon.cSyncDBAccess
            If Not cSyncDBAccess Is Nothing Then
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)
                VerifySecurityRecords()
            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try

    End Sub
#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose call, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim SPI_RoutineNumber As Int32
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    SPI_RoutineNumber = cSPI.SPI_RoutinePush("SyncObjSecurity.Dispose", -2)
                    ' Once the lock is gone, EffectiveRights and JobPermissions can no longer be
                    ' used on this object.
                    If Not m_LockSecurity Is Nothing Then m_LockSecurity.Dispose() : m_LockSecurity = Nothing
                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    cSPI.SPI_RoutinePop(SPI_RoutineNumber)
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
