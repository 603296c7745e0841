Imports System.Data.SqlClient
Imports Xunit
Imports DorleTra
Imports MELRADEXLicenseLib4

''' <summary>
''' The common instance the utility reports through (the tests begin behind its signature check,
''' which our unsigned build fails by design), without a user interface, and the SQL Server
''' stand-in: 127.0.0.1 on SQLSTANDIN_PORT (default 1433), login SQLSTANDIN_USER / SQLSTANDIN_PASSWORD.
''' </summary>
Public Module TestBase
    Public ReadOnly Property Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "1433")
    Public ReadOnly Property User As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_USER"), "sa")
    Public ReadOnly Property Password As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PASSWORD"), "StandIn_Pass1")

    Public Sub Init()
        If Not MELRADEXCommonSource.IsMELRADEXCommonInitialized Then
            Try
                Dim common As New MELRADEXCommon("Util.Tests", MELRADEXCommon.ProductIds.None, "1.0", MELRADEXCommon.MELRADEX_AssemblyFileVersion(), False)
            Catch ex As Exception
            End Try
        End If
        Assert.True(MELRADEXCommonSource.IsMELRADEXCommonInitialized)
        cMELRADEX.NoUserInterface = True
    End Sub

    Public Function ProviderConnectionString(Database As String) As String
        Return New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = Database, .UserID = User, .Password = Password}.ConnectionString
    End Function

    ''' <summary>An empty database no test used before, as the open-database window leaves one.</summary>
    Public Function NewEmptyDatabase() As String
        Dim Name As String = "Util" & Guid.NewGuid.ToString("N").Substring(0, 12)
        ExecuteSql("", $"CREATE DATABASE [{Name}]")
        Return Name
    End Function

    Public Sub ExecuteSql(Database As String, Sql As String)
        Using cn As New SqlConnection(ProviderConnectionString(Database)), cm As New SqlCommand(Sql, cn)
            cn.Open()
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(Database As String, Sql As String) As Object
        Using cn As New SqlConnection(ProviderConnectionString(Database)), cm As New SqlCommand(Sql, cn)
            cn.Open()
            Return cm.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The stored (encrypted) forms of the stand-in's login, as the utility keeps them.</summary>
    Public ReadOnly Property Register1 As String = MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
    Public ReadOnly Property Register2 As String = MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
End Module
