' Groups nine RuleActions sets, one for each case named by the fields. Each set is created with
' the object, so every branch starts with all its actions at eNone. Dispose releases the sets
' once, and the branches read as Nothing after that.
Namespace SyncFilesRoot
Friend Class RuleBranches
    Implements IDisposable

    Private Const ModuleName As String = "RuleBranches"

    Public Mismatch As New RuleActions

    Public MultiChanges As New RuleActions

    Public SizeDiff As New RuleActions

    Public SrcNewer As New RuleActions

    Public SrcOlder As New RuleActions

    Public SrcSame As New RuleActions

    Public AttrDiff As New RuleActions

    Public CaseDiff As New RuleActions

    Public DatesDiff As New RuleActions

    ' IDisposable
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeat Dispose calls do nothing. It is set even when disposing is
        ' False.
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose of our managed objects
                Dim EnterExitIndex As Integer
                ' The index from SPIEnter is paired with SPIExit in Finally. An exception is
                ' reported through SPI_AssertNotify and not rethrown, so Dispose never fails to
                ' its caller.
                Try
                    EnterExitIndex = cSPI.SPIEnter(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name)
                    Mismatch = Nothing
                    MultiChanges = Nothing
                    SizeDiff = Nothing
                    SrcNewer = Nothing
                    SrcOlder = Nothing
                    SrcSame = Nothing
                    AttrDiff = Nothing
                    CaseDiff = Nothing
                    DatesDiff = Nothing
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
