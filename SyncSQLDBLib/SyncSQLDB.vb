' Wraps access to a SQL Server database through an Entity Framework model. It builds the entity
' connection string, hands out configured contexts, creates and seeds a new database, and reads
' and writes typed settings kept as rows of SPI_Controls. The provider connection string and
' provider name are Shared, while the entity connection string built from them is cached per
' instance by CreateDBContext. The provider string must therefore be set, through the constructor
' or CreateNewDatabase, before the first context is made. Each control value accessor and
' ControlNumIncrement opens its own short-lived context through CreateDBContext, and the setters
' save before returning.
Imports System.Threading
Imports WelreRix
Imports DorleTra
Imports SPIComConfigLib
Imports GalbeTec
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient
Imports System.Windows

Partial Public Class SyncSQLDB
    Private Shared ModuleName As String = "SyncSQLDB"
    ''' <summary>
    ''' Applied as CommandTimeout, in seconds, to each context CreateDBContext makes; being Shared,
    ''' a change affects contexts created afterwards by all instances.
    ''' </summary>
    Public Shared DefaultTimeout As Integer = 120
    ''' <summary>
    ''' Shared, so each constructor call replaces the theme seen by every instance.
    ''' </summary>
    Friend Shared Property g_WPFThemes As WPFTheme
    ''' <summary>
    ''' Shared provider connection string; CreateDBContext reads it only while this instance's
    ''' entity string cache is empty, so a later change does not reach an instance that has already
    ''' filled its cache.
    ''' </summary>
    Private Shared _DBProviderConnectionString As String
    ''' <summary>
    ''' Stored as the DBVersion control value when CreateNewDatabase seeds a new database.
    ''' </summary>
    Private Const m_CurrentDBVersion As Integer = 84
    Private m_clsSPIComConfig As SPIComConfig

    Friend Shared Property DBProviderConnectionString() As String
        Get
            Return _DBProviderConnectionString
        End Get
        Set
            _DBProviderConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Hides SQL login details before logging: the item starting with User ID= and the one item
    ''' after it are replaced by the text (SQL credentials); and everything else is kept. Example:
    ''' Data Source=S;User ID=u;Password=p;Initial Catalog=D gives Data Source=S;(SQL
    ''' credentials);Initial Catalog=D. The search for User ID= is case-sensitive; a string without
    ''' it is returned unchanged, and when nothing follows the dropped items the result ends with
    ''' the placeholder.
    ''' </summary>
    Private Shared Function DisplayableConnectionString(ConnectionString As String) As String
        Dim AtIndex As Integer = ConnectionString.IndexOf("User ID=")
        Dim x As String
        If AtIndex < 0 Then
            x = ConnectionString
        Else
            Dim SCIdx As Integer
            If AtIndex > 0 Then
                x = ConnectionString.Substring(0, AtIndex)
            Else
                x = ""
            End If
            x &= "(SQL credentials);"
            ' Finds the semicolon ending the User ID item; the search from the next character then
            ' finds the end of the following item, so that item is dropped as well.
            AtIndex = ConnectionString.IndexOf(";", AtIndex)
            If AtIndex > 0 Then
                AtIndex += 1
                If AtIndex < ConnectionString.Length Then
                    'Discard the value of "User ID=..."
                    SCIdx = ConnectionString.IndexOf(";", AtIndex)
                    If SCIdx > 0 Then
                        'Skip the current semicolon
                        SCIdx += 1
                        If SCIdx < ConnectionString.Length Then
                            'Add the rest of the connection string
                            x &= ConnectionString.Substring(SCIdx)
                        End If
                    End If
                End If
            End If
        End If
        Return x
    End Function

    ''' <summary>
    ''' Provider invariant name placed in the entity connection string; the property is private, so
    ''' only this class can change it.
    ''' </summary>
    Private Shared _DBProviderName As String = "System.Data.SqlClient"

    Private Shared Property DBProviderName() As String
        Get
            Return _DBProviderName
        End Get
        Set
            _DBProviderName = Value
        End Set
    End Property

    ''' <summary>
    ''' Entity connection string cached by CreateDBContext on first use; CreateNewDatabase empties
    ''' it so the next context is built from the newly set provider string.
    ''' </summary>
    Private _EntityConnectionString As String

    ''' <summary>
    ''' Builds the entity connection string once per instance from the shared provider string and
    ''' name plus the embedded SyncDBModel metadata, then returns a new context that the caller must
    ''' dispose. Deadlock priority 0 and ReadCommitted are treated as defaults and send no SET
    ''' statement; any other value costs one extra command through ExecuteSqlCommand before the
    ''' context is returned.
    ''' </summary>
    Public Function CreateDBContext(Optional ByVal IsolationLevel As IsolationLevel = IsolationLevel.ReadCommitted, Optional ByVal DeadlockPriority As Integer = 0, Optional SuspendExecutionStrategy As Boolean = False) As SureSyncEntities
        ' Len of Nothing is 0, so these checks also catch unset strings; once the cache is filled
        ' they are not repeated, even if the shared string is later cleared.
        If Len(_EntityConnectionString) = 0 Then
            If Len(DBProviderConnectionString) = 0 Then Throw New ApplicationException("You cannot access the database before setting DBProviderConnectionString.")
            If Len(DBProviderName) = 0 Then Throw New ApplicationException("You cannot access the database before setting DBProviderName.")

            Dim ecsb = New EntityConnectionStringBuilder With {
                .Metadata = "res://*/SyncDBModel.csdl|res://*/SyncDBModel.ssdl|res://*/SyncDBModel.msl",
                .Provider = DBProviderName,
                .ProviderConnectionString = DBProviderConnectionString
            }
            _EntityConnectionString = ecsb.ConnectionString
        End If

        Dim ctx = New SureSyncEntities(_EntityConnectionString)
        ' Database command logging is attached only when the log is active and its detail level
        ' has the detlDBCommands bit set.
        If cSPI.cSPILog.LogIsActive AndAlso (cSPI.cSPILog.DetailLevel And eDiagLevel.detlDBCommands) <> 0 Then
            ctx.Database.Log = AddressOf cSPI.cSPILog.InsertMsg
        End If
        ctx.Database.CommandTimeout = DefaultTimeout

        If DeadlockPriority <> 0 Then SetDeadlockPriority(DeadlockPriority, ctx)
        If IsolationLevel <> IsolationLevel.ReadCommitted Then SetIsolationLevel(IsolationLevel, ctx)
        ' Assigned on every call, so a call with the default False turns off a suspension an
        ' earlier call asked for.
        SPIEntityConfiguration.SuspendExecutionStrategy = SuspendExecutionStrategy
        Return ctx
    End Function

    ''' <summary>
    ''' The integer is appended as text, so -5 sends SET DEADLOCK_PRIORITY -5.
    ''' </summary>
    Public Sub SetDeadlockPriority(ByVal DeadlockPriority As Integer, ByVal EntitiesContext As SureSyncEntities)
        ExecuteSqlCommand(EntitiesContext, "SET DEADLOCK_PRIORITY " & DeadlockPriority)
    End Sub

    ''' <summary>
    ''' Maps each supported level to its SET TRANSACTION ISOLATION LEVEL statement; any other level
    ''' sends nothing and is only logged when the log is active.
    ''' </summary>
    Public Sub SetIsolationLevel(ByVal IsolationLevel As IsolationLevel, ByVal EntitiesContext As SureSyncEntities)
        Select Case IsolationLevel
            Case IsolationLevel.ReadCommitted
                ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL READ COMMITTED")
            Case IsolationLevel.ReadUncommitted
                ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED")
            Case IsolationLevel.RepeatableRead
                ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL REPEATABLE READ")
            Case IsolationLevel.Serializable
                ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL SERIALIZABLE")
            Case IsolationLevel.Snapshot
                ExecuteSqlCommand(EntitiesContext, "SET TRANSACTION ISOLATION LEVEL SNAPSHOT")
            Case Else
                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"IsolationLevel={IsolationLevel} is unsupported. ", True, True)
        End Select
    End Sub

    ''' <summary>
    ''' Hands out numbers from the ItemName row in blocks. The row stores the last number of the
    ''' last block handed out. The caller keeps LastNumAllocated and EndOfRange between calls, so
    ''' most numbers come without a database round trip. Example with Increment 10 and a stored 0:
    ''' the table path returns 1, sets EndOfRange to 10 and stores 10; the next calls compute 2
    ''' through 10 locally.
    ''' </summary>
    Public Function ControlNumIncrement(ByVal ItemName As String, Optional ByVal Increment As Integer = 1, Optional ByVal Mod11 As Boolean = False, Optional ByRef LastNumAllocated As Integer = 0, Optional ByRef EndOfRange As Integer = 0) As Integer
        Dim Pop As Integer
        ' A Static local in a non-Shared method belongs to the instance, so this unnamed mutex
        ' serializes calls on the same SyncSQLDB object; it starts unowned.
        Static ControlNumIncrementMutex As New Mutex(False)
        Dim Result As Integer = 0
        Try
            ControlNumIncrementMutex.WaitOne()
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlNumIncrement")
            ' The local path needs both ByRef values non-zero; the default 0 for either forces a
            ' read of the table. With Mod11 the block is a numeric span, not a count: stored 0 and
            ' Increment 10 give 19, with EndOfRange 28, and store 28. The next local call gives
            ' 27. The one after computes 35, which is past 28, so the table path runs from 28 and
            ' returns 35 with EndOfRange 44.
            If LastNumAllocated <> 0 AndAlso EndOfRange <> 0 Then
                If Mod11 Then
                    Result = CheckDigitMod11Next(LastNumAllocated)
                Else
                    Result = LastNumAllocated + 1
                End If
                ' The locally computed number is used while it is not above EndOfRange, the last
                ' number of the block; past it, a fresh block is read from the table. The jump stays
                ' inside the Try, so the Finally block still records the number and releases the mutex.
                If Result <= EndOfRange Then GoTo SkipTheLock
            End If

            ' Reached when no local range exists or it is used up; the row is read, created if
            ' missing, advanced and saved while the mutex is held.
            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                ' A missing row starts at IntegerValue 0, so the first number handed out is 1, or
                ' 19 with Mod11.
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .IntegerValue = 0,
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    ' The new row is inserted by the SaveChanges below, together with its advanced
                    ' value.
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If

                With CurrentValue
                    ' Restarts the row at 1 before the block could pass Integer.MaxValue, so the
                    ' next plain number is 2.
                    If .IntegerValue >= Integer.MaxValue - Increment Then .IntegerValue = 1
                    If Mod11 Then
                        .IntegerValue = CheckDigitMod11Next(.IntegerValue)
                    Else
                        .IntegerValue += 1
                    End If
                    Result = .IntegerValue
                    ' The row keeps the last number of the new block, so the next caller that
                    ' reads the row starts after it.
                    EndOfRange = Result + Increment - 1
                    If EndOfRange < Result Then EndOfRange = Result 'If the overflow resulted in a small number, use the current number to return as a range
                    .IntegerValue = EndOfRange
                    .AlterDate = Date.UtcNow
                    .AlterUser = SPICommon.UserAndMachineNames
                End With

                EntitiesContext.SaveChanges()
            End Using

