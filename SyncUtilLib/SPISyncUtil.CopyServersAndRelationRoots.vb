Imports SPIFileIOShared.FileConstants
Imports Telerik.Windows.Controls.Charting
Imports DorleTra
Imports SyviRel
Imports SyviRel.SPIDBDateConstants
Imports SPILicenseLib4
Imports GalbeTec
Imports SPIFileIOShared
Imports SyncDBLib
Imports SyncCommonLib
Imports PelneVex
Imports SPIComConfigLib
Imports QuaroTo
Imports SyncSQLDBLib
Imports SyncObjSecurityLib
Imports System.Data.OleDb
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Menu
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Windows.Controls.Primitives


Partial Public Class MELRADEXSyncUtil
  Implements IDisposable

#Region "Copy tables"

  ''' <summary>
  ''' Copies every row of the old Servers table into cSyncDBAccess.Tables.Servers. UpgradeFrom
  ''' decides which columns are read and which get defaults, and a value of 32 marks the layout with
  ''' no ServerId column, for which new ids are allocated. A row whose normalised name repeats an
  ''' earlier one is not added; its id is mapped to the kept row's id in m_ServerIdsToReplace. On
  ''' any exception, pending in-memory changes to Servers are rejected and the exception is
  ''' rethrown.
  ''' </summary>
  Private Sub CopyServersTable(Optional ByVal UpgradeFrom As Integer = m_CurrentDBVersion)

    Dim Routine As Integer
    Dim NewServer As SyncDBLib.DBTables.ServersRow
    Dim i As Integer
    Dim AgentName As String = ""
    Dim PortNumber As Integer = 0
    Dim LocalNames As Dictionary(Of String, Integer)
    Dim LocalDomainName As String
    Dim OldReader As System.Data.Common.DbDataReader = Nothing
    Dim OldDB_ServersCmd As System.Data.Common.DbCommand
    Dim SelectStr As String

    ' Ordinals are resolved once before the read loop. An ordinal stays 0 when its column is not
    ' resolved for the given version, so it may only be read under the same version condition that
    ' assigned it.
    Dim ServersOrd_ServerName As Integer
    Dim ServersOrd_Flags As Integer
    Dim ServersOrd_TimeoutSeconds As Integer
    Dim ServersOrd_ServerId As Integer
    Dim ServersOrd_Provider As Integer
    Dim ServersOrd_AgentAccessName As Integer
    Dim ServersOrd_NetType As Integer
    Dim ServersOrd_NetSubType As Integer
    Dim ServersOrd_SV_Type As Integer
    Dim ServersOrd_VersionMajor As Integer
    Dim ServersOrd_VersionMinor As Integer
    Dim ServersOrd_Security2 As Integer
    Dim ServersOrd_DateChecked As Integer
    Dim ServersOrd_AgentReg1 As Integer
    Dim ServersOrd_AgentReg2 As Integer
    Dim ServersOrd_SID As Integer
    Dim ServersOrd_DomainName As Integer
    Dim ServersOrd_SV_Flags As Integer
    Dim ServersOrd_Usage As Integer
    Dim ServersOrd_NAUsage As Integer
    Dim ServersOrd_PortNumber As Integer
    Dim ServersOrd_StorageType As Integer
    Dim ServersOrd_StorageAccessName As Integer
    Dim ServersOrd_SendIPAddress As Integer
    Dim ServersOrd_AgentOptions As Integer
    Dim ServersOrd_AlterDate As Integer
    Dim ServersOrd_AlterUser As Integer
    Dim ServersOrd_IsEnabled As Integer
    Dim ServersOrd_PriorityAdjust As Integer
    Dim ServersOrd_SystemLimitBytesPerMS As Integer
    Dim ServersOrd_SystemLimitPercentOfNet As Integer
    Dim ServersOrd_DBReg1 As Integer
    Dim ServersOrd_DBReg2 As Integer
    Dim ServersOrd_CertFindType As Integer
    Dim ServersOrd_CertMatchValue As Integer
    Dim ServersOrd_MaxFileCopies As Integer
    Dim ServersOrd_MaxDiskBusy As Integer
    Dim ServersOrd_HasScheduler As Integer
    Dim ServersOrd_SchedBusyProcessId As Integer
    Dim ServersOrd_ServiceConfigFlags As Integer
    Dim ServersOrd_ServiceVersion As Integer
    Dim ServersOrd_AgentTracePath As Integer
    Dim ServersOrd_MonitorId As Integer
    Dim ServersOrd_ClientId As Integer
    Dim ServersOrd_LicensedUse As Integer
    Dim ServersOrd_ProductUse As Integer

    Dim CloneServername As String
    ' Maps an upper-cased, domain-stripped server name to the ServerId kept for it, so duplicates
    ' can be detected within this copy.
    Dim ServerNames As New Dictionary(Of String, Integer)

    Try
      Routine = cSPI.SPI_RoutinePush("SPISyncUtil.CopyServersTable")
      m_WelcomeForm.WelcomeMessage = SPI_Msg(st_UpgradeMsg.Trans_Servers)

      Copy_ResetCounter()

      ' The scheduler id list is rebuilt from scratch; each kept server with HasScheduler set adds
      ' its id once.
      m_SchedulerServerIds.Clear()

      cSyncDBAccess.Tables.Servers.Clear()
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Servers, True)
      ' Agent configurations are only generated for sources older than 70, so only then is
      ' AgentConfigs cleared and given an adapter.
      If UpgradeFrom < 70 Then
        cSyncDBAccess.Tables.AgentConfigs.Clear()
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AgentConfigs, True)
      End If

      Copy_ResetCounter()

      SelectStr = "SELECT * from Servers"
      If cOldAdoNet.IsSqlServer Then
        OldDB_ServersCmd = New SqlClient.SqlCommand(SelectStr, OldDB_SQLConnection)
      Else
        OldDB_ServersCmd = New OleDbCommand(SelectStr, OldDB_OleConnection)
      End If
      ' Allows 300 seconds for the SELECT * over the whole old table.
      OldDB_ServersCmd.CommandTimeout = 300
      OldReader = OldDB_ServersCmd.ExecuteReader

      With OldReader
        ServersOrd_ServerName = .GetOrdinal("ServerName")
        ServersOrd_Flags = .GetOrdinal("Flags")
        ' TimeoutSeconds is only resolved when the source is already at the current version, which
        ' is the default argument; every older source leaves that field at its row default.
        If UpgradeFrom >= m_CurrentDBVersion Then
          ServersOrd_TimeoutSeconds = .GetOrdinal("TimeoutSeconds")
        End If
        If UpgradeFrom >= 80 Then
          ServersOrd_StorageType = .GetOrdinal("StorageType")
          ServersOrd_StorageAccessName = .GetOrdinal("StorageAccessName")
          ServersOrd_SendIPAddress = .GetOrdinal("SendIPAddress")
          ServersOrd_AgentOptions = .GetOrdinal("AgentOptions")
          ServersOrd_AlterDate = .GetOrdinal("AlterDate")
          ServersOrd_AlterUser = .GetOrdinal("AlterUser")
          ServersOrd_IsEnabled = .GetOrdinal("IsEnabled")
          ServersOrd_PriorityAdjust = .GetOrdinal("PriorityAdjust")
          ServersOrd_DBReg1 = .GetOrdinal("DBReg1")
          ServersOrd_DBReg2 = .GetOrdinal("DBReg2")
          ServersOrd_CertFindType = .GetOrdinal("CertFindType")
          ServersOrd_CertMatchValue = .GetOrdinal("CertMatchValue")
          ServersOrd_MaxFileCopies = .GetOrdinal("MaxFileCopies")
          ServersOrd_MaxDiskBusy = .GetOrdinal("MaxDiskBusy")
        End If
        If UpgradeFrom >= 73 Then
          ServersOrd_SystemLimitBytesPerMS = .GetOrdinal("SystemLimitBytesPerMS")
          ServersOrd_SystemLimitPercentOfNet = .GetOrdinal("SystemLimitPercentOfNet")
        End If
        ' None of these columns exist in the version 32 layout, and the read loop uses UpgradeFrom
        ' = 32 to supply defaults for them instead.
        If UpgradeFrom > 32 Then
          ServersOrd_ServerId = .GetOrdinal("ServerId")

          ServersOrd_Provider = .GetOrdinal("Provider")
          ServersOrd_NetType = .GetOrdinal("NetType")
          ServersOrd_NetSubType = .GetOrdinal("NetSubType")
          ServersOrd_SV_Type = .GetOrdinal("SV_Type")
          ServersOrd_VersionMajor = .GetOrdinal("VersionMajor")
          ServersOrd_VersionMinor = .GetOrdinal("VersionMinor")
          ServersOrd_Security2 = .GetOrdinal("Security2")
          ServersOrd_DateChecked = .GetOrdinal("DateChecked")
          ServersOrd_AgentReg1 = .GetOrdinal("AgentReg1")
          ServersOrd_AgentReg2 = .GetOrdinal("AgentReg2")
          ServersOrd_SID = .GetOrdinal("SID")
          ServersOrd_DomainName = .GetOrdinal("DomainName")
          ServersOrd_SV_Flags = .GetOrdinal("SV_Flags")
          ' From 50 to 69 the port lives on the server row and is later copied into the agent
          ' configs. From 70 on no port is read here, and below 50 Usage and NAUsage are resolved
          ' instead.
          If UpgradeFrom >= 50 Then
            If UpgradeFrom < 70 Then
              ServersOrd_PortNumber = .GetOrdinal("PortNumber")
            End If
          Else
            ServersOrd_Usage = .GetOrdinal("Usage")
            ServersOrd_NAUsage = .GetOrdinal("NAUsage")
          End If
          If UpgradeFrom >= 70 Then
            ServersOrd_HasScheduler = .GetOrdinal("HasScheduler")
            ServersOrd_SchedBusyProcessId = .GetOrdinal("SchedBusyProcessId")
            ServersOrd_ServiceConfigFlags = .GetOrdinal("ServiceConfigFlags")
            ServersOrd_ServiceVersion = .GetOrdinal("ServiceVersion")
            ' From 70 to 79 the trace path column is named TracePath, and from 80 it is
            ' AgentTracePath; both feed the same AgentTracePath field.
            If UpgradeFrom >= 80 Then
              ServersOrd_AgentTracePath = .GetOrdinal("AgentTracePath")
            Else
              ServersOrd_AgentTracePath = .GetOrdinal("TracePath")
            End If
          ElseIf UpgradeFrom < 70 Then
            ' AgentAccessName only exists before 70 and supplies the listen name for the agent
            ' configs created below.
            ServersOrd_AgentAccessName = .GetOrdinal("AgentAccessName")
          End If
          If UpgradeFrom >= 71 Then
            ServersOrd_MonitorId = .GetOrdinal("MonitorId")
            ServersOrd_ClientId = .GetOrdinal("ClientId")
            ServersOrd_LicensedUse = .GetOrdinal("LicensedUse")
            ServersOrd_ProductUse = .GetOrdinal("ProductUse")
          End If
        End If

        While .Read

          Copy_TestCancel(100)
          NewServer = cSyncDBAccess.Tables.Servers.NewServersRow

          NewServer.ServerName = .GetString(ServersOrd_ServerName)
          NewServer.Flags = .GetInt32(ServersOrd_Flags)
          If UpgradeFrom < 70 Then
            NewServer.Flags = NewServer.Flags And &HF84DFF
          End If
          ' These are per-row values, reset so that a previous row's agent name or port never
          ' leaks into this row's agent configs.
          AgentName = ""
          PortNumber = 0

          ' A version 32 row has no ServerId, so a fresh id is taken from the "ServerId" control
          ' counter and every newer column gets a neutral default.
          If UpgradeFrom = 32 Then
            NewServer.ServerId = cSyncDBAccess.ControlNumIncrement("ServerId")

            NewServer.Provider = ""
            NewServer.NetType = 0
            NewServer.NetSubType = 0
            NewServer.SV_Type = 0
            NewServer.VersionMajor = 0
            NewServer.VersionMinor = 0
            NewServer.DomainName = ""
            NewServer.SV_Flags = 0
            NewServer.DateChecked = #1/1/1900#
            NewServer.AgentReg1 = ""
            NewServer.AgentReg2 = ""
            NewServer.SID = ""
          Else
            NewServer.ServerId = .GetInt32(ServersOrd_ServerId)

            If UpgradeFrom < 70 Then
              AgentName = .GetString(ServersOrd_AgentAccessName)
            End If

            NewServer.Provider = .GetString(ServersOrd_Provider)
            NewServer.NetType = .GetInt16(ServersOrd_NetType)
            NewServer.NetSubType = .GetInt32(ServersOrd_NetSubType)
            NewServer.SV_Type = .GetInt32(ServersOrd_SV_Type)
            NewServer.VersionMajor = .GetInt32(ServersOrd_VersionMajor)
            NewServer.VersionMinor = .GetInt32(ServersOrd_VersionMinor)
            NewServer.Security2 = .GetInt32(ServersOrd_Security2)
            ' GetValue is used here rather than GetDateTime, because GetDateTime throws on a null
            ' column; the helper receives the raw object.
            NewServer.DateChecked = MELRADEX_UseDBDateZero(.GetValue(ServersOrd_DateChecked))
            ' OrElse short-circuits, so GetString is never called on a null column. Only non-empty
            ' values go through UpgradeTranslations, with 1 for AgentReg1 and 2 for AgentReg2.
            If .IsDBNull(ServersOrd_AgentReg1) OrElse Len(.GetString(ServersOrd_AgentReg1)) = 0 Then
              NewServer.AgentReg1 = ""
            Else
              NewServer.AgentReg1 = UpgradeTranslations(.GetString(ServersOrd_AgentReg1), 1)
            End If
            If .IsDBNull(ServersOrd_AgentReg2) OrElse Len(.GetString(ServersOrd_AgentReg2)) = 0 Then
              NewServer.AgentReg2 = ""
            Else
              NewServer.AgentReg2 = UpgradeTranslations(.GetString(ServersOrd_AgentReg2), 2)
            End If
            NewServer.SID = .GetString(ServersOrd_SID)
            NewServer.DomainName = .GetString(ServersOrd_DomainName)
            NewServer.SV_Flags = .GetInt32(ServersOrd_SV_Flags)
            ' PortNumber is only taken from the row for sources 50 to 69; in every other case it
            ' stays 0, and that 0 is what the agent configs receive.
            If UpgradeFrom >= 50 Then
              If UpgradeFrom < 70 Then
                PortNumber = .GetInt32(ServersOrd_PortNumber)
              End If
            Else
              PortNumber = 0
            End If

          End If

          ' For sources before 60, SV_Type is kept only when Flags bit 2 survived the earlier
          ' mask, and SID is always emptied.
          If UpgradeFrom < 60 Then
            If (NewServer.Flags And 2) = 0 Then
              NewServer.SV_Type = 0
            End If
            NewServer.SID = ""
          End If
          ' The scheduler and service columns exist from 70. Below that, HasScheduler is False, so
          ' no old server is added to m_SchedulerServerIds.
          If UpgradeFrom >= 70 Then
            NewServer.HasScheduler = .GetBoolean(ServersOrd_HasScheduler)
            NewServer.SchedBusyProcessId = .GetInt32(ServersOrd_SchedBusyProcessId)
            NewServer.AgentTracePath = .GetString(ServersOrd_AgentTracePath)
            NewServer.ServiceConfigFlags = .GetInt32(ServersOrd_ServiceConfigFlags)
            NewServer.ServiceVersion = .GetString(ServersOrd_ServiceVersion)
          Else
            NewServer.HasScheduler = False
            NewServer.SchedBusyProcessId = 0
            NewServer.AgentTracePath = ""
            NewServer.ServiceConfigFlags = 0
            NewServer.ServiceVersion = ""

          End If
          ' Sources older than 71 have no LicensedUse or ProductUse columns, so both are derived
          ' from single Flags bits, and Flags is then reduced to &H800262. For example, Flags &H81
          ' gives LicensedUse 4 and ProductUse 4 from bit 128; bit 1 then adds 1 to each, so both
          ' end at 5, and the mask leaves Flags at 0.
          If UpgradeFrom >= 71 Then
            NewServer.MonitorId = .GetInt32(ServersOrd_MonitorId)
            NewServer.ClientId = .GetString(ServersOrd_ClientId)
            NewServer.LicensedUse = .GetInt32(ServersOrd_LicensedUse)
            NewServer.ProductUse = .GetInt32(ServersOrd_ProductUse)
          Else
            NewServer.MonitorId = 0
            NewServer.ClientId = ""
            NewServer.LicensedUse = 0
            NewServer.ProductUse = 0

            ' The flags are copied before the final mask, so every legacy bit can still be tested.
            Dim Flags As Integer = NewServer.Flags
            If (Flags And 8) <> 0 Then NewServer.ProductUse = NewServer.ProductUse Or 4
            If (Flags And &H400000) <> 0 Then NewServer.ProductUse = NewServer.ProductUse Or 4
            If (Flags And &H4000) <> 0 Then NewServer.ProductUse = NewServer.ProductUse Or 8
            If (Flags And &H200000) <> 0 Then NewServer.ProductUse = NewServer.ProductUse Or 16
            If (Flags And &H1000000) <> 0 Then NewServer.ProductUse = NewServer.ProductUse Or 32
            If (Flags And 128) <> 0 Then
              NewServer.LicensedUse = NewServer.LicensedUse Or 4
              NewServer.ProductUse = NewServer.ProductUse Or 4
            End If
            If (Flags And 256) <> 0 Then NewServer.LicensedUse = NewServer.LicensedUse Or 8
            If (Flags And &H80000) <> 0 Then NewServer.LicensedUse = NewServer.LicensedUse Or 16
            If (Flags And 16) <> 0 Then NewServer.LicensedUse = NewServer.LicensedUse Or 2
            If (Flags And 1024) <> 0 Then NewServer.LicensedUse = NewServer.LicensedUse Or 32
            If (Flags And 1) <> 0 Then
              NewServer.LicensedUse = NewServer.LicensedUse Or 1
              NewServer.ProductUse = NewServer.ProductUse Or 1
            End If
            ' Only bits &H2, &H20, &H40, &H200 and &H800000 remain. Bit &H40 is still needed below
            ' to decide whether the domain suffix is stripped from the name.
            NewServer.Flags = NewServer.Flags And &H800262
          End If

          ' From 80 the limits are stored as single precision. From 73 to 79 they are doubles
          ' narrowed to Single. Below 73 they default to 0 and 1.
          If UpgradeFrom >= 73 Then
            If UpgradeFrom >= 80 Then
              NewServer.SystemLimitBytesPerMS = .GetFloat(ServersOrd_SystemLimitBytesPerMS)
              NewServer.SystemLimitPercentOfNet = .GetFloat(ServersOrd_SystemLimitPercentOfNet)
            Else
              NewServer.SystemLimitBytesPerMS = CType(.GetDouble(ServersOrd_SystemLimitBytesPerMS), Single)
              NewServer.SystemLimitPercentOfNet = CType(.GetDouble(ServersOrd_SystemLimitPercentOfNet), Single)
            End If
          Else
            NewServer.SystemLimitBytesPerMS = 0.0F
            NewServer.SystemLimitPercentOfNet = 1.0F
          End If

          ' The host entry for "localhost" is resolved and the computer name's length is cut off
          ' its start, leaving the domain suffix with its leading dot. For example, host name
          ' "PC1.corp.local" with a three-character computer name gives ".CORP.LOCAL". When the
          ' host name has no domain part, the suffix is empty; EndsWith then holds and the name is
          ' cut by zero characters, so it is unchanged.
          Dim LocalDomain = Dns.GetHostEntry("localhost").HostName.Substring(MachineName.LocalMachine.ComputerName.Length).ToUpperInvariant()
          ' Servers with Flags bit 64 keep their full name. Otherwise, for example,
          ' "srv1.corp.local" becomes "srv1".
          If NewServer.ServerName.ToUpperInvariant.EndsWith(LocalDomain) AndAlso (NewServer.Flags And 64) = 0 Then
            NewServer.ServerName = NewServer.ServerName.Substring(0, NewServer.ServerName.Length - LocalDomain.Length)
          End If
          ' Duplicates are matched case-insensitively on the stripped name. For example, "srv1"
          ' followed by "SRV1.corp.local" maps the second row's ServerId to the first one's. The
          ' second row is never added, so it gets no scheduler entry, agent config, or flush.
          If ServerNames.ContainsKey(NewServer.ServerName.ToUpperInvariant) Then
            m_ServerIdsToReplace.Add(NewServer.ServerId, ServerNames(NewServer.ServerName.ToUpperInvariant))
          Else

            ' The remaining columns are read only for rows that are kept, because a duplicate row
            ' is discarded before this point.
            If UpgradeFrom >= m_CurrentDBVersion Then
              NewServer.TimeoutSeconds = .GetInt16(ServersOrd_TimeoutSeconds)
            End If
            If UpgradeFrom >= 80 Then
              NewServer.StorageType = .GetInt16(ServersOrd_StorageType)
              NewServer.StorageAccessName = .GetString(ServersOrd_StorageAccessName)
              NewServer.SendIPAddress = .GetString(ServersOrd_SendIPAddress)
              NewServer.AgentOptions = .GetInt32(ServersOrd_AgentOptions)
              NewServer.AlterDate = .GetDateTime(ServersOrd_AlterDate)
              NewServer.AlterUser = .GetString(ServersOrd_AlterUser)
              NewServer.IsEnabled = .GetBoolean(ServersOrd_IsEnabled)
              NewServer.PriorityAdjust = .GetInt16(ServersOrd_PriorityAdjust)
              NewServer.DBReg1 = .GetString(ServersOrd_DBReg1)
              NewServer.DBReg2 = .GetString(ServersOrd_DBReg2)
              NewServer.CertFindType = .GetInt32(ServersOrd_CertFindType)
              NewServer.CertMatchValue = .GetString(ServersOrd_CertMatchValue)
              NewServer.MaxFileCopies = .GetInt16(ServersOrd_MaxFileCopies)
              NewServer.MaxDiskBusy = .GetFloat(ServersOrd_MaxDiskBusy)
            Else
              ' Defaults for sources below 80. The alter stamp is the current UTC time with user
              ' "Upgrade", and CertFindType is 7.
              NewServer.StorageType = 0
              NewServer.StorageAccessName = ""
              NewServer.SendIPAddress = ""
              NewServer.AgentOptions = 0
              NewServer.AlterDate = Date.UtcNow()
              NewServer.AlterUser = "Upgrade"
              NewServer.IsEnabled = True
              NewServer.PriorityAdjust = 0
              NewServer.DBReg1 = ""
              NewServer.DBReg2 = ""
              NewServer.CertFindType = 7
              NewServer.CertMatchValue = ""
              NewServer.MaxFileCopies = 0
              NewServer.MaxDiskBusy = 1.0F
            End If
            Using cLic As New SPILicense(cSPI)
              ' Security is recomputed from the final server name, so this step must follow the
              ' domain stripping above.
              NewServer.Security = SPICrypto.Symmetric.TranslateTo(NewServer.ServerName, 3)
            End Using
            ' Security2 is recomputed from the finished field values, replacing the value read
            ' from the old row. It must therefore stay after every assignment it depends on: the
            ' masked Flags, LicensedUse, ProductUse and the version fields.
            NewServer.Security2 = SPIServerSet.Servers_Security2_Calc(NewServer.ServerId, NewServer.NetType, NewServer.NetSubType, NewServer.DateChecked, NewServer.Flags,
                                                              NewServer.VersionMajor, NewServer.VersionMinor, NewServer.SV_Type, NewServer.SV_Flags, NewServer.LicensedUse, NewServer.ProductUse)
            ' The name is registered upper-cased, so later rows with the same name, in any case,
            ' are treated as duplicates of this server.
            ServerNames.Add(NewServer.ServerName.ToUpperInvariant, NewServer.ServerId)
            If NewServer.HasScheduler Then m_SchedulerServerIds.Add(NewServer.ServerId)
            cSyncDBAccess.Tables.Servers.AddServersRow(NewServer)

            ' For pre-70 sources, a server whose ProductUse has bit 4 gets agent configs. If it
            ' had no AgentAccessName, its server name becomes the listen name.
            If (NewServer.ProductUse And 4) <> 0 AndAlso UpgradeFrom < 70 Then
              If Len(AgentName) = 0 Then
                AgentName = NewServer.ServerName
              End If
              Dim NewAgent As SyncDBLib.DBTables.AgentConfigsRow
              Dim NewDigit As Integer = 0
              Dim OrigAgent As String = AgentName

              ' Searches for an unused ListenAccessName among the rows already added in this run,
              ' doubling single quotes so the name is a valid Select filter literal. If "SRV1" is
              ' taken, it tries "1.SRV1", then "2.SRV1", and so on.
              Do
                If cSyncDBAccess.Tables.AgentConfigs.Select("ListenAccessName='" & Replace(AgentName, "'", "''") & "'").Length = 0 Then
                  Exit Do
                End If
                NewDigit += 1
                AgentName = NewDigit.ToString & "." & OrigAgent
              Loop
              ' A non-zero NewDigit means the name had to change, so the alert shows the server
              ' name, the original name and the new one.
              If NewDigit Then
                g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(st_UpgradeMsg.Alert_AgentRenamed) + SPI_Msg(st_UpgradeMsg.Alert_NewAgentName),
                                                    NewServer.ServerName, OrigAgent, AgentName), Nothing, Nothing, Windows.WindowStartupLocation.CenterOwner)
              End If
              NewAgent = Nothing
              ' Each agent gets two config rows with the same listen name, port and AgentId, each
              ' with a new GUID. They differ only in EncryptionType: 0 for this row and
              ' ConnectionConfig.DefaultConfigEncryptionType for the next.
              NewAgent = cSyncDBAccess.Tables.AgentConfigs.NewAgentConfigsRow
              With NewAgent
                .AgentConfigId = System.Guid.NewGuid.ToString
                .AgentId = NewServer.ServerId
                .AlterDate = Date.UtcNow
                .AlterUser = UserAndMachineNames
                .BindingType = 2
                .EncryptionType = 0
                .Flags = 0
                .ListenAccessName = AgentName
                .PortNumber = PortNumber
              End With
              cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(NewAgent)

              NewAgent = cSyncDBAccess.Tables.AgentConfigs.NewAgentConfigsRow
              With NewAgent
                .AgentConfigId = System.Guid.NewGuid.ToString
                .AgentId = NewServer.ServerId
                .AlterDate = Date.UtcNow
                .AlterUser = UserAndMachineNames
                .BindingType = 2
                .EncryptionType = ConnectionConfig.DefaultConfigEncryptionType
                .Flags = 0
                .ListenAccessName = AgentName
                .PortNumber = PortNumber
              End With
              cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(NewAgent)
            End If

            ' Once the in-memory Servers table holds at least 200 rows, pending rows are written,
            ' and for pre-70 sources the agent configs are written with them.
            If cSyncDBAccess.Tables.Servers.Rows.Count >= 200 Then
              cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)
              If UpgradeFrom < 70 Then
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)
              End If
            End If
          End If

        End While
      End With

      ' The reader is closed before the final writes. Setting it to Nothing stops the Finally
      ' block from closing it a second time.
      If Not OldReader Is Nothing Then
        OldReader.Close()
        OldReader = Nothing
      End If

      ' Writes the remaining rows, releases the adapter and empties the in-memory table. Pre-70
      ' sources get the same treatment for AgentConfigs.
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)
      cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Servers)
      cSyncDBAccess.Tables.Servers.Clear()
      If UpgradeFrom < 70 Then
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)
        cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.AgentConfigs)
        cSyncDBAccess.Tables.AgentConfigs.Clear()
      End If
      i = cSyncDBAccess.ControlNumIncrement("ServerId")
      Dim cServerIdFixDataTable As DataTable = Nothing
      ' Sets the "ServerId" control value to the largest ServerId now stored, including ids
      ' allocated for version 32 rows. If the query returns no table, no row or a null maximum,
      ' the value is 0.
      cAdoNet.FillDataTable("SELECT Max(ServerId) as MaxServerId FROM Servers ", False,
                               cServerIdFixDataTable, CommandType.Text, 600, , , , , , , Nothing)
      If cServerIdFixDataTable Is Nothing OrElse cServerIdFixDataTable.Rows.Count = 0 Then
        i = 0
      Else
        If IsDBNull(cServerIdFixDataTable.Rows(0)("MaxServerId")) Then
          i = 0
        Else
          i = CInt(cServerIdFixDataTable.Rows(0)("MaxServerId"))
        End If
      End If
      cSyncDBAccess.ControlValueSet("ServerId", i)
      cServerIdFixDataTable = Nothing

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
      ' Discards the uncommitted in-memory changes to Servers before the exception propagates to
      ' the caller.
      cSyncDBAccess.Tables.Servers.RejectChanges()
      Throw

    Finally
      If OldReader IsNot Nothing Then
        OldReader.Close()
        OldReader = Nothing
      End If

      ' Runs on success and failure alike, so every SPI_RoutinePush at the start is matched by a
      ' pop.
      cSPI.SPI_RoutinePop(Routine)
    End Try

  End Sub

  ''' <summary>
  ''' Copies every row of the old RelationRoots table into cSyncDBAccess.Tables.RelationRoots,
  ''' filling defaults for columns that the source version lacks. It tracks the highest RelationId
  ''' so the "RelationId" control value can be set afterwards.
  ''' </summary>
  Private Sub CopyRelationRootsTable(Optional ByVal UpgradeFrom As Integer = m_CurrentDBVersion)

    Dim Routine As Integer
    Dim NewRow As SyncDBLib.DBTables.RelationRootsRow
    Dim MaxIdNum As Integer
    Dim CommitCnt As Integer
    Dim OldReader As System.Data.Common.DbDataReader = Nothing

    ' As in the server copy, an ordinal is only valid under the version condition that resolved
    ' it.
    Dim RelRtOrd_RelationId As Integer
    Dim RelRtOrd_RelationName As Integer
    Dim RelRtOrd_RelationDesc As Integer
    Dim RelRtOrd_SchedulerUsed As Integer
    Dim RelRtOrd_LastScheduleId As Integer
    Dim RelRtOrd_BusyScheduleId As Integer
    Dim RelRtOrd_BusyExecId As Integer
    Dim RelRtOrd_BusyProcessId As Integer
    Dim RelRtOrd_UserId As Integer
    Dim RelRtOrd_LastBlocksize As Integer
    Dim RelRtOrd_LastNumFiles As Integer
    Dim RelRtOrd_LastNumScanned As Integer
    Dim RelRtOrd_LastBytesPerSecond As Integer
    Dim RelRtOrd_RetryFileCount As Integer
    Dim RelRtOrd_PriorityId As Integer
    Dim RelRtOrd_BusyMachine As Integer
    Dim RelRtOrd_Flags As Integer
    Dim RelRtOrd_LastExecuted As Integer
    Dim RelRtOrd_LastDuration As Integer
    Dim RelRtOrd_RetryFileWait As Integer
    Dim RelRtOrd_Compression As Integer
    Dim RelRtOrd_Encryption As Integer
    Dim RelRtOrd_MaxDeletesCancel As Integer
    Dim RelRtOrd_MaxDeletesWarning As Integer
    Dim RelRtOrd_LastAlter As Integer
    Dim RelRtOrd_AlterUser As Integer
    Dim RelRtOrd_AlterDate As Integer
    Dim RelRtOrd_DesktopFolderId As Integer
    Dim RelRtOrd_ScanSecurDate As Integer
    Dim RelRtOrd_NextSecurityId As Integer
    Dim RelRtOrd_NextNodeId As Integer
    Dim RelRtOrd_NextFileId As Integer
    Dim RelRtOrd_LastCompleted As Integer
    Dim RelRtOrd_LastFullScanDate As Integer
    Dim RelRtOrd_LastFullScanFiles As Integer
    Dim RelRtOrd_LastFullScanDuration As Integer
    Dim RelRtOrd_IsLPJob As Integer

    Try
      Routine = cSPI.SPI_RoutinePush("SPISyncUtil.CopyRelationRootsTable")
      m_WelcomeForm.WelcomeMessage = SPI_Msg(st_UpgradeMsg.Trans_RelationRoots)

      Copy_ResetCounter()
      cSyncDBAccess.Tables.RelationRoots.Clear()
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, True)

      Copy_ResetCounter()
      Dim SelectStr As String = "SELECT * from RelationRoots"
      Dim OldDB_RelationRootsCmd As System.Data.Common.DbCommand
      If cOldAdoNet.IsSqlServer Then
        OldDB_RelationRootsCmd = New SqlClient.SqlCommand(SelectStr, OldDB_SQLConnection)
      Else
        OldDB_RelationRootsCmd = New OleDbCommand(SelectStr, OldDB_OleConnection)
      End If
      OldReader = OldDB_RelationRootsCmd.ExecuteReader

      MaxIdNum = 0
      With OldReader
        RelRtOrd_RelationId = .GetOrdinal("RelationId")
        RelRtOrd_RelationName = .GetOrdinal("RelationName")
        RelRtOrd_RelationDesc = .GetOrdinal("RelationDesc")
        RelRtOrd_SchedulerUsed = .GetOrdinal("SchedulerUsed")
        RelRtOrd_LastScheduleId = .GetOrdinal("LastScheduleId")
        RelRtOrd_BusyScheduleId = .GetOrdinal("BusyScheduleId")
        RelRtOrd_BusyExecId = .GetOrdinal("BusyExecId")
        RelRtOrd_BusyProcessId = .GetOrdinal("BusyProcessId")
        RelRtOrd_UserId = .GetOrdinal("UserId")
        RelRtOrd_LastBlocksize = .GetOrdinal("LastBlocksize")
        RelRtOrd_LastNumFiles = .GetOrdinal("LastNumFiles")
        RelRtOrd_LastNumScanned = .GetOrdinal("LastNumScanned")
        RelRtOrd_LastBytesPerSecond = .GetOrdinal("LastBytesPerSecond")
        RelRtOrd_RetryFileCount = .GetOrdinal("RetryFileCount")
        RelRtOrd_PriorityId = .GetOrdinal("PriorityId")
        RelRtOrd_BusyMachine = .GetOrdinal("BusyMachine")
        RelRtOrd_Flags = .GetOrdinal("Flags")
        RelRtOrd_LastExecuted = .GetOrdinal("LastExecuted")
        RelRtOrd_LastDuration = .GetOrdinal("LastDuration")
        RelRtOrd_RetryFileWait = .GetOrdinal("RetryFileWait")
        ' These columns exist from version 33, and the read loop supplies defaults for them when
        ' UpgradeFrom is 32.
        If UpgradeFrom > 32 Then
          RelRtOrd_Compression = .GetOrdinal("Compression")
          RelRtOrd_Encryption = .GetOrdinal("Encryption")
          RelRtOrd_MaxDeletesCancel = .GetOrdinal("MaxDeletesCancel")
          RelRtOrd_MaxDeletesWarning = .GetOrdinal("MaxDeletesWarning")
        End If
        ' From 50 the rows carry an alter stamp and the NextSecurityId, NextNodeId and NextFileId
        ' counters. Sources from 50 to 79 name the stamp LastAlterDate and LastAlterUser. Below 50
        ' there is only LastAlter, with LastAlterUser.
        If UpgradeFrom >= 50 Then
          If UpgradeFrom >= 80 Then
            RelRtOrd_AlterDate = .GetOrdinal("AlterDate")
            RelRtOrd_AlterUser = .GetOrdinal("AlterUser")
          Else
            RelRtOrd_AlterDate = .GetOrdinal("LastAlterDate")
            RelRtOrd_AlterUser = .GetOrdinal("LastAlterUser")
          End If
          RelRtOrd_DesktopFolderId = .GetOrdinal("DesktopFolderId")
          RelRtOrd_ScanSecurDate = .GetOrdinal("ScanSecurDate")
          RelRtOrd_NextSecurityId = .GetOrdinal("NextSecurityId")
          RelRtOrd_NextNodeId = .GetOrdinal("NextNodeId")
          RelRtOrd_NextFileId = .GetOrdinal("NextFileId")
          RelRtOrd_LastCompleted = .GetOrdinal("LastCompleted")
        Else
          RelRtOrd_LastAlter = .GetOrdinal("LastAlter")
          RelRtOrd_AlterUser = .GetOrdinal("LastAlterUser")
        End If
        If UpgradeFrom >= 60 Then
          RelRtOrd_LastFullScanDate = .GetOrdinal("LastFullScanDate")
          RelRtOrd_LastFullScanFiles = .GetOrdinal("LastFullScanFiles")
          RelRtOrd_LastFullScanDuration = .GetOrdinal("LastFullScanDuration")
        End If
        If UpgradeFrom >= 71 Then
          RelRtOrd_IsLPJob = .GetOrdinal("IsLPJob")
        End If

        While .Read

          Copy_TestCancel(100)
          NewRow = cSyncDBAccess.Tables.RelationRoots.NewRelationRootsRow

          NewRow.RelationId = .GetInt32(RelRtOrd_RelationId)
          NewRow.RelationName = .GetString(RelRtOrd_RelationName)
          ' Nullable text columns such as RelationDesc, AlterUser, SchedulerUsed, UserId and
          ' BusyMachine become "" when null.
          If .IsDBNull(RelRtOrd_RelationDesc) Then
            NewRow.RelationDesc = ""
          Else
            NewRow.RelationDesc = .GetString(RelRtOrd_RelationDesc)
          End If
          If .IsDBNull(RelRtOrd_AlterUser) Then
            NewRow.AlterUser = ""
          Else
            NewRow.AlterUser = .GetString(RelRtOrd_AlterUser)
          End If
          If .IsDBNull(RelRtOrd_SchedulerUsed) Then
            NewRow.SchedulerUsed = ""
          Else
            NewRow.SchedulerUsed = .GetString(RelRtOrd_SchedulerUsed)
          End If
          ' Version 32 rows get no compression or encryption and -1 for both MaxDeletes limits.
          If UpgradeFrom = 32 Then
            NewRow.Compression = 0
            NewRow.Encryption = 0
            NewRow.MaxDeletesCancel = -1
            NewRow.MaxDeletesWarning = -1
          Else
            NewRow.Compression = .GetInt32(RelRtOrd_Compression)
            NewRow.Encryption = .GetInt32(RelRtOrd_Encryption)
            NewRow.MaxDeletesCancel = .GetInt32(RelRtOrd_MaxDeletesCancel)
            NewRow.MaxDeletesWarning = .GetInt32(RelRtOrd_MaxDeletesWarning)
          End If
          NewRow.LastScheduleId = .GetInt32(RelRtOrd_LastScheduleId)
          NewRow.BusyScheduleId = .GetInt32(RelRtOrd_BusyScheduleId)
          NewRow.BusyExecId = .GetInt32(RelRtOrd_BusyExecId)
          NewRow.BusyProcessId = .GetInt32(RelRtOrd_BusyProcessId)
          If .IsDBNull(RelRtOrd_UserId) Then
            NewRow.UserId = ""
          Else
            NewRow.UserId = .GetString(RelRtOrd_UserId)
          End If
          NewRow.LastBlocksize = .GetInt32(RelRtOrd_LastBlocksize)
          NewRow.LastNumFiles = .GetInt32(RelRtOrd_LastNumFiles)
          NewRow.LastNumScanned = .GetInt32(RelRtOrd_LastNumScanned)
          NewRow.LastBytesPerSecond = .GetDouble(RelRtOrd_LastBytesPerSecond)
          NewRow.RetryFileCount = .GetInt16(RelRtOrd_RetryFileCount)
          NewRow.PriorityId = .GetInt32(RelRtOrd_PriorityId)
          ' No source column feeds BusyAgentId, so it always starts empty.
          NewRow.BusyAgentId = ""
          If .IsDBNull(RelRtOrd_BusyMachine) Then
            NewRow.BusyMachine = ""
          Else
            NewRow.BusyMachine = .GetString(RelRtOrd_BusyMachine)
          End If
          NewRow.Flags = .GetInt32(RelRtOrd_Flags)
          ' From 50, the dates, durations and id counters are copied directly. Sources below 60
          ' also get flags 4096 and 8192; for example, Flags 1 becomes 12289.
          If UpgradeFrom >= 50 Then
            NewRow.AlterDate = .GetDateTime(RelRtOrd_AlterDate)
            NewRow.DesktopFolderId = .GetInt32(RelRtOrd_DesktopFolderId)
            NewRow.ScanSecurDate = .GetDateTime(RelRtOrd_ScanSecurDate)
            NewRow.NextSecurityId = .GetInt32(RelRtOrd_NextSecurityId)
            NewRow.NextNodeId = .GetInt32(RelRtOrd_NextNodeId)
            NewRow.NextFileId = .GetInt32(RelRtOrd_NextFileId)
            NewRow.LastCompleted = .GetDateTime(RelRtOrd_LastCompleted)
            NewRow.LastDuration = .GetDouble(RelRtOrd_LastDuration)
            NewRow.RetryFileWait = .GetDouble(RelRtOrd_RetryFileWait)
            NewRow.LastExecuted = .GetDateTime(RelRtOrd_LastExecuted)
            If UpgradeFrom < 60 Then
              NewRow.Flags = NewRow.Flags Or 4096 Or 8192
            End If
          Else
            ' Below 50, durations are stored as date/time values and converted through
            ' MELRADEX_DBDuration. The id counters start at 1, ScanSecurDate takes the
            ' LastExecuted value, and flags 2048 and 4096 are added; for example, Flags 0 becomes
            ' 6144.
            NewRow.AlterDate = .GetDateTime(RelRtOrd_LastAlter)
            NewRow.DesktopFolderId = 0
            NewRow.NextSecurityId = 1
            NewRow.NextNodeId = 1
            NewRow.NextFileId = 1
            NewRow.LastCompleted = #1/1/1900#
            NewRow.LastDuration = cSPI.MELRADEX_DBDuration(.GetDateTime(RelRtOrd_LastDuration))
            NewRow.RetryFileWait = cSPI.MELRADEX_DBDuration(.GetDateTime(RelRtOrd_RetryFileWait))
            NewRow.LastExecuted = MELRADEX_UseDBDateZero(.GetValue(RelRtOrd_LastExecuted))
            NewRow.ScanSecurDate = NewRow.LastExecuted
            NewRow.Flags = NewRow.Flags Or 2048 Or 4096
          End If
          ' Full-scan statistics exist from 60. Older rows get the 1900 date, zero duration and
          ' zero files.
          If UpgradeFrom >= 60 Then
            NewRow.LastFullScanDate = .GetDateTime(RelRtOrd_LastFullScanDate)
            NewRow.LastFullScanDuration = .GetDouble(RelRtOrd_LastFullScanDuration)
            NewRow.LastFullScanFiles = .GetInt32(RelRtOrd_LastFullScanFiles)
          Else
            NewRow.LastFullScanDate = #1/1/1900#
            NewRow.LastFullScanDuration = 0.0R
            NewRow.LastFullScanFiles = 0
          End If
          If UpgradeFrom >= 71 Then
            NewRow.IsLPJob = .GetBoolean(RelRtOrd_IsLPJob)
          Else
            NewRow.IsLPJob = False
          End If

          cSyncDBAccess.Tables.RelationRoots.AddRelationRootsRow(NewRow)
          ' MaxIdNum stays 0 when the old table is empty, and that 0 is what the control value
          ' then receives.
          If NewRow.RelationId > MaxIdNum Then MaxIdNum = NewRow.RelationId

          ' CommitCnt counts rows since the last write. Every 200th row triggers a write and
          ' resets it to 0.
          CommitCnt += 1
          If CommitCnt >= 200 Then
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
            CommitCnt = 0
          End If

        End While
      End With

      If Not OldReader Is Nothing Then
        OldReader.Close()
        OldReader = Nothing
      End If

      ' Writes the rows left after the last full batch, then releases the adapter.
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)
      cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.RelationRoots)

      ' Sets the "RelationId" control value to the highest copied id, so new relations are
      ' numbered after the copied ones.
      cSyncDBAccess.ControlValueSet("RelationId", MaxIdNum)

    Catch ex As Exception
      Throw

    Finally
      ' Closes the reader if an exception skipped the normal close, and pops the routine pushed at
      ' the start.
      If OldReader IsNot Nothing Then
        OldReader.Close()
        OldReader = Nothing
      End If

      cSPI.SPI_RoutinePop(Routine)
    End Try

  End Sub

#End Region

End Class
