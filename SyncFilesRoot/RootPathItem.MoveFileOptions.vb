' Defines combinable bit flags, nested in RootPathItem, that select how a file move behaves.
Imports Microsoft.VisualBasic
Imports System
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports MELRADEXFileIOShared
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib
Imports SyncLicenseLib

Imports SyncSQLDBLib
Imports SyncCommonLib


Imports System.Data.Objects
Imports System.Data.EntityClient
Imports System.Data.Objects.DataClasses
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient


Imports WelreRix

Imports SyncQMgrLib
Imports MELRADEXComConfigLib
Imports QuaroTo
Imports SyncObjSecurityLib
Imports SyncQMgrLib.ClientQueueMgr
Imports MELRADEXComServiceSetLib
Imports MELRADEXComConfigLib.ConfigMgr
Imports MELRADEXStdBaseWLib
Imports Microsoft.Win32
Imports System.Data.Entity.Core.Objects


Namespace SyncFilesRoot


	Partial Friend Class RootPathItem
        Implements IDisposable

		''' <summary>
		''' Flags lets members be combined with Or; no member is zero, so a value of zero means no
		''' option is set.
		''' </summary>
		<Flags>
		Public Enum MoveFileOptions
			''' <summary>
			''' Each value is its own bit: REPLACE_EXISTING Or WRITE_THROUGH gives 9, and And with 8
			''' still finds write-through.
			''' </summary>
			MOVEFILE_REPLACE_EXISTING = 1
			MOVEFILE_COPY_ALLOWED = 2
			MOVEFILE_DELAY_UNTIL_REBOOT = 4
			MOVEFILE_WRITE_THROUGH = 8
		End Enum



	End Class

End Namespace
