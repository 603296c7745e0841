' Uses SQL Server Management Objects (SMO) to browse servers, databases and staged backup files,
' and to run backup, restore, verify and recovery operations against one instance at a time.
' Browse requests enter through ProcessBrowseRequest. It can impersonate a Windows account, passes
' the request by type to a paged enumerator, and hands the filled request back through the
' ReturnDelegate. Each enumerator keeps its cursor in instance fields (a DataTable row index, a
' database collection index or an open find handle), so a First request must come before Next
' requests, and a Close request resets that cursor. All server work goes through CreateServer,
' which caches one connection per instance name, while the history and state queries open separate
' copies of it. Backup, restore and verify start SMO asynchronously and wait on a shared event
' that the Complete handler signals, calling the caller's activity delegate about every ten
' seconds while they run.
Option Strict Off
Imports System.ComponentModel
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Collections.Generic

Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Sdk
Imports MELRADEXLicenseLib4.MELRADEXCrypto
Imports MELRADEXFileIOShared
Imports PelneVex
Imports PelneVex.MELRADEXEnums
Imports Microsoft.Data.SqlClient
Imports System.Threading

''' <summary>
''' One instance holds one cached connection, one cursor per browse family and at most one running
''' backup or restore, so concurrent operations need separate instances.
''' </summary>
Public Class MELRADEXSql

  Private Const ModuleName As String = "MELRADEXSql"

  ''' <summary>
  ''' This is the cursor for paged server browsing. It names the next row to return, and both First
  ''' and Close requests set it back to 0.
  ''' </summary>
  Private m_SQLdtIndex As Integer = 0 'Index into m_dt_SQLServers
  ''' <summary>
  ''' CreateServer replaces the connection and the Server built on it together whenever the
  ''' requested instance name differs from the cached one. Every operation in this class runs
  ''' through them.
  ''' </summary>
  Private m_SQLServer As Server
  Private m_SrvConnection As ServerConnection
  ''' <summary>
  ''' This is a snapshot taken by a database browse First request. Later Next requests and
  ''' single-database lookups read from it rather than from a fresh server query.
  ''' </summary>
  Private m_SrvDbCollection As DatabaseCollection 'Collection database for current server
  ''' <summary>
  ''' It is set to 0 by First, Close and single-database requests, and advanced once for each
  ''' database placed in a page.
  ''' </summary>
  Private m_NextDbIdx As Integer = 0 'Index into m_SrvDbCollection
  ''' <summary>
  ''' Both are declared WithEvents so their Complete events reach m_BackupObj_Complete. Each is
  ''' non-Nothing only while DoBackup or DoRestore is running, which is how CancelActiveTask finds
  ''' the operation to abort.
  ''' </summary>
  Private WithEvents m_RestoreObj As Restore = Nothing
  Private WithEvents m_BackupObj As Backup = Nothing
  Private m_dtSQLServers As DataTable = Nothing
  Private m_MELRADEXSqlId As Guid = Guid.NewGuid()
  Private m_ReturnDelegate As ReturnDelegate = Nothing
  ''' <summary>
  ''' These hold the impersonation started by SetImpersonation and the logon token behind it.
  ''' ProcessBrowseRequest undoes the context and closes the token in its Finally block, so both
  ''' live for one request.
  ''' </summary>
  Private m_CurrentImpersonationContext As WindowsImpersonationContext = Nothing
  Private m_CurrentLogonHandle As IntPtr = IntPtr.Zero
  Private m_SQLServerInstanceName As String = Nothing
  Private m_DBBackupType As SQL_BackupTypes = Nothing
  Private m_DBAuthType As SQL_DBAuthenticationCodes = Nothing
  ''' <summary>
  ''' The three Shared lists are built on first read and then returned as the same instance to every
  ''' caller and every MELRADEXSql object. Their construction takes no lock.
  ''' </summary>
  Private Shared m_SqlBackupTypes As ObservableCollection(Of BackupTypeItem) = Nothing
  Private Shared m_DBAuthTypes As ObservableCollection(Of DBAuthItem) = Nothing
  Public Delegate Sub ActivityCheckDelegate()
  ''' <summary>
  ''' DoBackup, DoRestore and VerifyBackup each reset this event and wait on it, and
  ''' m_BackupObj_Complete sets it. Because the event is shared, a Complete signal ends whichever of
  ''' those waits is active on this instance.
  ''' </summary>
  Private m_ActivityCheckEvent As New System.Threading.ManualResetEvent(False)
  Private Shared m_RestoreRecoveryStates As ObservableCollection(Of MELRADEXSql.RestoreRecoveryState)
  ''' <summary>
  ''' The find handle stays open between staging browse requests. First opens it, Next continues
  ''' from it, and Close or any exception during a staging browse closes it.
  ''' </summary>
  Private m_FindHandle As PelneVex.MELRADEXSafeFindHandle = Nothing
  ''' <summary>
  ''' It is attached to the PercentComplete event of each backup and restore. With
  ''' PercentCompleteNotification set to 1, SMO raises that event for each percent of progress.
  ''' </summary>
  Public Property PercentCompleteEventHandler As Smo.PercentCompleteEventHandler = Nothing

  Public Class BackupTypeItem
    Public Property DisplayName As String
    Public Property TypeCode As SQL_BackupTypes
  End Class

  Public Class DBAuthItem
    Public Property TypeName As String
    Public Property TypeCode As SQL_DBAuthenticationCodes
  End Class

  Public Class RestoreRecoveryState
    Public Property DisplayName As String
    Public Property RecoverState As SQL_RecoveryStates
    Public Property Description As String
  End Class

  Public Sub New(ByVal MELRADEXCls As DorleTra.MELRADEXCommon, ByVal ReturnDelegate As ReturnDelegate)

    ' cMELRADEX is assigned before the Try because RoutinePush and the RoutinePop in Finally both
    ' go through it. It is set through the type, so the last instance constructed supplies it for
    ' every instance.
    MELRADEXCommonSource.cMELRADEX = MELRADEXCls

    Dim iMELRADEXStackLevelPushed As Integer
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name, DorleTra.MELRADEXCommon.EventCategory.Informational)

      MELRADEXCommonSource.cMELRADEX.TraceDLLVersion()

      ' The delegate controls two things in ProcessBrowseRequest: with Nothing, no impersonation
      ' is attempted and no result is handed back.
      m_ReturnDelegate = ReturnDelegate

      MELRADEXCommonSource.MELRADEX_MsgToken(-5593029553075589248, True)

    Catch ex As Exception
      ' Failures are attached to the shared error state and rethrown, so a failed construction
      ' produces no instance.
      MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  ''' <summary>
  ''' This is a random identifier made when the instance is constructed, giving each instance its
  ''' own value.
  ''' </summary>
  Public ReadOnly Property MelradexSqlId() As Guid
    Get
      Return m_MELRADEXSqlId
    End Get
  End Property

  Public Property DBBackupType As SQL_BackupTypes
    Get
      Return m_DBBackupType
    End Get
    Set(ByVal Value As SQL_BackupTypes)
      m_DBBackupType = Value
    End Set
  End Property

  ''' <summary>
  ''' Authentication to be used to connect to database.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property DBAuthType As SQL_DBAuthenticationCodes
    Get
      Return m_DBAuthType
    End Get
    Set(ByVal Value As SQL_DBAuthenticationCodes)
      m_DBAuthType = Value
    End Set
  End Property

  ''' <summary>
  ''' SQL instance name to be used.  If not specified it defaults to the current machine.
  ''' The default instance only needs to be supplied.  Named instances need to be in the form
  ''' Machine_Name/Instance_Name.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property SQLServerInstanceName As String
    Get
      Return m_SQLServerInstanceName
    End Get
    Set(ByVal Value As String)
      m_SQLServerInstanceName = Value
    End Set
  End Property

  ''' <summary>
  ''' Handles out going results
  ''' </summary>
  ''' <param name="BrowseRequest"></param>
  ''' <remarks></remarks>
  Public Delegate Sub ReturnDelegate(ByVal BrowseRequest As MELRADEXFileIOShared.BrowseRequest)

  ''' <summary>
  ''' List of all the backup types supported by MELRADEX.  This should be a read only property to
  ''' ensure that list is not modified.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared ReadOnly Property SqlBackupTypes() As ObservableCollection(Of BackupTypeItem)
    Get
      ' The list is built once, on the first read, holding Full, Differential and Log in that
      ' order. Later reads return the same collection.
      If m_SqlBackupTypes Is Nothing Then
        m_SqlBackupTypes = New ObservableCollection(Of BackupTypeItem)
        Dim cBacktTypeItem As BackupTypeItem

        cBacktTypeItem = New BackupTypeItem
        cBacktTypeItem.DisplayName = "Full"
        cBacktTypeItem.TypeCode = SQL_BackupTypes.Full
        m_SqlBackupTypes.Add(cBacktTypeItem)

        cBacktTypeItem = New BackupTypeItem
        cBacktTypeItem.DisplayName = "Differential"
        cBacktTypeItem.TypeCode = SQL_BackupTypes.Diifferential
        m_SqlBackupTypes.Add(cBacktTypeItem)

        cBacktTypeItem = New BackupTypeItem
        cBacktTypeItem.DisplayName = "Log"
        cBacktTypeItem.TypeCode = SQL_BackupTypes.Log
        m_SqlBackupTypes.Add(cBacktTypeItem)

      End If

      Return m_SqlBackupTypes
    End Get
  End Property

  ''' <summary>
  ''' Authentication types.  This should be a read only property to ensure
  ''' the list is not modified.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared ReadOnly Property DBAuthTypes() As ObservableCollection(Of DBAuthItem)
    Get
      ' There are two entries, Windows first and then SQL Server authentication. CreateServer acts
      ' on these two codes.
      If m_DBAuthTypes Is Nothing Then
        m_DBAuthTypes = New ObservableCollection(Of DBAuthItem)
        m_DBAuthTypes.Add(New DBAuthItem With {.TypeName = "Windows Authentication", _
                                               .TypeCode = SQL_DBAuthenticationCodes.WindowsAuthentication})

        m_DBAuthTypes.Add(New DBAuthItem With {.TypeName = "SQL Server Authentication", _
                                              .TypeCode = SQL_DBAuthenticationCodes.SQLServerAuthentication})
      End If

      Return m_DBAuthTypes
    End Get
  End Property

  Public Shared ReadOnly Property RestoreRecoveryStates() As ObservableCollection(Of RestoreRecoveryState)
    Get
      Dim cState As RestoreRecoveryState
      ' There are three recovery choices. DoRestore maps both RestoringState and StandByState to
      ' NoRecovery, and StandByState additionally gets a standby undo file.
      If m_RestoreRecoveryStates Is Nothing Then
        m_RestoreRecoveryStates = New ObservableCollection(Of RestoreRecoveryState)

        cState = New RestoreRecoveryState
        cState.RecoverState = SQL_RecoveryStates.NoRecoveryState
        cState.DisplayName = "Restore in ready state"
        cState.Description = "Leaves the database ready to use." & vbCrLf & "Additional backups other than fulls cannot be restored." & vbCr & "SQL refers to this mode as Restore with Recovery."
        m_RestoreRecoveryStates.Add(cState)

        cState = New RestoreRecoveryState
        cState.RecoverState = SQL_RecoveryStates.RestoringState
        cState.DisplayName = "Allow additional restores"
        cState.Description = "Leaves the database in Restoring state." & vbCrLf & "Allows further transaction logs to be restored." & vbCrLf & "SQL refers to this mode as Restore with NoRecovery."
        m_RestoreRecoveryStates.Add(cState)

        cState = New RestoreRecoveryState
        cState.RecoverState = SQL_RecoveryStates.StandByState
        cState.DisplayName = "Restore with Standby"
        cState.Description = "Leave the database in read-only mode. Undo uncommitted transactions but save the undo actions in a standby file so that recovery effects can be reversed."
        m_RestoreRecoveryStates.Add(cState)

      End If
      Return m_RestoreRecoveryStates
    End Get
  End Property

  ''' <summary>
  ''' Entry point to handle browse requests from server.
  ''' </summary>
  ''' <param name="Request"></param>
  ''' <remarks></remarks>
  Public Sub ProcessBrowseRequest(ByVal Request As Object)
    Dim cBrowseRequest As BrowseRequest = Nothing
    Dim iMELRADEXStackLevelPushed As Integer
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessBrowseRequest", DorleTra.MELRADEXCommon.EventCategory.Informational)
      ' The parameter is typed Object, which fits a WaitCallback-style signature. Any object that
      ' is not a BrowseRequest is logged and dropped with no reply through the ReturnDelegate.
      If TypeOf Request Is MELRADEXFileIOShared.BrowseRequest Then
        cBrowseRequest = DirectCast(Request, MELRADEXFileIOShared.BrowseRequest)

        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
          MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0}", cBrowseRequest), True, True)
        End If

        ' Impersonation happens only when a return delegate exists. Its Boolean result is not
        ' checked, so a failed logon leaves the request running under the thread's current
        ' identity.
        If m_ReturnDelegate IsNot Nothing Then
          SetImpersonation(cBrowseRequest.AgentReg1, cBrowseRequest.AgentReg2)
        End If
        ' Each request family has its own cursor field, but database and staging browses share the
        ' single cached connection built by CreateServer.
        Select Case cBrowseRequest.RequestType
          Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLServerBrowseFirst, _
                  MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLServerBrowseNext, _
                  MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLServerBrowseClose
            EnumerateSQLServers(cBrowseRequest)
          Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLDBBrowseFirst, _
               MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLDBBrowseNext, _
               MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLDBBrowseClose
            EnumerateServerDbs(cBrowseRequest)

          Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLStagingBrowseFirst, _
               MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLStagingBrowseNext, _
               MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLStagingBrowseClose
            EnumerateStagingPath(cBrowseRequest)

          Case Else
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unknown request type {0} passed.", cBrowseRequest.RequestType), True, True)
            End If
            ' An unknown type is reported through ExceptionData instead of being thrown, so the
            ' caller still receives the request back through the delegate.
            cBrowseRequest.ExceptionData = New DorleTra.MELRADEXExceptionData(-1, String.Format("Unknown request type {0} passed.", cBrowseRequest.RequestType), DorleTra.MELRADEXCommon.EventSeverity.Exception, DorleTra.MELRADEXCommon.EventCategory.SystemFailure)
        End Select

        ' The same request object is handed back, now carrying EnumeratedObjects, Flags or
        ' ExceptionData as set by the handler that ran.
        If m_ReturnDelegate IsNot Nothing Then
          m_ReturnDelegate.Invoke(cBrowseRequest)
        End If

      Else
        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
          MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Passed object not a BrowseRequest.  Ignored.", True, True)
        End If
      End If

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)

    Finally
      ' Impersonation is undone here on every exit path, before the logon token is closed, so the
      ' thread returns to its original identity after each request.
      If m_CurrentImpersonationContext IsNot Nothing Then

        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
          MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Dropping previous impersonation", True, True)
        End If

        m_CurrentImpersonationContext.Undo()
        m_CurrentImpersonationContext.Dispose()
        m_CurrentImpersonationContext = Nothing

        If m_CurrentLogonHandle <> IntPtr.Zero Then
          PelneVex.WinAPIs.CloseHandle(m_CurrentLogonHandle)
          m_CurrentLogonHandle = IntPtr.Zero
        End If

      End If
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
      MELRADEXCommonSource.cMELRADEX.ThreadRelease()
    End Try
  End Sub

  ''' <summary>
  ''' Enumerate all the databases for the specified server and returns a list
  ''' of the database names.  
  ''' </summary>
  ''' <param name="ServerInstanceName"></param>
  ''' <param name="AuthType"></param>
  ''' <param name="AgentReg1"></param>
  ''' <param name="AgentReg2"></param>
  ''' <remarks></remarks>
  Public Function EnumerateServerDbs(ByVal ServerInstanceName As String, _
                                     ByVal AuthType As SQL_DBAuthenticationCodes, _
                                     Optional ByVal AgentReg1 As String = "", _
                                     Optional ByVal AgentReg2 As String = "") As List(Of String)

    Dim iMELRADEXStackLevelPushed As Integer
    Dim lstDbNames As New List(Of String)
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".EnumerateServerDbs", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' A matching cached connection is reused. AuthType and the encrypted credentials only take
      ' effect when a new connection has to be built.
      CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)

      ' Reading Databases makes SMO connect, so an unreachable instance or a rejected login
      ' surfaces here. It is reported and then rethrown to the caller.
      For Each sdb As Smo.Database In m_SQLServer.Databases
        lstDbNames.Add(sdb.Name)
      Next

      ' These are stored only after enumeration succeeds.
      SQLServerInstanceName = ServerInstanceName
      DBAuthType = AuthType

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      Throw
    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try

    Return lstDbNames
  End Function

  ''' <summary>
  ''' Enumerates information about a specific database or about all the database on a specific server.
  ''' </summary>
  ''' <param name="Request"></param>
  ''' <remarks></remarks>
  Public Sub EnumerateServerDbs(ByRef Request As MELRADEXFileIOShared.BrowseRequest)
    Dim iMELRADEXStackLevelPushed As Integer
    Dim iDbCount As Integer
    Dim MELRADEXDbNames As New List(Of MELRADEXFileIOShared.MELRADEXSqlDatabase)
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".EnumerateServerDbs", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' First builds the connection from the request and snapshots the server's Databases
      ' collection for later pages. Next reuses that snapshot as it is, and Close only rewinds the
      ' cursor.
      Select Case Request.RequestType
        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLDBBrowseFirst
          Dim AuthType As SQL_DBAuthenticationCodes
          AuthType = SQL_DBAuthenticationCodes.WindowsAuthentication
          ' Flags is a bit set. The UseSQLServerAuth bit selects SQL Server authentication, and
          ' without it Windows authentication is used.
          If CBool(Request.Flags And BrowseRequest.BrowseFlags.UseSQLServerAuth) Then
            AuthType = SQL_DBAuthenticationCodes.SQLServerAuthentication
          End If

          CreateServer(Request.SQLServer, AuthType, Request.SQLReg1, Request.SQLReg2)

          m_SrvDbCollection = m_SQLServer.Databases
          m_NextDbIdx = 0

        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLDBBrowseClose

          m_NextDbIdx = 0
          Exit Sub

      End Select

      'The request is for a specific database
      If Not String.IsNullOrEmpty(Request.Path) Then
        ' A non-empty Path asks for one database by name, looked up in the collection taken by the
        ' most recent First request. When no such database exists, ExceptionData carries a message
        ' formatted with the server and database names.
        Dim sdb As Smo.Database = m_SrvDbCollection(Request.Path)
        If sdb Is Nothing Then
          Request.ExceptionData = New DorleTra.MELRADEXExceptionData(-1, _
                                                                     String.Format(MELRADEXCommonSource.MELRADEX_Msg(5863, New String() {}), Request.SQLServer, Request.Path), _
                                                                     DorleTra.MELRADEXCommon.EventSeverity.Exception, _
                                                                     DorleTra.MELRADEXCommon.EventCategory.SystemFailure)
        Else
          Dim MELRADEXDbName As New MELRADEXFileIOShared.MELRADEXSqlDatabase

          MELRADEXDbName.DBName = sdb.Name
          MELRADEXDbName.LastBkupDate = sdb.LastBackupDate
          MELRADEXDbName.LastDiffBackupDate = sdb.LastDifferentialBackupDate
          MELRADEXDbName.LastLogBackupDate = sdb.LastLogBackupDate
          MELRADEXDbName.Status = sdb.Status
          ' A database in Restoring state reports its restore history, and any other state reports
          ' its backup history. A history error is only logged and leaves BackupFileList unset.
          If MELRADEXDbName.Status = Microsoft.SqlServer.Management.Smo.DatabaseStatus.Restoring Then
            Dim MELRADEXEx As DorleTra.MELRADEXException = Nothing
            Dim lstRestoreHistory As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile) = GetRestoreHistory(MELRADEXDbName.DBName, MELRADEXEx)
            If MELRADEXEx IsNot Nothing Then
              If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating restore history - {0}", MELRADEXEx), True, True)
              End If
            ElseIf lstRestoreHistory IsNot Nothing Then
              MELRADEXDbName.BackupFileList = lstRestoreHistory.ToArray
            End If

          Else
            Dim MELRADEXEx As DorleTra.MELRADEXException = Nothing
            Dim lstBackupHistory As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile) = GetBackupHistory(MELRADEXDbName.DBName, MELRADEXEx)
            If MELRADEXEx IsNot Nothing Then
              If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
                MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating backup history - {0}", MELRADEXEx), True, True)
              End If
            ElseIf lstBackupHistory IsNot Nothing Then
              MELRADEXDbName.BackupFileList = lstBackupHistory.ToArray
            End If
          End If

          'Generate the list of files
          Dim filelst As New List(Of SqlFileItem)
          ' File enumeration errors are logged and swallowed. The entry is still returned, with an
          ' empty or partial FileList.
          Try
            For Each fg As FileGroup In sdb.FileGroups
              For Each dbf As DataFile In fg.Files
                Dim SqlFi As New SqlFileItem
                With SqlFi
                  .FileName = dbf.FileName
                  .LogicalName = dbf.Name
                  .GroupName = ""
                  If Not IsDBNull(fg.Name) Then
                    .GroupName = fg.Name
                  End If
                  .IsLogFile = False
                End With
                filelst.Add(SqlFi)
              Next
            Next

            For Each ldf As LogFile In sdb.LogFiles
              Dim SqlFi As New SqlFileItem
              SqlFi.FileName = ldf.FileName
              SqlFi.LogicalName = ldf.Name
              SqlFi.IsLogFile = True
              SqlFi.GroupName = ""
              filelst.Add(SqlFi)
            Next
          Catch ex As Exception
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unable to enumerate file list - {0}", ex.Message), True, True)
            End If
          End Try

          MELRADEXDbName.FileList = filelst.ToArray

          ' A single-database answer is a one-element array flagged as the last item, so the
          ' caller sends no Next request for it.
          Request.EnumeratedObjects = New Object(0) {}
          Request.EnumeratedObjects(0) = MELRADEXDbName
          Request.Flags = Request.Flags Or MELRADEXFileIOShared.BrowseRequest.BrowseFlags.LastItemInDirectory
        End If

        m_NextDbIdx = 0
        Exit Sub
      End If

      ' Each call returns at most NumberToReturn databases starting at m_NextDbIdx. For example, 5
      ' databases with NumberToReturn 2 return indexes 0-1, then 2-3, then 4; the third call
      ' leaves the cursor at 5, equal to Count, and sets LastItemInDirectory.
      iDbCount = 0
      Do While m_NextDbIdx < m_SrvDbCollection.Count
        If iDbCount >= Request.NumberToReturn Then Exit Do

        Dim MELRADEXDbName As New MELRADEXFileIOShared.MELRADEXSqlDatabase

        MELRADEXDbName.DBName = m_SrvDbCollection(m_NextDbIdx).Name
        MELRADEXDbName.LastBkupDate = m_SrvDbCollection(m_NextDbIdx).LastBackupDate
        MELRADEXDbName.LastDiffBackupDate = m_SrvDbCollection(m_NextDbIdx).LastDifferentialBackupDate
        MELRADEXDbName.LastLogBackupDate = m_SrvDbCollection(m_NextDbIdx).LastLogBackupDate
        MELRADEXDbName.Status = m_SrvDbCollection(m_NextDbIdx).Status
        ' This repeats the single-database branch above for each database in the page, so the two
        ' need matching changes.
        If MELRADEXDbName.Status = Microsoft.SqlServer.Management.Smo.DatabaseStatus.Restoring Then
          Dim MELRADEXEx As DorleTra.MELRADEXException = Nothing
          Dim lstRestoreHistory As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile) = GetRestoreHistory(MELRADEXDbName.DBName, MELRADEXEx)
          If MELRADEXEx IsNot Nothing Then
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating restore history - {0}", MELRADEXEx), True, True)
            End If
          ElseIf lstRestoreHistory IsNot Nothing Then
            MELRADEXDbName.BackupFileList = lstRestoreHistory.ToArray
          End If

        Else
          Dim MELRADEXEx As DorleTra.MELRADEXException = Nothing
          Dim lstBackupHistory As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile) = GetBackupHistory(MELRADEXDbName.DBName, MELRADEXEx)
          If MELRADEXEx IsNot Nothing Then
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error enumerating backup history - {0}", MELRADEXEx), True, True)
            End If
          ElseIf lstBackupHistory IsNot Nothing Then
            MELRADEXDbName.BackupFileList = lstBackupHistory.ToArray
          End If
        End If
        m_SrvDbCollection(m_NextDbIdx).EnumBackupSets()

        'Generate the list of files
        Dim filelst As New List(Of SqlFileItem)
        ' As above, a failure while listing files only affects FileList. The database still goes
        ' into the page and the cursor still advances.
        Try
          With m_SrvDbCollection(m_NextDbIdx)
            For Each fg As FileGroup In .FileGroups
              For Each dbf As DataFile In fg.Files
                Dim SqlFi As New SqlFileItem
                With SqlFi
                  .FileName = dbf.FileName
                  .LogicalName = dbf.Name
                  .GroupName = ""
                  If Not IsDBNull(fg.Name) Then
                    .GroupName = fg.Name
                  End If
                  .IsLogFile = False
                End With
                filelst.Add(SqlFi)
              Next
            Next

            For Each ldf As LogFile In .LogFiles
              Dim SqlFi As New SqlFileItem
              SqlFi.FileName = ldf.FileName
              SqlFi.LogicalName = ldf.Name
              SqlFi.IsLogFile = True
              SqlFi.GroupName = ""
              filelst.Add(SqlFi)
            Next
          End With


        Catch ex As Exception
          If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Unable to enumerate file list - {0}", ex.Message), True, True)
          End If
        End Try

        MELRADEXDbName.FileList = filelst.ToArray()
        MELRADEXDbNames.Add(MELRADEXDbName)

        m_NextDbIdx += 1
        iDbCount += 1
      Loop

      ' An empty page still comes back as an empty array. The last-item flag is set only when the
      ' cursor has reached the end of the snapshot.
      Request.EnumeratedObjects = CType(MELRADEXDbNames.ToArray, MELRADEXFileIOShared.MELRADEXSqlDatabase())
      If m_NextDbIdx = m_SrvDbCollection.Count Then
        Request.Flags = Request.Flags Or MELRADEXFileIOShared.BrowseRequest.BrowseFlags.LastItemInDirectory
      End If

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      ' Errors, including a Next request with no earlier First (the snapshot is then Nothing),
      ' come back in ExceptionData instead of being thrown.
      Request.ExceptionData = New DorleTra.MELRADEXExceptionData(MELRADEXCommonSource.cMELRADEX, ex)
    Finally
      MELRADEXDbNames = Nothing
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  ''' <summary>
  ''' Generate information about the next local SQL server in the server list.  When the last
  ''' server is returned the flag variable will be set to indicate that there are no more servers
  ''' </summary>
  ''' <param name="Index"></param>
  ''' <param name="bLocalOnly">True to return only servers on the local machine.</param>
  ''' <param name="bReset">CLear current list and reset enumeration to the beginning.</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function EnumerateSQLServers(ByVal Index As Integer, _
                                      Optional ByVal bLocalOnly As Boolean = False, _
                                      Optional ByVal bReset As Boolean = False) As SPISQLServer

    Dim iMELRADEXStackLevelPushed As Integer
    Dim MELRADEXSrv As MELRADEXFileIOShared.SPISQLServer = Nothing
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".EnumerateSQLServers", DorleTra.MELRADEXCommon.EventCategory.Informational)
      ' The server table is cached across calls. bLocalOnly only matters when the table is
      ' fetched, so switching between local and network lists needs bReset set to True.
      If bReset Then
        m_dtSQLServers = Nothing
      End If

      If m_dtSQLServers Is Nothing Then
        m_dtSQLServers = SmoApplication.EnumAvailableSqlServers(bLocalOnly)
      End If

      ' An Index past the last row returns Nothing, which is how a caller detects the end of the
      ' list. Column names follow the table returned by SmoApplication.EnumAvailableSqlServers.
      If Index < m_dtSQLServers.Rows.Count Then
        Dim dr As DataRow = m_dtSQLServers.Rows(Index)
        MELRADEXSrv = New MELRADEXFileIOShared.SPISQLServer
        MELRADEXSrv.Name = dr.Item("Name").ToString
        MELRADEXSrv.Server = dr.Item("Server").ToString
        MELRADEXSrv.Instance = dr.Item("Instance").ToString
        MELRADEXSrv.Version = dr.Item("Version").ToString
        MELRADEXSrv.IsClustered = CBool(dr.Item("IsClustered"))
        MELRADEXSrv.IsLocal = CBool(dr.Item("IsLocal"))
      End If

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      Throw
    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try

    Return MELRADEXSrv
  End Function

  ''' <summary>
  ''' Generate information about the next local SQL server in the server list.  When the last
  ''' server is returned the flag variable will be set to indicate that there are no more servers
  ''' </summary>
  ''' <param name="Request"></param>
  ''' <remarks></remarks>
  Public Sub EnumerateSQLServers(ByRef Request As MELRADEXFileIOShared.BrowseRequest)
    Dim iMELRADEXStackLevelPushed As Integer
    Dim iItemCount As Integer = 0
    Dim MELRADEXSrv As MELRADEXFileIOShared.SPISQLServer
    Dim MELRADEXSvrList As New List(Of MELRADEXFileIOShared.SPISQLServer)
    Dim dr As DataRow
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".EnumerateSQLServers", DorleTra.MELRADEXCommon.EventCategory.Informational)
      ' First re-runs discovery (local servers only when OnlyLocalServers is set) and rewinds.
      ' Next continues from m_SQLdtIndex, and Close drops the table and exits with nothing
      ' returned.
      Select Case Request.RequestType
        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLServerBrowseFirst
          m_SQLdtIndex = 0
          m_dtSQLServers = Nothing
          m_dtSQLServers = SmoApplication.EnumAvailableSqlServers(CBool(Request.Flags And MELRADEXFileIOShared.BrowseRequest.BrowseFlags.OnlyLocalServers))

        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLServerBrowseClose
          m_SQLdtIndex = 0
          m_dtSQLServers = Nothing
          Exit Sub

        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLServerBrowseNext
          'Do nothing

        Case Else
          ' Any other type throws, and the Catch below turns that into ExceptionData on the
          ' request.
          Throw New System.ArgumentException("Invalid BrowseRequest.RequestType passed.")

      End Select

      ' For example, 3 servers with NumberToReturn 2 return rows 0-1 and then row 2; the second
      ' call sets LastItemInDirectory because the index reaches 3. A NumberToReturn of 0 or less
      ' returns an empty page and leaves the cursor where it is.
      Do While m_SQLdtIndex < m_dtSQLServers.Rows.Count
        If iItemCount >= Request.NumberToReturn Then Exit Do

        dr = m_dtSQLServers.Rows(m_SQLdtIndex)
        MELRADEXSrv = New MELRADEXFileIOShared.SPISQLServer
        MELRADEXSrv.Name = dr.Item("Name").ToString
        MELRADEXSrv.Server = dr.Item("Server").ToString
        MELRADEXSrv.Instance = dr.Item("Instance").ToString
        MELRADEXSrv.Version = dr.Item("Version").ToString
        MELRADEXSrv.IsClustered = CBool(dr.Item("IsClustered"))
        MELRADEXSrv.IsLocal = CBool(dr.Item("IsLocal"))

        MELRADEXSvrList.Add(MELRADEXSrv)

        m_SQLdtIndex += 1
        iItemCount += 1
      Loop

      Request.EnumeratedObjects = CType(MELRADEXSvrList.ToArray, MELRADEXFileIOShared.SPISQLServer())
      If m_SQLdtIndex >= m_dtSQLServers.Rows.Count Then
        Request.Flags = Request.Flags Or MELRADEXFileIOShared.BrowseRequest.BrowseFlags.LastItemInDirectory
      End If


    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      Request.ExceptionData = New DorleTra.MELRADEXExceptionData(MELRADEXCommonSource.cMELRADEX, ex)
    Finally
      MELRADEXSvrList = Nothing
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  ''' <summary>
  ''' Enumerates the backup file in the staging directory.
  ''' </summary>
  ''' <param name="Request"></param>
  ''' <remarks></remarks>
  Public Sub EnumerateStagingPath(ByVal Request As MELRADEXFileIOShared.BrowseRequest)
    Dim iMELRADEXStackLevelPushed As Integer
    Dim FileData As New WinAPIs.WIN32_FIND_DATA
    Dim lstBckups As New List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile)

    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".EnumerateStagingPath", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' First connects and opens a directory search. Next moves the search one entry past the file
      ' that ended the previous page, and Close releases the handle.
      Select Case Request.RequestType
        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLStagingBrowseFirst
          Dim AuthType As SQL_DBAuthenticationCodes
          AuthType = SQL_DBAuthenticationCodes.WindowsAuthentication
          If CBool(Request.Flags And BrowseRequest.BrowseFlags.UseSQLServerAuth) Then
            AuthType = SQL_DBAuthenticationCodes.SQLServerAuthentication
          End If

          CreateServer(Request.SQLServer, AuthType, Request.SQLReg1, Request.SQLReg2)

          ' The wildcard pattern matches every entry in Request.Path. InternalPath is the form of
          ' that pattern passed to FindFirstFile.
          Dim cPathInfo As New MELRADEXPathInfo(String.Format("{0}\*", Request.Path), False, False, 0, False, 0, "")

          m_FindHandle = WinAPIs.FindFirstFile(cPathInfo.InternalPath, FileData)
          If m_FindHandle.IsInvalid Then
            Dim lLastError As Integer = Marshal.GetLastWin32Error

            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FindFirstFile failed for search path {0}, error={1} {2}", Request.Path, lLastError, DorleTra.MELRADEXCommon.DecodeAPIError(lLastError)), True, True)
            End If

            ' These two error codes end the browse as an empty listing flagged last, not as a
            ' failure. Any other code is returned in ExceptionData.
            If lLastError = 2 OrElse lLastError = 267 Then
              Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastItemInDirectory
              Exit Sub
            Else
              Request.ExceptionData = New DorleTra.MELRADEXExceptionData(lLastError, _
                String.Format("FindFirstFile failed for search path {0}, error={1} {2}", Request.Path, lLastError, DorleTra.MELRADEXCommon.DecodeAPIError(lLastError)), _
                DorleTra.MELRADEXCommon.EventSeverity.Exception, _
                DorleTra.MELRADEXCommon.EventCategory.SystemFailure)

              Exit Sub
            End If
          End If

        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLStagingBrowseNext
          ' The entry left in FileData by the previous page was already returned when that page
          ' filled up, so it is skipped before the loop examines anything.
          If Not WinAPIs.FindNextFile(m_FindHandle, FileData) Then
            Dim lLastError As Integer = Marshal.GetLastWin32Error

            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, lLastError, DorleTra.MELRADEXCommon.DecodeAPIError(lLastError)), True, True)
            End If

            ' Running out of entries is the normal end and only sets the last-item flag. Any other
            ' error is returned in ExceptionData.
            If lLastError = PelneVex.WinAPIs.ERROR_NO_MORE_FILES Then
              Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastItemInDirectory
              Exit Sub
            Else
              Request.ExceptionData = New DorleTra.MELRADEXExceptionData(lLastError, _
                String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, lLastError, DorleTra.MELRADEXCommon.DecodeAPIError(lLastError)), _
                DorleTra.MELRADEXCommon.EventSeverity.Exception, _
                DorleTra.MELRADEXCommon.EventCategory.SystemFailure)
              Exit Sub
            End If
          End If

        Case MELRADEXFileIOShared.BrowseRequest.RequestTypes.SQLStagingBrowseClose
          If m_FindHandle IsNot Nothing Then
            m_FindHandle.Close()
          End If
          m_FindHandle = Nothing
          Exit Sub

        Case Else
          'Do nothing

      End Select

      ' Each directory entry is tried as a backup file: its header supplies the database name,
      ' date and LSNs, and its file list supplies the data and log files. Anything that makes SMO
      ' or a conversion throw, including files that are not backups, is logged and skipped.
      Do
        'For each file found read its header record and add it to the list of backups
        Dim sqlrstr As Restore = New Restore
        Try
          ' Continue Do jumps to the Loop Until test, so a skipped entry still advances the
          ' search.
          If FileData.cFileName = "." OrElse FileData.cFileName = ".." Then Continue Do
          sqlrstr.Devices.AddDevice(String.Format("{0}\{1}", Request.Path, FileData.cFileName), DeviceType.File)
          ' Only the first header row is read, so a device holding several backup sets is
          ' described by its first set.
          Dim dt As DataTable = sqlrstr.ReadBackupHeader(m_SQLServer)

          Dim dbname As String = CStr(dt.Rows(0)("DataBaseName"))
          ' When Request.SQLDb is set, backups of other databases are skipped, and the comparison
          ' ignores case.
          If Not String.IsNullOrEmpty(Request.SQLDb) AndAlso _
              String.Compare(dbname, Request.SQLDb, True) <> 0 Then Continue Do

          'Create a backupset object
          Dim backup As New MELRADEXSqlBackupFile
          ' CDate, CInt and CDec throw on null columns, which sends that file to the skip path
          ' instead of returning a partial record.
          backup.BackupDate = CDate(dt.Rows(0)("BackupFinishDate"))
          backup.BackupType = CInt(dt.Rows(0)("BackupType"))
          backup.BkupFileName = FileData.cFileName
          backup.DataBaseName = dbname
          backup.FirstLSN = CDec(dt.Rows(0)("FirstLSN"))
          backup.LastLSN = CDec(dt.Rows(0)("LastLSN"))
          backup.ServerName = CStr(dt.Rows(0)("ServerName"))
          backup.StagingPath = Request.Path

          'Fill in the files in the backupset
          Dim sqlrstr1 As Restore = New Restore
          ' A second Restore object reads the file list of the same file, addressed as StagingPath
          ' plus file name with one separating backslash.
          Dim bkupdev As New BackupDeviceItem(MELRADEXCommonSource.cMELRADEX.MELRADEX_BackslashAtEnd(backup.StagingPath, "\") & backup.BkupFileName, DeviceType.File)
          sqlrstr1.Devices.Add(bkupdev)
          sqlrstr1.Database = dbname
          Dim filedt As DataTable = sqlrstr1.ReadFileList(m_SQLServer)

          Dim lstFiles As New List(Of SqlFileItem)
          If filedt.Rows.Count > 0 Then
            For Each fdr As DataRow In filedt.Rows
              Dim SqlFi As New SqlFileItem
              With SqlFi
                .FileName = CStr(fdr("PhysicalName"))
                .GroupName = ""
                If Not IsDBNull(fdr("FileGroupName")) Then .GroupName = CStr(fdr("FileGroupName"))
                .LogicalName = CStr(fdr("LogicalName"))
                ' Type L marks a log file, and every other type is treated as data.
                .IsLogFile = CStr(fdr("Type")) = "L"
              End With
              lstFiles.Add(SqlFi)
            Next
          End If
          backup.FileItems = lstFiles.ToArray()

          lstBckups.Add(backup)
          ' When the page is full, the search stays open and the end-of-directory check below is
          ' skipped, so LastItemInDirectory stays clear and the caller sends Next. For example,
          ' NumberToReturn 3 with five backups returns three now and two on the Next request,
          ' which then also sets the flag.
          If lstBckups.Count = Request.NumberToReturn Then GoTo ReturnList

        Catch ex As Exception
          If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Skipping file {0}.  Doesn't appear to be an SQL Backup file.", FileData.cFileName), True, True)
          End If
        End Try
      Loop Until Not (WinAPIs.FindNextFile(m_FindHandle, FileData))

      ' This is reached when FindNextFile returns False. Its last error separates the normal end
      ' of the directory from a real failure.
      Dim lError As Integer = Marshal.GetLastWin32Error

      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, lError, DorleTra.MELRADEXCommon.DecodeAPIError(lError)), True, True)
      End If
      If lError = PelneVex.WinAPIs.ERROR_NO_MORE_FILES Then
        Request.Flags = Request.Flags Or BrowseRequest.BrowseFlags.LastItemInDirectory
      Else
        Request.ExceptionData = New DorleTra.MELRADEXExceptionData(lError, _
                                                                   String.Format("FindNextFile failed for search path {0}, error={1} {2}", Request.Path, lError, DorleTra.MELRADEXCommon.DecodeAPIError(lError)), _
                                                                   DorleTra.MELRADEXCommon.EventSeverity.Exception, _
                                                                   DorleTra.MELRADEXCommon.EventCategory.SystemFailure)
        Exit Sub
      End If

