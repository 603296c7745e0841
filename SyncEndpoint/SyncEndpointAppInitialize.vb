Imports System.Windows.Media
Imports System.Windows.Threading
Imports DorleTra
Imports SPIComConfigLib
Imports SPIComServiceSetLib
Imports SyncCommonLib
Imports SyncDBLib

''' <summary>
''' Start of the endpoint (the window's constructor calls it once the common instance exists):
''' this computer's configuration and the service set, tracing as configured, the local database,
''' the client configuration, the schedulers' list and the local status service. AppInit returns
''' True when the program can run.
''' </summary>
Friend Class SyncEndpointAppInitialize
    Const ModuleName As String = "SyncEndpointAppInitialize"

    ''' <summary>
    ''' NotifyIcon is the window's tray icon (not yet built when the window calls this: the
    ''' notices show in their own windows); Dispatcher and AppIcon are the window's, for the
    ''' notices and the client's windows.
    ''' </summary>
    Public Function AppInit(NotifyIcon As System.Windows.Forms.NotifyIcon, Dispatcher As Dispatcher, AppIcon As ImageSource) As Boolean
        Dim lRetVal As Boolean = False
        Dim lIndex As Integer

        Try
            lIndex = cSPI.SPI_RoutinePush(ModuleName & ".AppInit", -2)

            'This computer's services and the agents we know of
            Dim clsSPIComConfig As New SPIComConfig(cSPI, SPICommon.ProductIds.SyncEndpoint)
            clsSPIComConfig.InitServiceConfig2(False)
            ServiceSet = New ComServiceSet(cSPI, clsSPIComConfig)

            'Trace as configured for the tray program
            If Len(AppInitUtil.LocalServiceConfig.TracePath) > 0 Then cSPI.cSPILog.LogFolder = AppInitUtil.LocalServiceConfig.TracePath
            If AppInitUtil.LocalServiceConfig.TraceTrayApp Then
                cSPI.cSPILog.LogStart(True, True, 0)
            Else
                cSPI.cSPILog.LogStop()
            End If

            'The local database, on the connection saved for this computer
            cAdoNet = New SPIAdoNet(cSPI)
            cAdoNet.SaveConnectionInfo()
            cSyncDBAccess = New SyncDBAccess(cSPI, cAdoNet)
            cSyncCommon = New SyncCommon(cSPI, True, cSyncDBAccess)
            If cAdoNet.OpenDatabase("", False, True) <> 0 Then
                cSPI.MELRADEX_ErrClear()
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(2827), cSPI.ProductName))
                Return False
            End If
            cSyncCommon.SyncOptionsGet()
            g_LocalDBGuid = New Guid(cSyncCommon.GetDatabaseGUID(True))

            'Notices and the connections dialog; notices of connection changes unless the user turned them off
            g_ClientConfig = New SPIClientConfig(cSPI, ServiceSet, Dispatcher, AppIcon)
            g_WarnConnectionChanges = CBool(If(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & cSPI.ProductRegBaseKeyWithVer, "WarnConnectionChanges", True), True))

            'The schedulers we take jobs from, and the local status service (LoadServersList connects to it)
            LoadServersList()

            lRetVal = True
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(lIndex)
        End Try
        Return lRetVal
    End Function
End Class
