Option Strict Off

Imports SPICommonLib.SPIMsgManager
Imports SyncDBLib.DbTables

Namespace SyncFilesRoot

	''' <summary>
	''' Wraps one ArchiveRules row: the interval's end in seconds, its version limits and unit
	''' flags, with a link to the rule that owns it; setters mark both the interval and its owner as
	''' changed so that a later write reaches this row.
	''' </summary>
	Friend Class SPIArchiveRuleInterval : Implements IDisposable
		
		Const ModuleName As String = "SPIArchiveRuleInterval"
		
		Private m_ArchiveRule As SPIArchiveRuleItem
		Private m_IntervalEnd As Double
		Private m_MaxVersions As Integer
		Private m_RecentVersions As Integer
		Private m_Flags As SyncCommonLib.SyncCommon.ArchiveRuleFlags
		
		''' <summary>
		''' The row this interval reads from and writes back to; it stays detached until the first
		''' write adds it to the ArchiveRules table.
		''' </summary>
		Private ArchiveRulesRow As ArchiveRulesRow
		
		''' <summary>
		''' Set by every setter whose value differs and by the owner when a shared rule field
		''' changes; WriteArchiveRulesInterval does nothing unless it is True, and clears it
		''' afterwards.
		''' </summary>
		Public ClassChanged As Boolean
		Public DeleteRequested As Boolean
		
		''' <summary>
		''' Copies the row's values into the fields and clears ClassChanged, so a freshly loaded
		''' interval counts as unchanged.
		''' </summary>
		Friend Sub LoadRuleInterval(ByRef ParentClass As SPIArchiveRuleItem, ByRef RuleRow As ArchiveRulesRow)
			Dim RoutineHandle As Integer
			Try
				RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleInterval.LoadRuleInterval", -2)
				m_ArchiveRule = ParentClass
				ArchiveRulesRow = RuleRow
				ClassChanged = False
				With RuleRow
					m_IntervalEnd = .IntervalEnd
					m_MaxVersions = .MaxVersions
					m_RecentVersions = .MaxDailyVersions
					m_Flags = .Flags
				End With
				If ClassChanged Then
					WriteArchiveRulesInterval()
				End If
			Catch excep As Exception
				AssertDebugNotify(excep, "", MsgBoxStyle.OkOnly)
			End Try
			cSPI.SPI_RoutinePop(RoutineHandle)
		End Sub
		
		''' <summary>
		''' For Months or Years the stored seconds are first turned into a whole unit count
		''' (NumberUnits), and the result is the real calendar span from now. For example, 5184000
		''' stored with Months gives 2 units, so the span runs to the same day two months ahead, 59
		''' to 62 days depending on the current date. When both flags are set, Months wins. With any
		''' other flags the stored value is returned unchanged.
		''' </summary>
		Public Property IntervalEnd() As Double
			Get
				If m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Months Then
					IntervalEnd = DateTime.UtcNow.AddMonths(NumberUnits).Subtract(DateTime.UtcNow).TotalSeconds
				ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Years Then 
					IntervalEnd = DateTime.UtcNow.AddYears(NumberUnits).Subtract(DateTime.UtcNow).TotalSeconds
				Else 
					IntervalEnd = m_IntervalEnd
				End If
			End Get
			Set(ByVal Value As Double)
				' The setter stores raw seconds and does not adjust them to calendar months or
				' years.
				If m_IntervalEnd <> Value Then
					m_IntervalEnd = Value
					ClassChanged = True
					m_ArchiveRule.ClassChanged = True
				End If
			End Set
		End Property
		
		Public Property MaxVersions() As Integer
			Get
				MaxVersions = m_MaxVersions
			End Get
			Set(ByVal Value As Integer)
				If m_MaxVersions <> Value Then
					m_MaxVersions = Value
					ClassChanged = True
					m_ArchiveRule.ClassChanged = True
				End If
			End Set
		End Property
		
		Public Property RecentVersions() As Integer
			Get
				RecentVersions = m_RecentVersions
			End Get
			Set(ByVal Value As Integer)
				If m_RecentVersions <> Value Then
					m_RecentVersions = Value
					ClassChanged = True
					m_ArchiveRule.ClassChanged = True
				End If
			End Set
		End Property
		
		Public Property Flags() As SyncCommonLib.SyncCommon.ArchiveRuleFlags
			Get
				Flags = m_Flags
			End Get
			Set(ByVal Value As SyncCommonLib.SyncCommon.ArchiveRuleFlags)
				If m_Flags <> Value Then
					m_Flags = Value
					ClassChanged = True
					m_ArchiveRule.ClassChanged = True
				End If
			End Set
		End Property
		
		''' <summary>
		''' At or above the threshold built from the two date literals, the interval is treated as
		''' having no end and the result is 0. Below it, the first unit flag found in the order
		''' Days, Weeks, Months, Years is returned, and Days is the default when no unit flag is
		''' set.
		''' </summary>
		Public ReadOnly Property Units() As SyncCommonLib.SyncCommon.ArchiveRuleFlags
			Get
				If m_IntervalEnd < #8/15/2089#.Subtract(#1/1/1900#).TotalSeconds Then
					If m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Days Then
						Units = SyncCommonLib.SyncCommon.ArchiveRuleFlags.Days
					ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Weeks Then 
						Units = SyncCommonLib.SyncCommon.ArchiveRuleFlags.Weeks
					ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Months Then 
						Units = SyncCommonLib.SyncCommon.ArchiveRuleFlags.Months
					ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Years Then 
						Units = SyncCommonLib.SyncCommon.ArchiveRuleFlags.Years
					Else 
						Units = SyncCommonLib.SyncCommon.ArchiveRuleFlags.Days
					End If
				Else 
					Units = 0
				End If
			End Get
		End Property
		
		''' <summary>
		''' Divides by a fixed unit length: 86400 for a day, 604800 for a week, 2592000 (30 days)
		''' for a month and 31536000 (365 days) for a year. CInt rounds halves to even, so with
		''' Days, 129600 gives 2 and 216000 also gives 2. Beyond the threshold the result is always
		''' 1.
		''' </summary>
		Public ReadOnly Property NumberUnits() As Integer
			Get
				If m_IntervalEnd < #8/15/2089#.Subtract(#1/1/1900#).TotalSeconds Then
					If m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Days Then
						NumberUnits = CInt(m_IntervalEnd / 86400)
					ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Weeks Then 
						NumberUnits = CInt(m_IntervalEnd / 604800)
					ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Months Then 
						NumberUnits = CInt(m_IntervalEnd / 2592000)
					ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Years Then 
						NumberUnits = CInt(m_IntervalEnd / 31536000)
					Else 
						NumberUnits = CInt(m_IntervalEnd / 86400)
					End If
				Else 
					NumberUnits = 1
				End If
			End Get
		End Property
		
		''' <summary>
		''' Returns False when nothing has changed, because Exit Function inside Try leaves the
		''' result at its default. Finally still runs on that path and on every other exit.
		''' </summary>
		Friend Function WriteArchiveRulesInterval() As Boolean

			Dim RoutineHandle As Integer
			Try
				RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleInterval.WriteArchiveRulesInterval", -2)
				If Not ClassChanged Then Exit Function
				With ArchiveRulesRow
					' A row that was never added to the table is only left alone, not deleted. The
					' owner drops the interval from its array after this call.
					If DeleteRequested Then
						If Not .RowState = DataRowState.Detached Then .Delete()
						WriteArchiveRulesInterval = True
						Exit Function
					End If
					' Each interval row repeats its owner's id, name and retention. This is why
					' the owner's setters mark every interval as changed.
					.ArchiveRuleId = m_ArchiveRule.ArchiveRuleId
					.IntervalEnd = m_IntervalEnd
					.ArchiveRuleName = m_ArchiveRule.ArchiveRuleName
					.MaxVersions = m_MaxVersions
					.MaxDailyVersions = m_RecentVersions
					.ArchiveRetention = m_ArchiveRule.ArchiveRetention
					.Flags = m_Flags
					.LastAlterDate = DateTime.UtcNow
					.LastAlterUser = cSPI.SPI_GetLogonId
					' The first write of an interval made by NewRuleInterval adds its row to the
					' table; later writes only update the row in place.
					If ArchiveRulesRow.RowState = DataRowState.Detached Then
						cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(ArchiveRulesRow)
					End If
				End With
				SPIDBLib.SPIAdoNet.VerifyRowChanged(cSPI, cSyncDBAccess.Tables.ArchiveRules, ArchiveRulesRow)
				WriteArchiveRulesInterval = True
			Catch excep As Exception
				AssertDebugNotify(excep, "", MsgBoxStyle.Exclamation)
			Finally
				' Cleared even when the write fails, so a failed interval is not retried unless it
				' is changed again.
				ClassChanged = False
				cSPI.SPI_RoutinePop(RoutineHandle)
			End Try

		End Function
		
		''' <summary>
		''' Creates a new detached row and sets ClassChanged, so the owner's next WriteArchiveRule
		''' adds the row to the table.
		''' </summary>
		Public Sub NewRuleInterval(ByRef ParentClass As SPIArchiveRuleItem, ByRef NewIntervalEnd As Double, ByRef NewMaxVersions As Integer, ByRef NewRecentVersions As Integer, ByRef NewFlags As SyncCommonLib.SyncCommon.ArchiveRuleFlags)
			Dim RoutineHandle As Integer
			Try
				RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleInterval.NewRuleInterval", -2)
				m_ArchiveRule = ParentClass
				ArchiveRulesRow = cSyncDBAccess.Tables.ArchiveRules.NewArchiveRulesRow
				m_IntervalEnd = NewIntervalEnd
				m_MaxVersions = NewMaxVersions
				m_RecentVersions = NewRecentVersions
				m_Flags = NewFlags
				ClassChanged = True
			Catch excep As Exception
				AssertDebugNotify(excep, "", MsgBoxStyle.OkOnly)
			End Try
		End Sub
		
		''' <summary>
		''' Returns the unit count and sets Units to the matching display message. Beyond the
		''' threshold it returns -1 with its own message.
		''' </summary>
		Public Function DisplayEndingAge(ByRef Units As String) As Integer
			Dim RoutineHandle As Integer
			RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleInterval.NewRuleInterval", -2)
			If m_IntervalEnd < #8/15/2089#.Subtract(#1/1/1900#).TotalSeconds Then
				If m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Days Then
					DisplayEndingAge = NumberUnits
					Units = SPI_Msg(53)
				ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Weeks Then 
					DisplayEndingAge = NumberUnits
					Units = SPI_Msg(2429)
				ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Months Then 
					DisplayEndingAge = NumberUnits
					Units = SPI_Msg(2430)
				ElseIf m_Flags And SyncCommonLib.SyncCommon.ArchiveRuleFlags.Years Then 
					DisplayEndingAge = NumberUnits
					Units = SPI_Msg(2411)
				Else 
					' No unit flag is set, so Days is added through the Flags property. This marks
					' the interval and its owner as changed, and the added flag is saved on the
					' next write.
					Flags = m_Flags Or SyncCommonLib.SyncCommon.ArchiveRuleFlags.Days
					DisplayEndingAge = NumberUnits
					Units = SPI_Msg(53)
				End If
			Else 
				DisplayEndingAge = -1
				Units = SPI_Msg(2433)
			End If
			cSPI.SPI_RoutinePop(RoutineHandle)
			
		End Function
		
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(False)
			GC.SuppressFinalize(Me)
		End Sub
		
		''' <summary>
		''' Only the non-finalizer path releases the owner reference; the finalizer path only writes
		''' a log entry.
		''' </summary>
		Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
			If FromFinalize Then
				cSPI.cSPILog.InsertMsg("SPIArchiveRuleInterval.Finalize called", True, True)
			Else 
				m_ArchiveRule = Nothing
			End If
		End Sub
	End Class
	
	''' <summary>
	''' One archive rule built from every ArchiveRules row that shares its id, with one
	''' SPIArchiveRuleInterval per row.
	''' </summary>
	Friend Class SPIArchiveRuleItem : Implements IDisposable
		
		Const ModuleName As String = "SPIArchiveRuleItem"
		
		Private m_ArchiveRuleId As Integer
		Private m_ArchiveRuleName As String
		Private m_NumIntervals As Integer
		''' <summary>
		''' Uses 1-based slots 1 to m_NumIntervals; slot 0 is never filled.
		''' </summary>
		Private m_Interval(1) As SPIArchiveRuleInterval
		Private m_ArchiveRetention As Double

		Public ClassChanged As Boolean

		''' <summary>
		''' Called once per row of the rule. Each call overwrites the id, name and retention with
		''' that row's values and appends a new interval at the end.
		''' </summary>
		Friend Sub LoadRule(ByRef RuleRow As ArchiveRulesRow)
			Dim RoutineHandle As Integer
			Try
				RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleItem.LoadRule", -2)
				With RuleRow
					m_ArchiveRuleId = .ArchiveRuleId
					m_ArchiveRuleName = .ArchiveRuleName
					m_ArchiveRetention = .ArchiveRetention
				End With
				m_NumIntervals = m_NumIntervals + 1
				ReDim Preserve m_Interval(m_NumIntervals)
				m_Interval(m_NumIntervals) = New SPIArchiveRuleInterval
				m_Interval(m_NumIntervals).LoadRuleInterval(Me, RuleRow)
				ClassChanged = False
				If cSPI.cSPILog.LogIsActive Then
					With m_Interval(m_NumIntervals)
						cSPI.cSPILog.InsertMsg(String.Format("SPIArchiveRuleItem ArchiveRuleId={0}, ArchiveRuleName='{1}', ArchiveRetention={2} secs", m_ArchiveRuleId, m_ArchiveRuleName, m_ArchiveRetention) & vbCrLf & String.Format("Interval Num={0}, IntervalEnd={1}, NumberUnits={2}, MaxVersions={3}, RecentVersions={4}, Flags={5}", m_NumIntervals, .IntervalEnd, .NumberUnits, .MaxVersions, .RecentVersions, .Flags.ToString), True, True)
					End With
				End If
			Catch excep As Exception
				AssertDebugNotify(excep, "", MsgBoxStyle.OkOnly)
			Finally
				cSPI.SPI_RoutinePop(RoutineHandle)
			End Try
		End Sub
		
		Public ReadOnly Property ArchiveRuleId() As Integer
			Get
				ArchiveRuleId = m_ArchiveRuleId
			End Get
		End Property
		
		Public ReadOnly Property NumIntervals() As Integer
			Get
				NumIntervals = m_NumIntervals
			End Get
		End Property
		
		''' <summary>
		''' Valid indexes run from 1 to NumIntervals; any other index throws, even when the array
		''' has a slot for it.
		''' </summary>
		Default Public ReadOnly Property Interval(ByVal Index As Integer) As SPIArchiveRuleInterval
			Get
				Select Case Index
					Case 1 To m_NumIntervals
						Interval = m_Interval(Index)
					Case Else
						Interval = Nothing
						Throw New IndexOutOfRangeException
				End Select
			End Get
		End Property
		
		Public Property ArchiveRuleName() As String
			Get
				ArchiveRuleName = m_ArchiveRuleName
			End Get
			Set(ByVal Value As String)
				' The name is stored on every interval row, so each interval is flagged to be
				' rewritten.
				If m_ArchiveRuleName <> Value Then
					m_ArchiveRuleName = Value
					ClassChanged = True
					Dim Index As Integer
					For Index = 1 To m_NumIntervals
						m_Interval(Index).ClassChanged = True
					Next Index
				End If
			End Set
		End Property
		
		Public Property ArchiveRetention() As Double
			Get
				ArchiveRetention = m_ArchiveRetention
			End Get
			Set(ByVal Value As Double)
				If m_ArchiveRetention <> Value Then
					m_ArchiveRetention = Value
					ClassChanged = True
					Dim Index As Integer
					For Index = 1 To m_NumIntervals
						m_Interval(Index).ClassChanged = True
					Next Index
				End If
			End Set
		End Property
		
		Friend Function WriteArchiveRule() As Boolean

			Dim Index As Integer
			Dim I1 As Integer
			Dim IntervalChanged As Boolean
			Dim Failed As Boolean
			Dim RoutineHandle As Integer
			Try
				RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleItem.WriteArchiveRule", -2)
				' Exits with Failed still False, so an unchanged rule counts as successfully
				' written.
				If Not ClassChanged Then Exit Function
