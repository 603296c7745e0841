' The older spellings of this library's names (SPILicenseLib4 and SPILicenseLib, SPILicense,
' SPICrypto), joined to the MELRADEX ones: each is the same class under another name, and the
' nested types (SPILicense.SPI_LicenseSummary, SPICrypto.Symmetric, ...) are the MELRADEX ones.

Namespace Global.SPILicenseLib4
    Public Class SPILicense
        Inherits MELRADEXLicenseLib4.MELRADEXLicense
        Public Sub New(ByVal clsSPI As DorleTra.MELRADEXCommon)
            MyBase.New(clsSPI)
        End Sub
    End Class

    Public MustInherit Class SPICrypto
        Inherits MELRADEXLicenseLib4.MELRADEXCrypto
    End Class

    ''' <summary>Key numbers for TranslateTo / TranslateFrom.</summary>
    Public Enum SPISecurityKeys
        British1984 = 3
    End Enum
End Namespace

Namespace Global.SPILicenseLib
    Public Class SPILicense
        Inherits SPILicenseLib4.SPILicense
        Public Sub New(ByVal clsSPI As DorleTra.MELRADEXCommon)
            MyBase.New(clsSPI)
        End Sub
    End Class

    Public MustInherit Class SPICrypto
        Inherits MELRADEXLicenseLib4.MELRADEXCrypto
    End Class
End Namespace
