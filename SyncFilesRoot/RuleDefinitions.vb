' Builds and holds a fixed table of fifteen synchronisation rules, each a RuleDefinition whose
' settings pick an action and a side (source, destination or none) for each way a source file and
' a destination file can compare. The constructor fills the table once through InitRuleDefinition.
' That method first gives most slots a shared set of defaults and then overrides each slot.
' Callers read rules by number through the default Item property and bound their loops with Count.
' Dispose releases every RuleDefinition in the table, so this object owns them.
Imports SPIStdBaseLib

Namespace SyncFilesRoot
''*****************************************************************************
	Friend Class RuleDefinitions

		Implements IDisposable
		''' <summary>
		''' Prefix for the trace names passed to cSPI.SPIEnter, so trace output shows which class
		''' entered.
		''' </summary>
		Const ModuleName As String = "RuleDefinitions"

		''' <summary>
		''' Only slots 1 to 15 hold rules; slot 0 is never assigned and stays Nothing, so rule
		''' numbers index the array directly.
		''' </summary>
		Private RuleDefs() As RuleDefinition
		''' <summary>
		''' Returns the stored RuleDefinition itself, so a caller that changes its settings changes
		''' the shared table. Index 0 yields Nothing, and an index above 15 throws.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal Index As Short) As RuleDefinition
			Get
				Return RuleDefs(Index)
			End Get
		End Property

		Public ReadOnly Property Count() As Short
			Get
				' UBound gives 15, which is both the highest index and the number of rules because
				' slot 0 is unused, so a loop of 1 To Count visits every rule.
				Return UBound(RuleDefs)
			End Get
		End Property

		Sub New()
			MyBase.New()
			' The table is complete once construction returns; no other member fills it.
			InitRuleDefinition()
		End Sub

		''' <summary>
		''' Runs in two passes: the loop creates every rule and applies common defaults, then each
		''' With block overrides only what its rule needs. The loop must come first, or the defaults
		''' would overwrite the overrides.
		''' </summary>
		Private Sub InitRuleDefinition()
			'******
			Dim hTrace As Integer = cSPI.SPIEnter(ModuleName & ".InitRuleDefinition", SPIBase.EnterExitTraceLevels.Init)


			Const MAX_NUM_RULE_DEFS As Short = 15
			' ReDim with 15 gives indices 0 to 15, which is sixteen slots for fifteen rules.
			ReDim RuleDefs(MAX_NUM_RULE_DEFS)

			Dim nRule As Short
			For nRule = 1 To MAX_NUM_RULE_DEFS
				RuleDefs(nRule) = New RuleDefinition
				With RuleDefs(nRule)
					' The eDstDel slot gets a bare RuleDefinition here with none of the defaults;
					' its block below sets only its direction, its three DoIf flags and its log
					' flags.
					If nRule = RuleNumbers.eDstDel Then
					Else
						.Direction = RuleDefinition.SyncDirections.eSrcToDest
						.DoIfBothExist = True
						.DoIfNoDst = True
						.DoIfNoSrc = True
						.BothExist.Mismatch.Log = True
						.BothExist.MultiChanges.Log = True
						.BothExist.SizeDiff.Log = True
						' By default a size difference copies source to destination, and every
						' rule below that does not reassign SizeDiff.CopyTo keeps that action.
						.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
						.RestoreRule = False
					End If
				End With
			Next

			With RuleDefs(RuleNumbers.eSrcExists)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				' This rule keeps the default SizeDiff copy but stops logging it, so size
				' differences are copied silently.
				.BothExist.SizeDiff.Log = False
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest
			End With

			' Switches to eMulti and enables the AnyDeleted case, which deletes from the
			' destination; a file missing from the source is copied back to it rather than
			' deleted.
			With RuleDefs(RuleNumbers.eMultiNewer)
				.Direction = RuleDefinition.SyncDirections.eMulti
				.DoIfAnyDeleted = True
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.AnyDeleted.DelFrom = RuleDefinition.DoToTypes.eDest
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eSrc
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			' Differs from eMultiNewer in two settings: an older source is left alone, and in the
			' AnyDeleted case the file is copied to the destination instead of deleted.
			With RuleDefs(RuleNumbers.eMultiNewer_eMultiOlder)
				.Direction = RuleDefinition.SyncDirections.eMulti
				.DoIfAnyDeleted = True
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eNone
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.AnyDeleted.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eSrc
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			' An older source is not copied, but a size difference still copies through the
			' inherited default. For example, a source that is older and smaller still goes to the
			' destination.
			With RuleDefs(RuleNumbers.eNewer)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eNone
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				' A file that exists only in the destination is kept.
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eNone
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			With RuleDefs(RuleNumbers.eNewer_eLarger)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest 'If this is the default rule, then copy most, like into empty folder
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eNone
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			' The only rules that act when both files have the same date are this one, eMove,
			' eMove_eNoneDeleted and eMove_eNoneDeleted_eRestoreOrig.
			With RuleDefs(RuleNumbers.eNewerOrSame)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcSame.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest 'If this is the default rule, then copy most, like into empty folder
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eNone
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			' Clears the DoIf flags and log flags, so this rule does nothing in any of the
			' both-exist, no-source or no-destination cases.
			With RuleDefs(RuleNumbers.eDstDel)
				.Direction = RuleDefinition.SyncDirections.eDestOnly
				.DoIfBothExist = False
				.DoIfNoDst = False
				.DoIfNoSrc = False
				.BothExist.Mismatch.Log = False
				.BothExist.MultiChanges.Log = False
				.BothExist.SizeDiff.Log = False
			End With

			' Keeps the defaults from the loop, switches to destination-only, and deletes the
			' destination copy in every date and size case. It also enables the DstExists case,
			' which logs and deletes.
			With RuleDefs(RuleNumbers.eDstDel_eDstExists)
				.Direction = RuleDefinition.SyncDirections.eDestOnly
				.BothExist.SrcNewer.DelFrom = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.DelFrom = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcSame.DelFrom = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.DelFrom = RuleDefinition.DoToTypes.eDest
				.DoIfDstExists = True
				.DstExists.Log = True
				.DstExists.DelFrom = RuleDefinition.DoToTypes.eDest
			End With

			' Uses MoveTo for newer, older and missing-destination files. A same-date pair instead
			' deletes the source copy, and a size difference still copies.
			With RuleDefs(RuleNumbers.eMove)
				.BothExist.SrcNewer.MoveTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.MoveTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcSame.DelFrom = RuleDefinition.DoToTypes.eSrc
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoSrc.MoveTo = RuleDefinition.DoToTypes.eNone
				.NoDst.MoveTo = RuleDefinition.DoToTypes.eDest
			End With

			' Despite the move name, this rule copies instead of moving. It deletes from the
			' destination any file missing from the source.
			With RuleDefs(RuleNumbers.eMove_eNoneDeleted)
				.Direction = RuleDefinition.SyncDirections.eMulti
				.DoIfAnyDeleted = True
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcSame.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			' Same actions as eMove_eNoneDeleted but keeps the default direction, and RestoreRule
			' is set to True.
			With RuleDefs(RuleNumbers.eMove_eNoneDeleted_eRestoreOrig)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcSame.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest
				.RestoreRule = True
			End With

			' Slot 12 is set by its literal index. Its settings match the block above except that
			' a same-date pair is not copied.
			With RuleDefs(12)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoSrc.DelFrom = RuleDefinition.DoToTypes.eDest
				.RestoreRule = True
			End With

			' Same settings as eNewer, plus RestoreRule set to True.
			With RuleDefs(RuleNumbers.eMove_eRestoreOrig)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eNone
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eNone
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
				.RestoreRule = True
			End With

			' Same settings as eNewer_eLarger.
			With RuleDefs(RuleNumbers.eLarger)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.BothExist.SizeDiff.CopyTo = RuleDefinition.DoToTypes.eDest
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eNone
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			' Slot 15 is set by its literal index, with the same settings as eNewer.
			With RuleDefs(15)
				.BothExist.SrcNewer.CopyTo = RuleDefinition.DoToTypes.eDest
				.BothExist.SrcOlder.CopyTo = RuleDefinition.DoToTypes.eNone
				.BothExist.AttrDiff.StampAttr = RuleDefinition.DoToTypes.eDest
				.BothExist.CaseDiff.StampCase = RuleDefinition.DoToTypes.eDest
				.BothExist.DatesDiff.StampDate = RuleDefinition.DoToTypes.eDest
				.BothExist.SizeDiff.Log = False
				.NoSrc.CopyTo = RuleDefinition.DoToTypes.eNone
				.NoDst.CopyTo = RuleDefinition.DoToTypes.eDest
			End With

			' Closes the trace opened at entry with the handle SPIEnter returned.
			cSPI.SPIExit(hTrace)
		End Sub

