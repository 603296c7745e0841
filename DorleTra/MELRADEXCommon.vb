' Holds per-instance settings and Win32 helpers shared across the program: registry key paths
' built from the product name and version, error and warning counters with their limits, the
' product family and trace prefix derived from the product id, and application option values.
' Several values are built lazily on first read and cached in backing fields, so what a getter
' returns depends on whether the product id, name and version were set before that first read.
' Setting the terminate flag logs every change through the shared log. The remaining declarations
' expose Win32 calls for time, locale, raw memory copies, account lookup, error text, network
' drives and message-aware waits.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports MELRADEXDataCore
Imports PelneVex
Imports MELRADEXEventLogger
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class MELRADEXCommon
    Implements IDisposable

    Private Const ModuleName As String = "MELRADEXCommon"
    Private m_TrappingUnhandledExceptions As Boolean

    ''' <summary>
    ''' 260 matches the classic Windows MAX_PATH limit, which counts the terminating null character.
    ''' </summary>
    Public Const CMaxPath As Integer = 260
    Public Const CMaxFilePath As Integer = 256

#Region " DateTime Stuff"
    ''' <summary>
    ''' Fills a TIMECAPS with the minimum and maximum multimedia timer periods. NumBytes must be the
    ''' marshaled size of the structure.
    ''' </summary>
    Private Declare Function timeGetDevCaps Lib "Winmm.dll" (ByRef TimeCaps As TIMECAPS, ByVal NumBytes As Integer) As Integer
    ''' <summary>
    ''' The structure's own size field has to be filled in before the call, or the API rejects it.
    ''' </summary>
    Private Declare Auto Function GetVersionEx Lib "Kernel32.dll" Alias "GetVersionEx" (ByRef VerInfo As OSVERSIONINFOEX) As Boolean

    'Purpose:   Various constants associated with dates, times and conversions thereof.
    'Created:   1/27/04
    Public Const DateZero As Date = Nothing

    ''' <summary>
    ''' 1/1/1900 is the earliest value a SQL Server smalldatetime accepts. It also serves as the
    ''' lower bound for MinFileTime.
    ''' </summary>
    Public Const DBDateZero As Date = #1/1/1900#
    Public Const ForeverDate As DateTime = #8/15/2089#
    Public Const DBDateSafeMax As Date = #12/31/2078#   'there was error message when writing 31DEC3099 to SQL database, error said date beyond range of smalldatetime; apparently MS Access has a max date at 12/31/9999, but when exported to SQL it gets turned into a smalldatetime which only supports up to 5/6/2079
    ''' <summary>
    ''' 12/31/9999 is the last day System.DateTime can represent.
    ''' </summary>
    Public Const DBDateMax As Date = #12/31/9999#
    ''' <summary>
    ''' ToFileTime treats the date as local time, converts it to UTC and counts 100-nanosecond ticks
    ''' from 1/1/1601 UTC. The result therefore depends on the machine's time zone when the class is
    ''' first used. It is computed once because the field is Shared ReadOnly.
    ''' </summary>
    Public Shared ReadOnly MinFileTime As Long = DBDateZero.ToFileTime
    ''' <summary>
    ''' Upper counterpart of MinFileTime, converted the same local-to-UTC way. The two fields give a
    ''' FILETIME range that runs from the start of 1900 to the end of 2099.
    ''' </summary>
    Public Shared ReadOnly MaxFileTime As Long = CDate(#12/31/2099#).ToFileTime


#Region " Configure locale ******************************************************"

#Region " Constants "

    Private LocaleLangId As Integer
    Private LocalePrimaryLangId As Integer
    Private LocaleSubLangId As Integer
    Private LocaleTimeSeparator As String
    Private LocaleDecimalSeparator As String
    Private Locale24HrClock As Boolean
    Private Locale1stWeekday As Integer

#End Region

#Region " Variables "

    Private Initialized As Boolean
    'cliDateLocale
    Private fLeadZeros As Boolean
    Private sThousand As String
    Private sCurrency As String
    Private iDigits, iCurrDigits, iNegNumber, iNegCurrency As Integer
#End Region

#End Region

    ''' <summary>
    ''' Return codes of GetTimeZoneInformation. DAYLIGHT means the system is currently in daylight
    ''' time, and INVALID signals that the call failed.
    ''' </summary>
    Private Const TIME_ZONE_ID_INVALID As Integer = -1
    Private Const TIME_ZONE_ID_UNKNOWN As Integer = 0
    Private Const TIME_ZONE_ID_STANDARD As Integer = 1
    Private Const TIME_ZONE_ID_DAYLIGHT As Integer = 2

    ''' <summary>
    ''' Inside this class the name TimeZoneInfo refers to this field, so the framework type of the
    ''' same name must be written with its namespace here.
    ''' </summary>
    Private TimeZoneInfo As TIME_ZONE_INFORMATION
    Private tzDifferential As Integer

#End Region

    ''' <summary>
    ''' ANSI variant: the caller must pass a string already padded to cchData characters, which the
    ''' API overwrites in place. The return value is the number of characters written including the
    ''' null, or 0 on failure.
    ''' </summary>
    Private Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" _
           (ByVal Locale As LocaleDefaultType, ByVal LCType As LocaleTypes, _
           ByVal lpLCData As String, ByVal cchData As Integer) As Integer

    ''' <summary>
    ''' RtlMoveMemory copies correctly even when source and destination overlap. Length is in bytes.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, ByVal Source As IntPtr, ByVal Length As Integer)
    ''' <summary>
    ''' The string is marshaled as UTF-16, so copying n characters needs a Length of 2*n bytes.
    ''' </summary>
    Private Declare Sub CopyMemoryString Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)
    Private Declare Sub ZeroMemory Lib "kernel32" Alias "RtlZeroMemory" (ByVal ptrDest As IntPtr, ByVal NumBytes As Integer)

    ''' <summary>
    ''' Moves the raw 2-byte code unit between a Char and a UShort. Length must be 2 because both
    ''' ends are two bytes wide.
    ''' </summary>
    Private Declare Sub CopyShortFromChar Lib "kernel32" Alias "RtlMoveMemory" (ByRef DestShort As UShort, <MarshalAs(UnmanagedType.U2)> ByRef SourceChar As Char, ByVal Length As Integer)
    Private Declare Sub CopyShortToChar Lib "kernel32" Alias "RtlMoveMemory" (<MarshalAs(UnmanagedType.U2)> ByRef DestChar As Char, ByRef SourceShort As UShort, ByVal Length As Integer)
    ''' <summary>
    ''' The destination is a single Byte, so Length must not exceed 1.
    ''' </summary>
    Private Declare Sub CopyByte Lib "kernel32" Alias "RtlMoveMemory" (ByRef DestinationByte As Byte, ByVal Source As IntPtr, ByVal Length As Integer)


#Region " Public Properties and Methods "

#Region " Data store path properties and methods "
    ''' <summary>
    ''' Relative subkey with no hive. Both product key properties below are built on it.
    ''' </summary>
    Public ReadOnly Property MELRADEXRegBaseKey As String
        Get
            Return "Software\Software Pursuits"
        End Get
    End Property

    Private _ProductRegBaseKey As String
    Public Property ProductRegBaseKey() As String
        Get
            ' Len of Nothing is 0, so an unset or empty value causes the key to be rebuilt from
            ' ProductName on every read until it is non-empty. Assigning "" makes the next read
            ' rebuild it.
            If Len(_ProductRegBaseKey) = 0 Then
                _ProductRegBaseKey = MELRADEXRegBaseKey & "\" & ProductName
            End If
            Return _ProductRegBaseKey
        End Get
        Set(ByVal value As String)
            _ProductRegBaseKey = value
        End Set
    End Property

    Private _ProductRegBaseKeyWithVer As String
    Public Property ProductRegBaseKeyWithVer() As String
        Get
            If Len(_ProductRegBaseKeyWithVer) = 0 Then
                Dim iVer As Integer
                'first exract version num from m_ProductVersion
                Integer.TryParse(m_ProductVersion.Split(New [Char]() {"."c})(0), iVer)
                ' A major version of 0 or an unparsable version yields no numeric suffix, making
                ' the key identical to ProductRegBaseKey's default.
                If iVer = 0 Then
                    _ProductRegBaseKeyWithVer = MELRADEXRegBaseKey & "\" & ProductName
                Else
                    _ProductRegBaseKeyWithVer = MELRADEXRegBaseKey & "\" & ProductName & iVer.ToString
                End If
            End If
            Return _ProductRegBaseKeyWithVer
        End Get
        Set(ByVal value As String)
            _ProductRegBaseKeyWithVer = value
        End Set
    End Property
