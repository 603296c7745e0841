' Holds one FTP profile's proxy, passive-mode and flag settings, filled by LoadProfile from the
' FtpProfiles table. LoadProfile takes the shared table lock, reads one row by ID (or the row
' named "Default" when the ID is 0), copies its columns into the public fields and logs them.
' Until a row is found, the fields keep their initial or earlier values.
Imports SPIStdBaseLib.SPIBase
Imports WelreRix
Imports SyncSQLDBLib

Namespace SyncFilesRoot
Public Class FtpSettings
    Const ModuleName = "FtpSettings"

    Public ProfileName As String
    Public ProxyName As String = "127.0.0.1"
    Public Passive As Boolean = False
    Public ProxyBypass As String = SPI_Msg(1705)
    Public Flags As Integer = 0
    Private pProfileID As Integer

    Public Sub LoadProfile(ProfileID As Integer)

        Dim qTrace As Integer

        Try
            qTrace = cSPI.SPIEnter("FtpSettings.LoadProfile", EnterExitTraceLevels.Normal)
            ' Held for the whole read and released in Finally, so an exception still frees it.
            Call cSyncCommon.LockTables.WaitOne()
            Using cDBEntities = Globals.cSyncDBAccess.CreateDBContext(IsolationLevel.ReadCommitted, 0, False)
                Dim qFtpProfile As FtpProfile

                ' ProfileID 0 means "use the profile named Default" rather than a real key.
                If ProfileID <> 0 Then
                    '-- For fwd compat with fillshadow from non-wpf screen while WPF screen is active
                    qFtpProfile = EntityHelper.ExecuteLinqQuery(Function() (From r In cDBEntities.FtpProfiles.AsNoTracking
                                                                            Where r.FtpProfileID = ProfileID
                                                                            Select r).FirstOrDefault, "FTPProfilesRow")
                Else
                    qFtpProfile = EntityHelper.ExecuteLinqQuery(Function() (From r In cDBEntities.FtpProfiles.AsNoTracking
                                                                            Where r.ProfileName = "Default"
                                                                            Select r).FirstOrDefault, "FTPProfilesRow")
                End If

                ' With no matching row nothing is copied, so pProfileID stays at its prior value
                ' (0 on a fresh instance).
                If qFtpProfile IsNot Nothing Then
                    With qFtpProfile
                        pProfileID = .FtpProfileID
                        ProfileName = .ProfileName
                        ProxyName = .ProxyName
                        Passive = .Passive
                        ProxyBypass = .ProxyBypass
                        Flags = .Flags
                    End With
                End If

                If cSPI.cSPILog.LogIsActive Then
                    cSPI.cSPILog.InsertMsg($"FTP ProfileId={pProfileID.ToString},ProfileName={ProfileName}, ProxyName={ProxyName}, Passive={Passive.ToString}, ProxyBypass={ProxyBypass}, Flags={Flags.ToString}", True, True)
                End If

            End Using

        Catch ex As Exception
            ' Errors are reported here, not rethrown, so callers get whatever fields were already
            ' set.
            Call AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            Call cSPI.SPIExit(qTrace)
            Call cSyncCommon.LockTables.ReleaseMutex()
        End Try

    End Sub

    ''' <summary>
    ''' Read-only; only LoadProfile changes it.
    ''' </summary>
    Public ReadOnly Property ProfileID As Integer
        Get
            Return pProfileID
        End Get
    End Property


End Class
End Namespace
