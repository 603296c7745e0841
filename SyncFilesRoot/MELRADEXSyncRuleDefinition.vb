' Defines a fixed table of fifteen preset file-sync rules and the objects that describe each rule.
' MELRADEXSyncRuleActions records, for one situation, on which side (none, source or destination)
' each file operation runs, plus a log flag. MELRADEXSyncRuleBranches groups those action records
' for a file present on both sides, and MELRADEXSyncRuleDefinition adds the direction, the DoIf
' flags and the groups for the other situations. MELRADEXSyncRuleDefinitions builds all fifteen
' rules in its constructor and exposes them by number through Item and Count. Disposal cascades
' downward: the collection disposes each rule, and each rule disposes its branches before dropping
' every reference.
Option Strict Off
Option Explicit On

Namespace SyncFilesRoot

''' <summary>
''' Each DoToTypes field names the side an operation applies to; eNone is value 0 and so the
''' default, meaning the operation is not done. A new instance therefore has every operation eNone
''' and Log False. One situation can name several operations at once, e.g. rule 8's SizeDiff ends
''' with both CopyTo and DelFrom set to eDest.
''' </summary>
Friend Class MELRADEXSyncRuleActions
	Public CopyTo As MELRADEXSyncRuleDefinition.DoToTypes
	Public MoveTo As MELRADEXSyncRuleDefinition.DoToTypes
	Public DelFrom As MELRADEXSyncRuleDefinition.DoToTypes
	Public StampAttr As MELRADEXSyncRuleDefinition.DoToTypes
	Public StampCase As MELRADEXSyncRuleDefinition.DoToTypes
	Public StampDate As MELRADEXSyncRuleDefinition.DoToTypes
	Public Log As Boolean
	
End Class

''' <summary>
''' Holds one action record per comparison outcome for a file found on both sides. All are created
''' by New with the object, so the presets can write chains like .BothExist.SizeDiff.CopyTo without
''' null checks until Dispose clears them.
''' </summary>
Friend Class MELRADEXSyncRuleBranches
    Implements IDisposable

    Private Const ModuleName As String = "MELRADEXSyncRuleBranches"

    Public Mismatch As New MELRADEXSyncRuleActions
    Public MultiChanges As New MELRADEXSyncRuleActions
    Public SizeDiff As New MELRADEXSyncRuleActions
    Public SrcNewer As New MELRADEXSyncRuleActions
    Public SrcOlder As New MELRADEXSyncRuleActions
    Public SrcSame As New MELRADEXSyncRuleActions

    ''' <summary>
    ''' In the preset table these three only ever receive their matching Stamp setting, while the
    ''' group above receives CopyTo, MoveTo, DelFrom and Log settings.
    ''' </summary>
    Public AttrDiff As New MELRADEXSyncRuleActions
    Public CaseDiff As New MELRADEXSyncRuleActions
    Public DatesDiff As New MELRADEXSyncRuleActions

#Region "Class Init / Terminate"

    ''' <summary>
    ''' Passing False selects the clean-up branch; SuppressFinalize then tells the runtime not to
    ''' run a finalizer for this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' FromFinalize True only writes a log message; False drops all nine action references between
    ''' a RoutinePush/RoutinePop pair. Any exception is caught, attached with
    ''' MELRADEX_AssertErrAttach and reported as critical instead of propagating to the caller.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEXSyncRuleBranches.Finalize called", True, True)
            Else
                Dim RtnHandle As Integer = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncRuleBranches.Dispose", -2)

                Mismatch = Nothing
                MultiChanges = Nothing
                SizeDiff = Nothing
                SrcNewer = Nothing
                SrcOlder = Nothing
                SrcSame = Nothing

                AttrDiff = Nothing
                CaseDiff = Nothing
                DatesDiff = Nothing

                cMELRADEX.MELRADEX_RoutinePop(RtnHandle)
            End If
        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

#End Region

