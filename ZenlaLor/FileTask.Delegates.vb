' Declares four private delegate types inside FileTask, so only code within that class can
' reference them. Each signature fixes the argument list a target method must match, using the
' class's FileIOItem, ActionPath, FileBuffer and path types.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Security.Cryptography
Imports DorleTra.cMELRADEX
Imports MELRADEXFileIOShared
Imports MELRADEXFileIOShared.cFD
Imports MELRADEXFileIOShared.cFileIO
Imports MELRADEXFileIOShared.cFileIOService
Imports MELRADEXThrottleLib.cThrottleAccess
Imports System.Data.SqlTypes
Imports Rebex
Imports MELRADEXLicenseLib4.MELRADEXCrypto
Imports JaldaVia.AzureServices
Imports MELRADEXBrowseLib4.cBrowse
Imports JaldaVia.cGoogle.Services.Drive
Imports JaldaVia.cDropbox.Services
Imports DorleTra
Imports MELRADEXThrottleLib
Imports MELRADEXComServiceSetLib
Imports System.Data.SqlClient
Imports MELRADEXLicenseLib4
Imports FenraLia.cMELRADEXSqlClient
Imports RalveTec.ServiceBusManagement
Imports DorleTra.SPISQLDatabase
Imports Microsoft.WindowsAzure.Storage.Blob
Imports MELRADEXFileIOShared.cFileIOService.MELRADEXTransmissionDB
Imports MELRADEXComConfigLib
Imports PelneVex

Partial Friend Class FileTask
    Implements IDisposable

#Region "Delegates"

    ''' <summary>
    ''' The four ByRef parameters let a target return several flags and the copy statistics
    ''' alongside the Boolean result; if this delegate is invoked with BeginInvoke, those values
    ''' come back only through EndInvoke.
    ''' </summary>
    Private Delegate Function AsyncCloseFile(ByVal FileIO As FileIOItem, ByVal ActnPath As ActionPath,
                                             ByRef Delete As Boolean, ByRef DropFileIO As Boolean, ByRef CloseSuccess As Boolean,
                                             ByRef CopyStats As CopyStats) As Boolean
    ''' <summary>
    ''' The source handle travels as a plain IntPtr, so the signature does not tie the handle's
    ''' lifetime to the call.
    ''' </summary>
    Private Delegate Function AsyncOpenDestination(ByVal ActnPath As ActionPath, ByVal SourceHandle As System.IntPtr, ByVal OriginFileTaskId As Guid) As Boolean
    Private Delegate Function FolderExistsAsync(ByVal FolderPath As MELRADEXPathInfo, ByVal ActnPath As ActionPath) As Boolean
    ''' <summary>
    ''' Declared as a Sub, so any outcome must surface through the arguments' objects or exceptions.
    ''' </summary>
    Private Delegate Sub ProcessDeltaCopyAsync(ByVal SourceFileIO As FileIOItem, ByVal HeaderBuffer As FileBuffer, ByVal DestinationOnSource As Boolean)

#End Region


End Class
