' Holds state shared across the library in module-level Friend fields: the database create/open
' choice, which utility dialog is active, old and new database connections, and common service
' objects. Only g_DBCopyStart has an initial value here, so the other fields must be assigned
' before use. It also provides two helpers, one that forwards exceptions to cSyncCommon and one
' that deletes a file with retries.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Windows
Imports DorleTra
Imports SyviRel
Imports GalbeTec

Module Globals
#Region "Enumeration"
  Friend Enum DatabaseMethod
    CreateNewJet = 1
    OpenExistingJet = 2
    CreateNewSQL = 4
    OpenExistingSQL = 5
  End Enum
#End Region

#Region "Global Declarations"
  Const ModuleName As String = "Globals"

  ''' <summary>
  ''' Takes one of the UtilDialog_ constants declared below.
  ''' </summary>
  Friend UtilDialog As Integer
  Friend Const UtilDialog_UpgradeDB As Integer = 6
  Friend Const UtilDialog_CreateDB As Integer = 7
  Friend Const UtilDialog_CopyDB As Integer = 8

  Friend CancelRequested As Boolean
  Friend cOldAdoNet As SyviRel.MELRADEXAdoNet
  Friend OldDB_OleConnection As System.Data.OleDb.OleDbConnection
  Friend OldDB_SQLConnection As System.Data.SqlClient.SqlConnection
  Friend cAdoNet As SyviRel.MELRADEXAdoNet
  Friend cSyncDBAccess As SyncDBLib.SyncDBAccess
  Friend cSyncCommon As SyncCommonLib.SyncCommon
  Friend g_WPFThemes As WPFTheme

  Friend g_DBCopyStart As Date = #1/1/1900# ' date the destination database was copied from the source database.

  Friend UserMethod As DatabaseMethod
  Friend Const MaxUpdatesInTrans = 200
#End Region

  ''' <summary>
  ''' Reports the exception through cSyncCommon with critical message styling.
  ''' </summary>
  Friend Sub AssertDebugNotify(ByVal ex As Exception)
    cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
  End Sub

  ' Try to delete a file for up to 10 seconds
  Public Sub DeleteFileWithRetry(ByVal FilePath As String)
    ' The deadline is in UTC, so local clock shifts do not stretch or shorten the retry window.
    Dim RetryTime As DateTime = DateTime.UtcNow.AddSeconds(10)

    While True
      Try
        If File.Exists(FilePath) Then
          ' Attributes such as read-only are cleared first so the delete is not refused for them.
          File.SetAttributes(FilePath, FileAttributes.Normal)
          File.Delete(FilePath)
        End If
        ' A file that is already gone counts as success.
        Exit While
      Catch ex As IOException
        If DateTime.UtcNow > RetryTime Then Throw
        cMELRADEX.MELRADEX_Sleep(250, False)
      End Try
    End While
  End Sub

End Module
