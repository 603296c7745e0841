' The shorter forms in which the worker (009) calls SyncLicense. The licences
' are read through SyncCommon's database connection; the database and register arguments, which
' GetLicenses passes on without reading, are left empty.
Partial Public Class SyncLicense
    ''' <summary>The worker's form (009): the Windows helper object it passes is not used here.</summary>
    Public Sub New(ByVal clsSPI As DorleTra.MELRADEXCommon, ByVal clsSPIW As Object, ByVal clsSyncCommon As SyncCommonLib.SyncCommon, ByVal clsServiceSet As SPIComServiceSetLib.ComServiceSet, ByVal clsServerSet As QuaroTo.MELRADEXServerSet, ByVal ThemesClass As GalbeTec.WPFTheme)
        Me.New(clsSPI, clsSyncCommon, clsServiceSet, clsServerSet, ThemesClass)
    End Sub

    Public Sub LoadLicenses()
        LoadLicenses("", "", "", "", "", "")
    End Sub

    Public Function VerifyLicense(ByVal ForceScan As Boolean, Optional ByVal UpdateServers As Boolean = False) As Boolean
        Return VerifyLicense(ForceScan, "", "", "", "", "", "", UpdateServers)
    End Function
End Class
