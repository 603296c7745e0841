' Names that the older (SPI) half of the utility uses and that nothing in the repo holds, written
' from their callers (031). Message numbers follow the names where a name carries one; the
' others are numbers beyond the first commit's (the message catalogue is not in the repo, so any
' of them reads "Undefined Msg: N" until it is).

''' <summary>Alert texts by message number (SPI_Msg(SE.SPIAlertMsg3231) = SPI_Msg(3231)).</summary>
Friend Enum SE As Integer
    SPIAlertMsg921 = 921
    SPIAlertMsg3231 = 3231
    SPIAlertMsg3235 = 3235
    SPIAlertMsg3236 = 3236
    SPiUseNameCase3620 = 3620
    SPIAlertMsg5656 = 5656
    SPIAlertMsg6494 = 6494
    SPIAlertMsg6495 = 6495
End Enum

''' <summary>Progress and alert texts of the table copies.</summary>
Friend Enum st_UpgradeMsg As Integer
    Trans_Servers = 9001
    Trans_RelationRoots = 9002
    Alert_AgentRenamed = 9003
    Alert_NewAgentName = 9004
End Enum

''' <summary>Texts of the schema steps; SourceMsg_MERGEIN_CreateTable takes the table's name.</summary>
Friend Enum Msg As Integer
    SourceMsg_MERGEIN_CreateTable = 9005
End Enum

''' <summary>Trace levels the older routines pass to SPI_RoutinePush: the default (-2) of the others.</summary>
Friend Enum SPIProcessCodes As Integer
    cOld2New = -2
End Enum

Friend Enum SPITracingLogLevel As Integer
    _move_under_ApiCall = -2
End Enum

''' <summary>The key number of a stored string for UpgradeTranslations (Symmetric.TranslateFrom/To).</summary>
Friend Enum UpgradeStringTypes As Integer
    UserName = 1
    Password = 2
End Enum

' Settings of an FTP profile as the copy of an old FtpProfiles table names them (031
' MELRADEXSyncUtil.CopyFtpProfilesTable); the rows hold them as integers. The old access methods
' are those the old schema describes (0 = Internet settings, 1 = direct, 2 and 3 = the two proxy
' forms); "None" and the plain connection are 0; ASENDProxy is numbered here.
Friend Enum FtpAccessMethods As Integer
    FTPMETHOD_DEFAULT = 0
    FTPMETHOD_DIRECT = 1
    FTPMETHOD_FIREWALL1 = 2
    FTPMETHOD_FIREWALL2 = 3
End Enum

Friend Enum eProxyType As Integer
    NoProxy = 0
    ASENDProxy = 1
End Enum

Friend Enum FtpSecurityTypes As Integer
    NoSecurity = 0
End Enum

Friend Enum CertificateStoreTypes As Integer
    None = 0
End Enum

Friend Enum CertificateStoreNames As Integer
    None = 0
End Enum

Friend Enum TlsCipherSuites As Integer
    None = 0
End Enum

Friend Enum TlsProtocols As Integer
    None = 0
End Enum

Friend Class DBUtil
    Friend Enum eConnectionType As Integer
        Standard = 0
    End Enum
End Class

Partial Public Class MELRADEXSyncUtil
    ''' <summary>
    ''' The id of an archive rule as the current tables hold it (a Guid): a Guid read from the old
    ''' database as it is, an older integer id as the Guid whose first field is that number, so
    ''' that a rule and its intervals, copied apart, still meet.
    ''' </summary>
    Private Shared Function ArchiveRuleGuid(ByVal OldId As Object) As Guid
        If TypeOf OldId Is Guid Then Return CType(OldId, Guid)
        If TypeOf OldId Is String Then Return New Guid(CStr(OldId))
        Return New Guid(CInt(OldId), 0, 0, New Byte(7) {})
    End Function
End Class
