Imports System.Globalization
Imports DorleTra

Namespace Global

''' <summary>
''' The process-wide common instance and the message, signature and assertion routines around it.
''' The older version of these routines is 009's SPIMsgManager (SPI names); they behave the same.
''' </summary>
Public Module MELRADEXCommonSource

    ''' <summary>
    ''' The process-wide MELRADEXCommon. MFTEnums.SetMELRADEXCommon and the MELRADEXCommon constructor
    ''' assign it; a later assignment replaces it for every reader.
    ''' </summary>
    Public cMELRADEX As MELRADEXCommon

    Public ReadOnly Property IsMELRADEXCommonInitialized() As Boolean
        Get
            Return cMELRADEX IsNot Nothing
        End Get
    End Property

    Private m_TextResourceMgr As System.Resources.ResourceManager
    Private m_TextResourceMgrInitialized As Boolean
    Private ReadOnly m_LockTextResourceMgr As New Object

    ''' <summary>
    ''' The message texts: the assembly's embedded "*text.resources", looked for once. Nothing when
    ''' the assembly carries none.
    ''' </summary>
    Private ReadOnly Property TextResourceMgr() As System.Resources.ResourceManager
        Get
            SyncLock m_LockTextResourceMgr
                If Not m_TextResourceMgrInitialized Then
                    m_TextResourceMgrInitialized = True
                    Dim Asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
                    For Each PossibleName As String In Asm.GetManifestResourceNames()
                        If PossibleName.ToLower.EndsWith("text.resources") Then
                            m_TextResourceMgr = New System.Resources.ResourceManager(PossibleName.Substring(0, PossibleName.Length - 10), Asm)
                            Exit For
                        End If
                    Next
                End If
                Return m_TextResourceMgr
            End SyncLock
        End Get
    End Property

    ''' <summary>(Re)reads the message texts; True when there are any.</summary>
    Friend Function InitMsgs() As Boolean
        SyncLock m_LockTextResourceMgr
            m_TextResourceMgrInitialized = False
            m_TextResourceMgr = Nothing
        End SyncLock
        Return TextResourceMgr IsNot Nothing
    End Function

    Private m_MELRADEX_MsgEnabled As Boolean
    ''' <summary>False, whatever was set, while there are no message texts.</summary>
    Public Property MELRADEX_MsgEnabled() As Boolean
        Get
            If TextResourceMgr Is Nothing Then m_MELRADEX_MsgEnabled = False
            Return m_MELRADEX_MsgEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_MELRADEX_MsgEnabled = Value
        End Set
    End Property

    Private ReadOnly m_EnglishCultureInfo As New CultureInfo("en-US")

    ''' <summary>
    ''' Message text by number for the current UI culture, or "Undefined Msg: N". Text containing a
    ''' brace is a format string for the inserts; otherwise the inserts are appended, one space
    ''' before each. Outside en-US the English text goes to the log.
    ''' </summary>
    Public Function MELRADEX_Msg(ByVal MsgNumber As Integer, ByVal ParamArray Inserts() As String) As String
        Dim EnglishMsg As String = ""
        Dim Msg As String = ""
        Try
            Msg = If(TextResourceMgr Is Nothing, Nothing, TextResourceMgr.GetString(MsgNumber.ToString()))
            If Msg Is Nothing Then
                Msg = "Undefined Msg: " & MsgNumber.ToString()
            ElseIf CultureInfo.CurrentUICulture.Name <> m_EnglishCultureInfo.Name Then
                EnglishMsg = "MELRADEX_Msg " & MsgNumber.ToString() & "=" & TextResourceMgr.GetString(MsgNumber.ToString(), m_EnglishCultureInfo)
            End If
            If Inserts IsNot Nothing AndAlso Inserts.Length > 0 Then
                If Msg.IndexOf("{"c) >= 0 Then
                    Msg = String.Format(Msg, Inserts)
                    If Len(EnglishMsg) > 0 Then EnglishMsg = String.Format(EnglishMsg, Inserts)
                Else
                    Msg &= " " & Join(Inserts, " ")
                    If Len(EnglishMsg) > 0 Then EnglishMsg &= " " & Join(Inserts, " ")
                End If
            End If
            Return Msg
        Catch ex As FormatException
            ' Replace the placeholders that can be replaced; the other inserts are appended.
            Dim ReplacementMsg As String = ""
            Dim EnglishReplacementMsg As String = ""
            Dim LoopIdx As Integer = 0
            For Each Insert As String In Inserts
                Dim FormattedMsg As String = Replace(Msg, "{" & LoopIdx & "}", Insert)
                If FormattedMsg = Msg Then ReplacementMsg &= " " & Insert Else Msg = FormattedMsg
                If Len(EnglishMsg) > 0 Then
                    FormattedMsg = Replace(EnglishMsg, "{" & LoopIdx & "}", Insert)
                    If FormattedMsg = EnglishMsg Then EnglishReplacementMsg &= " " & Insert Else EnglishMsg = FormattedMsg
                End If
                LoopIdx += 1
            Next
            Msg &= ReplacementMsg
            If Len(EnglishMsg) > 0 Then EnglishMsg &= EnglishReplacementMsg
            Return Msg
        Catch ex As System.Resources.MissingManifestResourceException
            MELRADEX_AssertErrAttach(ex)
            MELRADEX_MsgEnabled = False
            Return "Undefined Msg: " & MsgNumber.ToString()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Return "Undefined Msg: " & MsgNumber.ToString()
        Finally
            If Len(EnglishMsg) > 0 AndAlso IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(EnglishMsg, True, True)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Compares the executing assembly's public key token, packed first byte highest, with Token.
    ''' A mismatch throws (or returns False when RaiseError is False). An unsigned assembly has an
    ''' empty token, and reading it throws before any comparison.
    ''' </summary>
    Public Function MELRADEX_MsgToken(ByVal Token As Long, Optional ByVal RaiseError As Boolean = True) As Boolean
        Dim calcCodeVal As Long
        Dim PublicKeyToken() As Byte = System.Reflection.Assembly.GetExecutingAssembly.GetName().GetPublicKeyToken
        For ndx As Integer = 0 To 7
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
            TrapSkipVerifications()
            Return True
        End If
    End Function

    ''' <summary>Refuses a referenced assembly that is registered for skipped strong-name verification.</summary>
    Private Sub TrapSkipVerifications()
        Dim Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\StrongName\Verification", False)
        If Key Is Nothing Then Exit Sub
        If Key.SubKeyCount = 0 Then Key.Close() : Exit Sub
        Dim SkipVerificationAssembly As New List(Of String)
        For Each keyInstance As String In Key.GetSubKeyNames
            SkipVerificationAssembly.Add(keyInstance.Split(","c)(0))
        Next
        Key.Close()
        For Each Referenced As System.Reflection.AssemblyName In System.Reflection.Assembly.GetExecutingAssembly.GetReferencedAssemblies
            If SkipVerificationAssembly.Contains(Referenced.Name) Then
                Throw New ApplicationException("Skip verification is not allowed on dependent assemblies. ")
            End If
        Next
    End Sub

    ''' <summary>FOR DEVELOPER ASSERTIONS. Attaches the exception to the thread's error, Desc as its message.</summary>
    Public Sub MELRADEX_AssertErrAttach(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "")
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, 0, 0, Exception, Suffix)
        If cMELRADEX.MELRADEX_ThreadException.ErrNumber <> 0 Then
            Debug.Assert(False)
        End If
    End Sub

    ''' <summary>FOR DEVELOPER ASSERTIONS. Attaches the exception as MELRADEX_AssertErrAttach, then notifies.</summary>
    Public Sub MELRADEX_AssertNotify(ByVal [Exception] As Exception, Optional ByVal [Desc] As String = "", Optional ByVal Suffix As String = "", Optional ByVal OptIcon As MsgBoxStyle = MsgBoxStyle.Critical)
        cMELRADEX.MELRADEX_ErrAttach(0, Desc, True, False, -1, False, 0, 0, Exception, Suffix)
        If cMELRADEX.MELRADEX_ThreadException.ErrNumber <> 0 Then
            Debug.Assert(False)
        End If
        cMELRADEX.MELRADEX_DebugNotify("", OptIcon, False)
    End Sub

    ' Members of cMELRADEX that files importing MELRADEXCommonSource.cMELRADEX use unqualified.
    Public ReadOnly Property cMELRADEXLog() As MELRADEXLog
        Get
            Return cMELRADEX.cMELRADEXLog
        End Get
    End Property

    Public Function MELRADEX_TimerValue() As Double
        Return cMELRADEX.MELRADEX_TimerValue()
    End Function

    Private m_CachedAppPath As String
    ''' <summary>The program's folder, found once.</summary>
    Public ReadOnly Property AppPath() As String
        Get
            If Len(m_CachedAppPath) = 0 Then m_CachedAppPath = cMELRADEX.MELRADEX_GetAppPath(True)
            Return m_CachedAppPath
        End Get
    End Property

End Module

End Namespace
