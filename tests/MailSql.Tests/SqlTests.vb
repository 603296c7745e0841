Imports FenraLia
Imports MELRADEXFileIOShared
Imports MELRADEXLicenseLib4
Imports PelneVex.MELRADEXEnums
Imports Xunit

''' <summary>
''' MELRADEXSql with a SQL login as the agent hands it on (encrypted, keys 1 and 2), addressed to the
''' SQL Server stand-in. SMO reaches SQL Server through Microsoft.Data.SqlClient, whose .NET
''' Framework build calls Windows (kernel32, and its network library SNI): under Mono it fails
''' before any connection, so what a request gets here is the code's own report of that failure.
''' </summary>
<Collection("cMELRADEX")>
Public Class SqlTests
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("MELRADEX_SQL_SERVER"), "127.0.0.1")
    Private Shared ReadOnly Reg1 As String = MELRADEXCrypto.Symmetric.TranslateTo(If(Environment.GetEnvironmentVariable("MELRADEX_SQL_USER"), "sa"), 1)
    Private Shared ReadOnly Reg2 As String = MELRADEXCrypto.Symmetric.TranslateTo(If(Environment.GetEnvironmentVariable("MELRADEX_SQL_PASSWORD"), "StandIn_Pass1"), 2)

    ' The enumerators record their failure in the request, which still goes back through the delegate.
    <Fact>
    Public Sub DatabaseBrowseComesBackThroughTheDelegateWithTheConnectionError()
        Dim Answer As BrowseRequest = Nothing
        Dim Sql As MELRADEXSql = Behind.Construct(Of MELRADEXSql)(Behind.Common, New MELRADEXSql.ReturnDelegate(Sub(r) Answer = r))
        Dim Request As New BrowseRequest With {.RequestId = Guid.NewGuid, .RequestType = BrowseRequest.RequestTypes.SQLDBBrowseFirst,
            .Flags = BrowseRequest.BrowseFlags.UseSQLServerAuth, .SQLServer = Server, .NumberToReturn = 10, .SQLReg1 = Reg1, .SQLReg2 = Reg2}
        Sql.ProcessBrowseRequest(Request)
        Assert.Same(Request, Answer)
        Assert.Null(Answer.EnumeratedObjects)
        Assert.Contains("Microsoft.Data.SqlClient", Answer.ExceptionData.Message)
    End Sub

    ' A backup's failure reaches the caller (016 FileTask) as the exception.
    <Fact>
    Public Sub BackupRequestThrowsTheConnectionError()
        Dim Sql As MELRADEXSql = Behind.Construct(Of MELRADEXSql)(Behind.Common, CType(Nothing, MELRADEXSql.ReturnDelegate))
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(
            Function() Sql.DoBackup("master", Server, SQL_DBAuthenticationCodes.SQLServerAuthentication, SQL_BackupTypes.Full, "/tmp/master.bak", Nothing, Reg1, Reg2))
        Assert.Contains("Microsoft.Data.SqlClient", ex.Message)
    End Sub
End Class
