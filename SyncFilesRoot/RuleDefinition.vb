' Describes one sync rule: a direction, Boolean switches paired by name with action sets, and the
' action sets themselves. When both sides exist, the choice widens into a RuleBranches of
' per-difference actions; each of the other cases holds a single RuleActions. Disposal cascades
' into BothExist and then drops all five references, so none of them may be read afterwards.
Namespace SyncFilesRoot
Friend Class RuleDefinition
    Implements IDisposable

    Private Const ModuleName As String = "RuleDefinition"

    Enum SyncDirections
        eSrcToDest = 1
        eDestOnly = 2
        eMulti = 3
    End Enum

    ''' <summary>
    ''' eNone is 0, so any DoToTypes field that is never assigned reads as eNone.
    ''' </summary>
    Enum DoToTypes
        eNone = 0
        eSrc = 1
        eDest = 2
    End Enum

    Enum DoIfTypes
        ifMismatch = 1
        ifMultiChange = 2
        ifSizeDiff = 3
        ifSrcNewer = 4
        ifSrcOlder = 5
        ifSrcSame = 6
        ifStamp = 7
        ifAnyDeleted = 8
    End Enum

    Public Direction As SyncDirections
    Public DoIfBothExist As Boolean
    Public DoIfDstExists As Boolean
    Public DoIfAnyDeleted As Boolean
    Public RestoreRule As Boolean
    Public DoIfNoSrc As Boolean
    Public DoIfNoDst As Boolean

    Public BothExist As New RuleBranches
    Public DstExists As New RuleActions
    Public AnyDeleted As New RuleActions
    Public NoSrc As New RuleActions
    Public NoDst As New RuleActions

    ' IDisposable
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose of our managed objects
                Dim EnterExitIndex As Integer
                Try
                    EnterExitIndex = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)
                    ' BothExist is the only member that implements IDisposable, so it is disposed
                    ' before release. The RuleActions sets only need their references cleared.
                    BothExist.Dispose()
                    BothExist = Nothing
                    DstExists = Nothing
                    AnyDeleted = Nothing
                    NoSrc = Nothing
                    NoDst = Nothing
                Catch ex As Exception
                    SPI_AssertNotify(ex)
                Finally
                    cSPI.SPIExit(EnterExitIndex)
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
