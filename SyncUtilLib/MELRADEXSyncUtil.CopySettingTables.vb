' Copies five settings tables (Alerts, FtpProfiles, SmtpProfiles, PriorityDefinitions and
' MonitorIntervals) from an older database into the typed tables held by cSyncDBAccess, adapting
' each copy to the source schema level passed as UpgradeFrom. Every routine follows the same
' order: register with MELRADEX_RoutinePush, show progress text on m_WelcomeForm, prepare the
' target table with DataAdapterInit, open a DbDataReader on the old database, resolve column
' ordinals once, build one typed row per source record, then call DataAdapterUpdate,
' DataAdapterFree and Clear. The reader comes from either a SqlCommand or an OleDbCommand, chosen
' by cOldAdoNet.IsSqlServer. The thresholds 32, 50, 60, 70 and 80 decide which column names exist
' in the source and which fields are filled from defaults instead. PriorityDefinitions and
' MonitorIntervals also flush every 200 rows and record the highest copied id through
' ControlValueSet.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Threading
Imports SyncCommonLib
Imports SyncDBLib
Imports DorleTra
Imports MELRADEXComConfigLib
Imports MELRADEXLicenseLib4
Imports QuaroTo
Imports System.Windows.Forms
Imports SyncSQLDBLib

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

#Region "Locals"

#End Region 'Locals

#Region "Upgrade Tables"
#Region "Copy Alerts Table"
    ''' <summary>
    ''' Copies every Alerts record from the old database, but only when the source level is 80 or
    ''' higher; earlier levels leave the target table untouched. The default of 84 makes a call
    ''' without an argument assume the newest layout, in which every column looked up below must
    ''' exist.
    ''' </summary>
    Private Sub CopyAlertsTable(Optional UpgradeFrom As Integer = 84)
        ' RoutineIdentifier starts at 0, so the Finally block has a value to pass to
        ' MELRADEX_RoutinePop even if the push call itself throws.
        Dim RoutineIdentifier As Integer = 0
        Dim drNode As DbDataReader = Nothing

        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyAlertsTable", -2)

            ' The early return happens inside Try, so Finally still pops the routine. For older
            ' sources the table is neither cleared nor initialized.
            If UpgradeFrom < 80 Then Return

            m_WelcomeForm.WelcomeMessage = "Copying Alerts Table..."
            Copy_ResetCounter()
            ' Clearing before DataAdapterInit starts from an empty in-memory table, so only the
            ' rows read below are handed to DataAdapterUpdate.
            cSyncDBAccess.Tables.Alerts.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Alerts, True, False, "")
            Copy_ResetCounter()

            ' Both command types return a DbDataReader, so the ordinal lookups and the copy loop
            ' below are shared by the SQL Server and OLE DB paths.
            If cOldAdoNet.IsSqlServer Then
                Dim getNodeCommand As SqlCommand = New SqlCommand("SELECT * from Alerts", OldDB_SQLConnection)
                ' CommandTimeout is in seconds, so 300 allows five minutes for the query instead
                ' of the 30-second ADO.NET default.
                getNodeCommand.CommandTimeout = 300
                drNode = getNodeCommand.ExecuteReader()
            Else
                Dim getNodeCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand("SELECT * from Alerts", OldDB_OleConnection)
                getNodeCommand.CommandTimeout = 300
                drNode = getNodeCommand.ExecuteReader()
            End If

            Dim row As DBTables.AlertsRow
            With drNode
                ' Ordinals are resolved once, before the loop. GetOrdinal throws if a column is
                ' missing, so a source whose layout does not match fails here before any row is
                ' built.
                Dim I_AlertId As Integer = .GetOrdinal("AlertId")
                Dim I_ScheduleId As Integer = .GetOrdinal("ScheduleId")
                Dim I_RelationId As Integer = .GetOrdinal("RelationId")
                Dim I_SourceRootId As Integer = .GetOrdinal("SourceRootId")
                Dim I_DestRootId As Integer = .GetOrdinal("DestRootId")
                Dim I_NodeId As Integer = .GetOrdinal("NodeId")
                Dim I_FileName As Integer = .GetOrdinal("FileName")
                Dim I_DisplayPath As Integer = .GetOrdinal("DisplayPath")
                Dim I_EventTime As Integer = .GetOrdinal("EventTime")
                Dim I_ReportTime As Integer = .GetOrdinal("ReportTime")
                Dim I_IsResolved As Integer = .GetOrdinal("IsResolved")
                Dim I_ResolvedByUser As Integer = .GetOrdinal("ResolvedByUser")
                Dim I_LastError As Integer = .GetOrdinal("LastError")
                Dim I_EventSeverity As Integer = .GetOrdinal("EventSeverity")
                Dim I_EventCategory As Integer = .GetOrdinal("EventCategory")
                Dim I_AlertType As Integer = .GetOrdinal("AlertType")
                Dim I_Message As Integer = .GetOrdinal("Message")
                Dim I_Flags As Integer = .GetOrdinal("Flags")

                ' The typed getters must match the stored column type and fail on DBNull. Every
                ' column read here must therefore be non-null in the source; for example,
                ' EventSeverity must be a byte column and EventCategory a 16-bit one.
                While drNode.Read
                    Copy_TestCancel(100)
                    row = cSyncDBAccess.Tables.Alerts.NewAlertsRow
                    row.AlertId = .GetInt32(I_AlertId)
                    row.ScheduleId = .GetInt32(I_ScheduleId)
                    row.RelationId = .GetInt32(I_RelationId)
                    row.SourceRootId = .GetInt32(I_SourceRootId)
                    row.DestRootId = .GetInt32(I_DestRootId)
                    row.NodeId = .GetInt32(I_NodeId)
                    row.FileName = .GetString(I_FileName)
                    row.DisplayPath = .GetString(I_DisplayPath)
                    row.EventTime = .GetDateTime(I_EventTime)
                    row.ReportTime = .GetDateTime(I_ReportTime)
                    row.IsResolved = .GetBoolean(I_IsResolved)
                    row.ResolvedByUser = .GetString(I_ResolvedByUser)
                    row.LastError = .GetInt32(I_LastError)
                    row.EventSeverity = .GetByte(I_EventSeverity)
                    row.EventCategory = .GetInt16(I_EventCategory)
                    row.AlertType = .GetInt16(I_AlertType)
                    row.Message = .GetString(I_Message)
                    row.Flags = .GetInt32(I_Flags)
                    ' Rows are only added to the in-memory table here. Nothing is handed on until
                    ' DataAdapterUpdate after the loop, so the whole Alerts table is held in
                    ' memory at once.
                    cSyncDBAccess.Tables.Alerts.AddAlertsRow(row)
                End While
            End With

            ' The reader is closed and set to Nothing before the update, which also stops the
            ' Finally block from closing it a second time.
            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing

            End If
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Alerts)

            ' DataAdapterFree runs only after the update, and Clear then leaves the Alerts table
            ' empty for whatever uses it next.
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Alerts)
            cSyncDBAccess.Tables.Alerts.Clear()

        Catch ex As Exception
            ' A bare Throw rethrows the original exception with its stack trace; the Finally block
            ' still closes the reader and pops the routine.
            Throw
        Finally
            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Sub
