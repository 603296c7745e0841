Imports System.Reflection
Imports System.Runtime.Serialization
Imports DorleTra
Imports SyncLicenseLib

''' <summary>
''' What these tests need beside Model.Tests' and Runtime.Tests' TestBase (compiled in here too): a
''' SyncLicense as its constructor leaves it after its own signature check, so that the tests begin
''' behind both checks.
''' </summary>
Public Module LicenseUITestBase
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