#Region "IDisposable Support"

		''' <summary>
		''' Set at the end of the first Dispose call, so later calls do nothing.
		''' </summary>
		Private disposedValue As Boolean ' To detect redundant calls
		''' <summary>
		''' When disposing is True, disposes each rule and clears its slot; when False, it only
		''' marks the object disposed. Any exception is passed to SPI_AssertNotify and not rethrown.
		''' Any rules after the one that failed stay undisposed, yet the object is still marked
		''' disposed.
		''' </summary>
		Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

			If Not Me.disposedValue Then
				If disposing Then
					Dim hTrace As Integer
					Try
						' hTrace is declared before the Try so the Finally block can close the
						' trace even after an exception.
						hTrace = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, SPIBase.EnterExitTraceLevels.Init)
						Dim Index As Integer
						' Starts at 1 because slot 0 never holds a rule.
						For Index = 1 To UBound(RuleDefs)
							RuleDefs(Index).Dispose()
							RuleDefs(Index) = Nothing
						Next

					Catch ex As Exception
						SPI_AssertNotify(ex)
					Finally
						cSPI.SPIExit(hTrace)
					End Try
				End If
				Me.disposedValue = True
			End If
		End Sub

#Region " IDisposable Support "
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Public Overloads Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
			Dispose(True)
			' Tells the runtime not to run a finalizer for this object, since its rules are
			' already released.
			GC.SuppressFinalize(Me)
		End Sub
#End Region

#End Region


	End Class
End Namespace
