Option Explicit On 
Imports System.Threading ' ThreadStart
Imports System.IO ' FileStream
Imports SPICommonLib ' USE System.Reflection when dynamically loading dll 
Imports System.Windows.Forms ' Msgbox()
Imports System.Xml ' XmlTextReader
Imports System.Runtime.InteropServices ' CoTaskMem
Imports System.Transactions

Namespace SyncFilesRoot
Module SPIMsgManager

    Private m_cSPI As SPICommonLib.SPICommon

    Friend Property [cSPI]() As SPICommonLib.SPICommon
        Get
            ' The default instance is created on first read and announced with a message box and
            ' stack trace. Callers that must not trigger it check IsSPICommonInitialized.
            If m_cSPI Is Nothing Then
                m_cSPI = New SPICommonLib.SPICommon("SPI", 0, SPI_ProductVersion, SPI_AssemblyVersion, False, 0) ' Set up a default common class.
                m_cSPI.SPIMsgBox("Default instance of SPICommon created. " & vbCrLf & Environment.StackTrace, MsgBoxStyle.OkOnly, "", MsgBoxResult.Cancel)
            End If
            Return m_cSPI
        End Get
        Set(ByVal Value As SPICommonLib.SPICommon)
            ' Nothing is always accepted and clears the instance. A first instance is always
            ' accepted. Any other replacement is refused, and the current instance is kept.
            If (Value Is Nothing) OrElse (m_cSPI Is Nothing) Then
                m_cSPI = Value
            ElseIf Value Is m_cSPI Then
                ' Do nothing.
            Else
                m_cSPI.SPIMsgBox(String.Format("Attempt to change instance of SPICommon from Instance={0} to {1} ignored. ", m_cSPI.AssemblyVersion, Value.AssemblyVersion) & vbCrLf & Environment.StackTrace, MsgBoxStyle.OkOnly, "", MsgBoxResult.Cancel)
            End If
        End Set
    End Property

    Friend ReadOnly Property [IsSPICommonInitialized]() As Boolean
        Get
            Return (Not m_cSPI Is Nothing)
        End Get
    End Property

    Private m_TextResourceMgr As System.Resources.ResourceManager
    Private m_LockTextResourceMgr As Object = New Object ' For locking
    Friend ReadOnly Property TextResourceMgr(Optional ByVal ForceInit As Boolean = False) As System.Resources.ResourceManager
        Get
            Static Initialized As Boolean
            SyncLock m_LockTextResourceMgr
                If Initialized Then
                    If ForceInit Then
                        m_TextResourceMgr = Nothing
                    Else
                        Return m_TextResourceMgr
                    End If
                End If
                ' Initialized must be set before the probe below, because the probe calls SPI_Msg,
                ' which reads this property again and must return at the early exit instead of
                ' rescanning. After the first call the scan never runs again, even if nothing
                ' matched, unless ForceInit is passed.
                Initialized = True
                If m_TextResourceMgr Is Nothing Then
                    Dim PossibleName As String
                    Dim ManifestResources As String() = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames()
                    For Each PossibleName In ManifestResources
                        ' SureSync.SyncObj.resources 
                        ' SureSync.AsyncMsgs.resources 
                        ' SPIAgentSet.SPIAgentSet.resources 
                        If PossibleName.ToLower.EndsWith(".spitext.resources") Then
                            ' ResourceManager wants the base name, so the 10 characters of
                            ' ".resources" are cut off, e.g. "App.SPIText.resources" becomes
                            ' "App.SPIText".
                            m_TextResourceMgr = New System.Resources.ResourceManager(PossibleName.Substring(0, PossibleName.Length - 10), System.Reflection.Assembly.GetExecutingAssembly)
                            Exit For
                        End If
                    Next
                End If
            End SyncLock
            ' This is reached only on the initializing call. If no resource matched, the lookup
            ' inside SPI_Msg fails and is reported through SPI_AssertErrAttach.
            Dim TestMsg As String = SPI_Msg("xlxll") ' Check for successful resource load. We chose an undefined string because the defined strings used to be defined one in each assembly.
            Return m_TextResourceMgr
        End Get
    End Property

    Friend Property SPI_MsgEnabled() As Boolean
        Get
            ' Reading this may run the resource scan. With no resource manager it stays False
            ' until it is set again.
            If TextResourceMgr() Is Nothing Then
                m_SPI_MsgEnabled = False
            End If
            Return m_SPI_MsgEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_SPI_MsgEnabled = Value
        End Set
    End Property
    Private m_SPI_MsgEnabled As Boolean

    Private m_EnglishCultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
    Friend Function SPI_Msg(ByVal Key As String) As String

        Try
            Dim Msg As String = TextResourceMgr.GetString(Key)
            If Msg Is Nothing Then
                Return ("Undefined Msg: " & Key)
            End If

            ' Names are compared exactly, so any culture other than en-US, including other English
            ' ones, causes the English text to be logged.
            If Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
                ' Log the non-English Message value.
                If [IsSPICommonInitialized] AndAlso m_cSPI.cSPILog.LogIsActive Then
                    m_cSPI.cSPILog.InsertMsg("SPI_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
                End If
            End If
            Return Msg
        Catch ex As System.Resources.MissingManifestResourceException
            ' A missing resource disables messages for later callers. Any other exception is only
            ' reported.
            SPI_AssertErrAttach(ex)
            SPI_MsgEnabled = False
            Return ("Undefined Msg: " & Key)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Return ("Undefined Msg: " & Key)
        End Try

    End Function

    ''' <summary>
    ''' The lookup and the English comparison use the given culture instead of CurrentUICulture.
    ''' </summary>
    Friend Function SPI_Msg(ByVal Key As String, ByVal CultureInfo As System.Globalization.CultureInfo) As String

        Try
            Dim Msg As String = TextResourceMgr.GetString(Key, CultureInfo)
            If Msg Is Nothing Then
                Return ("Undefined Msg: " & Key)
            End If

            If CultureInfo.Name <> m_EnglishCultureInfo.Name Then
                ' Log the non-English Message value.
                If [IsSPICommonInitialized] AndAlso m_cSPI.cSPILog.LogIsActive Then
                    m_cSPI.cSPILog.InsertMsg("SPI_Msg " & Key & "=" & TextResourceMgr.GetString(Key, m_EnglishCultureInfo), True, True)
                End If
            End If
            Return Msg

        Catch ex As System.Resources.MissingManifestResourceException
            SPI_AssertErrAttach(ex)
            SPI_MsgEnabled = False
            Return ("Undefined Msg: " & Key)
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Return ("Undefined Msg: " & Key)
        End Try

    End Function

    ''' <summary>Retrieves if available message from AsyncMsgs.resource for the current culture or Undefined Msg.
    ''' If ____ options are used and there is a problem processing them, the exceptions message will be added as an event, and it is recommended to log it.</summary>
    ''' <param name="MsgNumber">A unique number that identifies the message.</param>
    ''' <param name="Inserts">Used by new code to convert {#} to inserted strings. If no inserts exist, the inserted strings are appended to the return string. Also used to log message in English if CultureInfo was not English.</param>
    Friend Function SPI_Msg(ByVal MsgNumber As Integer, ByVal ParamArray Inserts() As String) As String
        ' EnglishMsg stays empty when the UI culture is en-US or the message is undefined. The
        ' Finally block logs only a non-empty value, whichever path exits.
        Dim EnglishMsg As String = ""
        Dim Msg As String = ""
        Try
            Msg = TextResourceMgr.GetString(MsgNumber.ToString())
            If Msg Is Nothing Then
                Msg = "Undefined Msg: " & MsgNumber.ToString()
            ElseIf Globalization.CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
                ' Put the Message value in the event log.
                EnglishMsg = "SPI_Msg " & MsgNumber.ToString() & "=" & TextResourceMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo)
            End If
            ' Text containing a brace is treated as a format string. Otherwise the inserts are
            ' appended, so "Copied" with "a" and "b" gives "Copied a b". The same applies to the
            ' "Undefined Msg" text.
            If Inserts.Length > 0 Then
                If Msg.IndexOf("{"c) >= 0 Then
                    Msg = String.Format(Msg, Inserts)
                    ' If this Format throws, Msg has already been formatted, and the fallback
                    ' below works on both strings.
                    If Len(EnglishMsg) > 0 Then EnglishMsg = String.Format(EnglishMsg, Inserts)
                Else
                    Msg &= " " & Join(Inserts, " ")
                    If Len(EnglishMsg) > 0 Then EnglishMsg &= " " & Join(Inserts, " ")
                End If
            End If
            Return Msg
        Catch ex As System.FormatException
            Dim FormattedMsg As String
            Dim LoopIdx As Integer = 0
            Dim ReplacementMsg As String = ""
            Dim EnglishReplacementMsg As String = ""
            For Each Insert As String In Inserts
                FormattedMsg = Replace(Msg, "{" & LoopIdx & "}", Insert)
                If FormattedMsg = Msg Then
                    ReplacementMsg &= " " & Insert
                Else
                    Msg = FormattedMsg
                End If

                If Len(EnglishMsg) > 0 Then
                    FormattedMsg = Replace(EnglishMsg, "{" & LoopIdx & "}", Insert)
                    If FormattedMsg = EnglishMsg Then
                        EnglishReplacementMsg &= " " & Insert
                    Else
                        EnglishMsg = FormattedMsg
                    End If
                End If

                LoopIdx += 1
            Next
            Msg &= ReplacementMsg
            If Len(EnglishMsg) > 0 Then EnglishMsg &= EnglishReplacementMsg

            Return Msg
        Catch ex As System.Resources.MissingManifestResourceException
            SPI_AssertErrAttach(ex)
            SPI_MsgEnabled = False
            Return ("Undefined Msg: " & MsgNumber.ToString())
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Return ("Undefined Msg: " & MsgNumber.ToString())
        Finally
            If Len(EnglishMsg) > 0 Then
                If [IsSPICommonInitialized] AndAlso [cSPI].cSPILog.LogIsActive Then
                    [cSPI].cSPILog.InsertMsg(EnglishMsg, True, True)
                End If
            End If

        End Try
    End Function

    ' If any public third-party signature changes, update the Token to match the change.
    Friend Function SPI_MsgToken(ByVal Token As Long, Optional ByVal RaiseError As Boolean = True) As Boolean

        ' The Token is determined by running the Identity program against this assembly in one of the bin\Debug or bin\Release folders once finished. 
        ' Carefully inspect the results. There may be more than will show up in the tool or the API. 
        ' Dynamic scripts can make reflection calls using CallByName or reflection using interface type Variants to hide calls from the Identity tool.
        Dim calcCodeVal As Long

        ' An unsigned assembly has an empty token, so the loop below throws an index exception
        ' before any comparison.
        Dim PublicKeyToken() As Byte = System.Reflection.Assembly.GetExecutingAssembly.GetName().GetPublicKeyToken

        ' Get the actual key.
        For ndx As Integer = 0 To 7
            ' This packs the 8 token bytes into one Long with the first byte most significant.
            ' Bytes 01 02 03 04 05 06 07 08 give &H0102030405060708. A first byte of &H80 or more
            ' makes the result negative, and Token must match that.
            calcCodeVal = calcCodeVal << 8
            calcCodeVal = calcCodeVal Or PublicKeyToken(ndx)
        Next

        If calcCodeVal <> Token Then
            If RaiseError Then
                Throw New ApplicationException("Assembly has invalid signature. ")
            Else
                Return False
            End If
        Else
            ' On a match this can still throw, so a True return also means no referenced assembly
            ' is listed for skipped verification.
            TrapSkipVerifications()
            Return True
        End If

    End Function

    Private Sub TrapSkipVerifications()
        ' Look for loading of assemblies from the cache..

        Dim Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\StrongName\Verification", False)
        If Key Is Nothing Then
            Exit Sub
        ElseIf Key.SubKeyCount = 0 Then
            Key.Close()
            Exit Sub
        End If

        Dim SkipVerificationAssembly As New Collections.ArrayList
        For Each keyInstance As String In Key.GetSubKeyNames
            ' Subkey names have the form "Name,Token". Only the part before the first comma is
            ' kept, and it is compared case-sensitively with each referenced assembly name.
            SkipVerificationAssembly.Add(keyInstance.Split(","c)(0))
        Next
        Key.Close()

        Dim ReferencedAssemblies() As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetReferencedAssemblies

        For Each Referenced As System.Reflection.AssemblyName In ReferencedAssemblies
            If SkipVerificationAssembly.Contains(Referenced.Name) Then
                Throw New ApplicationException("Skip verification is not allowed on dependent assemblies. ")
            End If
        Next

    End Sub

    Friend Function SPI_ProductVersion() As String
        Try
            'Uses version in Properties, Assembly info
            SPI_ProductVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductVersion
        Catch ex As Exception
            ' The error is attached only when a SPICommon already exists. Going through cSPI here
            ' could start building the default instance, whose constructor calls this function
            ' again.
            If [IsSPICommonInitialized] Then cSPI.SPI_ErrAttach(0, "", True, False, -1, False, 0, 0, ex, "")
            SPI_ProductVersion = SPI_Msg(112) ' ("No Version Available")
        End Try
        Return SPI_ProductVersion
    End Function

    Friend Function SPI_AssemblyVersion() As String
        Try
            'Uses version in Properties, Assembly info
            SPI_AssemblyVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
        Catch ex As Exception
            ' Guarded for the same reason as SPI_ProductVersion, since the default SPICommon is
            ' built from this value too.
            If [IsSPICommonInitialized] Then cSPI.SPI_ErrAttach(0, "", True, False, -1, False, 0, 0, ex, "")
            SPI_AssemblyVersion = SPI_Msg(112) ' ("No Version Available")
        End Try
        Return SPI_AssemblyVersion
    End Function


    ''' <summary>FOR DEVELOPER ASSERTIONS. Attaches an exception to thread exceptions with the Desc as the message. Routine name and line # calling this function is captured in the exception.</summary>
    ''' <param name="Exception">The exception that occurred.</param>
    ''' <param name="Desc">An optional message to be returned for the exception instead of the exception message.
    ''' If desc is not specified, the exceptions message is used. This parameter is used to better clarify the exception message.</param>
    ''' <param name="Suffix">An optional string that is displayed in the Msgbox below the Desc. This parameter is used to
    ''' provide additional information potentially of use to the developer.</param>
    Friend Sub SPI_AssertErrAttach(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "")

        ' This goes through cSPI, so it creates the default SPICommon if none exists yet.
        cSPI.SPI_ErrAttach(0, Desc, True, False, -1, False, 0, 0, Exception, Suffix)

        If cSPI.SPI_ThreadException.ErrNumber <> 0 Then
            ' Breaks in debug builds only when the attach left a nonzero error number.
            Debug.Assert(False)
        End If

    End Sub

    ''' <summary>FOR DEVELOPER ASSERTIONS ONLY. Attaches an exception to thread exceptions with the Desc as the message. Routine name and line # calling this function is captured
    ''' in the exception.</summary>
    ''' <param name="Exception">The exception that occurred.</param>
    ''' <param name="Desc">An optional message to be returned for the exception instead of the exception message.
    ''' If desc is not specified, the exceptions message is used. This parameter is used to better clarify the exception message.</param>
    ''' <param name="Suffix">An optional string that is displayed in the Msgbox below the Desc. This parameter is used to
    ''' provide additional information potentially of use to the developer.</param>
    ''' <param name="OptIcon">A MsgBoxStyle value that adds an icon to the message box. Default is Critical. See the description section for
    ''' more information on using this parameter.</param>
    ''' <remarks>DESCRIPTION:This routine is primarily used in error handlers to determine the location of the error condition. Throws the exception and uses the exception data
    ''' to determine what caused the exception. If the exception was not detected in the developers code then the details of the exception are displayed in a message box
    ''' along with the callers, routine name, and line #, and a stack trace of the error. This allows developers to re-trace the steps used to generate the exception. A
    ''' message box appears providing the location of where the error condition is raised.</remarks>
    ''' <example>Imports SPICommonLib
    '''Module Test1
    '''    Sub Main(ByVal args As String())
    '''        Dim clsSPICommon As SPICommon, clsSPIFiler As SPIFiler
    '''        clsSPICommon = New SPICommon(args, App.LogFileName(), , , True)
    '''         Try
    '''            clsSPIFiler = New SPIFiler(ipSPICommon:=clsSPICommon) 
    '''        Catch ex As Exception
    '''            If clsSPICommon.Name IsNot Nothing Then
    '''                clsSPICommon.SPI_AssertNotify(Exception:=ex, Desc:="Opening SPIFiler", Suffix:="Aborting Application.")
    '''            End If
    '''            Exit Sub
    '''         End Try
    ''' End Sub
    ''' End Module</example>
    Friend Sub SPI_AssertNotify(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)

        cSPI.SPI_ErrAttach(0, Desc, True, False, -1, False, 0, 0, Exception, Suffix)

        If cSPI.SPI_ThreadException.ErrNumber <> 0 Then
            Debug.Assert(False)
        End If

        ' Shows the notification only after the exception is attached, using OptIcon.
        cSPI.SPI_DebugNotify("", OptIcon, False)

    End Sub

    Friend WriteOnly Property DefaultTransactionTimeout() As System.TimeSpan
        Set(ByVal value As System.TimeSpan)
            ' Used to adjust timeout in test programs.
            m_DefaultTransactionTimeout = value
        End Set
    End Property
    Private m_DefaultTransactionTimeout As TimeSpan

    Public ReadOnly Property AppPath() As String
        Get
            ' Reading cSPI here may create the default SPICommon.
            Return AppPath(cSPI)
        End Get
    End Property

    Public ReadOnly Property AppPath(ByVal clsSPI As SPICommonLib.SPICommon) As String
        Get
            ' The cache is shared by all callers, so the first clsSPI passed decides the path. An
            ' empty result is requested again on the next call.
            Static CachedAppPath As String
            If Len(CachedAppPath) = 0 Then
                CachedAppPath = clsSPI.SPI_GetAppPath(True)
                ' In DebugMode the path is replaced by a fixed development folder chosen by
                ' product id, or by the current directory for other products.
                If clsSPI.DebugMode Then
                    Select Case clsSPI.SPI_ProductId
                        Case SPICommonLib.SPICommon.ProductIds.TimeSync, SPICommonLib.SPICommon.ProductIds.TimeSyncWindowsService
                            CachedAppPath = "c:\SourceSafe\SyncLockStatus\NextRelease\"
                        Case SPICommonLib.SPICommon.ProductIds.SPIAgents, SPICommonLib.SPICommon.ProductIds.Documentor, SPICommonLib.SPICommon.ProductIds.SPIAdHoc, SPICommonLib.SPICommon.ProductIds.SPIVUTE
                            CachedAppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
                        Case Else
                            If Directory.GetCurrentDirectory.Contains("SureSync 7") Then
                                CachedAppPath = "c:\SourceSafe\SureSync 7\NextRelease\"
                            Else
                                CachedAppPath = "c:\SourceSafe\SureSync 6\NextRelease\"
                            End If
                    End Select
                End If
            End If
            Return CachedAppPath
        End Get
    End Property

End Module
End Namespace
