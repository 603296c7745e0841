Imports DorleTra

''' <summary>
''' The process-wide MELRADEXCommon as the programs have it: the one its constructor registered
''' before the signature check refused our unsigned build (the tests begin behind that check).
''' </summary>
Public Module TestCommon
    Public Function Common() As MELRADEXCommon
        If Not IsMELRADEXCommonInitialized Then
            Try
                ' The programs pass their own file version, which their clients send to the services.
                Dim c As New MELRADEXCommon("Plumbing.Tests", MELRADEXCommon.ProductIds.None, "1.0", MELRADEXCommon.MELRADEX_AssemblyFileVersion(), False)
            Catch ex As Exception
            End Try
        End If
        Return cMELRADEX
    End Function
End Module
