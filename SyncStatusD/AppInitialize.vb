' Prepares the status program before its window appears: it resets the shared status record, loads
' the service configuration and sync options, then turns the command line into globals. AppInit
' must create cSyncCommon before it calls ProcessCommandLine, because the parser reads trace
' settings from it. ProcessCommandLine gathers every argument error into one alert and sets up
' tracing. Unless a job id was passed, it rebuilds a start command in g_StartCmdOperands. It ends
' by choosing either the local service or a service described by scheduler switches as
' Globals.StatusServer and connecting to it, and every failure reaches the caller as False.
Imports DorleTra
Imports SPICommonSource
Imports SPIComConfigLib
Imports PelneVex
Imports SPIFileIOShared
Imports SyncCommonLib
Imports SPIComServiceSetLib
Imports SyncDBLib
Imports SPILicenseLib4

''' <summary>
''' Holds no instance state beyond the module name; both methods work only through locals and shared
''' globals (cSPI, cSyncCommon, Globals and the g_ values). Running AppInit twice repeats every side
''' effect, including log setup and the appends to g_StartCmdOperands.
''' </summary>
Friend Class AppInitialize
    Const ModuleName As String = "AppInitialize"

    '///<summary>Initialize application</summary>
    Public Function AppInit() As Boolean
        ' AppInit returns True only when ProcessCommandLine succeeds. On an exception the Catch
        ' reports it and execution falls off the end, so Visual Basic returns the default False.
        ' The routine id pushed at the start is popped in Finally on every exit path, including
        ' the early Return False.
        Dim clsSPIComConfig As SPIComConfig

        Const RoutineName As String = ModuleName & ".AppInit"
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(RoutineName, -2)

            ' Reset before anything else, so the status display starts from empty names, the
            ' library's no-date marker for all three times and fresh statistics objects, not from
            ' leftover values.
            With g_CurrentStatus
                .Messages = SPI_Msg(SPIFileIOShared.MsgKey.Msg_SS_ReadyToStart)
                .ScanSubFolder = ""
                .JobStatus = New JobStatus()
                With .JobStatus
                    .JobCompletedTime = SPICommon.DateNothing
                    .JobStartTime = SPICommon.DateNothing
                    .RelationStartTime = SPICommon.DateNothing
                    .ServerName = ""
                End With
                .JobStatistics = New JobStatistics()
            End With

            'clsSPIComConfig is created here because it will be needed by ServiceSetItem and SyncCommon types
            clsSPIComConfig = New SPIComConfig(cSPI, SPICommon.ProductIds.None)
            clsSPIComConfig.InitServiceConfig2(False)

            ' Finds or creates a client entry for this computer's name in the service
            ' configuration. The same SPIComConfig object is then handed to ProcessCommandLine,
            ' which builds Globals.ServiceSet on it.
            clsSPIComConfig.FindOrCreateServiceConfig(DorleTra.MachineName.LocalMachine.ComputerName, "", MFTEnums.AgentConfig_Flags.Client)

            ' Options must be loaded here, before ProcessCommandLine, because that routine reads
            ' OptUITraceFolder and OptTraceUserInterface to decide whether to trace and where.
            cSyncCommon = New SyncCommon(cSPI, True)
            cSyncCommon.SyncOptionsGet()

            ' Every False return from ProcessCommandLine has already shown an alert or a debug
            ' notice, so this only adds a log line before giving up.
            If ProcessCommandLine(clsSPIComConfig) = False Then
                cSPI.cSPILog.InsertMsg("Command line not valid", True, True)
                Return False
            End If

            Return True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(New SPIException(cSPI, ex))
        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try

    End Function

    ''' <summary>
    ''' Each space-separated token is split after its second character: the first two characters,
    ''' upper-cased, select the switch and the rest is the value, so "/rMyJob" gives operator "/R"
    ''' and value "MyJob". Duplicate switches, conflicting database or job switches and bad values
    ''' become error lines instead of immediate returns. Returns True only after the status service
    ''' connection succeeds, or at once when the command line is blank.
    ''' </summary>
    Private Function ProcessCommandLine(ByVal clsSPIComConfig As SPIComConfig) As Boolean
        Dim CmdOperands As String
        Dim CmdOperandsSave As String
        Dim CmdArgument As String
        Dim CmdOperator As String
        Dim CmdValue As String
        Dim JetPath As String = ""
        Dim SQLDBName As String = ""
        Dim SQLDBServerName As String = ""
        Dim SQLAuthentication As String = ""
        Dim JobName As String = ""
        Dim SyncName As String = ""
        Dim SchedName As String = ""
        Dim LogFolder As String = ""
        Dim SchedulerServer As String = ""
        Dim SchedulerTransfer As String = ""
        Dim SchedulerSecurity As String = ""
        Dim SchedulerClient As String = ""
        Dim CmdUserName As String = ""
        Dim CmdComputerName As String = ""
        Dim Narrative As String = ""
        ' Being non-empty after the loop is the only signal that parsing failed; every handler
        ' reports a problem by appending here.
        Dim sbMsg As New System.Text.StringBuilder(512)
        Dim traceUserInterface As Boolean
        Dim traceDebugUserInterface As Boolean
        Dim CmdSkipPreview As Boolean
        ' -1 means /B was not given; only a value of 0, 1 or 2 replaces it, and only then is a /B
        ' switch forwarded.
        Dim CmdListenerPort As Integer = -1
        ' Collects /2, /3 and /4 verbatim, each preceded by a space, so they can be passed on
        ' unchanged; for example "/2a" then "/3" gives " /2a /3".
        Dim dwPromptOps As String = ""

        Const RoutineName = ModuleName & ".ProcessCommandLine"
        Dim RoutineId As Integer

        Try
            RoutineId = cSPI.SPI_RoutinePush(RoutineName, -2)

            ' The copy is kept because the loop consumes CmdOperands; it is written again to the
            ' trace once tracing has started.
            CmdOperands = Command()
            CmdOperandsSave = CmdOperands
            cSPI.cSPILog.InsertMsg("CmdOperands = " & CmdOperands)
            ' A blank command line returns before any trace, start command or service connection
            ' is set up here.
            If Len(Trim(CmdOperands)) = 0 Then
                Return True
            End If

            ' The loop ends only when CmdOperands becomes empty, so each parse call is relied on
            ' to remove the token it returns. Tokens that trim to nothing are skipped.
            Do While Len(CmdOperands)
                CmdArgument = Trim(cSPI.MELRADEX_ParseDelimitedString(CmdOperands, " "))
                If Len(CmdArgument) Then
                    CmdOperator = UCase(Left(CmdArgument, 2))
                    If Len(CmdArgument) > 2 Then
                        ' The extra parentheses around Mid make Visual Basic pass a temporary
                        ' copy, so the parser cannot change CmdArgument; only the first
                        ' space-delimited piece of the remainder becomes the value.
                        CmdValue = Trim(cSPI.MELRADEX_ParseDelimitedString((Mid(CmdArgument, 3)), " "))
                    Else
                        CmdValue = ""
                    End If

                    Select Case CmdOperator
                        ' Help text goes into the same sbMsg, so error lines from earlier switches
                        ' appear in front of it. It returns False at once without parsing later
                        ' switches.
                        Case "/?"
                            sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SyncStatusPgmTitle), cSPI.MELRADEX_ProgramName))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_CommandSyntax))
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_ShowThisMessage))
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Install))
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Uninstall))
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Operands))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append("/?")
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_GeneralShowHelp))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SyncStatusShowHelp))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append("/E""Product code""")
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Product_Intro))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Product_Introb))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Product_Values))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SyncValueBU))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SyncValueSy))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Option_Intro))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SyncValueSy))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Option_Folder))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Option_FolderForm))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_SchedPort))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_SchedPort1))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_SchedServerName))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_SchedPort2))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append("/L""Scheduler Service DNS Name or IP address"" to identify the Scheduler Service to use to launch the job. ")
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_Scheduler))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append("/5port" & vbTab & "to override the default listening port used by the communications")
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_CommPort))
                            sbMsg.Append(vbCrLf)
                            sbMsg.Append("/XT")
                            sbMsg.Append(vbTab)
                            sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_Command_ScaleForThemes))
                            sbMsg.Append(vbCrLf)
                            g_WPFThemes.DisplayAlert(sbMsg.ToString)
                            Return (False)

                        Case "/A"
                            g_Launch64 = True

                        Case "/E"
                            ' CInt throws on a non-numeric value. That is not caught here, so it
                            ' reaches the outer Catch and the method returns False after a debug
                            ' notice.
                            cSPI.MELRADEX_ProductId = CInt(CmdValue)

                        Case "/T"
                            '   Log file start option. 
                            If UCase(CmdValue) = "W" Then
                                'Start the trace with debug detail
                                traceDebugUserInterface = True
                            ElseIf UCase(CmdValue) = "M" Then
                                '   Collect machine "load" statistics
                                cSPI.cSPILog.MemoryStatsStart()
                            ElseIf UCase(CmdValue) = "A" Then
                                ' /TA = start the trace log
                                traceUserInterface = True
                            ElseIf UCase(CmdValue) = "TB" Then ' CEP0000395
                                'Launch SyncStatusD with Debug Detail options.
                                cSPI.cSPILog.DetailLevel = CUShort(LogFile.DetailLevels.H_Debug)
                            ElseIf UCase(CmdValue) = "TH" Then ' CEP0000395
                                'Launch SyncStatusD with High Detail options. 
                                cSPI.cSPILog.DetailLevel = CUShort(LogFile.DetailLevels.G_High)
                            ElseIf Len(CmdValue) = 0 Then
                                traceUserInterface = True
                            Else
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_InvalidCmdOperatorValue), CmdOperator, CmdValue))
                                sbMsg.Append(vbCrLf)
                            End If
                        Case "/G" ' CEP0000291
                            'Clears out Grid definitions and returns to default settings for all columns.
                            Dim GridFilePath As String ' CEP0000291
                            ' A missing file is not an error, but a failing delete throws to the
                            ' outer Catch and ends start-up.
                            GridFilePath = cSPI.MELRADEX_NoBackslashAtEnd(My.Computer.FileSystem.SpecialDirectories.MyDocuments) + "\BravaDor\SureSync\StatusDGrid.xml"
                            If System.IO.File.Exists(GridFilePath) Then
                                System.IO.File.Delete(GridFilePath)
                            End If
                        Case "/L"
                            'Scheduler Server
                            If Len(SchedulerServer) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(CmdValue) = 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_MissingCmdOperatorValue), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                SchedulerServer = CmdValue
                            End If

                        Case "/5"
                            'Scheduler Server Listening Port
                            If Len(SchedulerTransfer) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(CmdValue) = 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_MissingCmdPortValue), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                SchedulerTransfer = CmdValue
                            End If
                        Case "/8"
                            If Len(SchedulerSecurity) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(CmdValue) = 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_MissingCmdPortValue), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                SchedulerSecurity = CmdValue
                            End If
                        Case "/9"
                            If Len(SchedulerClient) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(CmdValue) = 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_MissingCmdPortValue), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                SchedulerClient = CmdValue
                            End If
                        Case "/J"
                            ' /J and /D exclude each other in either order: whichever comes second
                            ' is reported as a conflict and the first one is kept.
                            If Len(JetPath) > 0 Then
                                '    Only one Jet database will be used at a time 
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(SQLDBName) > 0 Then
                                '    Do not allow both Jet and SQL DB's to be used together
                                sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_JetSQLConflict))
                                sbMsg.Append(vbCrLf)
                            Else
                                JetPath = CmdValue
                                Globals.g_JetPath = JetPath
                            End If

                        Case "/D"
                            If Len(SQLDBName) > 0 Then
                                '    Only one SQL database will be used at a time 
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(JetPath) > 0 Then
                                '    Do not allow both Jet and SQL DB's to be used together
                                sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_JetSQLConflict))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(CmdValue) = 0 Then
                                '    Must use /D with valid value.
                                sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_BlankSQLDBValue))
                                sbMsg.Append(vbCrLf)
                            Else
                                SQLDBName = CmdValue
                                Globals.g_SQLDBName = SQLDBName
                            End If

                        Case "/I"
                            ' /I and /H are copied to globals as soon as they are seen; in the
                            ' start command they are written only together with /D.
                            If Len(SQLDBServerName) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                SQLDBServerName = CmdValue
                                Globals.g_SQLDBServerName = SQLDBServerName
                            End If
                        Case "/H"
                            If Len(SQLAuthentication) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                SQLAuthentication = CmdValue
                                Globals.g_SQLFailServer = SQLAuthentication
                            End If

                        Case "/R"
                            ' /R, /S and /M name the job to start, and only one of them may
                            ' appear. Repeating the same switch is reported as a duplicate, and
                            ' mixing two of them as a conflict.
                            If Len(JobName) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(SyncName) > 0 Or Len(SchedName) > 0 Then
                                sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_CmdRunningCommandsConfict))
                                sbMsg.Append(vbCrLf)
                            Else
                                JobName = CmdValue
                            End If

                        Case "/S"
                            If Len(SyncName) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(JobName) > 0 Or Len(SchedName) > 0 Then
                                sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_CmdRunningCommandsConfict))
                                sbMsg.Append(vbCrLf)
                            Else
                                SyncName = CmdValue
                            End If

                        Case "/M"
                            If Len(SchedName) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            ElseIf Len(JobName) > 0 Or Len(SyncName) > 0 Then
                                sbMsg.Append(SPI_Msg(MsgKey.Msg_SS_CmdRunningCommandsConfict))
                                sbMsg.Append(vbCrLf)
                            Else
                                SchedName = CmdValue
                            End If

                        Case "/P"   ' CEP0000458
                            If Len(LogFolder) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                'Folder for the trace log
                                LogFolder = CmdValue
                            End If

                        Case "/U"
                            If Len(CmdUserName) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                CmdUserName = CmdValue
                            End If

                        Case "/C"
                            If Len(CmdComputerName) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                CmdComputerName = CmdValue
                            End If

                        Case "/N"
                            If Len(Narrative) > 0 Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator))
                                sbMsg.Append(vbCrLf)
                            Else
                                Narrative = CmdValue
                            End If

                        Case "/2"
                            '   Ignore /2 statement
                            dwPromptOps = dwPromptOps & " " & CmdOperator & CmdValue

                        Case "/3"
                            '   Ignore /3 statement
                            dwPromptOps = dwPromptOps & " " & CmdOperator & CmdValue

                        Case "/4"
                            '   Ignore /4 statement
                            dwPromptOps = dwPromptOps & " " & CmdOperator & CmdValue

                        Case "/6"
                            'this sets a different JobId for the Job Manager to use.
                            If g_JobIdForJob <> Nothing Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator) & vbCrLf)
                            Else
                                Try
                                    g_JobIdForJob = New Guid(CmdValue)
                                Catch ex As Exception
                                    sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_JobIdInvalid), CmdValue) & vbCrLf)
                                End Try
                            End If

                        Case "/7"
                            If g_DBGuid <> Nothing Then
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_CmdParameterUsedTwice), CmdOperator) & vbCrLf)
                            Else
                                Try
                                    g_DBGuid = New Guid(CmdValue)
                                Catch ex As Exception
                                    sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_DBGuidInvalid), CmdValue) & vbCrLf)
                                End Try
                            End If

                        Case "/X"
                            ' /XP only sets g_FromPreview; /XT is remembered so it can be
                            ' forwarded in the start command.
                            If UCase(CmdValue) = "P" Then
                                'Arguments for launching Client and Server from Preview Wizard
                                g_FromPreview = True
                            ElseIf UCase(CmdValue) = "T" Then
                                CmdSkipPreview = True
                            Else
                                sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_InvalidCmdOperatorValue), CmdOperator, CmdValue))
                                sbMsg.Append(vbCrLf)
                            End If

                        Case "/Z"
                            'This will set the locale/specific culture for the UI
                            Try
                                ' An unknown culture name throws from the CultureInfo constructor
                                ' and is caught. The error text is appended without a line break,
                                ' unlike most other messages.
                                Dim dummyCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(CmdValue)
                                System.Threading.Thread.CurrentThread.CurrentUICulture = dummyCulture

                            Catch ex As Exception

                                sbMsg.AppendFormat(SPI_Msg(MsgKey.Msg_SS_InvalidCulture), CmdValue)
                                sbMsg.Append(SPIException.MELRADEX_ExceptionMessage(ex))
                            End Try
                        Case "/B"
                            Try
                                ' The value is a binding option limited to 0, 1 or 2.
                                ' Integer.Parse throws for text such as "x", which lands in the
                                ' inner Catch. For example "/B2" stores 2, while "/B7" adds an
                                ' invalid-port error.
                                Dim bindingOption As Integer = Integer.Parse(CmdValue)
                                If bindingOption = 0 OrElse
                                   bindingOption = 1 OrElse
                                   bindingOption = 2 Then
                                    CmdListenerPort = bindingOption
                                Else
                                    sbMsg.AppendFormat(SPI_Msg(MsgKey.Msg_SS_InvalidListenerPort), CmdValue)
                                End If

                            Catch ex As Exception
                                sbMsg.AppendFormat(SPI_Msg(MsgKey.Msg_SS_BindingTypeParseFailure), CmdValue)
                                sbMsg.Append(SPIException.MELRADEX_ExceptionMessage(ex))
                            End Try
                        Case "/$"
                            ' Values starting with "*" are stored unchanged; others go through
                            ' SPICrypto.Symmetric.TranslateTo with selector 1, or 2 for /#, inside
                            ' the Using block. Either result is forwarded only when a SQL database
                            ' was named.
                            If CmdValue.StartsWith("*") Then
                                g_Register1 = CmdValue
                            Else
                                Using cSPILicense As New SPILicenseLib4.SPILicense(cSPI)
                                    g_Register1 = SPICrypto.Symmetric.TranslateTo(CmdValue, 1)
                                End Using
                            End If
                        Case "/#"
                            If CmdValue.StartsWith("*") Then
                                g_Register2 = CmdValue
                            Else
                                Using cSPILicense As New SPILicenseLib4.SPILicense(cSPI)
                                    g_Register2 = SPICrypto.Symmetric.TranslateTo(CmdValue, 2)
                                End Using
                            End If
                        Case Else
                            ' The whole argument, not just the two-character operator, is quoted
                            ' in the error so the user sees what was typed.
                            sbMsg.Append(String.Format(SPI_Msg(MsgKey.Msg_SS_InvalidCmdOperator), CmdArgument))
                            sbMsg.Append(vbCrLf)
                    End Select
                End If
            Loop

            ' All collected errors appear together, and nothing after this runs: no trace is
            ' started and no service is contacted.
            If sbMsg.Length > 0 Then
                '   Errors on command line
                g_WPFThemes.DisplayAlert(sbMsg.ToString)
                Return (False)
            End If

            ' Without /6 a fresh id is made for the job about to be started. With /6 the run is
            ' marked active, which later skips both the job-name requirement and the start-command
            ' build.
            If g_JobIdForJob = Nothing Then
                g_JobIdForJob = Guid.NewGuid()
            Else
                g_ActiveJob = True
            End If

            ' This only clears the flag; the /L check further down runs later and can still set
            ' g_ViaScheduler to True.
            If g_FromPreview = True Then
                g_ViaScheduler = False
            End If

            ' Order matters: the options folder is applied first and /P then overrides it, and the
            ' options trace flag is added to the command-line one. For example, an options folder
            ' C:\A plus "/PC:\B" logs to "C:\B\". Tracing starts only after both, so the log opens
            ' in the final folder.
            If Len(cSyncCommon.OptUITraceFolder) > 0 Then
                cSPI.cSPILog.LogFolder = cSyncCommon.OptUITraceFolder
            End If

            If cSyncCommon.OptTraceUserInterface Then
                traceUserInterface = True
            End If

            If Len(LogFolder) > 0 Then
                cSPI.cSPILog.LogFolder = cSPI.MELRADEX_BackslashAtEnd(LogFolder, "\")
            End If

            ' A normal trace wins when both trace modes are requested, and otherwise logging is
            ' stopped explicitly. The saved full command line is written only in the normal-trace
            ' case.
            If traceUserInterface Then
                cSPI.cSPILog.LogStart(True, True)
                cSPI.cSPILog.InsertMsg("CmdOperands = " & CmdOperandsSave, True)

            ElseIf traceDebugUserInterface Then
                cSPI.cSPILog.LogStart(True, True, 1000)

            Else
                cSPI.cSPILog.LogStop()

            End If

            ' /L routes the job through the scheduler only for a new job; with /6 the server name
            ' does not change this flag.
            If Len(SchedulerServer) > 0 AndAlso Not g_ActiveJob Then
                'If there is a scheduler server name, the job is launched through the scheduler
                g_ViaScheduler = True
            End If

            ' For a new job the accepted switches are written back out as a start command, and at
            ' least one job name is required.
            If g_ActiveJob = False Then
                If Len(JobName) = 0 AndAlso
                    Len(SyncName) = 0 AndAlso
                    Len(SchedName) = 0 Then
                    g_WPFThemes.DisplayAlert("The job to start was not identified by a Job, Schedule, or Real-Time Monitor name. ")
                    Return (False)
                End If

                Dim strBuf As System.Text.StringBuilder
                ' strBuf points to the same global StringBuilder, so each append changes
                ' g_StartCmdOperands directly. It is not cleared, so any earlier content stays in
                ' front.
                strBuf = g_StartCmdOperands

                ' The parse-time conflict check lets at most one branch apply. With SQL, the
                ' server and authentication switches are always written, even when empty, e.g.
                ' /I"" /H"" /D"Sync".
                If Len(JetPath) > 0 Then
                    strBuf.Append(" /J""")
                    strBuf.Append(JetPath)
                    strBuf.Append("""")
                ElseIf Len(SQLDBName) > 0 Then
                    strBuf.AppendFormat(" /I""{0}"" /H""{1}"" /D""{2}"" ", SQLDBServerName, SQLAuthentication, SQLDBName)
                    If Not String.IsNullOrEmpty(g_Register1) Then
                        strBuf.AppendFormat(" /$""{0}"" ", g_Register1)
                    End If
                    If Not String.IsNullOrEmpty(g_Register2) Then
                        strBuf.AppendFormat(" /#""{0}"" ", g_Register2)
                    End If
                End If
                If CmdSkipPreview Then
                    strBuf.Append(" /XT")
                End If
                ' Embedded quotes are doubled inside the quoted value, so a job named ab"c is
                ' written as /R"ab""c". At most one of the three names can be set here.
                If Len(JobName) > 0 Then
                    strBuf.Append(" /R""" & Replace(JobName, """", """""") & """")
                ElseIf Len(SyncName) > 0 Then
                    strBuf.Append(" /S""" & Replace(SyncName, """", """""") & """")
                ElseIf Len(SchedName) > 0 Then
                    strBuf.Append(" /M""" & Replace(SchedName, """", """""") & """")

                End If

                If CmdListenerPort <> -1 Then
                    strBuf.AppendFormat(" /B{0} ", CmdListenerPort)
                End If
                If Len(dwPromptOps) > 0 Then
                    strBuf.Append(dwPromptOps)
                End If

                strBuf.AppendFormat(" /C""{0}""", DorleTra.MachineName.LocalMachine.ComputerName)

                strBuf.AppendFormat(" /U""{0}""", System.Environment.UserDomainName & "\" & System.Environment.UserName)

                If Len(Narrative) > 0 Then
                    strBuf.AppendFormat(" /N""{0}""", Replace(Narrative, """", """"""))
                End If

                strBuf.AppendFormat(" /6{0}", g_JobIdForJob.ToString())
            End If

            ' The service set is built on the configuration created in AppInit, after tracing has
            ' been set up, so its activity can be logged.
            Globals.ServiceSet = New ComServiceSet(cSPI, clsSPIComConfig)

            ' Scheduler routing needs /5 binding data and fails without it. /9 falls back to the
            ' /L server name, so "/Lsrv" with /5 but no /9 uses client "srv".
            If g_ViaScheduler Then
                If Len(SchedulerTransfer) = 0 Then
                    'User didn't pass schedulers binding connection info
                    g_WPFThemes.DisplayAlert(String.Format("The connection information for the Scheduler Service on '{0}' was not passed. ", SchedulerServer) & "The job cannot be started. ")
                    Return (False)
                End If
                If Len(SchedulerClient) = 0 Then
                    SchedulerClient = SchedulerServer
                End If
            End If

            ' If any of /5, /8 or /9 is missing, the local service item is used; only all three
            ' together describe a remote service. /8 has no default, so scheduler routing without
            ' /8 still ends on the local service.
            If Len(SchedulerTransfer) = 0 OrElse Len(SchedulerSecurity) = 0 OrElse Len(SchedulerClient) = 0 Then
                Globals.StatusServer = Globals.ServiceSet.LocalServiceItem
            Else
                Dim binding As String = SchedulerTransfer
                ' The /5 value is split on "!" into binding type, encryption, port and endpoint;
                ' "1!0!9000!host" gives type 1, encryption 0 and port 9000. Fewer than four
                ' fields, or a non-numeric field, throws and becomes one alert.
                Dim parts As String() = binding.Split("!"c)

                Dim errorMessage As String = ""
                Dim bindingType As MFTEnums.BindingTypes
                Dim encryption As MFTEnums.EncryptionTypes
                Dim port As Integer
                Dim endpoint As String
                Try
                    bindingType = CInt(parts(0))
                    encryption = CInt(parts(1))
                    port = CInt(parts(2))
                    endpoint = parts(3)
                Catch ex As Exception
                    SPI_AssertErrAttach(ex)
                    errorMessage = SPI_Msg(MsgKey.Msg_SS_BadBindingData) & SchedulerTransfer
                End Try

                If Len(errorMessage) > 0 Then
                    g_WPFThemes.DisplayAlert(errorMessage & "The job cannot be started. ")
                    Return (False)
                End If

                ' The configuration is first found or created under the /8 value with the /9
                ' client and the parsed binding. The service item is then found or created under
                ' that same /8 value.
                Globals.ServiceSet.clsSPIComConfig.FindOrCreateServiceConfig(SchedulerSecurity,
                                                                        SchedulerClient,
                                                                        MFTEnums.AgentConfig_Flags.None,
                                                                        bindingType,
                                                                        encryption,
                                                                        port,
                                                                        MFTEnums.Server_ServiceConfigsFlags.None)

                Globals.StatusServer = Globals.ServiceSet.FindOrCreateServiceItem(SchedulerSecurity, "", MFTEnums.AgentConfig_Flags.Client)
            End If

            Dim statusError As SPIException = Nothing

            ' On failure the returned exception supplies the text. When it mentions
            ' EndpointNotFoundException, it is split on line breaks and the second non-empty line
            ' is shown after a no-such-agent message naming the server.
            If Not Globals.StatusServer.StatusConnectToService(statusError) Then
                Dim message As String = statusError.Message

                If statusError.Message.Contains("EndpointNotFoundException") Then
                    Dim parts As String() = statusError.Message.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' CEP0000788
                    message = String.Format(SPI_Msg(MsgKey.Msg_SS_NoSuchAgent), Globals.StatusServer.DisplayName()) & SPI_Msg(MsgKey.Msg_SS_BadEndpointOrInvalidDet2) & vbCrLf & vbCrLf & parts(1)
                Else
                    message = statusError.Message
                End If

                g_WPFThemes.DisplayAlert(message)
                Return False
            End If

            Return True

        Catch ex As Exception
            ' Any unexpected exception is reported through DebugNotify, and execution falls
            ' through to the default False, which AppInit then logs as an invalid command line.
            SPI_AssertErrAttach(ex)
            g_WPFThemes.DebugNotify(New SPIException(cSPI, ex))

        Finally
            cSPI.SPI_RoutinePop(RoutineId)
        End Try
    End Function

End Class
