' Upgrades the sync database schema one version step at a time: each private function changes
' tables for one step and then records the new version in the DBVersion row of SPI_Control. Every
' step pushes a routine id on entry and pops it in Finally, so the routine stack stays balanced
' whether the step succeeds or throws. Most steps branch on cAdoNet.IsJet because Jet and SQL
' Server need different ALTER syntax. A step signals success only by returning True; when an
' exception is caught the function value stays at its default False after the error is reported.
Imports SyncUtilLib.Globals
Imports System.Windows
Imports DorleTra.SPICommon
Imports SyncCommonLib.SyncCommonSource
Imports SyncDBLib.SyncDBSource
Imports SyncUtilLib.SyncUtilSource
Imports SyncObjSecurityLib
Imports DorleTra.SPICommonSource
Imports SPILicenseLib4.SPILicense

Partial Public Class MELRADEXSyncUtil
  Implements IDisposable

  ''' <summary>
  ''' Adds FtpProfileID to RootPaths and builds the FtpProfiles table with its defaults,
  ''' descriptions and two indexes, then stamps version 3.2.
  ''' </summary>
  Private Function ConvertDatabase31to32() As Boolean
    Const ThisMethod As String = "SPISyncUtil.ConvertDatabase31To32"

    Dim SQL As String
    Dim RoutineId As Integer

    ' Add the FtpProfileID field to the RootPaths table, 
    ' and add the 3.2 version FtpProfiles table.
    Dim myCatalog As MELRADEXAdoXUtility

    Try
      RoutineId = cSPI.SPI_RoutinePush(ThisMethod, -2)
      ' Clears any earlier cancel request so the Copy_TestCancel checkpoints below react only to a
      ' request made during this step.
      Globals.CancelRequested = False

      ' The catalog helper must be given the shared connection before SetADOXCatalog is called,
      ' since it works through that connection.
      myCatalog = New MELRADEXAdoXUtility
      myCatalog.clsAdoNet = Globals.cAdoNet
      myCatalog.SetADOXCatalog()

      Copy_ResetCounter()
      ' Cancel checkpoints sit between the three stages: after the counter reset, after the
      ' RootPaths change, and after FtpProfiles is built, before the version is written.
      Copy_TestCancel(100)

      MELRADEX_CreateDBStatus(SPI_Msg(Msg.SourceMsg_MERGEIN_CreateTable, "RootPaths"))
      ' Alter Table RootPaths Add Column FtpProfileID Int Not Null/Allow Zero Length False Default 0
      SQL = "Alter Table RootPaths "
      SQL += "Add Column FtpProfileID Int Not Null Default 0"
      cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

      myCatalog.SetColumnDesc("RootPaths", "FtpProfileID", "Unique Id Number of FTP profile")

      ' Now populate existing records with a default value for the new column.
      SQL = "Update RootPaths Set "
      ' Existing rows are set to 0 explicitly so every old RootPaths row holds the same value as
      ' the declared default.
      SQL += "FtpProfileID = 0"
      cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

      Copy_TestCancel(100)

      MELRADEX_CreateDBStatus(SPI_Msg(Msg.SourceMsg_MERGEIN_CreateTable, "FtpProfiles"))
      ' Columns can only be added between CreateTableStart and CreateTableFinish; the table exists
      ' only after Finish, so the property and description calls below must come after it.
      myCatalog.CreateTableStart("FtpProfiles", "dbo.")
      myCatalog.CreateColumn("AccessMethod", 3, 0, 1, 0, 10, False, False) 'Id
      myCatalog.CreateColumn("Flags", 3, 0, 1, 0, 10, False, False)
      myCatalog.CreateColumn("FtpProfileID", 3, 0, 1, 0, 10, False, False) 'Id
      myCatalog.CreateColumn("LocalPort", 3, 0, 1, 0, 10, False, False)
      myCatalog.CreateColumn("Passive", 11, 2, 1, 0, 0, False, False)
      myCatalog.CreateColumn("PortDelimiter", 130, 1, 0, 0, 0, False, False)
      myCatalog.CreateColumn("ProfileName", 130, 255, 0, 0, 0, False, True)
      myCatalog.CreateColumn("ProxyBypass", 130, 255, 0, 0, 0, False, True)
      myCatalog.CreateColumn("ProxyName", 130, 255, 0, 0, 0, False, True)
      myCatalog.CreateColumn("RemotePort", 3, 0, 1, 0, 10, False, False)
      myCatalog.CreateColumn("UserIdDelimiter", 130, 1, 0, 0, 0, False, False)
      myCatalog.CreateTableFinish()
      ' Text defaults are wrapped in ControlChars.Quote so the stored default is a quoted string
      ' literal, for example PortDelimiter gets ":" and ProfileName gets "New FTP Profile", while
      ' numeric and boolean defaults are passed bare.
      myCatalog.SetColumnProp("FtpProfiles", "AccessMethod", "Default", "0")
      myCatalog.SetColumnDesc("FtpProfiles", "AccessMethod", "0=Use IE settings; 1=Direct connection; 2=proxy [userid@site]; 3=proxy; [userid@site:port]")
      myCatalog.SetColumnProp("FtpProfiles", "Flags", "Default", "0")
      myCatalog.SetColumnDesc("FtpProfiles", "Flags", "No flags defined yet")
      myCatalog.SetColumnProp("FtpProfiles", "FtpProfileID", "Default", "0")
      myCatalog.SetColumnDesc("FtpProfiles", "FtpProfileID", "Unique Id Number of FTP profile [primary key]")
      myCatalog.SetColumnProp("FtpProfiles", "LocalPort", "Default", "21")
      myCatalog.SetColumnDesc("FtpProfiles", "LocalPort", "Port to connect on, or port proxy server is listening for FTP requests.")
      myCatalog.SetColumnProp("FtpProfiles", "Passive", "Default", "False")
      myCatalog.SetColumnDesc("FtpProfiles", "Passive", "True if passive ftp semantics are used.")
      myCatalog.SetColumnProp("FtpProfiles", "PortDelimiter", "Default", ControlChars.Quote & ":" & ControlChars.Quote)
      myCatalog.SetColumnDesc("FtpProfiles", "PortDelimiter", "Delimits the domain and port.")
      myCatalog.SetColumnProp("FtpProfiles", "ProfileName", "Default", ControlChars.Quote & "New FTP Profile" & ControlChars.Quote)
      myCatalog.SetColumnDesc("FtpProfiles", "ProfileName", "Unique name of FTP profile")
      myCatalog.SetColumnProp("FtpProfiles", "ProxyBypass", "Default", ControlChars.Quote & "<local>" & ControlChars.Quote)
      myCatalog.SetColumnDesc("FtpProfiles", "ProxyBypass", "List of addresses separated by spaces to bypass proxy server")
      ' ProxyBypass alone among the text columns is also given the Jet zero-length property, so an
      ' empty bypass list can be stored.
      myCatalog.SetColumnProp("FtpProfiles", "ProxyBypass", "Jet OLEDB:Allow Zero Length", "True")
      myCatalog.SetColumnProp("FtpProfiles", "ProxyName", "Default", ControlChars.Quote & "127.0.0.1" & ControlChars.Quote)
      myCatalog.SetColumnDesc("FtpProfiles", "ProxyName", "Name or address of proxy server. LocalHost is default.")
      myCatalog.SetColumnProp("FtpProfiles", "RemotePort", "Default", "21")
      myCatalog.SetColumnDesc("FtpProfiles", "RemotePort", "Port proxy server will attempt to connect on.")
      myCatalog.SetColumnProp("FtpProfiles", "UserIdDelimiter", "Default", ControlChars.Quote & "@" & ControlChars.Quote)
      myCatalog.SetColumnDesc("FtpProfiles", "UserIdDelimiter", "Delimits the UserID and domain.")
      ' Each index is built as Start, then its column, then Finish; the first covers FtpProfileID
      ' and the second covers ProfileName.
      myCatalog.CreateIndexStart("FtpProfiles", "FtpProfileID", True, 1, True, False)
      myCatalog.CreateIndexColumn("FtpProfileID")
      myCatalog.CreateIndexFinish()
      myCatalog.CreateIndexStart("FtpProfiles", "ProfileName", False, 0, True, False)
      myCatalog.CreateIndexColumn("ProfileName")
      myCatalog.CreateIndexFinish()

      Copy_TestCancel(100)

      ' This step stores the version in FloatValue as 3.2, while the later steps write whole
      ' numbers such as 62 through IntegerValue or ControlValueSet.
      SQL = "Update SPI_Control Set FloatValue=3.2 where ItemName='DBVersion' "
      cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

      myCatalog.Dispose()
      myCatalog = Nothing

      ConvertDatabase31to32 = True

    Catch ex As Exception
      ' Errors whose MELRADEXErr_Number is 1001 are not passed to DebugNotify; the Finally block
      ' still pops the routine.
      If Not cSPI.MELRADEXErr_Number = 1001 Then
        g_WPFThemes.DebugNotify(ex)
      End If
    Finally
      cSPI.SPI_RoutinePop(RoutineId)
    End Try
  End Function

  ''' <summary>
  ''' UpgradeFrom picks which blocks run: 60 runs both the Queue and Servers blocks, 61 runs only
  ''' the Servers block, and any larger value skips both and only writes version 62.
  ''' </summary>
  Private Function ConvertDatabase60to62(UpgradeFrom As Integer) As Boolean
    Const ThisMethod As String = "SPISyncUtil.ConvertDatabase60to62"
    Dim SQL As String
    Dim RoutineId As Integer

    ' Add two Integer columns to the Queue table, FileRetries, and OpenRetries
    ' Add four small Integer columns to the Servers table, 
    ' AgentVerMajor, AgentVerMinor, AgentRelMajor, and AgentRelMinor
    Try
      RoutineId = cSPI.SPI_RoutinePush(ThisMethod, -2)
      Globals.CancelRequested = False

      If UpgradeFrom = 60 Then
        ' Jet takes one Add Column per ALTER statement, so each new column gets its own command;
        ' the SQL Server branch adds both in one statement without the Column keyword.
        If cAdoNet.IsJet Then
          ' Two statements for Jet
          SQL = "Alter Table Queue "
          SQL += "Add Column FileRetries Int Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

          SQL = "Alter Table Queue "
          SQL += "Add Column OpenRetries Int Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)
        Else
          ' Two columns with one statement for SQL
          SQL = "Alter Table Queue "
          SQL += "Add FileRetries Int Not Null Default 0, OpenRetries Int Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)
        End If

        ' Existing Queue rows are set to 0 explicitly for both retry counters after the columns
        ' are added.
        SQL = "Update Queue Set "
        SQL += "FileRetries = 0, OpenRetries = 0"
        cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)
      End If

      ' Also true when UpgradeFrom is 60, so a 60 database gets the Queue columns first and then
      ' the Servers columns.
      If UpgradeFrom <= 61 Then

        If cAdoNet.IsJet Then
          ' Four statements for Jet
          SQL = "Alter Table Servers "
          SQL += "Add Column AgentVerMajor SmallInt Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

          SQL = "Alter Table Servers "
          SQL += "Add Column AgentVerMinor SmallInt Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

          SQL = "Alter Table Servers "
          SQL += "Add Column AgentRelMajor SmallInt Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

          SQL = "Alter Table Servers "
          SQL += "Add Column AgentRelMinor SmallInt Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)
        Else
          ' Four columns with one statement for SQL
          SQL = "Alter Table Servers "
          SQL += "Add AgentVerMajor SmallInt Not Null Default 0, " &
                 "AgentVerMinor SmallInt Not Null Default 0, " &
                 "AgentRelMajor SmallInt Not Null Default 0, " &
                 "AgentRelMinor SmallInt Not Null Default 0"
          cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)
        End If

        ' Sets all four agent version columns to 0 on every existing Servers row.
        SQL = "Update Servers Set "
        SQL += "AgentVerMajor = 0, AgentVerMinor = 0, "
        SQL += "AgentRelMajor = 0, AgentRelMinor = 0 "
        cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)
      End If

      ' Written whatever UpgradeFrom was, so a caller passing 62 or more still ends with version
      ' 62.
      SQL = "Update SPI_Control Set IntegerValue=62 where ItemName='DBVersion' "
      cAdoNet.ExecuteCmd(SQL, CommandType.Text, 600)

      ConvertDatabase60to62 = True

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
    Finally
      cSPI.SPI_RoutinePop(RoutineId)
    End Try
  End Function

  ''' <summary>
  ''' Widens four register columns, to text on Jet and nvarchar(2000) on SQL Server, then returns
  ''' the result of ConvertDatabase72to74; this function writes no version itself.
  ''' </summary>
  Private Function ConvertDatabase71to74() As Boolean
    Const ThisMethod As String = "SPISyncUtil.ConvertDatabase71to74"
    Dim RoutineId As Integer

    Try
      RoutineId = cSPI.SPI_RoutinePush(ThisMethod, -2)
      If cAdoNet.IsJet Then
        cAdoNet.ExecuteCmd("ALTER TABLE Servers ALTER COLUMN AgentReg1 text", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE Servers ALTER COLUMN AgentReg2 text", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE RootPaths ALTER COLUMN FtpRegister1 text", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE RootPaths ALTER COLUMN FtpRegister2 text", CommandType.Text, 600)
      Else
        cAdoNet.ExecuteCmd("ALTER TABLE Servers ALTER COLUMN AgentReg1 nvarchar(2000)", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE Servers ALTER COLUMN AgentReg2 nvarchar(2000)", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE RootPaths ALTER COLUMN FtpRegister1 nvarchar(2000)", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE RootPaths ALTER COLUMN FtpRegister2 nvarchar(2000)", CommandType.Text, 600)
      End If

      Return ConvertDatabase72to74()

    Catch ex As Exception
      ' The error is attached and the function falls through, returning its default False.
      SPI_AssertErrAttach(ex)
    Finally
      cSPI.SPI_RoutinePop(RoutineId)
    End Try

  End Function

  ''' <summary>
  ''' Adds the AltRootPath column to the RootPaths table
  ''' </summary>
  Private Function ConvertDatabase80to81() As Boolean
    Const ThisMethod As String = "SPISyncUtil.ConvertDatabase80to81"
    Dim RoutineId As Integer

    Try
      RoutineId = cSPI.SPI_RoutinePush(ThisMethod, -2)
      ' Both branches add the same non-null column with an empty-string default, spelled TEXT(255)
      ' for Jet and NVarChar(255) for SQL Server.
      If cAdoNet.IsJet Then
        cAdoNet.ExecuteCmd("ALTER TABLE RootPaths ADD AltRootPath TEXT(255) NOT NULL DEFAULT '' ", CommandType.Text, 600)
      Else
        cAdoNet.ExecuteCmd("ALTER TABLE RootPaths ADD AltRootPath NVarChar(255) NOT NULL DEFAULT '' ", CommandType.Text, 600)
      End If

      ' The version is written through ControlValueSet instead of a raw Update statement as in the
      ' earlier steps.
      cSyncDBAccess.ControlValueSet("DBVersion", 81)

      Return True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      cSPI.SPI_RoutinePop(RoutineId)
    End Try

  End Function

  ''' <summary>
  ''' Adds constarint to mproved integrity of data by preventing fictive folders
  ''' to be related via FK to other tables
  ''' </summary>
  Private Function ConvertDatabase81to82() As Boolean
    Dim RoutineId As Integer

    Try
      RoutineId = cSPI.SPI_RoutinePush("SPISyncUtil." & System.Reflection.MethodBase.GetCurrentMethod().Name, -2)

      ' Orphaned links must be cleared before the foreign keys are added below, because WITH CHECK
      ' validates existing rows when the constraint is created.
      If cAdoNet.IsJet Then
        'break old links
        cAdoNet.ExecuteCmd("UPDATE DesktopFolders RIGHT JOIN Schedules ON DesktopFolders.DesktopFolderId = Schedules.DesktopFolderId SET Schedules.DesktopFolderId = 0 WHERE (((DesktopFolders.DesktopFolderId) Is Null));", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("UPDATE DesktopFolders RIGHT JOIN RelationRoots ON DesktopFolders.DesktopFolderId = RelationRoots.DesktopFolderId SET RelationRoots.DesktopFolderId = 0 WHERE (((DesktopFolders.DesktopFolderId) Is Null));", CommandType.Text, 600)
      Else
        'NOTE: Command for jet does not work perfectly for Sql
        cAdoNet.ExecuteCmd("Update s Set DesktopFolderId=0 From Schedules as s Left Join DesktopFolders as f on f.DesktopFolderId = s.DesktopFolderId Where f.DesktopFolderId is Null ", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("Update s Set DesktopFolderId=0 From RelationRoots as s Left Join DesktopFolders as f on f.DesktopFolderId = s.DesktopFolderId Where f.DesktopFolderId is Null ", CommandType.Text, 600)
      End If

      ' The foreign keys are added only on SQL Server; a Jet database gets just the orphan cleanup
      ' and the version bump.
      If Not cAdoNet.IsJet Then
        ' WITH CHECK makes SQL Server test existing rows when the key is added, and the following
        ' CHECK CONSTRAINT statement turns enforcement on for later changes.
        cAdoNet.ExecuteCmd("ALTER TABLE [dbo].[RelationRoots]  WITH CHECK ADD  CONSTRAINT [FK_RelationRoots_DesktopFolders] FOREIGN KEY([DesktopFolderId]) REFERENCES [dbo].[DesktopFolders] ([DesktopFolderId]) ", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE [dbo].[RelationRoots] CHECK CONSTRAINT [FK_RelationRoots_DesktopFolders] ", CommandType.Text, 600)

        cAdoNet.ExecuteCmd("ALTER TABLE [dbo].[Schedules]  WITH CHECK ADD  CONSTRAINT [FK_Schedules_DesktopFolders] FOREIGN KEY([DesktopFolderId]) REFERENCES [dbo].[DesktopFolders] ([DesktopFolderId]) ", CommandType.Text, 600)
        cAdoNet.ExecuteCmd("ALTER TABLE [dbo].[Schedules] CHECK CONSTRAINT [FK_Schedules_DesktopFolders] ", CommandType.Text, 600)
      End If

      ' Reached only when both cleanups and, on SQL Server, all four constraint statements have
      ' succeeded.
      cSyncDBAccess.ControlValueSet("DBVersion", 82)

      Return True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      cSPI.SPI_RoutinePop(RoutineId)
    End Try

  End Function

  ''' <summary>
  ''' Drops the old Jet relationships of RelationRoots and Schedules to DesktopFolders
  ''' </summary>
  Private Function ConvertDatabase82to83() As Boolean
    Dim RoutineId As Integer

    Try
      RoutineId = cSPI.SPI_RoutinePush("SPISyncUtil." & System.Reflection.MethodBase.GetCurrentMethod().Name, -2)

      ' Each drop has its own Try, so a constraint that cannot be dropped is attached with number
      ' 0 and does not stop the other drop or the version write.
      If cAdoNet.IsJet Then
        'break old links
        Try
          cAdoNet.ExecuteCmd("ALTER TABLE [RelationRoots] drop CONSTRAINT [DesktopFoldersRelationRoots]  ", CommandType.Text, 600)
        Catch ex As Exception
          cSPI.SPI_ErrAttach(0, , , , , , , , ex)
        End Try
        Try
          cAdoNet.ExecuteCmd("ALTER TABLE [Schedules] drop CONSTRAINT [DesktopFoldersSchedules] ", CommandType.Text, 600)
        Catch ex As Exception
          cSPI.SPI_ErrAttach(0, , , , , , , , ex)
        End Try

      End If


      ' SQL Server databases skip the drops entirely, so for them this step only moves the version
      ' to 83.
      cSyncDBAccess.ControlValueSet("DBVersion", 83)

      Return True

    Catch ex As Exception
      SPI_AssertErrAttach(ex)
    Finally
      cSPI.SPI_RoutinePop(RoutineId)
    End Try

  End Function

End Class
