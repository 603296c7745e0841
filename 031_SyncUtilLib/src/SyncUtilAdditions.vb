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
