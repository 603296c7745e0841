Imports System.Security
Imports DorleTra
Imports DorleTra.MELRADEXCommon

''' <summary>
''' Runs a job's script for the file-IO service (called from FileTask.ProcessExecuteScript). The
''' command line's first part (quoted or up to the
''' first space) is the program, the rest its arguments, with environment variables expanded.
''' With the request's credentials (Reg1 and Reg2, as the task's thread logs on with them) the
''' program runs as that user, otherwise as the service. A time-out of 0 waits for the end however
''' long it takes; a program still running after a time-out is ended. A program that does not end
''' with exit code 0, or is ended, raises an error.
''' </summary>
Friend Class LaunchProcess
    Private Const ModuleName As String = "LaunchProcess"

    Friend Sub StartNewProcess(ByVal CommandLine As String, ByVal Reg1 As String, ByVal Reg2 As String, ByVal WindowStyle As ProcessWindowStyle,
                               ByVal JobDisplayId As String, Optional ByVal TimeOutMS As Integer = 0)
        Dim RoutineEntry As Integer
        Try
            cMELRADEX.LogTaskId = JobDisplayId
            RoutineEntry = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartNewProcess", -2)

            Dim Rest As String = Environment.ExpandEnvironmentVariables(CommandLine).Trim
            Dim ProgramName As String
            If Rest.StartsWith("""") AndAlso Rest.IndexOf(""""c, 1) > 0 Then
                ProgramName = Rest.Substring(1, Rest.IndexOf(""""c, 1) - 1)
                Rest = Rest.Substring(Rest.IndexOf(""""c, 1) + 1).Trim
            ElseIf Rest.IndexOf(" "c) > 0 Then
                ProgramName = Rest.Substring(0, Rest.IndexOf(" "c))
                Rest = Rest.Substring(ProgramName.Length + 1).Trim
            Else
                ProgramName = Rest
                Rest = ""
            End If

            Dim StartInfo As New ProcessStartInfo(ProgramName, Rest) With {.UseShellExecute = False, .WindowStyle = WindowStyle,
                                                                           .WorkingDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(ProgramName))}
            Dim UserName As String = ""
            If Not String.IsNullOrEmpty(Reg1) Then UserName = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(Reg1), MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.SKEQRate.Slow)
            If Len(UserName) > 0 AndAlso Not String.IsNullOrEmpty(Reg2) Then
                Dim Password As New SecureString
                For Each c As Char In MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(Reg2), MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.SKEQRate.Superfast)
                    Password.AppendChar(c)
                Next
                ' "DOMAIN\user" names its domain; a plain name is a user of this computer.
                If UserName.Contains("\") Then
                    StartInfo.Domain = UserName.Substring(0, UserName.IndexOf("\"c))
                    UserName = UserName.Substring(UserName.IndexOf("\"c) + 1)
                End If
                StartInfo.UserName = UserName
                StartInfo.Password = Password
                StartInfo.LoadUserProfile = True
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting '{0}' with arguments '{1}' as {2}, TimeOut={3:n0}ms", ProgramName, Rest, If(Len(StartInfo.UserName) > 0, StartInfo.UserName, "the service"), TimeOutMS), True, True)
            Using Script As Process = Process.Start(StartInfo)
                If TimeOutMS > 0 Then
                    If Not Script.WaitForExit(TimeOutMS) Then
                        Script.Kill()
                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, String.Format("The script '{0}' did not end within {1:n0} seconds and was ended. ", ProgramName, TimeOutMS / 1000),
                                                    EventSeverity.Error, EventCategory.RemoteCmdError, "")
                    End If
                Else
                    Script.WaitForExit()
                End If
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("'{0}' ended with exit code {1}", ProgramName, Script.ExitCode), True, True)
                If Script.ExitCode <> 0 Then
                    Throw New MELRADEXException(cMELRADEX, Nothing, Script.ExitCode, String.Format("The script '{0}' ended with exit code {1}. ", ProgramName, Script.ExitCode),
                                                EventSeverity.Warning, EventCategory.RemoteCmdError, "")
                End If
            End Using
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntry)
        End Try
    End Sub
End Class
