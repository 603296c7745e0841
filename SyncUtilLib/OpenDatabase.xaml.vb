' Runs a modal WPF dialog that lets the user pick a Jet (.mdb) or SQL Server (.mdf) database in
' one of three modes. The public entry points OpenExistingDB, CreateNewDB and ChooseType each set
' the mode before calling ShowDialog. In the open and create modes, Continue_Click validates the
' fields, hands the connection details to cAdoNet, creates the database if asked, sets UserMethod
' and closes; Cancel_Click clears cAdoNet's path and database names instead. In choose mode
' nothing is written to cAdoNet: the choices are kept in the m_ fields, and ChooseType copies them
' back through its ByRef parameters after the window closes. EnableControls reruns on every radio
' or text change to show the fields each database kind needs and to gate the Continue button.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DorleTra
Imports DorleTra.SPICommon
Imports GalbeTec

''' <summary>
''' m_DBOpenType decides how Browse, Continue, EnableControls and Help behave, so each public entry
''' point sets it before the window is shown.
''' </summary>
Public Class OpenDatabase
    ''' <summary>
    ''' CreateNewDB sets CreateNewDB, OpenExistingDB sets OpenExisting and ChooseType sets
    ''' SelectType.
    ''' </summary>
    Private Enum OpenType
        CreateNewDB = 1
        OpenExisting = 2
        SelectType = 3
    End Enum
    Private Const ModuleName As String = "OpenDatabase"

    ' Private Members
    Private m_DBOpenType As OpenType = OpenType.OpenExisting ' Dialog openType


    ''' <summary>
    ''' Result fields for choose mode. ChooseType seeds them from its arguments and copies them back
    ''' after ShowDialog; Continue_Click overwrites them with the user's choice and Cancel_Click
    ''' blanks them. Continue_Click sets m_DBFormat to "Jet" or "SQL".
    ''' </summary>
    Private m_DBFormat As String
    Private m_DBSQLName As String
    Private m_DBSQLServer As String
    Private m_DBSQLFailServer As String
    Private m_DBFilePath As String
    ''' <summary>
    ''' Continue_Click stores the SQL account and password here. A complete pair is passed through
    ''' SPICrypto.Symmetric.TranslateTo first; otherwise the trimmed text is stored as entered, or
    ''' left empty.
    ''' </summary>
    Private m_Register1 As String
    Private m_Register2 As String

    ''' <summary>
    ''' Blanking every result field makes ChooseType hand empty strings back to its caller. Clearing
    ''' JetPath, SQLDBName and SQLFailoverPartner on cAdoNet leaves no database selected in the open
    ''' and create modes. Setting DialogResult closes the modal window.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
		' cancel the browse form
		m_DBFormat = ""
        m_DBSQLName = ""
        m_DBSQLServer = ""
        m_DBSQLFailServer = ""
        m_DBFilePath = ""
        m_Register1 = ""
        m_Register2 = ""

		' reset old values
		cAdoNet.JetPath = String.Empty
		cAdoNet.SQLDBName = String.Empty
        cAdoNet.SQLFailoverPartner = String.Empty
        DialogResult = False
    End Sub


	''' <summary>
	''' Validates the form, then either returns the choice (choose mode) or pushes it into cAdoNet
	''' and, in create mode, builds the database before closing. Each validation failure shows an
	''' alert, focuses the field and exits with the dialog still open, so the user can correct it
	''' and press Continue again.
	''' </summary>
	Private Sub Continue_Click(sender As Object, e As RoutedEventArgs)
		Dim PoolingNewState As Boolean
		Dim PoolingNewStateFailed As Boolean
		Dim RoutineName As String = "OpenDatabase.Continue_Click"
        Dim SqlCmdString As String
        Dim SQLPassword As String
        Dim SQLAccount As String
		Dim SQLConn As System.Data.SqlClient.SqlConnection
		Dim RoutineLevel As Integer

		Try
			' Paired with SPI_RoutinePop in the Finally, so the level is popped on every exit
			' path, including the early Exit Subs.
			RoutineLevel = cSPI.SPI_RoutinePush(RoutineName, -2)

			' Save contents of txtPath
			txtDbPath.Text = txtDbPath.Text.Trim
			' The normalised path is written back to the box, so the checks below and the cAdoNet
			' call see the same text. Writing Text also raises TextChanged and reruns
			' EnableControls.
			txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)

			txtAccount.Text = txtAccount.Text.Trim
			' Passwords are trimmed too, so leading or trailing spaces never reach the match
			' check, the translation or the connection string.
			txtPassword.Password = txtPassword.Password.Trim
			txtPassword2.Password = txtPassword2.Password.Trim


			If Len(txtDbPath.Text) = 0 Then
                g_WPFThemes.DisplayAlert(SPI_Msg(4021), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtDbPath.Focus()
				Exit Sub

            End If

            ' Trapping for data path format as "A:" instead of "A:\", this happens if they simply click
            ' select a new existing drive and immediatly click continue
            If Not txtDbPath.Text.StartsWith("\\") AndAlso Mid(txtDbPath.Text, 2, 1) <> ":" Then
                ' A UNC path such as \\host\share\x.mdb passes through StartsWith. A bare name
                ' such as data.mdb fails because its second character is 'a', not ':'.
                g_WPFThemes.DisplayAlert(SPI_Msg(4021), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                txtDbPath.Focus()
                Exit Sub
            End If

            ' Jet branch: the path must end in .mdb, compared after ToLower, so X.MDB is accepted.
            If rbExistingAccess.IsChecked Then
                ' Check for "MDB" Database, when using a "Jet" database, we already know this, so verification is unneeded

                If Not txtDbPath.Text.ToLower.EndsWith(".mdb") Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(4022), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    txtDbPath.Focus()
                    Exit Sub
                End If
                ' This is a JET database

                ' If we are choosing a specific type, then exit with the needed info #JET#
                If m_DBOpenType = OpenType.SelectType Then
                    m_DBFormat = "Jet"
                    m_DBFilePath = txtDbPath.Text.Trim

                    m_DBFilePath = cSPI.MELRADEX_UNCPath(m_DBFilePath)
                    m_DBSQLServer = "" ' no server name
                    m_DBSQLFailServer = ""
                    m_DBSQLName = "" ' no database name
                    m_Register1 = "" ' no registration code for access db
                    m_Register2 = ""
                    ' Setting DialogResult closes the window and lets ChooseType continue past
                    ' ShowDialog and read these fields. cAdoNet is never touched in this mode.
                    DialogResult = True
                    Exit Sub
                End If

            Else ' SQL
                ' SQL branch: the path names the .mdf data file and is also compared in lower
                ' case.
                If Not txtDbPath.Text.ToLower.EndsWith(".mdf") Then
                    g_WPFThemes.DisplayAlert(SPI_Msg(4023), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                    txtDbPath.Focus()
                    Exit Sub
                End If
                ' If account length is greater than zero then SQL Authentication is being used, do some validation checks
                If Len(txtAccount.Text) > 0 Then
                    If Len(txtPassword.Password) = 0 Then
                        g_WPFThemes.DisplayAlert(SPI_Msg(6485), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        txtPassword.Focus()
                        Exit Sub
                    ElseIf txtPassword.Password <> txtPassword2.Password Then
                        g_WPFThemes.DisplayAlert(SPI_Msg(6486), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        txtPassword.Focus()
                        Exit Sub
                    End If
                End If
                ' This is a SQL database

                ' if we are only checking information then return with the needed info #SQL#
                If m_DBOpenType = OpenType.SelectType Then
                    m_DBFormat = "SQL"
                    m_DBSQLName = txtDbName.Text.Trim
                    m_DBSQLServer = txtServerName.Text.Trim
                    m_DBSQLFailServer = txtFailServerName.Text.Trim

                    m_DBFilePath = cSPI.MELRADEX_UNCPath(txtDbPath.Text.Trim)

                    m_Register1 = txtAccount.Text.Trim
                    m_Register2 = txtPassword.Password.Trim
                    ' Only a complete account and password pair is translated, with argument 1 for
                    ' the account and 2 for the password. These are the same arguments the
                    ' TranslateFrom calls use when the connection string is built.
                    If Len(m_Register1) > 0 AndAlso Len(m_Register2) > 0 Then
                        Using cLicense As New SPILicenseLib4.SPILicense(cSPI)
                            m_Register1 = SPILicenseLib4.SPICrypto.Symmetric.TranslateTo(m_Register1, 1)
                            m_Register2 = SPILicenseLib4.SPICrypto.Symmetric.TranslateTo(m_Register2, 2)
                        End Using
                    End If
                    DialogResult = True
                    Exit Sub
                End If
            End If


            ' This is create a new DB (Keeping) or Open an existing one


            ' if this database did not previously exist and we need to create it
            Dim SQLConString As String
            Dim RetPos As Integer

            ' Open and create modes continue here. Account and password are read again and, when
            ' both are present, translated before being stored on cAdoNet, so a complete pair
            ' reaches cAdoNet only in translated form.
            SQLAccount = txtAccount.Text.Trim
            SQLPassword = txtPassword.Password.Trim

            If Len(SQLAccount) > 0 AndAlso Len(SQLPassword) > 0 Then

                Using cLicense As New SPILicenseLib4.SPILicense(cSPI)
                    SQLAccount = SPILicenseLib4.SPICrypto.Symmetric.TranslateTo(SQLAccount, 1)
                    SQLPassword = SPILicenseLib4.SPICrypto.Symmetric.TranslateTo(SQLPassword, 2)
                End Using
            End If

            ' A failover partner equal to the main server, ignoring case (SQL01 and sql01, for
            ' example), is cleared from the box so it is not passed on as a partner.
            If txtServerName.Text.Trim.Equals(txtFailServerName.Text.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                m_DBSQLFailServer = ""
                txtFailServerName.Text = ""
            End If

            ' The credentials are set before SaveConnectionInfo. The branches below then read
            ' JetPath, SQLServerName and SQLDBName from cAdoNet rather than from the text boxes.
            cAdoNet.Register1 = SQLAccount
            cAdoNet.Register2 = SQLPassword
            ' Only check file to validate value
            cAdoNet.SaveConnectionInfo("", txtFailServerName.Text.Trim(), txtDbPath.Text, txtServerName.Text.Trim, txtDbName.Text.Trim)
			' Create mode reaches Close only after the new database exists. Any failure exits
			' earlier and leaves the dialog open for another attempt.
			If m_DBOpenType = OpenType.CreateNewDB Then
                If rbExistingAccess.IsChecked Then
                    ' Create the database
                    cAdoNet.SQLDBName = ""
                    cAdoNet.SQLFailoverPartner = ""
                    UserMethod = DatabaseMethod.CreateNewJet

                    ' Delete existing database first
                    If IO.File.Exists(cAdoNet.JetPath) Then
                        If Not g_WPFThemes.DisplayConfirm(SPI_Msg(6239) & SPI_Msg(6240), Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, True) Then
                            cAdoNet.JetPath = String.Empty
                            cAdoNet.SQLDBName = String.Empty
                            cAdoNet.SQLFailoverPartner = ""
                            Exit Sub
                        End If

                        Try
                            DeleteFileWithRetry(cAdoNet.JetPath)
                            ' This flag becomes True only after a successful delete. The check
                            ' after the Try stops here when it stays False, since the Catch has
                            ' already cleared cAdoNet.
                            PoolingNewStateFailed = True
                        Catch ex As Exception
                            MsgBox(SPI_Msg(3223) & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                            cAdoNet.JetPath = String.Empty
                            cAdoNet.SQLDBName = String.Empty
                            cAdoNet.SQLFailoverPartner = ""
                        End Try

                        If Not PoolingNewStateFailed Then Exit Sub
                    End If
                    Try
                        ' Attain a handle to the ADOX object

                        cAdoNet.ConnectionPooling = True ' This allows this process to be quicker

                        ' Create database using ADOX

                        Dim catNew As New ADOX.Catalog

                        ' Catalog.Create builds the empty .mdb from cAdoNet.DBConnString. The
                        ' catalog's ADODB connection is closed at once so the new file is not left
                        ' open.
                        catNew.Create(cAdoNet.DBConnString)
                        DirectCast(catNew.ActiveConnection, ADODB.Connection).Close()

                        cAdoNet.ConnectionPooling = False ' Turn back off
                        ' This marks success. If Create or Close threw, the Catch clears cAdoNet's
                        ' path and names, and the check below exits without closing the dialog.
                        PoolingNewState = True

                    Catch ex As Exception
                        MsgBox(SPI_Msg(3224) & MELRADEXException.MELRADEX_ExceptionMessage(ex))
                        cAdoNet.JetPath = String.Empty
                        cAdoNet.SQLDBName = String.Empty
                        cAdoNet.SQLFailoverPartner = ""
                    End Try

                    If Not PoolingNewState Then Exit Sub
                ElseIf rbExistingSQL.IsChecked Then ' SQL

                    Dim SqlDBPath As String
                    UserMethod = DatabaseMethod.CreateNewSQL

                    ' Server, database name and path must all be non-empty. Otherwise a message is
                    ' shown and the dialog stays open.
                    If (Len(cAdoNet.SQLServerName) > 0) AndAlso (Len(cAdoNet.SQLDBName) > 0) AndAlso (Len(txtDbPath.Text) > 0) Then

                        ' Like jetpath, if UNC path is needed, will not return empty
                        SqlDBPath = txtDbPath.Text.Trim
                        SqlDBPath = cSPI.MELRADEX_UNCPath(SqlDBPath)

                        ' The log path replaces everything from the last dot. For example,
                        ' C:\db\x.mdf gives RetPos 8 and becomes C:\db\x_Log.ldf. A path with no
                        ' dot gets _Log.ldf appended instead.
                        RetPos = InStrRev(SqlDBPath, ".", -1, CompareMethod.Text)
                        If RetPos > 0 Then
                            SqlDBPath = Mid(SqlDBPath, 1, RetPos - 1) & "_Log.ldf"
                        Else
                            SqlDBPath = txtDbPath.Text & "_Log.ldf"
                        End If

                        ' Only the server is named, with no database, because the target database
                        ' does not exist yet. The connection therefore opens in the login's
                        ' default database.
                        SQLConString = "Server=" & cAdoNet.SQLServerName & ";"

                        If Len(SQLAccount) = 0 Then ' Then Use Win NT security
                            SQLConString &= "Integrated Security=True;"
                        Else
                            Using cLicense As New SPILicenseLib4.SPILicense(cSPI)
                                Dim LocalSQLAccount, LocalSQLPassword As String

                                ' The stored values are turned back into plain text with
                                ' TranslateFrom, using the same 1 and 2 arguments as the
                                ' TranslateTo calls, for use in the connection string.
                                LocalSQLAccount = SPILicenseLib4.SPICrypto.Symmetric.TranslateFrom(SQLAccount, 1)
                                LocalSQLPassword = SPILicenseLib4.SPICrypto.Symmetric.TranslateFrom(SQLPassword, 2)

                                SQLConString &= String.Format("uid={0};pwd={1};", LocalSQLAccount, LocalSQLPassword)
                            End Using
                        End If


                        SqlConn = New SqlClient.SqlConnection(SQLConString)

                        SqlConn.Open()

                        'AUTO_CLOSE OFF and AUTO_SHRINK OFF are set for SQL 2012 async calls, commands can not run while auto shrink or auto close are executing.
                        'https://blogs.msdn.microsoft.com/sqlcat/2015/07/08/queries-may-fail-with-error-256-under-asynchronous-apis-due-to-a-known-issue-in-sql-server-2012-and-2014/
                        'The problem doesn't appear when tested with SQL 2016, but appending AUTO_SHRINK OFF
                        'and AUTO_CLOSE OFF with a transactional rollback with a delay allows those default instances that weren't set
                        'to shrink or close to close later as there is an idle connection to hold the database open, allowing
                        'the AUTO_SHRINK OFF and AUTO_CLOSE OFF commands to run in sequence with the CREATE DATABASE and LOG ON commands
                        'and avoiding the need to close logs, disconnect users, suppress transaction logs, etc., while remaining compatible
                        'with multiple versions of SQL

                        ' Names go inside [...] and paths inside '...', so their delimiters are doubled
                        Dim SafeDBName As String = Replace(cAdoNet.SQLDBName, "]", "]]")
                        ' For example, a name of a]b'c becomes [a]]b'c] as the bracketed
                        ' identifier and 'a]b''c' inside the NAME literals.
                        Dim SafeDBLiteral As String = Replace(cAdoNet.SQLDBName, "'", "''")

                        ' The primary data file goes to cAdoNet.JetPath and the log to SqlDBPath,
                        ' both with quotes doubled. The log's logical name is the database name
                        ' plus _log. The data file starts at 10 and grows by 20MB; the log starts
                        ' at 2 and grows by 10%.
                        SqlCmdString = "CREATE DATABASE [" & SafeDBName & "] ON PRIMARY (NAME = '" & SafeDBLiteral &
                            "', FILENAME = '" & Replace(cAdoNet.JetPath, "'", "''") & "', SIZE = 10, FILEGROWTH = 20MB)" &
                            " LOG ON (NAME = '" & SafeDBLiteral & "_log', FILENAME = '" &
                            Replace(SqlDBPath, "'", "''") & "', SIZE = 2, FILEGROWTH = 10%)" &
                            " COLLATE SQL_Latin1_General_CP1_CI_AS"

                        ' The three commands run in order on the one open connection. The two
                        ' ALTERs depend on CREATE having made the database.
                        Try

                            Using cmd As New SqlClient.SqlCommand(SqlCmdString, SqlConn)
                                cmd.ExecuteNonQuery()
                            End Using

                            ' WITH ROLLBACK AFTER 30 SECONDS lets SQL Server roll back other
                            ' sessions' open transactions after that wait, instead of blocking the
                            ' option change.
                            Using cmd As New SqlClient.SqlCommand($"ALTER DATABASE [{SafeDBName}] SET AUTO_CLOSE OFF WITH ROLLBACK AFTER 30 SECONDS", SqlConn)
                                cmd.ExecuteNonQuery()
                            End Using

                            Using cmd As New SqlClient.SqlCommand($"ALTER DATABASE [{SafeDBName}] SET AUTO_SHRINK OFF WITH ROLLBACK AFTER 30 SECONDS", SqlConn)
                                cmd.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            ' The failure is attached to the SPI error trail and rethrown to the
                            ' outer handlers, which report it and keep the dialog open. The
                            ' Finally disposes the connection either way.
                            SPI_AssertErrAttach(ex, "", "")
                            Throw
                        Finally
                            SqlConn.Dispose()
                            SqlConn = Nothing
                        End Try

                    Else
                        MsgBox(SPI_Msg(5590))
                        Exit Sub
                    End If
                End If

            Else
                ' Open mode creates nothing and only records the method. For Jet, cAdoNet's SQL
                ' name and failover partner are cleared so the Jet path alone describes the
                ' database.
                If rbExistingAccess.IsChecked Then
                    cAdoNet.SQLDBName = ""
                    cAdoNet.SQLFailoverPartner = ""
                    UserMethod = DatabaseMethod.OpenExistingJet
                ElseIf rbExistingSQL.IsChecked Then
                    UserMethod = DatabaseMethod.OpenExistingSQL
                End If
            End If
            ' Close is called without setting DialogResult. The public entry points ignore
            ' ShowDialog's result; the outcome is carried by UserMethod and cAdoNet.
            Close()
			Exit Sub

        Catch ex As SqlClient.SqlException
            ' Check for a login failure to determine the most probable cause
            If Len(txtAccount.Text.Trim) > 0 AndAlso ex.Message.Contains("Login failed") Then
                ' SQL Authentication failure likely cause
                Dim sqlEx As SPIException = New SPIException(cSPI, ex, 0, SPI_Msg(6487) & SPI_Msg(6488), EventSeverity.Critical, EventCategory.Initialization, "")
                ' The match is on the text "Login failed" in the exception message. It only
                ' applies when an account was entered, and it adds SPI messages pointing at SQL
                ' authentication.
                g_WPFThemes.DebugNotify(sqlEx, Me, "", "")
            Else
                g_WPFThemes.DebugNotify(ex, Me, "", "")
            End If
            Exit Sub

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
            Exit Sub
        Finally
			cSPI.SPI_RoutinePop(RoutineLevel)
		End Try
    End Sub
    ''' <summary>
    ''' Picks the file dialog by mode: a save dialog for a new file in create mode, a save dialog
    ''' seeded with the current path in choose mode, and an open dialog otherwise. EnableControls
    ''' then refreshes the form for the new path.
    ''' </summary>
    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
		' get and set the dialog box/message path
		Select Case m_DBOpenType
			Case OpenType.CreateNewDB
				NewDBPathCreate()
			Case OpenType.SelectType
				NewDBSelect()
            Case Else
                NewDBPathExisting()

        End Select

        EnableControls()
    End Sub

    ''' <summary>
    ''' Re-entry guard for EnableControls. Changing txtDbPath.Text inside it, as the extension swaps
    ''' do, raises TextChanged, whose handler calls EnableControls again; the flag makes that nested
    ''' call return at once.
    ''' </summary>
    Private m_EnableRecursing As Boolean

    ''' <summary>
    ''' Shows, hides and enables the path and SQL fields for the checked database kind and the mode,
    ''' and enables Continue only when the required fields are filled. It runs from each entry point
    ''' before ShowDialog, after Browse, and from the radio and text-change handlers.
    ''' </summary>
    Private Sub EnableControls()
		Try
            ' prevent self-recursion

            If m_EnableRecursing Then Return

            m_EnableRecursing = True

			' path to database
            If rbExistingAccess.IsChecked Then
                lblDBPath.Content = SPI_Msg(3308)
                txtDbPath.IsEnabled = True
                cmdBrowse.IsEnabled = True


				cmdBrowse.Visibility = Windows.Visibility.Visible
				txtDbPath.Visibility = Windows.Visibility.Visible
				lblDBPath.Visibility = Windows.Visibility.Visible

				' sever/account/password/db name info
				txtServerName.IsEnabled = False
                txtFailServerName.IsEnabled = False
                txtDbName.IsEnabled = False
				panelSQL.Visibility = Windows.Visibility.Collapsed
				' Switching to Jet turns a .mdf path into .mdb. For example, C:\Data\X.MDF becomes
				' c:\data\x.mdb, because the whole path is lowercased before every .mdf is
				' replaced.
				If txtDbPath.Text.EndsWith(".mdf", StringComparison.CurrentCultureIgnoreCase) Then txtDbPath.Text = txtDbPath.Text.ToLower.Replace(".mdf", ".mdb")
                ' Turn off continue button if needed
                If String.IsNullOrEmpty(txtDbPath.Text) Then
                    cmdContinue.IsEnabled = False
                Else
                    cmdContinue.IsEnabled = True
                End If

            ElseIf rbExistingSQL.IsChecked Then
                lblDBPath.Content = SPI_Msg(6241)
                ' Create and choose modes need a location for the SQL data file, so the path stays
                ' visible and Continue also requires it.
                If (m_DBOpenType = OpenType.CreateNewDB) OrElse (m_DBOpenType = OpenType.SelectType) Then
                    txtDbPath.IsEnabled = True
                    cmdBrowse.IsEnabled = True
                    cmdBrowse.Visibility = Windows.Visibility.Visible
                    txtDbPath.Visibility = Windows.Visibility.Visible
                    lblDBPath.Visibility = Windows.Visibility.Visible
                    ' Turn off continue button if needed
                    If String.IsNullOrEmpty(txtDbPath.Text) OrElse String.IsNullOrEmpty(txtServerName.Text) OrElse String.IsNullOrEmpty(txtDbName.Text) Then
                        cmdContinue.IsEnabled = False
                    Else
                        cmdContinue.IsEnabled = True
                    End If
                Else
					' allow user create a new database
					txtDbPath.IsEnabled = False
					cmdBrowse.IsEnabled = False
					cmdBrowse.Visibility = Windows.Visibility.Collapsed
					txtDbPath.Visibility = Windows.Visibility.Collapsed
					lblDBPath.Visibility = Windows.Visibility.Collapsed
					' Turn off continue button if needed
					If String.IsNullOrEmpty(txtServerName.Text) OrElse String.IsNullOrEmpty(txtDbName.Text) Then
						cmdContinue.IsEnabled = False
					Else
						cmdContinue.IsEnabled = True
					End If
                End If

                txtServerName.IsEnabled = True
                txtFailServerName.IsEnabled = True
                txtDbName.IsEnabled = True
                panelSQL.Visibility = Windows.Visibility.Visible

                ' The reverse swap for SQL: a .mdb ending becomes .mdf, again lowercasing the
                ' whole path.
                If txtDbPath.Text.EndsWith(".mdb", StringComparison.CurrentCultureIgnoreCase) Then txtDbPath.Text = txtDbPath.Text.ToLower.Replace(".mdb", ".mdf")

            End If

            ' Labels follow their fields' enabled state; the failover label follows the server
            ' box.
            lblDBPath.IsEnabled = txtDbPath.IsEnabled
            lblServerName.IsEnabled = txtServerName.IsEnabled
            lblFailServerName.IsEnabled = txtServerName.IsEnabled
            lblDbName.IsEnabled = txtDbName.IsEnabled

            m_EnableRecursing = False

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub


	''' <summary>
	''' Lets the user name a new database file with a save dialog seeded from the current path.
	''' </summary>
	Private Sub NewDBPathCreate()
		Dim RoutineName As String = "OpenDatabase.NewDBPathCreate"
		Dim RoutineLevel As Integer
		Dim saveDialog As Microsoft.Win32.SaveFileDialog

        Try
            RoutineLevel = cSPI.SPI_RoutinePush(RoutineName, -2)

            saveDialog = New Microsoft.Win32.SaveFileDialog

            saveDialog.Title = SPI_Msg(881)

            txtDbPath.Text = txtDbPath.Text.Trim
            ' An empty path defaults to the shared data folder plus the product name and .mdb.
            If Len(txtDbPath.Text) = 0 Then txtDbPath.Text = cSPI.SharedDataFolderForProductVersion & cSPI.ProductName & ".mdb"

            txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)

            ' A folder-only path such as C:\Data\ gets the product name and .mdb appended. The
            ' result is then split into the dialog's starting folder and file name.
            If txtDbPath.Text.EndsWith("\") Then txtDbPath.Text = txtDbPath.Text & cSPI.ProductName & ".mdb"
            saveDialog.InitialDirectory = cSPI.MELRADEX_GetDirFromPath(txtDbPath.Text, True)
            saveDialog.FileName = cSPI.MELRADEX_GetFileFromPath(txtDbPath.Text)

            ' Access gets a literal filter; the SQL filter text comes from the message table.
            If rbExistingAccess.IsChecked Then
                saveDialog.DefaultExt = ".mdb"
                saveDialog.Filter = "Jet/Access Database (*.mdb)|*.mdb|All Files (*.*)|*.*"
            Else
                saveDialog.DefaultExt = ".mdf"
                saveDialog.Filter = SPI_Msg(942)
            End If


            saveDialog.FilterIndex = 0


            ' If OK, take over the chosen file path
            If saveDialog.ShowDialog(Me) = True Then

                ' For Jet, an existing file the user agreed to overwrite is deleted now, before
                ' Continue is pressed. If the delete fails, an alert is shown and the previous
                ' path is kept.
                If rbExistingAccess.IsChecked AndAlso IO.File.Exists(saveDialog.FileName) Then
                    Try
                        DeleteFileWithRetry(saveDialog.FileName) 'Remove database prior to having user overwrite it with SaveFileDialog choices()
                    Catch ex As Exception
                        SPI_AssertErrAttach(ex, "", "")
                        g_WPFThemes.DisplayAlert(SPI_Msg(882) & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        Visibility = Windows.Visibility.Visible
                        Exit Sub
                    End Try
                End If
                txtDbPath.Text = saveDialog.FileName
                txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)
            End If

            saveDialog = Nothing

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
            Exit Sub
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Open dialog for an existing file. CheckFileExists and CheckPathExists stop it from returning
    ''' a file or folder that is not there.
    ''' </summary>
    Private Sub NewDBPathExisting()

        Try
            Dim openDialog As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog

            openDialog.Title = SPI_Msg(884)

            txtDbPath.Text = txtDbPath.Text.Trim
            ' An empty path starts in the shared data folder. If that ends in a backslash, the
            ' product name and .mdb are appended below.
            If Len(txtDbPath.Text) = 0 Then txtDbPath.Text = cSPI.SharedDataFolderForProductVersion

            txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)
            If txtDbPath.Text.EndsWith("\") Then txtDbPath.Text = txtDbPath.Text & cSPI.ProductName & ".mdb"

            openDialog.InitialDirectory = cSPI.MELRADEX_GetDirFromPath(txtDbPath.Text, True)
            openDialog.FileName = cSPI.MELRADEX_GetFileFromPath(txtDbPath.Text)
            If rbExistingAccess.IsChecked Then
                openDialog.DefaultExt = ".mdb"
                openDialog.Filter = "Jet/Access Database (*.mdb)|*.mdb|All Files (*.*)|*.*"
            Else
                openDialog.DefaultExt = ".mdf"
                openDialog.Filter = SPI_Msg(942)
            End If

            openDialog.FilterIndex = 0
            openDialog.CheckFileExists = True
            openDialog.CheckPathExists = True

            If openDialog.ShowDialog(Me) = True Then
                txtDbPath.Text = openDialog.FileName
                txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)
            End If

            openDialog = Nothing

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Save dialog for choose mode, seeded only with the current path as its file name, with no
    ''' separate starting folder.
    ''' </summary>
    Private Sub NewDBSelect()
        Try
            Dim saveDialog As Microsoft.Win32.SaveFileDialog

            saveDialog = New Microsoft.Win32.SaveFileDialog


            saveDialog.Title = SPI_Msg(881)

            saveDialog.FileName = txtDbPath.Text

            If rbExistingAccess.IsChecked Then
                saveDialog.DefaultExt = ".mdb"
                saveDialog.Filter = "Jet/Access Database (*.mdb)|*.mdb|All Files (*.*)|*.*"
            Else
                saveDialog.DefaultExt = ".mdf"
                saveDialog.Filter = SPI_Msg(942)
            End If
            saveDialog.FilterIndex = 0


            If saveDialog.ShowDialog(Me) = True Then
                ' For Access only, an existing file is deleted once the user confirms it in the save
                ' dialog. A SQL data file chosen here is left in place.
                If rbExistingAccess.IsChecked AndAlso IO.File.Exists(saveDialog.FileName) Then
                    Try
                        DeleteFileWithRetry(saveDialog.FileName)
                    Catch ex As Exception
                        ' Unlike NewDBPathCreate, a failed delete does not exit here, so the
                        ' chosen path is still taken below.
                        g_WPFThemes.DisplayAlert(SPI_Msg(882) & vbNewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
                        Visibility = Windows.Visibility.Visible
                    End Try

                End If
                txtDbPath.Text = saveDialog.FileName
                txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)
            End If
            saveDialog = Nothing

        Catch ex As Exception
            cSPI.SPI_DebugNotify("", MsgBoxStyle.Critical, True)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the dialog to open an existing database from cAdoNet's current settings and shows
    ''' it modally. On return, the outcome is on cAdoNet and UserMethod.
    ''' </summary>
    Public Sub OpenExistingDB()
        Dim RoutineName As String = "OpenDatabase.OpenExistingDB"
        Dim RoutineLevel As Integer

        Try
            RoutineLevel = cSPI.SPI_RoutinePush(RoutineName, -2)

            Title = SPI_Msg(5591)

            If cSPI.ProductCategory = ProductCategories.Migration Then
                Icon = Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/MigratePro Icon.ico", UriKind.RelativeOrAbsolute))
            Else
                Icon = Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute))
            End If


            m_DBOpenType = OpenType.OpenExisting
            Title = String.Format(SPI_Msg(3226), cSPI.ProductName)
            txtDbPath.Text = cAdoNet.JetPath
            ' An empty JetPath falls back to the shared data folder default; an empty database
            ' name falls back to the product name below.
            If String.IsNullOrEmpty(txtDbPath.Text) Then txtDbPath.Text = cSPI.SharedDataFolderForProductVersion & cSPI.ProductName & ".mdb"
            txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)

            txtDbName.Text = cAdoNet.SQLDBName
            txtFailServerName.Text = cAdoNet.SQLFailoverPartner
            If String.IsNullOrEmpty(txtDbName.Text) Then txtDbName.Text = cSPI.ProductName

            ' A stored SQL database name selects the SQL radio, otherwise Jet. In the SQL case the
            ' account and password boxes are cleared, so credentials must be entered again.
            If Not String.IsNullOrEmpty(cAdoNet.SQLDBName) Then ' Assume sql
                rbExistingSQL.IsChecked = True
                If Not String.IsNullOrEmpty(cAdoNet.SQLServerName) Then
                    txtServerName.Text = cAdoNet.SQLServerName
                End If
                txtFailServerName.Text = cAdoNet.SQLFailoverPartner
                txtAccount.Text = ""
                txtPassword.Password = ""
            Else
                rbExistingAccess.IsChecked = True
            End If


            ' The explicit call covers a radio that was already checked and so raised no Checked
            ' event. ShowDialog then blocks until Continue or Cancel closes the window.
            EnableControls()
            ShowDialog()

			Exit Sub

		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me, "", "")
			Exit Sub
		Finally
			cSPI.SPI_RoutinePop(RoutineLevel)
		End Try
	End Sub

	''' <summary>
	''' Same setup as OpenExistingDB for create mode, with the create wording on the radios. The
	''' path and database name come from cAdoNet without the fallback defaults.
	''' </summary>
	Public Sub CreateNewDB()
		Dim RoutineName As String = "OpenDatabase.CreateNewDB"
		Dim RoutineLevel As Integer

		Try
			RoutineLevel = cSPI.SPI_RoutinePush(RoutineName, -2)

            Title = SPI_Msg(5592)

            If cSPI.ProductCategory = ProductCategories.Migration Then
                Icon = Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/MigratePro Icon.ico", UriKind.RelativeOrAbsolute))
            Else
                Icon = Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute))
            End If

            m_DBOpenType = OpenType.CreateNewDB
            Title = String.Format(SPI_Msg(3227), cSPI.ProductName)
            rbExistingAccess.Content = SPI_Msg(3684)
            rbExistingSQL.Content = SPI_Msg(3228)
            txtDbPath.Text = cAdoNet.JetPath
            txtDbPath.Text = cSPI.MELRADEX_UNCPath(txtDbPath.Text)


            If Not String.IsNullOrEmpty(cAdoNet.SQLDBName) Then ' Assume sql
                rbExistingSQL.IsChecked = True
                If Not String.IsNullOrEmpty(cAdoNet.SQLServerName) Then
                    txtServerName.Text = cAdoNet.SQLServerName
                End If
                txtFailServerName.Text = cAdoNet.SQLFailoverPartner
                txtDbName.Text = cAdoNet.SQLDBName
                txtAccount.Text = ""
                txtPassword.Password = ""
            Else
                rbExistingAccess.IsChecked = True
            End If

            EnableControls()
            ShowDialog()

            Exit Sub

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
            Exit Sub
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    ''' <summary>
    ''' The arguments seed the form and, after ShowDialog returns, receive the m_ fields, which
    ''' Continue_Click fills and Cancel_Click blanks. If the window closes any other way, the
    ''' passed-in values come back unchanged; an exception skips the copy-back.
    ''' </summary>
    Public Sub ChooseType(ByRef DBType As String, ByRef DBName As String, ByRef DBServer As String, ByRef DBPath As String,
                          ByRef Register1 As String, ByRef Register2 As String, ByRef SQLFailServer As String)
        Dim RoutineName As String = "OpenDatabase.ChooseType"
        Dim RoutineLevel As Integer

        Try
            RoutineLevel = cSPI.SPI_RoutinePush(RoutineName, -2)

            m_DBOpenType = OpenType.SelectType
            Title = SPI_Msg(5593)

            If cSPI.ProductCategory = ProductCategories.Migration Then
                Icon = Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/MigratePro Icon.ico", UriKind.RelativeOrAbsolute))
            Else
                Icon = Imaging.BitmapFrame.Create(New Uri("pack://application:,,,/SyncUtilLib;component/SureSyncIcon.ico", UriKind.RelativeOrAbsolute))
            End If

            rbExistingAccess.Content = SPI_Msg(5594)
            rbExistingSQL.Content = SPI_Msg(5595)
            lblDBPath.Content = SPI_Msg(3229)
            m_DBFormat = DBType

            m_DBSQLName = DBName
            m_DBSQLServer = DBServer
            m_DBFilePath = DBPath
            m_Register1 = Register1
            m_Register2 = Register2
            m_DBSQLFailServer = SQLFailServer

            ' Don't change existing value if its' not passed in
            If Not String.IsNullOrEmpty(DBServer) Then txtServerName.Text = m_DBSQLServer
            txtFailServerName.Text = m_DBSQLFailServer
            txtAccount.Text = ""
            txtPassword.Password = ""
            txtDbName.Text = m_DBSQLName
            txtDbPath.Text = cSPI.MELRADEX_UNCPath(m_DBFilePath)
            ' With no path passed in, the shared data folder default is used; an empty name falls
            ' back to the product name.
            If Len(txtDbPath.Text) = 0 Then txtDbPath.Text = cSPI.SharedDataFolderForProductVersion & cSPI.ProductName & ".mdb"

            If String.IsNullOrEmpty(txtDbName.Text) Then txtDbName.Text = cSPI.ProductName
            ' Only the exact string "SQL" selects the SQL radio; any other format, including
            ' empty, starts on Jet.
            If m_DBFormat = "SQL" Then
                rbExistingSQL.IsChecked = True
            Else
                rbExistingAccess.IsChecked = True
            End If


            EnableControls()
            ShowDialog()

            DBType = m_DBFormat
            DBName = m_DBSQLName
            DBServer = m_DBSQLServer
            SQLFailServer = m_DBSQLFailServer
            DBPath = m_DBFilePath

            Register1 = m_Register1
            Register2 = m_Register2

            Exit Sub

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
            Exit Sub
        Finally
            cSPI.SPI_RoutinePop(RoutineLevel)
        End Try
    End Sub

    Private Sub CmdHelp_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Try
            Dim cHelpTopic As String = "1"
            ' Each mode opens its own help topic; open mode and any unexpected value use the last
            ' branch.
            If m_DBOpenType = OpenType.CreateNewDB Then
                cHelpTopic = "92"
            ElseIf m_DBOpenType = OpenType.SelectType Then
                cHelpTopic = "91"
            Else
                cHelpTopic = "90"
            End If
            cSyncCommon.DisplayHelpTopic(cHelpTopic)
        Catch ex As Exception
            AssertDebugNotify(ex)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' InitializeComponent must run first, because the theme calls work on the window and on
    ''' panelOptions, which it creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()
        g_WPFThemes.SetWindowToTheme(Me)
        g_WPFThemes.SetPanelToTheme(panelOptions, Nothing, Nothing, Nothing, True, True, False)
    End Sub

    ''' <summary>
    ''' Radio changes refresh the form, which also swaps the path extension between .mdb and .mdf.
    ''' </summary>
    Private Sub JetButton_Checked(sender As Object, e As RoutedEventArgs)
        EnableControls()

    End Sub

    Private Sub SqlButton_Checked(sender As Object, e As RoutedEventArgs)
        EnableControls()

    End Sub

    ''' <summary>
    ''' Handler to determine when the user changes the text in the server name field before
    ''' they click "continue" -- used to enable or disable the continue button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>We do not actually test if a server exists on the network, only that a name is provided</remarks>
    Private Sub txtServerName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtServerName.TextChanged, txtDbPath.TextChanged, txtDbName.TextChanged, txtAccount.TextChanged, txtFailServerName.TextChanged
        ' Handles the path, database name, account and failover boxes as well as the server box,
        ' so Continue's enabled state tracks every required field.
        EnableControls()
    End Sub

    Private Sub OpenDatabase_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Keeps the window fitted on screen whenever its size changes.
        WPFScreen.FitOntoScreen(Me, e)
    End Sub


End Class
