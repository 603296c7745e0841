' Migrates a stored database to the current format and reports the outcome to the welcome form.
' Two BackgroundWorker handlers do the work off the UI thread: one copies every table in a fixed
' order and ends with CopyDatabaseFinish, the other picks a conversion chain by version number.
' Both completion handlers store any escaped exception in m_CopyError and pass a Boolean to
' m_WelcomeForm.SetTaskComplete. RenameJetDatabase swaps the converted file into place behind a
' backup, and UpgradeTranslations re-encrypts stored values. RemoveLocalAgentReferences points
' RootPaths rows with AgentId 0 at a real server.
Imports System.IO
Imports DorleTra
Imports SyncDBLib
Imports SyviRel
Imports System.Windows
Imports System.Windows.Input
Imports PelneVex
Imports System.Runtime.InteropServices
Imports SPILicenseLib4
Imports System.ComponentModel
Imports GalbeTec.ThemeHandler
Imports SPICommonSource

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable

    ''' <summary>
    ''' Set on the first failure in UpgradeTranslations so its alert appears once per instance,
    ''' while every later failure is still logged; nothing shown here resets it.
    ''' </summary>
    Private m_PassKeyErrorFlagged As Boolean

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error read the failure code; frees the hash object
    ''' made by WinAPIs.CryptCreateHash.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function CryptDestroyHash(ByVal hHash As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Frees the provider context taken by WinAPIs.CryptAcquireContext; the flags argument is
    ''' passed as 0.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Swaps files in two moves, old database to the backup path and then new database to the old
    ''' name, each retried for up to 20 seconds. Returns True only when the second move succeeds. If
    ''' the first move times out nothing has moved. If the second times out, the original is already
    ''' at the backup path, which the alert tells the user.
    ''' </summary>
    Private Function RenameJetDatabase() As Boolean
        Dim bAns As Boolean = False

        ' Rename the old database to the backup path
        Dim ExitTime As Date = Date.UtcNow.AddSeconds(20)
        ' Each failed move is logged and retried after a one-second sleep, giving roughly 20
        ' attempts before the deadline passes.
        Do While True
            Try
                ' File.Move fails if the destination already exists or the source is locked, so a
                ' leftover backup file makes every attempt fail until the deadline.
                System.IO.File.Move(Me.m_OldDataSource, Me.m_BackupDBPath)
                Exit Do
            Catch ex As Exception
                cSPI.SPI_ErrAttach(0, , True, , , , , , ex)
                ' The deadline is checked only after a failure, so at least one attempt is always
                ' made.
                If Date.UtcNow > ExitTime Then
                    Globals.g_WPFThemes.DisplayAlert(SPI_Msg(SE.SPiUseNameCase3620) & String.Format(SPI_Msg(SE.SPIAlertMsg5656), Me.m_OldDataSource) & String.Format(SPI_Msg(SE.SPIAlertMsg3236), Me.m_NewDataSource, Me.m_OldDataSource), , , WindowStartupLocation.CenterOwner, , 400)
                    Return bAns
                End If
                cSPI.MELRADEX_Sleep(1000)

            End Try
        Loop

        ' Rename the new database to the original name
        ExitTime = Date.UtcNow.AddSeconds(20)
        ' The deadline was reset just above, so the second move gets its own full 20 seconds
        ' whatever the first one used.
        Do While True
            Try
                System.IO.File.Move(Me.m_NewDataSource, Me.m_OldDataSource)
                bAns = True
                Exit Do
            Catch ex As Exception
                cSPI.SPI_ErrAttach(0, , True, , , , , , ex)
                If Date.UtcNow > ExitTime Then
                    Globals.g_WPFThemes.DisplayAlert(SPI_Msg(SE.SPiUseNameCase3620) & String.Format(SPI_Msg(SE.SPIAlertMsg3235), Me.m_BackupDBPath, cSPI.ProductName) & String.Format(SPI_Msg(SE.SPIAlertMsg3236), Me.m_NewDataSource, Me.m_OldDataSource), , , WindowStartupLocation.CenterOwner, , 400)
                    ' Exit Do instead of Return leaves bAns False and falls through to the shared
                    ' Return below.
                    Exit Do
                End If
                cSPI.MELRADEX_Sleep(1000)

            End Try
        Loop

        Return bAns
    End Function

    ''' <summary>
    ''' Converts one stored value to the format made by SPICrypto.Symmetric.TranslateTo, choosing
    ''' the path by prefix. "*6" and "*7" are returned unchanged. "*4" and "*5" are decrypted with
    ''' TranslateFrom and encrypted again. "*3" gives an empty string. Any other text is decrypted
    ''' through the CryptoAPI chain of provider, MD5 hash, RC4 key and CryptDecrypt, then encrypted
    ''' with TranslateTo. Every failure returns an empty string.
    ''' </summary>
    Private Function UpgradeTranslations(ByVal SourceText As String, ByVal ItemType As Integer) As String
        Dim sAns As String = ""

        Try
            ' Trimming first keeps leading spaces from hiding a prefix; blank or whitespace-only
            ' input skips every branch and returns "".
            SourceText = Trim(SourceText)
            If Len(SourceText) <> 0 Then
                If SourceText.StartsWith("*6") OrElse SourceText.StartsWith("*7") Then
                    sAns = SourceText
                ElseIf SourceText.StartsWith("*4") OrElse SourceText.StartsWith("*5") Then
                    Using cLicense As New SPILicense(cSPI)
                        sAns = SPICrypto.Symmetric.TranslateTo(SPICrypto.Symmetric.TranslateFrom(SourceText, ItemType), ItemType)
                    End Using
                ElseIf SourceText = "*3" Then
                    ' An empty translation. Do nothing.

                Else
                    ' Get crypto provider handle
                    Dim HProvider As IntPtr = System.IntPtr.Zero
                    ' If the context can't be acquired, no handle exists, so this branch releases
                    ' nothing.
                    If Not WinAPIs.CryptAcquireContext(HProvider,
                                                   "SPIAgentBase",
                                                   "Microsoft Base Cryptographic Provider v1.0",
                                                   CommonConstants.PROV_RSA_FULL,
                                                   40) Then

                        If cSPI.cSPILog.LogIsActive Then
                            ' The error code is read at once, before any other call can replace
                            ' the thread's last Win32 error.
                            Dim nError As Integer = Marshal.GetLastWin32Error()
                            cSPI.cSPILog.InsertMsg($"Error={nError} 0x{nError:x}, {SPICommon.DecodeAPIError(nError)}, from CryptAcquireContext. Encrypted value set to an empty string. ", True, True)
                        End If
                        If Not m_PassKeyErrorFlagged Then
                            Globals.g_WPFThemes.DisplayAlert(SPI_Msg(SE.SPIAlertMsg6494) & SPI_Msg(SE.SPIAlertMsg6495), , , WindowStartupLocation.CenterOwner, , 400)
                            m_PassKeyErrorFlagged = True
                        End If

                    Else
                        ' Create the key hash from the passkey
                        Dim HHash As IntPtr = System.IntPtr.Zero
                        ' On success the hash must be destroyed, at the CryptDestroyHash call
                        ' below, before the provider context is released.
                        If Not WinAPIs.CryptCreateHash(HProvider, CommonConstants.CALG_MD5, IntPtr.Zero, 0, HHash) Then
                            If cSPI.cSPILog.LogIsActive Then
                                Dim nError As Integer = Marshal.GetLastWin32Error()
                                cSPI.cSPILog.InsertMsg($"Error={nError} 0x{nError:x}, {SPICommon.DecodeAPIError(nError)}, from CryptCreateHash. Encrypted value set to an empty string. ", True, True)
                            End If
                            If Not m_PassKeyErrorFlagged Then
                                Globals.g_WPFThemes.DisplayAlert(SPI_Msg(SE.SPIAlertMsg6494) & SPI_Msg(SE.SPIAlertMsg6495), , , WindowStartupLocation.CenterOwner, , 400)
                                m_PassKeyErrorFlagged = True
                            End If

                        Else
                            ' Create the key handle from the key hash
                            Dim HKey As IntPtr = System.IntPtr.Zero
                            ' Builds the RC4 key from the hash object; both branches below destroy
                            ' the key once it exists.
                            If Not WinAPIs.CryptDeriveKey(HProvider, CommonConstants.CALG_RC4, HHash, 0, HKey) Then
                                If cSPI.cSPILog.LogIsActive Then
                                    Dim nError As Integer = Marshal.GetLastWin32Error()
                                    cSPI.cSPILog.InsertMsg($"Error={nError} 0x{nError:x}, {SPICommon.DecodeAPIError(nError)}, from CryptDeriveKey. Encrypted value set to an empty string. ", True, True)
                                End If
                                If Not m_PassKeyErrorFlagged Then
                                    Globals.g_WPFThemes.DisplayAlert(SPI_Msg(SE.SPIAlertMsg6494) & SPI_Msg(SE.SPIAlertMsg6495), , , WindowStartupLocation.CenterOwner, , 400)
                                    m_PassKeyErrorFlagged = True
                                End If

                            Else
                                ' CryptDecrypt works in place, so the buffer starts with the
                                ' ciphertext and a capacity of 256. The length passed is the
                                ' trimmed source length, and the final-block flag is True.
                                Dim bufDecrypted = New System.Text.StringBuilder(SourceText, 256)
                                If Not WinAPIs.CryptDecrypt(HKey, (New IntPtr(0)), True, 0, bufDecrypted, Len(SourceText)) Then
                                    If cSPI.cSPILog.LogIsActive Then
                                        Dim nError As Integer = Marshal.GetLastWin32Error()
                                        cSPI.cSPILog.InsertMsg($"Error={nError} 0x{nError:x}, {SPICommon.DecodeAPIError(nError)}, from CryptDecrypt. Encrypted value set to an empty string. ", True, True)
                                    End If
                                    If Not m_PassKeyErrorFlagged Then
                                        Globals.g_WPFThemes.DisplayAlert(SPI_Msg(SE.SPIAlertMsg6494) & SPI_Msg(SE.SPIAlertMsg6495), , , WindowStartupLocation.CenterOwner, , 400)
                                        m_PassKeyErrorFlagged = True
                                    End If
                                    ' The key is destroyed on the failure path too; sAns stays ""
                                    ' and the hash and context are released below.
                                    WinAPIs.CryptDestroyKey(HKey)

                                Else
                                    ' We've got the translated final string. Encrypt it.
                                    WinAPIs.CryptDestroyKey(HKey)

                                    Using cLicense As New SPILicense(cSPI)
                                        ' The decrypted plain text is encrypted again in the
                                        ' current format; the key was already destroyed just
                                        ' above, since it isn't needed for this step.
                                        sAns = SPICrypto.Symmetric.TranslateTo(bufDecrypted.ToString, ItemType)
                                    End Using

                                End If

                            End If
                            ' Handles are freed in reverse order of creation: key, then hash, then
                            ' provider context.
                            CryptDestroyHash(HHash)

                        End If
                        CryptReleaseContext(HProvider, 0)

                    End If

                End If

            End If

        Catch ex As Exception
            ' Any exception, including one from TranslateFrom or TranslateTo, leaves sAns at "",
            ' so the caller gets an empty value, as in the logged failure paths.
            SPI_AssertErrAttach(ex)
            If Not m_PassKeyErrorFlagged Then
                Globals.g_WPFThemes.DisplayAlert(SPI_Msg(SE.SPIAlertMsg6494) & SPI_Msg(SE.SPIAlertMsg6495), , , WindowStartupLocation.CenterOwner, , 400)
                m_PassKeyErrorFlagged = True
            End If

        End Try

        Return sAns
    End Function

    ''' <summary>
    ''' Runs on the worker thread and copies the tables in a fixed order that later tables depend
    ''' on. The return value of CopyDatabaseFinish is the only way e.Result becomes True.
    ''' </summary>
    Private Sub m_BackgroundCopy_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles m_BackgroundCopy.DoWork
        Const sRoutineId As String = "SPISyncUtil.m_BackgroundCopy_DoWork"
        ' Preset to False because the Catch below swallows exceptions; RunWorkerCompleted then
        ' sees no error and reads this value.
        e.Result = False
        Dim RoutineId As Integer

        Try
            ' Push and Pop bracket the routine; Pop is in Finally, so it runs on every exit path,
            ' with RoutineId still 0 if the push itself threw.
            RoutineId = cSPI.SPI_RoutinePush(sRoutineId)

            CopyControlTable(m_CurrentDBVersion)

            CopyDesktopFoldersTable(m_CurrentDBVersion)

            CopyServersTable(m_CurrentDBVersion)

            CopyAgentConfigsTable(m_CurrentDBVersion)

            CopyAgentAdaptersTable(m_CurrentDBVersion)

            CopyAgentConnectionsTable(m_CurrentDBVersion)

            CopyLicensesTable(m_CurrentDBVersion)

            CopyRelationRootsTable(m_CurrentDBVersion)

            CopyRootPathsTable(m_CurrentDBVersion)

            CopySecurityTable(m_CurrentDBVersion)

            CopySchedulesTable(m_CurrentDBVersion)

            CopyJobDefinitionsTable(m_CurrentDBVersion)

            CopyQueueTable(m_CurrentDBVersion)

            CopyArchiveRulesTable(m_CurrentDBVersion)

            CopyArchiveRuleIntervalsTable(m_CurrentDBVersion)
            ' Default archive rules are created after both archive-rule tables are copied and
            ' before the relation rules that follow.
            CreateDefaultArchiveRules()
            CopyRelationRulesTable(m_CurrentDBVersion)

            CopyJobLogTable(m_CurrentDBVersion)

            CopySmtpProfilesTable(m_CurrentDBVersion)

            CopyAlertDefnsTable(m_CurrentDBVersion)

            CopyFtpProfilesTable(m_CurrentDBVersion)

            CopyPriorityDefinitionsTable(m_CurrentDBVersion)

            ' These must be imported after the RelationRoots, etc
            '
            CopyMonitorIntervalsTable(m_CurrentDBVersion)
            CopyJobStatisticsTable(m_CurrentDBVersion)

            ' The False argument is passed as the first parameter of CopyJobTables; this call
            ' comes after the statistics and monitor intervals copied above.
            CopyJobTables(False, m_CurrentDBVersion)

            ' Create the default security.

            CreateDefaultSecurity()

            ' Alert filters and alerts are copied only after the default security has been
            ' created.
            CopyAlertFiltersTable(m_CurrentDBVersion)

            CopyAlertsTable(m_CurrentDBVersion)

            ' The worker's outcome is exactly the Boolean returned by CopyDatabaseFinish.
            e.Result = CopyDatabaseFinish()

        Catch ex As Exception
            AssertDebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the context that called RunWorkerAsync. e.Error is set only
    ''' when an exception escapes DoWork, and reading e.Result in that case would throw, so the
    ''' error is checked first.
    ''' </summary>
    Private Sub m_BackgroundCopy_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles m_BackgroundCopy.RunWorkerCompleted

        If e.Error IsNot Nothing Then
            Me.m_CopyError = e.Error
            Me.m_WelcomeForm.SetTaskComplete(False)
        Else
            Me.m_WelcomeForm.SetTaskComplete(CBool(e.Result))
        End If

    End Sub

    ''' <summary>
    ''' Reads the current database version from e.Argument and runs the matching conversion. 60 and
    ''' up uses the 6x/7x converter, 50–59 the 5x, 40–49 the 4x, and 31–39 the 3x chain. Example: 31
    ''' runs ConvertDatabase31to32 and then ConvertDatabase32ToCurrent, while 35 runs only the
    ''' second. A missing argument leaves the version at 0.
    ''' </summary>
    Private Sub m_UpgradeDatabase_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_UpgradeDatabase.DoWork
        Const sRoutineId As String = "SPISyncUtil.m_UpgradeDatabase_DoWork"
        Dim RoutineId As Integer
        Dim CurrentDBVersion As Integer

        Try
            Dim bAns As Boolean

            RoutineId = cSPI.SPI_RoutinePush(sRoutineId)

            If e.Argument IsNot Nothing Then
                CurrentDBVersion = CInt(e.Argument)
            End If

            ' The ranges are tested from highest to lowest, so each version matches exactly one
            ' branch; a value below 31 matches none.
            If CurrentDBVersion >= 60 Then
                bAns = ConvertDatabase6x7xtoCurrent(CurrentDBVersion)
                If Not bAns Then
                    Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(SE.SPIAlertMsg3231), cSPI.ProductName) & SPI_Msg(SE.SPIAlertMsg921), , , WindowStartupLocation.CenterOwner, , 400)
                    e.Result = False
                    Exit Sub
                End If

            ElseIf CurrentDBVersion >= 50 Then
                bAns = ConvertDatabase5xToCurrent(CurrentDBVersion)
                If Not bAns Then
                    Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(SE.SPIAlertMsg3231), cSPI.ProductName) & SPI_Msg(SE.SPIAlertMsg921), , , WindowStartupLocation.CenterOwner, , 400)
                    e.Result = False
                    Exit Sub
                End If

            ElseIf CurrentDBVersion >= 40 Then
                bAns = ConvertDatabase4xToCurrent(CurrentDBVersion)
                If Not bAns Then
                    Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(SE.SPIAlertMsg3231), cSPI.ProductName) & SPI_Msg(SE.SPIAlertMsg921), , , WindowStartupLocation.CenterOwner, , 400)
                    e.Result = False
                    Exit Sub
                End If

            ElseIf CurrentDBVersion >= 31 Then
                ' Only version 31 needs the extra step to 32 before the shared 32-to-current
                ' conversion.
                If CurrentDBVersion = 31 Then
                    bAns = ConvertDatabase31to32()
                    If Not bAns Then
                        Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(SE.SPIAlertMsg3231), cSPI.ProductName) & SPI_Msg(SE.SPIAlertMsg921), , , WindowStartupLocation.CenterOwner, , 400)
                        e.Result = False
                        Exit Sub
                    End If
                End If
                bAns = ConvertDatabase32ToCurrent()
                If Not bAns Then
                    Globals.g_WPFThemes.DisplayAlert(String.Format(SPI_Msg(SE.SPIAlertMsg3231), cSPI.ProductName) & SPI_Msg(SE.SPIAlertMsg921), , , WindowStartupLocation.CenterOwner, , 400)
                    e.Result = False
                    Exit Sub
                End If
            End If
            ' Also reached for a version below 31 or a missing argument, where nothing was
            ' converted.
            e.Result = True

        Catch ex As Exception
            ' After a caught exception e.Result is never assigned, so it stays Nothing and
            ' CBool(Nothing) gives False in the completion handler.
            AssertDebugNotify(ex)
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

    ''' <summary>
    ''' Same handling as the copy worker's completion, and it shares m_CopyError and the welcome
    ''' form.
    ''' </summary>
    Private Sub m_UpgradeDatabase_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_UpgradeDatabase.RunWorkerCompleted

        If e.Error IsNot Nothing Then
            Me.m_CopyError = e.Error
            Me.m_WelcomeForm.SetTaskComplete(False)
        Else
            Me.m_WelcomeForm.SetTaskComplete(CBool(e.Result))
        End If

    End Sub

    ''' <summary>
    ''' Tests that the main window both exists and is visible before making it the owner; otherwise
    ''' the window is centered on the screen.
    ''' </summary>
    Private Sub SetWinOwner(ByVal Win As System.Windows.Window)
        ' Get a Window to float above its owner, or be centered when the
        ' main window isn't visible
        If System.Windows.Application.Current.MainWindow IsNot Nothing AndAlso
            System.Windows.Application.Current.MainWindow.IsVisible Then
            Win.Owner = System.Windows.Application.Current.MainWindow
        Else
            Win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If
    End Sub

    ''' <summary>
    ''' Replaces AgentId 0 in RootPaths with a real server, preferring a Scheduler, and warns the
    ''' user through alerts. When no such rows exist it only copies AgentId into ServerId where
    ''' ServerId is 0. Errors are reported and swallowed, so callers aren't told of a failure.
    ''' </summary>
    Private Sub RemoveLocalAgentReferences()
        Const sRoutineId As String = "SPISyncUtil.RemoveLocalAgentReferences"
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(sRoutineId)

            ' Does this DB even need to be fixed up?

            Dim oCount As Object = Nothing
            cAdoNet.ExecuteCmd("select count(*) from RootPaths where AgentId=0 ",
                               CommandType.Text, 600, , ,
                               oCount, True)
            ' The count comes back through the oCount output argument; Nothing or zero takes the
            ' Else branch below.
            If oCount IsNot Nothing AndAlso
            CInt(oCount) > 0 Then

                ' Any server which is a Scheduler is available. If there are multiple then pick the first.
                '

                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Servers, True)
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Servers)

                Dim BestScheduler As DBTables.ServersRow = Nothing
                Dim bMultipleSchedulers As Boolean
                ' Every server with HasScheduler gets the Scheduler bit added to ProductUse if it
                ' lacks it. The first such server is chosen, and any later one sets
                ' bMultipleSchedulers.
                For Each s As DBTables.ServersRow In cSyncDBAccess.Tables.Servers
                    With s
                        If .HasScheduler Then
                            If (.ProductUse And DBTables.ServersDataTable.ProductUseEnum.Scheduler) = 0 Then
                                .ProductUse = .ProductUse Or DBTables.ServersDataTable.ProductUseEnum.Scheduler
                            End If
                            If BestScheduler Is Nothing Then
                                BestScheduler = s
                            Else
                                bMultipleSchedulers = True
                            End If

                        End If

                    End With
                Next

                ' Fix up the servers table and report it
                '
                If BestScheduler IsNot Nothing Then
                    ' ProductUse changes exist only when a scheduler was found, so the table is
                    ' saved only in this branch.
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)

                ElseIf BestScheduler Is Nothing Then
                    If cSyncDBAccess.Tables.Servers.Count = 0 Then
                        If cSPI.cSPILog.LogIsActive Then
                            cSPI.cSPILog.InsertMsg("ServerSet is empty.", True, True)
                        End If
                        ' With no servers there is nothing to point the rows at; RootPaths stays
                        ' unchanged, and Finally still pops the routine.
                        Exit Sub
                    End If
                    ' Without a scheduler, prefer the server whose name matches the local computer
                    ' name, compared in upper case, and otherwise take the first row.
                    BestScheduler = (From s In cSyncDBAccess.Tables.Servers Where s.ServerName.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper Select s).FirstOrDefault
                    If BestScheduler Is Nothing Then
                        BestScheduler = cSyncDBAccess.Tables.Servers(0)
                    End If

                End If

                Dim AgentlessRelations As New DataTable
                ' The affected relations are read before the updates below, so the alert lists the
                ' rows as they were.
                cAdoNet.FillDataTable("Select Distinct rr.RelationName, rr.RelationId, rp.RootNumber, rp.RootPath from RelationRoots as rr inner join RootPaths as rp on rp.RelationId = rr.RelationId Where rp.AgentId = 0 ", False, , , , , , , AgentlessRelations)

                Dim sb As New System.Text.StringBuilder(4096)
                For Each row As System.Data.DataRow In AgentlessRelations.Rows
                    sb.Append(Environment.NewLine)
                    sb.AppendFormat("Job={0}, Root Path={1}", CStr(row("RelationName")), CStr(row("RootPath")))

                Next

                If bMultipleSchedulers Then
                    sb.Append(Environment.NewLine)
                    sb.AppendLine("You have multiple Schedulers defined, but the jobs listed will be changed to access only one of those servers. Please review your jobs to ensure they are referencing the intended servers. ")
                End If

                Globals.g_WPFThemes.DisplayAlert("You have Jobs that reference a ""local agent"", a practice that is no longer permitted. " &
                                        String.Format("The Jobs listed below will be altered to reference '{0}' as an agent. ", BestScheduler.ServerName) & Environment.NewLine &
                                        sb.ToString, , , WindowStartupLocation.CenterOwner, , 400
                            )

                '  Update the RootPaths table so that ServerId is the machine where the containing folder would
                '  actually be. ALSO, what is presently the ServerId now becomes the AgentId so we reversed everything.
                '
                Dim rowcount As Integer
                If cAdoNet.IsJet Then
                    ' Three updates run in order. First, rows with a drive-letter path (second
                    ' character ':') and a nonzero ServerId take that server as agent. Then any
                    ' remaining AgentId 0 becomes the chosen server. Last, ServerId 0 copies
                    ' AgentId. Example: "C:\Data" with ServerId 5 gets AgentId 5. A UNC path with
                    ' ServerId 5 gets the chosen id, say 2, and keeps ServerId 5. A row with both
                    ' ids 0 ends as 2 and 2.
                    rowcount = cAdoNet.ExecuteCmd("Update RootPaths Set AgentId=ServerId where AgentId=0 and ServerId<>0 and mid(RootPath,2,1)=':' ")
                Else
                    ' Jet uses mid and other engines use substring; both are 1-based, so position
                    ' 2 is the character after the drive letter.
                    rowcount = cAdoNet.ExecuteCmd("Update RootPaths Set AgentId=ServerId where AgentId=0 and ServerId<>0 and substring(RootPath,2,1)=':' ")
                End If

                rowcount += cAdoNet.ExecuteCmd(String.Format("Update RootPaths Set AgentId={0} where AgentId=0 ", BestScheduler.ServerId))
                rowcount += cAdoNet.ExecuteCmd("Update RootPaths Set ServerId=AgentId where ServerId=0 ")
                ' The chosen server is still used when AgentReg1 or AgentReg2 is empty; the user
                ' is only warned to fill them in.
                If Len(BestScheduler.AgentReg1) = 0 OrElse Len(BestScheduler.AgentReg2) = 0 Then
                    Globals.g_WPFThemes.DisplayAlert(String.Format("'{0}' was chosen to be used for your old ""Local agents"", but it lacks a user name and password. ",
                                                    BestScheduler.ServerName) & "You must update this agent configuration to supply these values or your jobs will fail. ", , , WindowStartupLocation.CenterOwner, , 400)
                End If

            Else
                ' With no agentless rows, only the ServerId backfill runs.
                cAdoNet.ExecuteCmd("Update RootPaths Set ServerId=AgentId where ServerId=0 ")

            End If

        Catch ex As Exception
            ' The exception goes to DebugNotify and isn't rethrown; Return still runs the Finally
            ' block that pops the routine.
            g_WPFThemes.DebugNotify(ex, , "")
            Return

        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Sub

End Class
