Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.Serialization
Imports DorleTra
Imports SyncLicenseLib
Imports SyncSQLDBLib
Imports Xunit

''' <summary>
''' The common instance (registered by its constructor before the signature check refused our
''' unsigned build), a database on the SQL Server stand-in (127.0.0.1 on SQLSTANDIN_PORT, default
''' 1433, login SQLSTANDIN_USER / SQLSTANDIN_PASSWORD), and a SyncLicense as its constructor
''' leaves it after its own signature check: the tests begin behind both checks.
''' </summary>
Public Module TestBase
    Private ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "1433")
    Private ReadOnly User As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_USER"), "sa")
    Private ReadOnly Password As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PASSWORD"), "StandIn_Pass1")

    Public Sub Init()
        If MELRADEXCommonSource.IsMELRADEXCommonInitialized Then Return
        Try
            Dim common As New MELRADEXCommon("LicenseUI.Tests", MELRADEXCommon.ProductIds.None, "1.0", "1.0", False)
        Catch ex As Exception
        End Try
        Assert.True(MELRADEXCommonSource.IsMELRADEXCommonInitialized)
    End Sub

    Private Function ConnectionString(Database As String) As String
        Return New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = Database, .UserID = User, .Password = Password, .MultipleActiveResultSets = True}.ConnectionString
    End Function

    ''' <summary>A new database with the model's tables and the DBInitialize script, as SyncSQLDB.CreateNewDatabase makes one.</summary>
    Public Function NewModelDatabase() As String
        Dim Name As String = "LicUI" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Using cn As New SqlConnection(ConnectionString(""))
            cn.Open()
            Using cm As New SqlCommand($"CREATE DATABASE [{Name}]", cn)
                cm.ExecuteNonQuery()
            End Using
        End Using
        Dim Entities As String = New EntityConnectionStringBuilder With {
            .Metadata = "res://*/SyncDBModel.csdl|res://*/SyncDBModel.ssdl|res://*/SyncDBModel.msl",
            .Provider = "System.Data.SqlClient", .ProviderConnectionString = ConnectionString(Name)}.ConnectionString
        Using ctx As New SureSyncEntities(Entities), cn As New SqlConnection(ConnectionString(Name))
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

    Public Function NewDBAccess(Name As String) As SyncDBLib.SyncDBAccess
        Dim ado As New SyviRel.MELRADEXAdoNet(cMELRADEX)
        ado.DBInfoFolder = IO.Path.Combine(IO.Path.GetTempPath(), Name) & IO.Path.DirectorySeparatorChar
        ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
        ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
        ado.SaveConnectionInfo("", "", "", Server, Name)
        Return New SyncDBLib.SyncDBAccess(cMELRADEX, ado)
    End Function

    ''' <summary>
    ''' A SyncLicense on a new database as its constructor leaves it once past its signature
    ''' check: the shared collaborators set (no server or service set, the default theme of a
    ''' program without a user interface) and a database access of its own.
    ''' </summary>
    Public Function NewSyncLicense(ByRef Common As SyncCommonLib.SyncCommon) As SyncLicense
        Init()
        Dim Name As String = NewModelDatabase()
        Common = New SyncCommonLib.SyncCommon(cMELRADEX, False, NewDBAccess(Name))
        SetShared("cSyncCommon", Common)
        SetShared("ServiceSet", Nothing)
        SetShared("ServerSet", Nothing)
        SetShared("g_WPFThemes", New GalbeTec.WPFTheme(cMELRADEX, Nothing, ""))
        SetShared("cSyncDBAccess", New SyncDBLib.SyncDBAccess(cMELRADEX, Common.cADONet) With {.Tables = New SyncDBLib.DBTables})
        Return CType(FormatterServices.GetUninitializedObject(GetType(SyncLicense)), SyncLicense)
    End Function

    Private Sub SetShared(Field As String, Value As Object)
        GetType(SyncLicense).GetField(Field, BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Value)
    End Sub
End Module
