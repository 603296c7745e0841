' Copies the RootPaths, Queue, AgentLogons and Security tables from an older database into the
' current sync database during an upgrade. The old database is read over either a SqlClient or an
' OleDb connection, and each row is adapted to the schema level given by UpgradeFrom. The
' RootPaths, Queue and Security copies follow the same sequence: push a routine id, show a
' progress message, prepare the target table's adapter, probe the expected source columns with
' GetOrdinal, stream rows through a data reader, save them in batches of 200, then flush the
' remainder and free the adapter. Columns that older schemas lack get fixed defaults, and renamed
' columns are located under their version-specific names. When upgrading from level 32,
' RootPathServerId derives server rows from root paths and adds them to the in-memory Servers
' table, which CopyRootPathsTable saves at the end. The AgentLogons copy instead marks existing
' servers as schedulers and records their ids in shared fields.
Imports DorleTra.SPIConstants
Imports DorleTra.SPIDefs
Imports DorleTra.SPIEnumDefs
Imports SPIFileIOShared
Imports SPIComConfigLib4
Imports SyviRel
Imports SPILicenseLib4
Imports PelneVex4
Imports QuaroTo
Imports DorleTra
Imports SyncDBLib

Partial Public Class MELRADEXSyncUtil
	Implements IDisposable


	''' <summary>
	''' Rebuilds RootPaths from the old database, with UpgradeFrom deciding which source columns
	''' exist. At level 32 server and agent ids are derived from the paths. Below 50 zone and audit
	''' values are defaulted, below 80 backup and alert columns are defaulted, and below 81
	''' AltRootPath is blank.
	''' </summary>
	Private Sub CopyRootPathsTable(Optional ByVal UpgradeFrom As Integer = 84)

		Dim RoutineId As Integer

		Dim Reader As Common.DbDataReader = Nothing

		Dim cnt As Integer

		Dim RootPath As String

		Dim RootPathRow As DBTables.RootPathsRow
		Dim SQL As String

		Dim I As Integer

		' Passed to Copy_TestCancel for every row; lowered to 10 when upgrading from level 32.
		Dim MaxErrs As Integer = 100

		Dim PurgeCnt As Integer

		Dim IsSource As Boolean

		' Ordinals kept for columns whose names differ by schema level, or which only exist from
		' some level on, so the row loop reads them by position.
		Dim ordAltRootPath As Integer
		Dim ordAlterDate As Integer
		Dim ordAlterUser As Integer

		Try
			RoutineId = cSPI.SPI_RoutinePush("SPISyncUtil.CopyRootPathsTable")


			m_WelcomeForm.WelcomeMessage = SPI_Msg(969) ' Copying Root Paths table...


			Copy_ResetCounter()

			' Starts from an empty in-memory table, so every row added below is pending as a new
			' row for the adapter updates.
			cSyncDBAccess.Tables.RootPaths.Clear()

			Call cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RootPaths, True)


			' Level-32 sources have no ServerId or AgentId columns, so the existing Servers rows
			' are loaded for RootPathServerId to match against and extend.
			If UpgradeFrom = 32 Then
				' we need to create unique ServerIds based on the agent pc-path names.
				cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Servers, True)
				cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Servers)

				MaxErrs = 10

			End If

			Copy_ResetCounter()

			' Before level 70, root paths whose relation is missing from RelationRoots are deleted
			' from the old database itself, before reading. The OleDb dialect needs "Delete *"
			' where SQL Server takes plain "Delete".
			If UpgradeFrom < 70 Then
				If cOldAdoNet.IsSqlServer Then
					PurgeCnt = New SqlClient.SqlCommand("Delete RootPaths where RelationId not in (Select RelationId from RelationRoots)", OldDB_SQLConnection).ExecuteNonQuery
				Else
					PurgeCnt = New OleDb.OleDbCommand("Delete * from RootPaths where RelationId not in (Select RelationId from RelationRoots)", OldDB_OleConnection).ExecuteNonQuery
				End If
				If PurgeCnt > 0 Then
					cSPI.cSPILog.InsertMsg($"Deleted {PurgeCnt:n0} orphaned RootPaths records.", True)
				End If
			End If

			' ------------------------------------------------

			SQL = "SELECT * from RootPaths"

			If cOldAdoNet.IsSqlServer Then

				Dim C As New SqlClient.SqlCommand(SQL, OldDB_SQLConnection)
				C.CommandTimeout = 300
				Reader = C.ExecuteReader

			Else

				Dim C As New OleDb.OleDbCommand(SQL, OldDB_OleConnection)
				C.CommandTimeout = 300
				Reader = C.ExecuteReader

			End If

			With Reader

				I = .GetOrdinal("RelationId")
				I = .GetOrdinal("RootNumber")
				I = .GetOrdinal("RootPath")
				I = .GetOrdinal("ConnectionName")
				I = .GetOrdinal("ConnectionName2")
				I = .GetOrdinal("FtpRegister1")
				I = .GetOrdinal("FtpRegister2")
				I = .GetOrdinal("FtpProfileId")
				I = .GetOrdinal("LastVolumeSerial")
				I = .GetOrdinal("LastVolumeName")
				I = .GetOrdinal("EnableMonitoring")
				I = .GetOrdinal("Flags")

				If UpgradeFrom >= 81 Then
					ordAltRootPath = .GetOrdinal("AltRootPath")
				End If

				If UpgradeFrom > 32 Then
					I = .GetOrdinal("AgentId")
					I = .GetOrdinal("DateChecked")
					I = .GetOrdinal("ServerId")
				End If

				If UpgradeFrom >= 50 Then
					I = .GetOrdinal("ZoneAdj")

					If UpgradeFrom >= 80 Then
						ordAlterDate = .GetOrdinal("AlterDate")
						ordAlterUser = .GetOrdinal("AlterUser")

						I = .GetOrdinal("IsBackupRoot")
						I = .GetOrdinal("PriorityAdjust")
						I = .GetOrdinal("BackupRootPathId")
						I = .GetOrdinal("AlertDefnId")
						I = .GetOrdinal("AlertFilter")
						I = .GetOrdinal("BackupRetention")
						I = .GetOrdinal("LastBackupPurgeDate")
						I = .GetOrdinal("StorageType")

					Else
						' Level 50 to 79 sources carry the audit columns as LastAlterDate and
						' LastAlterUser; both names map to the ordinals the loop reads.
						ordAlterDate = .GetOrdinal("LastAlterDate")
						ordAlterUser = .GetOrdinal("LastAlterUser")

					End If
				End If

				If UpgradeFrom >= 71 Then
					I = .GetOrdinal("IsSource")
				End If

			End With

			While Reader.Read

				Call Copy_TestCancel(MaxErrs)

				RootPathRow = cSyncDBAccess.Tables.RootPaths.NewRootPathsRow

				RootPathRow.RelationId = Reader.GetInt32(Reader.GetOrdinal("RelationId"))

				RootPathRow.RootNumber = Reader.GetInt16(Reader.GetOrdinal("RootNumber"))

				' IsSource exists from level 71 on; root paths from earlier sources are all copied
				' as non-source.
				If UpgradeFrom >= 71 Then
					IsSource = Reader.GetBoolean(Reader.GetOrdinal("IsSource"))
					RootPathRow.IsSource = IsSource
				Else
					RootPathRow.IsSource = False
				End If

				RootPath = MaxTextValue(Reader.GetString(Reader.GetOrdinal("RootPath")), "Root Path=" & Reader.GetString(Reader.GetOrdinal("RootPath")), True)

				RootPathRow.RootPath = RootPath

				RootPathRow.ConnectionName = Reader.GetString(Reader.GetOrdinal("ConnectionName"))
				RootPathRow.ConnectionName2 = Reader.GetString(Reader.GetOrdinal("ConnectionName2"))
				RootPathRow.FtpRegister1 = UpgradeTranslations(Reader.GetString(Reader.GetOrdinal("FtpRegister1")), 1)
				RootPathRow.FtpRegister2 = UpgradeTranslations(Reader.GetString(Reader.GetOrdinal("FtpRegister2")), 2)
				RootPathRow.FtpProfileID = Reader.GetInt32(Reader.GetOrdinal("FtpProfileId"))

				' At level 32 each root path gets a ServerId from its path's server name, and the
				' agent is taken to be that same server. Two roots on the same server yield the
				' same id, because the first call adds the Servers row that the second call finds.
				If UpgradeFrom = 32 Then

					RootPathRow.DateChecked = DateTime.UtcNow
					RootPathRow.ServerId = RootPathServerId(RootPathRow.RelationId, RootPathRow.RootNumber, RootPathRow.RootPath)

					RootPathRow.AgentId = RootPathRow.ServerId

				Else
					RootPathRow.AgentId = Reader.GetInt32(Reader.GetOrdinal("AgentId"))
					RootPathRow.DateChecked = MELRADEX_UseDBDateZero(Reader.GetValue(Reader.GetOrdinal("DateChecked")))
					RootPathRow.ServerId = Reader.GetInt32(Reader.GetOrdinal("ServerId"))

				End If

				' The remapping applies to ids from either branch. It must come before the
				' security calculation below so that calculation sees the final ids.
				If m_ServerIdsToReplace.ContainsKey(RootPathRow.ServerId) Then
					RootPathRow.ServerId = m_ServerIdsToReplace(RootPathRow.ServerId)
				End If

				If m_ServerIdsToReplace.ContainsKey(RootPathRow.AgentId) Then
					RootPathRow.AgentId = m_ServerIdsToReplace(RootPathRow.AgentId)
				End If

				RootPathRow.LastVolumeSerial = Reader.GetInt32(Reader.GetOrdinal("LastVolumeSerial"))
				RootPathRow.LastVolumeName = Reader.GetString(Reader.GetOrdinal("LastVolumeName"))
				RootPathRow.EnableMonitoring = Reader.GetBoolean(Reader.GetOrdinal("EnableMonitoring"))
				RootPathRow.Flags = Reader.GetInt32(Reader.GetOrdinal("Flags"))
				' ZoneAdj and both audit fields share the level-50 threshold; older rows are
				' stamped with the current UTC time and the user "Upgrade".
				If UpgradeFrom >= 50 Then
					RootPathRow.ZoneAdj = Reader.GetInt16(Reader.GetOrdinal("ZoneAdj"))
					RootPathRow.AlterDate = Reader.GetDateTime(ordAlterDate)
					RootPathRow.AlterUser = Reader.GetString(ordAlterUser)
				Else
					RootPathRow.ZoneAdj = 0
					RootPathRow.AlterDate = DateTime.UtcNow
					RootPathRow.AlterUser = "Upgrade"
				End If

				' Backup, alert and storage columns exist from level 80 on; older rows get zero,
				' empty or placeholder-date defaults.
				If UpgradeFrom >= 80 Then

					RootPathRow.IsBackupRoot = Reader.GetBoolean(Reader.GetOrdinal("IsBackupRoot"))
					RootPathRow.PriorityAdjust = Reader.GetInt16(Reader.GetOrdinal("PriorityAdjust"))
					RootPathRow.BackupRootPathId = Reader.GetInt32(Reader.GetOrdinal("BackupRootPathId"))
					RootPathRow.AlertDefnId = Reader.GetString(Reader.GetOrdinal("AlertDefnId"))
					RootPathRow.AlertFilter = Reader.GetInt32(Reader.GetOrdinal("AlertFilter"))
					RootPathRow.BackupRetention = Reader.GetInt32(Reader.GetOrdinal("BackupRetention"))
					RootPathRow.LastBackupPurgeDate = Reader.GetDateTime(Reader.GetOrdinal("LastBackupPurgeDate"))
					RootPathRow.StorageType = Reader.GetInt16(Reader.GetOrdinal("StorageType"))

				Else
					RootPathRow.IsBackupRoot = False
					RootPathRow.PriorityAdjust = 0
					RootPathRow.BackupRootPathId = 0
					RootPathRow.AlertDefnId = ""
					RootPathRow.AlertFilter = 0
					RootPathRow.BackupRetention = 0
					RootPathRow.LastBackupPurgeDate = #1/1/1900#
					RootPathRow.StorageType = 0

				End If

				If UpgradeFrom >= 81 Then
					RootPathRow.AltRootPath = Reader.GetString(ordAltRootPath)

				Else
					RootPathRow.AltRootPath = ""

				End If


				' Computed last, after every field it takes has its final value.
				RootPathRow.Security = cSyncCommon.RootPaths_Security_Calc(RootPathRow.RelationId,
																		   RootPathRow.RootNumber,
																		   RootPathRow.ServerId,
																		   RootPathRow.AgentId,
																		   RootPathRow.Flags)

				cSyncDBAccess.Tables.RootPaths.AddRootPathsRow(RootPathRow)
				cnt += 1

				' Saves every 200 added rows. The table is not cleared afterwards, so cnt rather
				' than Rows.Count tracks the batch, and the update after the loop saves the
				' remainder.
				If cnt >= 200 Then
					cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RootPaths)
					cnt = 0
				End If

			End While


			' Closed before the updates below. Clearing the variable stops the Finally block from
			' closing the reader a second time.
			If Reader IsNot Nothing Then
				Reader.Close()
				Reader = Nothing
			End If

			cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RootPaths)

			' Saves the server rows that RootPathServerId created or recalculated during the loop.
			If UpgradeFrom = 32 Then
				cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)
				cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Servers)
			End If


			cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.RootPaths)

		Catch ex As Exception
			Throw
		Finally
			If Reader IsNot Nothing Then
				Reader.Close()
				Reader = Nothing
			End If
			' In Finally, so the pop runs on both success and exception.
			cSPI.SPI_RoutinePop(RoutineId)
		End Try
	End Sub

	''' <summary>
	''' Returns the ServerId for the server named in RootPath. Existing Servers rows are matched
	''' case-insensitively, and a row with default settings is created when none matches. The
	''' parameters are ByRef but only read. The in-memory Servers table must already be filled, and
	''' new rows are added to it so later root paths on the same server reuse the id.
	''' </summary>
	Private Function RootPathServerId(ByRef RelationId As Integer, ByRef RootNumber As Short, ByRef RootPath As String) As Integer
		Dim ServerId As Integer

		Dim SPIPathInfo As SPIPathInfo
		Dim ServerName As String

		Dim ServerRow As DBTables.ServersRow
		Dim ServerFlags As Integer


		Try

			' A trailing backslash is ensured before the path is parsed.
			SPIPathInfo = New SPIPathInfo(cSPI.MELRADEX_BackslashAtEnd(RootPath), False, True)

			ServerName = SPIPathInfo.ServerName(False).ToUpperInvariant()

			' Both sides are upper-cased for the comparison; if several rows share a name, the
			' first match is used.
			Dim res = (From s In cSyncDBAccess.Tables.Servers Where s.ServerName.ToUpperInvariant() = ServerName Select s).ToArray

			If (res IsNot Nothing) AndAlso (res.Length > 0) Then
				ServerRow = res(0)
				ServerId = ServerRow.ServerId
			Else
				ServerRow = cSyncDBAccess.Tables.Servers.NewServersRow

				ServerRow.AgentOptions = 0
				ServerRow.AgentReg1 = ""
				ServerRow.AgentReg2 = ""
				ServerRow.AgentTracePath = ""
				ServerRow.AlterDate = DateTime.UtcNow
				ServerRow.AlterUser = "upgrade"
				ServerRow.CertFindType = Security.Cryptography.X509Certificates.X509FindType.FindBySubjectName
				ServerRow.CertMatchValue = ""
				ServerRow.ClientId = ""
				ServerRow.DateChecked = #1/1/1900#
				ServerRow.DBReg1 = ""
				ServerRow.DBReg2 = ""
				ServerRow.DomainName = ""

				' The FTP server flag is set only when the parsed path is an FTP path; every other
				' flag starts at zero.
				ServerFlags = 0
				If SPIPathInfo.IsFTP Then
					ServerFlags = ServerFlags Or QuaroTo.MELRADEXServerItem.ServersFlags.FTP
				End If
				ServerRow.Flags = ServerFlags

				ServerRow.HasScheduler = False
				ServerRow.IsEnabled = True
				ServerRow.LicensedUse = 0
				ServerRow.MaxDiskBusy = 1.0
				ServerRow.MaxFileCopies = 0
				ServerRow.MonitorId = 0
				ServerRow.NetSubType = 0
				ServerRow.NetType = 0
				ServerRow.PriorityAdjust = 0

				ServerRow.ProductUse = 0

				ServerRow.Provider = ""

				ServerRow.SchedBusyProcessId = 0
				ServerRow.Security = ""
				ServerRow.Security2 = 0
				ServerRow.SendIPAddress = ""

				' New ids come from the "ServerId" control number. The name is stored with its
				' original case, since only the comparison is upper-cased.
				ServerId = cSyncDBAccess.ControlNumIncrement("ServerId")
				ServerRow.ServerId = ServerId
				ServerRow.ServerName = SPIPathInfo.ServerName(False)
				ServerRow.ServiceConfigFlags = 0
				ServerRow.ServiceVersion = ""
				ServerRow.SID = ""
				ServerRow.StorageAccessName = ""
				ServerRow.StorageType = 0

				ServerRow.SV_Flags = 0
				ServerRow.SV_Type = 0

				ServerRow.SystemLimitBytesPerMS = 0
				ServerRow.SystemLimitPercentOfNet = 1.0
				ServerRow.TimeoutSeconds = 0
				ServerRow.VersionMajor = 0
				ServerRow.VersionMinor = 0

			End If

			' Security and Security2 are recomputed for found rows as well as new ones. A found
			' server row is therefore modified and written by the later Servers update.
			Using L As New SPILicense(cSPI)
				ServerRow.Security = SPILicenseLib4.SPICrypto.Symmetric.TranslateTo(ServerRow.ServerName, SPISecurityKeys.British1984)
			End Using

			' Must follow all assignments above, because Security2 is derived from the id, network
			' types, check date, flags, version, SV values and usage fields.
			ServerRow.Security2 = SPIServerSet.Servers_Security2_Calc(ServerRow.ServerId,
																	  ServerRow.NetType, ServerRow.NetSubType,
																	  ServerRow.DateChecked, ServerRow.Flags,
																	  ServerRow.VersionMajor, ServerRow.VersionMinor,
																	  ServerRow.SV_Type, ServerRow.SV_Flags,
																	  ServerRow.LicensedUse, ServerRow.ProductUse)
			' Only a newly built row is Detached; a found row already belongs to the table.
			If ServerRow.RowState = DataRowState.Detached Then
				cSyncDBAccess.Tables.Servers.AddServersRow(ServerRow)
			End If

			Return ServerId

		Catch ex As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Copies queued items for relations that still exist in RelationRoots. Sources below level 60
	''' are skipped entirely, leaving the Queue table untouched. Below level 61 retry counts are
	''' zero, and below level 70 OrigQRunTime falls back to QRunTime.
	''' </summary>
	Private Sub CopyQueueTable(Optional ByVal UpgradeFrom As Integer = 84)
		Dim RoutineId As Integer
		Dim Reader As Common.DbDataReader = Nothing

		Dim QRunTime As DateTime
		Dim QID As String
		Dim EventType As Int16
		Dim RelationId As Integer
		Dim RootIdx As Int16

		Dim subpath As String

		Dim QueueRow As DBTables.QueueRow
		Dim SQL As String

		Dim I As Integer

		Dim Flags As Integer

		Dim FileRetries As Int32
		Dim OpenRetries As Int32

		Dim ordFileRetries As Integer
		Dim ordopenRetries As Integer

		Dim ordOrigQRunTime As Integer

		Try
			RoutineId = cSPI.SPI_RoutinePush("SPISyncUtil.CopyQueueTable")

			If UpgradeFrom >= 60 Then



				m_WelcomeForm.WelcomeMessage = SPI_Msg(3818) ' Copying Queue table...

				Copy_ResetCounter()

				cSyncDBAccess.Tables.Queue.Clear()
				cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Queue, True)

				' needed because the "new" QItemSubPath columns are now Memo type - not char type - so the max length is now blank.
				' need to explicitly prevent using short names or some other mechanism.
				cSyncDBAccess.Tables.Queue.Columns("QItemSubPath").MaxLength = cAdoNet.MaxTextLengthNum(True)


				Copy_ResetCounter()

				' The left join with "is not null" keeps only queue rows whose RelationId has a
				' RelationRoots row, so orphaned items are not copied.
				SQL = "select q.* from Queue as q left join RelationRoots as rr on rr.RelationId = q.RelationId where rr.RelationId is not null "

				If cOldAdoNet.IsSqlServer Then

					Dim C As New SqlClient.SqlCommand(SQL, OldDB_SQLConnection)
					C.CommandTimeout = 300
					Reader = C.ExecuteReader

				Else
					Dim C As New OleDb.OleDbCommand(SQL, OldDB_OleConnection)
					C.CommandTimeout = 300

					Reader = C.ExecuteReader

				End If

				With Reader

					I = .GetOrdinal("QRunTime")
					I = .GetOrdinal("QID")
					I = .GetOrdinal("EventType")
					I = .GetOrdinal("RelationId")
					I = .GetOrdinal("RootIdx")
					I = .GetOrdinal("QItemSubPath")
					I = .GetOrdinal("QItemSubPath2")
					I = .GetOrdinal("QItemSubPath3")
					I = .GetOrdinal("QItemSubPath4")
					I = .GetOrdinal("Flags")

					If UpgradeFrom >= 61 Then
						ordFileRetries = .GetOrdinal("FileRetries")
						ordopenRetries = .GetOrdinal("OpenRetries")
					End If

					If UpgradeFrom >= 70 Then
						ordOrigQRunTime = .GetOrdinal("OrigQRunTime")
					End If
				End With

				While Reader.Read

					Call Copy_TestCancel(100)

					QueueRow = cSyncDBAccess.Tables.Queue.NewQueueRow

					QRunTime = Reader.GetDateTime(Reader.GetOrdinal("QRunTime"))

					QueueRow.QRunTime = QRunTime

					QID = Reader.GetString(Reader.GetOrdinal("QID"))

					QueueRow.QID = QID

					EventType = Reader.GetInt16(Reader.GetOrdinal("EventType"))

					RelationId = Reader.GetInt32(Reader.GetOrdinal("RelationId"))
					RootIdx = Reader.GetInt16(Reader.GetOrdinal("RootIdx"))


					QueueRow.EventType = EventType
					QueueRow.RelationId = RelationId
					QueueRow.RootIdx = RootIdx

					' The four stored segments are joined and re-cut into pieces of
					' MaxTextLengthNum(True) characters, so the target's limit decides the split.
					' With a limit of 255 and a 600-character path, piece one gets characters
					' 1-255, piece two 256-510 and piece three 511-600. Piece four is empty,
					' because Mid starting past the end returns an empty string.
					subpath = Reader.GetString(Reader.GetOrdinal("QItemSubPath")) &
							  Reader.GetString(Reader.GetOrdinal("QItemSubPath2")) &
						  Reader.GetString(Reader.GetOrdinal("QItemSubPath3")) &
						  Reader.GetString(Reader.GetOrdinal("QItemSubPath4"))

					QueueRow.QItemSubPath = Left(subpath, cAdoNet.MaxTextLengthNum(True))
					QueueRow.QItemSubPath2 = Mid(subpath, cAdoNet.MaxTextLengthNum(True) + 1, cAdoNet.MaxTextLengthNum(True))

					QueueRow.QItemSubPath3 = Mid(subpath, cAdoNet.MaxTextLengthNum(True) + cAdoNet.MaxTextLengthNum(True) + 1, cAdoNet.MaxTextLengthNum(True))

					QueueRow.QItemSubPath4 = MaxTextValue(Mid(subpath, cAdoNet.MaxTextLengthNum(True) + cAdoNet.MaxTextLengthNum(True) + cAdoNet.MaxTextLengthNum(True) + 1),
					"Queue record for RelationId=" & QueueRow.RelationId)

					Flags = Reader.GetInt32(Reader.GetOrdinal("Flags"))
					QueueRow.Flags = Flags

					If UpgradeFrom < 61 Then
						FileRetries = 0
						OpenRetries = 0
					Else
						FileRetries = Reader.GetInt32(ordFileRetries)
						OpenRetries = Reader.GetInt32(ordopenRetries)
					End If

					QueueRow.FileRetries = FileRetries
					QueueRow.OpenRetries = OpenRetries

					' A null OrigQRunTime, or a source without that column, falls back to the run
					' time just copied.
					If UpgradeFrom >= 70 AndAlso Not Reader.IsDBNull(ordOrigQRunTime) Then
						QueueRow.OrigQRunTime = Reader.GetDateTime(ordOrigQRunTime)
					Else
						QueueRow.OrigQRunTime = QueueRow.QRunTime
					End If

					cSyncDBAccess.Tables.Queue.AddQueueRow(QueueRow)

					' Each batch of 200 is saved and then cleared, so Rows.Count works as the
					' batch counter and memory stays bounded.
					If cSyncDBAccess.Tables.Queue.Rows.Count >= 200 Then
						cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
						cSyncDBAccess.Tables.Queue.Clear()

					End If

				End While


				If Reader IsNot Nothing Then
					Reader.Close()
					Reader = Nothing
				End If

				cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
				cSyncDBAccess.Tables.Queue.Clear()

				cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Queue)

			End If

		Catch ex As Exception
			Throw
		Finally
			If Reader IsNot Nothing Then
				Reader.Close()
				Reader = Nothing
			End If
			cSPI.SPI_RoutinePop(RoutineId)
		End Try

	End Sub

	''' <summary>
	''' Only sources at levels 60 to 69 are handled; any other level leaves the Try at once, and
	''' Finally still pops the routine id. A logon whose AgentIPAddr matches exactly one old
	''' server's AgentAccessName marks that server as having a scheduler. It also sets
	''' m_LocalAgentId and adds the server to m_SchedulerServerIds; nothing else is copied.
	''' </summary>
	Private Sub CopyAgentLogonsTable(Optional ByVal UpgradeFrom As Integer = 84)

		Dim RoutineId As Integer
		Dim Reader As Common.DbDataReader = Nothing

		Dim SQL As String

		Dim I As Integer

		Dim AccessName As String

		Dim ServerRows() As DataRow
		Dim R2 As DBTables.ServersRow

		Dim dtOldServers As DataTable


		Try
			RoutineId = cSPI.SPI_RoutinePush("SPISyncUtil.CopyAgentLogonsTable")

			If (UpgradeFrom >= 70) OrElse (UpgradeFrom < 60) Then
				Exit Try
			End If

			m_WelcomeForm.WelcomeMessage = SPI_Msg(5633) ' Copying Agent Logons table...

			Copy_ResetCounter()

			dtOldServers = New DataTable  ' So as not to confuse with datatable returned in the lower level adapter structure
			cOldAdoNet.FillDataTable("Select ServerId, AgentAccessName from Servers", False, , , , , , False, dtOldServers)


			' The current Servers table is reloaded so rows can be found by ServerId and their
			' HasScheduler flag saved.
			cSyncDBAccess.Tables.Servers.Clear()
			cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Servers, True)
			cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Servers)

			Copy_ResetCounter()

			SQL = "SELECT * from AgentLogons Where AgentPgmId=5"

			If cOldAdoNet.IsSqlServer Then

				Dim C As New SqlClient.SqlCommand(SQL, OldDB_SQLConnection)
				Reader = C.ExecuteReader

			Else

				Dim C As New OleDb.OleDbCommand(SQL, OldDB_OleConnection)
				Reader = C.ExecuteReader

			End If

			With Reader
				I = .GetOrdinal("AgentIPAddr")
				I = .GetOrdinal("Computer")

			End With

			While Reader.Read

				Call Copy_TestCancel(100)

				AccessName = Reader.GetString(Reader.GetOrdinal("AgentIPAddr"))

				' Single quotes are doubled so the address forms a valid string literal in the
				' Select filter. Zero or several matches leave no server marked.
				ServerRows = dtOldServers.Select("AgentAccessName='" & Replace(AccessName, "'", "''") & "'")
				If ServerRows.Length = 1 Then
					R2 = cSyncDBAccess.Tables.Servers.FindByServerId(CInt(ServerRows(0)("ServerId")))
					If R2 IsNot Nothing Then
						R2.HasScheduler = True

						' When several logons match, the last one read decides m_LocalAgentId.
						m_LocalAgentId = R2.ServerId

						m_SchedulerServerIds.Add(R2.ServerId)
					End If
				End If


			End While

			If Reader IsNot Nothing Then
				Reader.Close()
				Reader = Nothing
			End If


			cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)
			cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Servers)
			cSyncDBAccess.Tables.Servers.Clear()

		Catch ex As Exception
			Throw
		Finally
			If Reader IsNot Nothing Then
				Reader.Close()
				Reader = Nothing
			End If
			cSPI.SPI_RoutinePop(RoutineId)
		End Try
	End Sub

	''' <summary>
	''' Copies the Security table, passing the second "|"-separated part of each SID through
	''' UpgradeTranslations. For sources below level 80 the audit columns are read under their older
	''' names.
	''' </summary>
	Private Sub CopySecurityTable(Optional ByVal UpgradeFrom As Integer = 84)
		Dim RoutineId As Integer

		Dim Reader As Common.DbDataReader = Nothing

		Dim Flags As Int32

		Dim SecRow As DBTables.SecurityRow
		Dim SQL As String

		Dim I As Integer

		Dim ordAlterDate As Integer
		Dim ordAlterUser As Integer

		Try
			RoutineId = cSPI.SPI_RoutinePush("SPISyncUtil.CopySecurityTable")

			m_WelcomeForm.WelcomeMessage = SPI_Msg(3263) ' Copying Security table...

			Copy_ResetCounter()

			cSyncDBAccess.Tables.Security.Clear()
			cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)

			Copy_ResetCounter()

			SQL = "SELECT * from Security"

			If cOldAdoNet.IsSqlServer Then

				Dim C As New SqlClient.SqlCommand(SQL, OldDB_SQLConnection)
				C.CommandTimeout = 300 ' Security can be large in all users is in the system...
				Reader = C.ExecuteReader

			Else

				Dim C As New OleDb.OleDbCommand(SQL, OldDB_OleConnection)
				C.CommandTimeout = 300
				Reader = C.ExecuteReader

			End If

			With Reader

				I = .GetOrdinal("DesktopFolderId")
				I = .GetOrdinal("ScheduleId")
				I = .GetOrdinal("RelationId")
				I = .GetOrdinal("SecurityId")
				I = .GetOrdinal("SID")
				I = .GetOrdinal("GroupName")
				I = .GetOrdinal("Permissions")
				I = .GetOrdinal("Flags")


				If UpgradeFrom >= 80 Then
					ordAlterDate = .GetOrdinal("AlterDate")
					ordAlterUser = .GetOrdinal("AlterUser")

				Else
					ordAlterDate = .GetOrdinal("LastAlterDate")
					ordAlterUser = .GetOrdinal("LastAlterUser")

				End If

			End With

			Dim LogonSIDs As String()
			Dim LogonSID As String

			While Reader.Read

				Call Copy_TestCancel(100)

				SecRow = cSyncDBAccess.Tables.Security.NewSecurityRow

				SecRow.DesktopFolderId = Reader.GetInt32(Reader.GetOrdinal("DesktopFolderId"))
				SecRow.ScheduleId = Reader.GetInt32(Reader.GetOrdinal("ScheduleId"))
				SecRow.RelationId = Reader.GetInt32(Reader.GetOrdinal("RelationId"))
				SecRow.SecurityId = Reader.GetInt32(Reader.GetOrdinal("SecurityId"))

				SecRow.SID = Reader.GetString(Reader.GetOrdinal("SID"))

				' Only parts 0 and 1 are kept: "a|b|c" becomes "a|" followed by the translated
				' "b". A SID with no "|" has no part 1, so the index throws and the copy ends with
				' that exception.
				LogonSIDs = Split(SecRow.SID, "|")

				LogonSID = LogonSIDs(1)

				LogonSID = UpgradeTranslations(LogonSID, UpgradeStringTypes.Password)

				SecRow.SID = LogonSIDs(0) & "|" & LogonSID

				SecRow.GroupName = Reader.GetString(Reader.GetOrdinal("GroupName"))
				SecRow.Permissions = Reader.GetInt32(Reader.GetOrdinal("Permissions"))
				SecRow.AlterDate = Reader.GetDateTime(ordAlterDate)
				SecRow.AlterUser = Reader.GetString(ordAlterUser)

				Flags = Reader.GetInt32(Reader.GetOrdinal("Flags"))
				SecRow.Flags = Flags

				cSyncDBAccess.Tables.Security.AddSecurityRow(SecRow)

				' Uses the same 200-row save-and-clear batching as the Queue copy.
				If cSyncDBAccess.Tables.Security.Rows.Count >= 200 Then
					cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)
					cSyncDBAccess.Tables.Security.Clear()


				End If

			End While


			If Reader IsNot Nothing Then
				Reader.Close()
				Reader = Nothing
			End If

			' Saves the last partial batch before the adapter is freed.
			cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)
			cSyncDBAccess.DataAdapterFree(cSyncDBAccess.Tables.Security)

			cSyncDBAccess.Tables.Security.Clear()

		Catch ex As Exception
			Throw
		Finally
			If Reader IsNot Nothing Then
				Reader.Close()
				Reader = Nothing
			End If
			cSPI.SPI_RoutinePop(RoutineId)
		End Try
	End Sub

End Class
