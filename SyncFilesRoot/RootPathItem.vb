' Holds the state of one configured root path of a sync job. A RootPath database row supplies the
' fixed settings: path, flag bits, SQL instance and database, FTP profile and retention. The other
' properties carry values that change during a run, such as scan totals, validity, connection
' state, credentials and the selected archive version. Each new instance takes the next number
' from a shared counter and is registered under that RootIndex in a shared dictionary. The setters
' of IsValid, InvalidateRequested and InvalidateForConnectionLoss update one another, write to the
' log and notify the owning JobItem, so RelItem must be set before they or the archive properties
' are used.
#Region "Imports"
Imports SPIComConfigLib.SPIComConfig
Imports WelreRix.SPIEntityHelper
Imports SPIFileIOShared
Imports SPIFileIOShared.SPIFileIO
Imports QuaroTo
Imports QuaroTo.SPIServerSet
Imports SPIStdEnumLib.SPIEnums
' ReSharper disable SuggestVarOrType_DeconstructionDeclarations
' ReSharper disable SuggestVarOrType_Elsewhere
#End Region ' Imports

Namespace SyncFilesRoot
Partial Friend Class RootPathItem
   Implements IDisposable

   ''' <summary>
   ''' Prefix for log messages from this class and for the trace name passed to cSPI.SPIEnter.
   ''' </summary>
   Private ModuleName As String = "RootPathItem"

#Region "Properties "

   ''' <summary>
   ''' Shared counter that hands out RootIndex values across every instance, not per job. It starts
   ''' at 1, so the first instance gets 1, the second gets 2, and the constructor never issues 0.
   ''' </summary>
   Private Shared s_NextRootIndex As Integer = 1
   ''' <summary>
   ''' Maps each RootIndex back to its instance and is filled by the constructor. Dictionary.Add
   ''' throws on a repeated key, so the counter above must keep the indexes distinct.
   ''' </summary>
   Public Shared ReadOnly Property s_RootPathFromRootIndex As Dictionary(Of Integer, RootPathItem) = New Dictionary(Of Integer, RootPathItem)

   Private m_HaveCheckedFtpTemp As Boolean = False
   Private _RootIndex As Integer
   Public ReadOnly Property RootIndex() As Integer
      Get
         Return _RootIndex
      End Get
   End Property
   Private _RootFileHist As FileHist
   Public Property RootFileHist() As FileHist
      Get
         Return _RootFileHist
      End Get
      Set(value As FileHist)
         _RootFileHist = value
      End Set
   End Property

   ''' <summary>
   ''' Counts and duration for the most recent scan; the AllScans trio below holds the running
   ''' totals. All of these are plain stored values that callers assign.
   ''' </summary>
   Private _NumItemsInLastScan As Integer
   Public Property NumItemsInLastScan() As Integer
      Get
         Return _NumItemsInLastScan
      End Get
      Set(value As Integer)
         _NumItemsInLastScan = value
      End Set
   End Property
   Private _NumSubfoldersInLastScan As Integer
   Public Property NumSubfoldersInLastScan() As Integer
      Get
         Return _NumSubfoldersInLastScan
      End Get
      Set(value As Integer)
         _NumSubfoldersInLastScan = value
      End Set
   End Property
   Private _DurationOfLastScan As TimeSpan
   Public Property DurationOfLastScan() As TimeSpan
      Get
         Return _DurationOfLastScan
      End Get
      Set(value As TimeSpan)
         _DurationOfLastScan = value
      End Set
   End Property

   Private _NumItemsInAllScans As Integer
   Public Property NumItemsInAllScans() As Integer
      Get
         Return _NumItemsInAllScans
      End Get
      Set(value As Integer)
         _NumItemsInAllScans = value
      End Set
   End Property
   Private _NumSubfoldersInAllScans As Integer
   Public Property NumSubfoldersInAllScans() As Integer
      Get
         Return _NumSubfoldersInAllScans
      End Get
      Set(value As Integer)
         _NumSubfoldersInAllScans = value
      End Set
   End Property
   Private _DurationOfAllScans As TimeSpan
   Public Property DurationOfAllScans() As TimeSpan
      Get
         Return _DurationOfAllScans
      End Get
      Set(value As TimeSpan)
         _DurationOfAllScans = value
      End Set
   End Property

   ''' <summary>
   ''' Created in the constructor together with RootFileHist, so both are non-Nothing from the start
   ''' unless a caller replaces them.
   ''' </summary>
   Private _RootCacheEntry As CacheEntryForRoot
   Public Property RootCacheEntry() As CacheEntryForRoot
      Get
         Return _RootCacheEntry
      End Get
      Set(value As CacheEntryForRoot)
         _RootCacheEntry = value
      End Set
   End Property

#Region "Properties for the SQL DB Row"

   ''' <summary>
   ''' Configuration row this item wraps. The constructor assigns it once, and every row-backed
   ''' property reads through it.
   ''' </summary>
   Private m_RootPathRow As SyncSQLDBLib.RootPath
   Friend ReadOnly Property RootNumber As Short
      Get
         Return m_RootPathRow.RootNumber
      End Get
   End Property
   ''' <summary>
   ''' Selected archive version details. Several Archive* properties return defaults when this is
   ''' Nothing, but ArchiveFileVerIdx, ArchiveSelVerIdx and ArchiveSelAttr read it directly, so it
   ''' must be set before they are read.
   ''' </summary>
   Private m_ArchVersion As ArchiveNativeVersion

   ''' <summary>
   ''' Each flag property below tests one bit of the row's Flags mask, so the flags are independent
   ''' and any combination may be set.
   ''' </summary>
   Public ReadOnly Property CreateRoot() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptCreateRoot) <> 0
      End Get
   End Property
   Public ReadOnly Property NoDates() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptNoDates) <> 0
      End Get
   End Property
   Public ReadOnly Property IgnoreCase() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptIgnoreCase) <> 0
      End Get
   End Property
   Public ReadOnly Property Permissions() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptPermissions) <> 0
      End Get
   End Property
   Public ReadOnly Property SuprsVolCheck() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptSuprsVolCheck) <> 0
      End Get
   End Property
   Public ReadOnly Property DateCreated() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptDateCreated) <> 0
      End Get
   End Property
   Public ReadOnly Property IsSQLProtectionPath() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptSQLProtect) <> 0
      End Get
   End Property

   ''' <summary>
   ''' Runtime role that a caller assigns; unlike IsSQLProtectionPath, it is not a bit of the row's
   ''' Flags.
   ''' </summary>
   Private _IsSQLProtectSource As Boolean
   Public Property IsSQLProtectSource() As Boolean
      Get
         Return _IsSQLProtectSource
      End Get
      Set(value As Boolean)
         _IsSQLProtectSource = value
      End Set
   End Property
   ''' <summary>
   ''' Read straight from the row's SQLInstance and SQLDatabase columns; they are used together with
   ''' IsSQLProtectionPath and SqlAuthorizationType.
   ''' </summary>
   Public ReadOnly Property SqlServerName() As String
      Get
         Return m_RootPathRow.SQLInstance
      End Get
   End Property
   Public ReadOnly Property SqlDbName() As String
      Get
         Return m_RootPathRow.SQLDatabase
      End Get
   End Property
   Private _SqlDatabase As SPISqlDatabase
   Public Property SqlDatabase() As SPISqlDatabase
      Get
         Return _SqlDatabase
      End Get
      Set(value As SPISqlDatabase)
         _SqlDatabase = value
      End Set
   End Property

   ''' <summary>
   ''' Chooses the SQL login mode from Flags, and only SQL protection paths qualify. The Windows bit
   ''' is tested first, so Windows authentication wins when both bits are set. With neither bit set,
   ''' or on a non-SQL path, the result is Nohing. The bare If tests treat any nonzero masked value
   ''' as True.
   ''' </summary>
   Public ReadOnly Property SqlAuthorizationType() As SQL_DBAuthenticationCodes
      Get
         Dim CodeValue As SQL_DBAuthenticationCodes
         If IsSQLProtectionPath Then
            If (Flags And SureSyncEnums.RootPathFlags.ptWindowsAuthentication) Then
               CodeValue = SQL_DBAuthenticationCodes.WindowsAuthentication
            Else
               If (Flags And SureSyncEnums.RootPathFlags.ptMixedAuthentication) Then
                  CodeValue = SQL_DBAuthenticationCodes.MixedAuthentication
               Else
                  CodeValue = SQL_DBAuthenticationCodes.Nohing ' No authorization type set; setup error
               End If
            End If
         Else
            CodeValue = SQL_DBAuthenticationCodes.Nohing ' No authorization type set; setup error
         End If
         Return CodeValue
      End Get
   End Property
   ' Tracks the latest full backup
   Private m_LatestSQLCacheEntry As FileCacheEntry = Nothing
   Public Property MostRecentFullSQLBackup() As FileCacheEntry
      Get
         Return m_LatestSQLCacheEntry
      End Get
      Set
         m_LatestSQLCacheEntry = Value
      End Set
   End Property

   Private m_SPIFindData As New SPIFindData
   Private m_FindDataMembers As Queue(Of SPIFindDataMember)     ' Use as a FIFO queue to load up file cache entry names before posting to QMgr
   Private m_FirstFileMask As String
   Private m_CurSearchDrive As String

   ' A cumulative cache of backup files
   Private m_SQLBackupFilesCache As New List(Of FileCacheEntry)

   ' Controls output of messages that need to be sent in the correct sequence
   Private m_PendingMessages As New List(Of PendingMessage)

   ''' <summary>
   ''' Typed view of the raw row flags, used by the bit tests in SqlAuthorizationType.
   ''' </summary>
   Public ReadOnly Property Flags As SureSyncEnums.RootPathFlags
      Get
         Return CType(m_RootPathRow.Flags, SureSyncEnums.RootPathFlags)
      End Get
   End Property

   ' This is the user entered display path; it is the basis for QualifiedRootPath
   ' It was called Path (now PathWithSubstitutions)
   Private _PathWithSubstitutions As String
   ''' <summary>
   ''' Path exactly as stored in the row; QualifiedRootPath and the log messages use
   ''' PathWithSubstitutions instead.
   ''' </summary>
   Public ReadOnly Property Path() As String
      Get
         Return m_RootPathRow.Path
      End Get
   End Property

   Public ReadOnly Property FtpProfileId() As Integer
      Get
         Return m_RootPathRow.FtpProfileID
      End Get
   End Property
   ''' <summary>
   ''' True when the ptAbsoluteFtpPath bit is set on the row; this works alongside FtpProfileId,
   ''' which is read unchanged from the row.
   ''' </summary>
   Public ReadOnly Property FtpPathIsAbsolute As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptAbsoluteFtpPath) <> 0
      End Get
   End Property
   Public ReadOnly Property PathWithSubstitutions() As String
      Get
         Return _PathWithSubstitutions
      End Get
   End Property

   Public ActionPathIdx As Integer
   Public ReadOnly Property RootPathId() As Guid
      Get
         Return m_RootPathRow.RootPathId
      End Get
   End Property
   ''' <summary>
   ''' Always the bracketed form of QualifiedRootPath, because it passes SuppressLocal=False. For
   ''' example, service name "SRV1" and path "D:\Data" give "[SRV1]D:\Data".
   ''' </summary>
   Public ReadOnly Property DisplayName() As String
      Get
         Return Me(False)
      End Get
   End Property
   Private _MonitorDir As Boolean
   Public Property MonitorDir() As Boolean
      Get
         Return _MonitorDir
      End Get
      Set(value As Boolean)
         _MonitorDir = value
      End Set
   End Property
   ''' <summary>
   ''' The constructor sets this to SPIBase.DBDateZero rather than leaving the Date default.
   ''' </summary>
   Public Property SelfGenFilterPurgeTime() As Date
   Private _OriginalMonitorDir As Boolean
   Public Property OriginalMonitorDir() As Boolean
      Get
         Return _OriginalMonitorDir
      End Get
      Set(value As Boolean)
         _OriginalMonitorDir = value
      End Set
   End Property

   ''' <summary>
   ''' Reads and writes the ptPathFirstUse bit on the row object itself. Setting True ORs the bit
   ''' in, and setting False ANDs the mask with its complement, so every other flag bit is left
   ''' unchanged.
   ''' </summary>
   Public Property PathFirstUse() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptPathFirstUse) <> 0
      End Get
      Set(value As Boolean)
         If value Then
            m_RootPathRow.Flags = m_RootPathRow.Flags Or SureSyncEnums.RootPathFlags.ptPathFirstUse
         Else
            m_RootPathRow.Flags = m_RootPathRow.Flags And (Not SureSyncEnums.RootPathFlags.ptPathFirstUse)
         End If
      End Set
   End Property
   Private _AgentServer As SPIServerItem
   Public Property AgentServer() As SPIServerItem
      Get
         Return _AgentServer
      End Get
      Set(value As SPIServerItem)
         _AgentServer = value
      End Set
   End Property
   Private _Server As SPIServerItem
   Public Property Server() As SPIServerItem
      Get
         Return _Server
      End Get
      Set(value As SPIServerItem)
         _Server = value
      End Set
   End Property
   Private _Volume As VolumeInfo
   Public Property Volume() As VolumeInfo
      Get
         Return _Volume
      End Get
      Set(value As VolumeInfo)
         _Volume = value
      End Set
   End Property

   Private _BackupRootPath As String = ""
   Public ReadOnly Property BackupRootPath() As String
      Get
         Return _BackupRootPath
      End Get
   End Property

   ''' <summary>
   ''' Backed by the row; the setter writes only when the new value differs from the stored one.
   ''' </summary>
   Public Property BackupRetention() As Integer
      Get
         Return m_RootPathRow.BackupRetention
      End Get
      Set(value As Integer)
         If value <> m_RootPathRow.BackupRetention Then
            m_RootPathRow.BackupRetention = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' The setters of BackupPathReg1/2, PathUserId and PathPassword share one rule. An unchanged
   ''' value is ignored. Otherwise the value is kept if it is non-empty and starts with "*7", or if
   ''' SPICrypto.Symmetric.TranslateFrom returns non-empty text for it; anything else clears the
   ''' field to "". AndAlso binds tighter than OrElse, so these two tests are alternatives.
   ''' </summary>
   Private _BackupPathReg1 As String = ""
   Public Property BackupPathReg1() As String
      Get
         Return _BackupPathReg1
      End Get
      Set(value As String)
         If value <> _BackupPathReg1 Then
            If Len(value) > 0 AndAlso value.StartsWith("*7") OrElse
                  Len(SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(value, 1)) > 0 Then
               _BackupPathReg1 = value
            Else
               _BackupPathReg1 = ""
            End If
         End If
      End Set
   End Property

   ''' <summary>
   ''' Same acceptance rule as BackupPathReg1, but TranslateFrom is called with 2 instead of 1.
   ''' </summary>
   Private _BackupPathReg2 As String = ""
   Public Property BackupPathReg2() As String
      Get
         Return _BackupPathReg2
      End Get
      Set(value As String)
         If value <> _BackupPathReg2 Then
            If Len(value) > 0 AndAlso value.StartsWith("*7") OrElse
                  Len(SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(value, 2)) > 0 Then
               _BackupPathReg2 = value
            Else
               _BackupPathReg2 = ""
            End If
         End If
      End Set
   End Property

   Private _AltRootPath As String = ""
   Public ReadOnly Property AltRootPath() As String
      Get
         Return _AltRootPath
      End Get
   End Property

   Private _PathUserId As String = ""
   Public Property PathUserId() As String
      Get
         Return _PathUserId
      End Get
      Set(value As String)
         If value <> _PathUserId Then
            ' Uses TranslateFrom with 1, like BackupPathReg1.
            If Len(value) > 0 AndAlso value.StartsWith("*7") OrElse
                  Len(SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(value, 1)) > 0 Then
               _PathUserId = value
            Else
               _PathUserId = ""
            End If
         End If
      End Set
   End Property

   Private _PathPassword As String = ""
   Public Property PathPassword() As String
      Get
         Return _PathPassword
      End Get
      Set(value As String)
         If value <> _PathPassword Then
            ' Uses TranslateFrom with 2, like BackupPathReg2.
            If Len(value) > 0 AndAlso value.StartsWith("*7") OrElse
                  Len(SPILicenseLib.SPICrypto.Symmetric.TranslateFrom(value, 2)) > 0 Then
               _PathPassword = value
            Else
               _PathPassword = ""
            End If
         End If
      End Set
   End Property

   ''' <summary>
   ''' Subfolder prefix that IsFolderValid excludes; an empty string excludes nothing.
   ''' </summary>
   Private _NoScanSubDir As String = ""
   Public Property NoScanSubDir() As String
      Get
         Return _NoScanSubDir
      End Get
      Set(value As String)
         _NoScanSubDir = value
      End Set
   End Property

   Private _PathRetries As Integer
   Public Property PathRetries() As Integer
      Get
         Return _PathRetries
      End Get
      Set(value As Integer)
         _PathRetries = value
      End Set
   End Property
   Private _LastVolumeSerial As Integer
   Public Property LastVolumeSerial() As Integer
      Get
         Return _LastVolumeSerial
      End Get
      Set(value As Integer)
         _LastVolumeSerial = value
      End Set
   End Property
   Private _LastVolumeName As String
   Public Property LastVolumeName() As String
      Get
         Return _LastVolumeName
      End Get
      Set(value As String)
         _LastVolumeName = value
      End Set
   End Property
   Private _Validated As Boolean
   Public Property Validated() As Boolean
      Get
         Return _Validated
      End Get
      Set(value As Boolean)
         _Validated = value
      End Set
   End Property
   Private _UseChangeJournal As Boolean
   Public Property UseChangeJournal() As Boolean
      Get
         Return _UseChangeJournal
      End Get
      Set(value As Boolean)
         ' Acts only on a real change, and logs the new value only when logging is active.
         If (value <> _UseChangeJournal) Then
            _UseChangeJournal = value
            If (cSPI.cSPILog.LogIsActive) Then
               cSPI.cSPILog.InsertMsg(String.Format("{0} UseChangeJournal={1}", ModuleName, _UseChangeJournal), True, True)
            End If
         End If
      End Set
   End Property

   ''' <summary>
   ''' Starts at SPIBase.DBDateSafeMax rather than the Date default.
   ''' </summary>
   Public Property NextPathRetryTime() As Date = SPIBase.DBDateSafeMax
   Private _HadValidConnection As Boolean
   ReadOnly Property HadValidConnection() As Boolean
      Get
         Return _HadValidConnection
      End Get
   End Property
   Private _ArchiveCacheIdx As Integer
   Public Property ArchiveCacheIdx() As Integer
      Get
         Return _ArchiveCacheIdx
      End Get
      Set(value As Integer)
         _ArchiveCacheIdx = value
      End Set
   End Property
   Private _RelItem As JobItem
   Public Property RelItem() As JobItem
      Get
         Return _RelItem
      End Get
      Set(value As JobItem)
         _RelItem = value
      End Set
   End Property
   Private _FTPInfo As SPIFtpProperties
   Public Property FTPInfo() As SPIFtpProperties
      Get
         Return _FTPInfo
      End Get
      Set(value As SPIFtpProperties)
         _FTPInfo = value
      End Set
   End Property

   ''' <summary>
   ''' Never Nothing. It falls back to the fixed text "ComServerNameUnknown" when no ComService is
   ''' attached, so QualifiedRootPath and the log lines can still be formatted.
   ''' </summary>
   Public ReadOnly Property ComServiceName() As String
      Get
         If ComService Is Nothing Then
            Return "ComServerNameUnknown"
         Else
            Return ComService.DisplayName(False)
         End If
      End Get
   End Property

   Public ReadOnly Property IsFolderValid() As Boolean
      Get
         ' True only when the root is valid and the current job item's SubDir does not begin with
         ' NoScanSubDir. The check is a prefix match through Left: with NoScanSubDir "\Temp",
         ' SubDir "\Temp\A" is rejected, and so is "\TempFiles", because its first five characters
         ' are "\Temp".
         Return IsValid AndAlso (Len(NoScanSubDir) = 0 OrElse
                        Left(CurJobItem.SubDir, Len(NoScanSubDir)) <> NoScanSubDir)
      End Get
   End Property

   ''' <summary>
   ''' Default property, so Me(x) calls it. With SuppressLocal True, UNC and FTP roots return
   ''' PathWithSubstitutions alone. Every other case puts the service name in brackets first, for
   ''' example "[ComServerNameUnknown]C:\Sync" when no ComService is set.
   ''' </summary>
   Default ReadOnly Property QualifiedRootPath(ByVal SuppressLocal As Boolean) As String
      Get
         Dim ServiceName As String

         If SuppressLocal Then
            If RootPathInfo.IsUNC OrElse RootPathInfo.IsFTP Then
               Return PathWithSubstitutions
            End If
         End If
         ServiceName = ComServiceName
         Return "[" & ServiceName & "]" & PathWithSubstitutions
      End Get
   End Property

   ReadOnly Property ArchiveVersionInfo(ByVal ArchiveIndex As Integer) As FileCacheEntry
      Get
         ' Delegates to the current node item of RelItem, so RelItem and its CurrentNodeItem must
         ' exist.
         Return RelItem.CurrentNodeItem.ArchiveVersionInfo(Me, ArchiveIndex)
      End Get
   End Property

   ''' <summary>
   ''' Directories report CreateDate. Files report the later of CreateDate and ModificationDate, so
   ''' a file whose creation time is after its last modification returns its CreateDate.
   ''' </summary>
   ReadOnly Property CacheEventDate(ByVal Index As Integer) As Date
      Get ' Select and return correct date/time based on CacheType flags
         Dim CurCacheEntry As FileCacheEntry = RelItem.CurrentNodeItem.ArchiveVersionInfo(Me, Index)
         If CurCacheEntry.Directory Then ' Handle like a file in this archive
            Return CurCacheEntry.CreateDate
         Else
            If CurCacheEntry.CreateDate > CurCacheEntry.ModificationDate Then
               Return CurCacheEntry.CreateDate
            Else
               Return CurCacheEntry.ModificationDate
            End If
         End If
      End Get
   End Property

   Friend ReadOnly Property ArchiveFileVerIdx() As Integer
      Get
         Return m_ArchVersion.FileCacheIdx
      End Get
   End Property
   Friend ReadOnly Property ArchiveSelVerIdx() As Integer
      Get
         Return m_ArchVersion.SelVerIdx
      End Get
   End Property
   Friend ReadOnly Property IsArchiveRoot() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptArchive) <> 0
      End Get
   End Property
   Friend ReadOnly Property ArchiveClean() As Boolean
      Get
         Return (m_RootPathRow.Flags And SureSyncEnums.RootPathFlags.ptArchClean) <> 0
      End Get
   End Property
   Friend ReadOnly Property ArchiveSelVersionNum() As Integer
      Get
         ' Returns 0 when no archive version is selected.
         If m_ArchVersion Is Nothing Then
            Return 0
         Else
            Return m_ArchVersion.SelVersionNum
         End If
      End Get
   End Property
   ''' <summary>
   ''' Looks up the cache entry at FileCacheIdx. It returns 0 when either m_ArchVersion or that
   ''' entry is Nothing, and otherwise the entry's ArchVersion.
   ''' </summary>
   Friend ReadOnly Property ArchiveFileVersionNum() As Integer
      Get
         Dim CurCacheEntry As FileCacheEntry = Nothing
         If m_ArchVersion IsNot Nothing Then
            CurCacheEntry = RelItem.CurrentNodeItem.ArchiveVersionInfo(Me, m_ArchVersion.FileCacheIdx)
         End If
         If CurCacheEntry Is Nothing Then Return 0
         Return CurCacheEntry.ArchVersion
      End Get
   End Property
   ''' <summary>
   ''' Returns iNoArchiveType when no archive version is selected.
   ''' </summary>
   Friend ReadOnly Property ArchiveSelArchType() As ArchInternalTypes
      Get
         If m_ArchVersion Is Nothing Then
            Return ArchInternalTypes.iNoArchiveType
         Else
            Return m_ArchVersion.SelArchiveType
         End If
      End Get
   End Property
   ''' <summary>
   ''' Whenever m_ArchVersion is set, this needs an entry at FileCacheIdx, because it reads
   ''' ArchiveType from the looked-up entry directly.
   ''' </summary>
   Private ReadOnly Property ArchiveFileArchType() As ArchInternalTypes
      Get
         If m_ArchVersion Is Nothing Then
            Return ArchInternalTypes.iNoArchiveType
         Else
            Return RelItem.CurrentNodeItem.ArchiveVersionInfo(Me, m_ArchVersion.FileCacheIdx).ArchiveType
         End If
      End Get
   End Property
   Friend ReadOnly Property ArchiveSelAttr() As Integer
      Get
         Return m_ArchVersion.SelAttr
      End Get
   End Property
   Friend ReadOnly Property ArchiveVersionInfo() As ArchiveNativeVersion
      Get
         Return m_ArchVersion
      End Get
   End Property
   ''' <summary>
   ''' Parsed parts of the root path, initialised to a new SPIPathInfo. QualifiedRootPath reads its
   ''' IsUNC and IsFTP values, and the two RootPathParts_ properties below forward to it.
   ''' </summary>
   Friend Property RootPathInfo() As SPIPathInfo = New SPIPathInfo

   Friend Property RootPathParts_NetType() As Integer
      Get
         Return RootPathInfo.NetType
      End Get
      Set(value As Integer)
         RootPathInfo.NetType = value
      End Set
   End Property
   ''' <summary>
   ''' The getter asks RootPathInfo for the name with argument False, and the setter goes through
   ''' SetServerName.
   ''' </summary>
   Friend Property RootPathParts_ServerName() As String
      Get
         Return RootPathInfo.ServerName(False)
      End Get
      Set(value As String)
         RootPathInfo.SetServerName(value)
      End Set
   End Property

   Friend Property IsFtp() As Boolean
   Friend Property ReportedAsOffline() As Boolean
#End Region ' Properties for the SQL DB Row


   ''' <summary>
   ''' Creates RootFileHist and RootCacheEntry and sets the purge time before the traced block. It
   ''' then stores the row and claims the next RootIndex. Any exception is attached through
   ''' SPI_AssertErrAttach and rethrown, and SPIExit in Finally pairs with the SPIEnter call.
   ''' </summary>
   Public Sub New(RootPathRow As SyncSQLDBLib.RootPath)
      RootFileHist = New FileHist
      RootCacheEntry = New CacheEntryForRoot

      SelfGenFilterPurgeTime = SPIBase.DBDateZero

      Dim EnterId As Integer
      Try
         EnterId = cSPI.SPIEnter(ModuleName & "." & Reflection.MethodInfo.GetCurrentMethod.Name, SPIBase.EnterExitTraceLevels.cSillyTrace)
         m_RootPathRow = RootPathRow

         ' Reads and then increments the shared counter; RootIndex stays fixed after this.
         _RootIndex = s_NextRootIndex
         s_NextRootIndex = s_NextRootIndex + 1
         s_RootPathFromRootIndex.Add(RootIndex, Me)

         If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg(m_RootPathRow.ToString, True, True)

      Catch ex As Exception
         SPI_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cSPI.SPIExit(EnterId)
      End Try
   End Sub

   Private _InvalidateRequested As Boolean = False
   Public Property InvalidateRequested() As Boolean
      Get
         Return _InvalidateRequested
      End Get
      Set(value As Boolean)
         ' Acts only on a real change. Clearing the request also clears
         ' _InvalidateForConnectionLoss directly, so the connection-loss state never outlasts the
         ' request. The log line reads RelItem.RelIndex, so RelItem must be set.
         If (value <> _InvalidateRequested) Then
            _InvalidateRequested = value
            If Not _InvalidateRequested Then _InvalidateForConnectionLoss = False

            If (cSPI.cSPILog.LogIsActive) Then
               cSPI.cSPILog.InsertMsg(String.Format("{0}.InvalidateRequested {1}, RelIndex={2}, Root=[{3}]{4}",
                                               ModuleName, _InvalidateRequested, RelItem.RelIndex, ComServiceName, PathWithSubstitutions), True, True)
            End If
         End If
      End Set
   End Property

   Private _InvalidateForConnectionLoss As Boolean
   Public Property InvalidateForConnectionLoss() As Boolean
      Get
         Return _InvalidateForConnectionLoss
      End Get
      Set(value As Boolean)
         ' Always forwards to InvalidateRequested first, so setting False clears both flags
         ' through that setter. Setting True marks a connection loss only when ComService is not
         ' on the local machine; for a local root only InvalidateRequested is raised. Example: a
         ' remote root set True gets both flags, and IsValid later becoming True clears both.
         InvalidateRequested = value
         If (value <> _InvalidateForConnectionLoss) Then
            If (value) Then
               If Not ComService.OnLocalMachine Then ' Do not invalidate local
                  _InvalidateForConnectionLoss = value

                  If (cSPI.cSPILog.LogIsActive) Then
                     cSPI.cSPILog.InsertMsg(String.Format("{0}.InvalidateForConnectionLoss {1}, RelIndex={2}, Root=[{3}]{4}",
                                                     ModuleName, _InvalidateForConnectionLoss, RelItem.RelIndex, ComServiceName, PathWithSubstitutions), True, True)
                  End If
               End If
            End If
         End If
      End Set
   End Property

   Private _IsValid As Boolean = False

   Public Property IsValid() As Boolean
      Get
         Return _IsValid
      End Get
      Set(value As Boolean)
         ' On a change it logs without checking LogIsActive. On becoming valid it clears
         ' InvalidateRequested, and with it the connection-loss flag, and resets BackupPathIsValid
         ' to True. In either direction it wakes RelItem's thin backup thread if one exists and
         ' rebuilds the offline paths message, so RelItem must be set first.
         If value <> _IsValid Then
            _IsValid = value
            cSPI.cSPILog.InsertMsg(ModuleName & ".IsValid set to " & CStr(_IsValid) & ", RelItem Index=" & CStr(RelItem.RelIndex), True, True)

            If _IsValid Then InvalidateRequested = False

            If _IsValid Then
               BackupPathIsValid = True 'reset each time we validate a path
            End If

            If RelItem.Roots.clsThinBackups IsNot Nothing Then
               RelItem.Roots.clsThinBackups.WakeBackupThread()
            End If

            Globals.cProgress.BuildOfflinePathsMsg()
         End If
      End Set
   End Property

   ''' <summary>
   ''' Starts True and is set back to True whenever IsValid becomes True.
   ''' </summary>
   Private _BackupPathIsValid As Boolean = True
   Public Property BackupPathIsValid() As Boolean
      Get
         Return _BackupPathIsValid
      End Get
      Set(value As Boolean)
         _BackupPathIsValid = value
      End Set
   End Property

   ''' <summary>
   ''' Read by ComServiceName, QualifiedRootPath and InvalidateForConnectionLoss. The last calls
   ''' OnLocalMachine on it without a Nothing check, so it must be set before that property is set
   ''' True.
   ''' </summary>
   Private _ComService As SPIComServiceSetLib.ComServiceItem
   Public Property ComService() As SPIComServiceSetLib.ComServiceItem
      Get
         Return _ComService
      End Get
      Set(value As SPIComServiceSetLib.ComServiceItem)
         _ComService = value
      End Set
   End Property

   Private _ReadFolderException As Exception
   Private _EndOfBrowsedFolder As Boolean

#End Region ' Properties

End Class
End Namespace
