' Writes a tab-separated preview log of what a sync job would do, one row per root path for each
' item reported. The TrialRun constructor takes the log folder from the TrialRunFolder control
' value, falling back to the standard log folder, creates that folder if needed and writes a
' header row. LogTrialRunAction then appends rows built from the current job, its roots' file
' history and the current item's module-level state, and Dispose stops and releases the log. A
' failure in the constructor or in logging notifies the user and cancels the job as failed.
' FileHistoryLookup separately gathers one file's history rows for the job's relation, keyed by
' root path.
Imports System.IO
Imports System.Text
Imports System.Data.Entity
Imports SPIFileIOShared
Imports SPIStdBaseLib
Imports SPIStdEnumLib
Imports SPIStdEnumLib.SureSyncEnums
Imports SyncSQLDBLib

Namespace SyncFilesRoot
Partial Module SyncFiles
    Private Enum SPI_SimStreamTypes
        SPI_SimStream_Security = 1   ' Security data structures (SIDs, DACLs, SACLs and SACL audit/access flags)
        SPI_SimStream_NWSecur = 2    ' Netware security data structure
        SPI_SimStream_NWExtAttr = 3  ' Netware Extended Attributes
    End Enum

   '----------------------------------------------------------------------------
   Partial Friend NotInheritable Class FileHistoryLookup
      ''' <summary>
      ''' Supplies the FileId that HistoriesByRootPath filters on.
      ''' </summary>
      Public Action As FileAction
      ''' <summary>
      ''' Supplies the entity context that is queried and, through Outer.Job, the RelationId that
      ''' rows must match.
      ''' </summary>
      Public Scope As HistoryQueryScope

      ''' <summary>
      ''' Returns the current file's history rows for this job's relation, one per root path.
      ''' ToDictionary throws an ArgumentException if two matching rows share a RootPathId, and a
      ''' file with no rows yields an empty dictionary.
      ''' </summary>
      Friend Function HistoriesByRootPath() As Dictionary(Of Guid, FileHistory)
         Return (From row As FileHistory In Scope.Context.FileHistories
                 Where row.RelationId = Scope.Outer.Job.RelationId AndAlso row.FileId = Action.FileId
                 Select row).ToDictionary(Of Guid)(Function(x) x.RootPathId)
      End Function
   End Class
   ' What FileHistoryLookup's query reads (the rest of both classes is not in the repo): the context, and
   ' the outer closure whose job gives the RelationId.
   Friend NotInheritable Class HistoryQueryScope
      Public Context As SureSyncEntities
      Public Outer As JobScope
   End Class
   Friend NotInheritable Class JobScope
      Public Job As JobItem
   End Class
End Module

