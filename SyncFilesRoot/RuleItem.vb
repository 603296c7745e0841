' Holds one synchronization rule's settings: its number, method, two flag sets, file masks, file
' and folder attribute filters, size, date and security qualifiers, retry settings and source and
' destination roots. Nearly all properties simply pass values through to private fields. Two
' read-only properties are worked out each time they are read: AllowTruncateDelete from the folder
' include attributes, and MultiWayRule from the current Method. DisplayRule reads nearly all of
' this state to build multi-line text for logs. Dispose clears the masks once, so the instance
' should not be displayed after it is disposed.
Option Strict On
Option Explicit On
Option Infer Off
Option Compare Binary

Imports System.Text
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib
Imports SyncFilesRoot.PathSpecialChars
Imports System.Runtime.InteropServices
Imports MELRADEXStdEnumLib.SureSyncEnums.RuleMethods
Imports MELRADEXStdEnumLib.WinAPIs


Namespace SyncFilesRoot
    Friend Class RuleItem
        Implements IDisposable

        ''' <summary>
        ''' Joined with the method name for the trace entry in Dispose, so the traced name is
        ''' "RuleItem.Dispose".
        ''' </summary>
        Private Const ModuleName As String = "RuleItem"


#Region "Public Variables"

        Private Const ChunkSize As Integer = 10

        'Public Rules Table data
        Dim _RuleNumber As Integer
        Dim _Flags As SureSyncEnums.RulesFlags  'bit flags defined in RulesFlags
        Dim _Flags2 As SureSyncEnums.RulesFlags2 'bit flags defined in RulesFlags2 for newer rule flags
        ''' <summary>
        ''' DisplayRule reads AllDirMasks and AllFileMasks from this object, so it must be assigned
        ''' before display. Dispose sets it to Nothing.
        ''' </summary>
        Dim _FileMasks As RuleMasks
        Dim _DoSubs As Boolean
        Dim _Method As SureSyncEnums.RuleMethods
        ''' <summary>
        ''' These eight attribute sets pair file and folder values. In this class only
        ''' FolderIncludeAttr drives any logic, through AllowTruncateDelete. The others are just
        ''' stored and printed.
        ''' </summary>
        Dim _IncludeAttr As WinAPIs.FileAttributes
        Dim _ExcludeAttr As WinAPIs.FileAttributes
        Dim _ForceAttrOn As WinAPIs.FileAttributes
        Dim _ForceAttrOff As WinAPIs.FileAttributes
        Dim _FolderIncludeAttr As WinAPIs.FileAttributes
        Dim _FolderExcludeAttr As WinAPIs.FileAttributes
        Dim _FolderForceAttrOn As WinAPIs.FileAttributes
        Dim _FolderForceAttrOff As WinAPIs.FileAttributes

        'Reference pointer to source root in rootpath collection
        Dim _RuleSourceRoot As RootPathItem

        'Additional options
        Public RetryBusyCount As Integer
        Public RetryBusyWait As Double
        Public FilterFileSize As Long
        Public DeleteFileSize As Long
        Public PermissionMask As PermissionMaskEnum
        ''' <summary>
        ''' DisplayRule passes these to DateTime.FromFileTimeUtc, so they hold Windows file times:
        ''' 100-nanosecond ticks since 1601-01-01 UTC. A value of 0 displays as 1601-01-01. They are
        ''' only shown when DateRelative is False.
        ''' </summary>
        Public DateLow As Long
        Public DateHigh As Long
        Public DateRelative As Boolean
        Public RelDateLow As Double
        Public RelDateHigh As Double

        ''' <summary>
        ''' Both flags are set by callers. Nothing here works them out from the size or date fields.
        ''' </summary>
        Dim _HasQualifiers As Boolean
        Dim _IsDateQualified As Boolean

        Public ArchiveRuleId As Guid
        Public RestoreDate As Date

        ''' <summary>
        ''' None of these Migrated strings appears in the DisplayRule text.
        ''' </summary>
        Public MigratedSharePrefix As String
        Public MigratedShareSuffix As String
        Public MigratedUserPassword As String
        Public MigratedUserPrefix As String
        Public MigratedUserSuffix As String
        Public MigratedGroupPrefix As String
        Public MigratedGroupSuffix As String

