Imports System.Data.Common
Imports MELRADEXLicenseLib4
Imports SyncDBLib

' Names that the older (SPI) half of the utility uses. Message numbers follow the names where a
' name carries one; the others are ours, numbers beyond those the code names (the message
' catalogue is not in the repo, so any of them reads "Undefined Msg: N").

''' <summary>Alert texts by message number (SPI_Msg(SE.SPIAlertMsg3231) = SPI_Msg(3231)).</summary>
Friend Enum SE As Integer
    SPIAlertMsg921 = 921
    SPIAlertMsg3231 = 3231
    SPIAlertMsg3235 = 3235
    SPIAlertMsg3236 = 3236
    SPiUseNameCase3620 = 3620
    SPIAlertMsg5656 = 5656
    SPIAlertMsg6494 = 6494
    SPIAlertMsg6495 = 6495
End Enum

''' <summary>Progress and alert texts of the table copies.</summary>
Friend Enum st_UpgradeMsg As Integer
    Trans_Servers = 9001
    Trans_RelationRoots = 9002
    Alert_AgentRenamed = 9003
    Alert_NewAgentName = 9004
End Enum

''' <summary>Texts of the schema steps; SourceMsg_MERGEIN_CreateTable takes the table's name.</summary>
Friend Enum Msg As Integer
    SourceMsg_MERGEIN_CreateTable = 9005
End Enum

''' <summary>The key number of a stored string for UpgradeTranslations (Symmetric.TranslateFrom/To).</summary>
Friend Enum UpgradeStringTypes As Integer
    Password = 2
End Enum

' Settings of an FTP profile as the copy of an old FtpProfiles table names them (031
' MELRADEXSyncUtil.CopyFtpProfilesTable); the rows hold them as integers. The old access methods
' are those the old schema describes (0 = Internet settings, 2 and 3 = the two proxy
' forms); "None" and the plain connection are 0; ASENDProxy is numbered here.
Friend Enum FtpAccessMethods As Integer
    FTPMETHOD_DEFAULT = 0
    FTPMETHOD_FIREWALL1 = 2
    FTPMETHOD_FIREWALL2 = 3
End Enum

Friend Enum eProxyType As Integer
    NoProxy = 0
    ASENDProxy = 1
End Enum

Friend Enum FtpSecurityTypes As Integer
    NoSecurity = 0
End Enum

Friend Enum CertificateStoreTypes As Integer
    None = 0
End Enum

Friend Enum CertificateStoreNames As Integer
    None = 0
End Enum

Friend Enum TlsCipherSuites As Integer
    None = 0
End Enum

Friend Enum TlsProtocols As Integer
    None = 0
End Enum

Friend Class DBUtil
    Friend Enum eConnectionType As Integer
        Standard = 0
    End Enum
End Class