SkipTheLock:

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Runs on every exit, including the jump to SkipTheLock; when a failure comes before
            ' any number is computed, Result is still 0, so the caller's LastNumAllocated becomes
            ' 0 and its next call goes to the table.
            LastNumAllocated = Result
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Returning ItemName={ItemName}, NextNum={LastNumAllocated:n0}, EndOfRange={EndOfRange:n0}")
            cSPI.SPI_RoutinePop(Pop)
            ControlNumIncrementMutex.ReleaseMutex()
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Drops the check digit with integer division by 10 and tries the following bases until one
    ''' has a valid mod 11 check digit, returning that base with its digit appended. Bases whose
    ''' digit would be 10 or 11 are skipped: from 51 the base 6 gives 10 and is skipped, so 78 is
    ''' returned.
    ''' </summary>
    Private Function CheckDigitMod11Next(WithCheckDigit As Integer) As Integer
        Dim Result As Integer
        Result = WithCheckDigit \ 10
        Dim Temp As Integer
        Do
            Result += 1
            Temp = CheckDigitMod11(Result)
        Loop Until Temp > 0
        CheckDigitMod11Next = Temp
    End Function

    ''' <summary>
    ''' Weights the digits from the right by 2 through 9, restarting at 2 after 9, and uses 11 minus
    ''' the sum mod 11 as the check digit. For 123 the sum is 3*2+2*3+1*4 = 16, 16 mod 11 is 5, the
    ''' digit is 6, and 1236 is returned. A digit of 10 or 11 has no single-digit form, so 0 is
    ''' returned; an input of 0 also gives 0, since its sum is 0 and its digit 11.
    ''' </summary>
    Private Function CheckDigitMod11(WithoutCheckDigit As Integer) As Integer
        Dim x As Integer = WithoutCheckDigit
        Dim w As Integer = 2
        Dim Sum As Integer = 0
        Dim Digit As Integer
        Do While x <> 0
            Digit = x Mod 10
            Sum += Digit * w
            w += 1
            If w > 9 Then w = 2
            x = x \ 10
        Loop
        Digit = 11 - (Sum Mod 11)
        If Digit > 9 Then
            'Error
            CheckDigitMod11 = 0
        Else
            ' For bases of 214748365 and above, multiplying by ten already exceeds the Integer
            ' range.
            CheckDigitMod11 = WithoutCheckDigit * 10 + Digit
        End If
    End Function

    ''' <summary>
    ''' Hands the context, the shared provider string and a caller description taken from the stack
    ''' by SPICommon.StackFrame to the helper that performs the save; the control value setters save
    ''' through here.
    ''' </summary>
    Public Function SaveChanges(ByVal EntitiesContext As SureSyncEntities) As Integer
        Dim CallerInfo As String = SPICommon.StackFrame(True, 2)
        Return WelreRix.EntityHelper.SaveChanges(EntitiesContext, DBProviderConnectionString, CallerInfo)
    End Function

    ''' <summary>
    ''' Sets cSPI first because the routine push and version trace need it. Without a theme argument
    ''' a new WPFTheme is made on Application.Current. The shared provider string is replaced only
    ''' when a non-empty string is given; otherwise any earlier value stays.
    ''' </summary>
    Public Sub New(clsSPI As SPICommon, Optional clsWPFThemes As WPFTheme = Nothing, Optional DBConnectionString As String = "")
        cSPI = clsSPI
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".New")
            cSPI.TraceDLLVersion()
            EntityHelper.SetMELRADEXCommon(clsSPI)
            g_WPFThemes = clsWPFThemes
            If g_WPFThemes Is Nothing Then g_WPFThemes = New WPFTheme(clsSPI, Application.Current)
            If Len(DBConnectionString) > 0 Then _DBProviderConnectionString = DBConnectionString
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    ''' <summary>
    ''' Points the shared provider string at DatabaseName on SQLInstanceName and creates the
    ''' database if it is missing, or refuses one that already has user tables. It then builds the
    ''' model's tables, runs the DBInitialize script and writes the DBVersion, DatabaseGuid and
    ''' ProductName control values. A non-empty Register2 switches to SQL authentication with
    ''' Register1 and Register2 as UserID and Password; otherwise integrated security is used.
    ''' </summary>
    Public Sub CreateNewDatabase(ByVal SQLInstanceName As String, ByVal DatabaseName As String, ByVal DatabasePath As String, ByVal Register1 As String, ByVal Register2 As String, ByVal ParentWindow As Window)
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".CreateNewDatabase")

            Dim csb As New SqlConnectionStringBuilder
            With csb
                .ApplicationName = "EntityFramework"
                .DataSource = SQLInstanceName
                .FailoverPartner = ""
                .InitialCatalog = DatabaseName
                .MultipleActiveResultSets = True
                If Len(Register2) > 0 Then
                    .IntegratedSecurity = False
                    .UserID = Register1
                    .Password = Register2
                Else
                    .IntegratedSecurity = True
                End If
            End With
            DBProviderConnectionString = csb.ConnectionString
            ' Empties the cache so CreateDBContext builds the entity string from the provider
            ' string just set.
            _EntityConnectionString = ""
            csb = Nothing

            Using EntitiesContext = CreateDBContext()
                If Not EntitiesContext.Database.Exists Then
                    'Create the database
                    Dim c As New SqlConnectionStringBuilder
                    With c
                        .ApplicationName = "EntityFramework"
                        .DataSource = SQLInstanceName
                        If Len(Register2) > 0 Then
                            .IntegratedSecurity = False
                            .UserID = Register1
                            .Password = Register2
                        Else
                            .IntegratedSecurity = True
                        End If
                    End With

                    ' The name is escaped two ways: ] doubled for the bracketed identifier and '
                    ' doubled for the string literals, so O'Ne]x becomes [O'Ne]]x] and 'O''Ne]x'.
                    Dim QuotedName As String = DatabaseName.Replace("]", "]]")
                    Dim LiteralName As String = DatabaseName.Replace("'", "''")
                    Using cn As New SqlConnection(c.ConnectionString)
                        cn.Open()
                        ' The log file path is DatabasePath without its last four characters plus
                        ' _log.ldf, so X.mdf gives X_log.ldf; a path shorter than four characters
                        ' makes Substring throw.
                        Using cm As New SqlCommand($"CREATE DATABASE [{QuotedName}] ON PRIMARY (NAME = '{LiteralName}', FILENAME='{DatabasePath.Replace("'", "''")}', FILEGROWTH = 50MB) LOG ON (NAME = '{LiteralName}_Log', FILENAME = '{(DatabasePath.Substring(0, DatabasePath.Length - 4) & "_log.ldf").Replace("'", "''")}', SIZE = 20, FILEGROWTH = 20%) COLLATE Latin1_General_CI_AS_KS_WS ", cn)
                            cm.ExecuteNonQuery()
                        End Using

                        ' WITH ROLLBACK AFTER 30 SECONDS gives other sessions up to 30 seconds
                        ' before their open transactions are rolled back so the option can be
                        ' changed.
                        Using cm As New SqlCommand($"ALTER DATABASE [{QuotedName}] SET AUTO_CLOSE OFF WITH ROLLBACK AFTER 30 SECONDS", cn)
                            cm.ExecuteNonQuery()
                        End Using

                        Using cm As New SqlCommand($"ALTER DATABASE [{QuotedName}] SET AUTO_SHRINK OFF WITH ROLLBACK AFTER 30 SECONDS", cn)
                            cm.ExecuteNonQuery()
                        End Using
                    End Using
                Else
                    'Check to see if the database has tables. If so, we won't use it.
                    Using cn As New SqlConnection(DBProviderConnectionString)
                        cn.Open()
                        ' Any table of type U whose name does not start with sys counts as a user
                        ' table; one is enough to reject the database.
                        Using cm As New SqlCommand("select count(*) from sys.Tables where type='U' and name not like 'sys%'", cn)
                            Dim cnt As Integer = CInt(cm.ExecuteScalar)
                            If cnt > 0 Then
                                ' The exception leaves through the Catch and Finally below, so no
                                ' tables are created and the provider string is cleared.
                                Throw New SPIException(cSPI, , , $"The database ({SQLInstanceName}, {DatabaseName}) contains user tables and cannot be used. ")
                            End If
                        End Using
                    End Using
                End If

                If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Creating tables and schema for connection: " & DisplayableConnectionString(DBProviderConnectionString))
                ' Passing True makes the initializer run now even if it already ran for this
                ' context type in the process.
                EntitiesContext.Database.Initialize(True)

                Using cn As New SqlConnection(DBProviderConnectionString)
                    ' CreateDatabaseScript generates the DDL for the whole model, which is sent as
                    ' one command on a separate SqlConnection.
                    Dim SQLScript As String = CType(EntitiesContext, IObjectContextAdapter).ObjectContext.CreateDatabaseScript()
                    cn.Open()
                    If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Creating tables:" & Environment.NewLine & SQLScript)
                    Using c = New SqlCommand(SQLScript, cn)
                        c.ExecuteNonQuery()
                    End Using
                End Using

                ' DBInitialize comes from the project resources and runs after the tables exist,
                ' batch by batch through ExecuteSQLScript.
                Dim DBInitialize As String = My.Resources.DBInitialize
                ExecuteSQLScript(DBInitialize, EntitiesContext)
            End Using

            ' Each call opens its own context and saves through SaveChanges while the provider
            ' string is still set.
            ControlValueSet("DBVersion", m_CurrentDBVersion)
            ControlValueSet("DatabaseGuid", Guid.NewGuid)
            ControlValueSet("ProductName", cSPI.ProductName)
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Cleared on success and failure alike; this instance keeps its cached entity string,
            ' so its later contexts still reach the new database, while the Shared string stays
            ' empty for every instance until it is set again.
            DBProviderConnectionString = ""
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to the helper with the shared provider string and a caller description from the
    ''' stack; the parameters pass through unchanged and the helper supplies the Integer result.
    ''' </summary>
    Public Function ExecuteSqlCommand(ByVal EntitiesContext As SureSyncEntities, ByVal sql As String, ByVal ParamArray parameters() As Object) As Integer
        Dim CallerInfo As String = SPICommon.StackFrame(True, 2)
        Return WelreRix.EntityHelper.ExecuteSqlCommand(EntitiesContext, sql, DBProviderConnectionString, CallerInfo, parameters)
    End Function

    ''' <summary>
    ''' Reads StringValue; a missing row and a stored empty string both return DefaultValue, so the
    ''' two cannot be told apart.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As String) As String
        Dim Pop As Integer
        Dim Result As String = DefaultValue
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueGet")

            Using EntitiesContext = CreateDBContext()
                Result = EntitiesContext.SPI_Controls.
                            Where(Function(i) i.ItemName = ItemName).
                            Select(Function(i) i.StringValue).FirstOrDefault
                If Len(Result) = 0 Then Result = DefaultValue
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} returned as {Result}")
            cSPI.SPI_RoutinePop(Pop)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Each setter writes only its own column, so one ItemName can hold several typed values.
    ''' String and Guid share StringValue, and Integer and Boolean share IntegerValue. Long uses
    ''' IntegerValue and Integer2Value, Double uses FloatValue and Date uses DateValue.
    ''' </summary>
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As String)
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueSet")

            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                ' A new row gets DateValue 1900-01-01 and empty strings; the caller's value then
                ' overwrites its own column.
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If
                ' Nothing is stored as an empty string.
                CurrentValue.StringValue = If(NewValue, "")
                CurrentValue.AlterDate = Date.UtcNow
                CurrentValue.AlterUser = SPICommon.UserAndMachineNames
                SaveChanges(EntitiesContext)
            End Using
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} saved in the database as {If(NewValue, "")}")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    ''' <summary>
    ''' A missing row gives DefaultValue; an existing row returns IntegerValue as stored, even when
    ''' a setter of another type created the row.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Integer) As Integer
        Dim Pop As Integer
        Dim Result As Integer = DefaultValue
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueGet")

            Using EntitiesContext = CreateDBContext()
                Dim a = EntitiesContext.SPI_Controls.
                            Where(Function(i) i.ItemName = ItemName).
                            Select(Function(i) New With {i.IntegerValue, i.AlterUser}).FirstOrDefault
                If a Is Nothing Then
                    Result = DefaultValue
                Else
                    Result = a.IntegerValue
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} returned as {Result:n0}")
            cSPI.SPI_RoutinePop(Pop)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Any non-zero IntegerValue reads as True, so a row written by the Integer setter with 5 reads
    ''' as True.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Boolean) As Boolean
        Dim Pop As Integer
        Dim Result As Boolean = DefaultValue
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueGet")

            Using EntitiesContext = CreateDBContext()
                Dim a = EntitiesContext.SPI_Controls.
                            Where(Function(i) i.ItemName = ItemName).
                            Select(Function(i) New With {i.IntegerValue, i.AlterUser}).FirstOrDefault
                If a Is Nothing Then
                    Result = DefaultValue
                Else
                    Result = If(a.IntegerValue = 0, False, True)
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} returned as {Result}")
            cSPI.SPI_RoutinePop(Pop)
        End Try
        Return Result
    End Function

    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Integer)
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueSet")

            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If
                CurrentValue.IntegerValue = NewValue
                CurrentValue.AlterDate = Date.UtcNow
                CurrentValue.AlterUser = SPICommon.UserAndMachineNames
                SaveChanges(EntitiesContext)
            End Using
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} saved in the database as {NewValue:n0}")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Boolean)
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueSet")

            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If
                ' CInt(True) is -1 in Visual Basic, so True is stored as -1 and False as 0.
                CurrentValue.IntegerValue = CInt(NewValue)
                CurrentValue.AlterDate = Date.UtcNow
                CurrentValue.AlterUser = SPICommon.UserAndMachineNames
                SaveChanges(EntitiesContext)
            End Using
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} saved in the database as {NewValue:n0}")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    ''' <summary>
    ''' Combines Integer2Value and IntegerValue through SPICommon.SPI_IntegersToLong, passing them
    ''' in the same order the Long setter passes them to SPI_LongToIntegers.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Long) As Long
        Dim Pop As Integer
        Dim Result As Long = DefaultValue
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueGet")

            Using EntitiesContext = CreateDBContext()
                Dim a = EntitiesContext.SPI_Controls.
                            Where(Function(i) i.ItemName = ItemName).
                            Select(Function(i) New With {i.IntegerValue, i.Integer2Value}).FirstOrDefault
                If a Is Nothing Then
                    Result = DefaultValue
                Else
                    Result = SPICommon.SPI_IntegersToLong(a.Integer2Value, a.IntegerValue)
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} returned as {Result:n0}")
            cSPI.SPI_RoutinePop(Pop)
        End Try
        Return Result
    End Function
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Long)
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueSet")

            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If
                With CurrentValue
                    ' Splits NewValue across the two integer columns; the Integer getter reads
                    ' only IntegerValue, so it sees one part of a stored Long.
                    SPICommon.SPI_LongToIntegers(.Integer2Value, .IntegerValue, NewValue)
                    .AlterDate = Date.UtcNow
                    .AlterUser = SPICommon.UserAndMachineNames
                End With
                SaveChanges(EntitiesContext)
            End Using
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} saved in the database as {NewValue:n0}")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the FloatValue of an existing row; only a missing row gives DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Double) As Double
        Dim Pop As Integer
        Dim Result As Double = DefaultValue
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueGet")

            Using EntitiesContext = CreateDBContext()
                Dim a = EntitiesContext.SPI_Controls.
                            Where(Function(i) i.ItemName = ItemName).
                            Select(Function(i) New With {i.FloatValue, i.AlterDate}).FirstOrDefault
                If a Is Nothing Then
                    Result = DefaultValue
                Else
                    Result = a.FloatValue
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} returned as {Result}")
            cSPI.SPI_RoutinePop(Pop)
        End Try
        Return Result
    End Function
    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Double)
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueSet")

            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If
                With CurrentValue
                    .FloatValue = NewValue
                    .AlterDate = Date.UtcNow
                    .AlterUser = SPICommon.UserAndMachineNames
                End With
                SaveChanges(EntitiesContext)
            End Using
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} saved in the database as {NewValue}")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    ''' <summary>
    ''' A row not written by the Date setter holds DateValue 1900-01-01 from its creation, so that
    ''' date, not DefaultValue, comes back for it.
    ''' </summary>
    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Date) As Date
        Dim Pop As Integer
        Dim Result As Date = DefaultValue
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueGet")

            Using EntitiesContext = CreateDBContext()
                Dim a = EntitiesContext.SPI_Controls.
                            Where(Function(i) i.ItemName = ItemName).
                            Select(Function(i) New With {i.DateValue, i.AlterUser}).FirstOrDefault
                If a Is Nothing Then
                    Result = DefaultValue
                Else
                    Result = a.DateValue
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} returned as {Result}")
            cSPI.SPI_RoutinePop(Pop)
        End Try
        Return Result
    End Function

    Public Function ControlValueGet(ByVal ItemName As String, ByVal DefaultValue As Guid) As Guid
        '...StringValue is used to save the databasae GUID as a string
        Dim Pop As Integer
        Dim Result As Guid = DefaultValue
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueGet")

            Using EntitiesContext = CreateDBContext()
                Dim a As String = EntitiesContext.SPI_Controls.Where(Function(i) i.ItemName = ItemName).
                            Select(Function(i) i.StringValue).FirstOrDefault
                ' A missing row or an empty StringValue returns DefaultValue.
                If Len(a) = 0 Then
                    Result = DefaultValue
                Else
                    ' A StringValue not in a Guid format, such as one written by the String setter
                    ' under the same name, makes the Guid constructor throw; the error is attached
                    ' and rethrown.
                    Result = New Guid(a)
                End If
            End Using
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} returned as {Result}")
            cSPI.SPI_RoutinePop(Pop)
        End Try
        Return Result
    End Function

    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Date)
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueSet")

            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If
                CurrentValue.DateValue = NewValue
                CurrentValue.AlterDate = Date.UtcNow
                CurrentValue.AlterUser = SPICommon.UserAndMachineNames
                SaveChanges(EntitiesContext)
            End Using
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} saved in the database as {NewValue}")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    Public Sub ControlValueSet(ByVal ItemName As String, ByVal NewValue As Guid)
        '...StringValue is used to save the databasae GUID as a string
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ControlValueSet")

            Using EntitiesContext = CreateDBContext()
                Dim CurrentValue = EntitiesContext.SPI_Controls.
                    Where(Function(i) i.ItemName = ItemName).
                    Select(Function(i) i).FirstOrDefault
                If CurrentValue Is Nothing Then
                    CurrentValue = New SPI_Control With
                    {
                        .ItemName = ItemName,
                        .DateValue = New Date(1900, 1, 1),
                        .ItemDescription = "",
                        .StringValue = ""
                        }
                    EntitiesContext.SPI_Controls.Add(CurrentValue)
                End If
                ' ToString gives the hyphenated form, which the Guid constructor in the getter
                ' parses back.
                CurrentValue.StringValue = NewValue.ToString
                CurrentValue.AlterDate = Date.UtcNow
                CurrentValue.AlterUser = SPICommon.UserAndMachineNames
                SaveChanges(EntitiesContext)
            End Using
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg($"Item={ItemName} saved in the database as {NewValue}")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Sub

    Private Sub ExecuteSQLScript(ByVal SQLScript As String, ByVal EntitiesContext As SureSyncEntities)
        ' Splits on Environment.NewLine, dropping empty lines, after turning tabs into spaces.
        Dim AllCommands() As String = SQLScript.Replace(vbTab, " ").Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Dim ActualCommand As String = ""
        For Each x In AllCommands
            If x.StartsWith("/*") Then Continue For
            ' The match is case-sensitive and looks only at the first characters of the line, so
            ' an indented GO or a lowercase go is not treated as a separator.
            If x.StartsWith("GO") Then
                If Len(ActualCommand) > 0 Then
                    ExecuteSqlCommand(EntitiesContext, ActualCommand)
                    ActualCommand = ""
                End If
            Else
                ' Lines are joined with a single space, so each batch reaches the server as one
                ' line.
                ActualCommand &= " " & x
            End If
        Next
        If Len(ActualCommand) > 0 Then ExecuteSqlCommand(EntitiesContext, ActualCommand)
    End Sub

    Private Class EntityChangeCounts
        Property Adds As Integer
        Property Deletes As Integer
        Property Updates As Integer
    End Class

    ''' <summary>
    ''' Unlike the other two wrappers, passes no caller description; the helper runs the query with
    ''' the shared provider string and returns its rows as a List(Of T).
    ''' </summary>
    Public Function SqlQuery(Of T)(ByVal EntitiesContext As SureSyncEntities, ByVal sql As String, ByVal ParamArray parameters() As Object) As List(Of T)
        Dim Result As List(Of T) = WelreRix.EntityHelper.SqlQuery(Of T)(EntitiesContext, sql, DBProviderConnectionString, parameters)
        Return Result
    End Function
End Class
