' Reconciles product licenses stored in the Licenses table, a license file and a hidden audit file
' with the servers and workflows in the sync database, and reports licensed, unlicensed,
' deactivated and expiring machines. GetLicenses holds a shared lock while it loads or imports the
' primary (PL) and temporary (TL) license XML. It can then call MarkServerRecords, which flags
' each server's product use and passes it to CountUsage to claim or clip license slots. It saves
' through SaveLicenseChanges and may open the license dialog. MachineList turns the results into
' messages. Collaborators live in Shared fields set by the latest constructor call, so all
' instances share them.
Imports SPILicenseLib4

Imports QuaroTo.MELRADEXServerItem
Imports Telerik.Windows.Controls
Imports PelneVex.MFTEnums

Public Class SyncLicense
    Implements IDisposable


    'The following source code defines the Class Module level constants.
    'The following source code defines the Class Module level variables.

    Private Const ModuleName As String = "SyncLicense"
    ''' <summary>
    ''' Created lazily by the cSPILicense property and disposed in Dispose; other members reach it
    ''' through that property, so they never see Nothing.
    ''' </summary>
    Private m_cSPILicense As SPILicense
    ''' <summary>
    ''' Shared by all instances; GetLicenses holds it while reading and writing license rows and
    ''' files, and releases it before showing the license dialog.
    ''' </summary>
    Private Shared m_LockLicAccess As New DorleTra.MELRADEXMutexTraced("m_LockLicAccess")

    ''' <summary>
    ''' The Shared fields below are assigned by the constructor, so constructing a second instance
    ''' replaces them for every instance.
    ''' </summary>
    Friend Shared cSyncCommon As SyncCommonLib.SyncCommon

    ''' <summary>
    ''' Replaced by GetLicenses when it is not re-entered from the dialog, and disposed and set to
    ''' Nothing by Dispose(False) on any instance.
    ''' </summary>
    Friend Shared cSyncDBAccess As SyncDBLib.SyncDBAccess

    Friend Shared ServiceSet As SPIComServiceSetLib.ComServiceSet

    ''' <summary>
    ''' When this is Nothing, MarkServerRecords builds its own server set from the database and
    ''' disposes it afterwards.
    ''' </summary>
    Friend Shared ServerSet As QuaroTo.MELRADEXServerSet
    ''' <summary>
    ''' Required when a user interface exists; the constructor builds a default only for
    ''' NoUserInterface runs.
    ''' </summary>
    Friend Shared g_WPFThemes As GalbeTec.WPFTheme

    ''' <summary>
    ''' Relayed from the server set's GettingServerInfo event while MarkServerRecords scans servers.
    ''' </summary>
    Public Event GettingServerInfo(ByVal ServerName As String)

    Public ReadOnly Property cSPILicense As SPILicense
        Get
            If m_cSPILicense Is Nothing Then
                ' Uses the shared SPICommonSource.cSPI, so the constructor must have set it first.
                m_cSPILicense = New SPILicense(SPICommonSource.cSPI)
                ' The returned summary is discarded; the SyncPlus lookup is performed only for its
                ' side effects inside the license object.
                Dim tSummary As SPILicense.SPI_LicenseSummary = m_cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SyncPlus)
            End If
            Return m_cSPILicense
        End Get
    End Property

    ''' <summary>
    ''' Loads the primary and temporary licenses, or imports them from files or LicenseString when
    ''' the database has no primary row. Recounts usage when UpdateServers is True and returns a
    ''' fresh database token in DBToken. Exceptions are caught here and their text is appended to
    ''' LicMsgs instead of propagating, so callers read LicMsgs to learn of failures. JetPath,
    ''' SQLServerName, SQLFailServer, SQLDBName, Register1 and Register2 are not read in this body.
    ''' </summary>
    Public Sub GetLicenses(ByVal ForceScan As Boolean, ByVal DisplayLicenses As Boolean, ByVal JetPath As String, ByVal SQLServerName As String, ByVal SQLFailServer As String, ByVal SQLDBName As String, ByVal Register1 As String, ByVal Register2 As String, ByRef DBToken As Integer, ByVal UpdateServers As Boolean, Optional ByVal ParentForm As System.Windows.Window = Nothing, Optional ByVal LicenseString As String = "", Optional ByRef LicMsgs As String = "")
        Const _RtnName As String = "GetLicenses"
        ' A Static local keeps its value between calls on the same instance. It is True only while
        ' the license dialog opened below is showing, so calls made from that dialog keep the
        ' current database object, skip a second dialog and force a server scan when a user
        ' interface exists.
        Static m_GettingLicensesFromDialog As Boolean
        Dim _Rtn As Integer
        Dim bGotUpdates As Boolean
        Dim DoNeedDialog As Boolean
        Dim ProductId As DorleTra.MELRADEXCommon.ProductIds
        Dim LicenseFolder As String
        Dim LicFileName As String
        Dim TempLicString As String
        Dim tNumActivated As Integer
        Dim tNumNeedActivation As Integer

        Dim bGotMutex As Boolean = False
        Try
            ' The pushed trace entry is popped in Finally, whichever path the method takes.
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)

            ' bGotMutex is set right after acquiring the lock, so Finally releases only a lock
            ' that is actually held.
            m_LockLicAccess.WaitOne()
            bGotMutex = True

            DoNeedDialog = DisplayLicenses

            ' LicMsgs is ByRef; clearing it means the caller sees only messages from this call.
            LicMsgs = ""

            ' Outside a dialog call, the shared database object is discarded and rebuilt so that
            ' the Licenses table is read fresh. Inside a dialog call it is kept unless its Tables
            ' were dropped.
            If Not m_GettingLicensesFromDialog OrElse (cSyncDBAccess IsNot Nothing AndAlso cSyncDBAccess.Tables Is Nothing) Then
                cSyncDBAccess.Dispose()
                cSyncDBAccess = Nothing
            End If


            If cSyncDBAccess Is Nothing Then
                ' The Licenses adapter must be initialised before the fill below can load rows.
                cSyncDBAccess = New SyncDBLib.SyncDBAccess(SPICommonSource.cSPI, cSyncCommon.cADONet)
                cSyncDBAccess.SetAdoNet(cSyncCommon.cADONet)
                cSyncDBAccess.Tables = New SyncDBLib.DBTables
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Licenses, True)
            End If

            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Licenses)

            ' Serial PL holds the primary license XML and TL the temporary license XML; either row
            ' may be missing on a new database.
            Dim LicRow As SyncDBLib.DBTables.LicensesRow = cSyncDBAccess.Tables.Licenses.FindBySerial("PL")
            Dim TempLicRow As SyncDBLib.DBTables.LicensesRow = cSyncDBAccess.Tables.Licenses.FindBySerial("TL")

            LicFileName = "SPILicense.lic"

            ' Import path: taken when the database has no primary row, or when a caller supplies
            ' LicenseString, which then replaces the stored primary license.
            If LicRow Is Nothing OrElse Len(LicenseString) > 0 Then

                LicenseFolder = SPICommonSource.cSPI.SharedDataFolderForProductVersion

                'Used for Migrate Wizard's response to license verification
                If Len(LicenseString) = 0 Then
                    ' Text that does not start with an XML declaration is re-read as UTF-16, which
                    ' covers license files saved in that encoding without a byte order mark.
                    If System.IO.File.Exists(LicenseFolder & LicFileName) Then
                        LicenseString = System.IO.File.ReadAllText(LicenseFolder & LicFileName)
                        If Not LicenseString.StartsWith("<?") Then
                            LicenseString = System.IO.File.ReadAllText(LicenseFolder & LicFileName, New System.Text.UnicodeEncoding)
                        End If
                    End If

                    ' A trial license file in the application folder is the last fallback; without
                    ' it the import stops with an exception whose text ends up in LicMsgs.
                    If Len(LicenseString) = 0 Then
                        Dim TrialLicFile As String = "SPITrialLicense.lic"

                        If Not System.IO.File.Exists(AppPath & TrialLicFile) Then
                            Throw New ApplicationException("No licensing information is present. ")
                        Else
                            LicenseString = System.IO.File.ReadAllText(AppPath & TrialLicFile)
                            If Not LicenseString.StartsWith("<?") Then
                                LicenseString = System.IO.File.ReadAllText(AppPath & TrialLicFile, New System.Text.UnicodeEncoding)
                            End If
                        End If
                    End If

                End If 'If Len(LicenseString) = 0

                ' A new row stays Detached until AddLicensesRow is called, which is why the
                ' RowState check below decides whether to add it.
                If LicRow Is Nothing Then
                    LicRow = cSyncDBAccess.Tables.Licenses.NewLicensesRow
                    LicRow.Serial = "PL"
                End If
                LicRow.Flags = 0
                LicRow.AlterDate = Date.UtcNow
                LicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                LicRow.License = LicenseString
                If LicRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.Licenses.AddLicensesRow(LicRow)

                ' False loads the text as the primary license; the temporary license is built
                ' separately below.
                cSPILicense.LoadLicenseString(LicenseString, False)


                TempLicString = ""
                If TempLicRow IsNot Nothing Then
                    TempLicString = TempLicRow.License
                End If

                ' When there is no TL row, the hidden audit file supplies the temporary license,
                ' so temporary activations survive a database that has lost its TL row.
                If Len(TempLicString) = 0 AndAlso System.IO.File.Exists(AuditPath & AuditFileName) Then
                    TempLicString = System.IO.File.ReadAllText(AuditPath & AuditFileName)
                    If Not TempLicString.StartsWith("<?") Then
                        TempLicString = System.IO.File.ReadAllText(AuditPath & AuditFileName, New System.Text.UnicodeEncoding)
                    End If

                End If

                ' Builds the temporary license store from the text, which may be empty;
                ' TempLicenseXML then serialises it back for saving.
                cSPILicense.CreateTempLicenseDB(TempLicString)

                TempLicString = cSPILicense.TempLicenseXML()

                If TempLicRow Is Nothing Then
                    TempLicRow = cSyncDBAccess.Tables.Licenses.NewLicensesRow
                    TempLicRow.Serial = "TL"
                End If
                TempLicRow.Flags = 0
                TempLicRow.AlterDate = Date.UtcNow
                TempLicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                TempLicRow.License = TempLicString
                If TempLicRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.Licenses.AddLicensesRow(TempLicRow)

                ' Writes both the PL and TL rows in one adapter update before the files are
                ' rewritten.
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Licenses)

                If Not System.IO.Directory.Exists(LicenseFolder) Then
                    System.IO.Directory.CreateDirectory(LicenseFolder)
                End If

                ' The old file is deleted first and then written with a UTF-8 encoder that emits a
                ' byte order mark and throws on invalid characters, so the file is replaced
                ' outright.
                If System.IO.File.Exists(LicenseFolder & LicFileName) Then
                    System.IO.File.Delete(LicenseFolder & LicFileName)
                End If


                System.IO.File.WriteAllText(LicenseFolder & LicFileName, LicenseString, New System.Text.UTF8Encoding(True, True))

                ' The audit file carries the Hidden and System attributes, and .NET refuses to
                ' overwrite a hidden file with WriteAllText, so it is deleted before each write.
                If System.IO.File.Exists(AuditPath & AuditFileName) Then
                    System.IO.File.Delete(AuditPath & AuditFileName)
                End If

                System.IO.File.WriteAllText(AuditPath & AuditFileName, TempLicString, New System.Text.UTF8Encoding(True, True))
                System.IO.File.SetAttributes(AuditPath & AuditFileName, System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System)

                ' Marks that licenses were imported; this skips the database reload below and
                ' makes GetLicenses call SaveLicenseChanges later.
                bGotUpdates = True

            End If

            ' Normal path: both rows must exist. The primary license is loaded first and the
            ' temporary license second, with True marking it as temporary.
            If Not bGotUpdates Then
                If LicRow Is Nothing Then
                    Throw New ApplicationException("No licensing information is present. ")
                End If
                cSPILicense.LoadLicenseString(LicRow.License, False)
                If TempLicRow Is Nothing Then
                    Throw New ApplicationException("No temporary licensing information is present. ")
                End If
                cSPILicense.LoadLicenseString(TempLicRow.License, True)

            End If

            If SPICommonSource.cSPI.cSPILog.LogIsActive Then
                SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("--> LicensedOrgId={0}, LicensedOrgName={1}", cSPILicense.LicensedOrgId, cSPILicense.LicensedOrgName), True)
            End If

            ' Each zero increment leaves Servers unchanged. It only runs the LicenseSummary lookup
            ' for the related products listed, and only when the suite product allows activation.
            If cSPILicense.ProductsAllowingActivation.Contains(DorleTra.MELRADEXCommon.ProductIds.SyncPlus) Then
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.ArchiveSourcePlus)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.ComAgentPlus)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.LockingPlus)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SyncSQLDriver)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SureSyncEndpointSource)
                    .Servers += 0
                End With

            End If

            If cSPILicense.ProductsAllowingActivation.Contains(DorleTra.MELRADEXCommon.ProductIds.SQLProtectSuite) Then
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SQLProtectMigrate)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SQLProtectMonitor)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SQLProtectSourceControl)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SQLProtectSync)
                    .Servers += 0
                End With
                With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SQLProtectSecureCopy)
                    .Servers += 0
                End With
            End If

            ' Products that do not use the servers table get their usage computed from activations
            ' instead of by MarkServerRecords; per UsesServersTable, SyncSQLDriver is the only
            ' such product.
            For Each ProductId In cSPILicense.LicenseSummaries.Keys
                If Not UsesServersTable(ProductId) Then
                    cSPILicense.ComputeUsageFromActivations(ProductId)
                End If
            Next

            If SPICommonSource.cSPI.cSPILog.LogIsActive Then
                SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("UpdateServers={0}, ForceScan={1}, NeedDialog={2}, Displaying={3}, NoUserInterface={4}", UpdateServers, ForceScan, DoNeedDialog, m_GettingLicensesFromDialog, SPICommonSource.cSPI.NoUserInterface))
            End If

            If UpdateServers Then
                ' Forces a full scan when the caller asks for one, or when a dialog is or will be
                ' shown and a user interface exists. Otherwise MarkServerRecords skips its work if
                ' no tracked table changed since the last scan.
                MarkServerRecords(LicMsgs, ForceScan OrElse ((DoNeedDialog OrElse m_GettingLicensesFromDialog) AndAlso Not SPICommonSource.cSPI.NoUserInterface))
            End If

            If bGotUpdates OrElse DoNeedDialog Then
                ' ForceWrite True rewrites the primary row and the files. RefreshLicenses False
                ' keeps the in-memory rows just updated instead of refilling them from the
                ' database.
                SaveLicenseChanges(tNumActivated, tNumNeedActivation, True, False)
            End If

            ' Increments the Token control value by one and returns it; callers such as
            ' VerifyLicense pass it to WaitForToken.
            DBToken = cSyncDBAccess.ControlNumIncrement("Token", 1)

            SPICommonSource.cSPI.cSPILog.InsertMsg("DBToken = " & DBToken)

            ' Exit Sub still runs Finally, which releases the lock. Re-entrant calls from the
            ' dialog stop here, so only one dialog is open at a time.
            If SPICommonSource.cSPI.NoUserInterface OrElse m_GettingLicensesFromDialog Then Exit Sub


            If DoNeedDialog Then

                ' The lock is released before the modal dialog so that calls it makes back into
                ' GetLicenses can acquire it. Clearing bGotMutex stops Finally from releasing the
                ' lock a second time.
                m_LockLicAccess.ReleaseMutex()
                bGotMutex = False

                Dim dlgLic As New LicenseForm
                Try
                    m_GettingLicensesFromDialog = True
                    dlgLic.DisplayLicenses6(Me, LicMsgs, ParentForm)
                    ' The dialog has already shown these messages, so they are cleared for the
                    ' caller.
                    LicMsgs = ""
                Catch ex As Exception
                    Throw
                Finally
                    dlgLic = Nothing
                    ' Reset in Finally so that a failing dialog does not leave later calls treated
                    ' as dialog calls.
                    m_GettingLicensesFromDialog = False
                End Try

            ElseIf Len(LicMsgs) > 0 Then
                ' When no dialog is shown, any messages gathered by MarkServerRecords are
                ' displayed as an alert.
                g_WPFThemes.DisplayAlert(LicMsgs, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
            End If
        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            ' Appends the exception text on a new line so that earlier messages stay in LicMsgs.
            LicMsgs = LicMsgs & vbCrLf & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
            If bGotMutex Then
                m_LockLicAccess.ReleaseMutex()
                bGotMutex = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores the shared collaborators and checks that a theme exists when there is a user
    ''' interface. It then creates the database access object and forces creation of the license
    ''' object. Any failure is logged and rethrown, so a half-built instance is not returned.
    ''' </summary>
    Public Sub New(ByVal clsSPI As DorleTra.MELRADEXCommon, ByVal clsSyncCommon As SyncCommonLib.SyncCommon, ByVal clsServiceSet As SPIComServiceSetLib.ComServiceSet, ByVal clsServerSet As QuaroTo.MELRADEXServerSet, ByVal ThemesClass As GalbeTec.WPFTheme)

        Const _RtnName As String = "New"
        Dim _Rtn As Integer
        Try

            ' Set before tracing starts, because SPI_RoutinePush and every other member go through
            ' SPICommonSource.cSPI.
            SPICommonSource.cSPI = clsSPI

            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)
            SPICommonSource.cSPI.TraceDLLVersion()

            MELRADEX_MsgToken(-2566561341408069056L, True)

            cSyncCommon = clsSyncCommon
            ServiceSet = clsServiceSet
            ServerSet = clsServerSet
            g_WPFThemes = ThemesClass

            ' Non-interactive runs get a theme built on the current WPF application; interactive
            ' runs must supply one.
            If g_WPFThemes Is Nothing Then
                If SPICommonSource.cSPI.NoUserInterface Then
                    g_WPFThemes = New GalbeTec.WPFTheme(SPICommonSource.cSPI, System.Windows.Application.Current, "")
                Else
                    Throw New ApplicationException("A GalbeTec.WPFTheme reference is required by SyncLicense when there is a user interface. ")
                End If
            End If

            MELRADEX_MsgToken(-2566561341408069056L, True)

            cSyncDBAccess = New SyncDBLib.SyncDBAccess(clsSPI, cSyncCommon.cADONet)

            ' Tables is created here if the new object has none, so later members can read
            ' Tables.Licenses.
            If cSyncDBAccess.Tables Is Nothing Then cSyncDBAccess.Tables = New SyncDBLib.DBTables

            ' Reading the property creates the SPILicense object now rather than on first use.
            Dim tLicense As SPILicense = cSPILicense

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            Throw
        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try

    End Sub


    ''' <summary>
    ''' Recomputes each server's product use and licensed use, then the per-product usage counts,
    ''' and writes the server records back. Unless ForceScan is True, it first compares the newest
    ''' change dates of four tables with the LastMSR control value and returns early when nothing
    ''' has changed. Problems with machines are appended to InvalidMsg. Exceptions are reported
    ''' through DebugNotify rather than thrown.
    ''' </summary>
    Private Sub MarkServerRecords(ByRef InvalidMsg As String, ByVal ForceScan As Boolean)

        Const _RtnName As String = "MarkServerRecords"
        Dim _Rtn As Integer

        Dim bDBOpen As Boolean
        Dim tDbTables As New SyncDBLib.DBTables
        Dim RootRows() As SyncDBLib.DBTables.RootPathsRow
        Dim AgentItem As SPIComServiceSetLib.ComServiceItem
        Dim LastMSRThisRun As Date
        Dim Cell As Object
        Dim bResetDbTables As Boolean
        Dim bLicenseChanged As Boolean
        Dim bFoundLicensedServer As Boolean
        Dim ComputerList As String
        Dim ServerSetForThread As QuaroTo.MELRADEXServerSet = Nothing
        Dim ActiveMachine As SPILicense.SPI_ActiveMachine
        Dim SchedulerServerList As List(Of Integer)
        Dim ActivationProducts As List(Of DorleTra.MELRADEXCommon.ProductIds)
        Dim tNumActivated As Integer
        Dim tNumNeedActivation As Integer

        Try
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)

            ' bDBOpen reports whether this call opened the connection, so Finally closes only a
            ' connection opened here.
            cSyncCommon.cADONet.OpenDatabase("", bDBOpen, True)

            If Not ForceScan Then
                'Determine if any tables have been changed
                LastMSRThisRun = #1/1/1900#
                ' LastMSR defaults to the 1/1/1900 sentinel, so a database that has never been
                ' scanned always scans.
                LastMSRThisRun = cSyncDBAccess.ControlValueGet("LastMSR", LastMSRThisRun)
                Cell = Nothing
                cSyncDBAccess.cADONet.ExecuteCmd("Select Max(AlterDate) from RootPaths", CommandType.Text, 600, Nothing, Nothing, Cell, True)
                ' A missing or null maximum, as from an empty table, forces a scan, as does any
                ' row changed after the last scan.
                If Cell Is Nothing OrElse IsDBNull(Cell) OrElse CDate(Cell) > LastMSRThisRun Then
                    ForceScan = True
                End If
            End If


            If Not ForceScan Then
                'Determine if any tables have been changed
                Cell = Nothing
                ' Servers is compared by DateChecked rather than by AlterDate.
                cSyncDBAccess.cADONet.ExecuteCmd("Select Max(DateChecked) from Servers", CommandType.Text, 600, Nothing, Nothing, Cell, True)

                If Cell Is Nothing OrElse IsDBNull(Cell) OrElse CDate(Cell) > LastMSRThisRun Then
                    ForceScan = True
                End If
            End If

            If Not ForceScan Then
                'Determine if any tables have been changed
                Cell = Nothing
                cSyncDBAccess.cADONet.ExecuteCmd("Select Max(AlterDate) from RelationRules", CommandType.Text, 600, Nothing, Nothing, Cell, True)
                If Cell Is Nothing OrElse IsDBNull(Cell) OrElse CDate(Cell) > LastMSRThisRun Then
                    ForceScan = True
                End If
            End If

            If Not ForceScan Then
                'Determine if any tables have been changed
                Cell = Nothing
                cSyncDBAccess.cADONet.ExecuteCmd("Select Max(AlterDate) from Schedules", CommandType.Text, 600, Nothing, Nothing, Cell, True)
                If Cell Is Nothing OrElse IsDBNull(Cell) OrElse CDate(Cell) > LastMSRThisRun Then
                    ForceScan = True
                End If
            End If

            If Not ForceScan Then
                ' No tracked table changed, so the previous results stand; Finally still closes
                ' the database and pops the trace entry.
                Exit Sub
            End If

            ' Constraints are off because each table is filled independently with Select *, and
            ' rows may refer to related rows that are not loaded.
            tDbTables.EnforceConstraints = False
            cSyncDBAccess.cADONet.FillDataTable("Select * from DesktopFolders", True, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tDbTables.DesktopFolders)
            cSyncDBAccess.cADONet.FillDataTable("Select * from Schedules", True, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tDbTables.Schedules)
            cSyncDBAccess.cADONet.FillDataTable("Select * from RelationRoots", True, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tDbTables.RelationRoots)
            cSyncDBAccess.cADONet.FillDataTable("Select * from JobDefinitions", True, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tDbTables.JobDefinitions)
            cSyncDBAccess.cADONet.FillDataTable("Select * from RootPaths", True, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tDbTables.RootPaths)
            cSyncDBAccess.cADONet.FillDataTable("Select * from RelationRules", True, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tDbTables.RelationRules)
            cSyncDBAccess.cADONet.FillDataTable("Select * from RelationRulePaths", True, Nothing, CommandType.Text, 600, Nothing, Nothing, False, tDbTables.RelationRulePaths)

            ' If the shared object has no Tables, this snapshot is lent to it for the scan and
            ' taken back in Finally.
            If cSyncDBAccess.Tables Is Nothing Then
                cSyncDBAccess.Tables = tDbTables
                bResetDbTables = True
            End If


            ' The shared server set is used when present; otherwise one is built from the database
            ' here and disposed in Finally.
            ServerSetForThread = ServerSet
            If ServerSetForThread Is Nothing Then
                ServerSetForThread = New QuaroTo.MELRADEXServerSet(SPICommonSource.cSPI, ServiceSet, cSyncDBAccess.cADONet)
                ServerSetForThread.InitializeFromDatabase()
            End If

            ' The handlers are removed in Finally, so a shared server set does not keep calling
            ' into this instance.
            AddHandler ServerSetForThread.ServerSet_LogEvent, AddressOf ServerSet_ServerSet_LogEvent
            AddHandler ServerSetForThread.GettingServerInfo, AddressOf ServerSet_GettingServerInfo

            ' Ids of the servers flagged as running the scheduler; used below to tell
            ' scheduler-only workflows apart from agent workflows.
            SchedulerServerList = (From s In ServerSetForThread.Servers
                Where s.RunsScheduler
                Select s.ServerId).ToList()

            ' Read once here, for the local server check near the end.
            ActivationProducts = cSPILicense.ProductsAllowingActivation

            For Each ServerItem As QuaroTo.MELRADEXServerItem In ServerSetForThread.Servers
                ' For a server whose type is not yet determined, the first root path whose agent
                ' resolves to a service item passes that item to UseServer. An agent id that is
                ' not in the server set means the local service item.
                If ServerItem.ServerType = PelneVex.WinAPIs.SV_101_TYPES.None Then
                    If ForceScan Then
                        'Find the agent from the RootPaths table
                        RootRows = tDbTables.RootPaths.Select("ServerId=" & ServerItem.ServerId)
                        For cCtr As Integer = 0 To RootRows.Length - 1
                            Dim tRootRow As SyncDBLib.DBTables.RootPathsRow = RootRows(cCtr)
                            'Find the service item found from the RootPaths table
                            AgentItem = Nothing
                            Dim tServerItem As QuaroTo.MELRADEXServerItem = ServerSetForThread(tRootRow.AgentId)
                            If tServerItem Is Nothing Then
                                AgentItem = ServiceSet.LocalServiceItem
                            Else
                                AgentItem = ServiceSet.FindServiceByComputerName(tServerItem.ServerName)
                            End If
                            If Not AgentItem Is Nothing Then
                                ServerItem.UseServer(AgentItem)
                                Exit For
                            End If
                        Next
                    End If
                End If

                'Clear the licensed use and product use information
                ServerItem.Flags = ServerItem.Flags And Not (QuaroTo.MELRADEXServerItem.ServersFlags.ClippedLicense Or QuaroTo.MELRADEXServerItem.ServersFlags.Workstation)

                ' ClippedLicense and Workstation were cleared just above so that each scan sets
                ' them afresh; Workstation is set back only for non-servers.
                If Not ServerItem.IsServer Then
                    ServerItem.Flags = ServerItem.Flags Or (QuaroTo.MELRADEXServerItem.ServersFlags.Workstation)
                End If

                ' LicensedUse is rebuilt from activations in the loops below. ProductUse loses
                ' only the flags recomputed in this method, and its MigratePro, ComAgent and
                ' SyncEndpoint bits are kept.
                ServerItem.LicensedUse = 0
                ServerItem.ProductUse = ServerItem.ProductUse And Not (QuaroTo.MELRADEXServerItem.ProductFlags.SureSync Or QuaroTo.MELRADEXServerItem.ProductFlags.ArchiveSource Or QuaroTo.MELRADEXServerItem.ProductFlags.SQLProtect Or QuaroTo.MELRADEXServerItem.ProductFlags.Locking Or QuaroTo.MELRADEXServerItem.ProductFlags.LazySync)

                'Count workflows
                ServerItem.RootRefCount = (From rp In tDbTables.RootPaths
                                           Join rr In tDbTables.RelationRoots On rp.RelationId Equals rr.RelationId
                                           Where rp.ServerId = ServerItem.ServerId AndAlso (rr.Flags And SyncDBLib.DBTables.RelationRootsRow.RelationRootFlags.TemporarilySkipped) = 0
                                           Select rp.ServerId).Count()

                ' RootRefCount counts this server's root paths whose relation is not
                ' TemporarilySkipped. For example, three paths with one in a skipped relation give
                ' 2, and any count above zero marks SureSync use.
                If ServerItem.RootRefCount > 0 Then
                    ServerItem.ProductUse = ServerItem.ProductUse Or QuaroTo.MELRADEXServerItem.ProductFlags.SureSync
                End If

            Next

            ' First pass over temporary activations: a machine no longer in the server set, or one
            ' with no active root path, has its counts zeroed and its summary marked for saving.
            For Each LicRec As KeyValuePair(Of DorleTra.MELRADEXCommon.ProductIds, SPILicense.SPI_LicenseSummary) In cSPILicense.LicenseSummaries
                Dim LicSummary As SPILicense.SPI_LicenseSummary = LicRec.Value
                'Handle any workstations associated with a local server defined via literal name
                If UsesServersTable(LicRec.Key) Then
                    If LicSummary.ActiveMachines IsNot Nothing Then
                        For Each ActiveMachine In LicSummary.ActiveMachines.Values
                            Dim WorkstationServer As QuaroTo.MELRADEXServerItem = Nothing
                            If ActiveMachine.FromTempLicense Then

                                WorkstationServer = ServerSetForThread.FindServer(ActiveMachine.ComputerName)
                                If WorkstationServer Is Nothing Then
                                    ActiveMachine.ServerCount = 0
                                    ActiveMachine.WorkstationCount = 0
                                    LicSummary.UpdatePending = True
                                    bLicenseChanged = True
                                Else
                                    ' FirstOrDefault over a sequence of True values yields False
                                    ' when no row matches.
                                    bFoundLicensedServer = (From rp In tDbTables.RootPaths
                                        Join rr In tDbTables.RelationRoots On rp.RelationId Equals rr.RelationId
                                        Where rp.ServerId = WorkstationServer.ServerId AndAlso (rr.Flags And SyncDBLib.DBTables.RelationRootsRow.RelationRootFlags.TemporarilySkipped) = 0
                                        Select True).FirstOrDefault
                                    If Not bFoundLicensedServer Then
                                        ActiveMachine.ServerCount = 0
                                        ActiveMachine.WorkstationCount = 0
                                        LicSummary.UpdatePending = True
                                        bLicenseChanged = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                    LicSummary = Nothing
                End If
            Next

            ' Zeroed activations are saved before the recount below.
            If bLicenseChanged Then
                SaveLicenseChanges(tNumActivated, tNumNeedActivation, True, False)
            End If

            ' Second pass rebuilds UsedServers, UsedWrksta and UsedUndetermined from zero, using
            ' only activated machines, meaning those with a non-empty ActivationId.
            For Each LicRec As KeyValuePair(Of DorleTra.MELRADEXCommon.ProductIds, SPILicense.SPI_LicenseSummary) In cSPILicense.LicenseSummaries
                Dim LicSummary As SPILicense.SPI_LicenseSummary = LicRec.Value
                LicSummary.UsedServers = 0
                LicSummary.UsedWrksta = 0
                LicSummary.UsedUndetermined = 0
                If LicSummary.ActiveMachines IsNot Nothing Then
                    For Each ActiveMachine In LicSummary.ActiveMachines.Values
                        If ActiveMachine.ActivationId <> Guid.Empty Then

                            ' Machines zeroed by the first pass hold no slot and are skipped.
                            If ActiveMachine.ServerCount = 0 AndAlso ActiveMachine.WorkstationCount = 0 Then
                                Continue For
                            End If

                            'Otherwise, check for the machine in the server table
                            If ActiveMachine.FromPrimaryLicense AndAlso Not ActiveMachine.IsLicensed Then
                                ' A machine in the primary license that is not licensed is treated
                                ' as deactivated; it is logged and skipped without being counted.
                                If SPICommonSource.cSPI.cSPILog.LogIsActive Then
                                    SPICommonSource.cSPI.cSPILog.InsertMsg(String.Format("Excluding deactivated machine={0} for {1}", ActiveMachine.ComputerName, LicRec.Key.ToString))
                                End If
                                Continue For
                            End If

                            ' An activation whose computer is not in the server set adds nothing
                            ' to the used counts.
                            Dim ThisServer As QuaroTo.MELRADEXServerItem = ServerSetForThread.FindServer(ActiveMachine.ComputerName)
                            If ThisServer IsNot Nothing Then
                                'Move the count between server and workstation when the host type differs from the activation
                                If ThisServer.ServerType <> PelneVex.WinAPIs.SV_101_TYPES.None AndAlso LicRec.Key <> DorleTra.MELRADEXCommon.ProductIds.SureSyncDesktop AndAlso LicRec.Key <> DorleTra.MELRADEXCommon.ProductIds.SQLServerProtect AndAlso LicRec.Key <> DorleTra.MELRADEXCommon.ProductIds.SureSyncEndpointTarget AndAlso LicRec.Key <> DorleTra.MELRADEXCommon.ProductIds.SureSyncEndpointSource Then
                                    If ThisServer.IsServer Then
                                        If ActiveMachine.WorkstationCount > 0 Then
                                            ActiveMachine.ServerCount = 1
                                            ActiveMachine.WorkstationCount = 0
                                            ActiveMachine.FromTempLicense = True
                                            LicSummary.UpdatePending = True
                                        End If
                                    Else
                                        If ActiveMachine.ServerCount > 0 Then
                                            ActiveMachine.WorkstationCount = 1
                                            ActiveMachine.ServerCount = 0
                                            ActiveMachine.FromTempLicense = True
                                            LicSummary.UpdatePending = True
                                        End If
                                    End If
                                End If
                                ' ServerCount is always added here; the workstation count below
                                ' has extra conditions.
                                LicSummary.UsedServers += ActiveMachine.ServerCount

                                'Only count the local SureSync Client machine's workstation count if the workstation is licensed as an agent
                                If ActiveMachine.FromPrimaryLicense OrElse LicRec.Key <> DorleTra.MELRADEXCommon.ProductIds.SyncPlus OrElse ActiveMachine.ComputerName.ToUpperInvariant = DorleTra.MachineName.LocalMachine.ComputerNameUpper Then
                                    ' For SyncPlus, only primary-license activations and the local
                                    ' machine add to UsedWrksta; other products add every
                                    ' workstation count.
                                    LicSummary.UsedWrksta += ActiveMachine.WorkstationCount
                                End If

                                ' Missing hardware identifiers are copied from the server record
                                ' in upper case, and the change is saved through the temporary
                                ' license.
                                If Len(ActiveMachine.NICMAC) = 0 AndAlso Len(ThisServer.NICMAC) > 0 Then
                                    ActiveMachine.NICMAC = ThisServer.NICMAC.ToUpperInvariant
                                    ActiveMachine.FromTempLicense = True
                                    LicSummary.UpdatePending = True
                                End If

                                If Len(ActiveMachine.SID) = 0 AndAlso Len(ThisServer.SID) > 0 Then
                                    ActiveMachine.SID = ThisServer.SID.ToUpperInvariant
                                    ActiveMachine.FromTempLicense = True
                                    LicSummary.UpdatePending = True
                                End If
                                'clear expiration if all licenses for a product are available

                                If LicSummary.UsedServers <= LicSummary.Servers - LicSummary.TempServers Then
                                    ' The summary expiration is cleared while used servers fit
                                    ' within the non-temporary licenses. For example, Servers 5
                                    ' and TempServers 2 allow up to 3 used servers before the
                                    ' expiration stays set.
                                    LicSummary.Expiration = #1/1/1900#
                                End If

                                ' The 1/1/1900 sentinel means no expiry; otherwise the
                                ' activation's expiry must still be in the future for the product
                                ' flag to be set.
                                If ActiveMachine.Expiration <= #1/1/1900# OrElse Date.UtcNow < ActiveMachine.Expiration Then
                                    'Set the product use flag for this product if the ActiveMachine is from the primary license.
                                    If ActiveMachine.FromPrimaryLicense Then

                                        ' Maps the product to its LicensedUse flag; products not
                                        ' listed add no flag. The licensed flags are then also
                                        ' recorded as product use.
                                        Select Case LicRec.Key
                                            Case DorleTra.MELRADEXCommon.ProductIds.MigratePlus
                                                ThisServer.LicensedUse = ThisServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.MigratePro
                                            Case DorleTra.MELRADEXCommon.ProductIds.ArchiveSourcePlus
                                                ThisServer.LicensedUse = ThisServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.ArchiveSource
                                            Case DorleTra.MELRADEXCommon.ProductIds.ComAgentPlus
                                                ThisServer.LicensedUse = ThisServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.ComAgent
                                            Case DorleTra.MELRADEXCommon.ProductIds.SyncPlus
                                                ThisServer.LicensedUse = ThisServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.SureSync
                                            Case DorleTra.MELRADEXCommon.ProductIds.LockingPlus
                                                ThisServer.LicensedUse = ThisServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.Locking
                                            Case DorleTra.MELRADEXCommon.ProductIds.SQLServerProtect
                                                ThisServer.LicensedUse = ThisServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.SQLProtect
                                            Case DorleTra.MELRADEXCommon.ProductIds.SureSyncEndpointSource
                                                ThisServer.LicensedUse = ThisServer.LicensedUse Or QuaroTo.MELRADEXServerItem.ProductFlags.SyncEndpoint
                                        End Select

                                        ThisServer.ProductUse = ThisServer.ProductUse Or ThisServer.LicensedUse
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                LicSummary = Nothing
            Next


            'Mark the agents used by scheduled jobs
            For Each Sched As SyncDBLib.DBTables.SchedulesRow In tDbTables.Schedules.Rows
                ' Recurring schedules of type 1 mark every agent of their jobs' root paths as
                ' using LazySync; LocalBest also adds Locking.
                If Sched.ScheduleType = 1 AndAlso (Sched.Flags And SyncDBLib.DBTables.SchedulesRow.ScheduleFlags.OneTime) = 0 Then
                    Dim JobRows() As SyncDBLib.DBTables.JobDefinitionsRow = tDbTables.JobDefinitions.Select("ScheduleId=" & Sched.ScheduleId)
                    For JobNum As Integer = 0 To JobRows.Length - 1
                        Dim JobRow As SyncDBLib.DBTables.JobDefinitionsRow = JobRows(JobNum)
                        RootRows = tDbTables.RootPaths.Select("RelationId=" & JobRow.RelationId.ToString)
                        For RootNum As Integer = 0 To RootRows.Length - 1
                            Dim tRootRow As SyncDBLib.DBTables.RootPathsRow = RootRows(RootNum)
                            ' Agents here are looked up by AgentId, while the relation loop
                            ' further down uses ServerId.
                            Dim tServerItem As QuaroTo.MELRADEXServerItem = ServerSetForThread(tRootRow.AgentId)

                            tServerItem.ProductUse = tServerItem.ProductUse Or QuaroTo.MELRADEXServerItem.ProductFlags.LazySync

                            If (Sched.Flags And SyncDBLib.DBTables.SchedulesRow.ScheduleFlags.LocalBest) <> 0 Then
                                tServerItem.ProductUse = tServerItem.ProductUse Or QuaroTo.MELRADEXServerItem.ProductFlags.Locking Or QuaroTo.MELRADEXServerItem.ProductFlags.LazySync
                            End If
                        Next
                    Next
                End If
                ' Schedules flagged ArchiveSource mark an agent only when its root has a rule path
                ' whose action is ArchiveSource, and the flag they set is SQLProtect.
                If (Sched.Flags And SyncDBLib.DBTables.SchedulesRow.ScheduleFlags.ArchiveSource) <> 0 Then
                    Dim JobRows() As SyncDBLib.DBTables.JobDefinitionsRow = tDbTables.JobDefinitions.Select("ScheduleId=" & Sched.ScheduleId)
                    For JobNum As Integer = 0 To JobRows.Length - 1
                        Dim JobRow As SyncDBLib.DBTables.JobDefinitionsRow = JobRows(JobNum)
                        RootRows = tDbTables.RootPaths.Select("RelationId=" & JobRow.RelationId.ToString)
                        For RootNum As Integer = 0 To RootRows.Length - 1
                            Dim tRootRow As SyncDBLib.DBTables.RootPathsRow = RootRows(RootNum)
                            If (From p In tDbTables.RelationRulePaths
                                Where p.RelationId = tRootRow.RelationId And p.RootNumber = tRootRow.RootNumber And p.Action = SyncDBLib.DBTables.RelationRulePathsRow.ActionType.ArchiveSource
                                Select p).FirstOrDefault IsNot Nothing Then

                                Dim tServerItem As QuaroTo.MELRADEXServerItem = ServerSetForThread(tRootRow.AgentId)
                                tServerItem.ProductUse = tServerItem.ProductUse Or QuaroTo.MELRADEXServerItem.ProductFlags.SQLProtect

                            End If
                        Next
                    Next
                End If

            Next

            ' Relations with a job on an ArchiveSource or OneTime schedule are left out of the
            ' rule-based marking below.
            Dim ScheduledRelationList As List(Of Integer) = (From d In tDbTables.JobDefinitions
                                                             Join s In tDbTables.Schedules On d.ScheduleId Equals s.ScheduleId
                                                             Where (s.Flags And SyncDBLib.DBTables.SchedulesRow.ScheduleFlags.ArchiveSource) <> 0 Or (s.Flags And SyncDBLib.DBTables.SchedulesRow.ScheduleFlags.OneTime) <> 0
                                                             Select d.RelationId).Distinct.ToList

            For Each RelationRootRow As SyncDBLib.DBTables.RelationRootsRow In tDbTables.RelationRoots.Rows

                Dim ServerListForThisRule As System.Collections.Generic.List(Of QuaroTo.MELRADEXServerItem)
                Dim AgentIdsForThisRule As List(Of Integer)

                If Not ScheduledRelationList.Contains(RelationRootRow.RelationId) Then
                    Dim PathsFromUnlicensedSource As Boolean = False
                    ' Empty Case branches end the Select without Continue For. So M_ALL,
                    ' M_ALL_Filter, M_ASC, Archive_Filter and M_AI, as well as any method not
                    ' listed, set PathsFromUnlicensedSource. Move, Norm, M_ASC_Filter, Archive,
                    ' M_AI_Filter, M_AO, M_AO_Filter, M_DI and M_DI_Filter skip it.
                    For Each RuleRow As SyncDBLib.DBTables.RelationRulesRow In tDbTables.RelationRules.Select("RelationId=" & RelationRootRow.RelationId)
                        Select Case CType(RuleRow.Method, SyncCommonLib.SyncCommon.RuleMethods)
                            Case SyncCommonLib.SyncCommon.RuleMethods.Move, SyncCommonLib.SyncCommon.RuleMethods.Norm
                                Continue For
                            Case SyncCommonLib.SyncCommon.RuleMethods.M_ALL, SyncCommonLib.SyncCommon.RuleMethods.M_ALL_Filter, SyncCommonLib.SyncCommon.RuleMethods.M_ASC
                            Case SyncCommonLib.SyncCommon.RuleMethods.M_ASC_Filter, SyncCommonLib.SyncCommon.RuleMethods.Archive
                                Continue For
                            Case SyncCommonLib.SyncCommon.RuleMethods.Archive_Filter, SyncCommonLib.SyncCommon.RuleMethods.M_AI
                            Case SyncCommonLib.SyncCommon.RuleMethods.M_AI_Filter, SyncCommonLib.SyncCommon.RuleMethods.M_AO, SyncCommonLib.SyncCommon.RuleMethods.M_AO_Filter, SyncCommonLib.SyncCommon.RuleMethods.M_DI, SyncCommonLib.SyncCommon.RuleMethods.M_DI_Filter
                                Continue For
                        End Select
                        'Any other rule method marks the paths as coming from an unlicensed source
                        PathsFromUnlicensedSource = True
                    Next

                    If PathsFromUnlicensedSource Then

                        RootRows = tDbTables.RootPaths.Select("RelationId=" & RelationRootRow.RelationId)
                        ' ArchiveSource use requires at least one root of the relation to include
                        ' subfolders. Then each root's server is marked, provided that root has a
                        ' rule path without RuleBaseVariable.
                        Dim bSetArchiveSourceFlag As Boolean = False
                        If PathsFromUnlicensedSource Then
                            For Each RootRow As SyncDBLib.DBTables.RootPathsRow In RootRows
                                If (RootRow.Flags And SyncDBLib.DBTables.RootPathsRow.RootPathFlags.IncludeSubs) <> 0 Then
                                    bSetArchiveSourceFlag = True
                                End If
                            Next
                        End If

                        If bSetArchiveSourceFlag Then
                            For Each RootRow As SyncDBLib.DBTables.RootPathsRow In RootRows

                                Dim tServerItem As QuaroTo.MELRADEXServerItem = ServerSetForThread(RootRow.ServerId)
                                Dim RuleRows() As SyncDBLib.DBTables.RelationRulePathsRow = tDbTables.RelationRulePaths.Select("RelationId=" & RelationRootRow.RelationId & " and RootNumber=" & RootRow.RootNumber)

                                For Each RuleRow As SyncDBLib.DBTables.RelationRulePathsRow In RuleRows
                                    If (RuleRow.Flags And SyncDBLib.DBTables.RelationRulePathsRow.PathFlags.RuleBaseVariable) = 0 Then
                                        If bSetArchiveSourceFlag Then
                                            tServerItem.ProductUse = tServerItem.ProductUse Or QuaroTo.MELRADEXServerItem.ProductFlags.ArchiveSource
                                        End If
                                    End If
                                Next
                            Next
                        End If

                    End If 'If PathsFromUnlicensedSource Then

                    ' The agents of the relation's non-skipped root paths, each listed once.
                    AgentIdsForThisRule = (From rp In tDbTables.RootPaths
                                           Join rr In tDbTables.RelationRoots On rp.RelationId Equals rr.RelationId
                                           Where rp.RelationId = RelationRootRow.RelationId AndAlso (rr.Flags And SyncDBLib.DBTables.RelationRootsRow.RelationRootFlags.TemporarilySkipped) = 0
                                           Select rp.AgentId).Distinct.ToList

                    ServerListForThisRule = (From s In ServerSetForThread.Servers
                                             Where AgentIdsForThisRule.Contains(s.ServerId)
                                             Select s).ToList


                    'Determine if an agent other than a scheduler runs this rule
                    Dim bFoundAgentWorkflowServer As Boolean = False
                    ' When scheduler servers exist or there is more than one agent, the relation
                    ' counts as an agent workflow if some agent is not a scheduler. For example,
                    ' schedulers {7} with agents {7, 9} give True, while agents {7} alone give
                    ' False.
                    If SchedulerServerList.Count > 0 OrElse AgentIdsForThisRule.Count > 1 Then
                        bFoundAgentWorkflowServer = (From s In ServerListForThisRule
                                                     Where Not SchedulerServerList.Contains(s.ServerId)
                                                     Select True).FirstOrDefault
                    End If

                    ' More than one scheduler server always makes the relation count as an agent
                    ' workflow.
                    If SchedulerServerList.Count > 1 Then
                        bFoundAgentWorkflowServer = True
                    End If

                    ' Every agent of such a relation, schedulers included, is marked LazySync.
                    If bFoundAgentWorkflowServer Then

                        For Each tServerItem As QuaroTo.MELRADEXServerItem In ServerListForThisRule
                            tServerItem.ProductUse = tServerItem.ProductUse Or QuaroTo.MELRADEXServerItem.ProductFlags.LazySync
                        Next

                    End If
                End If 'If Not ScheduledRelationList.Contains(RelationRootRow.RelationId)
            Next

            'Clear the scheduler agent use if no other agent workflow server is present
            If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Servers = 0 AndAlso cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Workstations > 0 Then
                ' With only workstation licenses for the primary product, LazySync is removed from
                ' scheduler servers unless some other server still uses LazySync or there is more
                ' than one scheduler.
                If Not (From s In ServerSetForThread.Servers
                        Where (s.ProductUse And QuaroTo.MELRADEXServerItem.ProductFlags.LazySync) <> 0 AndAlso (SchedulerServerList.Count > 1 OrElse Not SchedulerServerList.Contains(s.ServerId))
                        Select True).FirstOrDefault Then
                    For Each tServerItem As QuaroTo.MELRADEXServerItem In (From s In ServerSetForThread.Servers
                                                                             Where SchedulerServerList.Contains(s.ServerId)
                                                                             Select s).ToList
                        tServerItem.ProductUse = tServerItem.ProductUse And Not QuaroTo.MELRADEXServerItem.ProductFlags.LazySync
                    Next
                End If
            End If


            For Each ServerRec In ServerSetForThread.Servers

                Dim ServerItem As QuaroTo.MELRADEXServerItem = ServerRec
                With ServerItem

                    ' An undetermined local server calls UseServer with the local service item
                    ' only when workstation licenses exist.
                    If .SvrInfo.SV_Type = PelneVex.WinAPIs.SV_101_TYPES.None Then
                        'Mark this as the local computer record if matched on the computer name
                        If ServerSetForThread.LocalServer IsNot Nothing AndAlso .ServerId = ServerSetForThread.LocalServer.ServerId Then
                            If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Workstations > 0 Then
                                .UseServer(ServiceSet.LocalServiceItem)
                            End If
                        End If
                    End If

                    If .SvrInfo.SV_Type = PelneVex.WinAPIs.SV_101_TYPES.None Then
                        .Flags = .Flags And Not (QuaroTo.MELRADEXServerItem.ServersFlags.Workstation)
                    End If

                    ' Workstation is finally set from IsServer alone, so the clear just above is
                    ' overridden for non-servers.
                    If .IsServer Then
                        'Make sure the servers don't have the workstation bit on
                        .Flags = .Flags And Not (QuaroTo.MELRADEXServerItem.ServersFlags.Workstation)
                    Else
                        .Flags = .Flags Or QuaroTo.MELRADEXServerItem.ServersFlags.Workstation
                    End If

                    ' Len returns a count that converts to True when non-zero, so servers with a
                    ' known type or a non-empty provider are counted.
                    If .SvrInfo.SV_Type <> 0 OrElse Len(.SvrInfo.Provider) Then

                        ' Primary usage is counted for servers with active root paths. For
                        ' SyncPlus with workstation licenses, it is also counted for the local
                        ' machine when that machine is not a server.
                        If .RootRefCount > 0 OrElse (cSPILicense.PrimaryProductId = DorleTra.MELRADEXCommon.ProductIds.SyncPlus AndAlso Not .IsServer AndAlso cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Workstations > 0 AndAlso .ServerName.Equals(DorleTra.MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase)) Then
                            Dim tServerCt As Object
                            If cSPILicense.PrimaryProductId = DorleTra.MELRADEXCommon.ProductIds.SyncPlus Then
                                ' With no server licenses, a machine counts only if it is busy on
                                ' a relation. Failing that, it counts if it has non-busy relations
                                ' never executed, meaning LastExecuted is at the 1/1/1900
                                ' sentinel.
                                If cSPILicense.LicenseSummary(cSPILicense.PrimaryProductId).Servers = 0 Then
                                    tServerCt = Nothing
                                    ' Single quotes in the server name are doubled before the name
                                    ' is placed in the SQL literal.
                                    cSyncDBAccess.cADONet.ExecuteCmd(String.Format("select count(*) from RelationRoots where BusyMachine='{0}'", Replace(.ServerName, "'", "''")), CommandType.Text, 600, Nothing, Nothing, tServerCt, True)
                                    If tServerCt Is Nothing OrElse CInt(tServerCt) = 0 Then
                                        'Count rules which ran on this machine in a prior run

                                        If cSyncDBAccess.cADONet.IsJet Then
                                            ' Jet requires parentheses around the first join when
                                            ' three tables are joined; the SQL Server text omits
                                            ' them.
                                            cSyncDBAccess.cADONet.ExecuteCmd(String.Format("select count(*) from (RelationRoots as rr inner join RootPaths as rp on rp.RelationId = rr.RelationId) inner join [Servers] as s on s.ServerId = rp.ServerId where rr.BusyMachine = '' and s.ServerName ='{0}' and rr.LastExecuted={1} ", Replace(.ServerName, "'", "''"), cSyncDBAccess.cADONet.SQLDateTime(#1/1/1900#)), CommandType.Text, 600, Nothing, Nothing, tServerCt, True)
                                        Else
                                            cSyncDBAccess.cADONet.ExecuteCmd(String.Format("select count(*) from RelationRoots as rr inner join RootPaths as rp on rp.RelationId = rr.RelationId inner join [Servers] as s on s.ServerId = rp.ServerId where rr.BusyMachine = '' and s.ServerName ='{0}' and rr.LastExecuted={1} ", Replace(.ServerName, "'", "''"), cSyncDBAccess.cADONet.SQLDateTime(#1/1/1900#)), CommandType.Text, 600, Nothing, Nothing, tServerCt, True)
                                        End If
                                    End If


                                    If tServerCt IsNot Nothing AndAlso CInt(tServerCt) > 0 Then
                                        CountUsage(ServerRec, cSPILicense.PrimaryProductId, QuaroTo.MELRADEXServerItem.ProductFlags.SureSync)
                                    End If
                                Else
                                    ' With server licenses the machine is always counted, but with
                                    ' the SureSync flag only when it has active root paths. Flag 0
                                    ' registers the machine without claiming a licensed use.
                                    If ServerItem.RootRefCount > 0 Then
                                        CountUsage(ServerRec, cSPILicense.PrimaryProductId, QuaroTo.MELRADEXServerItem.ProductFlags.SureSync)
                                    Else
                                        CountUsage(ServerRec, cSPILicense.PrimaryProductId, 0)
                                    End If
                                End If

                            End If


                        End If

                        ' Each remaining product-use bit is counted against its own product,
                        ' except LazySync, which is counted against ComAgentPlus with the ComAgent
                        ' flag.
                        If (.ProductUse And QuaroTo.MELRADEXServerItem.ProductFlags.MigratePro) <> 0 Then
                            CountUsage(ServerRec, DorleTra.MELRADEXCommon.ProductIds.MigratePlus, QuaroTo.MELRADEXServerItem.ProductFlags.MigratePro)
                        End If
                        If (.ProductUse And QuaroTo.MELRADEXServerItem.ProductFlags.Locking) <> 0 Then
                            CountUsage(ServerRec, DorleTra.MELRADEXCommon.ProductIds.LockingPlus, QuaroTo.MELRADEXServerItem.ProductFlags.Locking)
                        End If
                        If (.ProductUse And QuaroTo.MELRADEXServerItem.ProductFlags.LazySync) <> 0 Then
                            CountUsage(ServerRec, DorleTra.MELRADEXCommon.ProductIds.ComAgentPlus, QuaroTo.MELRADEXServerItem.ProductFlags.ComAgent)
                        End If
                        If (.ProductUse And QuaroTo.MELRADEXServerItem.ProductFlags.ArchiveSource) <> 0 Then
                            CountUsage(ServerRec, DorleTra.MELRADEXCommon.ProductIds.ArchiveSourcePlus, QuaroTo.MELRADEXServerItem.ProductFlags.ArchiveSource)
                        End If
                        If (.ProductUse And QuaroTo.MELRADEXServerItem.ProductFlags.SQLProtect) <> 0 Then
                            CountUsage(ServerRec, DorleTra.MELRADEXCommon.ProductIds.SQLServerProtect, QuaroTo.MELRADEXServerItem.ProductFlags.SQLProtect)
                        End If
                        If (.ProductUse And QuaroTo.MELRADEXServerItem.ProductFlags.SyncEndpoint) <> 0 Then
                            CountUsage(ServerRec, DorleTra.MELRADEXCommon.ProductIds.SureSyncEndpointSource, QuaroTo.MELRADEXServerItem.ProductFlags.SyncEndpoint)
                        End If

                        ' The log line lists the LicensedUse flags set by CountUsage, with the
                        ' trailing comma and space trimmed.
                        If SPICommonSource.cSPI.cSPILog.LogIsActive Then
                            Dim sb As New Text.StringBuilder(4096)
                            sb.Append(.ToString)
                            sb.Append(Environment.NewLine)

                            sb.Append(.ServerName)
                            If .IsServer Then
                                sb.Append(" is licensed as a Server for: ")
                            Else
                                sb.Append(" is licensed as a Workstation for: ")
                            End If

                            If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.SureSync) <> 0 Then
                                sb.Append("SureSync, ")
                            End If
                            If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.ComAgent) <> 0 Then
                                sb.Append("ComAgent, ")
                            End If
                            If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.ArchiveSource) <> 0 Then
                                sb.Append("Archive Source, ")
                            End If
                            If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.MigratePro) <> 0 Then
                                sb.Append("MigratePro, ")
                            End If
                            If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.Locking) <> 0 Then
                                sb.Append("Locking, ")
                            End If
                            If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.SyncEndpoint) <> 0 Then
                                sb.Append("SureSync Endpoint, ")
                            End If
                            If (.LicensedUse And QuaroTo.MELRADEXServerItem.ProductFlags.SQLProtect) <> 0 Then
                                sb.Append("SQL Protect, ")
                            End If
                            SPICommonSource.cSPI.cSPILog.InsertMsg(sb.ToString.TrimEnd({" "c}).TrimEnd({","c}), True)
                        End If

                    End If
                End With
            Next


            'Clear SureSync workstation usage when the local computer is a licensed server.

            If ActivationProducts.Contains(DorleTra.MELRADEXCommon.ProductIds.SyncPlus) AndAlso ServerSetForThread.LocalServer IsNot Nothing AndAlso ServerSetForThread.LocalServer.IsServer AndAlso cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SyncPlus).Servers > 0 Then
                ' When the local computer is a server licensed for SyncPlus and SyncPlus allows
                ' activation, SyncPlus workstation usage is reset to zero.
                cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.SyncPlus).UsedWrksta = 0
            End If


            ' The arguments 0 and 1 convert to False and True: for product id 0, only unlicensed
            ' machines and expiring licenses are requested.
            ComputerList = MachineList(0, 0, 1, 0, 1)
            If Len(ComputerList) Then
                If Len(InvalidMsg) Then InvalidMsg = InvalidMsg & vbCrLf
                InvalidMsg = InvalidMsg & ComputerList
            End If


            ' UpdateDatabase writes the server records. LastMSR is stamped afterwards, so the next
            ' unforced call can skip the scan when nothing has changed.
            Dim bServersUpdated As Boolean = ServerSetForThread.UpdateDatabase
            cSyncDBAccess.ControlValueSet("LastMSR", Date.UtcNow)
            ' Only the agent program records which computer ran the scan.
            If SPICommonSource.cSPI.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.Agent Then
                cSyncDBAccess.ControlValueSet("LastLocal", DorleTra.MachineName.LocalMachine.ComputerName)
            End If
            If bServersUpdated Then
                ' The local service status is refreshed only when server records changed.
                ServiceSet.LocalServiceItem.StatusGetServiceStatus(SPIFileIOShared.StatusServiceStatus.Status_Flags.Refresh)
            End If

        Catch ex As Exception
            ' Errors are shown through DebugNotify and not rethrown, so GetLicenses continues with
            ' whatever counts were reached.
            g_WPFThemes.DebugNotify(ex)
        Finally
            If ServerSetForThread IsNot Nothing Then
                RemoveHandler ServerSetForThread.ServerSet_LogEvent, AddressOf ServerSet_ServerSet_LogEvent
                RemoveHandler ServerSetForThread.GettingServerInfo, AddressOf ServerSet_GettingServerInfo
                ' A server set built by this call is disposed; a shared one is left alone.
                If ServerSet Is Nothing Then ServerSetForThread.Dispose()
                ServerSetForThread = Nothing
            End If
            If bDBOpen Then
                cSyncDBAccess.cADONet.CloseDB()
            End If
            ' Returns the shared object to having no Tables if they were lent from the snapshot.
            If bResetDbTables Then
                cSyncDBAccess.Tables = Nothing
            End If
            tDbTables.Dispose()
            tDbTables = Nothing
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Records one machine's use of a product in the summary's ActiveMachines, creating a temporary
    ''' activation when none matches, then decides whether that use is licensed. A zero ValidLicFlag
    ''' registers the machine and marks it licensed without touching the counts. When activation is
    ''' required but missing or expired, the method sets ClippedLicense on the server item and
    ''' returns early.
    ''' </summary>
    Private Sub CountUsage(ByVal ServerItem As QuaroTo.MELRADEXServerItem, ByVal ProductId As DorleTra.MELRADEXCommon.ProductIds, ByVal ValidLicFlag As QuaroTo.MELRADEXServerItem.ProductFlags)
        Dim LicSummary As SPILicense.SPI_LicenseSummary = cSPILicense.LicenseSummary(ProductId)

        Dim ThisIsServer As Boolean = ServerItem.IsServer
        ' SQLServerProtect is always treated as a server and SureSyncEndpointSource always as a
        ' workstation, whatever the host type.
        If ProductId = DorleTra.MELRADEXCommon.ProductIds.SQLServerProtect Then
            'Always counted as a server
            ThisIsServer = True
        ElseIf ProductId = DorleTra.MELRADEXCommon.ProductIds.SureSyncEndpointSource Then
            ThisIsServer = False
        End If

        If LicSummary.ActiveMachines Is Nothing Then
            ' Keys compare without regard to case, with initial room for 256 machines.
            LicSummary.ActiveMachines = New Dictionary(Of String, SPILicense.SPI_ActiveMachine)(256, StringComparer.OrdinalIgnoreCase)
        End If
        ' Matches by NIC MAC, SID or name; only an unmatched machine is created below.
        Dim tThisMachine As SPILicense.SPI_ActiveMachine = LicSummary.FindActiveMachine(ServerItem.NICMAC, ServerItem.SID, ServerItem.ServerName)
        If tThisMachine Is Nothing Then
            tThisMachine = New SPILicense.SPI_ActiveMachine
            With tThisMachine
                .ActivationId = Guid.Empty
                .ComputerName = ServerItem.ServerName
                .Flags = 0
                .SID = ServerItem.SID
                .NICMAC = ServerItem.NICMAC

                If ThisIsServer Then
                    .ServerCount = 1
                Else
                    .WorkstationCount = 1
                End If
            End With
            LicSummary.ActiveMachines.Add(tThisMachine.Key, tThisMachine)
            ' A new activation expires after TempActivationDays, or after ten days when that value
            ' is zero or less, but never after a set summary expiration. For example, with 30 days
            ' and a summary expiring in 4 days, the machine expires in 4 days.
            If LicSummary.TempActivationDays > 0 Then
                tThisMachine.Expiration = Today.AddDays(LicSummary.TempActivationDays)
            Else
                tThisMachine.Expiration = Today.AddDays(10)
            End If
            If LicSummary.Expiration <> #1/1/1900# AndAlso LicSummary.Expiration < tThisMachine.Expiration Then
                tThisMachine.Expiration = LicSummary.Expiration
            End If
        End If

        ' A primary activation that is not licensed is converted to a temporary one so that it can
        ' be reconsidered.
        If tThisMachine.FromPrimaryLicense AndAlso Not tThisMachine.IsLicensed Then
            tThisMachine.FromPrimaryLicense = False
            tThisMachine.FromTempLicense = True
        End If
        ' IsLicensed is recomputed below on every path except the clipped early return, which
        ' leaves it False.
        tThisMachine.IsLicensed = False

        ' Starts from the summary's setting; SyncPlus relaxes it below.
        Dim ActivationRequired As Boolean = LicSummary.ActivationRequired

        ' SyncPlus rules for activation: with no server licenses, servers and remote workstations
        ' need no activation. With server licenses, workstations need none unless the machine is
        ' the local one, workstation licenses exist and the summary requires activation.
        If ProductId = DorleTra.MELRADEXCommon.ProductIds.SyncPlus Then
            If LicSummary.Servers = 0 AndAlso ThisIsServer Then
                'Ignore machine not to be licensed for SureSync agent when running on the server
                ActivationRequired = False
            ElseIf (LicSummary.Servers = 0 AndAlso Not ThisIsServer AndAlso Not ServerItem.ServerName.Equals(DorleTra.MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase)) Then
                'Ignore machine not to be licensed for SureSync when it is a workstation and there is no server license
                ActivationRequired = False
            ElseIf LicSummary.Servers > 0 AndAlso Not ThisIsServer Then
                'This is a workstation licensed for SureSync when there is a server available
                'Do not require activation for workstations
                ActivationRequired = False

                If LicSummary.Workstations > 0 AndAlso LicSummary.ActivationRequired AndAlso ServerItem.ServerName.Equals(DorleTra.MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                    ActivationRequired = True
                End If
            End If
        End If

        ' Slots are counted only for machines that have no activation id and claim a licensed use.
        If tThisMachine.ActivationId = Guid.Empty AndAlso ValidLicFlag <> 0 Then
            ' Undetermined machines are counted separately. They get NetUsed when UsedServers,
            ' which is not incremented here, exceeds the non-trial servers.
            If ServerItem.ServerType = PelneVex.WinAPIs.SV_101_TYPES.None Then
                'The machine type is not determined
                LicSummary.UsedUndetermined += 1

                If LicSummary.UsedServers <= LicSummary.Servers - LicSummary.TrialServers Then
                Else
                    tThisMachine.Flags = tThisMachine.Flags Or SPILicense.Activations_Flags.NetUsed
                End If

            ElseIf ThisIsServer Then

                ' UsedServers must include this machine before the comparisons. For example,
                ' Servers 3 and TrialServers 1 let the first two machines count normally and mark
                ' the third NetUsed.
                LicSummary.UsedServers += 1

                'Determine if all servers are used - UsedServers has to be computed before calling this.
                If LicSummary.UsedServers <= LicSummary.Servers - LicSummary.TrialServers Then
                    If LicSummary.UsedServers <= LicSummary.Servers - LicSummary.TempServers Then
                        'clear expiration if all licenses for a product are available
                        LicSummary.Expiration = #1/1/1900#
                    End If
                Else
                    tThisMachine.Flags = tThisMachine.Flags Or SPILicense.Activations_Flags.NetUsed
                End If

            Else
                ' Only the local computer adds to UsedWrksta, but every workstation is compared
                ' with the limit.
                If ServerItem.ServerName.Equals(DorleTra.MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                    'Only the local computer counts as a workstation
                    LicSummary.UsedWrksta += 1
                End If

                If LicSummary.UsedWrksta <= LicSummary.Workstations - LicSummary.TrialWrksta Then
                    If LicSummary.UsedWrksta <= LicSummary.Workstations - LicSummary.TempWorkstations Then
                        'clear expiration if all licenses for a product are available
                        LicSummary.Expiration = #1/1/1900#
                    End If
                Else
                    tThisMachine.Flags = tThisMachine.Flags Or SPILicense.Activations_Flags.NetUsed
                End If

            End If
        End If

        ' Machines counted against network licenses never need activation.
        If (tThisMachine.Flags And SPILicense.Activations_Flags.NetUsed) <> 0 Then
            ActivationRequired = False
        End If

        ' A determined machine that needs activation and has no activation record becomes a client
        ' license request, saved through the temporary license.
        If ActivationRequired AndAlso ServerItem.ServerType <> PelneVex.WinAPIs.SV_101_TYPES.None AndAlso Not tThisMachine.FromPrimaryLicense AndAlso Not tThisMachine.FromTempLicense Then
            tThisMachine.Flags = tThisMachine.Flags Or SPILicense.Activations_Flags.ClientLic
            tThisMachine.FromTempLicense = True
            LicSummary.UpdatePending = True
        End If
        If ActivationRequired Then
            ' Clipping applies when LicOptions has bit value 4 clear or the machine is a client
            ' license request. AndAlso binds tighter than OrElse, so the inner test reads as (no
            ' temporary days and not primary) or (expiration set and reached).
            If (CInt(LicSummary.LicOptions) And 4) = 0 OrElse (tThisMachine.Flags And SPILicense.Activations_Flags.ClientLic) <> 0 Then
                If LicSummary.TempActivationDays = 0 AndAlso Not tThisMachine.FromPrimaryLicense OrElse tThisMachine.Expiration <> #1/1/1900# AndAlso tThisMachine.Expiration <= Today Then
                    ServerItem.Flags = (ServerItem.Flags Or QuaroTo.MELRADEXServerItem.ServersFlags.ClippedLicense)
                    Exit Sub
                End If
            End If
        End If



        ' A machine whose LicensedUse already carries the flag stays licensed; otherwise the
        ' counts decide.
        If ValidLicFlag <> 0 Then
            If (ServerItem.LicensedUse And ValidLicFlag) = ValidLicFlag Then
                tThisMachine.IsLicensed = True
            Else

                If ProductId = DorleTra.MELRADEXCommon.ProductIds.SyncPlus Then
                    If ThisIsServer Then
                        ' A SyncPlus server is unlicensed when servers exceed the licensed count,
                        ' when there are neither server nor workstation licenses, or when there
                        ' are no server licenses and more than two servers are used. For example,
                        ' Servers 0 and Workstations 1 allow UsedServers 1 and 2 but not 3.
                        If (LicSummary.UsedServers > LicSummary.Servers AndAlso (LicSummary.Servers > 0)) OrElse LicSummary.Servers = 0 AndAlso LicSummary.Workstations = 0 OrElse LicSummary.Servers = 0 AndAlso LicSummary.UsedServers > 2 Then
                            tThisMachine.IsLicensed = False
                            ServerItem.LicensedUse = ServerItem.LicensedUse And Not ValidLicFlag
                        Else
                            tThisMachine.IsLicensed = True
                            ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
                        End If
                    Else
                        ' A SyncPlus workstation is unlicensed only when there are no server
                        ' licenses and workstation licenses are absent or exceeded. With server
                        ' licenses it is licensed and flagged CheckSStraySvc.
                        If (LicSummary.UsedWrksta > LicSummary.Workstations OrElse LicSummary.Workstations = 0) AndAlso LicSummary.Servers = 0 Then
                            tThisMachine.IsLicensed = False
                            ServerItem.LicensedUse = ServerItem.LicensedUse And Not ValidLicFlag
                        Else
                            tThisMachine.IsLicensed = True
                            ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
                            If LicSummary.Servers > 0 Then
                                tThisMachine.Flags = tThisMachine.Flags Or SPILicense.Activations_Flags.CheckSStraySvc
                            End If
                        End If
                    End If
                Else
                    If ThisIsServer Then
                        ' Other products license a machine only while usage stays within a
                        ' non-zero count of its kind.
                        If LicSummary.UsedServers <= LicSummary.Servers AndAlso (LicSummary.Servers > 0) Then
                            tThisMachine.IsLicensed = True
                            ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
                        Else
                            tThisMachine.IsLicensed = False
                            ServerItem.LicensedUse = ServerItem.LicensedUse And Not ValidLicFlag
                        End If
                    Else
                        If LicSummary.UsedWrksta <= LicSummary.Workstations AndAlso (LicSummary.Workstations > 0) Then
                            tThisMachine.IsLicensed = True
                            ServerItem.LicensedUse = ServerItem.LicensedUse Or ValidLicFlag
                        Else
                            tThisMachine.IsLicensed = False
                            ServerItem.LicensedUse = ServerItem.LicensedUse And Not ValidLicFlag
                        End If
                    End If
                End If


            End If
        Else
            ' No licensed use is claimed, so the machine is treated as licensed.
            tThisMachine.IsLicensed = True
        End If
        LicSummary = Nothing
    End Sub

    'This function returns a list of computers for which the licensing is 
    'either clipped or validated.
    Friend Function MachineList(ByVal ProductId As DorleTra.MELRADEXCommon.ProductIds, ByVal ReturnLicensed As Boolean, ByVal ReturnUnlicensed As Boolean, ByVal ReturnDeactivated As Boolean, ByVal ReturnExpiring As Boolean) As String

        ' Builds a message for one product, or for every product when ProductId is NoProduct. It
        ' first lists licenses and machine activations expiring within five days. Then, for
        ' servers and then for workstations, it lists the licensed, unlicensed and deactivated
        ' machines the flags request. Sections are separated by blank lines, and an empty string
        ' means there is nothing to report.
        Dim rVal As New Text.StringBuilder(512)
        ' Today is captured once, so every comparison uses the same day.
        Dim Today As Date = DateAndTime.Today
        Dim FiveDays As Date = Today.AddDays(5)

        For Each LicRec As KeyValuePair(Of DorleTra.MELRADEXCommon.ProductIds, SPILicense.SPI_LicenseSummary) In cSPILicense.LicenseSummaries
            If ProductId = DorleTra.MELRADEXCommon.ProductIds.NoProduct OrElse LicRec.Key = ProductId Then
                Dim LicSummary As SPILicense.SPI_LicenseSummary = LicRec.Value
                If ReturnExpiring Then
                    ' A summary with any licenses is reported when its expiration is set and falls
                    ' before five days from today.
                    If LicSummary.Servers + LicSummary.Workstations > 0 AndAlso LicSummary.Expiration <> #1/1/1900# AndAlso LicSummary.Expiration < FiveDays Then
                        If rVal.Length > 0 Then
                            rVal.Append(ControlChars.CrLf)
                            rVal.Append(ControlChars.CrLf)
                        End If
                        rVal.AppendFormat("You have licenses for {0} that will expire on {1:d}. ", SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key), LicSummary.Expiration.Date)
                    End If

                    If LicSummary.ActiveMachines IsNot Nothing Then
                        'Display licenses for which activations are required
                        Dim tExpired As New Text.StringBuilder(256)
                        For Each ActMachine As KeyValuePair(Of String, SPILicense.SPI_ActiveMachine) In LicSummary.ActiveMachines

                            Dim ThisActiveMachine As SPILicense.SPI_ActiveMachine = ActMachine.Value
                            ' Machine expirations are listed only for counted, licensed machines,
                            ' and workstations are listed only for products with no server
                            ' licenses.
                            If ThisActiveMachine.ServerCount + ThisActiveMachine.WorkstationCount > 0 AndAlso ThisActiveMachine.IsLicensed AndAlso ThisActiveMachine.Expiration <> #1/1/1900# AndAlso ThisActiveMachine.Expiration < FiveDays Then
                                If ThisActiveMachine.WorkstationCount = 0 OrElse LicRec.Value.Servers = 0 Then
                                    If tExpired.Length > 0 Then
                                        tExpired.Append(", ")
                                    End If
                                    tExpired.AppendFormat("{0} ({1:d})", ActMachine.Key, ThisActiveMachine.Expiration)
                                End If
                            End If
                            ThisActiveMachine = Nothing
                        Next 'For Each ActMachine in LicSummary.ActiveMachines
                        If tExpired.Length > 0 Then
                            rVal.Append(ControlChars.CrLf)
                            rVal.Append(ControlChars.CrLf)
                            ' Products that allow activation get wording about activations; other
                            ' products get wording about expiry only.
                            If cSPILicense.AllProductsAllowingActivation.Contains(LicRec.Key) Then
                                rVal.AppendFormat("You have licenses expiring or activations required soon for {0} on the following machines. ", SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key))
                                rVal.Append("To activate licenses, click on the Licenses button in the SureSync Desktop ribbon bar and click on the ""Activations…"" button. ")
                            Else
                                rVal.AppendFormat("You have licenses expiring soon for {0} on the following machines: ", SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key))
                            End If
                            rVal.Append(Environment.NewLine)
                            rVal.Append(tExpired.ToString)
                        End If
                    End If
                End If
                LicSummary = Nothing

                ' Two passes over the same machines: the first, with WantsServers True, lists
                ' machines with a server count, and the second lists those with none.
                If LicRec.Value.ActiveMachines IsNot Nothing Then
                    Dim WantsServers As Boolean = True
                    Do
                        Dim tServersForHeader As New Text.StringBuilder(256)
                        Dim tUnlicensedForHeader As New Text.StringBuilder(256)
                        Dim tDeactivatedForHeader As New Text.StringBuilder(256)

                        ' The sorted copy lists machines in key order.
                        Dim tActiveMachines As New SortedDictionary(Of String, SPILicense.SPI_ActiveMachine)(LicRec.Value.ActiveMachines)
                        For Each ActMachine As KeyValuePair(Of String, SPILicense.SPI_ActiveMachine) In tActiveMachines
                            Dim ThisActiveMachine As SPILicense.SPI_ActiveMachine = ActMachine.Value

                            ' True for server machines on the first pass and for non-server
                            ' machines on the second.
                            If (ThisActiveMachine.ServerCount > 0 AndAlso WantsServers) OrElse Not (ThisActiveMachine.ServerCount > 0 OrElse WantsServers) Then

                                If ReturnLicensed AndAlso ThisActiveMachine.IsLicensed Then

                                    ' The header and a blank line are added only before the first
                                    ' name of each list; later names are separated by commas.
                                    If tServersForHeader.Length > 0 Then
                                        tServersForHeader.Append(", ")
                                    Else
                                        tServersForHeader.Append(ControlChars.CrLf)
                                        tServersForHeader.Append(ControlChars.CrLf)
                                        If WantsServers Then
                                            tServersForHeader.Append(String.Format(SPICommonSource.SPI_Msg(4151), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key)))
                                        Else
                                            tServersForHeader.Append(String.Format(SPICommonSource.SPI_Msg(4152), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key)))
                                        End If
                                        tServersForHeader.Append(ControlChars.CrLf)
                                    End If
                                    tServersForHeader.Append(ThisActiveMachine.ComputerName)
                                    ' Client license requests that are not from the primary
                                    ' license get a suffix. Remote SyncPlus workstations get a
                                    ' different suffix when workstation licenses exist.
                                    If (ThisActiveMachine.Flags And SPILicense.Activations_Flags.ClientLic) <> 0 AndAlso Not ThisActiveMachine.FromPrimaryLicense Then
                                        If LicRec.Key = DorleTra.MELRADEXCommon.ProductIds.SyncPlus AndAlso LicRec.Value.Workstations > 0 AndAlso Not WantsServers AndAlso Not ThisActiveMachine.ComputerName.Equals(DorleTra.MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                                            tServersForHeader.Append(SPICommonSource.SPI_Msg(5351))
                                        Else
                                            tServersForHeader.Append(SPICommonSource.SPI_Msg(4175))
                                        End If
                                    End If
                                Else
                                    'This is a network activation
                                    If ReturnUnlicensed AndAlso Not ThisActiveMachine.IsLicensed AndAlso Not ThisActiveMachine.FromPrimaryLicense Then

                                        ' Unlicensed temporary machines are listed when they are
                                        ' servers, when the product is not SyncPlus, or when the
                                        ' machine is the local SyncPlus machine with no server
                                        ' licenses and workstations in use. Continue For then
                                        ' skips the deactivated check for a listed machine.
                                        If WantsServers OrElse LicRec.Key <> DorleTra.MELRADEXCommon.ProductIds.SyncPlus OrElse (LicRec.Value.Servers = 0 AndAlso ThisActiveMachine.ComputerName.Equals(DorleTra.MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) AndAlso LicRec.Value.UsedWrksta > 0) Then


                                            If tUnlicensedForHeader.Length > 0 Then
                                                tUnlicensedForHeader.Append(", ")
                                            Else

                                                tUnlicensedForHeader.Append(ControlChars.CrLf)
                                                tUnlicensedForHeader.Append(ControlChars.CrLf)
                                                If WantsServers Then
                                                    If (ThisActiveMachine.Flags And SPILicense.Activations_Flags.ClientLic) <> 0 Then
                                                        tUnlicensedForHeader.Append(String.Format(SPICommonSource.SPI_Msg(4176), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key)))
                                                    Else
                                                        tUnlicensedForHeader.Append(String.Format(SPICommonSource.SPI_Msg(4153), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key)))
                                                    End If
                                                Else
                                                    If (ThisActiveMachine.Flags And SPILicense.Activations_Flags.ClientLic) <> 0 Then
                                                        tUnlicensedForHeader.Append(String.Format(SPICommonSource.SPI_Msg(5352), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key)))
                                                    Else
                                                        tUnlicensedForHeader.Append(String.Format(SPICommonSource.SPI_Msg(4154), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key)))
                                                    End If
                                                End If
                                                tUnlicensedForHeader.Append(ControlChars.CrLf)
                                            End If
                                            tUnlicensedForHeader.Append(ThisActiveMachine.ComputerName)
                                            If LicRec.Key = DorleTra.MELRADEXCommon.ProductIds.SyncPlus AndAlso LicRec.Value.Workstations > 0 AndAlso Not WantsServers Then
                                                tUnlicensedForHeader.Append(SPICommonSource.SPI_Msg(5353))
                                            End If
                                            Continue For
                                        End If
                                    End If

                                    ' Deactivated means present in the primary license but not
                                    ' licensed.
                                    If (ReturnDeactivated AndAlso Not ThisActiveMachine.IsLicensed AndAlso ThisActiveMachine.FromPrimaryLicense) Then
                                        If tDeactivatedForHeader.Length > 0 Then
                                            tDeactivatedForHeader.Append(", ")
                                        Else
                                            tDeactivatedForHeader.Append(ControlChars.CrLf)
                                            tDeactivatedForHeader.Append(ControlChars.CrLf)
                                            If WantsServers Then
                                                tDeactivatedForHeader.AppendFormat(SPICommonSource.SPI_Msg(6182), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key))
                                            Else
                                                tDeactivatedForHeader.AppendFormat(SPICommonSource.SPI_Msg(6183), SPICommonSource.cSPI.MELRADEX_ProductNameAndVersionFromId(LicRec.Key))
                                            End If
                                            tDeactivatedForHeader.Append(ControlChars.CrLf)
                                        End If
                                        tDeactivatedForHeader.Append(ThisActiveMachine.ComputerName)
                                    End If
                                End If
                            End If
                            ThisActiveMachine = Nothing
                        Next

                        ' Within each pass, sections are appended in the order licensed,
                        ' unlicensed, deactivated.
                        If tServersForHeader.Length > 0 Then
                            rVal.Append(tServersForHeader.ToString)
                        End If
                        If tUnlicensedForHeader.Length > 0 Then
                            rVal.Append(tUnlicensedForHeader.ToString)
                        End If
                        If Not tDeactivatedForHeader.Length = 0 Then
                            rVal.Append(tDeactivatedForHeader.ToString)
                        End If
                        If WantsServers Then
                            WantsServers = False
                        Else
                            Exit Do
                        End If
                    Loop
                End If
            End If
        Next

        Return rVal.ToString

    End Function

    ''' <summary>
    ''' Persists license changes when any summary has UpdatePending or ForceWrite is True: first the
    ''' library's SaveLicenseChanges, then the license file, the TL row and the hidden audit file.
    ''' Returns the library's result. That result stays False when nothing was pending or an error
    ''' occurred, because errors are reported through DebugNotify and not thrown.
    ''' </summary>
    Public Function SaveLicenseChanges(Optional ByRef NumActivated As Integer = 0, Optional ByRef NumNeedActivation As Integer = 0, Optional ByVal ForceWrite As Boolean = False, Optional ByVal RefreshLicenses As Boolean = True) As Boolean
        Const _RtnName As String = "SaveLicenseChanges"
        Dim _Rtn As Integer
        Dim UpdatePending As Boolean
        Dim LicenseFolder As String
        Dim LicFileName As String
        Dim TempLicString As String

        Dim bNeedLicUpdate As Boolean = False

        Try
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)

            For Each LicRec As KeyValuePair(Of DorleTra.MELRADEXCommon.ProductIds, SPILicense.SPI_LicenseSummary) In cSPILicense.LicenseSummaries
                If LicRec.Value.UpdatePending Then
                    UpdatePending = True
                    Exit For
                End If
            Next
            ' Exit Try still runs Finally, so the trace entry is popped before False is returned.
            If Not UpdatePending AndAlso Not ForceWrite Then
                Exit Try
            End If
            ' Refilling reads the rows from the database; GetLicenses and MarkServerRecords pass
            ' False to keep the rows they already hold.
            If RefreshLicenses Then
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Licenses)
            End If

            Dim LicRow As SyncDBLib.DBTables.LicensesRow = cSyncDBAccess.Tables.Licenses.FindBySerial("PL")
            If LicRow Is Nothing Then
                Throw New ApplicationException("No primary licensing information is present. ")
            End If

            Dim TempLicRow As SyncDBLib.DBTables.LicensesRow = cSyncDBAccess.Tables.Licenses.FindBySerial("TL")
            ' Both rows must exist; otherwise the exception is reported through DebugNotify and
            ' the method returns False.
            If TempLicRow Is Nothing Then
                Throw New ApplicationException("No temporary licensing information is present. ")
            End If


            ' The library writes pending changes and reports activation counts through the ByRef
            ' arguments.
            bNeedLicUpdate = cSPILicense.SaveLicenseChanges(UpdatePending, NumActivated, NumNeedActivation)

            If UpdatePending OrElse ForceWrite Then
                ' Only a forced write rebuilds the primary row from the library; otherwise the
                ' license file is written from the row as loaded.
                If ForceWrite Then
                    LicRow.Flags = 0
                    LicRow.AlterDate = Date.UtcNow
                    LicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                    LicRow.License = cSPILicense.PrimaryLicenseXML()
                End If

                LicenseFolder = SPICommonSource.cSPI.SharedDataFolderForProductVersion

                If Not System.IO.Directory.Exists(LicenseFolder) Then
                    System.IO.Directory.CreateDirectory(LicenseFolder)
                End If

                LicFileName = "SPILicense.lic"
                If System.IO.File.Exists(LicenseFolder & LicFileName) Then
                    System.IO.File.Delete(LicenseFolder & LicFileName)

                End If
                System.IO.File.WriteAllText(LicenseFolder & LicFileName, LicRow.License, New System.Text.UTF8Encoding(True, True))

                TempLicString = cSPILicense.TempLicenseXML()

                TempLicRow.Flags = 0
                TempLicRow.AlterDate = Date.UtcNow
                TempLicRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                TempLicRow.License = TempLicString
                ' A concurrency conflict with another writer is ignored, so the audit file below
                ' is still written from this process's state.
                Try
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Licenses)
                Catch ConcEx As System.Data.DBConcurrencyException
                End Try

                ' Deleted first because the file keeps its Hidden and System attributes, which
                ' prevent a plain overwrite.
                If System.IO.File.Exists(AuditPath & AuditFileName) Then
                    System.IO.File.Delete(AuditPath & AuditFileName)
                End If
                System.IO.File.WriteAllText(AuditPath & AuditFileName, TempLicString, New System.Text.UTF8Encoding(True, True))
                System.IO.File.SetAttributes(AuditPath & AuditFileName, System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System)

            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)

        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try

        Return bNeedLicUpdate
    End Function

    ''' <summary>
    ''' Returns the folder under the shared data folder that holds the audit file. On first use the
    ''' folder is created and given Hidden and System attributes, with the trailing backslash
    ''' removed for SetAttributes.
    ''' </summary>
    Private ReadOnly Property AuditPath As String
        Get
            Dim tResult As String = SPICommonSource.cSPI.SharedDataFolder & "\{FA98661C-6BD7-443e-A77A-032E2DA14306}\"
            If Not System.IO.Directory.Exists(tResult) Then
                System.IO.Directory.CreateDirectory(tResult)
                System.IO.File.SetAttributes(tResult.Substring(0, tResult.Length - 1), System.IO.FileAttributes.Hidden Or System.IO.FileAttributes.System)
            End If
            Return tResult
        End Get
    End Property

    Private ReadOnly Property AuditFileName As String
        Get
            ' There is one audit file per primary product, named by the product id's number; for
            ' example, an id of 12 gives 12.adt. The license must be loaded for the primary
            ' product to be known.
            Return CInt(cSPILicense.PrimaryProductId).ToString & ".adt"
        End Get

    End Property

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' False selects full cleanup, including the shared database object used by every instance.
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(FromFinalize As Boolean)
        Const _RtnName As String = "Dispose"
        Dim _Rtn As Integer
        Try
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName & " FromFinalize=" & FromFinalize, -2)

            If m_cSPILicense IsNot Nothing Then
                m_cSPILicense.Dispose()
                m_cSPILicense = Nothing
            End If

            ' Only explicit disposal frees the shared database access object; after that, every
            ' instance sees Nothing in cSyncDBAccess.
            If Not FromFinalize Then
                cSyncDBAccess.DataAdapterFreeAll()
                cSyncDBAccess.Dispose()
                cSyncDBAccess = Nothing

            End If

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            SPICommonSource.cSPI.SPI_DebugNotify("", MsgBoxStyle.Critical, False)
        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try
    End Sub

    ''' <summary>
    ''' Counts three things for one product: activated primary-license machines (the return value),
    ''' temporary client license requests still needing activation, and deactivated primary
    ''' machines. A client request counts as needing activation only without NetUsed, and a
    ''' workstation request only without CheckSStraySvc as well.
    ''' </summary>
    Friend Function NumActivated(ByVal ProdId As DorleTra.MELRADEXCommon.ProductIds, ByRef NumNeedActivation As Integer, ByRef NumDeactivated As Integer) As Integer
        Const _RtnName As String = "NumActivated"
        Dim _Rtn As Integer

        Dim tResult As Integer = 0
        NumNeedActivation = 0
        NumDeactivated = 0

        Try
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)

            With cSPILicense.LicenseSummary(ProdId)
                If .ActiveMachines IsNot Nothing Then
                    For Each ActMachine As KeyValuePair(Of String, SPILicense.SPI_ActiveMachine) In .ActiveMachines
                        Dim ThisActiveMachine As SPILicense.SPI_ActiveMachine = ActMachine.Value

                        If ThisActiveMachine.FromPrimaryLicense AndAlso Not ThisActiveMachine.IsLicensed Then
                            NumDeactivated += 1
                        Else

                            If (ThisActiveMachine.ServerCount > 0 OrElse ThisActiveMachine.WorkstationCount > 0) Then
                                If ThisActiveMachine.FromPrimaryLicense Then
                                    tResult += 1
                                ElseIf ThisActiveMachine.FromTempLicense Then
                                    If (ThisActiveMachine.Flags And (SPILicense.Activations_Flags.ClientLic Or SPILicense.Activations_Flags.NetUsed)) = SPILicense.Activations_Flags.ClientLic Then
                                        If ThisActiveMachine.WorkstationCount = 0 OrElse (ThisActiveMachine.Flags And SPILicense.Activations_Flags.CheckSStraySvc) = 0 Then
                                            NumNeedActivation += 1
                                        End If
                                    End If
                                End If
                            End If
                            ThisActiveMachine = Nothing
                        End If
                    Next
                End If
            End With

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            Throw
        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try
        Return tResult
    End Function

