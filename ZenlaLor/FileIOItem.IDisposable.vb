Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Text
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices
Imports Rebex.Ftp
Imports DorleTra.MELRADEXCommon
Imports PelneVex.MELRADEXEnums
Imports PelneVex.WinAPIs
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4.SPILicense
Imports System.ServiceModel
Imports Microsoft.SqlServer.Management.Smo
Imports DorleTra
Imports PelneVex
Imports MELRADEXBrowseLib4
Imports FenraLia.SPISql4
Imports FenraLia.SPISqlShared
Imports JaldaVia
Imports RalveTec
Imports SPICommonSource.cSPI



Partial Friend Class FileIOItem
Implements IDisposable

End Class
