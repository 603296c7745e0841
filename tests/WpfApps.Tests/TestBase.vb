Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports Xunit
Imports DorleTra
Imports SyviRel

''' <summary>
''' The common instance the programs report through (the tests begin behind its signature check,
''' which our unsigned build fails by design), and a database on the SQL Server stand-in
''' (127.0.0.1 on SQLSTANDIN_PORT, default 1433) opened through the ADO.NET wrapper as the
''' programs open theirs: from the saved connection file.
''' </summary>
Public Module TestBase
    Public ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "1433")
    Public ReadOnly User As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_USER"), "sa")
    Public ReadOnly Password As String = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PASSWORD"), "StandIn_Pass1")

    Public Sub Init()
        If MELRADEXCommonSource.IsMELRADEXCommonInitialized Then Return
        Try
            Dim common As New MELRADEXCommon("WpfApps.Tests", MELRADEXCommon.ProductIds.None, "1.0", MELRADEXCommon.MELRADEX_AssemblyFileVersion(), False)
        Catch ex As Exception
        End Try
        Assert.True(MELRADEXCommonSource.IsMELRADEXCommonInitialized)
    End Sub

    ''' <summary>A new database with the tables given, and the wrapper opened on it.</summary>
    Public Function NewDatabase(ParamArray CreateTables() As String) As MELRADEXAdoNet
        Init()
        Dim name As String = "WpfApps" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Using cn As New SqlConnection(String.Format("Data Source={0};Initial Catalog=master;User ID={1};Password={2};Pooling=False", Server, User, Password))
            cn.Open()
            Using cmd As New SqlCommand("CREATE DATABASE " & name, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim ado As New MELRADEXAdoNet(MELRADEXCommonSource.cMELRADEX)
        ado.DBInfoFolder = Path.Combine(Path.GetTempPath(), name) & Path.DirectorySeparatorChar
        ado.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(User, 1)
        ado.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Password, 2)
        ado.SaveConnectionInfo("", "", "", Server, name)
        ado.WriteConnectionInfo("", "")
        Dim opened As Boolean
        Assert.Equal(0, ado.OpenDatabase("", opened, True))
        For Each ddl In CreateTables
            ado.ExecuteCmd(ddl)
        Next
        Return ado
    End Function

    ''' <summary>Sets a program's module field (Friend in the program).</summary>
    Public Sub SetGlobal(Program As Assembly, ModuleName As String, Field As String, Value As Object)
        Program.GetType(ModuleName, True).GetField(Field, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(Nothing, Value)
    End Sub
End Module
