Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient
Imports Xunit
Imports DorleTra
Imports SyncSQLDBLib

''' <summary>
''' The common instance the libraries report through (the tests begin behind its signature check,
''' which our unsigned build fails by design) and the SQL Server stand-in the tests run against:
''' 127.0.0.1 on SQLSTANDIN_PORT (default 1433), login SQLSTANDIN_USER / SQLSTANDIN_PASSWORD.
''' </summary>
Public Module TestBase
    Public ReadOnly Property Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "1433")
    Public ReadOnly Property User As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_USER"), "sa")
    Public ReadOnly Property Password As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PASSWORD"), "StandIn_Pass1")

    Public Sub Init()
        If MELRADEXCommonSource.IsMELRADEXCommonInitialized Then Return
        Try
            Dim common As New MELRADEXCommon("Tests", MELRADEXCommon.ProductIds.None, "1.0", MELRADEXCommon.MELRADEX_AssemblyFileVersion(), False)
        Catch ex As Exception
        End Try
        Assert.True(MELRADEXCommonSource.IsMELRADEXCommonInitialized)
    End Sub

    ''' <summary>A database name no test used before.</summary>
    Public Function NewDatabaseName() As String
        Return "Test" & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    Public Function ProviderConnectionString(Database As String) As String
        Return New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = Database, .UserID = User, .Password = Password, .MultipleActiveResultSets = True}.ConnectionString
    End Function

    ''' <summary>The context on the embedded model, with the connection string CreateDBContext builds.</summary>
    Public Function NewContext(Database As String) As SureSyncEntities
        Return New SureSyncEntities(New EntityConnectionStringBuilder With {
            .Metadata = "res://*/SyncDBModel.csdl|res://*/SyncDBModel.ssdl|res://*/SyncDBModel.msl",
            .Provider = "System.Data.SqlClient",
            .ProviderConnectionString = ProviderConnectionString(Database)}.ConnectionString)
    End Function

    ''' <summary>
    ''' A new database with the model's tables and initial rows: the model's table script, then the
    ''' DBInitialize script batch by batch.
    ''' </summary>
    Public Function NewModelDatabase() As String
        Dim Name As String = NewDatabaseName()
        Using cn As New SqlConnection(ProviderConnectionString(""))
            cn.Open()
            Using cm As New SqlCommand($"CREATE DATABASE [{Name}]", cn)
                cm.ExecuteNonQuery()
            End Using
        End Using
        Using ctx = NewContext(Name), cn As New SqlConnection(ProviderConnectionString(Name))
            cn.Open()
            Using cm As New SqlCommand(CType(ctx, IObjectContextAdapter).ObjectContext.CreateDatabaseScript(), cn)
                cm.ExecuteNonQuery()
            End Using
            Dim Script As String = New Resources.ResourceManager("SyncSQLDBLib.Resources", GetType(SyncSQLDB).Assembly).GetString("DBInitialize")
            For Each Batch In Script.Split({vbCrLf & "GO" & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Sql As String = String.Join(" ", Batch.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.StartsWith("/*") AndAlso l <> "GO"))
                If Sql.Trim.Length = 0 Then Continue For
                Using cm As New SqlCommand(Sql, cn)
                    cm.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return Name
    End Function
End Module
