Imports Xunit
Imports DorleTra
Imports PelneVex.MELRADEXEnums
Imports SyncCommonLib
Imports SyncObjSecurityLib

''' <summary>027: the rights a set of security rows grants to the caller's groups.</summary>
<Collection("cMELRADEX")>
Public Class ObjSecurityTests

    <Fact>
    Public Sub EffectiveRights_ComeFromTheRowsOfTheGroupSid()
        ' Each test builds its own database from NewModelDatabase. The security rows, though, live
        ' only in the DataTable built below and are handed straight to EffectiveRights.
        Init()
        Dim Common As New SyncCommon(cMELRADEX, False, NewDBAccess(NewModelDatabase()))
        Using Security As New SyncObjSecurity(cMELRADEX, Common)
            Dim Rows As New SyncDBLib.DBTables.SecurityDataTable
            ' Schedule 5: the administrators group (known by its SID) may read and write but is denied writing;
            ' another group has full control. Schedule 6: the administrators group has full control.
            Rows.AddSecurityRow(Date.UtcNow, "t", 0, 0, "BUILTIN/Administrators", Permissions_.Read Or Permissions_.Write Or Permissions_.DenyWrite, 0, 5, 1, "S-1-5-32-544|x")
            Rows.AddSecurityRow(Date.UtcNow, "t", 0, 0, "SALES/Managers", Permissions_.FullControl, 0, 5, 2, "S-1-5-21-9-513|x")
            Rows.AddSecurityRow(Date.UtcNow, "t", 0, 0, "BUILTIN/Administrators", Permissions_.FullControl, 0, 6, 3, "S-1-5-32-544|x")
            ' The caller's groups come in lower case, with the SID in braces, while the rows carry
            ' the SID before the '|' in upper case. Matching therefore goes by SID and ignores
            ' case.
            Dim Groups As String = "builtin/{s-1-5-32-544}"

            ' Schedule 5 asks for Read Or Write Or DenyWrite, and the deny takes Write away,
            ' leaving Read. The SALES/Managers full-control row adds nothing, because that group
            ' is not in the caller's list.
            Assert.Equal(PermissionGrantedFlags.Read, Security.EffectiveRights(0, 5, 0, Rows, False, Groups))
            ' Full control comes back as the all-rights constant cast to PermissionGrantedFlags,
            ' not as a FullControl flag.
            Assert.Equal(CType(MELRADEXCommon.SPI_CONST_ENABLE_ALL_RIGHTS, PermissionGrantedFlags), Security.EffectiveRights(0, 6, 0, Rows, False, Groups))
            ' The rows for schedule 5 exist, but none carries this caller's SID, so nothing is
            ' granted.
            Assert.Equal(PermissionGrantedFlags.None, Security.EffectiveRights(0, 5, 0, Rows, False, "other/{s-1-5-21-1}"))
        End Using
    End Sub

    <Fact>
    Public Sub EffectiveRights_GroupNameMatchesWholeEntriesOnly()
        Init()
        Dim Common As New SyncCommon(cMELRADEX, False, NewDBAccess(NewModelDatabase()))
        Using Security As New SyncObjSecurity(cMELRADEX, Common)
            Dim Rows As New SyncDBLib.DBTables.SecurityDataTable
            ' This row has a group name but is matched here by name, not SID, since the callers
            ' below give no SIDs.
            Rows.AddSecurityRow(Date.UtcNow, "t", 0, 0, "SALES/Managers", Permissions_.FullControl, 0, 7, 1, "S-1-5-21-9-513|x")
            ' A group of the same name in the domain BIGSALES is another group.
            Assert.Equal(PermissionGrantedFlags.None, Security.EffectiveRights(0, 7, 0, Rows, False, "bigsales/user,bigsales/managers"))
            ' The group list is split on commas, and each entry must equal "SALES/Managers" whole,
            ' ignoring case. "bigsales/managers" above ends with the same text but grants nothing.
            Assert.Equal(CType(MELRADEXCommon.SPI_CONST_ENABLE_ALL_RIGHTS, PermissionGrantedFlags), Security.EffectiveRights(0, 7, 0, Rows, False, "sales/user,sales/managers"))
        End Using
    End Sub

    <Fact>
    Public Sub EffectiveRights_InheritTakesTheFolderRowsOnARepeatedCall()
        Init()
        Dim Common As New SyncCommon(cMELRADEX, False, NewDBAccess(NewModelDatabase()))
        Using Security As New SyncObjSecurity(cMELRADEX, Common)
            Dim Rows As New SyncDBLib.DBTables.SecurityDataTable
            ' Folder 4 lets the group read; schedule 8 lets it write.
            Rows.AddSecurityRow(Date.UtcNow, "t", 4, 0, "SALES/Managers", Permissions_.Read, 0, 0, 1, "S-1-5-21-9-513|x")
            Rows.AddSecurityRow(Date.UtcNow, "t", 0, 0, "SALES/Managers", Permissions_.Write, 0, 8, 2, "S-1-5-21-9-513|x")
            ' With inherit False, only the schedule's own row counts, so folder 4's Read is
            ' ignored.
            Assert.Equal(PermissionGrantedFlags.Write, Security.EffectiveRights(4, 8, 0, Rows, False, "sales/managers"))
            ' The same rows and ids are passed again with inherit True, which adds folder 4's
            ' Read. This shows the answer of the first call is not reused when the flag changes.
            Assert.Equal(PermissionGrantedFlags.Read Or PermissionGrantedFlags.Write, Security.EffectiveRights(4, 8, 0, Rows, True, "sales/managers"))
        End Using
    End Sub
End Class
