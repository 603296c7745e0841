' Loads the FTP connection settings for the sync process from the FtpProfiles database table into
' public fields. Settings can be loaded by profile ID, or from the row named 'Default' when the ID
' is 0. If no row is chosen, the field defaults set at construction stay in place.
Option Explicit On

Imports SPICommonLib
Imports SyncDBLib

Namespace SyncFilesRoot

Public Class SPIFtpSettings

    Private Const ModuleName As String = "SPIFtpSettings"
    Public ProfileName As String
    ''' <summary>
    ''' Defaults to the loopback address until a profile row overwrites it.
    ''' </summary>
    Public ProxyName As String = "127.0.0.1"
    Public Passive As Boolean = False
    Public ProxyBypass As String
    Public Flags As Integer = 0

    ''' <summary>
    ''' Stays 0 unless a row is found, so ProfileID reads 0 after a fallback to the defaults.
    ''' </summary>
    Private pProfileID As Integer
    Public Sub LoadProfile(ByVal ProfileID As Integer)

        Dim RoutineLevel As Integer
        Const rn As String = ModuleName & ".LoadProfile"
        ' The outer Finally pops the routine level on every path, including the early Exit Sub
        ' returns.
        Try
            Dim dr As DBTables.FtpProfilesRow
            Dim dra() As DBTables.FtpProfilesRow
            Try
                RoutineLevel = cSPI.SPI_RoutinePush(rn)

                ' Get FTP profile
                MSPIFileSync.cSyncDBAccess.DataAdapterInit(MSPIFileSync.cSyncDBAccess.Tables.FtpProfiles)
                ' The whole table is refilled on every call before either lookup.
                MSPIFileSync.cSyncDBAccess.DataAdapterFill(MSPIFileSync.cSyncDBAccess.Tables.FtpProfiles)

                If ProfileID <> 0 Then

                    ' Find it by ID
                    dr = MSPIFileSync.cSyncDBAccess.Tables.FtpProfiles.FindByFtpProfileID(ProfileID)
                    ' A missing ID throws here, but the inner Catch only reports it and does not
                    ' rethrow, so the fields keep their earlier values.
                    If dr Is Nothing Then Throw New Exception(SPI_Msg(3464))

                Else
                    ' If we have no FTP profiles, perhaps this client can't use FTP
                    If MSPIFileSync.cSyncDBAccess.Tables.FtpProfiles.Rows.Count = 0 Then
                        cSPI.cSPILog.InsertMsg("Default FTP Profile not found. Using default. ", True)
                        Exit Sub
                    End If

                    ' Find default profile
                    dra = CType(MSPIFileSync.cSyncDBAccess.Tables.FtpProfiles.Select("ProfileName='Default'"), DBTables.FtpProfilesRow())
                    If dra.Length = 0 Then
                        cSPI.cSPILog.InsertMsg("Default FTP Profile not found. Using default. ", True)
                        Exit Sub
                    End If
                    ' Only the first matching row is used if several rows have the exact
                    ' ProfileName 'Default'.
                    dr = dra(0)

                End If
                If Not dr Is Nothing Then
                    With dr
                        ' Asign values
                        Me.pProfileID = .FtpProfileID
                        Me.ProfileName = .ProfileName
                        Me.ProxyName = .ProxyName
                        Me.Passive = .Passive
                        Me.ProxyBypass = .ProxyBypass
                        Me.Flags = .Flags

                    End With
                End If
                ' The final settings, whether loaded or default, are written to the log only when
                ' logging is active.
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("FTP ProfileId={0},ProfileName={1}, ProxyName={2}, Passive={3}, ProxyBypass={4}, Flags={5}", Me.pProfileID.ToString, Me.ProfileName, Me.ProxyName, Me.Passive.ToString, Me.ProxyBypass, Me.Flags.ToString), True)

            Catch Myexception As Exception
                MSPIFileSync.AssertDebugNotify(Myexception)
            End Try
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    Public ReadOnly Property ProfileID() As Integer
        Get
            ProfileID = Me.pProfileID
        End Get
    End Property


    Public Sub New()
        ' ProxyBypass starts from message 1705 rather than staying Nothing.
        Me.ProxyBypass = SPI_Msg(1705)

    End Sub

End Class

End Namespace
