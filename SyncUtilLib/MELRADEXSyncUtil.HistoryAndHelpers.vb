' Upgrades a sync database by copying per-relation file actions and file history from an old
' database (SQL Server or an OLE DB/Jet source) into the in-memory tables of cSyncDBAccess. The
' rows are written to the new database in committed batches. It also rebuilds node hierarchies
' from paths, builds default security, queues next-day rescans for type-1 schedules, drops a SQL
' Server database with retries, and disposes the shared database objects. The methods share the
' cSyncDBAccess.Tables dataset, the cAdoNet transaction, the m_RecCount progress counter and the
' m_TruncatedText log. Copy_ResetCounter runs before a copy so that Copy_TestCancel's progress
' starts again from zero.
Imports System.IO
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports DorleTra.MELRADEXCommon
Imports DorleTra.SPICEnumLib
Imports SyviRel
Imports SyncCommonLib.SyncCommon
Imports SyncDBLib
Imports SyncDBLib.DBTables
Imports SyncObjSecurityLib
Imports SyncSQLDBLib.SQLCreateDB
Imports MELRADEXFileIOShared.FileIOShared

Imports System.Transactions
Imports System.IO.IsolatedStorage
Imports Telerik.Windows.Controls
Imports System.Windows.Controls

Partial Public Class MELRADEXSyncUtil
  Implements IDisposable

  ''' <summary>
  ''' Running count of records seen by Copy_TestCancel, used only to throttle progress messages;
  ''' Copy_ResetCounter sets it back to 0.
  ''' </summary>
  Private m_RecCount As Integer