WrlAgain: 
				For Index = 1 To m_NumIntervals
					IntervalChanged = m_Interval(Index).ClassChanged
					' An interval that was not changed returns False from its write, so only a
					' changed interval that fails to write counts as a failure.
					If Not m_Interval(Index).WriteArchiveRulesInterval AndAlso IntervalChanged Then Failed = True
					' The interval is removed from the array whether or not its row was deleted;
					' the row is deleted only if ClassChanged was also set.
					If m_Interval(Index).DeleteRequested Then
						m_Interval(Index).Dispose()
						m_Interval(Index) = Nothing
						For I1 = Index + 1 To m_NumIntervals
							m_Interval(I1 - 1) = m_Interval(I1)
							m_Interval(I1) = Nothing
						Next
						m_NumIntervals = m_NumIntervals - 1
						' The loop starts again from index 1 because the For bound was fixed when
						' the loop began and the later slots have shifted down. Intervals already
						' written now have ClassChanged False, so writing them again adds no
						' failure. For example, with 3 intervals where interval 2 is deleted,
						' interval 3 moves to slot 2, the count drops to 2 and the loop restarts.
						GoTo WrlAgain
					End If
				Next Index

			Catch excep As Exception
				Failed = True
				Call AssertDebugNotify(excep, SPI_Msg(2315, m_ArchiveRuleName, Index.ToString), MsgBoxStyle.Exclamation)
			Finally
				' The result is True on the early exit, and False when a changed interval was not
				' written or an exception was caught.
				WriteArchiveRule = Not Failed
				ClassChanged = False
				Call cSPI.SPI_RoutinePop(RoutineHandle)
			End Try
		End Function
		
		''' <summary>
		''' Sets only the id and name and does not mark the rule as changed; ClassChanged is set
		''' when NewRuleInterval adds the first interval.
		''' </summary>
		Public Sub NewRule(ByRef NewRuleId As Integer, ByRef NewArchiveRuleName As String)
			m_ArchiveRuleId = NewRuleId
			m_ArchiveRuleName = NewArchiveRuleName
		End Sub
		
		Public Sub NewRuleInterval(ByRef NewIntervalEnd As Double, ByRef NewMaxVersions As Integer, ByRef NewRecentVersions As Integer, ByRef NewFlags As SyncCommonLib.SyncCommon.ArchiveRuleFlags)
			Dim RoutineHandle As Integer
			RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleItem.NewRuleInterval", -2)
			m_NumIntervals = m_NumIntervals + 1
			ReDim Preserve m_Interval(m_NumIntervals)
			m_Interval(m_NumIntervals) = New SPIArchiveRuleInterval
			m_Interval(m_NumIntervals).NewRuleInterval(Me, NewIntervalEnd, NewMaxVersions, NewRecentVersions, NewFlags)
			ClassChanged = True
			cSPI.SPI_RoutinePop(RoutineHandle)
		End Sub
		
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(False)
			GC.SuppressFinalize(Me)
		End Sub
		
		Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
			If FromFinalize Then
				cSPI.cSPILog.InsertMsg("SPIArchiveRuleItem.Finalize called", True, True)
			Else 
				Dim Index As Integer
				Try
					For Index = 1 To m_NumIntervals
						m_Interval(Index).Dispose()
						m_Interval(Index) = Nothing
					Next Index
					m_NumIntervals = 0
				Catch excep As Exception
					AssertDebugNotify(excep, "", MsgBoxStyle.OkOnly)
				End Try
			End If
		End Sub
	End Class
	
	''' <summary>
	''' Holds every archive rule in an array indexed directly by ArchiveRuleId, so the array can
	''' have gaps where a slot is Nothing.
	''' </summary>
	Friend Class SPIArchiveRuleSet : Implements IDisposable
		
		Const ModuleName As String = "SPIArchiveRuleSet"
		
		Private m_Initialized As Boolean
		''' <summary>
		''' Starts with bounds 0 to 10 and grows through SizeArray; it never shrinks except through
		''' RuleIdLow and RuleIdHigh.
		''' </summary>
		Private m_Rules(10) As SPIArchiveRuleItem
		
		Public Sub LoadRules()
			Dim RoutineHandle As Integer
			Dim Rules As ArchiveRulesRow
			Dim TmpRuleRows() As ArchiveRulesRow
			Try
				RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleSet.LoadRules", -2)

				' Disposes any rules already loaded (only when loaded before) so that reloading
				' does not append intervals to old rule objects.
				Dispose(False)

				cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRules, True, False, "")
				cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.ArchiveRules, False, 0)
				
				For Each Rules In cSyncDBAccess.Tables.ArchiveRules.Rows
					With Rules
						' Rows under one day are normalised. The Select also matches this row
						' whenever its own IntervalEnd is non-zero, so this row itself is not
						' counted. A row with no non-zero sibling is raised to 86400.
						If Rules.IntervalEnd < 86400 Then
							TmpRuleRows = CType(cSyncDBAccess.Tables.ArchiveRules.Select("ArchiveRuleId=" & CStr(Rules.ArchiveRuleId) & " and IntervalEnd <> 0"), ArchiveRulesRow())
							' For example, if rule 3 has rows with IntervalEnd 0 and 604800, the 0
							' row matches only the other row and is deleted. A lone row of 3600
							' matches only itself and is raised to 86400.
							If TmpRuleRows.Length > 0 AndAlso Not (TmpRuleRows.Length = 1 AndAlso TmpRuleRows(0) Is Rules) Then
								Rules.Delete()
								GoTo Next_Rules_Row
							Else 
								Rules.IntervalEnd = 86400
							End If
						End If
						SizeArray(.ArchiveRuleId)
						If m_Rules(.ArchiveRuleId) Is Nothing Then
							m_Rules(.ArchiveRuleId) = New SPIArchiveRuleItem
						End If
						' Rows of the same rule go to one shared item, each adding one interval.
						m_Rules(.ArchiveRuleId).LoadRule(Rules)
					End With
