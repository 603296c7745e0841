Imports DorleTra

''' <summary>
''' The process-wide MELRADEXCommon as the programs have it: the one its constructor registered
''' before the signature check refused our unsigned build (the tests begin behind that check).
''' </summary>
Public Module TestCommon
    Public Function Common() As MELRADEXCommon
        ' MachineName reads this computer's name through kernel32 (GetComputerNameEx), which
        ' exists only on Windows: the test gives it the name that call would return.
        For Each Field As String In {"_LocalMachineName", "_LocalMachineClusterName"}
            GetType(MachineName).GetField(Field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Environment.MachineName)
        Next
        If Not IsMELRADEXCommonInitialized Then
            Try
                Dim c As New MELRADEXCommon("Plumbing.Tests", MELRADEXCommon.ProductIds.None, "1.0", "1.0", False)
            Catch ex As Exception
            End Try
        End If
        Return cMELRADEX
    End Function
End Module
