Imports System.IO
Imports DorleTra
Imports MELRADEXComConfigLib

''' <summary>
''' The process-wide MELRADEXCommon as the programs have it: the one its constructor registered
''' before the signature check refused our unsigned build (the tests begin behind that check);
''' and a configuration of this computer listening on 127.0.0.1, written and read back.
''' </summary>
' The configuration file (MELRADEXComConfig.XMLDatabaseFile) and the common instance are process-wide.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestCommon
    Public Function Common() As MELRADEXCommon
        ' MachineName reads this computer's name through kernel32 (GetComputerNameEx), which
        ' exists only on Windows: the test gives it the name that call would return.
        For Each Field As String In {"_LocalMachineName", "_LocalMachineClusterName"}
            GetType(MachineName).GetField(Field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Environment.MachineName)
        Next
        If Not IsMELRADEXCommonInitialized Then
            Try
                ' The programs pass their own file version, which their clients send to the services.
                Dim c As New MELRADEXCommon("Journal.Tests", MELRADEXCommon.ProductIds.None, "1.0", MELRADEXCommon.MELRADEX_AssemblyFileVersion(), False)
            Catch ex As Exception
            End Try
        End If
        Return cMELRADEX
    End Function

    Public Function WrittenConfig(Port As Integer, Flags As Integer, Optional ServiceConfigsFlags As Integer = 0) As MELRADEXComConfig
        MELRADEXComConfig.XMLDatabaseFile = Path.Combine(Path.GetTempPath(), "JournalTests", Guid.NewGuid.ToString("N"), "ComConfig.xml")
        Dim Config As New MELRADEXComConfig(Common)
        Config.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "127.0.0.1", Flags, BindingTypes.WcfNetTcp, EncryptionTypes.Both, Port, ServiceConfigsFlags)
        Config.WriteXMLDatabase()
        Return New MELRADEXComConfig(Common)
    End Function
End Module
