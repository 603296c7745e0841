''' <summary>
''' Names of the activation dialog's messages (SPI_Msg numbers). The message texts are not in the repo
''' (SPI_Msg gives "Undefined Msg: N" for each); the numbers follow the highest the code names.
''' </summary>
Public Enum SPI_Msg_IDs
    ksCheckLicensesAfterPower = 7101
    ksMsgLicensesPendingApproval = 7102
    ksTRMsgActivatingWait = 7103
    ksTRMsgActivationFailed = 7104
    ksTRMsgActivationSuccessful = 7105
    ksTRMsgAlreadyExpired = 7106
    ksTRMsgBytesExceeded = 7107
    ksTRMsgCannotActivateLicense = 7108
    ksTRMsgCannotUseOpLicense = 7109
    ksTRMsgDaysExpired = 7110
    ksTRMsgDaysUntilExpiration = 7111
    ksTRMsgImportSLRReportToExcel = 7112
    ksTRMsgLicenseActive = 7113
    ksTRMsgLicensingReportSavedSuccessfully = 7114
    ksTRMsgNotActivatedTempMigratePro = 7115
    ksTRMsgOneLicenseAlreadyActivated = 7116
    ksTRMsgPendingDeactivation = 7117
    ksTRMsgPendingPrimaryDeactivation = 7118
    ksTRMsgPrepareOfflineLicenseActivation = 7119
    ksTRMsgTotalLicensedServersCanRun = 7120
    ksTRMsgTotalUnlicensedServersRemaining = 7121
    ksTRMsgUnlicensedPrimary = 7122
    ksWhoseLicenses = 7123
    ks_PrimaryLicense = 7124
End Enum