#Region "Upgrade Support"
  Private Sub CopyHistoryByNodes(ByVal RelRow As DBTables.RelationRootsRow,
                                 ByVal UpgradeFrom As Integer,
                                 ByVal SaveMultiWayHistory As Boolean)

    ' Copy the file history for the specified relation by stepping through each node and copying the history for that 
    '  node at a time
    Dim RoutineLevel As Integer
    Dim dr As DbDataReader = Nothing
    Dim MaxFileId As Integer
    Dim CreateDate As Decimal
    Dim FileName As String
    Dim RecCount As Integer
    Dim Msg As String

    Try
      RoutineLevel = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CopyHistoryByNodes")
      Msg = String.Format(MELRADEX_Msg(5683), RelRow.RelationName) & Environment.NewLine
      ' Nodes are saved to the new database before the per-node loop, because that loop walks this
      ' table and every copied row carries a NodeId from it.
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
      m_WelcomeForm.WelcomeMessage = Msg & MELRADEX_Msg(5654)
      Copy_ResetCounter()
      MaxFileId = 0
      ' A Static local in an instance method keeps its value per object, so on a Jet source older
      ' than version 60 the two indexes are built at most once for each MELRADEXSyncUtil, not once
      ' per relation.
      Static FileActionsIndexCreated As Boolean = False
      If cOldAdoNet.IsJet AndAlso UpgradeFrom < 60 AndAlso
        Not FileActionsIndexCreated Then
        FileActionsIndexCreated = True
        Dim Indexer As New MELRADEXAdoXUtility
        ' Index creation errors are attached to the error log but not rethrown, so a failed index
        ' only slows the per-node queries and does not stop the copy.
        Try
          Indexer.clsAdoNet = cOldAdoNet
          'FileActions: relation id, node id
          Indexer.CreateIndexStart("FileActions", "RelationID_NodeId", False, 0)
          Indexer.CreateIndexColumn("RelationId")
          Indexer.CreateIndexColumn("NodeId")
          Indexer.CreateIndexFinish()
          'FileHistory
          Indexer.CreateIndexStart("FileHistory", "RelationId_NodeId", False, 0)
          Indexer.CreateIndexColumn("RelationId")
          Indexer.CreateIndexColumn("NodeId")
          Indexer.CreateIndexFinish()
        Catch ex As System.Exception
          cMELRADEX.MELRADEX_ErrAttach(0, "", , , , , , , ex)
        Finally
          Indexer.Dispose()
          Indexer = Nothing
        End Try
      End If
      For Each Node As DBTables.NodesRow In cSyncDBAccess.Tables.Nodes
        ' Copy the actions, just the one's that include history
        Dim sSQL As String = "Select * From FileActions Where RelationId=" & RelRow.RelationId & " and NodeId=" & Node.NodeId
        If cOldAdoNet.IsSqlServer Then
          ' Each per-node query gets a 300-second timeout. The reader type follows the old
          ' database kind, but both are consumed through DbDataReader.
          Dim cmdOld As New SqlCommand(sSQL, OldDB_SQLConnection) With {.CommandTimeout = 300}
          dr = cmdOld.ExecuteReader()
        Else
          Dim cmdOld As New OleDbCommand(sSQL, OldDB_OleConnection) With {.CommandTimeout = 300}
          dr = cmdOld.ExecuteReader()
        End If
        With dr
          ' Column ordinals are looked up once per reader rather than once per row.
          Dim OrdFileName As Integer = .GetOrdinal("FileName")
          Dim OrdNodeId As Integer = .GetOrdinal("NodeId")
          Dim OrdFileId As Integer = .GetOrdinal("FileId")
          Dim OrdMethod As Integer = .GetOrdinal("Method")
          Dim OrdRuleNumber As Integer = .GetOrdinal("RuleNumber")
          Dim OrdSaveHistory As Integer = .GetOrdinal("SaveHistory")
          Dim OrdFlags As Integer = .GetOrdinal("Flags")
          While dr.Read
            Copy_TestCancel()
            ' Unless multi-way history is kept, only actions with bit 4 of Flags set are copied.
            ' For example, Flags=5 gives 5 And 4 = 4 and the row is kept, while Flags=3 gives 0
            ' and the row is skipped.
            If Not SaveMultiWayHistory AndAlso
              (.GetInt32(OrdFlags) And 4) = 0 Then Continue While
            ' The duplicate check only sees rows still held in memory since the last batch flush,
            ' because flushed tables are cleared.
            Dim FARow As DBTables.FileActionsRow =
              cSyncDBAccess.Tables.FileActions.FindByRelationIdFileId(RelRow.RelationId, .GetInt32(OrdFileId))
            If FARow Is Nothing Then
              FARow = cSyncDBAccess.Tables.FileActions.NewFileActionsRow
              ' MaxTextValue truncates the name to the index length limit and records the file in
              ' m_TruncatedText when it cuts.
              FileName = MaxTextValue(.GetString(OrdFileName), "File Actions for file=" & .GetString(OrdFileName), True)
              FARow.RelationId = RelRow.RelationId
              FARow.FileName = FileName
              FARow.NodeId = .GetInt32(OrdNodeId)
              FARow.FileId = .GetInt32(OrdFileId)
              FARow.Method = .GetByte(OrdMethod)
              FARow.RuleNumber = .GetInt16(OrdRuleNumber)
              FARow.SaveHistory = .GetBoolean(OrdSaveHistory)
              FARow.ArchiveVersion = 0
              ' Bit &H8000 is cleared before the flags are stored, so &H8004 becomes &H0004.
              FARow.Flags = (.GetInt32(OrdFlags) And Not &H8000)
              cSyncDBAccess.Tables.FileActions.AddFileActionsRow(FARow)
              RecCount += 1
              ' MaxFileId tracks the highest FileId added from FileActions; it is stored as the
              ' relation's FileId counter after every node has been processed.
              If FARow.FileId > MaxFileId Then MaxFileId = FARow.FileId
            Else
              Continue While
            End If
            ' Every 200 new rows, both tables are written to the new database inside one cAdoNet
            ' transaction and then cleared to bound memory. RecCount is shared with the history
            ' loop below, so a batch can mix rows from both tables.
            If RecCount >= 200 Then
              cAdoNet.BeginTransaction(IsolationLevel.Unspecified)
              cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
              cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)
              cAdoNet.CommitTransaction()
              cSyncDBAccess.Tables.FileHistory.Clear()
              cSyncDBAccess.Tables.FileActions.Clear()
              RecCount = 0
            End If
          End While
        End With
        If dr IsNot Nothing Then
          dr.Close() : dr = Nothing
        End If

        ' Copy the history, just the one's that include history 
        sSQL = "Select * From FileHistory Where RelationId=" & RelRow.RelationId & " and NodeId=" & Node.NodeId
        If cOldAdoNet.IsSqlServer Then
          Dim cmdOld As New SqlCommand(sSQL, OldDB_SQLConnection) With {.CommandTimeout = 300}
          dr = cmdOld.ExecuteReader()
        Else
          Dim cmdOld As New OleDbCommand(sSQL, OldDB_OleConnection) With {.CommandTimeout = 300}
          dr = cmdOld.ExecuteReader()
        End If
        With dr
          Dim OrdFileId As Integer = .GetOrdinal("FileId")
          Dim OrdFileName As Integer = .GetOrdinal("FileName")
          Dim OrdRootNumber As Integer = .GetOrdinal("RootNumber")
          Dim OrdFileAction As Integer = .GetOrdinal("FileAction")
          Dim OrdOrigFileAction As Integer = .GetOrdinal("OrigFileAction")
          Dim OrdDirAction As Integer = .GetOrdinal("DirAction")
          Dim OrdOrigDirAction As Integer = .GetOrdinal("OrigDirAction")
          Dim OrdAttributes As Integer = .GetOrdinal("Attributes")
          Dim OrdOrigAttr As Integer = .GetOrdinal("OrigAttr")
          Dim OrdFileSize As Integer = .GetOrdinal("FileSize")
          Dim OrdFlags As Integer = .GetOrdinal("Flags")
          Dim OrdAlterDate As Integer = .GetOrdinal("AlterDate")
          Dim OrdOrigDate As Integer = .GetOrdinal("OrigDate")
          Dim OrdFCreateDate As Integer = .GetOrdinal("CreateDate")
          Dim OrdNodeId As Integer = .GetOrdinal("NodeId")
          While dr.Read
            Copy_TestCancel()
            ' In the same way, history rows need bit 16 of Attributes unless multi-way history is
            ' kept. For example, Attributes=48 gives 48 And 16 = 16 and the row is kept.
            If Not SaveMultiWayHistory AndAlso
              (.GetInt32(OrdAttributes) And 16) = 0 Then
              Continue While
            End If
            ' Rows without a FileId are skipped, since FileId is part of the lookup key below.
            If .IsDBNull(OrdFileId) Then Continue While
            ' History is keyed by relation, file and root number, so one file can have one row per
            ' root.
            Dim FHRow As DBTables.FileHistoryRow =
              cSyncDBAccess.Tables.FileHistory.FindByRelationIdFileIdRootNumber(RelRow.RelationId,
                                                                                .GetInt32(OrdFileId),
                                                                                .GetInt16(OrdRootNumber))
            If FHRow Is Nothing Then
              FHRow = cSyncDBAccess.Tables.FileHistory.NewFileHistoryRow
              FileName = MaxTextValue(.GetString(OrdFileName), "File History for file=" & .GetString(OrdFileName), True)
              CreateDate = .GetDecimal(OrdFCreateDate)
              FHRow.RelationId = RelRow.RelationId
              FHRow.FileName = FileName
              FHRow.FileId = .GetInt32(OrdFileId)
              FHRow.RootNumber = .GetInt16(OrdRootNumber)
              FHRow.FileAction = .GetByte(OrdFileAction)
              FHRow.OrigFileAction = .GetByte(OrdOrigFileAction)
              FHRow.DirAction = .GetByte(OrdDirAction)
              FHRow.OrigDirAction = .GetByte(OrdOrigDirAction)
              FHRow.Attributes = .GetInt32(OrdAttributes)
              FHRow.OrigAttr = .GetInt32(OrdOrigAttr)
              FHRow.FileSize = .GetDecimal(OrdFileSize)
              ' Only the bits present in the mask constant are carried over from the old flags.
              FHRow.Flags = .GetInt32(OrdFlags) And -2006974592
              FHRow.AlterDate = .GetDecimal(OrdAlterDate)
              FHRow.OrigDate = .GetDecimal(OrdOrigDate)
              FHRow.CreateDate = CreateDate
              FHRow.NodeId = .GetInt32(OrdNodeId)
              cSyncDBAccess.Tables.FileHistory.AddFileHistoryRow(FHRow)
              RecCount += 1
              If RecCount >= 200 Then
                cAdoNet.BeginTransaction(IsolationLevel.Unspecified)
                ' This flush also saves Nodes, in case rows were added to that table since the
                ' save made before the loop.
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Nodes)
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)
                cAdoNet.CommitTransaction()
                ' Clear the tables so we can re-use the same memory
                cSyncDBAccess.Tables.FileHistory.Clear()
                cSyncDBAccess.Tables.FileActions.Clear()
                RecCount = 0
              End If
            End If
          End While
        End With
        If dr IsNot Nothing Then
          dr.Close() : dr = Nothing
        End If

      Next
      ' The control value written here is named "FileId" followed by the relation id.
      cSyncDBAccess.ControlValueSet("FileId" & RelRow.RelationId, MaxFileId)
    Catch ex As Exception
      ' The error is attached for diagnostics and rethrown; Finally still closes any open reader
      ' and pops the routine level.
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      If dr IsNot Nothing Then
        dr.Close() : dr = Nothing
      End If
      cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
    End Try
  End Sub

  Private Function GetParentNode(ByRef RelationId As Integer,
                                 ByRef NodePath As String,
                                 ByRef NodeName As String,
                                 ByRef NumUpdates As Integer,
                                 ByRef MaxId As Integer) As Integer

    ' Scan through the node path, assuming each piece is a nodename. If the node exists, set the parent node id from that node. If not, create the node
    Dim RoutineLevel As Integer
    Try
      RoutineLevel = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.GetParentNode")
      ' The root path maps straight to node name "\" with parent 0, and no lookup or insert
      ' happens.
      If NodePath = "\" Then
        NodeName = "\"
        GetParentNode = 0   ' root's parent is always the zero node
        Exit Try
      End If
      Dim NodeNameSrch As String = "\"
      Dim nodeRows() As NodesRow
      Dim ParentNodeId As Integer = 0  ' parent of the root is the zero node
      Dim NewId As Integer
      Dim nodeRow As NodesRow

      ' Trace for "\A\B\": first "\" is found or created under 0; then strPath "A\B\" yields "A\"
      ' as the next node under it, leaving "B\". The loop ends with "B\" returned as NodeName and
      ' the id of "A\" returned as the parent. Node names keep their trailing backslash, and the
      ' last part of the path is never looked up or created here.
      Dim strPath As String = Mid(NodePath, 2) ' Chop off leading backslash, then after the first open folder,
      '  ... use each part of the path as a node name. Each NodeName will be the child of the previous node
      Do
        ' Single quotes are doubled so that a node name containing an apostrophe is still a valid
        ' DataTable.Select filter.
        nodeRows = cSyncDBAccess.Tables.Nodes.Select("RelationId=" & RelationId & " and ParentNodeId=" & ParentNodeId & " and NodeName='" & Replace(NodeNameSrch, "'", "''") & "'")
        If nodeRows.Length = 0 Then
          ' New ids come from the new database's "NodeId" counter for this relation (copied from the
          ' old one by CopyControlTable), where the rows go. NumUpdates
          ' and MaxId are running totals the caller passes in.
          NewId = cSyncDBAccess.ControlNumIncrement("NodeId" & RelationId, 1)
          nodeRow = cSyncDBAccess.Tables.Nodes.NewNodesRow
          nodeRow.RelationId = RelationId
          nodeRow.NodeId = NewId
          nodeRow.ParentNodeId = ParentNodeId
          nodeRow.NodeName = NodeNameSrch
          nodeRow.Flags = 0
          ' Thin dates are set far in the future, so a new node is not scheduled for archive or
          ' backup thinning right away.
          nodeRow.NextArchiveThin = #12/31/2099#
          nodeRow.NextBackupThin = #12/31/2099#
          cSyncDBAccess.Tables.Nodes.AddNodesRow(nodeRow)
          NumUpdates += 1
          If nodeRow.NodeId > MaxId Then MaxId = nodeRow.NodeId
          ParentNodeId = NewId
        Else
          ParentNodeId = nodeRows(0).NodeId
        End If

        ' InStr gives the position of the next backslash, so Mid with length i takes the component
        ' including its backslash, and the remainder starts after it.
        Dim i As Integer = InStr(1, strPath, "\")
        NodeNameSrch = Mid(strPath, 1, i)
        strPath = Mid(strPath, i + 1)

      Loop While Len(strPath) > 0
      ' return the ParentNodeId and path
      GetParentNode = ParentNodeId
      NodeName = NodeNameSrch

    Catch ex As System.Exception
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
    End Try
  End Function

#End Region


  ''' <summary>
  ''' Called once per copied record. Cancellation needs a confirmation: if the user confirms, error
  ''' 1001 is reported through MELRADEX_ErrAttach; if not, the flag is cleared so the copy
  ''' continues.
  ''' </summary>
  Private Sub Copy_TestCancel(Optional ByVal ProgressIncrement As Integer = 100)
    If CancelRequested Then
      If g_WPFThemes.DisplayConfirm(MELRADEX_Msg(984), Nothing) Then
        cMELRADEX.MELRADEX_ErrAttach(1001, MELRADEX_Msg(985), True, True)
      Else
        CancelRequested = False
      End If
    End If
    m_RecCount += 1
    ' With the default increment of 100, the progress text changes at 100, 200 and so on,
    ' formatted with thousands separators, for example 12,300.
    If m_RecCount Mod ProgressIncrement = 0 Then
      m_WelcomeForm.ProgressMessage = String.Format("{0:#,##0}", m_RecCount)
    End If

  End Sub
  Private Sub Copy_ResetCounter()
    m_RecCount = 0
    m_WelcomeForm.ProgressMessage = ""
  End Sub
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    ' Passing False selects the full cleanup path. Suppressing finalization then stops a later
    ' finalizer call from reaching the logging branch.
    Dispose(False)
    ' Prevent finalization code for this object from executing a second time.
    GC.SuppressFinalize(Me)
  End Sub
  Protected Overridable Overloads Sub Dispose(ByVal FromFinalize As Boolean)
    ' On the finalizer path only a log line is written, and the managed members are left
    ' untouched.
    If FromFinalize Then
      cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEXSyncUtil finalize called with a Dispose.", True)
      Return
    End If
    Dim RoutineLevel As Integer
    Try
      RoutineLevel = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.Dispose")
      ' Each member is disposed and then set to Nothing, so a repeated Dispose skips objects
      ' already released.
      If cSyncDBAccess IsNot Nothing Then
        cSyncDBAccess.DataAdapterFreeAll()
        cSyncDBAccess.Dispose()
        cSyncDBAccess = Nothing
      End If
      If cOldAdoNet IsNot Nothing Then
        cOldAdoNet.Dispose()
        cOldAdoNet = Nothing
      End If
      If cAdoNet IsNot Nothing Then
        cAdoNet.Dispose()
        cAdoNet = Nothing
      End If
      If cSyncCommon IsNot Nothing Then
        cSyncCommon.Dispose()
        cSyncCommon = Nothing
      End If
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
    End Try


  End Sub
  ''' <summary>
  ''' Builds default access-control rows in the new database through SyncObjSecurity. Failures are
  ''' reported through AssertDebugNotify and not rethrown.
  ''' </summary>
  Private Sub CreateDefaultSecurity()
    Dim RoutineLevel As Integer
    Try
      RoutineLevel = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.CreateDefaultSecurity")
      ' Initialize the access control security
      Dim objSec As New SyncObjSecurity(cMELRADEX, cSyncCommon)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, True)
      ' DesktopFolders is filled only if it is empty, so rows already loaded are kept; Security is
      ' always cleared and refilled, so BuildDefaultSecurity works from the stored rows.
      If cSyncDBAccess.Tables.DesktopFolders.Rows.Count = 0 Then cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)
      cSyncDBAccess.Tables.Security.Clear()
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Security, False)
      objSec.BuildDefaultSecurity()
      ' Each table is saved before its adapter is freed. Security is cleared at the end to release
      ' its rows from memory.
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.DesktopFolders)
      cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.DesktopFolders)
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)
      cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Security)
      cSyncDBAccess.Tables.Security.Clear()
    Catch ex As Exception
      AssertDebugNotify(ex)
    End Try
    cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)

  End Sub
#Region "Misc"

  ''' <summary>
  ''' The limit comes from cAdoNet for the new database, with a different length when AsIndex is
  ''' set. For example, with a limit of 255, a 300-character value keeps its first 255 characters
  ''' and IdText is appended to m_TruncatedText.
  ''' </summary>
  Private Function MaxTextValue(ByVal SourceText As String, ByVal IdText As String, Optional ByVal AsIndex As Boolean = False) As String
    ' Return a max value for the column value, based on it's type
    If Len(SourceText) > cAdoNet.MaxTextLengthNum(AsIndex) Then
      MaxTextValue = Left(SourceText, cAdoNet.MaxTextLengthNum(AsIndex))
      m_TruncatedText &= IdText & Environment.NewLine
    Else
      MaxTextValue = SourceText
    End If

  End Function
#End Region
#Region "Event Scheduling Functions"
  Private Sub QueueRescans()
    Dim schRow As DBTables.SchedulesRow
    Dim nodeTotal As Integer

    Dim EventAt As DateTime = Today
    ' Today is local midnight, so adding 25 hours gives 1:00 the next day local time; it is stored
    ' in UTC in QRunTime.
    EventAt = EventAt.AddHours(25)

    ' Always queue re-scans for all relations
    Dim UtcEventAt As Date = EventAt.ToUniversalTime
    Dim RoutineLevel As Integer

    Try
      RoutineLevel = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.QueueRescans")
      If cSyncDBAccess.Tables Is Nothing Then cSyncDBAccess.Tables = New DBTables
      ' Constraints are turned off while several tables are filled and queue rows are added.
      cSyncDBAccess.Tables.EnforceConstraints = False
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions)
      cSyncDBAccess.Tables.Queue.Clear()
      For Each schRow In cSyncDBAccess.Tables.Schedules
        If schRow.ScheduleType = 1 Then
          ' Since DbUpgrade is a suspended schedule, we need to re-queue them here.

          If cSyncDBAccess.Tables.Queue.Rows.Count > 0 Then
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
            cSyncDBAccess.Tables.Queue.Clear()
          End If
          cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Queue)
          cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Queue, True, , "Select * from Queue Where MonitorId=" & schRow.ScheduleId)
          ' Select the Job Definitions records for this schedule
          Dim jobDefRows() As DBTables.JobDefinitionsRow = cSyncDBAccess.Tables.JobDefinitions.Select("ScheduleId=" & schRow.ScheduleId, "JobStep")
          nodeTotal = 0
          Dim jobDefRow As DBTables.JobDefinitionsRow
          For Each jobDefRow In jobDefRows
            nodeTotal += 1
            ' Add a row to the queue table
            Dim QRow As DBTables.QueueRow
            QRow = cSyncDBAccess.Tables.Queue.NewQueueRow
            QRow.Flags = 0
            With QRow
              QRow.QID = Guid.NewGuid.ToString("B")
              QRow.EventType = 3
              ' EventType 3 with sub-path "\*" covers every path under root 1 of the relation.
              QRow.QItemSubPath = "\*"
              QRow.QItemSubPath2 = ""
              QRow.QItemSubPath3 = ""
              QRow.QItemSubPath4 = ""
              QRow.QRunTime = UtcEventAt
              QRow.RootIdx = 1
              QRow.RelationId = jobDefRow.RelationId
            End With
            cSyncDBAccess.Tables.Queue.AddQueueRow(QRow)
          Next
        Else
          Continue For
        End If

      Next
      '--- Update the database
      If cSyncDBAccess.Tables.Queue.Rows.Count > 0 Then
        ' Rows for the last type-1 schedule are saved here, since the in-loop save only runs when
        ' the next type-1 schedule starts.
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
      End If
    Catch ex As Exception
      ' Errors are reported and swallowed, so an upgrade still finishes without the queued
      ' rescans; Finally frees every adapter either way.
      MELRADEX_AssertNotify(ex, "Error writing queued event. ")
      '--You can get an error doing this in a tight spot. (cannot commit file), transient error, allow it to pass through without creating the event
    Finally
      cSyncDBAccess.DataAdapterFreeAll()
      cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
    End Try
  End Sub
