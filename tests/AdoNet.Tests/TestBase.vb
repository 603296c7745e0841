Imports Xunit
Imports DorleTra

''' <summary>
''' The process-wide common instance the wrapper reports through. Its constructor ends in the
''' assembly-signature check, which a build of ours fails by design: the tests begin behind it,
''' with the instance that the constructor has registered before the check.
''' </summary>
Public Module TestBase
    Public Sub Init()
        If MELRADEXCommonSource.IsMELRADEXCommonInitialized Then Return
        Try
            Dim common As New MELRADEXCommon("AdoNet.Tests", MELRADEXCommon.ProductIds.None, "1.0", MELRADEXCommon.MELRADEX_AssemblyFileVersion(), False)
        Catch ex As Exception
        End Try
        Assert.True(MELRADEXCommonSource.IsMELRADEXCommonInitialized)
    End Sub
End Module
