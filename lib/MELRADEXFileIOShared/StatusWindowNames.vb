Imports DorleTra

' The names that the job status window (030
' SyncStatusD) takes from the contracts.

''' <summary>
''' The status window's message numbers (030's AppInitialize: its start and command-line help and
''' refusals). The repo gives no numbers: the values are ours, above every message number that the
''' code names elsewhere; a number with no text shows as "Undefined Msg: N".
''' </summary>
Public Enum MsgKey As Integer
    Msg_SS_ReadyToStart = 9001
    Msg_SyncStatusPgmTitle = 9002
    Msg_SS_CommandSyntax = 9003
    Msg_SS_Command_ShowThisMessage = 9004
    Msg_SS_Command_Install = 9005
    Msg_SS_Command_Uninstall = 9006
    Msg_SS_Operands = 9007
    Msg_GeneralShowHelp = 9008
    Msg_SyncStatusShowHelp = 9009
    Msg_SS_Command_Product_Intro = 9010
    Msg_SS_Command_Product_Introb = 9011
    Msg_SS_Command_Product_Values = 9012
    Msg_SyncValueBU = 9013
    Msg_SyncValueSy = 9014
    Msg_SS_Command_Option_Intro = 9015
    Msg_SS_Command_Option_Folder = 9016
    Msg_SS_Command_Option_FolderForm = 9017
    Msg_SS_Command_SchedPort = 9018
    Msg_SS_Command_SchedPort1 = 9019
    Msg_SS_Command_SchedServerName = 9020
    Msg_SS_Command_SchedPort2 = 9021
    Msg_SS_Command_Scheduler = 9022
    Msg_SS_Command_CommPort = 9023
    Msg_SS_Command_ScaleForThemes = 9024
    Msg_SS_InvalidCmdOperatorValue = 9025
    Msg_SS_CmdParameterUsedTwice = 9026
    Msg_SS_MissingCmdOperatorValue = 9027
    Msg_SS_MissingCmdPortValue = 9028
    Msg_SS_JetSQLConflict = 9029
    Msg_SS_BlankSQLDBValue = 9030
    Msg_SS_CmdRunningCommandsConfict = 9031
    Msg_JobIdInvalid = 9032
    Msg_DBGuidInvalid = 9033
    Msg_SS_InvalidCulture = 9034
    Msg_SS_InvalidListenerPort = 9035
    Msg_SS_BindingTypeParseFailure = 9036
    Msg_SS_InvalidCmdOperator = 9037
    Msg_SS_BadBindingData = 9038
    Msg_SS_NoSuchAgent = 9039
    Msg_SS_BadEndpointOrInvalidDet2 = 9040
End Enum

''' <summary>The status window's name of a subscription's detail bits (SubscribeRequest.DetailsNeeded).</summary>
<Flags()> Public Enum SubscriptionDetailsNeeded As Long
    ''' <summary>The job's statistics: the bit the hub serves statistics for.</summary>
    JobStatistics = SubscribeRequest.StatusDetailFlags.AllJobStatistics
End Enum

Partial Public Class FileActionStatus
    ''' <summary>The action's name, as the status window shows it (also in its pending-actions list).</summary>
    Public ReadOnly Property FileActionTypeDisplay As String
        Get
            Return FileAction.ToString
        End Get
    End Property
End Class
