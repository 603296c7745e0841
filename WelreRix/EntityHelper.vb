' Wraps Entity Framework DbContext calls (raw SQL queries, SQL commands, SaveChanges and
' caller-supplied LINQ functions) with logging through cMELRADEX.cMELRADEXLog and a retry loop for
' deadlock and timeout errors. Each public wrapper sets a four-minute retry window, runs the call,
' and on failure hands the exception to ProcessEntityException or ProcessSQLException. Those
' format the SQL errors and entity states, may set the ByRef RetryCommand flag and pause, and
' otherwise give back the exception text for the wrapper to throw. Errors of severity 20 or higher
' also go to the event log and to the shared SevereDBErrorCallback. SPIDBExecutionStrategy applies
' a similar deadlock/timeout test as an EF execution strategy through ShouldRetryOn.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.SqlClient
Imports System.Text
Imports DorleTra
Imports System.Data.Entity.Validation


Public Class EntityHelper
    Shared ModuleName As String = "EntityHelper"

    ''' <summary>
    ''' Stores the given MELRADEXCommon in MELRADEXCommonSource.cMELRADEX and immediately calls its
    ''' TraceDLLVersion, so the instance must not be Nothing.
    ''' </summary>
    Public Shared Sub SetMELRADEXCommon(clsMELRADEX As MELRADEXCommon)
        MELRADEXCommonSource.cMELRADEX = clsMELRADEX
        MELRADEXCommonSource.cMELRADEX.TraceDLLVersion()
    End Sub

    ''' <summary>
    ''' Flattens every SqlError in ex into one line of text each, joined by line breaks. Along the
    ''' way it may set RetryCommand, which is passed ByRef so the caller's loop sees it, and it may
    ''' raise the severe-error notification. The caller's RetryCommand must already be False,
    ''' because this method only ever sets it to True.
    ''' </summary>
    Private Shared Function ProcessSQLException(ex As SqlException, ByRef RetryCommand As Boolean, RetryTimeout As DateTime, DBProviderConnectionString As String) As String

        Dim ErrMessage As New StringBuilder(4096)
        Dim SevereDBError As Boolean = False
        Dim SQLErrorState As Byte = Nothing
        Dim SQLErrorNumber As Integer = Nothing
        For Each T As SqlError In ex.Errors
            If ErrMessage.Length > 0 Then ErrMessage.Append(Environment.NewLine)
            ErrMessage.Append("SqlError.State=" & T.State)
            If SQLErrorState = 0 AndAlso T.State <> 0 Then SQLErrorState = T.State
            ' Class 0 means no severity was reported, so the severity is neither shown nor
            ' checked.
            If T.Class <> 0 Then
                'connection to disk failed because of hardware problem

                'disk full
                If T.Class >= 20 Then
                    SevereDBError = True
                End If
                ErrMessage.Append(", Severity/Class=" & T.Class)
            End If
            If T.LineNumber > 0 Then ErrMessage.Append(", LineNumber=" & T.LineNumber)
            If T.Number <> 0 Then
                ErrMessage.Append(", SqlError.Number=" & T.Number)
                If SQLErrorNumber = 0 Then SQLErrorNumber = T.Number
                ' The retry here runs only when
                ' MELRADEXEntityConfiguration.SuspendExecutionStrategy is set or no connection
                ' string was passed. Otherwise RetryCommand is never set, and the caller throws.
                If MELRADEXEntityConfiguration.SuspendExecutionStrategy OrElse String.IsNullOrEmpty(DBProviderConnectionString) Then
                    ' The ex.ErrorCode test is reached only for an error whose Number is non-zero.
                    If T.Number = 1205 OrElse T.Number = -2 OrElse ex.ErrorCode = -2 Then
                        'transaction (Process ID xx) was deadlocked on {lock | communication buffer} resources with another process and 
                        'has been chosen as the deadlock victim. Rerun the transaction.
                        'OR Timeout
                        If DateTime.UtcNow < RetryTimeout Then
                            cMELRADEX.MELRADEX_SleepRandom(500, 1500, False)
                            RetryCommand = True
                        End If
                    End If
                End If
            End If
            If Len(T.Procedure) > 0 Then ErrMessage.Append(", Procedure=" & T.Procedure)
            If Len(T.Server) > 0 Then ErrMessage.Append(", Server=" & T.Server)
        Next
        ' With no callback registered, a severe error gets no header, no event-log entry and no
        ' notification, and the plain error text is returned.
        If SevereDBError AndAlso SevereDBErrorCallback IsNot Nothing Then
            ' The header names the catalog and server, taken by parsing the connection string.
            If Not String.IsNullOrEmpty(DBProviderConnectionString) Then
                Dim Db As New System.Data.SqlClient.SqlConnectionStringBuilder
                Db.ConnectionString = DBProviderConnectionString
                ErrMessage.Insert(0, String.Format("Unable to access the database '{0}' on '{1}.", Db.InitialCatalog, Db.DataSource) & Environment.NewLine)
            End If
            ' The text is captured before the full exception message is appended. The event log
            ' and the callback get the longer text, but the caller gets only the header plus the
            ' SqlError lines.
            Dim msg As String = ErrMessage.ToString
            ErrMessage.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
            cMELRADEX.MELRADEX_LogEvent(ErrMessage.ToString, EventLogEntryType.Error, 0)
            SevereDBErrorCallback.Invoke(ErrMessage.ToString)
            Return msg
        End If
        Return ErrMessage.ToString

    End Function

    ''' <summary>
    ''' Turns an exception from a query, command or save into the exception to throw: the SQL
    ''' errors found under it (ProcessSQLException also decides on a retry) and, for a failed save,
    ''' the entities that were being saved.
    ''' </summary>
    Private Shared Function ProcessEntityException(ex As Exception, ByRef RetryCommand As Boolean, RetryTimeout As DateTime, DBProviderConnectionString As String) As MELRADEXException
        ' The base exception message comes first, so the deepest cause heads the text.
        Dim msg As New StringBuilder(4096)
        msg.Append(ex.GetBaseException.Message)
        Dim Inner As Exception = ex
        ' Walks the InnerException chain down to the first SqlException at any depth. If there is
        ' none, Inner ends as Nothing and only the base message and the entity list are used.
        Do While Inner IsNot Nothing AndAlso TypeOf Inner IsNot SqlException
            Inner = Inner.InnerException
        Loop
        If Inner IsNot Nothing Then
            msg.Append(Environment.NewLine)
            msg.Append(ProcessSQLException(CType(Inner, SqlException), RetryCommand, RetryTimeout, DBProviderConnectionString))
        End If
        ' Only a failed SaveChanges raises DbUpdateException. Its Entries are the tracked entities
        ' involved, listed with their values to show which rows were being written.
        Dim UpdateEx As DbUpdateException = TryCast(ex, DbUpdateException)
        If UpdateEx IsNot Nothing AndAlso UpdateEx.Entries.Any Then
            msg.Append(Environment.NewLine)
            msg.Append(DisplayEntityList(UpdateEx.Entries))
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(msg.ToString, True, True)
        ' The original exception stays attached as the inner exception, so callers can still
        ' inspect it.
        Return New MELRADEXException(msg.ToString, ex)
    End Function

    ''' <summary>
    ''' Signature for the severe-error handler. It receives the full error text, including the
    ''' exception message.
    ''' </summary>
    Public Delegate Sub SevereDBErrorDelegate(ErrorMessage As String)
    ''' <summary>
    ''' Shared by ProcessSQLException and SPIDBExecutionStrategy.ShouldRetryOn. Leaving it Nothing
    ''' turns off their event-log entry and notification for errors of severity 20 or higher.
    ''' </summary>
    Public Shared SevereDBErrorCallback As SevereDBErrorDelegate

    ''' <summary>
    ''' Per-entity-type tallies used only to build the summary lines in the detailed SaveChanges
    ''' log.
    ''' </summary>
    Private Class EntityChangeCounts
        Public Property Adds As Integer
        Public Property Deletes As Integer
        Public Property Updates As Integer
    End Class

    ''' <summary>
    ''' Entries are separated by a blank line, because DisplayEntityItem adds two line breaks
    ''' whenever the builder is already non-empty.
    ''' </summary>
    Private Shared Function DisplayEntityList(Entries As IEnumerable(Of DbEntityEntry)) As String
        Dim msg As New StringBuilder(2048)
        For Each X As System.Data.Entity.Infrastructure.DbEntityEntry In Entries
            DisplayEntityItem(X, msg)

        Next
        Return msg.ToString
    End Function

    ''' <summary>
    ''' Appends one entry as a "[type] State=..." header followed by one "name=value" line per
    ''' property. Missing values print as "(nothing)".
    ''' </summary>
    Private Shared Sub DisplayEntityItem(EntityEntry As DbEntityEntry, Msg As StringBuilder)
        With Msg
            If .Length > 0 Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
            End If
            .AppendFormat("[{0}] State={1}", EntityEntry.Entity.GetType.ToString, EntityEntry.State)
            ' A deleted entity is shown by its original values, since those identify the row being
            ' removed.
            If EntityEntry.State = System.Data.Entity.EntityState.Deleted Then
                .Append(Environment.NewLine)
                .Append("**Displaying Original Values**")
                For Each propertyName In EntityEntry.OriginalValues.PropertyNames
                    .Append(Environment.NewLine)
                    Dim propertyEntry = EntityEntry.Property(propertyName)
                    .Append(propertyEntry.Name)
                    .Append("="c)
                    If propertyEntry.OriginalValue Is Nothing Then
                        .Append("(nothing)")
                    Else
                        .Append(FormatObject(propertyEntry.OriginalValue))
                    End If
                Next
            Else
                ' Added, modified and unchanged entities show current values. A modified property
                ' also shows its OriginalValue, but only when ObjectsAreEqual finds the two values
                ' different. Types that ObjectsAreEqual does not handle always count as different.
                For Each propertyName In EntityEntry.CurrentValues.PropertyNames
                    .Append(Environment.NewLine)
                    Dim propertyEntry = EntityEntry.Property(propertyName)
                    .Append(propertyEntry.Name)
                    .Append("="c)
                    If propertyEntry.CurrentValue Is Nothing Then
                        .Append("(nothing)")
                    Else
                        .Append(FormatObject(propertyEntry.CurrentValue))
                    End If
                    If propertyEntry.IsModified AndAlso Not ObjectsAreEqual(propertyEntry.CurrentValue, propertyEntry.OriginalValue) Then
                        .Append(", OriginalValue=")
                        If propertyEntry.OriginalValue Is Nothing Then
                            .Append("(nothing)")
                        Else
                            .Append(FormatObject(propertyEntry.OriginalValue))
                        End If
                    End If
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Integers get group separators from the current culture; for example, 1234567 becomes
    ''' "1,234,567" under an English culture. Dates drop fractional seconds and use 24-hour time,
    ''' for example "2001-02-03 14:05:06". Everything else uses ToString.
    ''' </summary>
    Private Shared Function FormatObject(Obj As Object) As String
        If Obj Is Nothing Then
            Return "(nothing)"
        ElseIf TypeOf Obj Is String Then
            Return Obj.ToString
        ElseIf TypeOf Obj Is Long Then
            Return CLng(Obj).ToString("n0")
        ElseIf TypeOf Obj Is Integer Then
            Return CInt(Obj).ToString("n0")
        ElseIf TypeOf Obj Is Guid Then
            Return CType(Obj, Guid).ToString
        ElseIf TypeOf Obj Is DateTime Then
            Return CDate(Obj).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            Return Obj.ToString
        End If
    End Function


    ''' <summary>
    ''' Compares values by the type of Obj1 only, converting Obj2 to that type. Because VB converts
    ''' Nothing to the type's default, Long 0 against Nothing, "" against Nothing, and Guid.Empty
    ''' against Nothing all compare equal. Types other than String, Long, Integer, Guid and DateTime
    ''' always return False.
    ''' </summary>
    Private Shared Function ObjectsAreEqual(Obj1 As Object, Obj2 As Object) As Boolean
        If Obj1 Is Nothing Then
            Return Obj2 Is Nothing
        ElseIf TypeOf Obj1 Is String Then
            Return (If(CStr(Obj1), "") = If(CStr(Obj2), ""))
        ElseIf TypeOf Obj1 Is Long Then
            Return CLng(Obj1) = CLng(Obj2)
        ElseIf TypeOf Obj1 Is Integer Then
            Return CInt(Obj1) = CInt(Obj2)
        ElseIf TypeOf Obj1 Is Guid Then
            Return CType(Obj1, Guid) = CType(Obj2, Guid)
        ElseIf TypeOf Obj1 Is DateTime Then
            Return CDate(Obj1) = CDate(Obj2)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs a raw SQL query through Database.SqlQuery(Of T) and materializes it with ToList, so any
    ''' SQL error is raised inside the Try and can be retried. The query repeats only while
    ''' ProcessEntityException sets RetryCommand. Any other failure is thrown as a
    ''' MELRADEXException.
    ''' </summary>
    Public Shared Function SqlQuery(Of T)(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, ByVal ParamArray parameters() As Object) As List(Of T)
        Dim DataList As List(Of T) = Nothing
        Dim RetryCommand As Boolean
        ' The retry window is fixed once per call, so pauses and repeated attempts all count
        ' against the same four minutes.
        Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
        Do
            RetryCommand = False
            Try
                ' The SQL and its parameters are logged here only when the context has no
                ' Database.Log handler of its own, so a query is not logged twice.
                If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso EntitiesContext.Database.Log Is Nothing Then
                    Dim msg As New StringBuilder(4096)
                    msg.Append("SqlQuery:")
                    msg.Append(Environment.NewLine)
                    msg.Append(sql)
                    If parameters IsNot Nothing Then
                        msg.Append(Environment.NewLine)
                        For I = 0 To parameters.Count - 1
                            Dim obj As Object = parameters(I)
                            ' A SqlParameter is logged under its own name. A positional value is
                            ' labelled @P plus its index in the array, for example the third value
                            ' as @P2.
                            If TypeOf obj Is SqlParameter Then
                                Dim p As SqlParameter = obj
                                msg.Append(p.ParameterName)
                                msg.Append("="c)
                                msg.Append(FormatObject(p.Value))
                            Else
                                msg.AppendFormat("@P{0}=", I)
                                msg.Append(FormatObject(obj))
                            End If
                            msg.Append(", ")
                        Next
                        ' Drops the trailing ", " after the last parameter. With an empty array,
                        ' where the line break is two characters as on Windows, this removes the
                        ' line break appended above instead.
                        msg.Remove(msg.Length - 2, 2)
                    End If
                    cMELRADEX.cMELRADEXLog.InsertMsg(msg.ToString, True, True)
                    msg = Nothing
                End If
                DataList = EntitiesContext.Database.SqlQuery(Of T)(sql, parameters).ToList
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records returned.", DataList.Count), True, True)
            Catch ex As Exception
                Dim RethrowException As MELRADEXException = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
                ' On a retry, the exception built this pass is dropped and the loop runs the query
                ' again.
                If Not RetryCommand Then
                    Throw RethrowException
                End If
            End Try
        Loop Until RetryCommand = False
        Return DataList
    End Function

    ''' <summary>
    ''' Captures the caller's name through MELRADEXCommon.StackFrame(True, 2) before delegating. The
    ''' name is used only in the log line written after a successful save.
    ''' </summary>
    Public Shared Function SaveChanges(EntitiesContext As DbContext, DBProviderConnectionString As String) As Integer
        Dim CallingRoutine As String = MELRADEXCommon.StackFrame(True, 2)
        Return SaveChanges(EntitiesContext, DBProviderConnectionString, CallingRoutine)
    End Function

    ''' <summary>
    ''' Calls DbContext.SaveChanges and returns its count. Deadlocks and timeouts are retried within
    ''' a four-minute window. Validation failures are never retried, because that Catch does not
    ''' touch RetryCommand. Any failure is thrown only after the Finally block has restored the
    ''' context's logger.
    ''' </summary>
    Public Shared Function SaveChanges(EntitiesContext As DbContext, DBProviderConnectionString As String, CallingRoutine As String) As Integer
        Dim SaveRecordCount As Integer = 0
        Dim RetryCommand As Boolean
        Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
        Dim StopWatch As Stopwatch = Nothing
        Dim ThrowException As MELRADEXException = Nothing
        Do
            ' Read at the start of each pass, before the detailed-log branch can clear it, so the
            ' Finally block always puts the context's own logger back.
            Dim DefaultLogger As Action(Of String) = EntitiesContext.Database.Log
            RetryCommand = False
            ' Clears any exception from a previous pass that was retried, so only the last pass
            ' decides whether to throw.
            ThrowException = Nothing
            Try
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    StopWatch = Stopwatch.StartNew()
                    ' Detailed logging runs when either of the DetailLevel flag bits 65536 or
                    ' 1048576 is set.
                    If (cMELRADEX.cMELRADEXLog.DetailLevel And 65536) <> 0 OrElse (cMELRADEX.cMELRADEXLog.DetailLevel And 1048576) <> 0 Then
                        'Something a bit wierd about the timing/logging of DB calls.  When logging all the SQL to the database,
                        'sometimes the 'saveChanges' and 'included by (store procedure)' are at different times, like 30 seconds apart
                        'so, instead of either doing the msg insert BEFORE the SaveChanges call and losing results if SaveChanges fails OR
                        'doing the msg insert AFTER the SaveChanges (which might be a bit out of sequence), the msg insert is done BEFORE
                        'and the sql associated with the saveChanges is turned off so that the sql associated with the save is stored in the order
                        'that the database sees it.
                        EntitiesContext.Database.Log = Nothing
                        Dim msg As New StringBuilder(2048)
                        ' Type names are the keys and are compared case-insensitively. The initial
                        ' capacity only presizes the dictionary.
                        Dim ChangeCounts As New Dictionary(Of String, EntityChangeCounts)(256, StringComparer.OrdinalIgnoreCase)
                        For Each X As System.Data.Entity.Infrastructure.DbEntityEntry In EntitiesContext.ChangeTracker.Entries
                            ' Unchanged entries are skipped, so both the listing and the counts
                            ' cover only pending adds, deletes and updates.
                            If X.State = EntityState.Unchanged Then Continue For
                            DisplayEntityItem(X, msg)
                            msg.Append(Environment.NewLine)
                            Dim EntityName As String = X.Entity.GetType.ToString
                            Dim Ecount As EntityChangeCounts = Nothing
                            If Not ChangeCounts.TryGetValue(EntityName, Ecount) Then
                                Ecount = New EntityChangeCounts
                                ChangeCounts.Add(EntityName, Ecount)
                            End If
                            Select Case X.State
                                Case System.Data.Entity.EntityState.Added
                                    Ecount.Adds += 1
                                Case System.Data.Entity.EntityState.Deleted
                                    Ecount.Deletes += 1
                                Case System.Data.Entity.EntityState.Modified
                                    Ecount.Updates += 1
                            End Select
                        Next
                        For Each X In ChangeCounts
                            Dim v As EntityChangeCounts = X.Value
                            ' Each counted type has at least one tally, so this test only guards
                            ' the summary format. For example, 3 added and 1 deleted Order
                            ' entities produce "...Order: 3 adds, 1 deletes, 0 updates".
                            If v.Adds > 0 OrElse v.Deletes > 0 OrElse v.Updates > 0 Then
                                msg.AppendLine(String.Format("{0}: {1:n0} adds, {2:n0} deletes, {3:n0} updates", X.Key, v.Adds, v.Deletes, v.Updates))
                            End If
                            v = Nothing
                        Next
                        cMELRADEX.cMELRADEXLog.InsertMsg(msg.ToString, True, True)
                    End If
                    SaveRecordCount = EntitiesContext.SaveChanges()
                    ' LogIsActive is checked again, and StopWatch is cleared afterwards so the
                    ' Finally block does not stop it a second time.
                    If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso StopWatch IsNot Nothing Then
                        StopWatch.Stop()
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SaveChanges: {0:n0} records updated, Duration={1:n3}ms, {2}", SaveRecordCount, StopWatch.ElapsedMilliseconds, CallingRoutine), True, True)
                        StopWatch = Nothing
                    End If
                Else
                    SaveRecordCount = EntitiesContext.SaveChanges()
                End If
            Catch ex As System.Data.Entity.Validation.DbEntityValidationException
                Dim msg As New StringBuilder(2048)
                msg.Append("DbEntityValidationException: ")
                For Each entityErr In ex.EntityValidationErrors
                    For Each moreErrs In entityErr.ValidationErrors
                        If msg.Length > 0 Then msg.Append(Environment.NewLine)
                        msg.AppendFormat("Property={0}, Message={1}", moreErrs.PropertyName, moreErrs.ErrorMessage)
                    Next
                    DisplayEntityItem(entityErr.Entry, msg)
                Next
                ThrowException = New MELRADEXException(msg.ToString, ex)
            Catch ex As Exception
                ' ProcessEntityException may set RetryCommand. In that case the stored exception
                ' is cleared at the top of the next pass instead of being thrown.
                ThrowException = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
            Finally
                EntitiesContext.Database.Log = DefaultLogger
                ' On a retry the stopwatch is left running, but the next logged pass replaces it
                ' with a new one.
                If StopWatch IsNot Nothing AndAlso Not RetryCommand Then
                    StopWatch.Stop()
                    StopWatch = Nothing
                End If
            End Try
        Loop Until RetryCommand = False
        If ThrowException IsNot Nothing Then
            Throw ThrowException
        End If
        Return SaveRecordCount
    End Function

    ''' <summary>
    ''' Captures the caller's name for the "records affected" log line, then delegates.
    ''' </summary>
    Public Shared Function ExecuteSqlCommand(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, ByVal ParamArray parameters() As Object) As Integer
        Dim CallingRoutine As String = MELRADEXCommon.StackFrame(True, 2)
        Return ExecuteSqlCommand(EntitiesContext, sql, DBProviderConnectionString, CallingRoutine, parameters)
    End Function

    ''' <summary>
    ''' Runs a non-query SQL statement through Database.ExecuteSqlCommand and returns the count of
    ''' affected rows. The logging, parameter formatting and retry loop are the same as in SqlQuery,
    ''' and the caller's name is added to the result line.
    ''' </summary>
    Public Shared Function ExecuteSqlCommand(EntitiesContext As DbContext, sql As String, DBProviderConnectionString As String, CallingRoutine As String, ByVal ParamArray parameters() As Object) As Integer
        Dim CommandCount As Integer = 0
        Dim RetryCommand As Boolean
        Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
        Do
            RetryCommand = False
            Try
                If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso EntitiesContext.Database.Log Is Nothing Then
                    Dim msg As New StringBuilder(4096)
                    msg.Append("ExecuteSqlCommand:")
                    msg.Append(Environment.NewLine)
                    msg.Append(sql)
                    If parameters IsNot Nothing Then
                        msg.Append(Environment.NewLine)
                        For I = 0 To parameters.Count - 1
                            Dim obj As Object = parameters(I)
                            If TypeOf obj Is SqlParameter Then
                                Dim p As SqlParameter = obj
                                msg.Append(p.ParameterName)
                                msg.Append("="c)
                                msg.Append(FormatObject(p.Value))
                            Else
                                msg.AppendFormat("@P{0}=", I)
                                msg.Append(FormatObject(obj))
                            End If
                            msg.Append(", ")
                        Next
                        msg.Remove(msg.Length - 2, 2)
                    End If
                    cMELRADEX.cMELRADEXLog.InsertMsg(msg.ToString, True, True)
                    msg = Nothing
                End If
                CommandCount = EntitiesContext.Database.ExecuteSqlCommand(sql, parameters)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} records affected, {1}", CommandCount, CallingRoutine), True, True)
            Catch ex As Exception
                Dim RethrowException As MELRADEXException = ProcessEntityException(ex, RetryCommand, RetryTimeout, DBProviderConnectionString)
                If Not RetryCommand Then
                    Throw RethrowException
                End If
            End Try
        Loop Until RetryCommand = False
        Return CommandCount
    End Function

    ''' <summary>
    ''' Runs a caller-supplied function, typically a LINQ query, and returns its result. Only a
    ''' SqlException that is the exception itself or its direct inner exception is considered for
    ''' retry. Because an empty connection string is passed to ProcessSQLException, deadlocks and
    ''' timeouts here always qualify for the in-code retry within the window.
    ''' </summary>
    Public Shared Function ExecuteLinqQuery(Of T)(LinqFunction As Func(Of T), Optional Description As String = Nothing) As T
        Dim DataItem As T
        Dim RetryCommand As Boolean
        Dim RetryTimeout As DateTime = DateTime.UtcNow.AddMinutes(4)
        ' Start is called on every pass without a Reset, so the time logged after a retry is
        ' cumulative across attempts.
        Dim QueryTime As New Stopwatch()
        Do
            RetryCommand = False
            QueryTime.Start()
            Try
                If Not String.IsNullOrEmpty(Description) AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Executing Query for {0}", Description), True, True)
                End If
                DataItem = LinqFunction.Invoke
                ' Leaves the loop on success. The Finally block still runs and logs the duration.
                Exit Do
            Catch ex As Exception
                Dim Ex1 As SqlException = Nothing
                If TypeOf ex Is SqlException Then
                    Ex1 = CType(ex, SqlException)
                ElseIf ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is SqlException Then
                    Ex1 = CType(ex.InnerException, SqlException)
                End If
                If Ex1 IsNot Nothing Then
                    Dim Msg As String = ProcessSQLException(Ex1, RetryCommand, RetryTimeout, "")
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Msg, True, True)
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXException.MELRADEX_ExceptionMessage(ex), True, True)
                End If
                If Not RetryCommand Then
                    ' A bare Throw rethrows the original exception with its stack trace, not a
                    ' MELRADEXException.
                    Throw
                End If
            Finally
                QueryTime.Stop()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    ' Durations over two seconds are logged as a TimeSpan, for example
                    ' "00:00:03.5120000". Shorter ones are logged in milliseconds with three
                    ' decimals.
                    If QueryTime.Elapsed.TotalMilliseconds > 2000 Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Query Duration={0}", QueryTime.Elapsed.ToString), True, True)
                    Else
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Query Duration={0:n3} ms", QueryTime.Elapsed.TotalMilliseconds), True, True)
                    End If
                End If
            End Try
        Loop Until RetryCommand = False
        Return DataItem
    End Function

