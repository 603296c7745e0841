' Caches permission tables published for rule sets and schedules, and works out a requester's
' effective permission flags from them. SavePublishedPermissions stores or replaces a
' group-to-flags table keyed by rule set GUID, and builds a second one keyed by schedule ID from
' parallel arrays. EffectivePermissions picks the rule set table when a non-empty GUID is given
' and the schedule table otherwise. It then ORs together the flags of every matching group and
' applies the grant-expansion and deny steps. Both shared caches are guarded by a lock on the rule
' set dictionary object.
Imports DorleTra
Imports PelneVex
Imports MELRADEXLicenseLib4
Imports MELRADEXFileIOShared

Public Class JobPermissions
    Private Shared ModuleName As String = "JobPermissions"
    ''' <summary>
    ''' Maps a schedule ID to its group-to-flags table. It is read and written only under the lock
    ''' on m_RuleSetPermissions, not under a lock on itself.
    ''' </summary>
    Private Shared m_SchedulePermissions As New Dictionary(Of Integer, Dictionary(Of String, MELRADEXEnums.PermissionGrantedFlags))
    ''' <summary>
    ''' Maps a rule set GUID to its group-to-flags table. This instance also serves as the lock
    ''' object for both caches.
    ''' </summary>
    Private Shared m_RuleSetPermissions As New Dictionary(Of Guid, Dictionary(Of String, MELRADEXEnums.PermissionGrantedFlags))

    Friend Shared Sub SavePublishedPermissions(ByVal PublisherInfo As PublisherInfo)
        With PublisherInfo
            If .PermissionsDictionary IsNot Nothing Then
                SyncLock m_RuleSetPermissions
                    ' A repeated publication for the same rule set replaces the earlier table, so
                    ' the latest one wins.
                    If m_RuleSetPermissions.ContainsKey(.RuleSetId) Then
                        m_RuleSetPermissions(.RuleSetId) = .PermissionsDictionary
                    Else
                        m_RuleSetPermissions.Add(.RuleSetId, .PermissionsDictionary)
                    End If
                End SyncLock
            End If

            If .DBConnectInfo IsNot Nothing AndAlso .DBConnectInfo.PermissionsGranted IsNot Nothing Then
                ' Keys are compared case-insensitively, and the capacity comes from the length of
                ' the granted array.
                Dim ScheduleDictionary As New Dictionary(Of String, MELRADEXEnums.PermissionGrantedFlags)(.DBConnectInfo.PermissionsGranted.Length, StringComparer.OrdinalIgnoreCase)

                With .DBConnectInfo
                    ' PermissionsGroups must have at least as many entries as PermissionsGranted.
                    ' If a group name repeats, Dictionary.Add throws.
                    For ndx As Integer = 0 To .PermissionsGranted.Length - 1
                        ScheduleDictionary.Add(.PermissionsGroups(ndx), .PermissionsGranted(ndx))
                    Next
                End With

                SyncLock m_RuleSetPermissions
                    If m_SchedulePermissions.ContainsKey(.ScheduleId) Then
                        m_SchedulePermissions(.ScheduleId) = ScheduleDictionary
                    Else
                        m_SchedulePermissions.Add(.ScheduleId, ScheduleDictionary)
                    End If
                End SyncLock
            End If
        End With
    End Sub

    ''' <summary>
    ''' GroupList is ByRef, so the caller sees it after translation and after the requester suffix
    ''' is added.
    ''' </summary>
    Public Shared Function EffectivePermissions(ByRef GroupList As String, ByVal SubscriberType As MELRADEXCommon.MELRADEXProgramIds, ByVal RuleSetId As Guid, ByVal ScheduleId As Integer, ByVal RequesterComputer As String) As MELRADEXEnums.PermissionGrantedFlags
        ' This is the baseline returned when no published table applies.
        Dim Result As MELRADEXEnums.PermissionGrantedFlags = MELRADEXEnums.PermissionGrantedFlags.View Or MELRADEXEnums.PermissionGrantedFlags.ViewDetails

        ' Admin callers get Administer on top of the baseline without any lookup. Observers and
        ' empty group lists get only the baseline.
        If SubscriberType = MELRADEXCommon.MELRADEXProgramIds.CPMAdmin Then
            Result = Result Or MELRADEXEnums.PermissionGrantedFlags.Administer
            Return Result
        ElseIf SubscriberType = MELRADEXCommon.MELRADEXProgramIds.CPMObserver Then
            Return Result
        ElseIf Len(GroupList) = 0 Then
            Return Result
        End If

        Dim ScheduleDictionary As Dictionary(Of String, MELRADEXEnums.PermissionGrantedFlags) = Nothing
        SyncLock m_RuleSetPermissions
        ' A non-empty GUID selects the rule set table and ScheduleId is ignored; otherwise a
        ' ScheduleId of 0 means no table.
        If RuleSetId <> Guid.Empty Then
            If Not m_RuleSetPermissions.TryGetValue(RuleSetId, ScheduleDictionary) Then
                Return Result
            End If
        Else
            If ScheduleId = 0 OrElse Not m_SchedulePermissions.TryGetValue(ScheduleId, ScheduleDictionary) Then
                Return Result
            End If
        End If
        End SyncLock

        ' Once a table is found, the baseline is dropped. For groups A=View and B=DenyView, the
        ' result is View|DenyView, and the later deny step removes View.
        Result = 0
        ' A list with a leading asterisk is first passed through TranslateFrom while a license
        ' object is held.
        If GroupList.StartsWith("*") Then
            Using lic As New MELRADEXLicense(cMELRADEX)
                GroupList = MELRADEXCrypto.Symmetric.TranslateFrom(GroupList, 0)
            End Using
        End If

        ' Adds the computer as a "$name" entry so machine-level grants are matched like groups:
        ' "Ops" with "PC1" gives keys OPS and $PC1.
        GroupList &= ",$" & RequesterComputer
        For Each Group As String In GroupList.ToUpperInvariant.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim PermGrant As MELRADEXEnums.PermissionGrantedFlags = MELRADEXEnums.PermissionGrantedFlags.None
            If ScheduleDictionary.TryGetValue(Group, PermGrant) Then
                Result = Result Or PermGrant
            End If
        Next

        ' Applying DenyAdminister before the expansion keeps it from unlocking the implied rights.
        If Result And MELRADEXEnums.PermissionGrantedFlags.DenyAdminister Then
            Result = Result And (Not MELRADEXEnums.PermissionGrantedFlags.Administer)
        End If

        ' Administer implies the administer sub-rights and both view flags.
        If Result And MELRADEXEnums.PermissionGrantedFlags.Administer Then
            Result = Result Or (MELRADEXEnums.PermissionGrantedFlags.AllowAdministerSuspend Or _
                MELRADEXEnums.PermissionGrantedFlags.AllowAdministerCancel Or _
                MELRADEXEnums.PermissionGrantedFlags.AllowAdministerHold Or _
                MELRADEXEnums.PermissionGrantedFlags.View Or _
                MELRADEXEnums.PermissionGrantedFlags.ViewDetails Or _
                MELRADEXEnums.PermissionGrantedFlags.AllowAdministerDelete Or _
                MELRADEXEnums.PermissionGrantedFlags.AllowAdministerResume)
        End If

        ' The specific denies run after the expansion, so they also strip rights that Administer
        ' implied.
        If (Result And MELRADEXEnums.PermissionGrantedFlags.DenyAdministerCancel) Then
            Result = Result And (Not MELRADEXEnums.PermissionGrantedFlags.AllowAdministerCancel)
        End If

        If (Result And MELRADEXEnums.PermissionGrantedFlags.DenyAdministerSuspend) Then
            Result = Result And (Not MELRADEXEnums.PermissionGrantedFlags.AllowAdministerSuspend)
        End If

        If (Result And MELRADEXEnums.PermissionGrantedFlags.DenyAdministerHold) Then
            Result = Result And (Not MELRADEXEnums.PermissionGrantedFlags.AllowAdministerHold)
        End If

        If (Result And MELRADEXEnums.PermissionGrantedFlags.DenyViewDetails) Then
            Result = Result And (Not MELRADEXEnums.PermissionGrantedFlags.ViewDetails)
        End If

        If (Result And MELRADEXEnums.PermissionGrantedFlags.DenyView) Then
            Result = Result And (Not MELRADEXEnums.PermissionGrantedFlags.View)
        End If

        ' Logs the final flags and the expanded group list only in debug mode or at the DebugTrace
        ' detail level.
        If cMELRADEX.DebugMode OrElse (cMELRADEX.cMELRADEXLog.DetailLevel And PelneVex.MELRADEXEnums.LogDetailLevels.DebugTrace) Then
            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then

                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EffectivePermissions={0}", Result) & Environment.NewLine & _
                        "GroupList=" & GroupList, True, True)
            End If
        End If

        Return Result
    End Function
End Class