ReturnList:
      Request.EnumeratedObjects = lstBckups.ToArray()

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      Request.ExceptionData = New DorleTra.MELRADEXExceptionData(MELRADEXCommonSource.cMELRADEX, ex)
      ' Any exception closes the handle, so a later Next request does not continue a search left
      ' in an unknown position.
      If m_FindHandle IsNot Nothing Then
        m_FindHandle.Close()
      End If
      m_FindHandle = Nothing
    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  ''' <summary>
  ''' Performs a backup on the specified database.
  ''' </summary>
  ''' <param name="DBName"></param>
  ''' <param name="ServerInstanceName"></param>
  ''' <param name="AuthType"></param>
  ''' <param name="BackupType"></param>
  ''' <param name="BackupPath">Backup output directory.</param>
  ''' <param name="ActionActivtyChkDelegate"></param>
  ''' <param name="AgentReg1">Encrypted CLSID for SQL server</param>
  ''' <param name="AgentReg2">Encrypted CLSID for SQL server</param>
  ''' <returns>True if Backup was successful.</returns>
  ''' <remarks></remarks>
  Public Function DoBackup(ByVal DBName As String, _
                           ByVal ServerInstanceName As String, _
                           ByVal AuthType As SQL_DBAuthenticationCodes, _
                           ByVal BackupType As SQL_BackupTypes, _
                           ByVal BackupPath As String, _
                           ByVal ActionActivtyChkDelegate As ActivityCheckDelegate, _
                           Optional ByVal AgentReg1 As String = "", _
                           Optional ByVal AgentReg2 As String = "") As Boolean

    Dim iMELRADEXStackLevelPushed As Integer
    Dim lSuccess As Boolean = False

    Dim dtStartTime As DateTime = DateTime.UtcNow

    Dim backup As BackupDeviceItem
    Dim m_strBackupPath As String = BackupPath
    ' The current culture is captured here and restored in Finally, undoing any culture change
    ' made on this thread during the backup.
    Dim m_SysInfo As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DoBackup", DorleTra.MELRADEXCommon.EventCategory.Informational)
      ' The database is looked up on the cached or new connection. A missing database raises an
      ' error whose message is formatted with the database and instance names.
      CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)
      Dim ServerDB As Smo.Database = m_SQLServer.Databases(DBName)
      If ServerDB Is Nothing Then
        Throw New DorleTra.MELRADEXException(MELRADEXCommonSource.cMELRADEX, Nothing, 0, String.Format(MELRADEXCommonSource.MELRADEX_Msg(5864, New String() {}), DBName, ServerInstanceName), DorleTra.MELRADEXCommon.EventSeverity.Exception, DorleTra.MELRADEXCommon.EventCategory.SystemFailure, "")
      End If
      If Not ServerDB Is Nothing Then
        Dim SqlRecType As RecoveryModel
        SqlRecType = ServerDB.DatabaseOptions.RecoveryModel
        ' BackupPath is used as the full path of a single file device.
        backup = New Microsoft.SqlServer.Management.Smo.BackupDeviceItem(m_strBackupPath, DeviceType.File)

        m_BackupObj = New Backup

        ' Specify the name of the database to back up.
        m_BackupObj.BackupSetDescription = "MELRADEX backup of " & DBName
        m_BackupObj.BackupSetName = DBName & " Backup"
        m_BackupObj.Database = DBName
        m_BackupObj.Devices.Add(backup)
        ' Truncate applies to log backups, where the log is truncated after it is backed up.
        m_BackupObj.LogTruncation = Smo.BackupTruncateLogType.Truncate

        ' Full becomes a database backup, Differential a database backup with Incremental set, and
        ' every other type a log backup.
        If BackupType = SQL_BackupTypes.Full Then
          m_BackupObj.Action = BackupActionType.Database
          m_BackupObj.Incremental = False
        ElseIf BackupType = SQL_BackupTypes.Diifferential Then
          m_BackupObj.Action = BackupActionType.Database
          m_BackupObj.Incremental = True
        Else
          m_BackupObj.Action = BackupActionType.Log
          m_BackupObj.Incremental = False
        End If
        m_BackupObj.PercentCompleteNotification = 1
        AddHandler m_BackupObj.PercentComplete, PercentCompleteEventHandler
        ' The backup runs asynchronously. Its Complete event, routed through m_BackupObj_Complete,
        ' sets m_ActivityCheckEvent, while this thread polls the status.
        m_BackupObj.SqlBackupAsync(m_SQLServer)
        m_ActivityCheckEvent.Reset()
        ' Each pass waits up to 10 seconds. A signal or a Succeeded status ends the loop after
        ' Wait, and a Failed status rethrows SMO's last exception. InProgress calls the activity
        ' delegate, so the caller hears from this loop about every 10 seconds while the backup
        ' runs.
        Do
          If m_ActivityCheckEvent.WaitOne(10000) OrElse m_BackupObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Succeeded Then
            ' The Complete handler can end the wait before SMO records the outcome, so the
            ' backup's end is awaited and a failure goes on to the check below.
            m_BackupObj.Wait()
            If m_BackupObj.AsyncStatus.ExecutionStatus <> Smo.ExecutionStatus.Failed Then Exit Do
          End If
          If m_BackupObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Failed Then
            Throw m_BackupObj.AsyncStatus.LastException
          End If
          If m_BackupObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.InProgress Then
            If ActionActivtyChkDelegate IsNot Nothing Then
              ActionActivtyChkDelegate()
            End If
          ElseIf m_BackupObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Inactive Then
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Received ExecutinonStatus.Inactive on backup."), True, True)
            End If
          End If
        Loop

        ' This is reached only by leaving the loop without an exception.
        lSuccess = True
      End If
    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      Throw
    Finally
      backup = Nothing
      ' Cleanup by removing the device.
      m_BackupObj = Nothing
      System.Threading.Thread.CurrentThread.CurrentCulture = m_SysInfo

      ' The result is assigned in Finally. When an exception is rethrown the caller receives the
      ' exception, not a False return.
      DoBackup = lSuccess

      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Function

  ''' <summary>
  ''' Restores the specified database from media or an offline directory.
  ''' </summary>
  ''' <param name="DBName"></param>
  ''' <param name="RestoreType"></param>
  ''' <param name="RestoreStagingPath"></param>
  ''' <param name="ServerInstanceName"></param>
  ''' <param name="AuthType"></param>
  ''' <param name="MELRADEXEx"></param>
  ''' <param name="ActionActivtyChkDelegate"></param>
  ''' <param name="AgentReg1">Encrypted CLSID for SQL server</param>
  ''' <param name="AgentReg2">Encrypted CLSID for SQL server</param>
  ''' <param name="RelocateAllFiles">If set to true all files will be relocated relative to the SQL servers data and log folders.</param>
  ''' <param name="RelocateToPassedPaths">IF set to true the file locations will be relocated to the database file locations on the source.</param>
  ''' <param name="RestoreRecoveryState">eRecover to leave the database in a recovered state, eNoRecovery to put it in a norecovery state and esStandBy to put the database in read-only but not recovered.</param>
  ''' <remarks></remarks>
  Public Sub DoRestore(ByVal DBName As String, _
                       ByVal RestoreType As SQL_BackupTypes, _
                       ByVal RestoreStagingPath As String, _
                       ByVal ServerInstanceName As String, _
                       ByVal AuthType As SQL_DBAuthenticationCodes, _
                       ByRef MELRADEXEx As DorleTra.MELRADEXException, _
                       ByVal ActionActivtyChkDelegate As ActivityCheckDelegate, _
                       ByVal RestoreRecoveryState As SQL_RecoveryStates, _
                       Optional ByVal AgentReg1 As String = "", _
                       Optional ByVal AgentReg2 As String = "", _
                       Optional ByVal RelocateAllFiles As Boolean = False, _
                       Optional ByVal RelocateToPassedPaths As Boolean = False, _
                       Optional ByVal RelocationFiles As SqlFileItem() = Nothing, _
                       Optional ByVal CloseExistingConnections As Boolean = False)
    Dim iMELRADEXStackLevelPushed As Integer
    Dim backup As Smo.BackupDeviceItem = Nothing
    Dim LogicalData As String = ""
    Dim LogicalLog As String = ""
    ' The dictionary maps logical file names to the caller's target files, ignoring case. A
    ' duplicate logical name in RelocationFiles makes Add throw, and that failure ends up in
    ' MELRADEXEx.
    Dim dictRestoreFiles As New Dictionary(Of String, SqlFileItem)(256, StringComparer.OrdinalIgnoreCase)

    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DoRestore", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' All inputs, including each relocation entry, go into one log message before any server
      ' work starts.
      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        Dim sbLog As New Text.StringBuilder(8000)
        sbLog.AppendFormat("DBName={0}, RestoreType={1}, AuthType={2}", DBName, RestoreType, AuthType)
        sbLog.Append(Environment.NewLine)
        sbLog.AppendFormat("ActionActivtyChkDelegate={0}, RestoreRecoveryState={1}, RelocateAllFiles={2}", ActionActivtyChkDelegate, RestoreRecoveryState, RelocateAllFiles)
        sbLog.Append(Environment.NewLine)
        sbLog.AppendFormat("CloseExistingConnections={0}, " & _
                           "RelocateToPassedPaths={1}, " & _
                           "ServerInstanceName={2}", CloseExistingConnections, RelocateToPassedPaths, ServerInstanceName)
        sbLog.Append(Environment.NewLine)
        sbLog.AppendFormat("RestoreStagingPath={0}", RestoreStagingPath)

        If RelocationFiles IsNot Nothing Then
          sbLog.Append(Environment.NewLine)
          sbLog.Append("RelocationFiles:")
          For Each SqlItem As MELRADEXFileIOShared.SqlFileItem In RelocationFiles
            sbLog.Append(Environment.NewLine)
            sbLog.Append(SqlItem.ToString)
          Next
        End If
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(sbLog.ToString, True, True)
        sbLog = Nothing
      End If

      CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)

      ' IsSingleUser is read once, before any mode change, so the same value decides both the
      ' switch before the restore and the switch back after it.
      Dim bIsSingleUser As Boolean = m_SQLServer.IsSingleUser
      ' The state comes from sys.databases and is -1 when the database is absent or the query
      ' fails. The single-user switch is attempted for any state other than 1.
      Dim iSQLStatus As Integer = GetDatabaseState(DBName)
      If iSQLStatus <> 1 Then
        If CloseExistingConnections AndAlso Not bIsSingleUser Then
          SetUserMode(DBName, True, MELRADEXEx)
          ' A failure to switch to single-user ends the call before the restore starts, with the
          ' error left in MELRADEXEx.
          If MELRADEXEx IsNot Nothing Then
            Exit Sub
          End If
        End If
      End If

      'If relocating files fill in the dictionary of relocated files
      If RelocationFiles IsNot Nothing Then
        For Each fi As SqlFileItem In RelocationFiles
          ' With RelocateAllFiles the entries name target folders: the last log entry's FileName
          ' becomes the log folder and the last data entry's becomes the data folder. Otherwise
          ' each entry is keyed by logical name for use with RelocateToPassedPaths.
          If RelocateAllFiles Then
            If fi.IsLogFile Then
              LogicalLog = fi.FileName
            Else
              LogicalData = fi.FileName
            End If
          Else
            dictRestoreFiles.Add(fi.LogicalName, fi)
          End If
        Next
      End If

      ' A folder that was not supplied falls back to the server's default data or log location,
      ' and then to DATA under the server root directory. Both folders are passed through
      ' MELRADEX_BackslashAtEnd before file names are appended to them.
      If String.IsNullOrEmpty(LogicalData) Then
        LogicalData = m_SQLServer.DefaultFile
        If String.IsNullOrEmpty(LogicalData) Then LogicalData = MELRADEXCommonSource.cMELRADEX.MELRADEX_BackslashAtEnd(m_SQLServer.RootDirectory, "\") & "DATA\"
      End If
      LogicalData = MELRADEXCommonSource.cMELRADEX.MELRADEX_BackslashAtEnd(LogicalData, "\")

      If String.IsNullOrEmpty(LogicalLog) Then
        LogicalLog = m_SQLServer.DefaultLog
        If String.IsNullOrEmpty(LogicalLog) Then LogicalLog = MELRADEXCommonSource.cMELRADEX.MELRADEX_BackslashAtEnd(m_SQLServer.RootDirectory, "\") & "DATA\"
      End If
      LogicalLog = MELRADEXCommonSource.cMELRADEX.MELRADEX_BackslashAtEnd(LogicalLog, "\")


      ' Setup the restore.
      m_RestoreObj = New Smo.Restore


      ' Specify the databases to restore.
      If Not String.IsNullOrEmpty(RestoreStagingPath) Then
        backup = New Smo.BackupDeviceItem(RestoreStagingPath, Smo.DeviceType.File)
        m_RestoreObj.Devices.Add(backup)
      End If
      m_RestoreObj.Database = DBName

      'We are replacing the database to satisfy file restore requests.
      m_RestoreObj.ReplaceDatabase = True

      ' NoRecovery is set for RestoringState and StandByState, while NoRecoveryState gives a
      ' normal recovered restore.
      m_RestoreObj.NoRecovery = (RestoreRecoveryState = SQL_RecoveryStates.RestoringState) OrElse (RestoreRecoveryState = SQL_RecoveryStates.StandByState)

      If RestoreRecoveryState = SQL_RecoveryStates.StandByState Then
        ' For example, DBName Sales with log folder E:\Logs\ gives the standby file
        ' E:\Logs\Sales_RecoveryUndo.bak.
        Dim UndoFile As String = DBName & "_RecoveryUndo.bak"
        m_RestoreObj.StandbyFile = LogicalLog & UndoFile
      End If

      ' Full and Differential both restore with the Database action and Log with the Log action.
      ' Any other value leaves SMO's default action.
      If RestoreType = SQL_BackupTypes.Full OrElse RestoreType = SQL_BackupTypes.Diifferential Then
        m_RestoreObj.Action = RestoreActionType.Database
      ElseIf RestoreType = SQL_BackupTypes.Log Then
        m_RestoreObj.Action = RestoreActionType.Log
      End If

      ' Without either relocation flag no RelocateFile entries are added, and files return to the
      ' paths recorded in the backup.
      If RelocateAllFiles OrElse RelocateToPassedPaths Then
        Dim dt As DataTable = m_RestoreObj.ReadFileList(m_SQLServer)
        ' An empty file list means the device holds no readable backup, so the restore stops with
        ' MELRADEXEx set.
        If dt.Rows.Count = 0 Then
          MELRADEXEx = New DorleTra.MELRADEXException(MELRADEXCommonSource.cMELRADEX, Nothing, 0, String.Format(MELRADEXCommonSource.MELRADEX_Msg(5865, New String() {}), RestoreStagingPath), DorleTra.MELRADEXCommon.EventSeverity.Exception, DorleTra.MELRADEXCommon.EventCategory.SystemFailure, "")
          Exit Sub
        Else
          For Each dataRow As DataRow In dt.Rows
            Dim physicalName As String = ""
            Dim logicalName As String = CStr(dataRow("LogicalName"))
            Dim OrigPhysicalName As String = CStr(dataRow("PhysicalName"))
            Dim cPath As New MELRADEXPathInfo(OrigPhysicalName, False, False, 0, False, 0, "")
            Dim strFileName As String = cPath.FileNameAndExt
            Dim bIsLogFile As Boolean = CStr(dataRow("Type")) = "L"
            ' With RelocateAllFiles, a log file whose original path ends in Sales_log.ldf, with
            ' log folder E:\Logs\, goes to E:\Logs\Sales_log.ldf. With RelocateToPassedPaths, a
            ' logical name found in the dictionary uses the caller's full path. A name that is not
            ' found, or found with an empty FileName, falls back to the default folder plus the
            ' original file name.
            If RelocateAllFiles Then
              If bIsLogFile Then
                physicalName = LogicalLog & strFileName
              Else
                physicalName = LogicalData & strFileName
              End If

            Else
              Dim cData As SqlFileItem = Nothing
              If dictRestoreFiles.TryGetValue(logicalName, cData) Then
                physicalName = cData.FileName
              End If
              If String.IsNullOrEmpty(physicalName) Then
                If bIsLogFile Then
                  physicalName = LogicalLog & strFileName
                Else
                  physicalName = LogicalData & strFileName
                End If
              End If
            End If
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Relocating {0}/{1} to {2}", logicalName, OrigPhysicalName, physicalName), True, True)
            End If
            m_RestoreObj.RelocateFiles.Add(New Smo.RelocateFile(logicalName, physicalName))
          Next
        End If
      End If

      m_RestoreObj.PercentCompleteNotification = 1
      AddHandler m_RestoreObj.PercentComplete, PercentCompleteEventHandler
      ' This waits as DoBackup does, but a failure is caught below and returned in MELRADEXEx
      ' instead of propagating.
      m_RestoreObj.SqlRestoreAsync(m_SQLServer)
      m_ActivityCheckEvent.Reset()
      Do
        If m_ActivityCheckEvent.WaitOne(10000) OrElse m_RestoreObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Succeeded Then
          ' The Complete handler can end the wait before SMO records the outcome, so the restore's
          ' end is awaited and a failure goes on to the check below.
          m_RestoreObj.Wait()
          If m_RestoreObj.AsyncStatus.ExecutionStatus <> Smo.ExecutionStatus.Failed Then Exit Do
        End If
        If m_RestoreObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Failed Then
          Throw m_RestoreObj.AsyncStatus.LastException
        End If
        If m_RestoreObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.InProgress Then
          If ActionActivtyChkDelegate IsNot Nothing Then
            ActionActivtyChkDelegate()
          End If
        ElseIf m_RestoreObj.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Inactive Then
          If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Received ExecutionStatus.Inactive on Verify."), True, True)
          End If
        End If
      Loop

      ' The switch back runs only when no error is recorded in MELRADEXEx (a value passed in by
      ' the caller counts), the server was not single-user at the start, and
      ' CloseExistingConnections is set.
      If MELRADEXEx Is Nothing AndAlso Not bIsSingleUser Then
        If CloseExistingConnections Then
          SetUserMode(DBName, False, MELRADEXEx)
          If MELRADEXEx IsNot Nothing Then
            Exit Sub
          End If
        End If
      End If

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      ' Errors are returned in MELRADEXEx rather than thrown, so callers must check it after the
      ' call.
      MELRADEXEx = New DorleTra.MELRADEXException(MELRADEXCommonSource.MELRADEX_Msg(5866, New String() {}), ex)
    Finally
      ' The PercentComplete handler is detached before the field is cleared. Clearing m_RestoreObj
      ' also puts this restore out of CancelActiveTask's reach.
      If m_RestoreObj IsNot Nothing Then
        RemoveHandler m_RestoreObj.PercentComplete, PercentCompleteEventHandler
      End If
      backup = Nothing
      m_RestoreObj = Nothing
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  ''' <summary>
  ''' Runs RESTORE DATABASE WITH RECOVERY on a database left restoring. Errors are returned in
  ''' MELRADEXEx.
  ''' </summary>
  Public Sub RecoverDatabase(ByVal DBName As String, _
                             ByVal ServerInstanceName As String, _
                             ByVal AuthType As SQL_DBAuthenticationCodes, _
                             ByRef MELRADEXEx As DorleTra.MELRADEXException, _
                             Optional ByVal AgentReg1 As String = "", _
                             Optional ByVal AgentReg2 As String = "")
    Dim iMELRADEXStackLevelPushed As Integer
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RecoverDatabase", DorleTra.MELRADEXCommon.EventCategory.Informational)

      CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)
      ' The statement is built with QuoteName, so a name containing brackets or spaces stays one
      ' identifier. It runs on the main connection's SqlConnection, which is opened here and
      ' closed in Finally.
      Dim cmd As New SqlCommand(String.Format("RESTORE DATABASE {0} WITH RECOVERY", QuoteName(DBName)), m_SQLServer.ConnectionContext.SqlConnectionObject)
      m_SQLServer.ConnectionContext.SqlConnectionObject.Open()
      cmd.ExecuteNonQuery()

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      ' Failures, including a database that is not in a restoring state, are returned in
      ' MELRADEXEx instead of being thrown.
      MELRADEXEx = New DorleTra.MELRADEXException(MELRADEXCommonSource.MELRADEX_Msg(5867, New String() {}), ex)
    Finally
      If m_SQLServer.ConnectionContext.IsOpen Then m_SQLServer.ConnectionContext.SqlConnectionObject.Close()

      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  ''' <summary>
  ''' Forces the specified database into single user mode.
  ''' </summary>
  ''' <param name="DBName">Name of the database</param>
  ''' <param name="ForceToSingleUser">True if single user mode is to be forced.</param>
  ''' <param name="MELRADEXEx">MELRADEXException object to return any errors to caller.</param>
  ''' <remarks></remarks>
  Private Sub SetUserMode(ByVal DBName As String, _
                          ByVal ForceToSingleUser As Boolean, _
                          ByRef MELRADEXEx As DorleTra.MELRADEXException)

    Dim iMELRADEXStackLevelPushed As Integer
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetUserMode", DorleTra.MELRADEXCommon.EventCategory.Informational)
      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_SQLServer.IsSingleUser={0}, " & _
                                                             "ForceToSingleUser={1}", m_SQLServer.IsSingleUser, ForceToSingleUser), True, True)
      End If

      ' The statement is issued only when the requested mode differs from the server's
      ' IsSingleUser value. Single-user is forced only when the server is not single-user, and
      ' MULTI_USER is set only when it is.
      If m_SQLServer.IsSingleUser Then
        If ForceToSingleUser Then Exit Sub
      Else
        If Not ForceToSingleUser Then Exit Sub
      End If

      ' ROLLBACK IMMEDIATE rolls back other connections' open transactions and disconnects them,
      ' so the switch does not wait for them. For example, Sales with ForceToSingleUser True gives
      ' ALTER DATABASE [Sales] SET SINGLE_USER WITH ROLLBACK IMMEDIATE.
      Dim strCmd As String = String.Format("ALTER DATABASE {0} {1}", QuoteName(DBName), IIf(ForceToSingleUser, "SET SINGLE_USER WITH ROLLBACK IMMEDIATE", "SET MULTI_USER"))
      Dim cmd As New SqlCommand(strCmd, m_SQLServer.ConnectionContext.SqlConnectionObject)
      m_SQLServer.ConnectionContext.SqlConnectionObject.Open()
      Dim iUpCount As Integer = cmd.ExecuteNonQuery()
      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumUpdates={0:n0} for {1}", iUpCount, strCmd), True, True)
      End If

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      ' Errors go back in MELRADEXEx, and DoRestore checks it to stop before the restore starts.
      MELRADEXEx = New DorleTra.MELRADEXException("ErrorToString setting user mode.", ex)
    Finally
      If m_SQLServer.ConnectionContext.IsOpen Then
        m_SQLServer.ConnectionContext.SqlConnectionObject.Close()
      End If
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  Private Function GetDatabaseState(ByVal DbName As String) As Integer
    Const INT_UNKNOWN As Integer = -1
    Dim iMELRADEXStackLevelPushed As Integer
    Dim iRet As Integer
    Dim SrvConnection As Server = Nothing

    iRet = INT_UNKNOWN

    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetDatabaseState", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' A copy of the connection context is used, so pointing it at master leaves the database of
      ' the shared m_SQLServer connection unchanged.
      SrvConnection = New Smo.Server(m_SQLServer.ConnectionContext.Copy())
      SrvConnection.ConnectionContext.DatabaseName = "master"

      Dim strPreparedQuery As String = "Select state, state_desc from sys.databases Where [name] = @DbName"
      Dim cmd As New SqlCommand(strPreparedQuery, SrvConnection.ConnectionContext.SqlConnectionObject)
      ' The name is sent as a parameter, and Nothing is sent as an empty string, which matches no
      ' row and yields -1.
      cmd.Parameters.AddWithValue("@DbName", If(DbName, ""))

      Dim da As New SqlDataAdapter
      da.SelectCommand = cmd

      Dim dt As New DataTable
      SrvConnection.ConnectionContext.SqlConnectionObject.Open()
      da.Fill(dt)

      Const UNKNOWN_ERROR As String = "Unknown"

      Dim strStateDesc As String

      iRet = INT_UNKNOWN
      strStateDesc = UNKNOWN_ERROR

      If dt IsNot Nothing AndAlso dt.Rows.Count <> 0 Then
        ' Only the first row is used, and the name filter allows at most one database to match.
        iRet = CInt(dt.Rows(0)("state"))
        strStateDesc = CStr(dt.Rows(0)("state_desc"))
      End If

      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Database {0} state is: {1}/{2}", DbName, iRet, strStateDesc), True, True)
      End If

    Catch ex As Exception
      ' Errors are only logged, and the caller sees -1, the same value as a missing database.
      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error getting Database {0} state: {1}", DbName, ex.Message), True, True)
      End If

    Finally
      If SrvConnection IsNot Nothing Then
        If SrvConnection.ConnectionContext.IsOpen Then
          SrvConnection.ConnectionContext.SqlConnectionObject.Close()
        End If
      End If

      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try

    Return iRet
  End Function

  Private Function DoSnapshot(ByVal DBName As String, _
                              ByVal SnapPath As String) As Boolean
    Dim iMELRADEXStackLevelPushed As Integer
    Dim FileList As String = ""
    Dim CreateCmd As String
    Dim SnapPostfix As String
    Dim strBackupPath As String

    Dim dtStartTime As DateTime = DateTime.UtcNow

    strBackupPath = SnapPath
    DoSnapshot = False

    Try
      Dim ServerDB As Smo.Database = m_SQLServer.Databases(DBName)

      ' The ON clause gets one entry per data file across all filegroups. For example, file
      ' Sales_Data with SnapPath S:\Snap\ gives (NAME=[Sales_Data],
      ' FILENAME='S:\Snap\Sales_Data.snap'), and single quotes in the path are doubled for the
      ' string literal. SnapPath is joined directly, so it must end with its own separator.
      For Each fg As FileGroup In ServerDB.FileGroups
        For Each dbf As DataFile In fg.Files
          FileList &= "(NAME=" & QuoteName(dbf.Name) & ", FILENAME='" & (strBackupPath & dbf.Name & ".snap").Replace("'", "''") & "'), "
        Next
      Next
      'strip last comma and blank
      FileList = FileList.Substring(0, FileList.Length - 2)
      SnapPostfix = "_Snapshot"
      ' The snapshot is named after the source with _Snapshot appended, so Sales gives
      ' [Sales_Snapshot], and the statement runs in the context of the source database.
      CreateCmd = "CREATE DATABASE " & QuoteName(DBName & SnapPostfix) & " ON " & FileList & " AS SNAPSHOT OF " & QuoteName(DBName)
      ServerDB.ExecuteNonQuery(CreateCmd)

      DoSnapshot = True
    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      Throw
    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Function

  ''' <summary>
  ''' Returns the passed name as a delimited SQL identifier.
  ''' </summary>
  Private Shared Function QuoteName(ByVal Name As String) As String
    ' Doubling closing brackets keeps the name one identifier. For example, a]b becomes [a]]b],
    ' and Nothing becomes [].
    If Name Is Nothing Then Name = ""
    Return "[" & Name.Replace("]", "]]") & "]"
  End Function

  ''' <summary>
  ''' Creates a server object.
  ''' </summary>
  ''' <param name="InstanceName"></param>
  ''' <param name="AuthType"></param>
  ''' <param name="AgentReg1">Encrypted CLSID for SQL server</param>
  ''' <param name="AgentReg2">Encrypted CLSID for SQL server</param>
  ''' <remarks></remarks>
  Private Sub CreateServer(ByVal InstanceName As String, _
                           ByVal AuthType As SQL_DBAuthenticationCodes, _
                           ByVal AgentReg1 As String, _
                           ByVal AgentReg2 As String)

    Dim iMELRADEXStackLevelPushed As Integer
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CreateServer", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' The cached connection is kept while its instance matches InstanceName, ignoring case.
      ' Authentication type and credentials are not compared, so a kept connection still uses
      ' the login it was created with.
      If m_SrvConnection IsNot Nothing AndAlso _
        String.Compare(m_SrvConnection.ServerInstance, InstanceName, True) <> 0 Then
        m_SrvConnection = Nothing
        m_SQLServer = Nothing
      End If

      ' A new connection uses a Windows login for WindowsAuthentication. For
      ' SQLServerAuthentication it uses a SQL login, with Login and Password translated from
      ' AgentReg1 and AgentReg2. Any other code leaves LoginSecure at its default.
      If m_SrvConnection Is Nothing Then
        m_SrvConnection = New Management.Common.ServerConnection()
        With m_SrvConnection
          .ServerInstance = InstanceName
          If AuthType = SQL_DBAuthenticationCodes.WindowsAuthentication Then
            .LoginSecure = True
          ElseIf AuthType = SQL_DBAuthenticationCodes.SQLServerAuthentication Then
            .LoginSecure = False
            Using cLicense As New MELRADEXLicenseLib4.MELRADEXLicense(MELRADEXCommonSource.cMELRADEX)
              .Login = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(AgentReg1, 1)
              .Password = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(AgentReg2, 2)
            End Using
          End If

          ' Timeouts are in seconds: 30 to connect, and one hour each for statements and lock
          ' waits, so long backup and restore commands are not cut off early.
          .ConnectTimeout = 30
          .StatementTimeout = 60 * 60 ' 1 hour 
          .LockTimeout = 60 * 60 ' 1 hour 
        End With

        ' Building the Server object does not connect. SMO opens the connection on the first
        ' property or collection read, so login errors appear in the caller.
        m_SQLServer = New Smo.Server(m_SrvConnection)
      End If
    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      Throw

    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try

  End Sub

  ''' <summary>
  ''' Attempts to impersonate the passed user id.
  ''' </summary>
  ''' <param name="Reg1">First part of encrypted login CLSID</param>
  ''' <param name="Reg2">Second part of encrypted login CLSID</param>
  ''' <returns>True if impersonation succedded.</returns>
  ''' <remarks></remarks>
  Private Function SetImpersonation(ByVal Reg1 As String, ByVal Reg2 As String) As Boolean
    Dim iMELRADEXStackLevelPushed As Integer
    Dim UserId As String = ""
    Dim Password As String = ""
    Dim cID As System.Security.Principal.WindowsIdentity = Nothing
    Dim bSuccess As Boolean = False

    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetImpersonation", DorleTra.MELRADEXCommon.EventCategory.Informational)
      Dim CurrentId As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent

      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Current user name is {0}", CurrentId.Name), True, True)
      End If

      ' Reg1 and Reg2 are translated into user name and password, and an empty input stays empty.
      Using cLicense As New MELRADEXLicenseLib4.MELRADEXLicense(MELRADEXCommonSource.cMELRADEX)
        If Not String.IsNullOrEmpty(Reg1) Then UserId = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(Reg1, 1)
        If Not String.IsNullOrEmpty(Reg2) Then Password = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(Reg2, 2)
      End Using


      ' A missing user or password makes the current identity the one impersonated. A user equal
      ' to the current account, ignoring case, needs no impersonation, and the method returns True
      ' at once.
      If String.IsNullOrEmpty(UserId) OrElse String.IsNullOrEmpty(Password) Then
        cID = CurrentId
      Else
        If String.Compare(CurrentId.Name, UserId, True) = 0 Then
          bSuccess = True
          Exit Try
        End If
      End If

      If cID Is Nothing Then
        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
          MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Will impersonate id={0}", UserId), True, True)
        End If
        Dim lUser As String
        Dim lDomain As String
        ' For example, CORP\svc gives user svc and domain CORP. A name in name@domain form is
        ' passed whole with an empty domain. A bare svc uses domain ".", which LogonUser treats as
        ' the local account database.
        Dim pos As Integer = InStr(UserId, "\")
        If pos = 0 Then
          pos = InStr(UserId, "@")
          If pos = 0 Then
            lUser = UserId
            lDomain = "."
          Else
            lUser = UserId
            lDomain = ""
          End If
        Else
          lUser = Mid(UserId, pos + 1)
          lDomain = Left(UserId, pos - 1)
        End If

        ' Logon types are tried in the order batch, service, interactive, network, moving on only
        ' when the error is ERROR_LOGON_TYPE_NOT_GRANTED. Any other error, or that error on the
        ' network type, makes the method return False. For example, batch and service refused and
        ' interactive accepted gives a token on the third call.
        Dim ltype As WinAPIs.LogonType = WinAPIs.LogonType.LOGON32_LOGON_BATCH
        Dim bLogonSuccess As Boolean = False
        Dim hLogonToken As IntPtr = IntPtr.Zero
        Do
          If Not WinAPIs.LogonUser(lUser, lDomain, Password, ltype, WinAPIs.LogonProvider.Default, hLogonToken) Then
            hLogonToken = IntPtr.Zero
            Dim lError As Integer = Marshal.GetLastWin32Error

            MELRADEXCommonSource.cMELRADEX.MELRADEX_ErrAttach(0, String.Format("LogonUser {0}\{1} LogonType={2} failed. ", lDomain, lUser, ltype), True, False, lError, False)
            If lError = PelneVex.WinAPIs.ERROR_LOGON_TYPE_NOT_GRANTED Then
              'Problably win2k or WindowsId,   try next type of id
              If ltype = PelneVex.WinAPIs.LogonType.LOGON32_LOGON_NETWORK Then
                Exit Try
              ElseIf ltype = PelneVex.WinAPIs.LogonType.LOGON32_LOGON_BATCH Then
                ltype = WinAPIs.LogonType.LOGON32_LOGON_SERVICE
              ElseIf ltype = PelneVex.WinAPIs.LogonType.LOGON32_LOGON_SERVICE Then
                ltype = WinAPIs.LogonType.LOGON32_LOGON_INTERACTIVE
              Else
                ltype = WinAPIs.LogonType.LOGON32_LOGON_NETWORK
              End If
            Else
              Exit Try
            End If
          Else 'LogonUser success
            bLogonSuccess = True
            If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
              MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Logon success for {0}\{1} using type {2}.", lDomain, lUser, ltype), True, True)
            End If
          End If
        Loop Until bLogonSuccess

        ' The token is kept in m_CurrentLogonHandle so ProcessBrowseRequest can close it after
        ' undoing the impersonation.
        m_CurrentLogonHandle = hLogonToken
        cID = New System.Security.Principal.WindowsIdentity(m_CurrentLogonHandle)
      Else
        If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
          MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Will impersonate id={0}, Current={1}", cID.Name, CurrentId.Name), True, True)
        End If
      End If

      ' The impersonation applies to the calling thread until ProcessBrowseRequest's Finally block
      ' undoes it.
      m_CurrentImpersonationContext = cID.Impersonate()
      If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Thread now running as {0}", System.Security.Principal.WindowsIdentity.GetCurrent().Name), True, True)
      End If

      bSuccess = True

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try

    SetImpersonation = bSuccess
  End Function

  ''' <summary>
  ''' Verifies a backup of the specified database.
  ''' </summary>
  ''' <param name="DBName"></param>
  ''' <param name="RestoreStagingPath"></param>
  ''' <returns>True if verify successful, false otherwise.</returns>
  ''' <remarks></remarks>
  Public Function VerifyBackup(ByVal DBName As String, _
                               ByVal RestoreStagingPath As String, _
                               ByVal ServerInstanceName As String, _
                               ByVal AuthType As SQL_DBAuthenticationCodes, _
                               ByRef ErrorMsg As String, _
                               ByVal ActionActivtyChkDelegate As ActivityCheckDelegate, _
                               Optional ByVal AgentReg1 As String = "", _
                               Optional ByVal AgentReg2 As String = "") As Boolean

    Dim iMELRADEXStackLevelPushed As Integer

    Dim lSuccess As Boolean = False
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".VerifyBackup", DorleTra.MELRADEXCommon.EventCategory.Informational)

      CreateServer(ServerInstanceName, AuthType, AgentReg1, AgentReg2)
      Dim rst As New Microsoft.SqlServer.Management.Smo.Restore
      Dim backupItem As BackupDeviceItem = New BackupDeviceItem(RestoreStagingPath, DeviceType.File)
      rst = New Restore()
      rst.Devices.Add(backupItem)
      rst.Database = DBName
      ' This Restore is a local variable, not a WithEvents field, so its Complete event is wired
      ' by hand to the handler that signals m_ActivityCheckEvent. CancelActiveTask cannot reach
      ' it.
      AddHandler rst.Complete, AddressOf m_BackupObj_Complete
      rst.SqlVerifyAsync(m_SQLServer)
      m_ActivityCheckEvent.Reset()
      Do
        If m_ActivityCheckEvent.WaitOne(10000) OrElse rst.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Succeeded Then
          ' The Complete handler can end the wait before SMO records the outcome, so the
          ' verify's end is awaited and a failure goes on to the check below.
          rst.Wait()
          If rst.AsyncStatus.ExecutionStatus <> Smo.ExecutionStatus.Failed Then Exit Do
        End If
        If rst.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Failed Then
          Throw rst.AsyncStatus.LastException
        End If
        If rst.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.InProgress Then
          If ActionActivtyChkDelegate IsNot Nothing Then
            ActionActivtyChkDelegate()
          End If
        ElseIf rst.AsyncStatus.ExecutionStatus = Smo.ExecutionStatus.Inactive Then
          If MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive Then
            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Received ExecutionStatus.Inactive on Verify."), True, True)
          End If
        End If
      Loop

      lSuccess = True
    Catch ex As Exception
      ' Any failure, including a failed verify rethrown from the loop, is reported here and
      ' returned as False.
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
    Finally
      VerifyBackup = lSuccess

      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Function

  ''' <summary>
  ''' Cancels any active task on SQL Server
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub CancelActiveTask(ByRef MELRADEXEx As DorleTra.MELRADEXException)
    Dim iMELRADEXStackLevelPushed As Integer
    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CancelActiveTask", DorleTra.MELRADEXCommon.EventCategory.Informational)
      ' At most one operation is aborted, and the backup takes precedence. Both fields are set
      ' only while DoBackup or DoRestore is running, so this call has an effect only when made
      ' from another thread during one of them.
      If m_BackupObj IsNot Nothing Then
        m_BackupObj.Abort()
      ElseIf m_RestoreObj IsNot Nothing Then
        m_RestoreObj.Abort()
      End If
    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      MELRADEXEx = New DorleTra.MELRADEXException(MELRADEXCommonSource.MELRADEX_Msg(5868, New String() {}), ex)
    Finally
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
  End Sub

  ''' <summary>
  ''' Reads the msdb restore history for DbName through a separate connection. Returns Nothing when
  ''' there is no history; errors are returned in MELRADEXEx, not thrown.
  ''' </summary>
  Private Function GetRestoreHistory(ByVal DbName As String, _
                                     ByRef MELRADEXEx As DorleTra.MELRADEXException) As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile)
    Dim iMELRADEXStackLevelPushed As Integer
    Dim SrvConnection As Server = Nothing
    Dim lstMELRADEXBackups As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile) = Nothing

    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetRestoreHistory", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' The query joins msdb restore history to its backup sets and media, newest restore first,
      ' for restores whose destination is DbName.
      Dim strPreparedQuery As String = "Select R.restore_date, R.restore_type, B.first_lsn, B.last_lsn, " & _
                                       "B.database_backup_lsn, " & _
                                       "B.backup_start_date, " & _
                                       "B.server_name as BackupServer, " & _
                                       "B.database_name AS BackupDatabaseName, " & _
                                       "M.media_count, " & _
                                       "M.physical_device_name " & _
                                       "FROM restorehistory AS R " & _
                                       "INNER JOIN backupset AS B " & _
                                       "ON B.backup_set_id = R.backup_set_id " & _
                                       "INNER JOIN backupmediafamily AS M " & _
                                       "ON M.media_set_id = B.media_set_id " & _
                                       "WHERE R.destination_database_name = @DbName " & _
                                       "ORDER BY R.restore_date DESC"

      ' A copy of the connection pointed at msdb keeps the shared connection's database unchanged.
      SrvConnection = New Smo.Server(m_SQLServer.ConnectionContext.Copy())
      SrvConnection.ConnectionContext.DatabaseName = "msdb"

      Dim cmd As New SqlCommand(strPreparedQuery, SrvConnection.ConnectionContext.SqlConnectionObject)
      cmd.Parameters.AddWithValue("@DbName", If(DbName, ""))
      Dim da As New SqlDataAdapter
      da.SelectCommand = cmd
      Dim dt As New DataTable
      SrvConnection.ConnectionContext.SqlConnectionObject.Open()
      da.Fill(dt)
      If dt IsNot Nothing AndAlso dt.Rows.Count <> 0 Then
        Dim lstBackups As New List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile)
        Dim iFirstBkupIdx As Integer = 0
        ' This loop counts rows ahead of the newest full database restore (type D), which gives
        ' that restore's row index.
        For Each dr As DataRow In dt.Rows
          If IsDBNull(dr("restore_type")) Then Continue For
          If CStr(dr("restore_type")) = "D" Then Exit For
          iFirstBkupIdx += 1
        Next

        ' This walks back from that full restore to the newest row, so the list runs oldest first.
        ' For example, rows L, L, D, L (newest first) give index 2 and output rows 2, 1, 0, that
        ' is D, L, L; the older L is dropped.
        For ii As Integer = iFirstBkupIdx To 0 Step -1
          Dim dr As DataRow = dt.Rows(ii)
          Dim cPathInfo As New MELRADEXPathInfo(CStr(dr("physical_device_name")), False, False, 0, False, 0, "")
          Dim BkupData As New MELRADEXSqlBackupFile
          With BkupData
            .BackupDate = CDate(dr("backup_start_date"))
            .BackupType = 0 'We do not need to know the level, but saving in case we need it for testing.
            .BkupFileName = cPathInfo.FileNameAndExt
            .DatabaseBackupLSN = CDec(dr("database_backup_lsn"))
            .DataBaseName = CStr(dr("BackupDatabaseName"))
            .FirstLSN = CDec(dr("first_lsn"))
            .FromSQLServer = True
            .LastLSN = CDec(dr("last_lsn"))
            .MediaCount = CInt(dr("media_count"))
            Dim dtRestored As Date
            ' A missing restore date, or one earlier than the code's floor date, is replaced by
            ' that floor date.
            If IsDBNull(dr("restore_date")) Then
              dtRestored = #1/1/1900#
            Else
              dtRestored = CDate(dr("restore_date"))
              If dtRestored < #1/1/1900# Then dtRestored = #1/1/1900#
            End If
            .RestoredDate = dtRestored
            .RestoreType = CStr(dr("restore_type"))
            .ServerName = CStr(dr("BackupServer"))
            .StagingPath = cPathInfo.DriveOrShare & cPathInfo.Directory 'I think the code intended this information to point to the directory where the backup files resided.
          End With

          lstBackups.Add(BkupData)
        Next
        lstMELRADEXBackups = lstBackups
      End If

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      MELRADEXEx = New DorleTra.MELRADEXException(MELRADEXCommonSource.MELRADEX_Msg(5868, New String() {}), ex)
    Finally
      If SrvConnection IsNot Nothing Then
        If SrvConnection.ConnectionContext.IsOpen Then SrvConnection.ConnectionContext.SqlConnectionObject.Close()
      End If
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
    Return lstMELRADEXBackups
  End Function

  ''' <summary>
  ''' Reads the msdb backup history for DbName through a separate connection. Returns Nothing when
  ''' there is no history; errors are returned in MELRADEXEx, not thrown.
  ''' </summary>
  Private Function GetBackupHistory(ByVal DbName As String, _
                                    ByRef MELRADEXEx As DorleTra.MELRADEXException) As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile)
    Dim iMELRADEXStackLevelPushed As Integer
    Dim SrvConnection As Server = Nothing
    Dim lstMELRADEXBackups As List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile) = Nothing

    Try
      iMELRADEXStackLevelPushed = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetBackupHistory", DorleTra.MELRADEXCommon.EventCategory.Informational)

      ' The query lists msdb backup sets of DbName, newest first, with each set's media family
      ' row.
      Dim strPreparedQuery As String = "Select B.first_lsn, B.last_lsn, " & _
                                       "B.database_backup_lsn, " & _
                                       "B.backup_start_date, " & _
                                       "B.type, " & _
                                       "B.server_name as BackupServer, " & _
                                       "B.database_name AS BackupDatabaseName, " & _
                                       "M.media_count, " & _
                                       "M.physical_device_name " & _
                                       "FROM backupset AS B " & _
                                       "INNER JOIN backupmediafamily AS M " & _
                                       "ON M.media_set_id = B.media_set_id " & _
                                       "WHERE B.database_name = @DbName " & _
                                       "ORDER BY B.backup_start_date DESC"


      SrvConnection = New Smo.Server(m_SQLServer.ConnectionContext.Copy())
      SrvConnection.ConnectionContext.DatabaseName = "msdb"

      Dim cmd As New SqlCommand(strPreparedQuery, SrvConnection.ConnectionContext.SqlConnectionObject)
      cmd.Parameters.AddWithValue("@DbName", If(DbName, ""))
      Dim da As New SqlDataAdapter
      da.SelectCommand = cmd
      Dim dt As New DataTable
      SrvConnection.ConnectionContext.SqlConnectionObject.Open()
      da.Fill(dt)
      If dt IsNot Nothing AndAlso dt.Rows.Count <> 0 Then
        Dim lstBackups As New List(Of MELRADEXFileIOShared.MELRADEXSqlBackupFile)
        Dim bFoundFullBackup As Boolean = False

        For Each dr As DataRow In dt.Rows
          If Not IsDBNull(dr("type")) Then
            Dim strType As String = CStr(dr("type"))
            Dim iBackupLevel As Integer = 0 'We do not need to know the level, but saving in case we need it for testing.

            If strType = "D" Then
              If bFoundFullBackup Then
                Exit For
              End If
              iBackupLevel = 0
              bFoundFullBackup = True
            ElseIf strType = "I" Then
              iBackupLevel = 1
            ElseIf strType = "L" Then
              iBackupLevel = 2
            Else
              Continue For
            End If

            Dim cPathInfo As New MELRADEXPathInfo(CStr(dr("physical_device_name")), False, False, 0, False, 0, "")
            Dim BkupData As New MELRADEXSqlBackupFile
            With BkupData
              .BackupDate = CDate(dr("backup_start_date"))
              .BackupType = iBackupLevel
              .BkupFileName = cPathInfo.FileNameAndExt
              .DatabaseBackupLSN = CDec(dr("database_backup_lsn"))
              .DataBaseName = CStr(dr("BackupDatabaseName"))
              .FirstLSN = CDec(dr("first_lsn"))
              .FromSQLServer = True
              .LastLSN = CDec(dr("last_lsn"))
              .MediaCount = CInt(dr("media_count"))
              ' The floor restore date and an empty RestoreType mark entries that come from backup
              ' history rather than restore history.
              .RestoredDate = #1/1/1900#
              .RestoreType = ""
              .ServerName = CStr(dr("BackupServer"))
              .StagingPath = cPathInfo.DriveOrShare & cPathInfo.Directory 'I think the code intended this information to point to the directory where the backup files resided.
            End With

            lstBackups.Add(BkupData)
          End If
        Next
        lstMELRADEXBackups = lstBackups
      End If

    Catch ex As Exception
      MELRADEXCommonSource.MELRADEX_AssertNotify(ex)
      MELRADEXEx = New DorleTra.MELRADEXException(MELRADEXCommonSource.MELRADEX_Msg(5868, New String() {}), ex)
    Finally
      If SrvConnection IsNot Nothing Then
        If SrvConnection.ConnectionContext.IsOpen Then SrvConnection.ConnectionContext.SqlConnectionObject.Close()
      End If
      MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(iMELRADEXStackLevelPushed)
    End Try
    Return lstMELRADEXBackups
  End Function

  ''' <summary>
  ''' This handles Complete for both WithEvents operations, and for VerifyBackup's restore through
  ''' AddHandler. It only signals the event that the wait loops watch.
  ''' </summary>
  Private Sub m_BackupObj_Complete(ByVal sender As Object, e As Management.Common.ServerMessageEventArgs) Handles m_BackupObj.Complete, m_RestoreObj.Complete
    m_ActivityCheckEvent.Set()
  End Sub
End Class