#End Region
#Region "MELRADEX Support Functions"

  Private Function MELRADEX_UseDBDateZero(ByVal DateObj As Object, Optional ByVal ToUTC As Boolean = False) As Date
    ' Pass in a date as as Object. if it is null or zero, return the reference date 1/1/1900
    If IsDBNull(DateObj) Then Return #1/1/1900#
    If Not IsDate(DateObj) Then Return #1/1/1900#
    Dim TestDate As Date = CDate(DateObj)
    ' The reference date is never converted to UTC, so it stays recognizable as the zero date
    ' after conversion.
    If ToUTC AndAlso TestDate <> #1/1/1900# Then
      Return TestDate.ToUniversalTime
    End If
    Return TestDate

  End Function
  Private Function DropSQLDatabase(ByVal DBNameToDrop As String,
                                   ByVal SQLServerName As String) As Boolean
    Dim RoutineLevel As Integer
    Dim adonet As SyviRel.MELRADEXAdoNet = New SyviRel.MELRADEXAdoNet(cMELRADEX)
    Dim EndTime As DateTime
    DropSQLDatabase = False
    Try
      RoutineLevel = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncUtil.DropSQLDatabase")
      ' Clearing the pools closes idle pooled connections that would otherwise keep the database
      ' in use.
      System.Data.SqlClient.SqlConnection.ClearAllPools()
      adonet.SQLServerName = SQLServerName
      ' The connection goes to Master because a database cannot be dropped from a connection that
      ' is using it.
      adonet.SQLDBName = "Master"
      adonet.OpenDatabase()
      EndTime = DateTime.UtcNow.AddMinutes(5)
      ' Retries continue for up to five minutes. The result is True only after a drop succeeds,
      ' and False if time runs out.
      While DateTime.UtcNow < EndTime
        Try
          MELRADEX_CreateDBStatus(MELRADEX_Msg(3258))
          cMELRADEX.MELRADEX_ErrClear()
          '---Drop the database 
          adonet.ExecuteCmd("Drop Database [" & Replace(DBNameToDrop, "]", "]]") & "]")
          DropSQLDatabase = True
          Exit While
        Catch ex As Exception
          Dim ErrNumber As Integer = Err.Number
          cMELRADEX.MELRADEX_ErrAttach(0, "Err.Number=" & ErrNumber, , , , , , , ex)
          ' The error number may only be available inside the exception message text, so it is
          ' taken from there.
          If InStr(ex.Message, "-2147217900") > 0 Then
            ErrNumber = -2147217900
          End If
          GC.Collect()
          ' For the in-use and access errors listed, the loop waits a random 20 to 1000 ms before
          ' trying again; other errors retry at once.
          If ErrNumber = -2147217900 OrElse
                ErrNumber = 3702 OrElse     ' Cannot Drop currently being used
                ErrNumber = 5 Then

            Err.Clear()

            cMELRADEX.MELRADEX_Sleep(cMELRADEX.GetRandomNumber(20, 1000))
          End If
        End Try
      End While    '--ability to delete the database
    Catch ex As Exception
      cMELRADEX.MELRADEX_ErrAttach(0, "", , , , , , , ex)
      Throw
    Finally
      ' Finally closes and disposes the Master connection whether the drop succeeded, timed out or
      ' threw.
      adonet.CloseDB(True)
      adonet.Dispose()
      cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
    End Try

  End Function
#End Region

End Class
