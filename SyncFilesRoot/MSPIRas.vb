' Wraps the Windows Remote Access Service API in RasApi32.dll so the rest of the program can find,
' dial and drop dial-up connections. SPI_RasConnect is the main path: it checks SPI_RASSupported
' and asks SPI_RasConnections for the active connections, reusing one whose entry name matches.
' Otherwise it loads the entry's saved credentials and phone number, calls RasDialW, and hangs up
' any valid handle through SPI_RasHangUp if an exception follows. SPI_RasEntries lists phonebook
' entry names and SPI_RasErrString turns RAS codes into text. The routines share module-level
' state: the cached support flag, the RasForceAnsi switch and the lazily registered window-message
' id. The functions, though not the property, bracket their work with SPI_RoutinePush and
' SPI_RoutinePop.
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports SPIMsgManager.cSPI
Imports SPICommonLib
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace SyncFilesRoot
Friend Module MSPIRas

    Private Const ModuleName As String = "MSPIRas"

    ' Win32 constants
    Private Const UNLEN As Integer = 256
    Private Const DNLEN As Integer = 15
    Private Const PWLEN As Integer = 256
    Private Const RAS_MaxDeviceType As Integer = 16
    Private Const RAS_MaxPhoneNumber As Integer = 128
    Private Const RAS_MaxIpAddress As Integer = 15
    Private Const RAS_MaxIpxAddress As Integer = 21
    Private Const RAS_MaxEntryNameNT3 As Integer = 20
    Private Const RAS_MaxDeviceNameNT3 As Integer = 32
    Private Const RAS_MaxCallbackNumberNT3 As Integer = 48
    Private Const RAS_MaxEntryName As Integer = 256
    Private Const RAS_MaxDeviceName As Integer = 128
    ''' <summary>
    ''' Shares the phone-number limit, so szCallbackNumber in RASDIALPARAMS_X gets 129 UTF-16 slots,
    ''' the same as szPhoneNumber.
    ''' </summary>
    Private Const RAS_MaxCallbackNumber As Integer = RAS_MaxPhoneNumber
    Private Const RAS_MaxAreaCode As Integer = 10
    Private Const RAS_MaxPadType As Integer = 32
    Private Const RAS_MaxX25Address As Integer = 200
    Private Const RAS_MaxFacilities As Integer = 200
    Private Const RAS_MaxUserData As Integer = 200
    Private Const RASP_Amb As Integer = &H10000
    Private Const RASP_PppNbf As Integer = &H803F
    Private Const RASP_PppIpx As Integer = &H802B
    Private Const RASP_PppIp As Integer = &H8021
    Private Const MAX_PATH As Integer = 260
    Private Const NETBIOS_NAME_LEN As Integer = 16

    Private Const VER_PLATFORM_WIN32s As Integer = 0
    Private Const VER_PLATFORM_WIN32_WINDOWS As Integer = 1
    Private Const VER_PLATFORM_WIN32_NT As Integer = 2

    ''' <summary>
    ''' Byte sizes written into dwSize of the first RASCONN_X before enumeration, and used as the
    ''' per-entry divisor when SPI_RasConnections grows its buffer; RasForceAnsi picks between them.
    ''' </summary>
    Public Const lenRASCONN_A As Integer = 412
    Public Const lenRASCONN_W As Integer = 816
    Private Const RASCONN_NT3_dwSize As Integer = 52

    Private Enum RasStructures
        eRASDIALPARAMS = 1
        eRASCONN = 2
        eRASENTRYNAME = 3
        eRASCONNSTATUS = 4
        eRASENTRY = 5
    End Enum

    ''' <summary>
    ''' Values follow the dwNotifierType codes of RasDial: 0, 1 and 2 select the callback
    ''' signatures, and -1, which is 0xFFFFFFFF as a 32-bit value, selects a window handle.
    ''' SPI_RasConnect passes the chosen value through as an Integer.
    ''' </summary>
    Public Enum RasNotifiers
        WindowHandle = -1
        RasDialFunction = 0
        RasDialFunction1 = 1
        RasDialFunction2 = 2
    End Enum

    ''' <summary>
    ''' Mirrors the Windows error codes that the enumeration loops test. ERROR_BUFFER_TOO_SMALL
    ''' (603) triggers a larger retry, ERROR_NOT_ENOUGH_MEMORY (8) ends the loop without raising,
    ''' and RasErrorLo to RasErrorHi (600 to 753) is the RAS-specific range matched with a Case
    ''' range. Several names share a value; RASBASE, RasErrorLo and PENDING are all 600.
    ''' </summary>
    Private Enum RAS_Errors
        NOT_SUPPORTED = 120
        ERROR_NOT_ENOUGH_MEMORY = 8
        RASBASE = 600
        RasErrorLo = 600
        PENDING = 600
        ERROR_INVALID_PORT_HANDLE = 601
        ERROR_PORT_ALREADY_OPEN = 602
        ERROR_BUFFER_TOO_SMALL = 603
        ERROR_WRONG_INFO_SPECIFIED = 604
        ERROR_CANNOT_SET_PORT_INFO = 605
        ERROR_PORT_NOT_CONNECTED = 606
        ERROR_EVENT_INVALID = 607
        ERROR_DEVICE_DOES_NOT_EXIST = 608
        ERROR_DEVICETYPE_DOES_NOT_EXIST = 609
        ERROR_BUFFER_INVALID = 610
        ERROR_ROUTE_NOT_AVAILABLE = 611
        ERROR_ROUTE_NOT_ALLOCATED = 612
        ERROR_INVALID_COMPRESSION_SPECIFIED = 613
        ERROR_OUT_OF_BUFFERS = 614
        ERROR_PORT_NOT_FOUND = 615
        ERROR_ASYNC_REQUEST_PENDING = 616
        ERROR_ALREADY_DISCONNECTING = 617
        ERROR_PORT_NOT_OPEN = 618
        ERROR_PORT_DISCONNECTED = 619
        ERROR_NO_ENDPOINTS = 620
        ERROR_CANNOT_OPEN_PHONEBOOK = 621
        ERROR_CANNOT_LOAD_PHONEBOOK = 622
        ERROR_CANNOT_FIND_PHONEBOOK_ENTRY = 623
        ERROR_CANNOT_WRITE_PHONEBOOK = 624
        ERROR_CORRUPT_PHONEBOOK = 625
        ERROR_CANNOT_LOAD_STRING = 626
        ERROR_KEY_NOT_FOUND = 627
        ERROR_DISCONNECTION = 628
        ERROR_REMOTE_DISCONNECTION = 629
        ERROR_HARDWARE_FAILURE = 630
        ERROR_USER_DISCONNECTION = 631
        ERROR_INVALID_SIZE = 632
        ERROR_PORT_NOT_AVAILABLE = 633
        ERROR_CANNOT_PROJECT_CLIENT = 634
        ERROR_UNKNOWN = 635
        ERROR_WRONG_DEVICE_ATTACHED = 636
        ERROR_BAD_STRING = 637
        ERROR_REQUEST_TIMEOUT = 638
        ERROR_CANNOT_GET_LANA = 639
        ERROR_NETBIOS_ERROR = 640
        ERROR_SERVER_OUT_OF_RESOURCES = 641
        ERROR_NAME_EXISTS_ON_NET = 642
        ERROR_SERVER_GENERAL_NET_FAILURE = 643
        WARNING_MSG_ALIAS_NOT_ADDED = 644
        ERROR_AUTH_INTERNAL = 645
        ERROR_RESTRICTED_LOGON_HOURS = 646
        ERROR_ACCT_DISABLED = 647
        ERROR_PASSWD_EXPIRED = 648
        ERROR_NO_DIALIN_PERMISSION = 649
        ERROR_SERVER_NOT_RESPONDING = 650
        ERROR_FROM_DEVICE = 651
        ERROR_UNRECOGNIZED_RESPONSE = 652
        ERROR_MACRO_NOT_FOUND = 653
        ERROR_MACRO_NOT_DEFINED = 654
        ERROR_MESSAGE_MACRO_NOT_FOUND = 655
        ERROR_DEFAULTOFF_MACRO_NOT_FOUND = 656
        ERROR_FILE_COULD_NOT_BE_OPENED = 657
        ERROR_DEVICENAME_TOO_LONG = 658
        ERROR_DEVICENAME_NOT_FOUND = 659
        ERROR_NO_RESPONSES = 660
        ERROR_NO_COMMAND_FOUND = 661
        ERROR_WRONG_KEY_SPECIFIED = 662
        ERROR_UNKNOWN_DEVICE_TYPE = 663
        ERROR_ALLOCATING_MEMORY = 664
        ERROR_PORT_NOT_CONFIGURED = 665
        ERROR_DEVICE_NOT_READY = 666
        ERROR_READING_INI_FILE = 667
        ERROR_NO_CONNECTION = 668
        ERROR_BAD_USAGE_IN_INI_FILE = 669
        ERROR_READING_SECTIONNAME = 670
        ERROR_READING_DEVICETYPE = 671
        ERROR_READING_DEVICENAME = 672
        ERROR_READING_USAGE = 673
        ERROR_READING_MAXCONNECTBPS = 674
        ERROR_READING_MAXCARRIERBPS = 675
        ERROR_LINE_BUSY = 676
        ERROR_VOICE_ANSWER = 677
        ERROR_NO_ANSWER = 678
        ERROR_NO_CARRIER = 679
        ERROR_NO_DIALTONE = 680
        ERROR_IN_COMMAND = 681
        ERROR_WRITING_SECTIONNAME = 682
        ERROR_WRITING_DEVICETYPE = 683
        ERROR_WRITING_DEVICENAME = 684
        ERROR_WRITING_MAXCONNECTBPS = 685
        ERROR_WRITING_MAXCARRIERBPS = 686
        ERROR_WRITING_USAGE = 687
        ERROR_WRITING_DEFAULTOFF = 688
        ERROR_READING_DEFAULTOFF = 689
        ERROR_EMPTY_INI_FILE = 690
        ERROR_AUTHENTICATION_FAILURE = 691
        ERROR_PORT_OR_DEVICE = 692
        ERROR_NOT_BINARY_MACRO = 693
        ERROR_DCB_NOT_FOUND = 694
        ERROR_STATE_MACHINES_NOT_STARTED = 695
        ERROR_STATE_MACHINES_ALREADY_STARTED = 696
        ERROR_PARTIAL_RESPONSE_LOOPING = 697
        ERROR_UNKNOWN_RESPONSE_KEY = 698
        ERROR_RECV_BUF_FULL = 699
        ERROR_CMD_TOO_LONG = 700
        ERROR_UNSUPPORTED_BPS = 701
        ERROR_UNEXPECTED_RESPONSE = 702
        ERROR_INTERACTIVE_MODE = 703
        ERROR_BAD_CALLBACK_NUMBER = 704
        ERROR_INVALID_AUTH_STATE = 705
        ERROR_WRITING_INITBPS = 706
        ERROR_X25_DIAGNOSTIC = 707
        ERROR_ACCT_EXPIRED = 708
        ERROR_CHANGING_PASSWORD = 709
        ERROR_OVERRUN = 710
        ERROR_RASMAN_CANNOT_INITIALIZE = 711
        ERROR_BIPLEX_PORT_NOT_AVAILABLE = 712
        ERROR_NO_ACTIVE_ISDN_LINES = 713
        ERROR_NO_ISDN_CHANNELS_AVAILABLE = 714
        ERROR_TOO_MANY_LINE_ERRORS = 715
        ERROR_IP_CONFIGURATION = 716
        ERROR_NO_IP_ADDRESSES = 717
        ERROR_PPP_TIMEOUT = 718
        ERROR_PPP_REMOTE_TERMINATED = 719
        ERROR_PPP_NO_PROTOCOLS_CONFIGURED = 720
        ERROR_PPP_NO_RESPONSE = 721
        ERROR_PPP_INVALID_PACKET = 722
        ERROR_PHONE_NUMBER_TOO_LONG = 723
        ERROR_IPXCP_NO_DIALOUT_CONFIGURED = 724
        ERROR_IPXCP_NO_DIALIN_CONFIGURED = 725
        ERROR_IPXCP_DIALOUT_ALREADY_ACTIVE = 726
        ERROR_ACCESSING_TCPCFGDLL = 727
        ERROR_NO_IP_RAS_ADAPTER = 728
        ERROR_SLIP_REQUIRES_IP = 729
        ERROR_PROJECTION_NOT_COMPLETE = 730
        ERROR_PROTOCOL_NOT_CONFIGURED = 731
        ERROR_PPP_NOT_CONVERGING = 732
        ERROR_PPP_CP_REJECTED = 733
        ERROR_PPP_LCP_TERMINATED = 734
        ERROR_PPP_REQUIRED_ADDRESS_REJECTED = 735
        ERROR_PPP_NCP_TERMINATED = 736
        ERROR_PPP_LOOPBACK_DETECTED = 737
        ERROR_PPP_NO_ADDRESS_ASSIGNED = 738
        ERROR_CANNOT_USE_LOGON_CREDENTIALS = 739
        ERROR_TAPI_CONFIGURATION = 740
        ERROR_NO_LOCAL_ENCRYPTION = 741
        ERROR_NO_REMOTE_ENCRYPTION = 742
        ERROR_REMOTE_REQUIRES_ENCRYPTION = 743
        ERROR_IPXCP_NET_NUMBER_CONFLICT = 744
        ERROR_INVALID_SMM = 745
        ERROR_SMM_UNINITIALIZED = 746
        ERROR_NO_MAC_FOR_PORT = 747
        ERROR_SMM_TIMEOUT = 748
        ERROR_BAD_PHONE_NUMBER = 749
        ERROR_WRONG_MODULE = 750
        ERROR_INVALID_CALLBACK_NUMBER = 751
        ERROR_SCRIPT_SYNTAX = 752
        ERROR_HANGUP_FAILED = 753
        RASBASEEND = 753
        RasErrorHi = 753
    End Enum

    ''' <summary>
    ''' Mirrors the RASCONNSTATE values so RASCONNSTATUS_X can carry the state typed. States at or
    ''' above RASCS_PAUSED (4096) are pause states the caller has to answer, and RASCS_DONE (8192)
    ''' starts the terminal ones, so RASCS_Connected is 8192 and RASCS_Disconnected is 8193.
    ''' </summary>
    Public Enum RasConnStates
        RASCS_OpenPort = 0
        RASCS_PortOpened = 1
        RASCS_ConnectDevice = 2
        RASCS_DeviceConnected = 3
        RASCS_AllDevicesConnected = 4
        RASCS_Authenticate = 5
        RASCS_AuthNotify = 6
        RASCS_AuthRetry = 7
        RASCS_AuthCallback = 8
        RASCS_AuthChangePassword = 9
        RASCS_AuthProject = 10
        RASCS_AuthLinkSpeed = 11
        RASCS_AuthAck = 12
        RASCS_ReAuthenticate = 13
        RASCS_Authenticated = 14
        RASCS_PrepareForCallback = 15
        RASCS_WaitForModemReset = 16
        RASCS_WaitForCallback = 17
        RASCS_Projected = 18
        RASCS_StartAuthentication = 19
        RASCS_CallbackComplete = 20
        RASCS_LogonNetwork = 21
        RASCS_SubEntryConnected = 22
        RASCS_SubEntryDisconnected = 23
        RASCS_PAUSED = 4096
        RASCS_Interactive = RASCS_PAUSED
        RASCS_RetryAuthentication = RASCS_PAUSED + 1
        RASCS_CallbackSetByCaller = RASCS_PAUSED + 2
        RASCS_PasswordExpired = RASCS_PAUSED + 3
        RASCS_DONE = 8192
        RASCS_Connected = RASCS_DONE
        RASCS_Disconnected = RASCS_DONE + 1
    End Enum

    ''' <summary>
    ''' Backing value for SPI_RASSupported. The property sets it to True before reading the
    ''' registry, so it stays True when the key is missing or the read throws.
    ''' </summary>
    Private m_RASSupported As Boolean
    ''' <summary>
    ''' When True, RasGetErrorString calls the ANSI export and SPI_RasConnections writes the ANSI
    ''' RASCONN size into dwSize. The dial, entry, status and hang-up calls in this module use the
    ''' wide exports either way.
    ''' </summary>
    Public RasForceAnsi As Boolean
    Public Const WM_RASDIALEVENT As Integer = -13107
    ''' <summary>
    ''' Zero until the first SPI_RasConnect call registers the "RasDialEvent" message.
    ''' RegisterWindowMessage returns the same id for the same string, so registering once per
    ''' process is enough.
    ''' </summary>
    Public WMsgRASDIALEVENT As Integer

    Private Structure RASCONN_NT3
        Dim dwSize As Integer
        Dim hRasConn As IntPtr
        <VBFixedArray(42)> Dim szEntryName() As Byte

        ''' <summary>
        ''' VBFixedArray only records the intended size, so the array stays Nothing until Initialize
        ''' runs. ReDim szEntryName(42) makes 43 bytes, indexes 0 through 42, and the other
        ''' byte-array structures follow the same pattern.
        ''' </summary>
        Public Sub Initialize()
            ReDim szEntryName(42)
        End Sub
    End Structure

    Private Structure RASENTRYNAME_W_NT3
        Dim dwSize As Integer
        <VBFixedArray(42)> Dim szEntryName() As Byte

        Public Sub Initialize()
            ReDim szEntryName(42)
        End Sub
    End Structure

    Public Structure RASIPADDR
        Dim a As Byte
        Dim b As Byte
        Dim c As Byte
        Dim d As Byte
    End Structure

    Private Structure RASCONNSTATUS_W_NT3
        Dim dwSize As Integer
        Dim RasConnState As Integer
        Dim dwError As Integer
        <VBFixedArray(16)> Dim szDeviceType() As Byte
        <VBFixedArray(64)> Dim szDeviceName() As Byte

        Public Sub Initialize()
            ReDim szDeviceType(16)
            ReDim szDeviceName(64)
        End Sub
    End Structure

#Region " Connection Type Structures "

    ' NetBIOS Gateway Enhancement (AMB) connection type.
    Private Structure RASAMB
        Dim dwSize As Integer
        Dim dwError As Integer
        <VBFixedArray(NETBIOS_NAME_LEN)> Dim szNetBiosError() As Byte
        Dim bLana As Byte

        Public Sub Initialize()
            ReDim szNetBiosError(NETBIOS_NAME_LEN)
        End Sub
    End Structure

    ' NBF PPP projection result.
    Private Structure RASPPPNBF
        Dim dwSize As Integer
        Dim dwError As Integer
        Dim dwNetBiosError As Integer
        <VBFixedArray(NETBIOS_NAME_LEN)> Dim szNetBiosError() As Byte
        <VBFixedArray(NETBIOS_NAME_LEN)> Dim szWorkstationName() As Byte
        Dim bLana As Byte

        Public Sub Initialize()
            ReDim szNetBiosError(NETBIOS_NAME_LEN)
            ReDim szWorkstationName(NETBIOS_NAME_LEN)
        End Sub
    End Structure

    ' IPX PPP projection result.
    Private Structure RASPPPIPX
        Dim dwSize As Integer
        Dim dwError As Integer
        <VBFixedArray(RAS_MaxIpxAddress)> Dim szIpxAddress() As Byte

        Public Sub Initialize()
            ReDim szIpxAddress(RAS_MaxIpxAddress)
        End Sub
    End Structure

    ' IP PPP projection result.
    Private Structure RASPPPIP
        Dim dwSize As Integer
        Dim dwError As Integer
        <VBFixedArray(RAS_MaxIpAddress)> Dim szIpAddress() As Byte
        <VBFixedArray(RAS_MaxIpAddress)> Dim szServerAddress() As Byte

        Public Sub Initialize()
            ReDim szIpAddress(RAS_MaxIpAddress)
            ReDim szServerAddress(RAS_MaxIpAddress)
        End Sub
    End Structure

#End Region

#Region " Public Structures "

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RASDIALEXTENSIONS
        Dim dwSize As Integer
        Dim dwfOptions As Integer
        Dim hwndParent As IntPtr
        Dim Reserved As Integer

    End Structure

    ''' <summary>
    ''' With CharSet Unicode, each ByValTStr field marshals as an inline UTF-16 array of SizeConst
    ''' characters, so Marshal.SizeOf counts two bytes per slot. A managed string longer than
    ''' SizeConst minus one is cut during marshalling to leave room for the null.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure RASDIALPARAMS_X
        Dim dwSize As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxEntryName + 1)> Dim szEntryName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxPhoneNumber + 1)> Dim szPhoneNumber As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxCallbackNumber + 1)> Dim szCallbackNumber As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=UNLEN + 1)> Dim szUserName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=PWLEN + 1)> Dim szPassword As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=DNLEN + 1)> Dim szDomain As String
    End Structure

    ''' <summary>
    ''' Receives connection status from RasGetConnectStatusW. Callers set dwSize to Marshal.SizeOf
    ''' of the structure first, as SPI_RasHangUp does before polling.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure RASCONNSTATUS_X
        Dim dwSize As Integer
        Dim RasConnState As RasConnStates
        Dim dwError As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxDeviceType + 1)> Dim szDeviceType As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxDeviceName + 1)> Dim szDeviceName As String
    End Structure

    ''' <summary>
    ''' Element type of the array that RasEnumConnectionsW fills in place. Pack 4 places hRasConn
    ''' directly after dwSize at offset 4, even where IntPtr is eight bytes. SPI_RasConnections
    ''' reads hRasConn and the three names from each returned element.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=4)> _
    Public Structure RASCONN_X
        Dim dwSize As Integer
        Dim hRasConn As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxEntryName + 1)> Dim szEntryName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxDeviceType + 1)> Dim szDeviceType As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxDeviceName + 1)> Dim szDeviceName As String
    End Structure

    ''' <summary>
    ''' One element per phonebook entry returned by RasEnumEntriesW. Only element 0 gets its dwSize
    ''' set, which tells the API which layout the whole array uses.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure RASENTRYNAME_X
        Dim dwSize As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxEntryName + 1)> Dim szEntryName As String
        Dim dwFlags As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH + 1)> Dim szPhonebookPath As String
    End Structure

    ''' <summary>
    ''' Entry properties read by SPI_RasConnect, which uses only szLocalPhoneNumber. SPI_RasConnect
    ''' sets dwSize to the offset where AltTelBuffer begins, but passes the full marshalled size as
    ''' the byte count, leaving the trailing buffer as room for data the API writes after the fixed
    ''' part.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=4)> _
    Public Structure RASENTRY_X
        Dim dwSize As Integer
        Dim dwfOptions As Integer

        ' Location/phone number.
        Dim dwCountryID As Integer
        Dim dwCountryCode As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxAreaCode + 1)> Dim szAreaCode As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxPhoneNumber + 1)> Dim szLocalPhoneNumber As String
        ''' <summary>
        ''' Byte offset from the start of the structure to any alternate phone numbers the API
        ''' writes after the fixed part, which is the space AltTelBuffer reserves.
        ''' </summary>
        Dim dwAlternateOffset As Integer

        Dim IPAddr As RASIPADDR
        ' TCP/IP information.
        Dim ipAddrDns As RASIPADDR        '// ret IP address of Dns
        Dim ipAddrDnsAlt As RASIPADDR     '// ret IP address of Backup Dns
        Dim ipAddrWins As RASIPADDR       '// ret IP address of Wins
        Dim ipAddrWinsAlt As RASIPADDR    '// ret IP address of Backup Wins
        Dim dwFrameSize As Integer
        Dim dwfNetProtocols As Integer
        Dim dwFramingProtocol As Integer
        ' Script/switch information.
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Dim szScript As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Dim szAutodialDll As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Dim szAutodialFunc As String
        ' First call device.
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxDeviceType + 1)> Dim szDeviceType As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxDeviceName + 1)> Dim szDeviceName As String
        ' X.25
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxPadType + 1)> Dim szX25PadType As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxX25Address + 1)> Dim szX25Address As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxFacilities + 1)> Dim szX25Facilities As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=RAS_MaxUserData + 1)> Dim szX25UserData As String
        Dim dwChannels As Integer
        ' Multilink subentries.
        Dim dwReserved1 As Integer
        Dim dwReserved2 As Integer
        Dim dwSubEntries As Integer
        Dim dwDialMode As Integer
        Dim dwDialExtraPercent As Integer
        Dim dwDialExtraSampleSeconds As Integer
        Dim dwHangUpExtraPercent As Integer
        Dim dwHangUpExtraSampleSeconds As Integer
        ' Idle timeout.
        Dim dwIdleDisconnectSeconds As Integer

        Dim dwType As Integer
        Dim dwEncryptionType As Integer
        Dim dwCustomAuthKey As Integer
        Dim guidID As System.Guid '// System.Guid returned using **IID** macro
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Dim szCustomDialDll As String
        Dim dwVpnStrategy As Integer
        ''' <summary>
        ''' Reserves 260 * 4 = 1040 UTF-16 slots, or 2080 bytes, after the fixed fields.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260 * 4)> Dim AltTelBuffer As String
    End Structure