Next_Rules_Row: 
				Next
				' Sends the row deletions and the raised IntervalEnd values made during the load
				' to the database.
				cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)
				m_Initialized = True
			Catch excep As Exception
				AssertDebugNotify(excep, "", MsgBoxStyle.OkOnly)
			End Try
			cSPI.SPI_RoutinePop(RoutineHandle)
			
		End Sub
		
		Default Public ReadOnly Property Item(ByVal RuleId As Integer) As SPIArchiveRuleItem
			Get
				' Returns Nothing for an id with no rule, and throws for an id above the array's
				' upper bound.
				Item = m_Rules(RuleId)
			End Get
		End Property
		
		''' <summary>
		''' Before a load, the array is reset to bounds 0 to 1, so a caller looping from RuleIdLow
		''' to RuleIdHigh sees only empty slots. The lower bound is always 0, so callers must check
		''' each slot for Nothing.
		''' </summary>
		Public Function RuleIdLow() As Integer
			If Not m_Initialized Then
				ReDim m_Rules(1)
			End If
			RuleIdLow = LBound(m_Rules)
		End Function
		
		Public Function RuleIdHigh() As Integer
			If Not m_Initialized Then
				ReDim m_Rules(1)
			End If
			RuleIdHigh = UBound(m_Rules)
		End Function
		
		Public Function NewRule(ByRef NewArchiveRuleName As String) As Integer
			Dim RoutineHandle As Integer
			RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleSet.NewRule", -2)
			' The new id comes from the ArchiveRuleId control number, and the slot is replaced
			' without checking for an existing rule there.
			Dim RuleId As Integer = cAdoNet.ControlNumIncrement("ArchiveRuleId", 1, False, 0, 0)
			SizeArray(RuleId)
			m_Rules(RuleId) = New SPIArchiveRuleItem
			m_Rules(RuleId).NewRule(RuleId, NewArchiveRuleName)
			NewRule = RuleId
			cSPI.SPI_RoutinePop(RoutineHandle)
		End Function
		

		''' <summary>
		''' Each rule writes its own rows into the table, then one adapter update sends them all.
		''' The update still runs when a rule fails, but the result is then False.
		''' </summary>
		Friend Function UpdateDatabase() As Boolean
			Dim RoutineHandle As Integer
			Dim Index As Integer
			Dim CurReturn As Boolean
			Try
				RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleSet.UpdateDatabase", -2)
				UpdateDatabase = True
				For Index = LBound(m_Rules) To UBound(m_Rules)
					If m_Rules(Index) Is Nothing Then
					Else 
						CurReturn = m_Rules(Index).WriteArchiveRule
						If CurReturn = False Then UpdateDatabase = False
					End If
				Next Index
				
				cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)
			Catch excep As Exception
				UpdateDatabase = False
				AssertDebugNotify(excep, "", MsgBoxStyle.OkOnly)
			Finally
				cSPI.SPI_RoutinePop(RoutineHandle)
			End Try
		End Function
		
		''' <summary>
		''' Only grows the array, keeping its existing entries; ids at or below the current bound
		''' change nothing.
		''' </summary>
		Private Sub SizeArray(ByRef RuleId As Integer)
			If RuleId > UBound(m_Rules) Then
				ReDim Preserve m_Rules(RuleId)
			End If
		End Sub
		
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(False)
			GC.SuppressFinalize(Me)
		End Sub
		
		Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
			Dim RoutineHandle As Integer
			If FromFinalize Then
				cSPI.cSPILog.InsertMsg("SPIArchiveRuleSet.Finalize called", True, True)
			Else 
				Dim Index As Integer
				Try
					RoutineHandle = cSPI.SPI_RoutinePush("SPIArchiveRuleSet.Destructor", -2)
					' Exit Sub inside Try still runs Finally, so the pushed routine is popped on
					' this path as well.
					If Not m_Initialized Then Exit Sub
					For Index = LBound(m_Rules) To UBound(m_Rules)
						If m_Rules(Index) Is Nothing Then
						Else 
							m_Rules(Index).Dispose()
							m_Rules(Index) = Nothing
						End If
					Next Index
					m_Initialized = False
				Catch excep As Exception
					AssertDebugNotify(excep, "", MsgBoxStyle.OkOnly)
				Finally
					cSPI.SPI_RoutinePop(RoutineHandle)
				End Try
			End If
		End Sub
	End Class
End Namespace