#End Region

        <Flags>
        Enum PermissionMaskEnum As Integer
            ''' <summary>
            ''' The zero value also has the alias RuleCopyNone below. Enum.ToString does not promise
            ''' which name it prints for 0, so the display may show either one.
            ''' </summary>
            RuleCopyNoSecurity = &H0
            RuleCopyPermissions = &H1
            RuleCopyAuditing = &H2
            RuleCopyOwner = &H4
            ''' <summary>
            ''' Equals RuleCopyPermissions Or RuleCopyAuditing Or RuleCopyOwner (1+2+4). A mask of 7
            ''' prints as this single name, while 5 prints as "RuleCopyPermissions, RuleCopyOwner".
            ''' </summary>
            RuleCopyAllSecurityObj = &H7
            ' names its callers use
            RuleCopyNone = RuleCopyNoSecurity
        End Enum

#Region "Properties"

        ''' <summary>
        ''' The properties below store whatever they are given, with no checks. Enum values outside
        ''' their defined members are accepted too.
        ''' </summary>
        Public Property RuleNumber() As Integer
            Get
                Return _RuleNumber
            End Get
            Set(ByVal Value As Integer)
                _RuleNumber = Value
            End Set
        End Property

        Public Property Flags() As SureSyncEnums.RulesFlags
            Get
                Return _Flags
            End Get
            Set(ByVal Value As SureSyncEnums.RulesFlags)
                _Flags = Value
            End Set
        End Property

        Public Property Flags2() As SureSyncEnums.RulesFlags2
            Get
                Return _Flags2
            End Get
            Set(ByVal Value As SureSyncEnums.RulesFlags2)
                _Flags2 = Value
            End Set
        End Property
        Public Property FileMasks() As RuleMasks
            Get
                Return _FileMasks
            End Get
            Set(ByVal Value As RuleMasks)
                _FileMasks = Value
            End Set
        End Property

        Public Property DoSubs() As Boolean
            Get
                Return _DoSubs
            End Get
            Set(ByVal Value As Boolean)
                _DoSubs = Value
            End Set
        End Property

        Public Property Method() As SureSyncEnums.RuleMethods
            Get
                Return _Method
            End Get
            Set(ByVal Value As SureSyncEnums.RuleMethods)
                _Method = Value
            End Set
        End Property

        Public Property IncludeAttr() As WinAPIs.FileAttributes
            Get
                Return _IncludeAttr
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _IncludeAttr = Value
            End Set
        End Property
        Public Property ExcludeAttr() As WinAPIs.FileAttributes
            Get
                Return _ExcludeAttr
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _ExcludeAttr = Value
            End Set
        End Property
        Public Property ForceAttrOn() As WinAPIs.FileAttributes
            Get
                Return _ForceAttrOn
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _ForceAttrOn = Value
            End Set
        End Property
        Public Property ForceAttrOff() As WinAPIs.FileAttributes
            Get
                Return _ForceAttrOff
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _ForceAttrOff = Value
            End Set
        End Property
        Public Property FolderIncludeAttr() As WinAPIs.FileAttributes
            Get
                Return _FolderIncludeAttr
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _FolderIncludeAttr = Value
            End Set
        End Property

        Public Property FolderExcludeAttr() As WinAPIs.FileAttributes
            Get
                Return _FolderExcludeAttr
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _FolderExcludeAttr = Value
            End Set
        End Property
        Public Property FolderForceAttrOn() As WinAPIs.FileAttributes
            Get
                Return _FolderForceAttrOn
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _FolderForceAttrOn = Value
            End Set
        End Property
        Public Property FolderForceAttrOff() As WinAPIs.FileAttributes
            Get
                Return _FolderForceAttrOff
            End Get
            Set(ByVal Value As WinAPIs.FileAttributes)
                _FolderForceAttrOff = Value
            End Set
        End Property
        ''' <summary>
        ''' Worked out on every read, and it logs a message each time the result is False. Only the
        ''' directory bit counts. For example, FolderIncludeAttr holding just the archive bit gives
        ''' 0 after the And, so the result is False.
        ''' </summary>
        Public ReadOnly Property AllowTruncateDelete() As Boolean
            Get
                'If folders are not in the rule, do not try to delete folders
                Dim AllowTD As Boolean = True
                If (FolderIncludeAttr And WinAPIs.FileAttributes.FILE_ATTRIBUTE_DIRECTORY) = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("AllowTruncateDelete=False because folders are not included in rule. ", True, True)
                    AllowTD = False
                End If
                Return AllowTD
            End Get
        End Property

        ''' <summary>
        ''' DisplayRule appends this object directly, so its text comes from the object's ToString.
        ''' A Nothing value appends no text.
        ''' </summary>
        Public Property RuleSourceRoot() As RootPathItem
            Get
                Return _RuleSourceRoot
            End Get
            Set(ByVal Value As RootPathItem)
                _RuleSourceRoot = Value
            End Set
        End Property

        Public Property HasQualifiers() As Boolean
            Get
                Return _HasQualifiers
            End Get
            Set(ByVal Value As Boolean)
                _HasQualifiers = Value
            End Set
        End Property

        Public Property IsDateQualified() As Boolean
            Get
                Return _IsDateQualified
            End Get
            Set(ByVal Value As Boolean)
                _IsDateQualified = Value
            End Set
        End Property

        ''' <summary>
        ''' Looked up on every read, using the current Method cast to Short as the index into
        ''' RuleDefs. It is True only when that entry's Direction is eMulti.
        ''' </summary>
        Public ReadOnly Property MultiWayRule() As Boolean
            Get
                Return ((RuleDefs(CShort(Method)).Direction) = RuleDefinition.SyncDirections.eMulti)
            End Get
        End Property

        ''' <summary>
        ''' Builds lines in a fixed order inside a single Try block. Any exception stops the
        ''' appending, is reported, and the text built up to that point is still returned.
        ''' </summary>
        Public Function DisplayRule() As String
            'Returns the string to display for a given rule based on the rule values.
            Dim DisplayStr As New StringBuilder(512)
            Try
                DisplayStr.Append("--Rule #")
                DisplayStr.Append(RuleNumber)
                DisplayStr.Append("  Method=")
                DisplayStr.Append(Method.ToString)
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("IdxSource=")
                DisplayStr.Append(RuleSourceRoot)
                DisplayStr.Append(", DestIndexes=(")
                ' Each destination id is followed by a comma, and the trailing comma is trimmed
                ' afterwards. Ids 2 and 5 give "(2,5)". With no destinations the last character is
                ' "(", nothing is trimmed, and the result is "()".
                For Each DestRoot As RootPathItem In DestinationRootsForFile
                    DisplayStr.Append(DestRoot.RootPathId)
                    DisplayStr.Append(",")
                Next
                If DisplayStr.Chars(DisplayStr.Length - 1) = ","c Then DisplayStr.Length -= 1
                DisplayStr.Append(")")
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("DoSubs=")
                DisplayStr.Append(DoSubs)
                DisplayStr.Append(", SubFolders=")
                ' If FileMasks is Nothing (for example after Dispose), this throws. Only the lines
                ' built before this point are then returned.
                DisplayStr.Append(FileMasks.AllDirMasks)
                DisplayStr.Append(Constants.vbCrLf)

                ' Reading AllowTruncateDelete here means displaying a rule without the folder
                ' directory bit also writes its log message.
                DisplayStr.AppendFormat("AllowTruncateDelete={0}", AllowTruncateDelete)
                DisplayStr.Append(", FileMasks=")
                DisplayStr.Append(FileMasks.AllFileMasks)
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("IncludeAttr=")
                DisplayStr.Append(IncludeAttr.ToString)
                DisplayStr.Append(Constants.vbCrLf)
                DisplayStr.Append("ExcludeAttr=")
                DisplayStr.Append(ExcludeAttr.ToString)
                DisplayStr.Append(Constants.vbCrLf)
                DisplayStr.Append("ForceAttrOn=")
                DisplayStr.Append(ForceAttrOn.ToString)
                DisplayStr.Append(", ForceAttrOff=")
                DisplayStr.Append(ForceAttrOff.ToString)
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("FolderIncludeAttr=")
                DisplayStr.Append(FolderIncludeAttr.ToString)
                DisplayStr.Append(Constants.vbCrLf)
                DisplayStr.Append("FolderExcludeAttr=")
                DisplayStr.Append(FolderExcludeAttr.ToString)
                DisplayStr.Append(Constants.vbCrLf)
                DisplayStr.Append("FolderForceAttrOn=")
                DisplayStr.Append(FolderForceAttrOn.ToString)
                DisplayStr.Append(", FolderForceAttrOff=")
                DisplayStr.Append(FolderForceAttrOff.ToString)
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("FilterFileSize=")
                DisplayStr.Append(FilterFileSize)
                DisplayStr.Append(", DeleteFileSize=")
                DisplayStr.Append(DeleteFileSize)
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("PermissionMask=")
                DisplayStr.Append(PermissionMask.ToString)
                DisplayStr.Append(", RetryBusyCount=")
                DisplayStr.Append(RetryBusyCount.ToString)
                DisplayStr.Append(", RetryBusyWait=")
                DisplayStr.Append(RetryBusyWait.ToString)
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("ArchiveRuleId=")
                DisplayStr.Append(ArchiveRuleId.ToString)
                ' The format gives sortable text. An unset RestoreDate prints as 0001-01-01
                ' 00:00:00.
                DisplayStr.AppendFormat(", RestoreDate={0:yyyy-MM-dd HH:mm:ss}", RestoreDate)
                DisplayStr.Append(Constants.vbCrLf)

                DisplayStr.Append("HasQualifiers=")
                DisplayStr.Append(HasQualifiers.ToString)
                DisplayStr.Append(", DateRelative=")
                DisplayStr.Append(DateRelative.ToString)
                ' Only one pair of date bounds is shown: the relative doubles or the absolute file
                ' times, chosen by DateRelative.
                If DateRelative Then
                    DisplayStr.Append(", RelDateLow=")
                    DisplayStr.Append(RelDateLow.ToString)
                    DisplayStr.Append(", RelDateHigh=")
                    DisplayStr.Append(RelDateHigh.ToString)
                Else
                    DisplayStr.Append(", UTC DateLow=")
                    ' The converted UTC value is printed with DateTime.ToString, which uses the
                    ' current culture's default format. A negative file time throws here and ends
                    ' the display at this point.
                    DisplayStr.Append(DateTime.FromFileTimeUtc(DateLow).ToString)
                    DisplayStr.Append(", UTC DateHigh=")
                    DisplayStr.Append(DateTime.FromFileTimeUtc(DateHigh).ToString)
                End If
                DisplayStr.Append(Constants.vbCrLf)

                ' Reads the private fields directly. These hold the same values the Flags and
                ' Flags2 properties return.
                DisplayStr.AppendFormat("Flags={0}, Flags2={1}", _Flags.ToString, _Flags2.ToString)
            Catch ex As Exception
                ' Swallows the failure after reporting it, so callers always get a string back.
                MELRADEX_AssertErrAttach(ex, "", "")
            End Try
            Return DisplayStr.ToString
        End Function

        ''' <summary>
        ''' Each instance starts with its own empty list, so the property is not Nothing unless a
        ''' caller assigns Nothing.
        ''' </summary>
        Public Property DestRootsForRule As New List(Of RootPathItem)

#End Region

#Region "IDisposable Support "

        ''' <summary>
        ''' Makes repeated Dispose calls do nothing after the first one.
        ''' </summary>
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            Dim EnterId As Integer
            If Not Me.disposedValue Then
                If disposing Then
                    Try
                        ' If MELRADEXEnter throws, EnterId stays 0, and that 0 is what the Finally
                        ' block passes to MELRADEXExit.
                        EnterId = cMELRADEX.MELRADEXEnter(ModuleName & "." & MethodBase.GetCurrentMethod.Name, MELRADEXBase.EnterExitTraceLevels.Flow)
                        ' Once this is cleared, FileMasks returns Nothing, so DisplayRule will
                        ' stop at the masks line.
                        FileMasks = Nothing
                    Catch ex As Exception
                        MELRADEX_AssertNotify(ex, "", "")
                    Finally
                        cMELRADEX.MELRADEXExit(EnterId)
                    End Try
                End If
                ' Set whether or not disposing is True, so the cleanup above runs at most once.
                Me.disposedValue = True
            End If
        End Sub

#Region " IDisposable Support "

        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            ' Tells the runtime that no finalizer pass is needed once cleanup has run through this
            ' path.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Shared, so a single array serves every instance. It holds the wildcard patterns "*" and
        ''' "*.*" followed by entries that begin with "-".
        ''' </summary>
        Private Shared TempFileMasks() As String = {"*", "*.*", "-*.tmp", "-~*.doc", "-~$*.doc?",
            "-~$*.xls?", "-~$*.ppt?", "-*.bak", "-*.dwl"}

    End Class

End Namespace
