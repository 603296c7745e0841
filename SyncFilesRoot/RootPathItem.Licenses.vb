#Region "Imports"
Imports System.Data.SqlClient
Imports System.IO
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal

Imports SPIStdBaseLib.SPIBase
Imports SPIStdBaseLib.SPIInput
Imports SPIStdBaseWLib.SPIBaseW

Imports SPIStdEnumLib.SPIEnums

Imports SPICom.SPICom
Imports SPISec.SPISec

Imports SPIWin32ApiLib.SPIWin32Api

Imports SPIFileIOLib.SPIFileIO

Imports SyncCommonLib.BaseXferItem
Imports SyncSQLDBLib
Imports SyncSQLDBLib.SureSyncEntities
Imports SPIComServiceSetLib
Imports QuaroTo
Imports System.Data.Objects
Imports System.Data.Entity.Core.Objects
Imports WelreRix.EntitySQLHlpr
Imports GalbeTec.WPFEnums
Imports SPIEnumsLib
#End Region

Namespace SyncFilesRoot

Partial Friend Class RootPathItem
    Implements IDisposable

    'view name (used for debug)

    'root path row (from the job)

#Region "License Verification"
#Region "VerifyLicenses - called prior to the start of each sync"
    ''' <summary>
    ''' Verify license usage thru call to license objects
    ''' </summary>
    ''' <returns>True if valid, false otherwise</returns>
    '''
    Private Function VerifyLicenses() As Boolean

        Dim lCallTrace As Integer
        Dim licValid As Boolean

        ' Stays False for any path that leaves early through Exit Function, so those paths report
        ' the licenses as not valid.
        VerifyLicenses = False
        Try

            lCallTrace = cSPI.SPIEnter(ModuleName & ".VerifyLicenses")

            'for tape based restores, return true quickly as they've been licensed already and we don't need to 
            'validate any of this stuff which is pretty time consuming
            If RelItem.HasRestoreRule Then Return True

            Dim sMsg As String = ""
            ' Runs at most twice. The first pass never enters the retry block because sMsg is
            ' still empty. If it ends with any message, the second pass sets licValid to True, so
            ' the loop stops after that pass even if messages come back.
            Do While Not licValid
                'see if this is the first time thru the loop or a retry
                If Len(sMsg) > 0 Then
                    'trap any error generated above and retry license calculation
                    If cSPI.cSPILog.LogIsActive Then
                        cSPI.cSPILog.InsertMsg("Retrying license calculation due to error:" & ControlChars.CrLf & sMsg)
                    End If
                    ' The message is cleared before the recheck, so the second pass reports only
                    ' what still fails after the recalculation.
                    sMsg = ""
                    licValid = True

                    ' The license state is recalculated before the checks run again, so the retry
                    ' can give a different result than the first pass.
                    cSyncLicense.VerifyLicense(True)
                End If

                Select Case cSPI.ProductCategory
                    Case ProductCategories.Sync
                        Dim activationMsg = VerifyActivation(cSPI.MELRADEX_ProductId)
                        If Len(activationMsg) > 0 Then
                            sMsg &= activationMsg
                        ElseIf (Server.LicensedUse And ServerLicensedUse.ProLic) = 0 Then
                            sMsg &= String.Format(SPI_Msg(MsgIds.NotActivated), Server.ServerName, _
                                                  cSPI.ProductName)
                        End If

                    Case ProductCategories.Immediate
                        'nothing to verify

                    Case ProductCategories.SQLProtect
                        'not activated/licensed

                        If IsSQLProtectSource Then
                            'Anything backing up the Sync database will automatically be SQL Protected. 
                            'Check that first, and if it is fine then we are done.  
                            'Otherwise it must be licensed below.  Do not check activation or licensing.
                            'Checking against globals as sql database isn't available for web vers...
                            If (m_RootPathRow.SQLInstance.ToUpperInvariant = cSyncDBAccess.SQLServerName.ToUpperInvariant AndAlso _
                               m_RootPathRow.SQLDatabase.ToUpperInvariant = cSyncDBAccess.SQLDatabaseName.ToUpperInvariant) Then
                                If cSPI.cSPILog.LogIsActive Then
                                    cSPI.cSPILog.InsertMsg(String.Format("No SQL Protect license needed for {0}, {1}", _
                                                                cSyncDBAccess.SQLServerName, _
                                                                cSyncDBAccess.SQLDatabaseName))
                                End If
                            Else
                                Dim activationMsg = VerifyActivation(cSPI.MELRADEX_ProductId)
                                If Len(activationMsg) > 0 Then
                                    sMsg &= activationMsg
                                ElseIf (Server.LicensedUse And ServerLicensedUse.SQLProtectLic) = 0 Then
                                    sMsg &= String.Format(SPI_Msg(MsgIds.NotActivatedProtect), Server.ServerName)
                                End If
                            End If
                        End If

                    Case Else

                        'Dim assuming local box is first in the table.
                        Dim dfltProductIsServer As Boolean = (cSyncLicense.cSPILicense.LicenseSummary(cSPI.MELRADEX_ProductId).Servers = 0)

                        If (dfltProductIsServer AndAlso (Server Is ServerSet.LocalServer)) OrElse _
                           (Not dfltProductIsServer AndAlso Server.IsServer) Then
                            'check activation now!
                            Dim activationMsg = VerifyActivation(cSPI.MELRADEX_ProductId)
                            If Len(activationMsg) > 0 Then
                                sMsg &= activationMsg
                            ElseIf (Server.LicensedUse And ServerLicensedUse.ProWebLic) = 0 Then
                                sMsg &= String.Format(SPI_Msg(MsgIds.NotActivated), Server.ServerName, _
                                                      cSPI.ProductName)
                            End If
                        End If


                End Select

                'For server, verify license for each additional service/agent for remote job
                If ServiceSet.Count > 1 OrElse SyncObjType = SyncObjectTypes.JobOfJobs Then

                    'For job of jobs, verify we have licenses for each servers/agents in the job.
                    'Moving this code here as we want to verify paid product licence even if current job has job of jobs
                    'but another job of jobs is running at the same time. (test case from bug fix 53641)
                    If ComService IsNot ServiceSet.LocalServiceItem AndAlso _
                    cSPI.ProductCategory <> ProductCategories.Immediate AndAlso _
                    cSPI.ProductCategory <> ProductCategories.SQLProtect AndAlso _
                    (AgentServer.LicensedUse And ServerLicensedUse.AgentProLic) = 0 Then
                        sMsg &= String.Format(SPI_Msg(MsgIds.NoAgentPro), AgentServer.ServerName)
                    End If
                End If

                ' A job of jobs running under a locking controller also needs ServerProLic on this
                ' server, whatever the product category.
                If SyncObjType = SyncObjectTypes.JobOfJobs _
                        AndAlso Not Globals.g_LockingController Is Nothing _
                        AndAlso (Server.LicensedUse And ServerLicensedUse.ServerProLic) = 0 Then
                    sMsg &= String.Format(SPI_Msg(MsgIds.NoServerPro), Server.ServerName)
                End If

                'check for ArchiveMgr licensing
                Dim machineHasArchiveRoot = False
                If RelItem.HasArchiveRoots AndAlso Not IsArchiveRoot Then
                    'For multiserver case, we only need to check the top level rootPath server for ArchiveMgr license.
                    'Since we call PathFromRoot for archive root only, therefore we can skip checking the license for non archiveroots.
                    'Implement a simple sql to see if the archive exist on the machine as machine has archive root will increase the speed if only the top
                    'rootpath Comserver machine has the archive root. (Test case 59813)
                    Using db As SureSyncEntities = cSyncDBAccess.CreateDBContext()
                        ' The query only asks whether a row exists. Paths with bit 1 set in Flags
                        ' are skipped, and the rule must have a non-empty archive rule id.
                        Dim rrp =
                                From rp In db.RelationRulePaths
                                Join r In db.RelationRules
                                On rp.RelationId Equals r.RelationId And rp.RuleNumber Equals r.RuleNumber
                                Where rp.RelationId = RelItem.RelationId AndAlso _
                                      rp.RootPathId = RootPathId AndAlso _
                                      (rp.Flags And 1) = 0 AndAlso _
                                      r.ArchiveRuleId <> Guid.Empty
                                Select True

                        ' FirstOrDefault on a query that selects True gives False when no row
                        ' matches, so no archive root means no ArchiveMgr check.
                        machineHasArchiveRoot = rrp.FirstOrDefault
                    End Using
                End If

                'disable license rule check only for LANwrkstn to enable drag and drop of a local rootpath in job A to local rootpath in job B 
                If Not IsArchiveRoot AndAlso machineHasArchiveRoot AndAlso _
                   (Server.LicensedUse And ServerLicensedUse.ProArchiveLic) = 0 Then
                    sMsg &= String.Format(SPI_Msg(MsgIds.NotProtect), Server.ServerName)
                    Exit Function
                End If

                ' A pass with no messages ends the loop, so the retry happens only after a
                ' failure.
                If Len(sMsg) = 0 Then Exit Do
            Loop

            ' Any message left after the last pass makes the result False.
            VerifyLicenses = (Len(sMsg) = 0)

            If Not VerifyLicenses _
            Then
                'log an error
                cSPI.SPI_ErrClear()
                cSyncCommon.LogEvent(EventSeverity.Error, EventCategory.License, sMsg, _
                    Nothing, _
                    PathWithSubstitutions, False, _
                    ComServiceName, False, 0, 0, _
                    RelItem.RelationId, False, True, _
                    Nothing, RootPathId, 0, Me(False), _
                    AlertFilter_FilterTypes.SkipLogging)
            End If        'if not verified

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            'pass error up the line
            Throw
        Finally
            ' Runs on every exit, including the early Return, Exit Function and rethrow, so each
            ' SPIEnter is always paired with an SPIExit.
            cSPI.SPIExit(lCallTrace)
        End Try

    End Function    'VerifyLicenses
#End Region

    ''' <summary>
    ''' Returns an empty string when the product needs no activation. Otherwise it returns the
    ''' activation message when no active machine matches this server name, or when the match has
    ''' the offline renewal flag and a non-zero expiration that has already passed. Any other match
    ''' returns empty.
    ''' </summary>
    Private Function VerifyActivation(ProductId As ProductIds) As String
        Dim serverActivated As Boolean = True
        Dim licSummary = cSyncLicense.cSPILicense.LicenseSummary(ProductId)

        If licSummary.ActivationRequired Then
            If licSummary.ActiveMachines IsNot Nothing Then
                For Each machine In licSummary.ActiveMachines.Values
                    ' Machine names are matched without regard to case.
                    If machine.ComputerName.Equals(Server.ServerName, StringComparison.InvariantCultureIgnoreCase) Then
                        If (machine.Flags And SPILicense.SPI_ActiveMachineFlags.OfflineRenweal) <> 0 AndAlso _
                           (machine.Expiration <> DBDateZero) AndAlso _
                           (machine.Expiration <= DateTime.UtcNow) Then
                            Exit For
                        Else
                            serverActivated = False
                            Exit For
                        End If
                    End If
                Next
            End If

            If serverActivated Then
                Return SPI_Msg(MsgIds.ActivationRequired) & _
                                        String.Format(SPI_Msg(MsgIds.NotActivatedProduct), cSPI.SPI_ProductNameAndVersionFromId(ProductId), _
                                              Server.ServerName)

            End If
        End If   'end activation

        Return String.Empty
    End Function

    Public Function PathFromRoot(Optional ByVal IncludeFile As Boolean = True, _
                                 Optional ByVal PreserveCase As Boolean = True, _
                                 Optional ByVal ArchiveSelect As Boolean = False, _
                                 Optional ByVal ArchiveFile As Boolean = False, _
                                 Optional ByVal PreviewedArchVer As Integer = 0, _
                                 Optional ByVal PreviewedArchType As ArchInternalTypes = 0) As String
        Dim FNm As String = ""

        Try

            'append the file name if needed    
            If IncludeFile Then
                ' The action name is used instead of the stored name when the stored name is
                ' empty, the tape flag marks it as a file name, or case need not be preserved.
                If Len(RootFileHist.FileName) = 0 _
                OrElse (RootFileHist.Flags And SPIEnums.FileHistFlags.TapeIsFileName) <> 0 _
                OrElse Not PreserveCase Then
                    FNm = ActnFileName
                Else
                    FNm = RootFileHist.FileName
                End If

                ' Version names are added only on archive roots, and only when the caller asks for
                ' an archive file or an archive selection.
                If IsArchiveRoot AndAlso (ArchiveFile OrElse ArchiveSelect) Then
                    'If the file in the database is an archive file, then the selection is an archive select
                    If SyncRunMode = SureSyncEnums.SyncRunModes.Preview Then
                        'only if a version has been selected in preview do we archive the name. this is 
                        'so that live jobs will show latest archive name while preview shows which files 
                        'can be restored, etc
                        If PreviewedArchVer Then
                            'version has been selected in preview, file appending will occur given the arch type and num
                            If ArchiveFile Then
                                ' In preview the name changes only when a version was chosen and
                                ' ArchiveFile is set. An archive selection alone keeps the plain
                                ' name.
                                FNm = ArchiveBuildName(FNm, PreviewedArchVer, PreviewedArchType)
                            End If 'arch file
                        End If    'if archve ver

                    Else
                        'file name is archive: tack on version of archived version instead of latest
                        If ArchiveFileVersionNum Then
                            'the passed file is from the database, it's an archive and there's a version selected
                            'for it.  ok to build the archive file name
                            If ArchiveFile Then
                                ' Outside preview, a zero ArchiveFileVersionNum keeps the plain
                                ' name even for an archive selection.
                                FNm = ArchiveBuildName(FNm, ArchiveFileVersionNum, ArchiveFileArchType)
                            ElseIf ArchiveSelect Then
                                ' A selection uses its own version number and type, but only when
                                ' the file version above is non-zero.
                                FNm = ArchiveBuildName(FNm, ArchiveSelVersionNum, ArchiveSelArchType)
                            End If
                        End If

                    End If

                End If        'if archive root

            End If            'include file

            'if passed subdir is empty, root /
            If IsFtp Then
                ' Only the subdirectory separators are converted for FTP. For example, "a\b\"
                ' becomes "a/b/". The root and file name are added unchanged. No separator is
                ' inserted between the parts, so the root and subdirectory must already end with
                ' one.
                Return PathWithSubstitutions & Replace(
                            CurJobItem.SubDir, "\", "/") & FNm
            Else
                Return PathWithSubstitutions & _
                           CurJobItem.SubDir & FNm
            End If

        Catch ex As Exception
            ' The exception is attached to the error state and then rethrown unchanged, so callers
            ' still see the original failure.
            SPI_AssertErrAttach(ex)
            Throw
        End Try

    End Function
#End Region

    Friend Property ReadFolderException() As System.Exception
        Get
            Return _ReadFolderException
        End Get
        Set(ByVal value As System.Exception)
            _ReadFolderException = value
        End Set
    End Property

End Class

End Namespace