End Class
Friend Class MELRADEXSyncRuleDefinition
    Implements IDisposable

    Private Const ModuleName As String = "MELRADEXSyncRuleDefinition"

    ''' <summary>
    ''' Starts at 1, so an unassigned Direction would be 0 and match no member; the presets assign
    ''' Direction to every rule, through the loop for all but rule 7 and explicitly for rule 7.
    ''' </summary>
    Public Enum SyncDirections
        eSrcToDest = 1
        eDestOnly
        eMulti
    End Enum

    ''' <summary>
    ''' Values run from 1 (ifMismatch) to 8 (ifAnyDeleted).
    ''' </summary>
    Public Enum DoIfTypes
        ifMismatch = 1
        ifMultiChange
        ifSizeDiff
        ifSrcNewer
        ifSrcOlder
        ifSrcSame
        ifStamp
        ifAnyDeleted
    End Enum

    ''' <summary>
    ''' eNone is 0, which makes it the starting value of every DoToTypes field in the action
    ''' records.
    ''' </summary>
    Public Enum DoToTypes
        eNone
        eSrc
        eDest
    End Enum

    ''' <summary>
    ''' The presets set DoIfAnyDeleted only on rules 2, 3 and 10 and DoIfDstExists only on rule 8;
    ''' RestoreRule ends True only on rules 11, 12 and 13.
    ''' </summary>
    Public Direction As SyncDirections
    Public DoIfBothExist As Boolean
    Public DoIfDstExists As Boolean
    Public DoIfAnyDeleted As Boolean
    Public RestoreRule As Boolean
    Public DoIfNoSrc As Boolean
    Public DoIfNoDst As Boolean

    ''' <summary>
    ''' Created with the rule so presets can assign straight into them; only BothExist has its own
    ''' Dispose, the other four are plain records.
    ''' </summary>
    Public BothExist As New MELRADEXSyncRuleBranches
    Public DstExists As New MELRADEXSyncRuleActions
    Public AnyDeleted As New MELRADEXSyncRuleActions
    Public NoSrc As New MELRADEXSyncRuleActions
    Public NoDst As New MELRADEXSyncRuleActions

#Region "Class Init / Terminate"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' BothExist is disposed before being dropped so its nine action references are cleared too;
    ''' the four plain action records are just set to Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEXSyncRuleDefinition.Finalize called", True, True)
            Else
                Dim RtnHandle As Integer = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncRuleDefinition.Dispose", -2)

                BothExist.Dispose()
                BothExist = Nothing
                DstExists = Nothing
                AnyDeleted = Nothing
                NoSrc = Nothing
                NoDst = Nothing

                cMELRADEX.MELRADEX_RoutinePop(RtnHandle)
            End If
        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

#End Region

End Class

Friend Class MELRADEXSyncRuleDefinitions
    Implements IDisposable

    Private Const ModuleName As String = "MELRADEXSyncRuleDefinitions"

    ''' <summary>
    ''' Sized 0 to 15 by InitRuleDefinition; slot 0 is never assigned and stays Nothing, so rules
    ''' are addressed as 1 to 15.
    ''' </summary>
    Private RuleDefs() As MELRADEXSyncRuleDefinition

    ''' <summary>
    ''' Returns the stored instance itself, so changes a caller makes alter the table. Index 0 gives
    ''' Nothing, and an index below 0 or above 15 throws IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Short) As MELRADEXSyncRuleDefinition
        Get
            Item = RuleDefs(Index)
        End Get
    End Property

    ''' <summary>
    ''' UBound returns the highest index, 15, which equals the rule count only because slot 0 is
    ''' left empty; loops over the rules must run 1 To Count.
    ''' </summary>
    Public ReadOnly Property Count() As Short
        Get
            Count = UBound(RuleDefs)
        End Get
    End Property

#Region "Class Init / Terminate"

    ''' <summary>
    ''' Builds the table at once, so Item and Count work on any constructed instance.
    ''' </summary>
    Public Sub New()

        InitRuleDefinition()

    End Sub

