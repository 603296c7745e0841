Imports System.Reflection.Assembly
Imports System.Resources
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports DorleTra.SPICommon
Imports SPICommonSource.SPICommonSource
Imports DorleTra.SPIException
Imports SPILicenseLib4.SPICrypto
Imports SPILicenseLib4.SPILicense
Imports SyncDBLib.SyncTools
Imports DorleTra
Imports SPILicenseLib4
Imports SyncCommonLib
Imports SyncDBLib
Imports SyviRel

''' <summary>
''' Startup sequence for the log viewer. AppInit returns True only when the command line is
''' accepted, the database opens and the options have been loaded.
''' </summary>
Friend Class AppInitialize

    Const ModuleName As String = "AppInitialize"
    ''' <summary>
    ''' Set by /TW. AppInit reads it so that a log forced on from the command line is not stopped
    ''' when the UI trace option is off.
    ''' </summary>
    Private m_paramTraceWrap As Boolean

    ''' <summary>
    ''' Sets up the programs environment, internal structures, handles parsing the command line arguments
    ''' </summary>
    ''' <returns></returns>
    ''' 
    ''' <remarks>
    ''' Done with out a splashscreen because the set-up code verifies licenses uses a dataserver that
    ''' can have errors that cause a lot of messages to appear for odd or obscure reasons.  With
    ''' a splashscreen these messages could pop up unexpectedly. This way everything comes up as the
    ''' first screen
    ''' </remarks>
    Public Function AppInit() As Boolean
        Dim lRetVal As Boolean = False

        Try
            Dim lIndex = cSPI.SPI_RoutinePush("AppInitialize.AppInit", -2)

            '*********************************
            ' Load our routine globals
            '*********************************

            'Make the global data objects
            cAdoNet = New SPIAdoNet(cSPI)
            ' Order matters: SyncDBAccess is built on cAdoNet, and SyncCommon is built on
            ' SyncDBAccess.
            cSyncDBAccess = New SyncDBAccess(cSPI, cAdoNet)
            cSyncCommon = New SyncCommon(cSPI, True, cSyncDBAccess)
            ' The default stays -1 unless a numeric /X value replaces it during command-line
            ' parsing.
            g_ExecId = -1

            'Get our resource strings
            Dim l_ResourceManager As New ResourceManager(GetExecutingAssembly.GetName.Name & ".SPIResources", GetExecutingAssembly)

            '*********************************************
            '* Process the command line
            '*********************************************
            If ProcessCommandLine() Then
                '**********************************************
                ' Pull in the various options from the option tables
                '**********************************************
                cSyncCommon.SyncOptionsGet()

                '***********************************************************************************
                ' SPIWrap tracing gets turned on from the command line option or an option table value 
                '***********************************************************************************
                Dim lTraceWrap As Boolean = cSyncCommon.cSyncDBAccess.ControlValueGet("TraceWrap", False)

                ' 50 is used when the NTLogLevel control value is absent.
                cSyncCommon.NTLogLevel = cSyncCommon.cSyncDBAccess.ControlValueGet("NTLogLevel", 50)

                '*******************************************************
                ' use the DB folder if there is no SPILog command line parameter
                '*******************************************************
                If Not cSPI.cSPILog.LogIsOpen Then
                    ' A folder given with /P is already applied by ProcessCommandLine. This
                    ' fallback only takes effect when no log was opened there.
                    cSPI.cSPILog.LogFolder = cSyncCommon.OptUITraceFolder
                End If

                '*********************************************************
                ' Either start logging or stop logging based on options
                '  (force a log active by m_paramTraceWrap)
                '*********************************************************
                If cSyncCommon.OptTraceUserInterface Then
                    ' The option table can turn on wrap tracing here even without /TW. It uses the
                    ' same LogStart arguments as /TW.
                    If lTraceWrap Then
                        cSPI.cSPILog.LogStart(True, True, 1000)
                    Else
                        cSPI.cSPILog.LogStart(True, True, 0)
                    End If
                ElseIf cSPI.cSPILog.LogIsActive AndAlso Not m_paramTraceWrap Then
                    cSPI.cSPILog.LogStop()
                End If

                '**********************************************
                ' Make sure XML probably does not enforce tables are correct
                '**********************************************
                cSyncDBAccess.Tables.EnforceConstraints = False

                lRetVal = True
            End If

            '****************************************************
            ' Problem?  Close the database
            '****************************************************
            If Not lRetVal AndAlso cAdoNet IsNot Nothing Then
                cAdoNet.CloseDB()
            End If

            cSPI.SPI_RoutinePop(lIndex)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSPI.SPI_DebugNotify("", vbCritical, False)
        End Try
        Return lRetVal
    End Function

    ''' <summary>
    ''' Process the command line. Let them select to log and in what folder. Let them change
    ''' language on the command line.
    ''' </summary>
    ''' 
    ''' <returns>True if valid command line, false if not</returns>
    Private Function ProcessCommandLine() As Boolean
        ' Shadows the class-level ModuleName inside this routine.
        Const ModuleName As String = "ProcessCommandLine"

        Dim lRetVal As Boolean = False
        Dim lCommandLine As String
        Dim lMsg As New StringBuilder(512)
        Dim lArg As String
        Dim lFlag As String
        Dim lParam As String
        Dim lIndex As Integer
        Dim lLogStartup As Boolean
        Dim lPers1 As String = ""
        Dim lPers2 As String = ""
        Dim lPers3 As String = ""
        Dim lPers4 As String = ""
        Dim lRegister1 As String = ""
        Dim lRegister2 As String = ""
        Dim lServer As String = ""
        Dim lTraceFolder As String = ""

        Try
            lIndex = cSPI.SPI_RoutinePush("AppInitialize.ProcessCommandLine", -2)

            lCommandLine = Command()

            ' The loop ends only once lCommandLine has been used up by the parsing call.
            While Len(lCommandLine) <> 0
                lArg = Trim(cSPI.MELRADEX_ParseDelimitedString(lCommandLine, " "))

                If Len(lArg) Then
                    ' The switch is the first two characters, upper-cased, and the rest is its
                    ' value. For example "/tw" gives flag "/T" with value "w", and "/Pc:\logs"
                    ' gives flag "/P" with value "c:\logs".
                    lFlag = UCase(Left(lArg, 2))

                    If Len(lArg) > 2 Then
                        lParam = Trim(cSPI.MELRADEX_ParseDelimitedString(Mid(lArg, 3), " "))
                    Else
                        lParam = ""
                    End If

                    ' Switches match in any case. Values keep their case, except /T, whose value
                    ' is upper-cased before the comparison.
                    Select Case lFlag
                        Case "/?"
                            With lMsg
                                .Append(String.Format(SPI_Msg(2810), cSPI.MELRADEX_ProgramName))
                                .Append(vbNewLine)
                                .Append(SPI_Msg(2831))
                                .Append(SPI_Msg(2811))
                                .Append(SPI_Msg(2812))
                                .Append(SPI_Msg(2813))      ' Example:
                                .Append(SPI_Msg(2814))      ' e.g. SyncPro5.exe
                                .Append(vbNewLine)
                                .Append(vbNewLine)
                                .Append("/?")
                                .Append(vbTab)
                                .Append(SPI_Msg(2815))
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2816))
                                .Append(vbNewLine)
                                .Append("/T")
                                .Append(vbTab)
                                .Append(SPI_Msg(2817))
                                .Append(vbNewLine)
                                .Append("/TW")
                                .Append(vbTab)
                                .Append(SPI_Msg(2820))        ' NOTE: Turn on SPIWrap tracing. 
                                .Append(vbNewLine)
                                .Append(SPI_Msg(3630))        ' NOTE: SPIWrap will trace all library routines.
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2822))        ' NOTE: This can cause a huge log file.
                                .Append(vbNewLine)
                                .Append(vbNewLine)
                                .Append(SPI_Msg(2829))        ' These arguments ignored if a DCM file is also specified. 
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2833))      ' If no log file is specified, one will be opened for you.
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2834))   ' To create a new log file each time you run the utility, use /TL.
                                .Append(vbNewLine)
                                .Append(SPI_Msg(2830))        ' NOTE: All diagnostic files will be created in the 
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2835))     ' same folder as the log file. This location will also
                                .Append(vbNewLine)
                                .Append(SPI_Msg(4445))    ' be used as background processes write SPILogs
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2837))    ' LOG folder, and other similar diagnostic files.
                                .Append(vbNewLine)
                                .Append(SPI_Msg(6318))      ' DCM file can be defaulted with the CUSTDCM DB option.
                                .Append(vbNewLine)
                                .Append(vbNewLine)
                                .Append(vbTab)
                                .Append(SPI_Msg(2824))          ' "Press Control-J to see a list of commands available while running."
                                .Append(vbNewLine)
                                .Append(vbNewLine)
                            End With

                            ' Help is shown at once and no initialisation follows. The routine
                            ' returns False, just as it does for a bad command line, so AppInit
                            ' closes the database.
                            g_WPFThemes.DisplayAlert(lMsg.ToString)

                            '*******************************************************************************
                            ' Help is a special case. We display the stuff. No initializations.
                            ' Normal exit with lRetVal returning FALSE just like a syntax error
                            '**********************************************************************
                            GoTo Routine_Exit

                        Case "/B"
                            ' No duplicate check is made here, so the last /B wins.
                            cSPI.MELRADEX_ProductId = lParam

                        Case "/C"
                            ' Set the users culture with the limited portions of the.NET 
                            ' CultureInfo object. Currently supports anything built into the 
                            ' Culture table of CommonDb regardless of the values there.
                            Try
                                ' An unknown culture name throws. The message is collected and
                                ' stops startup later. Only the UI culture changes, not number or
                                ' date formatting.
                                Dim lCultureInfo As New CultureInfo(lParam)

                                Thread.CurrentThread.CurrentUICulture = lCultureInfo
                            Catch ex As Exception
                                lMsg.Append("Unable to set culture to ")
                                lMsg.Append(lParam)
                                lMsg.Append(". ")
                                lMsg.Append(MELRADEX_ExceptionMessage(ex))
                            End Try

                        Case "/T"
                            ' "/TW" forces wrap tracing, a bare "/T" logs startup, and any other
                            ' value is an error.
                            If UCase(lParam) = "W" Then
                                m_paramTraceWrap = True
                            ElseIf 0 = Len(lParam) Then
                                lLogStartup = True
                            Else
                                lMsg.Append(String.Format(SPI_Msg(2825), lFlag, lParam))
                                lMsg.Append(vbNewLine)
                            End If

                        Case "/X"
                            If IsNumeric(lParam) Then
                                g_ExecId = lParam
                            Else
                                lMsg.Append(String.Format(SPI_Msg(3631), lFlag))
                                lMsg.Append(vbNewLine)
                            End If

                        ' /J and /D are mutually exclusive. A repeated switch is reported before
                        ' the conflict check.
                        Case "/J"
                            If Len(lPers2) > 0 Then
                                lMsg.Append(String.Format(SPI_Msg(2838), lFlag))
                                lMsg.Append(vbNewLine)
                            ElseIf Len(lPers3) > 0 Then
                                lMsg.Append(SPI_Msg(2839))
                                lMsg.Append(vbNewLine)
                            Else
                                lPers2 = lParam
                            End If

                        Case "/G"
                            If Len(lPers1) > 0 Then
                                lMsg.Append(String.Format(SPI_Msg(2838), lFlag))
                                lMsg.Append(vbNewLine)
                            Else
                                lPers1 = lParam
                            End If

                        Case "/D"
                            If Len(lPers3) > 0 Then
                                lMsg.Append(String.Format(SPI_Msg(2838), lFlag))
                                lMsg.Append(vbNewLine)
                            ElseIf Len(lPers2) > 0 Then
                                lMsg.Append(SPI_Msg(2839))
                                lMsg.Append(vbNewLine)
                            Else
                                ' /D must carry a value, while /J, /G, /I, /H and /P accept an
                                ' empty one.
                                If Len(lParam) = 0 Then
                                    lMsg.Append(SPI_Msg(2840))
                                    lMsg.Append(vbNewLine)
                                Else
                                    lPers3 = lParam
                                End If
                            End If

                        Case "/I"
                            If Len(lPers4) > 0 Then
                                lMsg.Append(String.Format(SPI_Msg(2838), lFlag))
                                lMsg.Append(vbNewLine)
                            Else
                                lPers4 = lParam
                            End If

                        Case "/H"
                            If Len(lServer) > 0 Then
                                lMsg.Append(String.Format(SPI_Msg(2838), lFlag))
                                lMsg.Append(vbNewLine)
                            Else
                                lServer = lParam
                            End If

                        Case "/P"
                            If Len(lTraceFolder) > 0 Then
                                lMsg.Append(String.Format(SPI_Msg(2838), lFlag))
                                lMsg.Append(vbNewLine)
                            Else
                                lTraceFolder = lParam
                            End If

                        Case "/$"
                            ' A value starting with "*" is stored as given. Any other value is
                            ' translated, with 1 for /$ and 2 for /#.
                            If lParam.StartsWith("*") Then
                                lRegister1 = lParam
                            Else
                                Using lLicense As New SPILicense(cSPI)
                                    lRegister1 = SPICrypto.Symmetric.TranslateTo(lParam, 1)
                                End Using
                            End If

                        Case "/#"
                            If lParam.StartsWith("*") Then
                                lRegister2 = lParam
                            Else
                                Using lLicense As New SPILicense(cSPI)
                                    lRegister2 = SPICrypto.Symmetric.TranslateTo(lParam, 2)
                                End Using
                            End If

                        Case Else
                            ' The whole argument is echoed, not just the two-character flag.
                            lMsg.Append(String.Format(SPI_Msg(2841), lArg))
                            lMsg.Append(vbNewLine)
                    End Select
                End If
            End While

            '********************************************************
            ' Start logging
            '********************************************************
            cSPI.cSPILog.LogFolder = lTraceFolder

            ' /TW takes precedence over /T. Logging starts before the collected errors are
            ' checked, so it runs even when the command line is rejected.
            If m_paramTraceWrap Then
                cSPI.cSPILog.LogStart(True, True, 1000)
            ElseIf lLogStartup Then
                cSPI.cSPILog.LogStart(True, True, 0)
            End If

            ' All problems found are reported together, and none of the connection settings are
            ' applied.
            If lMsg.Length > 0 Then
                Err.Clear()
                cSPI.SPI_DebugNotify(lMsg.ToString, vbExclamation, True)
                GoTo Routine_Exit
            End If

            ' The licence values and connection details must be stored before the database is
            ' opened.
            cAdoNet.Register1 = lRegister1
            cAdoNet.Register2 = lRegister2
            ' The argument order does not follow the switch letters: server (/H), then /J, /I and
            ' /D.
            cAdoNet.SaveConnectionInfo("", lServer, lPers2, lPers4, lPers3)

            '*******************************************************
            ' Testing for Jet DB existence? 
            '*******************************************************
            If cAdoNet.IsJet AndAlso Not File.Exists(cAdoNet.JetPath) Then
                ' A missing Jet file is reported with its path instead of being left to fail
                ' inside the open.
                g_WPFThemes.DisplayAlert(SPI_Msg(3740) & SPI_Msg(3741) & vbCrLf & String.Format(SPI_Msg(3742), cAdoNet.JetPath))

                GoTo Routine_Exit
            End If

            '*************************************************************
            ' Open a database connection. Exit nicely if we cannot.
            '*************************************************************
            If cAdoNet.OpenDatabase("", False, True) <> 0 Then
                ' Any nonzero result from OpenDatabase means failure. The error state is cleared
                ' so that only the product-specific message is shown.
                cSPI.MELRADEX_ErrClear()
                cSPI.SPI_DebugNotify(String.Format(SPI_Msg(2827), cSPI.ProductName), vbExclamation, True)
                GoTo Routine_Exit
            End If

            ' The /G value can only be checked once the database is open. A mismatch returns
            ' False, and AppInit then closes the connection.
            If Len(lPers1) > 0 Then
                If lPers1 <> cSyncCommon.GetDatabaseGUID() Then
                    cSPI.SPI_DebugNotify(String.Format(SPI_Msg(3743), lPers1) & SPI_Msg(3744), vbExclamation, True)
                    GoTo Routine_Exit
                End If
            End If

            lRetVal = True
' The label sits inside the Try, so every GoTo exit still runs the Finally and pops the routine.
Routine_Exit:
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            cSPI.SPI_DebugNotify("", vbCritical, False)
        Finally
            ' Runs on every path, including help and rejected switches.
            cSPI.SPI_RoutinePop(lIndex)
        End Try
        Return lRetVal
    End Function

End Class