#End Region

#Region " Error flag and counters accessors "
    Public Property MELRADEX_TerminateProgram() As Boolean
        Get
            Return _MELRADEX_TerminateProgram
        End Get
        Set(ByVal value As Boolean)
            ' Only real changes are stored and logged, so repeating the current value writes
            ' nothing to the log.
            If value <> _MELRADEX_TerminateProgram Then
                _MELRADEX_TerminateProgram = value
                ' Records the new value together with the text from StackTrace(True, 1).
                cMELRADEXLog.InsertMsg(String.Format("MELRADEX_TerminateProgram={0} from {1}", _MELRADEX_TerminateProgram, StackTrace(True, 1)), True, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The counters and their maximums are plain storage. Nothing here compares a count with its
    ''' maximum or clamps either value.
    ''' </summary>
    Private _MELRADEX_ErrorCountCritical As Integer
    Public Property MELRADEX_ErrorCountCritical() As Integer
        Get
            Return _MELRADEX_ErrorCountCritical
        End Get
        Set(ByVal value As Integer)
            _MELRADEX_ErrorCountCritical = value
        End Set
    End Property

    Private _MELRADEX_ErrorCountMaxCritical As Integer
    Public Property MELRADEX_ErrorCountMaxCritical() As Integer
        Get
            Return _MELRADEX_ErrorCountMaxCritical
        End Get
        Set(ByVal value As Integer)
            _MELRADEX_ErrorCountMaxCritical = value
        End Set
    End Property

    Private _MELRADEX_ErrorCountWarnings As Integer
    Public Property MELRADEX_ErrorCountWarnings() As Integer
        Get
            Return _MELRADEX_ErrorCountWarnings
        End Get
        Set(ByVal value As Integer)
            _MELRADEX_ErrorCountWarnings = value
        End Set
    End Property

    Private _MELRADEX_ErrorCountMaxWarnings As Integer
    Public Property MELRADEX_ErrorCountMaxWarnings() As Integer
        Get
            Return _MELRADEX_ErrorCountMaxWarnings
        End Get
        Set(ByVal value As Integer)
            _MELRADEX_ErrorCountMaxWarnings = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to TimeSpan.Zero until assigned.
    ''' </summary>
    Private _MELRADEX_MinimumEstimate As TimeSpan
    Public Property MELRADEX_MinimumEstimate() As System.TimeSpan
        Get
            Return _MELRADEX_MinimumEstimate
        End Get
        Set(ByVal value As System.TimeSpan)
            _MELRADEX_MinimumEstimate = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "" rather than Nothing, so reads return an empty string until a name is assigned.
    ''' </summary>
    Private _MELRADEX_LogEventAppName As String = ""
    Public Property MELRADEX_LogEventAppName() As String
        Get
            Return _MELRADEX_LogEventAppName
        End Get
        Set(ByVal value As String)
            _MELRADEX_LogEventAppName = value
        End Set
    End Property
#End Region

    Public Const MELRADEX_DefaultWrapTraceSize As Integer = 1000
    Private _DebugMode As Boolean
    Public Property DebugMode() As Boolean
        Get
            Return _DebugMode
        End Get
        Set(ByVal value As Boolean)
            _DebugMode = value
        End Set
    End Property



    '***************************************** Product Specific Property support *****************************************************
    '******************************* ProductCategory * MELRADEXProgramId *************************************************************
    Public ReadOnly Property ProductCategory() As ProductCategories
        Get
            ' The category is derived from MELRADEX_ProductId and cached on the first read after
            ' _ProductId leaves NotInitialized. Before that, NotInitialized is returned and
            ' nothing is cached. Because ProductCategoryFromId throws for unmapped ids, this
            ' getter can throw.
            If _ProductCategory = ProductCategories.NotInitialized AndAlso Not _ProductId = ProductIds.NotInitialized Then
                _ProductCategory = ProductCategoryFromId(MELRADEX_ProductId)
            End If
            Return _ProductCategory
        End Get
    End Property

    Public ReadOnly Property IsMFT() As Boolean
        Get
            ' Reading ProductCategory can trigger its lazy lookup and the exception that lookup
            ' raises.
            Return (ProductCategory = ProductCategories.MFTClient OrElse ProductCategory = ProductCategories.MFTServer OrElse ProductCategory = ProductCategories.MFTHub)
        End Get
    End Property

    ''' <summary>
    ''' Collapses each versioned product id into its family. For example, any of the three
    ''' SyncLockStatus ids maps to ProductCategories.SyncLockStatus.
    ''' </summary>
    Public Function ProductCategoryFromId(ByVal Id As ProductIds) As ProductCategories
        Select Case Id
            Case ProductIds.SureSync7, ProductIds.SureSync8, ProductIds.SureSync9 : Return ProductCategories.SureSync
            Case ProductIds.MigratePro, ProductIds.MigratePro7, ProductIds.MigratePro8 : Return ProductCategories.MigratePro
            Case ProductIds.SyncLockStatus7, ProductIds.SyncLockStatus8, ProductIds.SyncLockStatus9 : Return ProductCategories.SyncLockStatus
            Case ProductIds.MELRADEXComService7, ProductIds.MELRADEXComService8, ProductIds.MELRADEXComService9 : Return ProductCategories.MELRADEXComService
            Case ProductIds.SQLProtect7, ProductIds.SQLProtect8, ProductIds.SQLProtect9 : Return ProductCategories.SQLProtect
            Case ProductIds.SyncEndpoint7, ProductIds.SyncEndpoint8, ProductIds.SyncEndpoint9 : Return ProductCategories.SyncEndpoint
            Case ProductIds.MFTServer : Return ProductCategories.MFTServer
            Case ProductIds.MFTClient : Return ProductCategories.MFTClient
            Case ProductIds.MFTHub : Return ProductCategories.MFTHub
            Case ProductIds.MELRADEXSyncWeb : Return ProductCategories.MELRADEXSyncWeb
            Case Else
                ' Any id not listed, NotInitialized included, ends here, with the id's enum name
                ' in the message.
                Throw New ApplicationException(String.Format("Unrecognized ProductId={0}", Id.ToString))
        End Select
    End Function

    Public ReadOnly Property ProductTracePrefix() As String
        Get
            Return ProductTracePrefixFromId(MELRADEX_ProductId)
        End Get
    End Property

    ''' <summary>
    ''' Groups ids by version generation rather than by family: every 8-series id gets "SS8" and
    ''' every 9-series id gets "SS9". Unlisted ids, such as the 7-series and the MigratePro ids,
    ''' return "" instead of throwing, unlike ProductCategoryFromId.
    ''' </summary>
    Public Function ProductTracePrefixFromId(ByVal Id As ProductIds) As String
        Select Case Id
            Case ProductIds.SureSync8, ProductIds.SyncLockStatus8, ProductIds.MELRADEXComService8, ProductIds.SQLProtect8, ProductIds.SyncEndpoint8
                Return "SS8"
            Case ProductIds.SureSync9, ProductIds.SyncLockStatus9, ProductIds.MELRADEXComService9, ProductIds.SQLProtect9, ProductIds.SyncEndpoint9
                Return "SS9"
            Case ProductIds.MFTServer, ProductIds.MFTClient, ProductIds.MFTHub
                Return "MFT"
            Case ProductIds.MELRADEXSyncWeb
                Return "SWeb"
            Case Else
                Return ""
        End Select
    End Function

    Public ReadOnly Property MELRADEXProgramId() As MELRADEXProgramIds
        Get
            Return _MELRADEXProgramId
        End Get
    End Property

    Public Property MELRADEXAppOptions() As MELRADEXAppOption
        Get
            Return _MELRADEXAppOptions
        End Get
        Set(ByVal value As MELRADEXAppOption)
            _MELRADEXAppOptions = value
        End Set
    End Property
    Private _MELRADEXAppOptions As MELRADEXAppOption

    Public Property MELRADEXAppOptionInt1() As Integer
        Get
            Return _MELRADEXAppOptionInt1
        End Get
        Set(ByVal value As Integer)
            _MELRADEXAppOptionInt1 = value
        End Set
    End Property
    Private _MELRADEXAppOptionInt1 As Integer

    Public Property MELRADEXAppOptionInt2() As Integer
        Get
            Return _MELRADEXAppOptionInt2
        End Get
        Set(ByVal value As Integer)
            _MELRADEXAppOptionInt2 = value
        End Set
    End Property
    Private _MELRADEXAppOptionInt2 As Integer
#End Region

#Region " Private Properties and Helper Methods PROPERTIES"

#Region " Private Storage "
    Private m_MELRADEXLog As MELRADEXLog
    Private m_NoUserInterface As Boolean
#End Region

#End Region

    ''' <summary>
    ''' With Alertable True, queued APCs and I/O completion routines run during the sleep. The call
    ''' can then return early with WAIT_IO_COMPLETION instead of 0.
    ''' </summary>
    Private Declare Function SleepEx Lib "Kernel32.dll" (ByVal Milliseconds As Integer, _
                                             ByVal Alertable As Boolean) As Integer

    ''' <summary>
    ''' Returns one of the TIME_ZONE_ID constants above and fills the structure with bias and
    ''' standard/daylight transition rules.
    ''' </summary>
    Private Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Int32

#Region " Public Subs and Functions "

#Region "Initializing Functions "


#End Region


#End Region

#Region " Win API Declarations "

    ''' <summary>
    ''' FormatMessage flags: FROM_SYSTEM looks the code up in the system message table.
    ''' ALLOCATE_BUFFER makes the API allocate the output itself, which must later be released with
    ''' LocalFree. LANG_NEUTRAL with SUBLANG_DEFAULT combine into the user's default language.
    ''' </summary>
    Private Const FORMAT_MESSAGE_ALLOCATE_BUFFER As Integer = 256
    Private Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = 4096
    Private Const LANG_NEUTRAL As Integer = 0
    Private Const SUBLANG_DEFAULT As Integer = 1

    Private Const EVENTLOG_ERROR_TYPE As Integer = 1
    Private Const EVENTLOG_WARNING_TYPE As Integer = 2
    Private Const EVENTLOG_INFORMATION_TYPE As Integer = 4
    Private Const EVENTLOG_AUDIT_SUCCESS As Integer = 8
    Private Const EVENTLOG_AUDIT_FAILURE As Integer = 10
    Public Const MELRADEXEncrypt_OverXC As Integer = 1

    ''' <summary>
    ''' MWMO values go in MsgWaitForMultipleObjectsEx's dwFlags, while the QS values form its
    ''' dwWakeMask.
    ''' </summary>
    Private Const MWMO_WAITALL As Integer = &H1
    Private Const MWMO_ALERTABLE As Integer = &H2
    Private Const MWMO_INPUTAVAILABLE As Integer = &H4
    Private Const QS_KEY As Integer = &H1
    Private Const QS_MOUSEMOVE As Integer = &H2
    Private Const QS_MOUSEBUTTON As Integer = &H4
    Private Const QS_POSTMESSAGE As Integer = &H8
    Private Const QS_TIMER As Integer = &H10
    Private Const QS_PAINT As Integer = &H20
    Private Const QS_SENDMESSAGE As Integer = &H40
    Private Const QS_HOTKEY As Integer = &H80
    Private Const QS_ALLPOSTMESSAGE As Integer = &H100
    Private Const QS_MOUSE As Integer = QS_MOUSEMOVE Or QS_MOUSEBUTTON
    Private Const QS_INPUT As Integer = QS_MOUSE Or QS_KEY
    ''' <summary>
    ''' ORing the listed bits gives &amp;HBF. QS_SENDMESSAGE is left out, so sent messages alone do
    ''' not wake a wait that uses this mask.
    ''' </summary>
    Private Const QS_ALLEVENTS As Integer = QS_INPUT Or QS_POSTMESSAGE Or QS_TIMER Or QS_PAINT Or QS_HOTKEY
    ''' <summary>
    ''' ORing the listed bits gives &amp;HFF. This is QS_ALLEVENTS plus QS_SENDMESSAGE.
    ''' </summary>
    Private Const QS_ALLINPUT As Integer = QS_SENDMESSAGE Or QS_PAINT Or QS_TIMER Or QS_POSTMESSAGE Or QS_MOUSEBUTTON Or QS_MOUSEMOVE Or QS_HOTKEY Or QS_KEY

#End Region

#Region " Window API"

    ''' <summary>
    ''' Usually called twice: first with a null pSid and zero sizes to learn the required byte and
    ''' character counts, then again with buffers of those sizes. peUse receives the SID_NAME_USE
    ''' kind of the account.
    ''' </summary>
    Private Declare Unicode Function LookupAccountName Lib "advapi32.dll" Alias "LookupAccountNameW" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal pSid As IntPtr, ByRef cbSid As Integer, ByVal ReferencedDomainName As System.Text.StringBuilder, ByRef cbReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean

    ''' <summary>
    ''' The API allocates the returned string with LocalAlloc. The caller reads it with
    ''' Marshal.PtrToStringAuto and then releases it through LocalFree below.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Private Shared Function ConvertSidToStringSid(ByVal ptrSID As IntPtr, ByRef ptrSIDString As IntPtr) As Boolean
    End Function

    <DllImport("Kernel32.dll", SetLastError:=True, ExactSpelling:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function LocalFree(ByVal ptrMemory As IntPtr) As Integer
    End Function

    '
    ' Include the ExactSpelling option, which prevents the CLR from adding a W.
    ' to the end of the procedure name.
    Private Declare Unicode Function GetLastError Lib "Kernel32.dll" () As Integer
    '
    ' Declare to return the translation from an error code to a descriptive string
    '    and provide the defintions need for those constants
    Private Declare Auto Function FormatMessageFromHandle Lib "kernel32" _
                        Alias "FormatMessage" _
                       (ByVal dwFlags As Integer, _
                        ByVal lpSource As IntPtr, _
                        ByVal dwMessageId As Integer, _
                        ByVal dwLanguageId As Integer, _
                        ByVal lpBuffer As System.Text.StringBuilder, _
                        ByVal nSize As Integer, _
                        ByRef Arguments As Integer) As Integer

    ''' <summary>
    ''' Resolves a local drive name such as "Z:" to its remote UNC path in an unmanaged buffer whose
    ''' size is given in characters. When the buffer is too small, the call returns ERROR_MORE_DATA
    ''' and sets cbRemoteName to the size needed.
    ''' </summary>
    Private Declare Unicode Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionW" (ByVal lpszLocalName As String, ByVal ptrRemoteName As IntPtr, ByRef cbRemoteName As Integer) As Integer


    ''' <summary>
    ''' Milliseconds since boot. In a signed Integer the value turns negative after about 24.9 days
    ''' (2^31 ms) and wraps after about 49.7 days, so only differences between two readings are
    ''' meaningful.
    ''' </summary>
    Private Declare Function GetTickCount Lib "kernel32" () As Integer
    ''' <summary>
    ''' Elapsed seconds equal the count difference divided by the frequency. For example, 5,000,000
    ''' counts at a frequency of 10,000,000 is 0.5 s. Both calls return nonzero on success.
    ''' </summary>
    Private Declare Function QueryPerformanceCounter Lib "kernel32" (ByRef PerformanceCount As Long) As Integer
    Private Declare Function QueryPerformanceFrequency Lib "kernel32" (ByRef Frequency As Long) As Integer
    ''' <summary>
    ''' Returns WAIT_OBJECT_0 + nCount when input matching the wake mask arrives. With nCount 0 it
    ''' acts as a timed wait that also wakes on window messages.
    ''' </summary>
    Private Declare Function MsgWaitForMultipleObjectsEx Lib "user32" (ByVal nCount As Integer, _
                                              ByRef lpHandles As IntPtr, ByVal dwMilliseconds As Integer, _
                                              ByVal dwWakeMask As Integer, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' Returns the text of the server's last response on the calling thread, such as an FTP reply
    ''' line, along with its error code.
    ''' </summary>
    Private Declare Auto Function InternetGetLastResponseInfo Lib "wininet.dll" (ByRef lpdwError As Integer, ByVal lpszBuffer As System.Text.StringBuilder, ByRef lpdwBufferLength As Integer) As Integer

    Private Declare Auto Function GetModuleHandle Lib "kernel32" (ByVal lpModuleName As String) As IntPtr
    ''' <summary>
    ''' Retrieves the provider-specific error code and text after a WNet call reports
    ''' ERROR_EXTENDED_ERROR.
    ''' </summary>
    Private Declare Auto Function WNetGetLastError Lib "mpr.dll" _
    (ByRef lpError As Integer, _
     ByVal ErrorBuf As System.Text.StringBuilder, _
     ByVal nErrorBufSize As Integer, _
     ByVal NameBuf As System.Text.StringBuilder, _
     ByVal nNameBufSize As Integer) _
    As Integer

    ''' <summary>
    ''' Builds a new Process object on each call just to read its Id.
    ''' </summary>
    Friend Shared Function GetCurrentProcessId() As Integer
        Return Process.GetCurrentProcess().Id
    End Function

    ''' <summary>
    ''' This value differs from Thread.CurrentThread.ManagedThreadId, so ids from the two sources
    ''' cannot be matched against each other.
    ''' </summary>
    Friend Shared Function GetCurrentThreadId() As Integer
#Disable Warning BC40000 ' the operating system's thread id, as kernel32's GetCurrentThreadId gives it
        Return AppDomain.GetCurrentThreadId()
#Enable Warning BC40000
    End Function

#End Region


#Region " Trace Properties "

#Region " Private Storage "

#End Region

#End Region



End Class
