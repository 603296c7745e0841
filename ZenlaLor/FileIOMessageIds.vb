' The names of the file-IO service's messages (MELRADEX_Msg / SPI_Msg numbers) and error numbers as
' its callers give them. The message texts are hidden and not in the repo (MELRADEX_Msg gives
' "Undefined Msg: N" for each); the numbers are ours, in declaration order above the numbers the
' code gives (up to 6993).

''' <summary>Message numbers of FileTask and FileIOService.</summary>
Friend NotInheritable Class MELRADEXMsg
  Public Const eAction_File_Security As Integer = 7001
  Public Const eNTFS_security_not_set_due_to_file_problem As Integer = 7002
  Public Const eArchFileSecurityNotChanged As Integer = 7003
  Public Const eNTFS_SecurityPermission_are_not_copied As Integer = 7004
  Public Const eUnknownSourceReadFailure As Integer = 7005
  Public Const eFolderCreationFailed As Integer = 7006
  Public Const eArchiveDirectoryCreation As Integer = 7007
  Public Const eDeleteFailed_FileNotFound As Integer = 7008
  Public Const eFailureWhileFolderDelete_SourcePathNotFound As Integer = 7009
  Public Const eSOURCE_DIR_NOT_EMPTY As Integer = 7010
  Public Const eFailureWhileFolderDelete_SourcePathNotAccessible As Integer = 7011

  ''' <summary>Message numbers that also serve as a request's error code (never 0, which is success).</summary>
  Public Enum MsgIds As Integer
    FileTaskNoLongerRunning = 7101
    LoginFailed_check_username_and_password
  End Enum
End Class

''' <summary>Message numbers of FileIOItem.</summary>
Friend Enum MELRADEXSysMsg As Integer
  msgUnableReadFile = 7201
  msgNotFTP
End Enum

''' <summary>Message numbers of FileTask's rename and alter.</summary>
Friend Enum msgEnum As Integer
  DomainError_FILEPATHREQUIRED = 7301
  InvalidFTPRenameCmd0
  InvalidFTPRenameCmd1
  FilePermissionFormatStr
  FolderRenamedPath
  FileRenamedPath
  InvalidFilePermissions0
  FileRenameFailed
  DeniedAccessIgnoreContinue
  RenameFileFailSharingViolation
  FolderRenamed
  FileRenamed
  RenameFailedDestinationPath0
  InvalidFilePermission1
  OverwriteSecurity
  FileAlterFailed
  FileAttributesAltered
  ErrorCheckingObject
End Enum

''' <summary>The event categories of FileTask's exceptions, under the MELRADEXCommon.EventCategory values they stand for.</summary>
Friend NotInheritable Class cError
  Public Enum errCategories As Short
    errUnknownError = DorleTra.MELRADEXCommon.EventCategory.Unknown
    errInformational = DorleTra.MELRADEXCommon.EventCategory.Informational
    errDatabase = DorleTra.MELRADEXCommon.EventCategory.DBError
  End Enum
End Class

''' <summary>
''' MELRADEXErr_Number values of a failed copy's close (FileTask.DestinationsOpenClose): a Windows
''' error attached as a DLL error code is stored negated (MELRADEX_ErrAttach), as
''' FileTask.CopyOpenSource tests -5, -32 and -33.
''' </summary>
Friend Enum MELRADEX_Error_Values As Integer
  Access_Denied = -5                                        ' ERROR_ACCESS_DENIED
  Sharing_violation = -32                                   ' ERROR_SHARING_VIOLATION
  File_cannot_be_copied_because_100_percent_locked = -33    ' ERROR_LOCK_VIOLATION
End Enum

''' <summary>
''' SPIErr_Number values of a failed rename (FileTask.RenameAndAlter), on the same negated Windows
''' errors. A failure that carries no Windows error (0) is an exception of the common code.
''' </summary>
Friend Enum SPIErrors As Integer
  BasicCommonException = 0
  RenameFailableErrors = -5                                 ' ERROR_ACCESS_DENIED
  InvalidRename = -123                                      ' ERROR_INVALID_NAME (ours)
  SharingViolation = -32                                    ' ERROR_SHARING_VIOLATION
End Enum

''' <summary>Kinds of object in ActionPath.StorageType: a folder of the file system (MFTEnums.StorageTypes.WindowsFileSystem).</summary>
Friend Enum MELRADEXCoreObjectTypes As Integer
  Folder = PelneVex.MFTEnums.StorageTypes.WindowsFileSystem
End Enum
