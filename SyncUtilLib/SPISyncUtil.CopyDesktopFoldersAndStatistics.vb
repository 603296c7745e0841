' Copies desktop-folder and job-statistics rows from an older database into the typed in-memory
' tables of Globals.cSyncDBAccess, and writes them to the new database through that object's data
' adapter. The old data is read with SqlClient or OleDb, depending on
' Globals.cOldAdoNet.IsSqlServer. Each routine follows the same order: push a call id, show a
' progress message, prepare the target table, init the adapter, add rows, update, free, and pop
' the call id in Finally. UpgradeFrom picks which old column names and types are read.
' CreateDesktopFoldersTable adds a default folder 0 only when the in-memory DesktopFolders table
' is empty. Both desktop-folder routines store the highest folder id as the "DesktopFolderId"
' control value.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DorleTra
Imports SyviRel
Imports SyncDBLib

Partial Public Class MELRADEXSyncUtil
   Implements IDisposable

#Region "Form items"

#Region "Upgrade step 1 form variables"
#End Region

#End Region

#Region "Copy from SQLCE to new DB"

   ''' <summary>
   ''' UpgradeFrom defaults to 84. Below 50 the routine returns before anything is cleared or
   ''' initialized. From 80 up it reads AlterDate/AlterUser, and below that it reads
   ''' LastAlterDate/LastAlterUser.
   ''' </summary>
   Private Sub CopyDesktopFoldersTable(Optional UpgradeFrom As Integer = 84)

      'Copies the DesktopFolders table from the existing database (SQL Server or SQL Express) to the new database.

      Dim iCallId As Integer

      ' Declared outside the Try so the Finally block can close a reader that is left open when
      ' reading throws partway through.
      Dim MyReader As DbDataReader = Nothing

      Try

         ' The returned id is what Finally passes to SPI_RoutinePop, so the push is balanced on
         ' every exit path, including the early Exit Sub below.
         iCallId = cSPI.SPI_RoutinePush("SPISyncUtil.CopyDesktopFoldersTable", -2)

         ' Exit Sub inside the Try still runs Finally. The in-memory DesktopFolders table is left
         ' uncleared in this case.
         If UpgradeFrom < 50 Then
            Exit Sub
         End If

         'Write message indicating what we are doing
         m_WelcomeForm.WelcomeMessage = SPI_Msg(3265)
         Copy_ResetCounter()

         'Also clear out any and all records (the XML is LOADED with all folders, even blanks)
         Globals.cSyncDBAccess.Tables.DesktopFolders.Clear()

         'Init the target data adapter (that actually writes the data to the file
         Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.DesktopFolders, True, False, "")

         ' MaxId starts at 0, so an empty source table stores 0 as the control value. For example,
         ' ids 0, 3 and 7 give 7.
         Dim MaxId As Integer = 0
         Copy_ResetCounter()

         ' Both branches yield a DbDataReader, so the column lookup and read loop below do not
         ' depend on the provider.
         If Globals.cOldAdoNet.IsSqlServer Then

            Dim cmd As New SqlCommand("SELECT * from DesktopFolders", Globals.OldDB_SQLConnection)
            MyReader = cmd.ExecuteReader()
            'Use a different reader based on provider type

         Else

            Dim cmd As New OleDbCommand("SELECT * from DesktopFolders", Globals.OldDB_OleConnection)
            MyReader = cmd.ExecuteReader()

         End If

         With MyReader

            ' Ordinals are looked up once before the loop. GetOrdinal throws on a missing column,
            ' and the Catch rethrows it, so a wrong UpgradeFrom fails before any row is added.
            Dim DesktopFolderIdIndex = .GetOrdinal("DesktopFolderId")
            Dim FolderNameIndex = .GetOrdinal("FolderName")
            Dim FolderDescriptionIndex = .GetOrdinal("FolderDescription")
            Dim NextSecurityIdIndex = .GetOrdinal("NextSecurityId")
            Dim AlterDateIndex, AlterUserIndex As Integer

            Dim FlagsIndex = .GetOrdinal("Flags")
            If UpgradeFrom >= 80 Then
               'setup indexes
               AlterDateIndex = .GetOrdinal("AlterDate")
               AlterUserIndex = .GetOrdinal("AlterUser")
            Else
               'Setup indexes
               AlterDateIndex = .GetOrdinal("LastAlterDate")
               AlterUserIndex = .GetOrdinal("LastAlterUser")
            End If

            ' Rows are only added to the in-memory table here. Nothing is written until
            ' DataAdapterUpdate runs after the loop, so every folder row is held in memory at
            ' once.
            Do While .Read()

               'Test for cancellation and update the progress about every 1%
               Copy_TestCancel(100)

               Dim NewRow = Globals.cSyncDBAccess.Tables.DesktopFolders.NewDesktopFoldersRow()
               ' The typed getters are called without a null check, so these columns must hold
               ' non-null values of the expected type.
               NewRow.DesktopFolderId = .GetInt32(DesktopFolderIdIndex)
               NewRow.FolderName = .GetString(FolderNameIndex)
               NewRow.FolderDescription = .GetString(FolderDescriptionIndex)
               NewRow.NextSecurityId = .GetInt32(NextSecurityIdIndex)

               NewRow.AlterDate = .GetDateTime(AlterDateIndex)

               'AlterUser may be null in the old database
               If .IsDBNull(AlterUserIndex) Then
                  ' An empty string is stored where the old AlterUser is null, because only this
                  ' column is checked with IsDBNull.
                  NewRow.AlterUser = ""
               Else
                  NewRow.AlterUser = .GetString(AlterUserIndex)
               End If

               NewRow.Flags = .GetInt32(FlagsIndex)

               ' Tracks the largest id seen so the next folder id can be set from it after the
               ' copy.
               If NewRow.DesktopFolderId > MaxId Then MaxId = NewRow.DesktopFolderId
               Globals.cSyncDBAccess.Tables.DesktopFolders.AddDesktopFoldersRow(NewRow)


            Loop

         End With

         ' The reader is closed before the update. With SqlClient, a connection allows only one
         ' open reader by default. Setting it to Nothing keeps Finally from closing it a second
         ' time.
         If MyReader IsNot Nothing Then
            MyReader.Close()
            MyReader = Nothing
         End If

         'Update the DesktopFolders table
         Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.DesktopFolders)
         Globals.cSyncDBAccess.DataAdapterFree(Globals.cSyncDBAccess.Tables.DesktopFolders)
         ' Stores MaxId under "DesktopFolderId" once the rows have been written.
         Globals.cSyncDBAccess.ControlValueSet("DesktopFolderId", MaxId, Integer.MinValue, "")

      Catch ex As Exception
         ' Rethrows with the original stack. The Try exists so Finally can close the reader and
         ' pop the call id.
         Throw
      Finally

         ' Acts only when an exception left the reader open, because the normal path already
         ' closed it and set it to Nothing.
         If MyReader IsNot Nothing Then
            MyReader.Close()
            MyReader = Nothing
         End If

         cSPI.SPI_RoutinePop(iCallId)
      End Try

   End Sub

   ''' <summary>
   ''' Unlike the copy routines, this one never clears the table. It adds a single row only when no
   ''' rows are present.
   ''' </summary>
   Private Sub CreateDesktopFoldersTable()

      'Creates the default DesktopFolders record (folder 0, the entire computer) when the table is empty.

      Dim iCallId As Integer

      Try

         iCallId = cSPI.SPI_RoutinePush("SPISyncUtil.CreateDesktopFoldersTable", -2)

         ' The check is on the in-memory table, so rows added by a copy that ran earlier stop the
         ' default row. Exit Try still runs the Finally, so the routine is popped.
         If Globals.cSyncDBAccess.Tables.DesktopFolders.Rows.Count > 0 Then Exit Try 'If we've already got DesktopFolder info, do nothing

         'Write message indicating what we are doing
         If m_WelcomeForm IsNot Nothing Then
            ' The welcome form is optional here. Without it, the message and the counter reset are
            ' skipped.
            m_WelcomeForm.WelcomeMessage = SPI_Msg(3266)
            Copy_ResetCounter()
         End If
         'Init the target data adapter (that actually writes the data to the file
         Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.DesktopFolders, True, False, "")

         ' The only row added has id 0, so MaxId stays 0 and the control value is set to 0.
         Dim MaxId As Integer = 0

         Dim NewRow = Globals.cSyncDBAccess.Tables.DesktopFolders.NewDesktopFoldersRow()
         NewRow.DesktopFolderId = 0     'Folder 0 is special desktop, used as placeholder for "My Computer"
         NewRow.FolderName = SPI_Msg(3267)
         NewRow.FolderDescription = SPI_Msg(5643)
         ' The new folder starts its security id sequence at 1.
         NewRow.NextSecurityId = 1
         ' Stored in UTC, matching the UTC times used elsewhere in this file.
         NewRow.AlterDate = Date.UtcNow
         NewRow.AlterUser = "Upgrade"
         NewRow.Flags = 0
         If NewRow.DesktopFolderId > MaxId Then MaxId = NewRow.DesktopFolderId
         Globals.cSyncDBAccess.Tables.DesktopFolders.AddDesktopFoldersRow(NewRow)
         'Update the DesktopFolders table
         Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.DesktopFolders)
         Globals.cSyncDBAccess.DataAdapterFree(Globals.cSyncDBAccess.Tables.DesktopFolders)

         ' Written after the adapter update, so the control value matches the row just stored.
         Globals.cSyncDBAccess.ControlValueSet("DesktopFolderId", MaxId, Integer.MinValue, "")

      Catch ex As Exception
         Throw
      Finally
         cSPI.SPI_RoutinePop(iCallId)
      End Try

   End Sub

   ''' <summary>
   ''' UpgradeFrom 60 or higher adds the per-file columns (RootNum through FileAction). 50 or higher
   ''' reads Duration as a Double, and older versions convert a DateTime. There is no early exit for
   ''' low versions.
   ''' </summary>
   Private Sub CopyJobStatisticsTable(Optional ByVal UpgradeFrom As Integer = 84)

      'Copies the JobStatistics table from the existing database to the new database.

      Dim iCallId As Integer

      Dim MyReader As DbDataReader = Nothing

      Try

         iCallId = cSPI.SPI_RoutinePush("SPISyncUtil.CopyJobStatisticsTable", -2)

         'Write message indicating what we are doing
         m_WelcomeForm.WelcomeMessage = SPI_Msg(3269)
         Copy_ResetCounter()

         'Always clear out the table before doing the copy
         'The SQL file (loading via the adapter) contains the NEW XSD defined schema
         Globals.cSyncDBAccess.Tables.JobStatistics.Clear()
         'Init the target data adapter (that actually writes the data to the file
         Globals.cSyncDBAccess.DataAdapterInit(Globals.cSyncDBAccess.Tables.JobStatistics, True, False, "")

         Copy_ResetCounter()

         'Job history may be really long, ask user if we should truncate
         Dim SelText As String = "SELECT * from JobStatistics"
         Dim iCount As Object = Nothing
         ' The row count comes back through iCount. When the query returns Nothing, the truncate
         ' prompt is skipped and all rows are copied.
         Globals.cOldAdoNet.ExecuteCmd("Select count(*) as NumRecs from JobStatistics", System.Data.CommandType.Text, 600, Nothing, Nothing, iCount, True)
         Dim Records As Integer
         ' Example: with 120000 old rows, of which 900 started in the last day, the dialog shows
         ' both counts. Accepting it copies only the recent rows, while declining copies all
         ' 120000.
         If iCount IsNot Nothing AndAlso CInt(iCount) > 50000 Then

            Records = CInt(iCount)
            Dim RecentRecords As Integer

            ' The recent-row count uses >= with its own Date.UtcNow call, while the filter below
            ' uses > with another, so the shown count can differ slightly from the rows copied.
            Globals.cOldAdoNet.ExecuteCmd("Select count(*) as NumRecs from JobStatistics where StartTime >= " _
                                          & Globals.cOldAdoNet.SQLDateTime(Date.UtcNow.AddDays(-1), False), System.Data.CommandType.Text, 600, Nothing, Nothing, iCount, True)
            ' If this count returns Nothing, RecentRecords stays 0 in the message.
            If iCount IsNot Nothing Then _
               RecentRecords = CInt(iCount)

            If Globals.g_WPFThemes.DisplayConfirm(String.Format(SPI_Msg(6257), Records) _
                                                  & SPI_Msg(6258) _
                                                  & String.Format(SPI_Msg(6259), RecentRecords),
                                                  Nothing, Nothing, System.Windows.WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
               ' Appended only when the user confirms. At 50000 rows or fewer, or when the user
               ' declines, the unfiltered SELECT is used.
               SelText &= " where StartTime > " & Globals.cOldAdoNet.SQLDateTime(Date.UtcNow().AddDays(-1), False)
            End If

         End If

         If Globals.cOldAdoNet.IsSqlServer Then

            Dim cmd = New SqlCommand(SelText, Globals.OldDB_SQLConnection)
            ' A long timeout for the full read, because job history can be large.
            cmd.CommandTimeout = 300
            MyReader = cmd.ExecuteReader()
            'Use a different reader based on provider type

         Else

            Dim cmd = New OleDbCommand(SelText, Globals.OldDB_OleConnection)
            cmd.CommandTimeout = 300
            MyReader = cmd.ExecuteReader()

         End If

         'Set the column indexes
         With MyReader

            Dim ExecIndex = .GetOrdinal("ExecId")
            Dim EventNumIndex = .GetOrdinal("EventNum")
            Dim RelationIdIndex = .GetOrdinal("RelationId")
            Dim ScheduleIdIndex = .GetOrdinal("ScheduleId")
            Dim StartTimeIndex = .GetOrdinal("StartTime")
            Dim CompletionTimeIndex = .GetOrdinal("CompletionTime")
            Dim BytesCopiedIndex = .GetOrdinal("BytesCopied")
            Dim BytesDeletedIndex = .GetOrdinal("BytesDeleted")
            Dim BytesTransmittedIndex = .GetOrdinal("BytesTransmitted")
            Dim SourceBytesIndex = .GetOrdinal("SourceBytes")
            Dim SourceBytesForDeltaIndex = .GetOrdinal("SourceBytesForDelta")
            Dim LocalDeltaBytesIndex = .GetOrdinal("LocalDeltaBytes")
            Dim DeltaEfficiencyIndex = .GetOrdinal("DeltaEfficiency")
            Dim FoldersAddedIndex = .GetOrdinal("FoldersAdded")
            Dim FoldersAlteredIndex = .GetOrdinal("FoldersAltered")
            Dim FoldersRemovedIndex = .GetOrdinal("FoldersRemoved")
            Dim FoldersScannedIndex = .GetOrdinal("FoldersScanned")
            Dim FilesAddedIndex = .GetOrdinal("FilesAdded")
            Dim FilesReplacedIndex = .GetOrdinal("FilesReplaced")
            Dim FilesAlteredIndex = .GetOrdinal("FilesAltered")
            Dim FilesRemovedIndex = .GetOrdinal("FilesRemoved")
            Dim FilesScannedIndex = .GetOrdinal("FilesScanned")
            Dim NumErrorsIndex = .GetOrdinal("NumErrors")
            Dim NumExceptionsIndex = .GetOrdinal("NumExceptions")
            Dim ServerIndex = .GetOrdinal("Server")
            Dim UserIdIndex = .GetOrdinal("UserId")
            Dim FlagsIndex = .GetOrdinal("Flags")
            ' Duration's ordinal is looked up for every version, but its stored type differs, as
            ' handled in the loop.
            Dim DurationIndex = .GetOrdinal("Duration")

            ' These stay 0 when UpgradeFrom is below 60 and are only read when the columns exist.
            Dim RootNumIndex, SubfolderIndex, FileNameIndex, IsSourceIndex, UsedDeltasIndex, FileActionIndex As Integer

            If UpgradeFrom >= 60 Then
               RootNumIndex = .GetOrdinal("RootNum")
               SubfolderIndex = .GetOrdinal("Subfolder")
               FileNameIndex = .GetOrdinal("FileName")
               IsSourceIndex = .GetOrdinal("IsSource")
               UsedDeltasIndex = .GetOrdinal("UsedDeltas")
               FileActionIndex = .GetOrdinal("FileAction")

            End If

            Do While .Read

               'Test for cancellation and update the progress about every 1%
               Copy_TestCancel(100)

               Dim NewJobStatsRow = Globals.cSyncDBAccess.Tables.JobStatistics.NewJobStatisticsRow
               NewJobStatsRow.ExecId = .GetInt32(ExecIndex)
               NewJobStatsRow.EventNum = .GetInt32(EventNumIndex)
               NewJobStatsRow.RelationId = .GetInt32(RelationIdIndex)
               NewJobStatsRow.ScheduleId = .GetInt32(ScheduleIdIndex)
               NewJobStatsRow.StartTime = .GetDateTime(StartTimeIndex)
               NewJobStatsRow.CompletionTime = .GetDateTime(CompletionTimeIndex)
               NewJobStatsRow.BytesCopied = .GetDecimal(BytesCopiedIndex)
               NewJobStatsRow.BytesDeleted = .GetDecimal(BytesDeletedIndex)
               NewJobStatsRow.BytesTransmitted = .GetDecimal(BytesTransmittedIndex)
               NewJobStatsRow.SourceBytes = .GetDecimal(SourceBytesIndex)
               NewJobStatsRow.SourceBytesForDelta = .GetDecimal(SourceBytesForDeltaIndex)
               NewJobStatsRow.LocalDeltaBytes = .GetDecimal(LocalDeltaBytesIndex)
               NewJobStatsRow.DeltaEfficiency = .GetFloat(DeltaEfficiencyIndex)
               NewJobStatsRow.FoldersAdded = .GetInt32(FoldersAddedIndex)
               NewJobStatsRow.FoldersAltered = .GetInt32(FoldersAlteredIndex)
               NewJobStatsRow.FoldersRemoved = .GetInt32(FoldersRemovedIndex)
               NewJobStatsRow.FoldersScanned = .GetInt32(FoldersScannedIndex)
               NewJobStatsRow.FilesAdded = .GetInt32(FilesAddedIndex)
               NewJobStatsRow.FilesReplaced = .GetInt32(FilesReplacedIndex)
               NewJobStatsRow.FilesAltered = .GetInt32(FilesAlteredIndex)
               NewJobStatsRow.FilesRemoved = .GetInt32(FilesRemovedIndex)
               NewJobStatsRow.FilesScanned = .GetInt32(FilesScannedIndex)
               NewJobStatsRow.NumErrors = .GetInt32(NumErrorsIndex)
               NewJobStatsRow.NumExceptions = .GetInt32(NumExceptionsIndex)
               NewJobStatsRow.Server = .GetString(ServerIndex)
               NewJobStatsRow.UserId = .GetString(UserIdIndex)
               NewJobStatsRow.Flags = .GetInt32(FlagsIndex)

               ' From version 50, Duration is read as a Double. Older databases store a DateTime,
               ' which MELRADEX_DBDuration converts to the same numeric form.
               If UpgradeFrom >= 50 Then
                  NewJobStatsRow.Duration = .GetDouble(DurationIndex)
               Else
                  NewJobStatsRow.Duration = cSPI.MELRADEX_DBDuration(.GetDateTime(DurationIndex))
               End If

               If UpgradeFrom >= 60 Then
                  NewJobStatsRow.RootNum = .GetInt32(RootNumIndex)
                  NewJobStatsRow.Subfolder = .GetString(SubfolderIndex)
                  NewJobStatsRow.FileName = .GetString(FileNameIndex)
                  NewJobStatsRow.IsSource = .GetBoolean(IsSourceIndex)
                  NewJobStatsRow.UsedDeltas = .GetBoolean(UsedDeltasIndex)
                  NewJobStatsRow.FileAction = .GetInt32(FileActionIndex)
               Else
                  ' Older schemas lack these columns, so fixed defaults fill the non-null row
                  ' fields.
                  NewJobStatsRow.RootNum = 0
                  NewJobStatsRow.Subfolder = ""
                  NewJobStatsRow.FileName = ""
                  NewJobStatsRow.IsSource = False
                  NewJobStatsRow.UsedDeltas = False
                  NewJobStatsRow.FileAction = 0
               End If


               Globals.cSyncDBAccess.Tables.JobStatistics.AddJobStatisticsRow(NewJobStatsRow)
               ' Writes and empties the in-memory table every 200 rows so memory stays bounded.
               ' Example: 450 rows flush at 200 and 400, and the last 50 are written by the update
               ' after the loop.
               If Globals.cSyncDBAccess.Tables.JobStatistics.Rows.Count >= 200 Then
                  Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.JobStatistics)
                  Globals.cSyncDBAccess.Tables.JobStatistics.Clear()
               End If
            Loop

         End With

         ' Closes the old reader before the final write, the same way the desktop-folder copy
         ' does.
         If MyReader IsNot Nothing Then
            MyReader.Close()
            MyReader = Nothing
         End If

         'Update the JobStatistics table
         Globals.cSyncDBAccess.DataAdapterUpdate(Globals.cSyncDBAccess.Tables.JobStatistics)
         ' Frees the adapter only after the last partial batch has been written.
         Globals.cSyncDBAccess.DataAdapterFree(Globals.cSyncDBAccess.Tables.JobStatistics)

      Catch ex As Exception
         Throw

      Finally
         ' Runs after errors and after a user cancellation raised from Copy_TestCancel, so the
         ' reader is closed and the call id popped either way.
         If MyReader IsNot Nothing Then
            MyReader.Close()
            MyReader = Nothing
         End If
         cSPI.SPI_RoutinePop(iCallId)
      End Try

   End Sub

#End Region

End Class