#End Region 'Copy Alerts Table

#Region "Copy FtpProfiles Table"
    ''' <summary>
    ''' Copies FtpProfiles records and maps three source layouts onto the current row. Below 50
    ''' there are no alteration columns; below 60 the connection settings come from AccessMethod,
    ''' LocalPort and RemotePort; from 80 five more columns exist, and they may hold nulls.
    ''' </summary>
    Private Sub CopyFtpProfilesTable(Optional UpgradeFrom As Integer = 84)
        Dim RoutineIdentifier As Integer = 0
        Dim drNode As DbDataReader = Nothing

        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyFtpProfilesTable", -2)

            Dim sSql As String
            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(975)
            Copy_ResetCounter()
            cSyncDBAccess.Tables.FtpProfiles.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.FtpProfiles, True, False, "")

            Copy_ResetCounter()

            sSql = "SELECT * from FtpProfiles"
            If cOldAdoNet.IsSqlServer Then
                Dim getNodeCommand As SqlCommand = New SqlCommand(sSql, OldDB_SQLConnection)
                drNode = getNodeCommand.ExecuteReader()
            Else
                Dim getNodeCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSql, OldDB_OleConnection)
                drNode = getNodeCommand.ExecuteReader()
            End If

            Dim row As DBTables.FtpProfilesRow
            With drNode
                Dim I_FtpProfileId As Integer = .GetOrdinal("FtpProfileId")
                Dim I_ProfileName As Integer = .GetOrdinal("ProfileName")
                Dim I_ProxyName As Integer = .GetOrdinal("ProxyName")
                Dim I_Passive As Integer = .GetOrdinal("Passive")
                Dim I_ProxyBypass As Integer = .GetOrdinal("ProxyBypass")
                Dim I_Flags As Integer = .GetOrdinal("Flags")
                ' Ordinals declared without a value stay 0 until the UpgradeFrom checks below
                ' assign them. Each one is read only inside a branch guarded by the same threshold
                ' that looked it up.
                Dim I_AlterDate As Integer
                Dim I_AlterUser As Integer
                Dim I_CertificateHash As Integer
                Dim I_CertificatePassword As Integer
                Dim I_CertificatePath As Integer
                Dim I_CertificateStoreLocation As Integer
                Dim I_CertificateStoreName As Integer
                Dim I_ConnectionType As Integer
                Dim I_FtpSecurity As Integer
                Dim I_HostName As Integer
                Dim I_Port As Integer
                Dim I_ProxyPassword As Integer
                Dim I_ProxyPort As Integer
                Dim I_ProxyType As Integer
                Dim I_ProxyUserName As Integer
                Dim I_SSHFingerPrint As Integer
                Dim I_TlsCipherSuites As Integer
                Dim I_TlsProtocols As Integer
                Dim I_UseClearCommandChannel As Integer
                Dim I_AccessMethod As Integer
                Dim I_LocalPort As Integer
                Dim I_RemotePort As Integer
                Dim I_Flags2 As Integer
                Dim I_CongestionControlAggression As Integer
                Dim I_CongestionControlStrategy As Integer
                Dim I_ClientIdentifier As Integer
                Dim I_LocalWorkingDirectory As Integer
                ' Alteration column names depend on the level: 80 and up use AlterDate and
                ' AlterUser, 50 through 79 use LastAlterDate and LastAlterUser, and below 50
                ' neither is looked up.
                If UpgradeFrom >= 50 Then
                    If UpgradeFrom >= 80 Then
                        I_AlterDate = .GetOrdinal("AlterDate")
                        I_AlterUser = .GetOrdinal("AlterUser")
                    Else
                        I_AlterDate = .GetOrdinal("LastAlterDate")
                        I_AlterUser = .GetOrdinal("LastAlterUser")

                    End If
                End If

                ' From 60 the explicit connection, certificate, proxy and TLS columns are
                ' resolved. Below 60 only AccessMethod, LocalPort and RemotePort are, so a source
                ' is treated as having one set or the other, never both.
                If UpgradeFrom >= 60 Then
                    I_CertificateHash = .GetOrdinal("CertificateHash")
                    I_CertificatePassword = .GetOrdinal("CertificatePassword")
                    I_CertificatePath = .GetOrdinal("CertificatePath")
                    I_CertificateStoreLocation = .GetOrdinal("CertificateStoreLocation")
                    I_CertificateStoreName = .GetOrdinal("CertificateStoreName")
                    I_ConnectionType = .GetOrdinal("ConnectionType")
                    I_FtpSecurity = .GetOrdinal("FtpSecurity")
                    I_HostName = .GetOrdinal("HostName")
                    I_Port = .GetOrdinal("Port")
                    I_ProxyPassword = .GetOrdinal("ProxyPassword")
                    I_ProxyPort = .GetOrdinal("ProxyPort")
                    I_ProxyType = .GetOrdinal("ProxyType")
                    I_ProxyUserName = .GetOrdinal("ProxyUserName")
                    I_SSHFingerPrint = .GetOrdinal("SSHFingerPrint")
                    I_TlsCipherSuites = .GetOrdinal("TlsCipherSuites")
                    I_TlsProtocols = .GetOrdinal("TlsProtocols")
                    I_UseClearCommandChannel = .GetOrdinal("UseClearCommandChannel")
                    If UpgradeFrom >= 80 Then
                        I_Flags2 = .GetOrdinal("Flags2")
                        I_CongestionControlAggression = .GetOrdinal("CongestionControlAggression")
                        I_CongestionControlStrategy = .GetOrdinal("CongestionControlStrategy")
                        I_ClientIdentifier = .GetOrdinal("ClientIdentifier")
                        I_LocalWorkingDirectory = .GetOrdinal("LocalWorkingDirectory")
                    End If
                Else
                    I_AccessMethod = .GetOrdinal("AccessMethod")
                    I_LocalPort = .GetOrdinal("LocalPort")
                    I_RemotePort = .GetOrdinal("RemotePort")
                End If
                While drNode.Read
                    Copy_TestCancel(100)
                    row = cSyncDBAccess.Tables.FtpProfiles.NewFtpProfilesRow
                    row.FtpProfileID = .GetInt32(I_FtpProfileId)
                    row.ProfileName = .GetString(I_ProfileName)
                    row.ProxyName = .GetString(I_ProxyName)
                    row.Passive = .GetBoolean(I_Passive)
                    row.ProxyBypass = .GetString(I_ProxyBypass)
                    row.Flags = .GetInt32(I_Flags)
                    ' Sources without alteration columns are stamped with the current UTC time and
                    ' the user "Upgrade", so every copied row carries an AlterDate and an
                    ' AlterUser.
                    If UpgradeFrom >= 50 Then
                        row.AlterDate = .GetDateTime(I_AlterDate)
                        row.AlterUser = .GetString(I_AlterUser)
                    Else
                        row.AlterDate = DateTime.UtcNow
                        row.AlterUser = "Upgrade"
                    End If

                    ' Older profiles are converted: connection type Standard and no FTP security.
                    ' LocalPort becomes both Port and ProxyPort before the access method is
                    ' examined, so non-firewall methods keep the two ports equal.
                    If UpgradeFrom < 60 Then
                        row.ConnectionType = DBUtil.eConnectionType.Standard
                        row.FtpSecurity = FtpSecurityTypes.NoSecurity
                        row.ProxyType = eProxyType.NoProxy
                        row.Port = .GetInt32(I_LocalPort)
                        row.ProxyPort = row.Port
                        ' The Select turns the two firewall methods into an ASENDProxy setup and
                        ' every other method into no proxy. For example, LocalPort 21, RemotePort
                        ' 2121 and FTPMETHOD_FIREWALL1 give ProxyType ASENDProxy, ProxyPort 21 and
                        ' Port 2121. With FTPMETHOD_DEFAULT both ports stay 21 and ProxyType stays
                        ' NoProxy.
                        Dim l_eFTPAccessMethod As FtpAccessMethods = CType(.GetInt32(I_AccessMethod), FtpAccessMethods)
                        Select Case l_eFTPAccessMethod
                            Case FtpAccessMethods.FTPMETHOD_FIREWALL1
                                row.ProxyType = eProxyType.ASENDProxy
                                row.ProxyPort = row.Port
                                row.Port = .GetInt32(I_RemotePort)
                            Case FtpAccessMethods.FTPMETHOD_FIREWALL2
                                row.ProxyType = eProxyType.ASENDProxy
                                row.ProxyPort = row.Port
                                row.Port = .GetInt32(I_RemotePort)
                            Case FtpAccessMethods.FTPMETHOD_DEFAULT
                                row.ProxyType = eProxyType.NoProxy
                            Case Else
                                row.ProxyType = eProxyType.NoProxy
                        End Select
                        ' Fields that have no source column below 60 are set to empty strings,
                        ' None or False, so no column of the new row is left unset when it is
                        ' added.
                        row.HostName = ""
                        row.CertificateHash = ""
                        row.CertificatePassword = ""
                        row.CertificatePath = ""
                        row.CertificateStoreLocation = CertificateStoreTypes.None
                        row.CertificateStoreName = CertificateStoreNames.None
                        row.ProxyPassword = ""
                        row.ProxyUserName = ""
                        row.SSHFingerPrint = ""
                        row.TlsCipherSuites = TlsCipherSuites.None
                        row.TlsProtocols = TlsProtocols.None
                        row.UseClearCommandChannel = False
                    Else
                        ' Integer columns are cast to their enum types without any range check, so
                        ' a stored number that matches no enum member is carried over unchanged.
                        row.CertificateHash = .GetString(I_CertificateHash)
                        row.CertificatePassword = .GetString(I_CertificatePassword)
                        row.CertificatePath = .GetString(I_CertificatePath)
                        row.CertificateStoreLocation = CType(.GetInt32(I_CertificateStoreLocation), CertificateStoreTypes)
                        row.CertificateStoreName = CType(.GetInt32(I_CertificateStoreName), CertificateStoreNames)
                        row.ConnectionType = CType(.GetInt32(I_ConnectionType), DBUtil.eConnectionType)
                        row.FtpSecurity = CType(.GetInt32(I_FtpSecurity), FtpSecurityTypes)
                        row.HostName = .GetString(I_HostName)
                        row.Port = .GetInt32(I_Port)
                        row.ProxyPassword = .GetString(I_ProxyPassword)
                        row.ProxyPort = .GetInt32(I_ProxyPort)
                        row.ProxyType = CType(.GetInt32(I_ProxyType), eProxyType)
                        row.ProxyUserName = .GetString(I_ProxyUserName)
                        row.SSHFingerPrint = .GetString(I_SSHFingerPrint)
                        row.TlsCipherSuites = CType(.GetInt32(I_TlsCipherSuites), TlsCipherSuites)
                        row.TlsProtocols = CType(.GetInt32(I_TlsProtocols), TlsProtocols)
                        row.UseClearCommandChannel = .GetBoolean(I_UseClearCommandChannel)
                    End If
                    ' The level-80 columns get a default of 0 or an empty string first, which is
                    ' kept when IsDBNull reports a null. Unlike the other columns they are allowed
                    ' to be null; lower levels always receive the defaults.
                    If UpgradeFrom >= 80 Then
                        row.Flags2 = 0
                        If Not .IsDBNull(I_Flags2) Then row.Flags2 = .GetInt32(I_Flags2)
                        row.CongestionControlAggression = 0
                        If Not .IsDBNull(I_CongestionControlAggression) Then row.CongestionControlAggression = .GetInt32(I_CongestionControlAggression)
                        row.CongestionControlStrategy = 0
                        If Not .IsDBNull(I_CongestionControlStrategy) Then row.CongestionControlStrategy = .GetInt32(I_CongestionControlStrategy)
                        row.ClientIdentifier = ""
                        If Not .IsDBNull(I_ClientIdentifier) Then row.ClientIdentifier = .GetString(I_ClientIdentifier)
                        row.LocalWorkingDirectory = ""
                        If Not .IsDBNull(I_LocalWorkingDirectory) Then row.LocalWorkingDirectory = .GetString(I_LocalWorkingDirectory)
                    Else
                        row.Flags2 = 0
                        row.CongestionControlAggression = 0
                        row.CongestionControlStrategy = 0
                        row.ClientIdentifier = ""
                        row.LocalWorkingDirectory = ""
                    End If
                    cSyncDBAccess.Tables.FtpProfiles.AddFtpProfilesRow(row)
                End While
            End With

            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing
            End If
            ' All profiles are handed to DataAdapterUpdate in one call after the loop, since this
            ' table is not flushed in batches.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FtpProfiles)

            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.FtpProfiles)
            cSyncDBAccess.Tables.FtpProfiles.Clear()

        Catch ex As Exception
            Throw
        Finally
            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Sub
#End Region 'Copy FtpProfiles Table

#Region "Copy SmtpProfiles Table"
    ''' <summary>
    ''' Copies SmtpProfiles records. Only a level-80 source supplies its own SMTPProfileID; for
    ''' older sources every row gets a new GUID string, so the ids differ each time the copy is run.
    ''' </summary>
    Private Sub CopySmtpProfilesTable(Optional UpgradeFrom As Integer = 84)
        Dim RoutineIdentifier As Integer = 0
        Dim drNode As DbDataReader = Nothing

        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopySmtpProfilesTable", -2)

            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(976)
            Copy_ResetCounter()
            cSyncDBAccess.Tables.SmtpProfiles.Clear()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.SmtpProfiles, True, False, "")

            Copy_ResetCounter()

            Dim sSql As String
            sSql = "SELECT * from SmtpProfiles"
            If cOldAdoNet.IsSqlServer Then
                Dim getNodeCommand As SqlCommand = New SqlCommand(sSql, OldDB_SQLConnection)
                drNode = getNodeCommand.ExecuteReader()
            Else
                Dim getNodeCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSql, OldDB_OleConnection)
                drNode = getNodeCommand.ExecuteReader()
            End If

            Dim row As DBTables.SmtpProfilesRow
            With drNode
                ' The first eight ordinals are resolved at every level; the id, name and
                ' alteration ordinals depend on UpgradeFrom below.
                Dim I_SmtpAddress As Integer = .GetOrdinal("SmtpAddress")
                Dim I_SmtpRegister1 As Integer = .GetOrdinal("SmtpRegister1")
                Dim I_SmtpRegister2 As Integer = .GetOrdinal("SmtpRegister2")
                Dim I_SmtpPort As Integer = .GetOrdinal("SmtpPort")
                Dim I_SenderName As Integer = .GetOrdinal("SenderName")
                Dim I_SenderAddress As Integer = .GetOrdinal("SenderAddress")
                Dim I_ReplyAddress As Integer = .GetOrdinal("ReplyAddress")
                Dim I_Flags As Integer = .GetOrdinal("Flags")
                Dim I_AlterDate As Integer
                Dim I_AlterUser As Integer
                Dim I_ProfileID As Integer
                Dim I_ProfileName As Integer
                ' At 80 and up, the id and name come from SMTPProfileID and ProfileName. Below 80
                ' the name ordinal is taken from the ProfileID column, and below 50 no alteration
                ' ordinal is looked up at all.
                If UpgradeFrom >= 50 Then
                    If UpgradeFrom >= 80 Then
                        I_AlterDate = .GetOrdinal("AlterDate")
                        I_AlterUser = .GetOrdinal("AlterUser")
                        I_ProfileID = .GetOrdinal("SMTPProfileID")
                        I_ProfileName = .GetOrdinal("ProfileName")
                    Else
                        I_AlterDate = .GetOrdinal("LastAlterDate")
                        I_AlterUser = .GetOrdinal("LastAlterUser")
                        I_ProfileID = .GetOrdinal("ProfileID")
                        I_ProfileName = .GetOrdinal("ProfileID")
                    End If
                Else
                    I_ProfileName = .GetOrdinal("ProfileID")
                End If
                While drNode.Read
                    Copy_TestCancel(100)
                    row = cSyncDBAccess.Tables.SmtpProfiles.NewSmtpProfilesRow
                    If UpgradeFrom >= 80 Then
                        row.SMTPProfileId = .GetString(I_ProfileID)
                    Else
                        ' Guid.NewGuid.ToString gives the 36-character hyphenated form of 32 hex
                        ' digits, used as the id string.
                        row.SMTPProfileId = Guid.NewGuid.ToString
                    End If
                    row.ProfileName = .GetString(I_ProfileName)
                    row.SmtpAddress = .GetString(I_SmtpAddress)
                    ' SmtpRegister1 and SmtpRegister2 pass through UpgradeTranslations with the
                    ' selector 1 or 2 before they are stored, so the raw source text is not
                    ' written directly.
                    row.SmtpRegister1 = UpgradeTranslations(.GetString(I_SmtpRegister1), 1)
                    row.SmtpRegister2 = UpgradeTranslations(.GetString(I_SmtpRegister2), 2)
                    row.SmtpPort = .GetInt32(I_SmtpPort)
                    row.SenderName = .GetString(I_SenderName)
                    row.SenderAddress = .GetString(I_SenderAddress)
                    row.ReplyAddress = .GetString(I_ReplyAddress)
                    row.Flags = .GetInt32(I_Flags)
                    ' As in the FTP copy, sources below 50 are stamped with the current UTC time
                    ' and the user "Upgrade" instead of reading alteration columns.
                    If UpgradeFrom >= 50 Then
                        row.AlterDate = .GetDateTime(I_AlterDate)
                        row.AlterUser = .GetString(I_AlterUser)
                    Else
                        row.AlterDate = DateTime.UtcNow
                        row.AlterUser = "Upgrade"
                    End If
                    cSyncDBAccess.Tables.SmtpProfiles.AddSmtpProfilesRow(row)
                End While
            End With

            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing

            End If
            ' All SMTP profiles are handed to DataAdapterUpdate in one call after the reader has
            ' been closed.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.SmtpProfiles)

            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.SmtpProfiles)
            cSyncDBAccess.Tables.SmtpProfiles.Clear()

        Catch ex As Exception
            Throw
        Finally
            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Sub
#End Region 'Copy SmtpProfiles Table

#Region "Copy PriorityDefinitions Table"
    ''' <summary>
    ''' Merges PriorityDefinitions from the old database into the target table. Unlike the other
    ''' copies, it fills the target before reading, replaces any row whose PriorityName matches a
    ''' source row, and afterwards stores the highest PriorityId seen as the "PriorityId" control
    ''' value.
    ''' </summary>
    Private Sub CopyPriorityDefinitionsTable(Optional UpgradeFrom As Integer = 84)
        Dim RoutineIdentifier As Integer = 0
        Dim drNode As DbDataReader = Nothing

        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyPriorityDefinitionsTable", -2)

            ' Upgrade Task Priority Table
            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(977)
            Copy_ResetCounter()
            ' No Clear comes before DataAdapterInit here. DataAdapterFill is called so that the
            ' name Select inside the loop has the table's existing rows to search.
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, True, False, "")

            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions, False, 0)

            Copy_ResetCounter()

            Dim sSql As String
            sSql = "SELECT * from PriorityDefinitions"
            If cOldAdoNet.IsSqlServer Then
                Dim getNodeCommand As SqlCommand = New SqlCommand(sSql, OldDB_SQLConnection)
                drNode = getNodeCommand.ExecuteReader()
            Else
                Dim getNodeCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSql, OldDB_OleConnection)
                drNode = getNodeCommand.ExecuteReader()
            End If

            Dim I As Int32
            ' LastPriorityID keeps the largest PriorityId copied. It stays 0 for an empty source,
            ' and 0 is then written as the control value.
            Dim LastPriorityID As Int32 = 0
            Dim row As DBTables.PriorityDefinitionsRow

            With drNode

                Dim I_PriorityName As Integer = .GetOrdinal("PriorityName")
                Dim I_PriorityID As Integer = .GetOrdinal("PriorityId")
                Dim I_MaxNetLoad As Integer = .GetOrdinal("MaxNetLoad")
                Dim I_TaskPriority As Integer = .GetOrdinal("TaskPriority")
                Dim I_Flags As Integer = .GetOrdinal("Flags")
                Dim I_EventDelay As Integer = .GetOrdinal("EventDelay")
                Dim I_UseQOS As Integer = -1
                Dim I_DelayVariation As Integer = -1
                Dim I_Latency As Integer = -1
                Dim I_MaxSduSize As Integer
                Dim I_MinPolicedSize As Integer = -1
                Dim I_PeakBandwidth As Integer
                Dim I_ServiceType As Integer = -1
                Dim I_TokenBucketSize As Integer = -1
                Dim I_TokenRate As Integer = -1
                Dim I_LastAlter As Integer
                Dim I_AlterDate As Integer
                Dim I_AlterUser As Integer
                Dim I_NumThreads As Integer
                ' Every level above 32 must provide the QoS columns, because GetOrdinal throws on
                ' any name that is absent.
                If UpgradeFrom > 32 Then
                    I_UseQOS = .GetOrdinal("UseQOS")
                    I_DelayVariation = .GetOrdinal("DelayVariation")
                    I_Latency = .GetOrdinal("Latency")
                    I_MaxSduSize = .GetOrdinal("MaxSduSize")
                    I_MinPolicedSize = .GetOrdinal("MinPolicedSize")
                    I_PeakBandwidth = .GetOrdinal("PeakBandwidth")
                    I_ServiceType = .GetOrdinal("ServiceType")
                    I_TokenBucketSize = .GetOrdinal("TokenBucketSize")
                    I_TokenRate = .GetOrdinal("TokenRate")
                End If
                ' At 80 and up, AlterDate and AlterUser are used; from 50 to 79, LastAlterDate and
                ' LastAlterUser; below 50, LastAlter holds the date and LastAlterUser the user.
                ' AlterUser is read for every row, so every level needs a user column.
                If UpgradeFrom >= 50 Then
                    If UpgradeFrom >= 80 Then
                        I_AlterDate = .GetOrdinal("AlterDate")
                        I_AlterUser = .GetOrdinal("AlterUser")
                    Else
                        I_AlterDate = .GetOrdinal("LastAlterDate")
                        I_AlterUser = .GetOrdinal("LastAlterUser")
                    End If
                Else
                    I_LastAlter = .GetOrdinal("LastAlter")
                    I_AlterUser = .GetOrdinal("LastAlterUser")
                End If
                If UpgradeFrom >= 60 Then
                    I_NumThreads = .GetOrdinal("NumThreads")
                End If

                Dim RowArray As DBTables.PriorityDefinitionsRow()

                While drNode.Read

                    Copy_TestCancel(100)

                    ' Test for exisiting entries
                    RowArray = CType(cSyncDBAccess.Tables.PriorityDefinitions.Select("PriorityName='" & Replace(.GetString(I_PriorityName), "'", "''") & "'"), DBTables.PriorityDefinitionsRow())
                    ' The filter doubles single quotes, so a name such as Ops'Queue becomes
                    ' PriorityName='Ops''Queue'. Each matching row is marked deleted so the row
                    ' built next replaces it. When a name appears twice in the source, only its
                    ' last occurrence survives.
                    For I = 0 To RowArray.Length - 1
                        RowArray(I).Delete()
                    Next

                    row = cSyncDBAccess.Tables.PriorityDefinitions.NewPriorityDefinitionsRow

                    row.PriorityName = .GetString(I_PriorityName)
                    row.AlterUser = .GetString(I_AlterUser)
                    row.PriorityId = .GetInt32(I_PriorityID)

                    ' GetValue with CByte accepts whichever numeric type the provider returns.
                    ' CByte throws an OverflowException for values outside 0 to 255 and rounds
                    ' fractional values.
                    row.MaxNetLoad = CByte(.GetValue(I_MaxNetLoad))

                    row.Flags = .GetInt32(I_Flags)
                    ' NumThreads starts at 0 here and is overwritten below for sources at level 60
                    ' and up.
                    row.NumThreads = 0
                    ' From 60 the stored value is taken as it is. Below 60 the old priority
                    ' classes map to ThreadPriority: HIGH and REALTIME both become Highest, IDLE
                    ' becomes Lowest, and any unknown value becomes Normal.
                    If UpgradeFrom >= 60 Then
                        row.TaskPriority = CType(.GetValue(I_TaskPriority), OldTaskPriorities)
                    Else
                        Select Case CType(.GetValue(I_TaskPriority), OldTaskPriorities)
                            Case OldTaskPriorities.ABOVE_NORMAL_PRIORITY_CLASS
                                row.TaskPriority = ThreadPriority.AboveNormal
                            Case OldTaskPriorities.BELOW_NORMAL_PRIORITY_CLASS
                                row.TaskPriority = ThreadPriority.BelowNormal
                            Case OldTaskPriorities.HIGH_PRIORITY_CLASS
                                row.TaskPriority = ThreadPriority.Highest
                            Case OldTaskPriorities.IDLE_PRIORITY_CLASS
                                row.TaskPriority = ThreadPriority.Lowest
                            Case OldTaskPriorities.NORMAL_PRIORITY_CLASS
                                row.TaskPriority = ThreadPriority.Normal
                            Case OldTaskPriorities.REALTIME_PRIORITY_CLASS
                                row.TaskPriority = ThreadPriority.Highest
                            Case Else
                                row.TaskPriority = ThreadPriority.Normal
                        End Select
                    End If
                    ' Before version 50, EventDelay is stored as a date/time, and
                    ' MELRADEX_DBDuration converts it to the Double the new schema holds. From
                    ' version 50 it is already a Double. The alteration date comes from LastAlter
                    ' for these older sources.
                    If UpgradeFrom = 32 Then
                        row.AlterDate = .GetDateTime(I_LastAlter)
                        row.EventDelay = cMELRADEX.MELRADEX_DBDuration(.GetDateTime(I_EventDelay))
                    ElseIf UpgradeFrom >= 50 Then
                        row.AlterDate = .GetDateTime(I_AlterDate)
                        row.EventDelay = .GetDouble(I_EventDelay)
                    Else
                        row.AlterDate = .GetDateTime(I_LastAlter)
                        row.EventDelay = cMELRADEX.MELRADEX_DBDuration(.GetDateTime(I_EventDelay))
                    End If
                    ' The QoS fields are always written with fixed values, whatever the source
                    ' level: QoS off, -1 for delay variation, latency and minimum policed size,
                    ' service type 2, bucket size 8192 and token rate 81920.
                    row.UseQOS = False

                    row.DelayVariation = -1
                    row.Latency = -1
                    row.MinPolicedSize = -1
                    row.ServiceType = 2
                    row.TokenBucketSize = 8192
                    row.TokenRate = 81920
                    ' Thread count, MaxSduSize and PeakBandwidth are copied only from level-60 and
                    ' later sources; older ones get 0 for all three.
                    If UpgradeFrom >= 60 Then
                        row.NumThreads = .GetInt32(I_NumThreads)
                        row.MaxSduSize = .GetInt32(I_MaxSduSize)
                        row.PeakBandwidth = .GetInt32(I_PeakBandwidth)
                    Else
                        row.NumThreads = 0
                        row.MaxSduSize = 0
                        row.PeakBandwidth = 0
                    End If

                    cSyncDBAccess.Tables.PriorityDefinitions.AddPriorityDefinitionsRow(row)
                    ' Once the table reaches 200 rows, the pending changes, including the
                    ' deletions from the name lookup, go to DataAdapterUpdate. The table is then
                    ' cleared and DataAdapterFill is called again, so later lookups still find
                    ' rows that were already written.
                    If cSyncDBAccess.Tables.PriorityDefinitions.Rows.Count >= 200 Then
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.PriorityDefinitions)
                        cSyncDBAccess.Tables.PriorityDefinitions.Clear()
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions, False, 0)

                    End If

                    ' The maximum is updated after each add; source ids 3, 7 and 5, in that order,
                    ' leave LastPriorityID at 7.
                    If row.PriorityId > LastPriorityID Then
                        LastPriorityID = row.PriorityId
                    End If
                End While

            End With

            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing
            End If
            ' This final update sends whatever remains after the last 200-row flush, or the whole
            ' set if no flush happened.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.PriorityDefinitions)

            ' Release memory held by update commands
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.PriorityDefinitions)

            cSyncDBAccess.Tables.PriorityDefinitions.Clear()

            ' The control value is written only after the update and free succeed; an exception
            ' earlier skips it entirely.
            cSyncDBAccess.ControlValueSet("PriorityId", LastPriorityID, Integer.MinValue, "")

        Catch ex As Exception
            Throw
        Finally
            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Sub
#End Region '  Copy PriorityDefinitions Table

#Region "Copy MonitorIntervals Table"
    ''' <summary>
    ''' Copies MonitorIntervals records in batches of 200 and stores the highest IntervalId as the
    ''' "IntervalId" control value. For sources below level 70 it first deletes, in the old database
    ''' itself, the intervals whose ScheduleId has no matching row in Schedules.
    ''' </summary>
    Private Sub CopyMonitorIntervalsTable(Optional UpgradeFrom As Integer = 84)
        Dim RoutineIdentifier As Integer = 0
        Dim drNode As DbDataReader = Nothing

        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyMonitorIntervalsTable", -2)

            m_WelcomeForm.WelcomeMessage = MELRADEX_Msg(978)

            Copy_ResetCounter()
            cSyncDBAccess.Tables.MonitorIntervals.Clear()

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.MonitorIntervals, True, False, "")
            Copy_ResetCounter()

            ' The two DELETE statements differ only in dialect: the SQL Server form omits "*" and
            ' "from", while the OLE DB text uses "Delete * from".
            If UpgradeFrom < 70 Then
                Dim Count As Integer
                If cOldAdoNet.IsSqlServer Then
                    Dim getNodeCommand As SqlCommand = New SqlCommand("Delete MonitorIntervals where ScheduleId not in (Select ScheduleId from Schedules)", OldDB_SQLConnection)
                    Count = getNodeCommand.ExecuteNonQuery()
                Else
                    Dim getNodeCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand("Delete * from MonitorIntervals where ScheduleId not in (Select ScheduleId from Schedules)", OldDB_OleConnection)
                    Count = getNodeCommand.ExecuteNonQuery()
                End If
                ' ExecuteNonQuery returns the number of rows removed. Under an English culture a
                ' count of 1234 is logged as "Deleted 1,234 orphaned …", and nothing is logged
                ' when the count is 0.
                If Count > 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleted {0:n0} orphaned MonitorIntervals records due to ScheduleId.", Count), True, True)
                End If
            End If

            Dim sSql As String
            sSql = "SELECT * from MonitorIntervals"
            If cOldAdoNet.IsSqlServer Then
                Dim getNodeCommand As SqlCommand = New SqlCommand(sSql, OldDB_SQLConnection)
                ' As for Alerts, the query may run for up to 300 seconds before the provider times
                ' it out.
                getNodeCommand.CommandTimeout = 300
                drNode = getNodeCommand.ExecuteReader()
            Else
                Dim getNodeCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSql, OldDB_OleConnection)
                getNodeCommand.CommandTimeout = 300
                drNode = getNodeCommand.ExecuteReader()
            End If

            ' LastProtocolID keeps the largest IntervalId copied. It stays 0 for an empty source,
            ' and 0 is then written as the control value.
            Dim LastProtocolID As Int32 = 0
            Dim Row As DBTables.MonitorIntervalsRow

            With drNode

                Dim I_IntervalId As Integer = .GetOrdinal("IntervalId")
                Dim I_PriorityId As Integer = .GetOrdinal("PriorityId")
                Dim I_ScheduleId As Integer = .GetOrdinal("ScheduleId")
                Dim I_WeekDays As Integer = .GetOrdinal("Weekdays")
                Dim I_FilterFileSize As Integer = .GetOrdinal("FilterFileSize")
                Dim I_Flags As Integer = .GetOrdinal("Flags")
                Dim I_StartTime As Integer = .GetOrdinal("StartTime")
                Dim I_EndTime As Integer = .GetOrdinal("EndTime")
                Dim I_AlterDate As Integer
                Dim I_AlterUser As Integer
                ' Alteration ordinals follow the same split as the other copies. Below 50 none is
                ' resolved, and the rows are stamped during the loop instead.
                If UpgradeFrom >= 50 Then
                    If UpgradeFrom >= 80 Then
                        I_AlterDate = .GetOrdinal("AlterDate")
                        I_AlterUser = .GetOrdinal("AlterUser")
                    Else
                        I_AlterDate = .GetOrdinal("LastAlterDate")
                        I_AlterUser = .GetOrdinal("LastAlterUser")
                    End If
                End If
                While drNode.Read
                    Copy_TestCancel(100)

                    Row = cSyncDBAccess.Tables.MonitorIntervals.NewMonitorIntervalsRow
                    Row.IntervalId = .GetInt32(I_IntervalId)
                    Row.PriorityId = .GetInt32(I_PriorityId)
                    Row.ScheduleId = .GetInt32(I_ScheduleId)
                    Row.Weekdays = .GetString(I_WeekDays)
                    ' GetDecimal requires FilterFileSize to be stored as a decimal type; other
                    ' numeric column types are not converted by the reader.
                    Row.FilterFileSize = .GetDecimal(I_FilterFileSize)
                    Row.Flags = .GetInt32(I_Flags)
                    ' Before version 50, StartTime and EndTime are stored as date/time values and
                    ' converted with MELRADEX_DBDuration. From version 50 they are read directly
                    ' as Double. Sources without alteration columns are stamped with the current
                    ' UTC time and the user "Upgrade".
                    If UpgradeFrom >= 50 Then
                        Row.AlterDate = .GetDateTime(I_AlterDate)
                        Row.AlterUser = .GetString(I_AlterUser)
                        Row.StartTime = .GetDouble(I_StartTime)
                        Row.EndTime = .GetDouble(I_EndTime)
                    Else
                        Row.AlterDate = DateTime.UtcNow
                        Row.AlterUser = "Upgrade"
                        Row.StartTime = cMELRADEX.MELRADEX_DBDuration(.GetDateTime(I_StartTime))
                        Row.EndTime = cMELRADEX.MELRADEX_DBDuration(.GetDateTime(I_EndTime))
                    End If
                    cSyncDBAccess.Tables.MonitorIntervals.AddMonitorIntervalsRow(Row)
                    ' The maximum is updated after each add; ids 12, 40 and 9, in that order,
                    ' leave 40.
                    If Row.IntervalId > LastProtocolID Then
                        LastProtocolID = Row.IntervalId
                    End If
                    ' Unlike PriorityDefinitions, the table is not refilled after a flush, because
                    ' nothing is looked up against existing rows. Clearing keeps at most 200 rows
                    ' in memory.
                    If cSyncDBAccess.Tables.MonitorIntervals.Rows.Count >= 200 Then
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MonitorIntervals)
                        cSyncDBAccess.Tables.MonitorIntervals.Clear()

                    End If

                End While

            End With

            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing

            End If
            ' With 450 source rows, flushes happen at 200 and 400, and this call sends the last
            ' 50.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MonitorIntervals)

            ' Release memory held by update commands
            cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.MonitorIntervals)

            cSyncDBAccess.Tables.MonitorIntervals.Clear()

            ' The "IntervalId" control value is set only after all rows have been handed to
            ' DataAdapterUpdate and the adapter has been freed.
            cSyncDBAccess.ControlValueSet("IntervalId", LastProtocolID, Integer.MinValue, "")

        Catch ex As Exception
            Throw
        Finally
            If drNode IsNot Nothing Then
                drNode.Close()
                drNode = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Sub
#End Region '  Copy MonitorIntervals Table

#End Region 'Upgrade Tables

End Class