End Class

''' <summary>
''' EF execution strategy whose ShouldRetryOn applies this code's deadlock/timeout test. Retry
''' counts and delays stay with the DbExecutionStrategy base class.
''' </summary>
Public Class SPIDBExecutionStrategy
    Inherits DbExecutionStrategy

    Private ModuleName As String = "SPIDBExecutionStrategy"

    ''' <summary>
    ''' Passes the retry limit and maximum delay through to the base strategy.
    ''' </summary>
    Sub New(maxRetryCount As Integer, maxDelay As TimeSpan)
        MyBase.New(maxRetryCount, maxDelay)
    End Sub

    ''' <summary>
    ''' Leaves the base class to use its own default retry count and delay.
    ''' </summary>
    Sub New()
        'need this because we can't pass parameters in the configuration file
    End Sub

    ''' <summary>
    ''' Returns True only for a SqlException, directly or as the inner exception of an
    ''' EntityCommandExecutionException, that contains an error numbered 1205 or -2. Unlike
    ''' ProcessSQLException, this test has no time window and no pause, because the base class
    ''' handles delays. Every other exception type returns False.
    ''' </summary>
    Protected Overrides Function ShouldRetryOn(exception As Exception) As Boolean
        Dim RetryCommand As Boolean = False
        Dim PushID As Integer
        Dim SQLErrorState As Byte
        Dim SQLErrorNumber As Integer
        Try
            ' The push and the pop in Finally are paired, so the routine stack is unwound on every
            ' exit path, including Exit Try.
            PushID = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ShouldRetryOn", -2)
            Dim sql As SqlException
            If TypeOf exception Is System.Data.Entity.Core.EntityCommandExecutionException Then
                ' Exit Try jumps to Finally with RetryCommand still False, so these exceptions are
                ' not retried.
                If exception.InnerException Is Nothing OrElse TypeOf exception.InnerException IsNot SqlException Then Exit Try
                sql = CType(exception.InnerException, SqlException)
            ElseIf TypeOf exception Is SqlException Then
                sql = CType(exception, SqlException)
            Else
                Exit Try
            End If
            Dim ErrMessage As New StringBuilder(4096)
            Dim SevereDBError As Boolean = False
            SQLErrorState = Nothing
            SQLErrorNumber = Nothing
            For Each T As SqlError In sql.Errors
                If ErrMessage.Length > 0 Then ErrMessage.Append(Environment.NewLine)
                ErrMessage.Append("SqlError.State=" & T.State)
                If SQLErrorState = 0 AndAlso T.State <> 0 Then SQLErrorState = T.State
                If T.Class <> 0 Then
                    'connection to disk failed because of hardware problem
                    'SQL Error: ErrNo=823, Msg=The operating system returned the error '112(There is not enough space on the disk.' to SQL Server during an Async write.
                    'disk full
                    If T.Class >= 20 Then
                        SevereDBError = True
                    End If
                    ErrMessage.Append(", Severity/Class=" & T.Class)
                End If
                If T.LineNumber > 0 Then ErrMessage.Append(", LineNumber=" & T.LineNumber)
                If T.Number <> 0 Then
                    ErrMessage.Append(", SqlError.Number=" & T.Number)
                    If SQLErrorNumber = 0 Then SQLErrorNumber = T.Number
                    If T.Number = 1205 OrElse T.Number = -2 Then
                        'transaction (Process ID xx) was deadlocked on {lock | communication buffer} resources with another process and 
                        'has been chosen as the deadlock victim. Rerun the transaction.
                        'OR Timeout
                        RetryCommand = True
                    End If
                End If
                If Len(T.Procedure) > 0 Then ErrMessage.Append(", Procedure=" & T.Procedure)
                If Len(T.Server) > 0 Then ErrMessage.Append(", Server=" & T.Server)
            Next
            ' The decision and the full error text are logged whether or not a retry follows.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"ShouldRetryOn={RetryCommand}{Environment.NewLine}{ErrMessage}{Environment.NewLine}{MELRADEXException.MELRADEX_ExceptionMessage(exception)}", True, True)
            End If
            ' The severe-error notification can fire on the same exception that is also being
            ' retried.
            If SevereDBError AndAlso EntityHelper.SevereDBErrorCallback IsNot Nothing Then
                ErrMessage.Insert(0, "Unable to access the database." & Environment.NewLine)
                ErrMessage.Append(MELRADEXException.MELRADEX_ExceptionMessage(sql))
                cMELRADEX.MELRADEX_LogEvent(ErrMessage.ToString, EventLogEntryType.Error, 0)
                EntityHelper.SevereDBErrorCallback.Invoke(ErrMessage.ToString)
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushID)
        End Try
        Return RetryCommand
    End Function
End Class