#End Region

    ''' <summary>
    ''' Works in two passes: the loop gives every rule except 7 a shared baseline, then each With
    ''' block overrides it. The blocks must follow the loop; run first, the loop would overwrite
    ''' settings such as SizeDiff.Log False back to True.
    ''' </summary>
    Private Sub InitRuleDefinition()
        '** uses module level RuleDefs
        Dim i As Short
        Dim RtnHandle As Integer = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncRuleDefinitions.InitRuleDefinition", -2)

        ' ReDim without Preserve allocates a fresh array of 16 slots, indexes 0 to 15.
        ReDim RuleDefs(15)

        For i = 1 To 15
            RuleDefs(i) = New MELRADEXSyncRuleDefinition
            ' Rule 7 is created but skipped, so it keeps the defaults: every DoIf flag False,
            ' every action eNone and every Log False.
            If i <> 7 Then
                With RuleDefs(i)
                    .Direction = MELRADEXSyncRuleDefinition.SyncDirections.eSrcToDest
                    .DoIfBothExist = True
                    .DoIfNoDst = True
                    .DoIfNoSrc = True
                    ' Baseline logging for Mismatch, MultiChanges and SizeDiff, and a SizeDiff
                    ' copy to the destination. Every rule but 7 keeps SizeDiff.CopyTo = eDest even
                    ' when its block never mentions it, as in rules 1 to 4, 8, 13 and 15.
                    .BothExist.Mismatch.Log = True
                    .BothExist.MultiChanges.Log = True
                    .BothExist.SizeDiff.Log = True
                    .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
                    .RestoreRule = False
                End With
            End If
        Next

        ' Rule 1: a newer or older source overwrites the destination, a missing destination file
        ' is copied over, a destination file without a source is deleted from the destination, and
        ' attribute, case and date differences are stamped on the destination.
        With RuleDefs(1)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With

        ' Rule 2 runs as eMulti: a file missing from the source is copied back to the source
        ' (eSrc), and AnyDeleted deletes from the destination. SizeDiff logging stays on from the
        ' baseline.
        With RuleDefs(2)
            .Direction = MELRADEXSyncRuleDefinition.SyncDirections.eMulti
            .DoIfAnyDeleted = True
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .AnyDeleted.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eSrc
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With

        ' Rule 3 differs from rule 2 in two places: an older source is not copied, and AnyDeleted
        ' copies to the destination instead of deleting there.
        With RuleDefs(3)
            .Direction = MELRADEXSyncRuleDefinition.SyncDirections.eMulti
            .DoIfAnyDeleted = True
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            ' eNone equals the field's default, so this assignment leaves the value as it already
            ' was.
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .AnyDeleted.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eSrc
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With

        ' Rule 4: only a newer source is copied, and destination files without a source are left
        ' alone; its settings match rule 15 exactly.
        With RuleDefs(4)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With

        ' Rule 5 copies both newer and older sources and turns SizeDiff logging off; rule 14 ends
        ' with identical settings. The SizeDiff CopyTo line repeats the baseline value.
        With RuleDefs(5)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With

        ' Rule 6 adds SrcSame, so every comparison outcome for a file on both sides copies to the
        ' destination.
        With RuleDefs(6)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcSame.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With
        ' With the loop skipped, these flags and logs already held False; the net result is a rule
        ' with Direction eDestOnly and no action of any kind.
        With RuleDefs(7)
            .Direction = MELRADEXSyncRuleDefinition.SyncDirections.eDestOnly
            .DoIfBothExist = False
            .DoIfNoDst = False
            .DoIfNoSrc = False
            .BothExist.Mismatch.Log = False
            .BothExist.MultiChanges.Log = False
            .BothExist.SizeDiff.Log = False
        End With
        ' Rule 8 deletes the destination copy whatever the comparison gives, and DstExists also
        ' deletes and logs. DoIfNoSrc and DoIfNoDst stay True from the baseline, yet their action
        ' records keep eNone.
        With RuleDefs(8)
            .Direction = MELRADEXSyncRuleDefinition.SyncDirections.eDestOnly
            .BothExist.SrcNewer.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcSame.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .DoIfDstExists = True
            .DstExists.Log = True
            .DstExists.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With
        ' Rule 9 moves rather than copies a newer or older source, and when both sides are the
        ' same it deletes the source copy instead; SizeDiff still copies from the baseline.
        With RuleDefs(9)
            .BothExist.SrcNewer.MoveTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.MoveTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcSame.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eSrc
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.MoveTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .NoDst.MoveTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With
        ' Rule 10 runs as eMulti with DoIfAnyDeleted True, but its AnyDeleted record is left at
        ' eNone; its other actions match rule 11.
        With RuleDefs(10)
            .Direction = MELRADEXSyncRuleDefinition.SyncDirections.eMulti
            .DoIfAnyDeleted = True
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcSame.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With
        ' Rule 11: every comparison outcome copies to the destination, a destination file without
        ' a source is deleted, and RestoreRule is True.
        With RuleDefs(11)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcSame.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest

            .RestoreRule = True
        End With
        ' Rule 12 carries the same action settings as rule 1, with RestoreRule True.
        With RuleDefs(12)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.DelFrom = MELRADEXSyncRuleDefinition.DoToTypes.eDest

            .RestoreRule = True
        End With
        ' Rule 13 carries the same action settings as rule 4, with RestoreRule True.
        With RuleDefs(13)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest

            .RestoreRule = True
        End With
        With RuleDefs(14)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .BothExist.SizeDiff.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With
        ' Rule 15 ends with the same settings as rule 4.
        With RuleDefs(15)
            .BothExist.SrcNewer.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SrcOlder.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .BothExist.AttrDiff.StampAttr = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.CaseDiff.StampCase = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.DatesDiff.StampDate = MELRADEXSyncRuleDefinition.DoToTypes.eDest
            .BothExist.SizeDiff.Log = False
            .NoSrc.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eNone
            .NoDst.CopyTo = MELRADEXSyncRuleDefinition.DoToTypes.eDest
        End With

        ' Pops with the handle returned by the RoutinePush at the start of this routine.
        cMELRADEX.MELRADEX_RoutinePop(RtnHandle)
    End Sub

#Region "Class Init / Terminate"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The loop starts at 1 so the empty slot 0 is never touched; each rule disposes its own
    ''' branches before its slot is set to Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("MELRADEXSyncRuleDefinitions.Finalize called", True, True)
            Else
                Dim RtnHandle As Integer = cMELRADEX.MELRADEX_RoutinePush("MELRADEXSyncRuleDefinitions.Dispose", -2)

                Dim i As Integer
                For i = 1 To UBound(RuleDefs)
                    RuleDefs(i).Dispose()
                    RuleDefs(i) = Nothing
                Next

                cMELRADEX.MELRADEX_RoutinePop(RtnHandle)
            End If
        Catch ex As System.Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
        End Try
    End Sub

#End Region

End Class
End Namespace