Public Class TrialRun
   Implements IDisposable
   Private Const ModuleName As String = NameOf(TrialRun)
   ''' <summary>
   ''' May stay Nothing if construction fails before the log is created, which Dispose allows for.
   ''' </summary>
   Private m_TrialLog As SPILog  ' Trial run action logger object
   Private disposedValue As Boolean = False        ' To detect redundant calls

   Public Sub New()
      Dim iEnt As Integer
      Dim sLogFolder As String = ""
      Try
         iEnt = cSPI.SPIEnter(ModuleName & ".New", 1)

         ' Create the log object
         sLogFolder = cSyncDBAccess.ControlValueGet("TrialRunFolder", cSPI.cSPILog.LogFolder)
         ' ControlValueGet already defaults to the standard folder, but an empty stored value is
         ' still replaced here so that an empty folder name does not reach the log.
         If Len(sLogFolder) = 0 Then
            sLogFolder = cSPI.cSPILog.LogFolder
         End If
         ' The existence check and the creation use the path mapped by MELRADEX_LocalPath, while
         ' SPILog is given the unmapped folder name.
         If Not Directory.Exists(MELRADEX_LocalPath(sLogFolder)) Then Directory.CreateDirectory(MELRADEX_LocalPath(sLogFolder))
         m_TrialLog = New SPILog(cSPI, sLogFolder, cProgress.JobName, ".SPI_Preview", False)
         m_TrialLog.LogStart(False, False, False, 0)
         ' Header row of 18 tab-separated columns, each followed by a tab. Every row in
         ' LogTrialRunAction appends its fields in this same order, so a column added here must be
         ' added there too.
         m_TrialLog.InsertMsg("RelationName" & vbTab &
                              "Agent" & vbTab &
                              "RootPath" & vbTab &
                              "Folder" & vbTab &
                              "FileName" & vbTab &
                              "Action" & vbTab &
                              "Rule" & vbTab &
                              "FileSize" & vbTab &
                              "LocalModDate" & vbTab &
                              "LocalCreateDate" & vbTab &
                              "UTCModDate" & vbTab &
                              "UTCCreateDate" & vbTab &
                              "Attributes" & vbTab &
                              "RelId" & vbTab &
                              "PathNum" & vbTab &
                              "Bytes" & vbTab &
                              "ActionCode" & vbTab &
                              "IsFolder" & vbTab, True, True)
      Catch ex As Exception
         ' Any failure here, including a folder that cannot be created, reports message 4820 with
         ' the folder and cancels the job as failed instead of rethrowing.
         AssertDebugNotify(ex, String.Format(SPI_Msg(4820), sLogFolder), "", "", True, MsgBoxStyle.OkOnly)
         cSyncWatch.CancelJob(SyncStsTypes.SyncSts_JobFailed)
      Finally
         ' Runs whether or not setup succeeded, pairing the SPIEnter above.
         cSPI.SPIExit(iEnt)
      End Try
   End Sub

   ' Method to log a trial run action
   Friend Sub LogTrialRunAction(TriggerRequest As FileTaskRequest)
      Dim iEnt As Integer
      Dim sbLogHdr As StringBuilder

      Try
         iEnt = cSPI.SPIEnter(ModuleName & "." & NameOf(LogTrialRunAction), 1)

         ' Build the common log header
         sbLogHdr = New StringBuilder(512)
         For Each RootItem As RootPathItem In CurJobItem.Roots.RootPathDictionary.Values
            With sbLogHdr  ' Begin standard hdr construct
               ' The builder is reused across roots, so it is emptied at the start of each row.
               .Length = 0
               .Append(CurJobItem.Name)
               .Append(vbTab)
               .Append(RootItem.AgentServer.ServerName)
               .Append(vbTab)
               .Append(RootItem.Path)
               .Append(vbTab)
               .Append(CurJobItem.CurrentNodeItem.FullSubFolder)
               .Append(vbTab)
               .Append(ActnFileName)
               .Append(vbTab)

               ' Compute the action code string
               If DirFound Then
                  ' Folder rows report DirAction and file rows report FileAction; None prints a
                  ' blank and Alt prints Alter.
                  Select Case RootItem.RootFileHist.DirAction
                     Case SyncActions.SyncAction_None
                        .Append(" ")
                     Case SyncActions.SyncAction_Alt
                        .Append("Alter")
                     Case Else
                        ' Other values print their enum name without the 11-character SyncAction_
                        ' prefix. For example, SyncAction_Alt would give Alt, which is why Alt is
                        ' special-cased above to read Alter.
                        .Append(RootItem.RootFileHist.DirAction.ToString.Remove(0, "SyncAction_".Length))
                  End Select
                  .Append(vbTab)
               Else
                  Select Case RootItem.RootFileHist.FileAction
                     Case SyncActions.SyncAction_None
                        .Append(" ")
                     Case SyncActions.SyncAction_Alt
                        .Append("Alter")
                     Case Else
                        .Append(RootItem.RootFileHist.FileAction.ToString.Remove(0, "SyncAction_".Length))
                  End Select
                  .Append(vbTab)
               End If

               .Append(cSyncCommon.MethodName(ActnMethod, CurJobItem.HasArchiveRoots))       ' Append the action method
               .Append(vbTab)

               ' Get the file size
               If DirFound OrElse (RootItem.RootFileHist.ModificationDate = SPIBase.DBDateZero) Then
                  .Append(" ")     ' Set size to none
               Else
                  .Append(cSPI.SPI_FormatByteCount(RootItem.RootFileHist.FileSize, False, False, False))
               End If
               .Append(vbTab)

               ' Get the local/UTC dates
               If RootItem.RootFileHist.ModificationDate = SPIBase.DBDateZero Then
                  .Append(" ")   ' Mod Date
                  .Append(vbTab)
                  .Append(" ")   ' Create Date
                  .Append(vbTab)
                  .Append(" ")   ' UTC Mod Date
                  .Append(vbTab)
                  .Append(" ")   ' UTC Create Date
                  .Append(vbTab)
               Else
                  ' The local columns convert with ToLocalTime while the UTC columns print the
                  ' stored values unchanged, so the stored dates are treated as UTC; ToLocalTime
                  ' also treats an Unspecified kind as UTC.
                  .Append(RootItem.RootFileHist.ModificationDate.ToLocalTime().ToString("G"))    ' Mod Date
                  .Append(vbTab)
                  .Append(RootItem.RootFileHist.CreateDate.ToLocalTime().ToString("G"))          ' Create Date
                  .Append(vbTab)
                  .Append(RootItem.RootFileHist.ModificationDate.ToString("G"))    ' UTC Mod Date
                  .Append(vbTab)
                  .Append(RootItem.RootFileHist.CreateDate.ToString("G"))          ' UTC Create Date
                  .Append(vbTab)
               End If

               .Append(WinAPIs.SPI_FormatFileAttr(RootItem.RootFileHist.Attr))
               .Append(vbTab)

               .Append(CurJobItem.RelationId.ToString)   ' Relation ID
               .Append(vbTab)

               ' The PathNum column carries the root's RootPathId.
               .Append(RootItem.RootPathId.ToString)   ' Path Order
               .Append(vbTab)

               ' Unformatted byte count, printed even where the FileSize column above was left
               ' blank.
               .Append(RootItem.RootFileHist.FileSize.ToString)   ' Byte Count
               .Append(vbTab)

               ' Only folder rows say True in IsFolder; file rows leave it blank rather than
               ' writing False.
               If DirFound Then
                  .Append(CInt(RootItem.RootFileHist.DirAction).ToString) ' Action code
                  .Append(vbTab)
                  .Append(DirFound.ToString) ' Is a folder
                  .Append(vbTab)
               Else
                  .Append(CInt(RootItem.RootFileHist.FileAction).ToString) ' Action code
                  .Append(vbTab)
                  .Append(" ") ' Is a folder
                  .Append(vbTab)
               End If
            End With          ' End standard hdr construct

            ' Each root's row is written as soon as it is built.
            m_TrialLog.InsertMsg(sbLogHdr.ToString, True, True)
         Next
      Catch ex As Exception
         ' Handled the same way as in the constructor: notify with the log's folder and cancel the
         ' job as failed, with no rethrow. Rows already written for earlier roots stay in the log.
         AssertDebugNotify(ex, String.Format(SPI_Msg(4820), m_TrialLog.LogFolder), "", "", True, MsgBoxStyle.OkOnly)
         cSyncWatch.CancelJob(SyncStsTypes.SyncSts_JobFailed)
      Finally
         cSPI.SPIExit(iEnt)
      End Try
   End Sub

   Protected Overridable Sub Dispose(disposing As Boolean)
      ' A repeat call does nothing; the log is stopped before it is disposed, and the field is
      ' then cleared.
      If Not Me.disposedValue Then
         If disposing AndAlso m_TrialLog IsNot Nothing Then
            m_TrialLog.LogStop()
            m_TrialLog.Dispose()
            m_TrialLog = Nothing
         End If
      End If
      Me.disposedValue = True
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      ' Tells the runtime not to finalize this object once it has been disposed explicitly.
      GC.SuppressFinalize(Me)
   End Sub
End Class
End Namespace