#End Region

    Private Declare Function RasDialA Lib "RasApi32.DLL" (ByRef lpRasDialExtensions As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszPhonebook As String, ByRef lpRasDialParams As Integer, ByVal dwNotifierType As Integer, ByVal lpvNotifier As Integer, ByRef lphRasConn As Integer) As Integer
    Private Declare Function RasEnumConnectionsA Lib "RasApi32.DLL" (ByRef lpRasConn As Integer, ByRef lpcb As Integer, ByRef lpcConnections As Integer) As Integer
    Private Declare Function RasGetConnectStatusA Lib "RasApi32.DLL" (ByVal hRasConn As IntPtr, ByRef lpRASCONNSTATUS As Integer) As Integer
    Private Declare Function RasGetEntryDialParamsA Lib "RasApi32.DLL" (ByRef lpszPhonebook As String, ByRef lpRasDialParams As Object, ByRef lpfPassword As Integer) As Integer
    ''' <summary>
    ''' VBByRefStr hands the API a writable ANSI copy of the VB string and copies the text back into
    ''' it when the call returns.
    ''' </summary>
    Private Declare Function RasGetErrorStringA Lib "RasApi32.DLL" (ByVal uErrorValue As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszErrorString As String, ByVal cBufSize As Integer) As Integer
    Private Declare Function RasGetEntryPropertiesA Lib "RasApi32.DLL" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszPhonebook As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszEntry As String, ByVal lpRasEntry As Integer, ByRef lpdwEntryInfoSize As Integer, ByVal lpbDeviceInfo As Integer, ByRef lpdwDeviceInfoSize As Integer) As Integer
    Public Declare Function RasHangUpA Lib "RasApi32.DLL" (ByVal hRasConn As IntPtr) As Integer
    Public Declare Function RegisterWindowMessage Lib "user32" Alias "RegisterWindowMessageA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String) As Int32
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal ptrDest As Integer, ByVal ptrSource As Integer, ByVal Length As Integer)

    Private Declare Sub CopyMemoryString Lib "kernel32" Alias "RtlMoveMemory" (ByVal DestinationAddr As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal Source As String, ByVal Length As Integer)

    ''' <summary>
    ''' The dial parameters travel in and out by reference, and lphRasConn receives the new handle.
    ''' A Nothing phonebook marshals as a null pointer, which makes RAS use the default phonebook.
    ''' </summary>
    Private Declare Function RasDialW Lib "RasApi32.DLL" (ByVal lpRasDialExtensions As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszPhonebook As String, <[In](), Out()> ByRef lpRasDialParams As RASDIALPARAMS_X, ByVal dwNotifierType As Integer, ByVal lpvNotifier As Integer, ByRef lphRasConn As IntPtr) As Integer
    ''' <summary>
    ''' The managed array is marshalled as one contiguous block in both directions. lpcb carries the
    ''' byte size both ways and lpcConnections returns the count.
    ''' </summary>
    Private Declare Function RasEnumConnectionsW Lib "RasApi32.DLL" (<[In](), Out()> ByVal lpRasConn() As RASCONN_X, ByRef lpcb As Integer, ByRef lpcConnections As Integer) As Integer
    Private Declare Function RasEnumEntriesW Lib "RasApi32.DLL" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef Reserved As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszPhonebook As String, <[In](), Out()> ByVal RasEntryNames() As RASENTRYNAME_X, ByRef lpcb As Integer, ByRef lpcEntries As Integer) As Integer
    Private Declare Function RasGetConnectStatusW Lib "RasApi32.DLL" (ByVal hRasConn As IntPtr, <[In](), Out()> ByRef lpRASCONNSTATUS As RASCONNSTATUS_X) As Integer
    ''' <summary>
    ''' lpfPassword is marshalled as a four-byte Win32 BOOL and reports whether a password was saved
    ''' for the entry.
    ''' </summary>
    Private Declare Function RasGetEntryDialParamsW Lib "RasApi32.DLL" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpszPhonebook As String, <[In](), Out()> ByRef lpRasDialParams As RASDIALPARAMS_X, <Out()> ByRef lpfPassword As Boolean) As Integer
    Private Declare Function RasGetErrorStringW Lib "RasApi32.DLL" (ByVal uErrorValue As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszErrorString As String, ByVal cBufSize As Integer) As Integer
    ''' <summary>
    ''' Same export as RasGetEntryPropertiesW, declared with plain integer pointers so a zero entry
    ''' pointer can be passed. With a null lpRasEntry the API only reports the required size through
    ''' lpdwEntryInfoSize.
    ''' </summary>
    Private Declare Function RasGetEntryPropertiesInit Lib "RasApi32.DLL" Alias _
        "RasGetEntryPropertiesW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpszPhonebook As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszEntry As String, ByVal lpRasEntry As Integer, <[In](), Out()> ByRef lpdwEntryInfoSize As Integer, ByVal lpbDeviceInfo As Integer, ByVal lpdwDeviceInfoSize As Integer) As Integer

    ''' <summary>
    ''' Typed form that fills RASENTRY_X. Passing 0 for both device-info arguments skips the
    ''' device-specific configuration block.
    ''' </summary>
    Private Declare Function RasGetEntryPropertiesW Lib "RasApi32.DLL" Alias _
        "RasGetEntryPropertiesW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpszPhonebook As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszEntry As String, <[In](), Out()> ByRef lpRasEntry As RASENTRY_X, <[In](), Out()> ByRef lpdwEntryInfoSize As Integer, ByVal lpbDeviceInfo As Integer, ByVal lpdwDeviceInfoSize As Integer) As Integer
    Public Declare Function RasHangUpW Lib "RasApi32.DLL" (ByVal hRasConn As IntPtr) As Integer

    ' Set up the RasDial parameters common to all RAS calls from here
    Public Function SPI_RasConnect(ByRef EntryName As String, ByRef OutRasHandle As IntPtr, ByRef NotifierType As RasNotifiers, ByVal lpNotifier As MSPIFileSync.DelRasDialFunc1, Optional ByRef Phonebook As String = Nothing, Optional ByRef AlreadyConnected As Boolean = False) As Boolean
        ' Returns True in two cases. Either a live connection whose name matches EntryName is
        ' reused, with OutRasHandle set and AlreadyConnected True, or RasDialW succeeds and
        ' OutRasHandle holds the new handle. Phonebook may be Nothing for the default phonebook.
        ' Any exception inside the Try hangs up a valid handle, zeroes OutRasHandle and is
        ' rethrown to the caller.
        Dim RoutineHandle As Integer
        Dim lpRasEntry As RASENTRY_X
        Dim DialParamsX As RASDIALPARAMS_X
        Dim InOutBytes As Integer
        Dim NumEntries As Integer
        Dim PasswordRetrieved As Boolean
        Dim OK As Boolean
        Dim RetStr As String
        ' Holds the trimmed entry name padded with nulls to MAX_PATH + 1 = 261 characters; "
        ' Office " becomes "Office" followed by 255 null characters. Both entry lookups receive
        ' this padded value, and it also goes into szEntryName.
        Dim RasNameX As New FixedLengthString(MAX_PATH + 1)
        Dim RasHangupStatus As RASCONNSTATUS_X
        Dim ErrorCode As Integer
        Dim ConnectionList(,) As Object
        Try
            RoutineHandle = SPI_RoutinePush("MSPIRas.SPI_RasConnect", -2)
            ' Registers the dial-event message id on the first call only; later calls find it
            ' nonzero.
            If WMsgRASDIALEVENT = 0 Then
                Dim MyStr As String = "RasDialEvent"
                WMsgRASDIALEVENT = RegisterWindowMessage(MyStr)
            End If
            ' Cleared up front so every dial path reports False and only the match loop below sets
            ' it to True.
            AlreadyConnected = False
            If SPI_RASSupported = False Then
                SPI_ErrAttach(1009, SPI_Msg(2425), True, True, -1, False, CType(0, SPICommon.EventSeverity), CType(0, SPICommon.EventCategory), Nothing, "")
            End If
            RasNameX.Value = Left(Trim(EntryName) & New String(Chr(0), MAX_PATH + 1), MAX_PATH + 1)
            cSPILog.InsertMsg("RasName = " & RasNameX.Value, True, True)
            ' ConnectionList is Nothing when no connection is active, so IsArray skips the search.
            ' In each column, row 0 holds the handle and row 1 the entry name. The comparison uses
            ' EntryName as passed, uppercased on both sides, so "office" matches an active
            ' "Office".
            ConnectionList = MSPIRas.SPI_RasConnections()
            cSPILog.InsertMsg("We've gotten the list of ras connections", True, True)
            OK = True
            If IsArray(ConnectionList) Then
                For NumEntries = 0 To UBound(ConnectionList, 2)
                    If (UCase(EntryName) = UCase(CStr(ConnectionList(1, NumEntries)))) Then
                        OutRasHandle = CType(ConnectionList(0, NumEntries), IntPtr)
                        AlreadyConnected = True
                        ' Exit Try runs the Finally block and then returns OK, still True, without
                        ' dialing.
                        Exit Try
                    End If
                Next
            End If
            If RasForceAnsi = False Then
                ' RAS rejects a structure whose dwSize is not a layout it knows, so dwSize is
                ' taken from the marshalled size. That is 4 bytes of dwSize plus 1045 UTF-16 slots
                ' (2090 bytes), rounded up to 2096.
                DialParamsX.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(DialParamsX)
                cSPILog.InsertMsg("WinNT Size of Dial Param struct = " & CType(DialParamsX.dwSize, String), True, True)
                RasHangupStatus.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(RasHangupStatus)
            Else
                DialParamsX.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(DialParamsX)
                cSPILog.InsertMsg("ANSI Size of Dial Param struct = " & CType(DialParamsX.dwSize, String), True, True)
                RasHangupStatus.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(RasHangupStatus)
            End If
            ' The managed field keeps all 261 characters. Marshalling writes at most 256
            ' characters plus a null into the 257-slot field, so a name of up to 256 characters
            ' arrives intact.
            DialParamsX.szEntryName = RasNameX.Value
            cSPILog.InsertMsg("Use API to get dialing parameters", True, True)
            ' Fills in the user name, password, domain and callback number saved for the entry;
            ' szPhoneNumber is overwritten further down. PasswordRetrieved comes back False when
            ' no password is stored.
            ErrorCode = RasGetEntryDialParamsW(Phonebook, DialParamsX, PasswordRetrieved)
            cSPILog.InsertMsg("Error code out of API call = " & CType(ErrorCode, String), True, True)
            Select Case ErrorCode
                Case 0
                    ' If the problem is because the pre-logon password or user name is wrong, let the dialing fail and recover on its own
                    If PasswordRetrieved = False And NoUserInterface Then
                        RetStr = SPI_Msg(2426)
                        RetStr = String.Format(SPI_Msg(2426), RasNameX)
                        SPI_ApiRaise(Err.LastDllError, "MSPIRas.SPI_RasConnect", RetStr, True)
                    End If
                Case Else
                    ' Any nonzero code, such as an entry name the phonebook does not contain, is
                    ' turned into RAS error text and passed to SPI_ApiRaise.
                    RetStr = SPI_RasErrString(ErrorCode)
                    SPI_ApiRaise(ErrorCode, "MSPIRas.SPI_RasConnect", RetStr, True)
            End Select
            ' This first pass asks only for the required size. Its return code and the size in
            ' InOutBytes are only logged, because InOutBytes is replaced by the full marshalled
            ' size before the real call.
            InOutBytes = 0
            cSPILog.InsertMsg("Call RasGetEntryProperties 1", True, True)
            ErrorCode = RasGetEntryPropertiesInit(Phonebook, RasNameX.Value, CInt(0), InOutBytes, CInt(0), CInt(0))
            cSPILog.InsertMsg("Error code out of API call = " & CType(ErrorCode, String), True, True)
            ' dwSize names the fixed part only, ending where AltTelBuffer starts, while InOutBytes
            ' offers the whole structure. The API therefore sees a known layout and still has
            ' AltTelBuffer's 2080 bytes as extra room.
            lpRasEntry.dwSize = Marshal.OffsetOf(GetType(RASENTRY_X), "AltTelBuffer").ToInt32()
            cSPILog.InsertMsg("InOutBytes = " & CType(InOutBytes, String), True, True)
            InOutBytes = Marshal.SizeOf(lpRasEntry)
            cSPILog.InsertMsg("Call RasGetEntryProperties 2", True, True)
            ErrorCode = RasGetEntryPropertiesW(Phonebook, RasNameX.Value, lpRasEntry, InOutBytes, CInt(0), CInt(0))
            cSPILog.InsertMsg("Error code out of API call = " & CType(ErrorCode, String), True, True)
            Select Case ErrorCode
                Case 0
                    ' If there is no problem use the phone number from the entry
                    cSPILog.InsertMsg("InOutBytes = " & CType(InOutBytes, String), True, True)
                    cSPILog.InsertMsg("Size of RasEntryX = " & CType(lpRasEntry.dwSize, String), True, True)
                    ' RasDial dials a non-empty szPhoneNumber instead of the entry's stored
                    ' number. The local number copied here, without area or country code, is
                    ' therefore what RasDialW receives.
                    DialParamsX.szPhoneNumber = lpRasEntry.szLocalPhoneNumber
                Case Else
                    RetStr = SPI_RasErrString(ErrorCode)
                    SPI_ApiRaise(ErrorCode, "MSPIRas.SPI_RasConnect", RetStr, True)
            End Select
            ' Now dial using the parameters constructed above
            OutRasHandle = System.IntPtr.Zero
            cSPILog.InsertMsg("Call RasDial API", True, True)
            cSPILog.InsertMsg("DialParamsX.szDomain = " & DialParamsX.szDomain, True, True)
            cSPILog.InsertMsg("DialParamsX.szEntryName = " & DialParamsX.szEntryName, True, True)
            cSPILog.InsertMsg("DialParamsX.szPassword = " & If(String.IsNullOrEmpty(DialParamsX.szPassword), "", "********"), True, True)
            cSPILog.InsertMsg("DialParamsX.szPhoneNumber = " & DialParamsX.szPhoneNumber, True, True)
            cSPILog.InsertMsg("DialParamsX.szUserName = " & DialParamsX.szUserName, True, True)
            ' RasDial starts a new connection only when the handle it receives is zero on entry,
            ' which is why the handle is cleared right before the call.
            OutRasHandle = System.IntPtr.Zero
            ' A zero extensions pointer uses default dial options, and a zero notifier makes
            ' RasDialW run synchronously, so ErrorCode is the final result of the whole dial.
            ErrorCode = RasDialW(0, Phonebook, DialParamsX, CInt(NotifierType), 0, OutRasHandle)
            cSPILog.InsertMsg("Error code out of API call = " & CType(ErrorCode, String), True, True)
            ' RasDial can hand back a handle even when it fails. If an exception follows, the
            ' Catch block hangs that handle up when SPI_ValidHandle accepts it.
            If ErrorCode <> 0 Then
                RetStr = SPI_Msg(2427)
                RetStr = String.Format(SPI_Msg(2427), SPICommon.SPI_CstrToVBstr(DialParamsX.szEntryName)) & vbNewLine
                RetStr &= SPI_RasErrString(ErrorCode)
                SPI_ApiRaise(ErrorCode, "MSPIRas.SPI_RasConnect", RetStr, True)
            End If
        Catch e As Exception
            SPI_AssertErrAttach(e, "", "")
            ' Try to hang up the RAS connection if we were able to obtain the handle
            If SPI_ValidHandle(OutRasHandle, False, "") = True Then
                MSPIRas.SPI_RasHangUp(OutRasHandle)
            End If
            SPI_RoutinePop(RoutineHandle)
            ' Zeroed after the hang-up so the caller is not left holding a handle that was just
            ' dropped.
            OutRasHandle = System.IntPtr.Zero
            OK = False
            Throw
        Finally
            SPI_RoutinePop(RoutineHandle)
        End Try
        Return OK
    End Function

    ''' <summary>
    ''' Looks up the RAS text for dwError in a 512-character buffer, offering 511 characters to the
    ''' API, and converts the null-terminated result with SPI_CstrToVBstr. The lookup goes through
    ''' RasGetErrorString, so RasForceAnsi decides which export fills the buffer.
    ''' </summary>
    Public Function SPI_RasErrString(ByRef dwError As Integer) As String
        Dim MsgBuf As New FixedLengthString(512)
        Dim RoutineHandle As Integer = SPI_RoutinePush("MSPIRas.SPI_RasErrString", -2)
        RasGetErrorString(dwError, MsgBuf.Value, CInt(Len(MsgBuf.Value) - 1))
        SPI_RasErrString = SPICommon.SPI_CstrToVBstr(MsgBuf.Value)
        SPI_RoutinePop(RoutineHandle)
    End Function

    ''' <summary>
    ''' Enumerates active RAS connections into a 4 x N Object array with one column per connection:
    ''' row 0 holds the handle, rows 1 to 3 the entry name, device type and device name. Returns
    ''' Nothing when there are none or when the API reports ERROR_NOT_ENOUGH_MEMORY; other codes go
    ''' to SPI_ApiRaise. The Do loop retries with a larger array after ERROR_BUFFER_TOO_SMALL.
    ''' </summary>
    Private Function SPI_RasConnections() As Object(,)
        Dim hMem As System.IntPtr = Nothing
        Dim RoutineHandle As Integer
        Dim RetVal As Integer
        Dim Index As Integer
        Dim NumBytes As Integer
        Dim ArrayUpper As Integer
        Dim NumEntries As Integer
        Dim RasConnXArray() As RASCONN_X ' outgoing connection structures array
        Dim ConnectionList(,) As Object
        Try
            SPI_RasConnections = Nothing
            RoutineHandle = SPI_RoutinePush("MSPIRas.SPI_RasConnections", -2)
            If SPI_RASSupported = False Then
                SPI_ErrAttach(1009, SPI_Msg(2425), True, True, -1, False, CType(0, SPICommon.EventSeverity), CType(0, SPICommon.EventCategory), Nothing, "")
            End If
            ' The first attempt uses an array with upper bound 10, that is 11 structures.
            ArrayUpper = RAS_MaxAreaCode
            NumEntries = ArrayUpper + 1
            Do
                ReDim RasConnXArray(ArrayUpper)
                If RasForceAnsi = False Then
                    ' Only the first element's dwSize is set; RAS reads it to learn which
                    ' structure layout the array uses.
                    RasConnXArray(0).dwSize = lenRASCONN_W
                Else
                    RasConnXArray(0).dwSize = lenRASCONN_A
                End If
                ' Byte count offered through lpcb. With the wide size of 816 and ArrayUpper 10
                ' this is 8160.
                NumBytes = RasConnXArray(0).dwSize * ArrayUpper
                ' The previous block is freed before each new allocation and again in Finally, so
                ' a retry does not leave earlier blocks allocated.
                If hMem <> System.IntPtr.Zero Then
                    SPI_MemoryFree(hMem)
                    hMem = System.IntPtr.Zero
                End If
                hMem = SPI_MemoryAllocate(NumBytes)
                System.Runtime.InteropServices.Marshal.StructureToPtr(RasConnXArray(0), hMem, True)
                RetVal = RasEnumConnectionsW(RasConnXArray, NumBytes, NumEntries)
                Select Case RetVal
                    Case 0
                        ' With no connections the function exits with the Nothing assigned at its
                        ' start; Finally still frees hMem and pops the routine.
                        If NumEntries < 1 Then
                            Exit Function
                        End If
                        ReDim ConnectionList(3, NumEntries - 1)
                        ' Loop through the entries returned and store the active ones in the caller's connection ref array
                        For Index = 0 To NumEntries - 1
                            ConnectionList(0, Index) = RasConnXArray(Index).hRasConn
                            ConnectionList(1, Index) = SPICommon.SPI_CstrToVBstr(RasConnXArray(Index).szEntryName)
                            ConnectionList(2, Index) = SPICommon.SPI_CstrToVBstr(RasConnXArray(Index).szDeviceType)
                            ConnectionList(3, Index) = SPICommon.SPI_CstrToVBstr(RasConnXArray(Index).szDeviceName)

                        Next
                        SPI_RasConnections = ConnectionList
                        Exit Function
                    Case RAS_Errors.ERROR_BUFFER_TOO_SMALL
                        ' The failed call leaves the needed byte count in NumBytes, and dividing
                        ' it by the per-entry size gives the new upper bound. For example, 13056
                        ' bytes / 816 = 16, so the next pass uses 17 structures.
                        ArrayUpper = NumBytes \ RasConnXArray(0).dwSize
                    Case RAS_Errors.ERROR_NOT_ENOUGH_MEMORY
                        ' Memory allocation problem
                        Exit Do
                    ' If SPI_ApiRaise returns instead of throwing, Exit Do leaves the function
                    ' returning Nothing.
                    Case RAS_Errors.RasErrorLo To RAS_Errors.RasErrorHi
                        SPI_ApiRaise(RetVal, "", "", True)
                        Exit Do
                    Case Else
                        SPI_ApiRaise(RetVal, "", "", True)
                        Exit Do
                End Select
            Loop
        Catch e As Exception
            SPI_AssertErrAttach(e, "", "")
            Throw
        Finally
            If hMem <> System.IntPtr.Zero Then
                SPI_MemoryFree(hMem)
            End If
            SPI_RoutinePop(RoutineHandle)
        End Try
    End Function

    ''' <summary>
    ''' Returns the entry names in a phonebook, or Nothing when it has no entries or the API runs
    ''' out of memory. An empty Phonebook becomes Nothing, so the default phonebook is read; because
    ''' the parameter is ByRef, a variable passed by the caller is set to Nothing too. The loop
    ''' starts with one slot and, after ERROR_BUFFER_TOO_SMALL, retries with the count left in
    ''' NumEntries.
    ''' </summary>
    Public Function SPI_RasEntries(Optional ByRef Phonebook As String = "") As String()
        Dim RoutineHandle As Integer
        Dim RetVal As Integer
        Dim ArrayUpper As Integer
        Dim NumEntries As Integer
        Dim NameBuf As String = Nothing
        Dim NumBytes As Integer
        Dim EntryIndex As Integer
        Dim RasName() As String
        Dim RasEntryNames() As RASENTRYNAME_X
        Try
            SPI_RasEntries = Nothing
            RoutineHandle = SPI_RoutinePush("MSPIRas.SPI_RasEntries", -2)
            If SPI_RASSupported = False Then
                SPI_ErrAttach(1009, SPI_Msg(2425), True, True, -1, False, CType(0, SPICommon.EventSeverity), CType(0, SPICommon.EventCategory), Nothing, "")
                cSPILog.InsertMsg("RAS not supported", True, True)
            End If
            ArrayUpper = 0
            NumEntries = ArrayUpper + 1
            Do
                ReDim RasEntryNames(ArrayUpper)
                ' Marshalled size of one entry: 4 bytes of dwSize, 514 for the 257-slot name, 2 of
                ' padding, 4 for dwFlags and 522 for the 261-slot path. The 1046-byte total is
                ' rounded up to 1048.
                RasEntryNames(0).dwSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(RASENTRYNAME_X))
                ' Bytes offered equal one entry size times NumEntries. With three entries, the
                ' first pass offers 1048 bytes and the API answers ERROR_BUFFER_TOO_SMALL with
                ' NumEntries 3. ArrayUpper then becomes 2, and the second pass offers 3144 bytes
                ' for three elements.
                NumBytes = RasEntryNames(0).dwSize * NumEntries
                If Len(Phonebook) = 0 Then
                    Phonebook = Nothing
                End If
                cSPILog.InsertMsg("About to call the RasEnumEntriesW API", True, True)
                NameBuf = Nothing
                ' NameBuf fills the reserved first argument and is reset to Nothing before every
                ' call.
                RetVal = RasEnumEntriesW(NameBuf, Phonebook, RasEntryNames, NumBytes, NumEntries)
                cSPILog.InsertMsg("RasEnumEntriesW returned ErrorCode = " & CType(RetVal, String), True, True)
                Select Case RetVal

                    Case 0
                        If NumEntries < 1 Then
                            SPI_RasEntries = Nothing
                            Exit Function
                        End If
                        ReDim RasName(NumEntries - 1)
                        For EntryIndex = 0 To NumEntries - 1
                            RasName(EntryIndex) = RasEntryNames(EntryIndex).szEntryName
                            cSPILog.InsertMsg("RetVal array element = " & CType(EntryIndex, String) & ", text = " & RasName(EntryIndex), True, True)
                        Next
                        SPI_RasEntries = RasName
                        Exit Function
                    Case RAS_Errors.ERROR_BUFFER_TOO_SMALL
                        ' Find out how much to make the buffer
                        cSPILog.InsertMsg("NumEntries = " & CType(NumEntries, String) & ", ArrayUpper = " & CType(ArrayUpper, String), True, True)
                        ' The retry sizes the array to the entry count left in NumEntries by the
                        ' failed call.
                        ArrayUpper = NumEntries - 1
                    Case RAS_Errors.ERROR_NOT_ENOUGH_MEMORY
                        ' Memory allocation problem
                        cSPILog.InsertMsg("Error not enough memory.", True, True)
                        Exit Do
                    Case RAS_Errors.RasErrorLo To RAS_Errors.RasErrorHi
                        ' Codes in the 600 to 753 range, and any other code, are raised negated,
                        ' with the RAS error text as the message. If SPI_ApiRaise returns, the
                        ' function returns Nothing.
                        SPI_ApiRaise(-RetVal, "", SPI_RasErrString(RetVal), True)
                        Exit Do
                    Case Else
                        SPI_ApiRaise(-RetVal, "", SPI_RasErrString(RetVal), True)
                        Exit Do
                End Select
            Loop

        Catch e As Exception
            SPI_AssertErrAttach(e, "", "")
            Throw
        Finally
            SPI_RoutinePop(RoutineHandle)
        End Try
    End Function

    ''' <summary>
    ''' Asks RAS to drop the connection. Only when RasHangUpW returns 0 does it poll
    ''' RasGetConnectStatusW every 500 milliseconds until the status call returns -1 or 6, since the
    ''' connection keeps releasing after the hang-up call returns. Returns the RasHangUpW code
    ''' rather than a status code, so 0 means the hang-up was accepted.
    ''' </summary>
    Public Function SPI_RasHangUp(ByRef hRasConn As IntPtr) As Integer
        Dim RoutineHandle As Integer
        Dim StatusCode As Integer
        Dim ErrCode As Integer
        Dim RasHangupStatus As RASCONNSTATUS_X
        RoutineHandle = SPI_RoutinePush("MSPIRas.SPI_RasHangUp", -2)
        ErrCode = RasHangUpW(hRasConn)
        ' dwSize has to be set before the first status call, otherwise the API rejects the
        ' structure.
        RasHangupStatus.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(RasHangupStatus)
        Do While ErrCode = 0
            StatusCode = RasGetConnectStatusW(hRasConn, RasHangupStatus)
            Select Case StatusCode
                Case -1, 6
                    Exit Do
                Case Else
                    SPI_Sleep(500, False)
            End Select
        Loop

        SPI_RasHangUp = ErrCode
        SPI_RoutinePop(RoutineHandle)
    End Function

    ''' <summary>
    ''' Forwards to the wide or ANSI export according to RasForceAnsi and returns the API's code, 0
    ''' on success. lpszErrorString must already be long enough for cBufSize characters, as
    ''' SPI_RasErrString's 512-character buffer is.
    ''' </summary>
    Public Function RasGetErrorString(ByRef uErrorValue As Integer, ByRef lpszErrorString As String, ByRef cBufSize As Integer) As Integer
        Dim RoutineHandle As Integer
        RoutineHandle = SPI_RoutinePush("MSPIRas.RasGetErrorString", -2)
        If RasForceAnsi = False Then
            RasGetErrorString = RasGetErrorStringW(uErrorValue, lpszErrorString, cBufSize)
        Else
            RasGetErrorString = RasGetErrorStringA(uErrorValue, lpszErrorString, cBufSize)
        End If
        SPI_RoutinePop(RoutineHandle)
    End Function

    ''' <summary>
    ''' Reads the RasMan service key once per process: the Static guard lets only the first Get
    ''' touch the registry, and later Gets return m_RASSupported. RAS is reported unsupported only
    ''' when the key exists and its DisplayName is empty or missing; a missing key or a registry
    ''' exception leaves it True. A reentrant Get during the first check also sees True.
    ''' </summary>
    Public ReadOnly Property SPI_RASSupported() As Boolean
        Get
            Static ReentryGuard As Boolean
            Dim RegKey As RegistryKey
            Dim RegKeyString As String = ""
            If ReentryGuard = False Then
                ReentryGuard = True
                m_RASSupported = True
                Try
                    ' Check to see if RAS is installed and supported on this system
                    RegKey = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Services\RasMan", False)
                    If (RegKey Is Nothing) = False Then
                        RegKeyString = CStr(RegKey.GetValue("DisplayName"))
                        m_RASSupported = Len(RegKeyString) > 0
                        RegKey.Close()
                    End If
                Catch e As Exception
                    SPI_AssertErrAttach(e, "", "")
                End Try
            End If
            SPI_RASSupported = m_RASSupported
        End Get
    End Property
End Module
End Namespace