Partial Public Class MELRADEXSyncUtil
    ''' <summary>
    ''' The id of an archive rule as the current tables hold it (a Guid): a Guid read from the old
    ''' database as it is, an older integer id as the Guid whose first field is that number, so
    ''' that a rule and its intervals, copied apart, still meet.
    ''' </summary>
    Private Shared Function ArchiveRuleGuid(ByVal OldId As Object) As Guid
        If TypeOf OldId Is Guid Then Return CType(OldId, Guid)
        If TypeOf OldId Is String Then Return New Guid(CStr(OldId))
        Return New Guid(CInt(OldId), 0, 0, New Byte(7) {})
    End Function
End Class

' Members of the utility that its conversions and checks call: the new database's set-up and the
' copies of the control and schedule tables, which come first in every conversion.
Partial Public Class MELRADEXSyncUtil

    ''' <summary>
    ''' Gives the empty database that cAdoNet points at its tables and starting rows (SyncSQLDB's
    ''' schema, control values and priorities), then makes sure the default priorities are there.
    ''' CreateDefaults is True for a database created for use (ValidateDB) and False for the target
    ''' of a copy; both get the same starting rows, which the copies then replace. Returns True
    ''' once the database is set up. A Jet file's tables are not created: it throws NotSupportedException.
    ''' </summary>
    Private Function InitializeNewDB(ByVal CreateDefaults As Boolean) As Boolean
        Dim RoutineIdentifier As Integer
        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.InitializeNewDB", -2)
            If cAdoNet.IsJet Then Throw New NotSupportedException("A new Jet database's tables cannot be created: " & cAdoNet.JetPath)

            Dim UserId As String = ""
            Dim Password As String = ""
            If Len(cAdoNet.Register1) > 0 Then
                Using cLicense As New MELRADEXLicense(cMELRADEX)
                    UserId = MELRADEXCrypto.Symmetric.TranslateFrom(cAdoNet.Register1, 1)
                    Password = MELRADEXCrypto.Symmetric.TranslateFrom(cAdoNet.Register2, 2)
                End Using
            End If
            Dim SQLDB As New SyncSQLDBLib.SyncSQLDB(cMELRADEX, g_WPFThemes)
            SQLDB.CreateNewDatabase(cAdoNet.SQLServerName, cAdoNet.SQLDBName, m_NewDataSource, UserId, Password, Nothing)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, True)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions)
            SetDefaultPriorities()
            cSyncDBAccess.Tables.PriorityDefinitions.Clear()
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Function

    ''' <summary>
    ''' Copies the old database's control values (counters, options, lock folder) over the new
    ''' database's, except its version, which stays the current one. Version 3 databases keep them
    ''' in the older Control table, named by ItemCode.
    ''' </summary>
    Private Sub CopyControlTable(Optional ByVal UpgradeFrom As Integer = m_CurrentDBVersion)
        Dim RoutineIdentifier As Integer
        Dim Reader As DbDataReader = Nothing
        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyControlTable", -2)
            MELRADEX_CreateDBStatus("Copying MELRADEX_Control Table...")
            Copy_ResetCounter()
            Dim Control As DBTables.MELRADEX_ControlDataTable = cSyncDBAccess.Tables.MELRADEX_Control
            Control.Clear()
            cSyncDBAccess.DataAdapterInit(Control, True)
            cSyncDBAccess.DataAdapterFill(Control)

            Reader = OldTableReader(If(UpgradeFrom < 40, "SELECT * from Control", "SELECT * from MELRADEX_Control"))
            While Reader.Read
                Copy_TestCancel(100)
                Dim Row As DBTables.MELRADEX_ControlRow = Control.NewMELRADEX_ControlRow
                CopyColumnsByName(Reader, Row)
                If String.Equals(Row.ItemName, "DBVersion", StringComparison.OrdinalIgnoreCase) Then Continue While
                Dim Existing As DBTables.MELRADEX_ControlRow = Control.FindByItemName(Row.ItemName)
                If Existing IsNot Nothing Then
                    Existing.ItemArray = Row.ItemArray
                Else
                    Control.AddMELRADEX_ControlRow(Row)
                End If
            End While
            Reader.Close()
            Reader = Nothing

            cSyncDBAccess.DataAdapterUpdate(Control)
            cSyncDBAccess.DataAdapterFree(Control)
            Control.Clear()
        Finally
            If Reader IsNot Nothing Then Reader.Close()
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Sub

    ''' <summary>Copies the Schedules rows in batches of 200, column by column.</summary>
    Private Sub CopySchedulesTable(Optional ByVal UpgradeFrom As Integer = m_CurrentDBVersion)
        Dim RoutineIdentifier As Integer
        Dim Reader As DbDataReader = Nothing
        Try
            RoutineIdentifier = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopySchedulesTable", -2)
            MELRADEX_CreateDBStatus("Copying Schedules Table...")
            Copy_ResetCounter()
            Dim Schedules As DBTables.SchedulesDataTable = cSyncDBAccess.Tables.Schedules
            Schedules.Clear()
            cSyncDBAccess.DataAdapterInit(Schedules, True)

            Reader = OldTableReader("SELECT * from Schedules")
            While Reader.Read
                Copy_TestCancel(100)
                Dim Row As DBTables.SchedulesRow = Schedules.NewSchedulesRow
                CopyColumnsByName(Reader, Row)
                Schedules.AddSchedulesRow(Row)
                If Schedules.Rows.Count >= 200 Then
                    cSyncDBAccess.DataAdapterUpdate(Schedules)
                    Schedules.Clear()
                End If
            End While
            Reader.Close()
            Reader = Nothing

            cSyncDBAccess.DataAdapterUpdate(Schedules)
            cSyncDBAccess.DataAdapterFree(Schedules)
            Schedules.Clear()
        Finally
            If Reader IsNot Nothing Then Reader.Close()
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdentifier)
        End Try
    End Sub

    ''' <summary>A reader over the old database (the open SQL or OLE DB connection of the copy).</summary>
    Private Shared Function OldTableReader(ByVal SQL As String) As DbDataReader
        If OldDB_SQLConnection IsNot Nothing Then
            Return New SqlClient.SqlCommand(SQL, OldDB_SQLConnection) With {.CommandTimeout = 300}.ExecuteReader()
        End If
        Return New OleDb.OleDbCommand(SQL, OldDB_OleConnection) With {.CommandTimeout = 300}.ExecuteReader()
    End Function

    ''' <summary>
    ''' Fills a new row from the old row's columns of the same name (AlterDate and AlterUser from
    ''' LastAlterDate and LastAlterUser, ItemName from ItemCode, where the old tables name them so).
    ''' An old date/time where a duration in seconds is held now is converted as the other copies
    ''' do; a column the old table lacks gets its type's empty value.
    ''' </summary>
    Private Shared Sub CopyColumnsByName(ByVal Reader As DbDataReader, ByVal Row As DataRow)
        Dim Ordinals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To Reader.FieldCount - 1
            Ordinals(Reader.GetName(i)) = i
        Next
        For Each Col As DataColumn In Row.Table.Columns
            Dim Ord As Integer = -1
            If Not Ordinals.TryGetValue(Col.ColumnName, Ord) AndAlso
               Not Ordinals.TryGetValue("Last" & Col.ColumnName, Ord) AndAlso
               Not (Col.ColumnName = "ItemName" AndAlso Ordinals.TryGetValue("ItemCode", Ord)) Then
                Row(Col) = If(Col.DataType Is GetType(String), CObj(""), If(Col.DataType Is GetType(Date), CObj(#1/1/1900#), Activator.CreateInstance(Col.DataType)))
                Continue For
            End If
            Dim Value As Object = Reader.GetValue(Ord)
            If IsDBNull(Value) Then Continue For
            If Col.DataType Is GetType(Double) AndAlso TypeOf Value Is Date Then
                Value = cMELRADEX.MELRADEX_DBDuration(CDate(Value))
            ElseIf Col.DataType Is GetType(Guid) AndAlso Not TypeOf Value Is Guid Then
                Value = New Guid(CStr(Value))
            End If
            Row(Col) = Convert.ChangeType(Value, If(Col.DataType Is GetType(Guid), GetType(Object), Col.DataType))
        Next
    End Sub
End Class
