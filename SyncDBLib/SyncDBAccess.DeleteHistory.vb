' Deletes the FileHistory, FileActions and Nodes rows of one RelationId, or only the FileHistory
' rows of one RootNumber within it, and returns the sum of the row counts the deletes report. The
' FileActions count for the relation picks the method: below 5,000 rows each table is cleared by
' one statement, otherwise rows go in batches of up to 5,000 taken in key order. The whole call
' holds cADONet.LockAdoNet, and the total is logged in Finally before it is returned.
Partial Public Class SyncDBAccess

    Public Function DeleteHistory(RelationId As Integer,
                                       Optional RootNumber As Integer = -1) As Integer

        Const ProcName As String = "DeleteHistory"
        Dim Entry_Level As Integer
        Dim RecordsDeleted As Integer = 0
        Dim Count As Object

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            cADONet.ExecuteCmd("Select count(*) from FileActions where RelationId=" & RelationId, _
                               CommandType.Text, 600, Nothing, Nothing, Count, True)
            ' The path is chosen from the FileActions count alone, even when only FileHistory rows
            ' of one RootNumber will be deleted; a Nothing count also takes the single-statement
            ' path.
            If Count Is Nothing OrElse CInt(Count) < 5000 Then
                If RootNumber < 0 Then
                    ' Each delete text passes through cADONet.FormatSQLCommands before it runs,
                    ' and all deletes here use an 1800-second timeout against 600 for the reads.
                    RecordsDeleted = cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From FileHistory " &
                                            "Where RelationId=" & RelationId.ToString),
                                            CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    RecordsDeleted += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From FileActions " &
                                            "Where RelationId=" & RelationId.ToString),
                                            CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                    RecordsDeleted += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> From Nodes " &
                                            "Where RelationId=" & RelationId.ToString),
                                            CommandType.Text, 1800, Nothing, Nothing, Nothing, False)

                Else
                    ' A RootNumber of 0 or above limits the delete to FileHistory; FileActions and
                    ' Nodes are left untouched.
                    RecordsDeleted = cADONet.ExecuteCmd(cADONet.FormatSQLCommands(String.Format("<DELETE *> From FileHistory " &
                                            "Where RelationId={0} and RootNumber={1}", RelationId, RootNumber)),
                                            CommandType.Text, 1800, Nothing, Nothing, Nothing, False)
                End If
            Else

                Dim FileHistoryTbl As New DBTables.FileHistoryDataTable
                Dim FileActionsTbl As DBTables.FileActionsDataTable
                Dim NodesTbl As DBTables.NodesDataTable

                If RootNumber >= 0 Then
                    Do
                        ' Each pass reads the next 5,000 rows in FileId order and deletes every
                        ' matching row up to the last FileId read. Example: 12,000 matching rows
                        ' go in passes of 5,000, 5,000 and 2,000, and a fill that leaves the table
                        ' empty ends the loop.
                        cADONet.FillDataTable("Select top 5000 * from FileHistory " &
                                              "WHERE RelationId=" & RelationId.ToString & " and RootNumber=" & RootNumber & " Order by FileId ",
                                              False, Nothing,
                                              System.Data.CommandType.Text, 600, Nothing, Nothing, False, FileHistoryTbl)
                        If FileHistoryTbl.Rows.Count = 0 Then Exit Do
                        RecordsDeleted += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileHistory " &
                                                   "WHERE RelationId=" & RelationId.ToString & " and RootNumber=" & RootNumber & " and FileId <= " & FileHistoryTbl(FileHistoryTbl.Rows.Count - 1).FileId),
                                                   CommandType.Text, 1800, Nothing, Nothing, Nothing, False)

                    Loop
                    ' Exit Try skips the FileActions and Nodes batches but still runs Finally
                    ' before the Return below.
                    Exit Try
                End If

                ' Same batching for the whole relation, in the order FileHistory, FileActions,
                ' then Nodes; the Nodes batches are keyed on NodeId instead of FileId.
                Do
                    cADONet.FillDataTable("Select top 5000 * from FileHistory " &
                                          "WHERE RelationId=" & RelationId.ToString & " Order by FileId ",
                                          False, Nothing,
                                          System.Data.CommandType.Text, 600, Nothing, Nothing, False, FileHistoryTbl)
                    If FileHistoryTbl.Rows.Count = 0 Then Exit Do
                    RecordsDeleted += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileHistory " &
                                               "WHERE RelationId=" & RelationId.ToString & " and FileId <= " & FileHistoryTbl(FileHistoryTbl.Rows.Count - 1).FileId),
                                               CommandType.Text, 1800, Nothing, Nothing, Nothing, False)

                Loop

                FileActionsTbl = New DBTables.FileActionsDataTable
                Do
                    cADONet.FillDataTable("Select top 5000 * from FileActions " &
                                          "WHERE RelationId=" & RelationId.ToString & " Order by FileId ",
                                          False, Nothing,
                                          System.Data.CommandType.Text, 600, Nothing, Nothing, False, FileActionsTbl)
                    If FileActionsTbl.Rows.Count = 0 Then Exit Do
                    RecordsDeleted += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM FileActions " &
                                               "WHERE RelationId=" & RelationId.ToString & " and FileId <= " & FileActionsTbl(FileActionsTbl.Rows.Count - 1).FileId),
                                               CommandType.Text, 1800, Nothing, Nothing, Nothing, False)

                Loop

                NodesTbl = New DBTables.NodesDataTable
                Do
                    cADONet.FillDataTable("Select top 5000 * from Nodes " &
                                          "WHERE RelationId=" & RelationId.ToString & " Order by NodeId ",
                                          False, Nothing,
                                          System.Data.CommandType.Text, 600, Nothing, Nothing, False, NodesTbl)
                    If NodesTbl.Rows.Count = 0 Then Exit Do
                    RecordsDeleted += cADONet.ExecuteCmd(cADONet.FormatSQLCommands("<DELETE *> FROM Nodes " &
                                               "WHERE RelationId=" & RelationId.ToString & " and NodeId <= " & NodesTbl(NodesTbl.Rows.Count - 1).NodeId),
                                               CommandType.Text, 1800, Nothing, Nothing, Nothing, False)

                Loop

            End If
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(String.Format("{0:n0} records deleted.", RecordsDeleted), True)
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

        Return RecordsDeleted

    End Function


End Class