#Region "Methods for legacy interface"

    ''' <summary>
    ''' True when the ArchiveSourcePlus summary has any server or workstation licenses.
    ''' </summary>
    Public ReadOnly Property ArchiveLicense As Boolean
        Get
            With cSPILicense.LicenseSummary(DorleTra.MELRADEXCommon.ProductIds.ArchiveSourcePlus)
                Return .Servers > 0 OrElse .Workstations > 0
            End With
        End Get
    End Property

    Public ReadOnly Property LicensedCompany As String
        Get
            Return cSPILicense.LicensedOrgName
        End Get
    End Property

    Public ReadOnly Property LicensedOrgId As String
        Get
            Return cSPILicense.LicensedOrgId.ToString
        End Get
    End Property


    Public Sub LoadLicenses(ByVal JetPath As String, ByVal SQLServerName As String, ByVal SQLFailServer As String, ByVal SQLDBName As String, ByVal Register1 As String, ByVal Register2 As String)
        Dim DBToken As Integer
        Try
            ' Loads licenses with no dialog and no server update. GetLicenses reports errors in
            ' its message argument, which is discarded here.
            GetLicenses(False, False, JetPath, SQLServerName, SQLFailServer, SQLDBName, Register1, Register2, DBToken, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when licenses are usable, or when a user interface exists; in that case
    ''' interactive programs keep running and show a message instead.
    ''' </summary>
    Public Function VerifyLicense(ByVal ForceScan As Boolean, ByVal JetPath As String, ByVal SQLServerName As String, ByVal SQLFailServer As String, ByVal SQLDBName As String, ByVal Register1 As String, ByVal Register2 As String, ByVal UpdateServers As Boolean) As Boolean
        Const _RtnName As String = "VerifyLicense"
        Dim _Rtn As Integer

        Dim tDBToken As Integer

        Dim OSType As String = ""
        Dim MsgToLog As String = ""
        Dim bHasLicenses As Boolean = False
        Dim bGetSSLic As Boolean = False
        Try
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)

            Try
                ' Errors are ignored here; the summary count below decides the result.
                GetLicenses(ForceScan, False, JetPath, SQLServerName, SQLFailServer, SQLDBName, Register1, Register2, tDBToken, UpdateServers)

            Catch ex As Exception
            End Try

            bHasLicenses = cSPILicense.LicenseSummaries.Count > 0

            ' Waits for the token GetLicenses returned, which is 0 if GetLicenses failed before
            ' assigning it.
            cSyncCommon.WaitForToken(tDBToken)

            If Not bHasLicenses Then
                ' Without licenses, the Migrate program prepares to offer the SureSync license
                ' dialog after the alert.
                If SPICommonSource.cSPI.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.Migrate Then
                    bGetSSLic = True
                    MsgToLog = String.Format(SPICommonSource.SPI_Msg(6446), SPICommonSource.cSPI.ProductName) & ControlChars.CrLf & ControlChars.CrLf & SPICommonSource.SPI_Msg(6447) & SPICommonSource.SPI_Msg(6448)
                Else
                    MsgToLog = String.Format(SPICommonSource.SPI_Msg(2863), SPICommonSource.cSPI.ProductName) & SPICommonSource.SPI_Msg(2864)
                End If

                bHasLicenses = Not SPICommonSource.cSPI.NoUserInterface
            Else
                Try
                    ' ProductOptions\ProductType is WinNT on workstation editions of Windows. If
                    ' the key cannot be read, OSType stays empty and the machine is treated as a
                    ' server.
                    Dim RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\ProductOptions", False)
                    If RegKey IsNot Nothing Then
                        OSType = RegKey.GetValue("ProductType")
                        RegKey.Close()
                        RegKey = Nothing
                    End If
                Catch ex As Exception
                    SPICommonSource.cSPI.SPI_ErrAttach(, , , , , , , , ex)
                End Try
                ' On a server operating system, SyncPlus and MigratePlus need at least one server
                ' license.
                If UCase(OSType) <> "WINNT" Then
                    If SPICommonSource.cSPI.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.SyncPlus OrElse SPICommonSource.cSPI.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.MigratePlus Then
                        bHasLicenses = 0 < cSPILicense.LicenseSummary(SPICommonSource.cSPI.MELRADEX_ProductId).Servers
                        If Not bHasLicenses Then
                            MsgToLog = String.Format(SPICommonSource.SPI_Msg(1962), SPICommonSource.cSPI.ProductName, SPICommonSource.cSPI.ProductName) & SPICommonSource.SPI_Msg(1963)
                            bHasLicenses = Not SPICommonSource.cSPI.NoUserInterface
                        End If
                    End If
                End If
            End If

            If Len(MsgToLog) > 0 Then
                If Not SPICommonSource.cSPI.NoUserInterface Then
                    g_WPFThemes.DisplayAlert(MsgToLog, Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400)
                    If bGetSSLic Then
                        ' Opens the license dialog with a server update, so a Migrate user can
                        ' supply a license right after the alert.
                        GetSureSyncLicenses(JetPath, SQLServerName, SQLFailServer, SQLDBName, Register1, Register2, Nothing, True)
                    End If
                End If
                ' The agent logs through cSyncCommon, with Warning when the product is still
                ' usable and Caution otherwise. Other programs write a warning event and set the
                ' license alert status when the product is unusable.
                If SPICommonSource.cSPI.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.Agent Then
                    SPICommonSource.cSPI.MELRADEX_ErrClear()
                    If bHasLicenses Then
                        cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.Event_Warning, DorleTra.MELRADEXCommon.EventCategory.License, MsgToLog)
                    Else
                        cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.Caution, DorleTra.MELRADEXCommon.EventCategory.License, MsgToLog)
                    End If
                Else
                    SPICommonSource.cSPI.MELRADEX_LogEvent(MsgToLog, EventLogEntryType.Warning)
                    If Not bHasLicenses Then
                        cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.UserLicenseFileAlert
                    End If
                End If
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try

        Return bHasLicenses
    End Function

    Public Function GetSureSyncLicenses(ByVal JetPath As String, ByVal SQLServerName As String, ByVal SQLFailServer As String, ByVal SQLDBName As String, ByVal Register1 As String, ByVal Register2 As String, ByVal ParentForm As System.Windows.Window, ByVal DisplayLicenses As Boolean) As Boolean
        Const _RtnName As String = "GetSureSyncLicenses"
        Dim _Rtn As Integer
        Dim tDBToken As Integer
        Dim rVal As Boolean = False
        Dim strMsg As String
        Try
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)

            Try
                strMsg = ""
                ' UpdateServers is True here, so usage is recounted, and DisplayLicenses decides
                ' whether the dialog opens. Messages go to strMsg and are not returned.
                GetLicenses(False, DisplayLicenses, JetPath, SQLServerName, SQLFailServer, SQLDBName, Register1, Register2, tDBToken, True, ParentForm, "", strMsg)
                rVal = cSPILicense.LicenseSummaries.Count > 0

            Catch ex As Exception
                SPICommonSource.SPI_AssertErrAttach(ex)
            End Try

            ' Waits even after a failure, in which case the token is 0.
            cSyncCommon.WaitForToken(tDBToken)


        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try

        Return rVal

    End Function

    Public Sub DisplayActive()
        Const _RtnName As String = "DisplayActive"
        Dim _Rtn As Integer
        Try
            _Rtn = SPICommonSource.cSPI.SPI_RoutinePush(ModuleName & "." & _RtnName, -2)

            'Remove the audit file
            If System.IO.File.Exists(AuditPath & AuditFileName) Then
                System.IO.File.Delete(AuditPath & AuditFileName)
            End If

            ' Removing the audit file and the TL and TL-1 rows discards all temporary activations.
            If cSyncDBAccess.cADONet.IsJet Then
                ' Jet accepts "delete *", while SQL Server uses "delete" without a column list.
                cSyncDBAccess.cADONet.ExecuteCmd("delete * from Licenses where Serial='TL'")
                cSyncDBAccess.cADONet.ExecuteCmd("delete * from Licenses where Serial='TL-1'")
            Else
                cSyncDBAccess.cADONet.ExecuteCmd("delete Licenses where Serial='TL'")
                cSyncDBAccess.cADONet.ExecuteCmd("delete Licenses where Serial='TL-1'")
            End If

            If SPICommonSource.cSPI.ProductCategory = DorleTra.MELRADEXCommon.ProductCategories.Sync Then
                ' For sync products, BusyMachine is cleared on every relation root; the SyncPlus
                ' usage count in MarkServerRecords reads that column.
                cSyncDBAccess.cADONet.ExecuteCmd("Update RelationRoots Set BusyMachine='', AlterDate=" & cSyncDBAccess.cADONet.SQLDateTime(Date.UtcNow))
            End If

        Catch ex As Exception
            SPICommonSource.SPI_AssertErrAttach(ex)
            Throw
        Finally
            SPICommonSource.cSPI.SPI_RoutinePop(_Rtn)
        End Try

    End Sub

#End Region

    Private Sub ServerSet_GettingServerInfo(ServerName As String)
        RaiseEvent GettingServerInfo(ServerName)
    End Sub

    ''' <summary>
    ''' Builds or enriches an exception from the event arguments. A new one is created when none is
    ''' passed; otherwise its severity is raised if the event's is higher, an unset category is
    ''' filled and the description is appended. The agent logs it through cSyncCommon, and other
    ''' programs write its message as a warning event.
    ''' </summary>
    Private Sub ServerSet_ServerSet_LogEvent(ByVal EventSeverity As DorleTra.MELRADEXCommon.EventSeverity, ByVal EventCategory As DorleTra.MELRADEXCommon.EventCategory, ByVal EventDesc As String, ByVal FileName As String, ByVal ForceEntry As Boolean, ByVal AgentName As String, ByVal SPIException As DorleTra.MELRADEXException)
        If SPIException Is Nothing Then
            SPIException = New DorleTra.MELRADEXException(SPICommonSource.cSPI,
                                                          SPIException, 0, EventDesc, EventSeverity, EventCategory, "")
        Else
            If SPIException.EventSeverity < EventSeverity Then SPIException.EventSeverity = EventSeverity
            If SPIException.EventCategory = 0 Then SPIException.EventCategory = EventCategory
            If Len(EventDesc) > 0 Then SPIException.AddMessage(EventDesc)
        End If

        If SPICommonSource.cSPI.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.Agent Then
            cSyncCommon.LogEvent(SPIException, AgentName, FileName, ForceEntry)
        Else
            SPICommonSource.cSPI.MELRADEX_LogEvent(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(SPIException), EventLogEntryType.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Only SyncSQLDriver is excluded; its usage comes from activations rather than from server
    ''' records.
    ''' </summary>
    Private Function UsesServersTable(ByVal ProductId As DorleTra.MELRADEXCommon.ProductIds) As Boolean
        Select Case ProductId
            Case DorleTra.MELRADEXCommon.ProductIds.SyncSQLDriver
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Returns a text dump of every summary, each as the product name followed by the summary's
    ''' ToString.
    ''' </summary>
    Public Function DisplayLicenses() As String
        Dim sb As New Text.StringBuilder(8192)

        For Each LicSummaryRec As KeyValuePair(Of DorleTra.MELRADEXCommon.ProductIds, SPILicense.SPI_LicenseSummary) In cSPILicense.LicenseSummaries
            sb.AppendFormat("Product={0}", LicSummaryRec.Key.ToString)
            sb.Append(ControlChars.CrLf)
            sb.AppendLine(LicSummaryRec.Value.ToString)
            sb.Append(ControlChars.CrLf)
        Next

        Return sb.ToString

    End Function
End Class
