' The tests reach the program's Friend classes (its start and globals).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("WpfApps.Tests")>

' The status window's message numbers, as its callers name them (msgNNNN_Text is message NNNN),
' and the switch character of the programs' command lines (the log viewer is started with /J, /D,
' ... in Globals.ShowJobLog).
Friend Enum msgs
    msg2357_UnresolvedError = 2357
    msg2872_SwitchNotSupported = 2872
    msg3414_Closing = 3414
    msg3835_MayCauseProblems = 3835
    msg3837_FiveMinTimeoutExpired = 3837
    msg3894_UnableToStartTrace = 3894
    msg4388_CantStartJob = 4388
    msg4389_JobAbortAfter5Min = 4389
    msg5550_UnexpectedException = 5550
    msg5566_JobStartTimeout = 5566
    msg5567_ReScanRequestSent = 5567
    msg5568_ChangeMayRescanWait = 5568
    msg5569_ReScanWillApplyToCurrentStep = 5569
    msg5570_CantStartRescan = 5570
    msg5571_RescanRequestSent = 5571
    msg5572_CantStartRescan = 5572
    msg6230_JobRunningWait = 6230
    msg6231_FailedConnect = 6231
    msg6232_ErrUnlocking = 6232
    msg6479_FileSkipped = 6479
    msg6480_NoDBLocations = 6480
    msg6481_CantGetJobLog = 6481
End Enum

Friend Module StartSwitches
    Friend Const SPIStartSwitch As String = "/"

    ''' <summary>The error the window attaches when it cannot create its registry key.</summary>
    Friend Const ERRUNABLETOWRITEREGISTRYBECAUSE As Integer = DorleTra.MELRADEXCommon.MELRADEXErrCodes.UnableToCreate
End Module
