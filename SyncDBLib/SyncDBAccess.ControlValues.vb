' Reads and writes typed settings in the MELRADEX_Control table, one row per ItemName, and hands
' out ranges of sequence numbers from it. Every public method wraps its work in
' cSPI.SPI_RoutinePush and SPI_RoutinePop for tracing and holds cADONet.LockAdoNet for the whole
' call, so calls on the shared cADONet are serialized. Getters run one query and fall back to the
' caller's default when no row or a null column comes back. Setters and the increment methods run
' a read-then-write loop: they insert when the row is missing, otherwise they run an UPDATE whose
' WHERE repeats the value just read, and they retry until one row changes.
Imports System.Data.SqlClient

Partial Public Class SyncDBAccess

    ''' <summary>
    ''' MELRADEX_Control holds one row per ItemName with a column for each value type. Each getter reads
    ''' only its own column. Integer and Boolean share IntegerValue, Decimal and the Long overloads
    ''' share CurrencyValue, and a value written through one overload is read back only through an
    ''' overload that uses the same column.
    ''' </summary>
    Const m_SQLGetInt = "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Const m_SQLGetDate = "SELECT DateValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Const m_SQLGetDec = "SELECT CurrencyValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Const m_SQLGetFloat = "SELECT FloatValue FROM MELRADEX_Control WHERE ItemName = @ItemName"
    Const m_SQLGetString = "SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName"

    ''' <summary>
    ''' Every insert supplies all ten columns; each caller fills the columns it owns and the rest
    ''' get fixed placeholders (0, 0.0, an empty string or the #1/1/1900# date), with AlterDate set
    ''' to the current UTC time and AlterUser to the caller's logon.
    ''' </summary>
    Const m_SQLInsertCtl = _
        "INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [Integer2Value], [ItemDescription], [ItemName], [AlterDate], [AlterUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @Integer2Value, @ItemDescription, @ItemName, @AlterDate, @AlterUser, @StringValue)"
    Const m_SQLIncrCtl = _
        "UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue"
    ''' <summary>
    ''' Same compare-and-swap as m_SQLIncrCtl but on CurrencyValue; used by the Decimal setter and
    ''' ControlNumIncrementDec.
    ''' </summary>
    Const m_SQLIncrDecCtl = _
        "UPDATE MELRADEX_Control SET CurrencyValue = @CurrencyValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and CurrencyValue = @Original_CurrencyValue"

#Region "SPI_Control Methods"

    ''' <summary>
    ''' Returns StringValue for ItemName, or DefaultValue when no row matches or the column is null;
    ''' only those two cases select the default, so a stored empty string is not replaced by it.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As String) As String

        ' Return a SPI_Control string or a default value.

        Const ProcName As String = "ControlValueGet"
        Dim Entry_Level As Integer
        Dim ValueRead As Object

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            ' LockAdoNet is a mutex shared by every method of this class; it is taken after the
            ' trace push and released in Finally, so a failing query still frees it for other
            ' threads.
            cADONet.LockAdoNet.WaitOne()

            ' ValueRead receives the query result through the argument list; Nothing and DBNull
            ' are handled alike here, both returning DefaultValue.
            cADONet.ExecuteCmd(m_SQLGetString, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, ValueRead, True)
            If ValueRead Is Nothing OrElse IsDBNull(ValueRead) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = cSPI.SPI_StringFromObj(ValueRead)
            End If
            ' The log text is built only when logging is active, so the concatenation costs
            ' nothing otherwise.
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & ControlValueGet)

        Catch ex As Exception
            ' SPI_AssertErrAttach records the failure and Throw rethrows the same exception, so
            ' callers still see the original error after Finally has released the lock.
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Reads IntegerValue and converts it with CInt; a stored 42 returns 42 whatever DefaultValue
    ''' is, and a missing row with DefaultValue -1 returns -1.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Integer) As Integer

        ' Return a SPI_Control integer or a default value.

        Const ProcName As String = "ControlValueGet"

        Dim Entry_Level As Integer
        Dim IntVal As Object

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, IntVal, True)
            If IntVal Is Nothing OrElse IsDBNull(IntVal) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CInt(IntVal)
            End If
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & CStr(ControlValueGet))

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Reads the same IntegerValue column as the Integer overload, so CBool maps any nonzero number
    ''' to True and 0 to False; a 5 written through the Integer setter reads back here as True.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Boolean) As Boolean

        ' Return a SPI_Control Boolean or a default boolean value.

        Const ProcName As String = "ControlValueGet"
        Dim Entry_Level As Integer
        Dim Result As Object

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Result, True)
            If Result Is Nothing OrElse IsDBNull(Result) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CBool(Result)
            End If
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & CStr(ControlValueGet))

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Reads DateValue. Rows created through other overloads hold the #1/1/1900# placeholder there,
    ''' so for such an item this returns that placeholder rather than DefaultValue.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Date) As Date

        ' Return a SPI_Control Date or a default Date value.

        Const ProcName As String = "ControlValueGet"
        Dim Entry_Level As Integer
        Dim Result As Object

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            cADONet.ExecuteCmd(m_SQLGetDate, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, Result, True)
            If Result Is Nothing OrElse IsDBNull(Result) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CDate(Result)
            End If
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & CStr(ControlValueGet))

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Reads FloatValue with CDbl. An item created through another overload holds 0.0 here, and
    ''' that 0.0 is returned instead of DefaultValue because only a missing row or a null selects
    ''' the default.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Double) As Double

        ' Return a SPI_Control double or a default Double value.

        Const ProcName As String = "ControlValueGet"
        Dim Entry_Level As Integer
        Dim ValueRead As Object

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            cADONet.ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, ValueRead, True)
            If ValueRead Is Nothing OrElse IsDBNull(ValueRead) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CDbl(ValueRead)
            End If
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & CStr(ControlValueGet))

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Reads CurrencyValue, the column that ControlNumIncrementDec and the Long overloads also
    ''' write; for an item kept by ControlNumIncrementDec this returns the last number of the most
    ''' recently reserved block.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Decimal) As Decimal

        ' Return a SPI_Control Decimal or a default Decimal value.

        Const ProcName As String = "ControlValueGet"
        Dim Entry_Level As Integer
        Dim ValueRead As Object

        Try
            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, ValueRead, True)
            If ValueRead Is Nothing OrElse IsDBNull(ValueRead) Then
                ControlValueGet = DefaultValue
            Else
                ControlValueGet = CDec(ValueRead)
            End If
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & CStr(ControlValueGet))

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds a Long from IntegerValue and CurrencyValue with SPI_IntegersToLong, pairing with
    ''' SPI_LongToIntegers in the Long setter, and also hands back the row's DateValue and AlterDate
    ''' through the ByRef arguments.
    ''' </summary>
    Public Function ControlValueGet(ItemName As String, DefaultValue As Long,
                           Optional ByRef AlterDate As Date = #1/1/1900#,
                           Optional ByRef DateValue As Date = #1/1/1900#) As Long

        ' Return a SPI_Control Long or a default Long value.

        Const ProcName As String = "ControlValueGet"
        Dim Entry_Level As Integer
        Dim Sql As String = ""
        Dim DT As New DataTable

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            ' A DataTable fill is used instead of a scalar read because four columns are needed
            ' from the one row; only Rows(0) is read.
            cADONet.FillDataTable("SELECT CurrencyValue, IntegerValue, DateValue, AlterDate FROM MELRADEX_Control WHERE ItemName=@ItemName",
                                  False, Nothing, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, False, DT)
            With DT
                If .Rows.Count > 0 Then
                    ' CInt on the two number columns and CDate on the two dates need non-null
                    ' values; a null in any of them makes the conversion throw, and the exception
                    ' reaches the caller through the Catch.
                    ControlValueGet = DorleTra.MELRADEXCommon.SPI_IntegersToLong(CInt(.Rows(0)("IntegerValue")), CInt(.Rows(0)("CurrencyValue")))
                    DateValue = CDate(.Rows(0)("DateValue"))
                    AlterDate = CDate(.Rows(0)("AlterDate"))
                Else
                    ' No row: DefaultValue is returned and both ByRef dates get #1/1/1900#, which
                    ' lets a caller tell a missing item from a stored value equal to the default.
                    ControlValueGet = DefaultValue
                    DateValue = #1/1/1900#
                    AlterDate = #1/1/1900#
                End If
            End With
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & CStr(ControlValueGet))

        Catch ex As Exception
            cSPI.SPI_ErrAttach(0, "SQL=" & Sql, , , , , , , ex)
            Throw
        Finally
            ' The DataTable is disposed on every exit path, the exception path included.
            If Not (DT Is Nothing) Then
                DT.Dispose()
                DT = Nothing
            End If
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Writes StringValue with optimistic concurrency. A non-empty OriginalValue is the value the
    ''' caller last saw; if the stored value differs, nothing is written, the stored value is copied
    ''' back into OriginalValue and False is returned. An empty OriginalValue skips that check.
    ''' Unlike the other setters, an unchanged value is still written, which refreshes AlterDate and
    ''' AlterUser.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As String,
                           Optional ByRef OriginalValue As String = "",
                           Optional NetUserId As String = "") As Boolean

        Const ProcName As String = "ControlValueSet"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            ' An empty NetUserId is replaced with the current logon id, which goes into AlterUser.
            If Len(NetUserId) = 0 Then NetUserId = cSPI.SPI_GetLogonId()
            If NewValue Is Nothing Then NewValue = ""
            ' A Nothing value has become an empty string above; longer values are logged and cut,
            ' so a 300-character string is stored as its first 255 characters.
            If Len(NewValue) > 255 Then
                cSPI.cSPILog.InsertMsg(String.Format("String is too long ({0} bytes) and is being truncated to {1} bytes. ", Len(NewValue), 255))
                NewValue = Left(NewValue, 255)
            End If

            ' Each pass re-reads the row, so when a compare-and-swap update matches no row because
            ' another writer changed it, the next pass works from the new value.
            Do
                RowsFound = Nothing
                cADONet.ExecuteCmd(m_SQLGetString, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)
                If RowsFound Is Nothing Then
                    'Insert, retry if the insert fails. Another process might have beaten us to it.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {0D, #1/1/1900#, 0.0, 0, 0, "", ItemName, DateTime.UtcNow, NetUserId, NewValue},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    ' The count returned by the insert is replaced with 1, so the loop ends once
                    ' the insert call returns.
                    RowsAffected = 1
                Else
                    ' A null StringValue is treated as an empty string both for the comparison and
                    ' for the original-value parameter of the update.
                    If IsDBNull(RowsFound) Then RowsFound = ""
                    'Check if the original value is what the user thought it was when the edit began
                    If Len(OriginalValue) > 0 AndAlso cSPI.SPI_StringFromObj(RowsFound) <> OriginalValue Then
                        ' OriginalValue is ByRef: the caller receives the current stored text and
                        ' can show it or retry with it as the new OriginalValue.
                        OriginalValue = cSPI.SPI_StringFromObj(RowsFound)
                        ControlValueSet = False
                        Exit Do
                    End If
                    'Update. Avoid an update conflict on rows found or original value parameters.
                    RowsAffected = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET StringValue = @StringValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and StringValue = @Original_StringValue", CommandType.Text, 600,
                                                New Object() {NewValue, DateTime.UtcNow, NetUserId, ItemName, cSPI.SPI_StringFromObj(RowsFound)},
                                                New String() {"@StringValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_StringValue"}, Nothing, False)
                End If
                ' Return inside Try still runs Finally, so the trace pop and the mutex release
                ' also happen on this exit.
                If RowsAffected = 1 Then Return True
            Loop

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ControlValueSet = False
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Same read-compare-swap loop for IntegerValue. Integer.MinValue in OriginalValue means no
    ''' check, so that value cannot serve as a checked original. Example: OriginalValue 5 while the
    ''' row holds 7 sets OriginalValue to 7 and returns False without writing; OriginalValue 7 with
    ''' NewValue 8 updates the row only if it still holds 7.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Integer,
                           Optional ByRef OriginalValue As Integer = Integer.MinValue,
                           Optional NetUserId As String = "") As Boolean

        Const ProcName As String = "ControlValueSet"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            If Len(NetUserId) = 0 Then NetUserId = cSPI.SPI_GetLogonId()
            Do
                RowsFound = Nothing
                cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)
                If RowsFound Is Nothing Then
                    'Insert, retry if the insert fails. Another process might have beaten us to it.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {0D, #1/1/1900#, 0.0, NewValue, 0, "", ItemName, DateTime.UtcNow, NetUserId, ""},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    RowsAffected = 1
                Else
                    ' A null IntegerValue counts as 0 for the conflict and no-change checks below.
                    If IsDBNull(RowsFound) Then RowsFound = 0
                    'Check if the original value is what the user thought it was when the edit began
                    If OriginalValue <> Integer.MinValue AndAlso CInt(RowsFound) <> OriginalValue Then
                        OriginalValue = CInt(RowsFound)
                        ControlValueSet = False
                        Exit Do
                    End If
                    'Skip the update if there is no change. Avoids an unnecessary update completely.
                    If CInt(RowsFound) = NewValue Then
                        cSPI.cSPILog.InsertMsg("No change in value. NewValue=" & NewValue)
                        RowsAffected = 1    'No change, pretend the update happened.
                    Else
                        'Update. Avoid an update conflict on rows found or original value parameters.
                        RowsAffected = cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600,
                                                New Object() {NewValue, DateTime.UtcNow, NetUserId, ItemName, CInt(RowsFound)},
                                                New String() {"@IntegerValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                    End If
                End If
                If RowsAffected = 1 Then Return True
            Loop

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ControlValueSet = False
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Stores the flag in IntegerValue. Every Boolean is a meaningful original value, so the
    ''' separate TestOrigValue flag switches the conflict check on; while it is False, OriginalValue
    ''' is ignored. On conflict OriginalValue receives the stored flag and False is returned.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Boolean,
                           Optional ByRef OriginalValue As Boolean = False,
                           Optional NetUserId As String = "",
                           Optional TestOrigValue As Boolean = False) As Boolean

        Const ProcName As String = "ControlValueSet"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            If Len(NetUserId) = 0 Then NetUserId = cSPI.SPI_GetLogonId()
            Do
                RowsFound = Nothing
                cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)
                ' CInt(True) is -1 in Visual Basic, so Math.Abs makes both the insert and the
                ' update store True as 1 and False as 0.
                If RowsFound Is Nothing Then
                    'Insert, retry if the insert fails. Another process might have beaten us to it.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {0D, #1/1/1900#, 0.0, Math.Abs(CInt(NewValue)), 0, "", ItemName, DateTime.UtcNow, NetUserId, ""},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    RowsAffected = 1
                Else
                    ' A null IntegerValue reads as False. Any nonzero stored number, such as a 5
                    ' from the Integer setter, reads as True, so setting True on it counts as no
                    ' change and leaves the 5 in place.
                    If IsDBNull(RowsFound) Then RowsFound = False
                    'Check if the original value is what the user thought it was when the edit began
                    If TestOrigValue AndAlso CBool(RowsFound) <> OriginalValue Then
                        OriginalValue = CBool(RowsFound)
                        Return False
                    End If
                    'Skip the update if there is no change. Avoids an unnecessary update completely.
                    If CBool(RowsFound) = NewValue Then
                        cSPI.cSPILog.InsertMsg("No change in value. NewValue=" & NewValue)
                        RowsAffected = 1    'No change, pretend the update happened.
                    Else
                        'Update. Avoid an update conflict on rows found or original value parameters.
                        RowsAffected = cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600,
                                                New Object() {Math.Abs(CInt(NewValue)), DateTime.UtcNow, NetUserId, ItemName, CInt(RowsFound)},
                                                New String() {"@IntegerValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                    End If
                End If
                If RowsAffected = 1 Then Return True
            Loop

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ControlValueSet = False
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Only the #2/1/1900# default in OriginalValue disables the check. It differs from the
    ''' #1/1/1900# placeholder that new rows and null columns get, so a caller can pass #1/1/1900#
    ''' as a real original value.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Date,
                           Optional ByRef OriginalValue As Date = #2/1/1900#,
                           Optional NetUserId As String = "") As Boolean

        Const ProcName As String = "ControlValueSet"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            If Len(NetUserId) = 0 Then NetUserId = cSPI.SPI_GetLogonId()
            Do
                RowsFound = Nothing
                cADONet.ExecuteCmd(m_SQLGetDate, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)
                If RowsFound Is Nothing Then
                    'Insert, retry if the insert fails. Another process might have beaten us to it.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {0D, NewValue, 0.0, 0, 0, "", ItemName, DateTime.UtcNow, NetUserId, ""},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    RowsAffected = 1
                Else
                    ' A null DateValue counts as #1/1/1900#, the same placeholder that inserts
                    ' write.
                    If IsDBNull(RowsFound) Then RowsFound = #1/1/1900#
                    'Check if the original value is what the user thought it was when the edit began
                    If OriginalValue <> #2/1/1900# AndAlso CDate(RowsFound) <> OriginalValue Then
                        OriginalValue = CDate(RowsFound)
                        Return False
                    End If
                    'Skip the update if there is no change. Avoids an unnecessary update completely.
                    If CDate(RowsFound) = NewValue Then
                        cSPI.cSPILog.InsertMsg("No change in value. NewValue=" & NewValue)
                        RowsAffected = 1    'No change, pretend the update happened.
                    Else
                        'Update. Avoid an update conflict on rows found or original value parameters.
                        RowsAffected = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET DateValue = @DateValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and DateValue = @Original_DateValue", CommandType.Text, 600,
                                                New Object() {NewValue, DateTime.UtcNow, NetUserId, ItemName, CDate(RowsFound)},
                                                New String() {"@DateValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_DateValue"}, Nothing, False)
                    End If
                End If
                If RowsAffected = 1 Then Return True
            Loop

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ControlValueSet = False
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' The conflict and no-change tests use exact Double equality, so results of rounding such as
    ''' 0.1 + 0.2 compared with 0.3 count as different. Double.MinValue in OriginalValue disables
    ''' the conflict check.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Double,
                           Optional ByRef OriginalValue As Double = Double.MinValue,
                           Optional NetUserId As String = "") As Boolean

        Const ProcName As String = "ControlValueSet"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            If Len(NetUserId) = 0 Then NetUserId = cSPI.SPI_GetLogonId()
            Do
                RowsFound = Nothing
                cADONet.ExecuteCmd(m_SQLGetFloat, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)
                If RowsFound Is Nothing Then
                    'Insert, retry if the insert fails. Another process might have beaten us to it.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {0D, #1/1/1900#, NewValue, 0, 0, "", ItemName, DateTime.UtcNow, NetUserId, ""},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    RowsAffected = 1
                Else
                    ' A null FloatValue counts as 0.0.
                    If IsDBNull(RowsFound) Then RowsFound = 0.0
                    'Check if the original value is what the user thought it was when the edit began
                    If OriginalValue <> Double.MinValue AndAlso CDbl(RowsFound) <> OriginalValue Then
                        OriginalValue = CDbl(RowsFound)
                        Return False
                    End If
                    'Skip the update if there is no change. Avoids an unnecessary update completely.
                    If CDbl(RowsFound) = NewValue Then
                        cSPI.cSPILog.InsertMsg("No change in value. NewValue=" & NewValue)
                        RowsAffected = 1    'No change, pretend the update happened.
                    Else
                        'Update. Avoid an update conflict on rows found or original value parameters.
                        RowsAffected = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET FloatValue = @FloatValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and FloatValue = @Original_FloatValue", CommandType.Text, 600,
                                                New Object() {NewValue, DateTime.UtcNow, NetUserId, ItemName, CDbl(RowsFound)},
                                                New String() {"@FloatValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_FloatValue"}, Nothing, False)
                    End If
                End If
                If RowsAffected = 1 Then Return True
            Loop

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ControlValueSet = False
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Same loop on CurrencyValue with m_SQLIncrDecCtl; Decimal.MinValue disables the conflict
    ''' check. CurrencyValue is also written by ControlNumIncrementDec and the Long setter, so a
    ''' Decimal set on such an item replaces their stored number.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Decimal,
                           Optional ByRef OriginalValue As Decimal = Decimal.MinValue,
                           Optional NetUserId As String = "") As Boolean

        Const ProcName As String = "ControlValueSet"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            If Len(NetUserId) = 0 Then NetUserId = cSPI.SPI_GetLogonId()
            Do
                RowsFound = Nothing
                cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)
                If RowsFound Is Nothing Then
                    'Insert, retry if the insert fails. Another process might have beaten us to it.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {NewValue, #1/1/1900#, 0.0, 0, 0, "", ItemName, DateTime.UtcNow, NetUserId, ""},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    RowsAffected = 1
                Else
                    If IsDBNull(RowsFound) Then RowsFound = 0D
                    'Check if the original value is what the user thought it was when the edit began
                    If OriginalValue <> Decimal.MinValue AndAlso CDec(RowsFound) <> OriginalValue Then
                        OriginalValue = CDec(RowsFound)
                        Return False
                    End If
                    'Skip the update if there is no change. Avoids an unnecessary update completely.
                    If CDec(RowsFound) = NewValue Then
                        cSPI.cSPILog.InsertMsg("No change in value. NewValue=" & NewValue)
                        RowsAffected = 1    'No change, pretend the update happened.
                    Else
                        'Update. Avoid an update conflict on rows found or original value parameters.
                        RowsAffected = cADONet.ExecuteCmd(m_SQLIncrDecCtl, CommandType.Text, 600,
                                                New Object() {NewValue, DateTime.UtcNow, NetUserId, ItemName, CDec(RowsFound)},
                                                New String() {"@CurrencyValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_CurrencyValue"}, Nothing, False)
                    End If
                End If
                If RowsAffected = 1 Then Return True
            Loop

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ControlValueSet = False
            Throw
        Finally
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Splits the Long into two Integers kept in IntegerValue and CurrencyValue and writes
    ''' DateValue in the same statement. The conflict and no-change tests compare the Long rebuilt
    ''' from both columns, and the update's WHERE checks both original halves, so a change to either
    ''' column by another writer forces a re-read.
    ''' </summary>
    Public Function ControlValueSet(ItemName As String, NewValue As Long,
                           Optional ByRef OriginalValue As Long = Long.MinValue,
                           Optional NetUserId As String = "",
                           Optional DateValue As Date = #1/1/1900#) As Boolean

        Const ProcName As String = "ControlValueSet"
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer
        Dim iNewValue As Integer
        Dim iNewValue2 As Integer
        Dim Sql As String
        Dim DT As New DataTable

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            If Len(NetUserId) = 0 Then NetUserId = cSPI.SPI_GetLogonId()
            ' A DateValue at or before #1/1/1900#, the default included, is replaced by the
            ' current UTC time, so every insert or update through this overload stamps DateValue.
            If DateValue <= #1/1/1900# Then DateValue = DateTime.UtcNow
            ' iNewValue goes into IntegerValue and iNewValue2 into CurrencyValue; the getter hands
            ' them to SPI_IntegersToLong in that same order.
            DorleTra.MELRADEXCommon.SPI_LongToIntegers(iNewValue, iNewValue2, NewValue)
            ' RowsAffected starts at 0, so the body runs at least once; the insert or a no-change
            ' pass sets it to 1, and a compare-and-swap update that matched nothing leaves 0 for
            ' another pass.
            Do While RowsAffected < 1
                Sql = "SELECT * FROM MELRADEX_Control WHERE ItemName = @ItemName"
                ' SELECT * loads the whole row into DT, which is reused on each pass.
                cADONet.FillDataTable(Sql, False, Nothing, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, False, DT)
                With DT
                    If .Rows.Count = 0 Then
                        'Insert, retry if the insert fails. Another process might have beaten us to it.
                        RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                     New Object() {iNewValue2, DateValue, 0.0, iNewValue, 0, "", ItemName, DateTime.UtcNow, NetUserId, ""},
                                                     New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                        RowsAffected = 1
                    Else
                        ' The later update sends CurrencyValue as a Decimal and the original
                        ' halves as read from this row, so its WHERE matches only if neither
                        ' column moved since the fill.
                        Dim RecordFoundValue As Long = DorleTra.MELRADEXCommon.SPI_IntegersToLong(CInt(.Rows(0)("IntegerValue")), CInt(.Rows(0)("CurrencyValue")))
                        'Check if the original value is what the user thought it was when the edit began
                        If OriginalValue <> Long.MinValue AndAlso OriginalValue <> RecordFoundValue Then
                            OriginalValue = RecordFoundValue
                            Return False
                        End If
                        'Skip the update if there is no change. Avoids an unnecessary update completely.
                        If RecordFoundValue = NewValue Then
                            cSPI.cSPILog.InsertMsg("No change in value. NewValue=" & NewValue)
                            RowsAffected = 1    'No change, pretend the update happened.
                        Else
                            'Update. Avoid an update conflict on rows found or original value parameters.
                            RowsAffected = cADONet.ExecuteCmd("UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, CurrencyValue = @CurrencyValue, DateValue = @DateValue, AlterDate = @AlterDate, AlterUser = @AlterUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue and CurrencyValue = @Original_CurrencyValue", CommandType.Text, 600,
                                        New Object() {iNewValue, CDec(iNewValue2), DateValue, DateTime.UtcNow, NetUserId, ItemName,
                                                        CInt(.Rows(0)("IntegerValue")), CDec(.Rows(0)("CurrencyValue"))},
                                        New String() {"@IntegerValue", "@CurrencyValue", "@DateValue", "@AlterDate", "@AlterUser", "@ItemName",
                                                        "@Original_IntegerValue", "@Original_CurrencyValue"}, Nothing, False)
                        End If
                    End If
                End With
            Loop
            ' Reached only after a pass set RowsAffected to 1; conflict exits return False inside
            ' the loop.
            Return True

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            ControlValueSet = False
            Throw
        Finally
            If Not (DT Is Nothing) Then
                DT.Dispose()
                DT = Nothing
            End If
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Hands out sequence numbers from IntegerValue in blocks. Each database visit reserves
    ''' Increment numbers by storing the block's last number, returns the first, passes the last
    ''' back in EndOfRange and returns the issued number in NextNum. A caller that passes NextNum
    ''' and EndOfRange back gets the following numbers from memory until the block is used up. With
    ''' Mod11 each next number comes from cADONet.CheckDigitMod11Next instead of adding 1.
    ''' </summary>
    Public Function ControlNumIncrement(ItemName As String,
                               Optional Increment As Integer = 1, Optional Mod11 As Boolean = False,
                               Optional ByRef NextNum As Integer = 0,
                               Optional ByRef EndOfRange As Integer = 0) As Integer

        Const ProcName As String = "ControlNumIncrement"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()

            'If the user is incrementing the same value repeatedly without moving to the database, 
            ' use the existing argument values first.
            If Not (NextNum = 0 OrElse EndOfRange = 0) Then
                ' Example: a NextNum of 101 and an EndOfRange of 110 give 102 without touching the
                ' database. The table is read only when the next number is above EndOfRange.
                If Mod11 Then
                    ControlNumIncrement = cADONet.CheckDigitMod11Next(NextNum)
                Else
                    ControlNumIncrement = NextNum + 1
                End If
                ' Exit Function inside Try still runs Finally, which copies the result into
                ' NextNum. A candidate past EndOfRange is discarded and a new block is reserved
                ' below.
                If ControlNumIncrement <= EndOfRange Then Exit Function
            End If

            Do
                RowsFound = Nothing
                ' IntegerValue holds the last number already reserved by any caller, not the next
                ' one to issue.
                cADONet.ExecuteCmd(m_SQLGetInt, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)

                If RowsFound Is Nothing Then
                    ControlNumIncrement = 1
                    If Mod11 Then ControlNumIncrement = cADONet.CheckDigitMod11Next(ControlNumIncrement)
                    ' Example: with no row and Increment 10, without Mod11, the number 1 is issued
                    ' and 10 is stored as the end of the block.
                    EndOfRange = ControlNumIncrement + Increment - 1
                    ' An Increment of 0 or less would put EndOfRange below the issued number;
                    ' clamping reserves just that number, so Increment 0 gives EndOfRange equal to
                    ' the issued number.
                    If EndOfRange < ControlNumIncrement Then EndOfRange = ControlNumIncrement
                    'Insert, retry if the insert fails. Another process might have beaten us to it.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {0D, #1/1/1900#, 0.0, EndOfRange, 0, "", ItemName, DateTime.UtcNow, cSPI.SPI_GetLogonId(), ""},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    RowsAffected = 1
                Else
                    If IsDBNull(RowsFound) Then RowsFound = 0
                    Dim BaseNum As Integer = CInt(RowsFound)
                    ' Wrap-around: with 2147483640 stored and Increment 10 the limit is
                    ' 2147483637, so BaseNum restarts at 1 and 2 is issued without Mod11. CDec
                    ' makes the subtraction Decimal, so a negative Increment cannot overflow
                    ' Integer here.
                    If BaseNum >= CDec(Integer.MaxValue) - Increment Then BaseNum = 1
                    If Mod11 Then
                        ControlNumIncrement = cADONet.CheckDigitMod11Next(BaseNum)
                    Else
                        ControlNumIncrement = BaseNum + 1
                    End If
                    ' Example: 100 stored, Increment 10, no Mod11 gives 101 with EndOfRange 110,
                    ' and 110 is written. The update still compares against the value read (100),
                    ' not against BaseNum after a wrap.
                    EndOfRange = ControlNumIncrement + Increment - 1
                    If EndOfRange < ControlNumIncrement Then EndOfRange = ControlNumIncrement
                    'Update. Avoid an update conflict on rows found or original value parameters.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLIncrCtl, CommandType.Text, 600,
                                            New Object() {EndOfRange, DateTime.UtcNow, cSPI.SPI_GetLogonId(), ItemName, CInt(RowsFound)},
                                            New String() {"@IntegerValue", "@AlterDate", "@AlterUser", "@ItemName", "@Original_IntegerValue"}, Nothing, False)
                End If
                If RowsAffected = 1 Then Exit Do   'Update succeeded, exit to get new value.
            Loop

        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            ' Set in Finally, so NextNum receives the issued number on every exit, the in-memory
            ' path included.
            NextNum = ControlNumIncrement
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning NextNum=" & NextNum & ", EndOfRange=" & EndOfRange)
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

    ''' <summary>
    ''' Decimal counterpart on CurrencyValue without the in-memory block: it returns the first
    ''' number of the block and stores the last. Example: 50 stored with Increment 5 returns 51 and
    ''' stores 55; a missing row returns 1 and stores Increment, here 5.
    ''' </summary>
    Public Function ControlNumIncrementDec(ItemName As String,
                                  Optional Increment As Decimal = 1) As Decimal

        Const ProcName As String = "ControlNumIncrementDec"
        Dim RowsFound As Object
        Dim RowsAffected As Integer
        Dim Entry_Level As Integer

        ' Nothing for a Decimal is 0, so a failure before any number is chosen logs 0 in Finally.
        ControlNumIncrementDec = Nothing
        Try

            Entry_Level = cSPI.SPI_RoutinePush(ModuleName & "." & ProcName)
            cADONet.LockAdoNet.WaitOne()
            'Insert if not present, else update where unchanged. Retry if either fails;
            ' another process may have beaten us to it.
            Do
                RowsFound = Nothing
                cADONet.ExecuteCmd(m_SQLGetDec, CommandType.Text, 600, New Object() {ItemName}, New String() {"@ItemName"}, RowsFound, True)
                If RowsFound Is Nothing Then
                    'Insert
                    ControlNumIncrementDec = 1D
                    RowsAffected = cADONet.ExecuteCmd(m_SQLInsertCtl, CommandType.Text, 600,
                                                 New Object() {ControlNumIncrementDec + Increment - 1, #1/1/1900#, 0.0, 0, 0, "", ItemName, DateTime.UtcNow, cSPI.SPI_GetLogonId(), ""},
                                                 New String() {"@CurrencyValue", "@DateValue", "@FloatValue", "@IntegerValue", "@Integer2Value", "@ItemDescription", "@ItemName", "@AlterDate", "@AlterUser", "@StringValue"}, Nothing, False)
                    RowsAffected = 1
                Else
                    If IsDBNull(RowsFound) Then RowsFound = 0D
                    ControlNumIncrementDec = CDec(RowsFound) + 1D
                    ' Wrap-around: with Increment 1 and 99999999999998 stored, the candidate
                    ' 99999999999999 reaches the limit 99999999999998, so 1 is issued and 1 is
                    ' stored.
                    If ControlNumIncrementDec >= 99999999999999D - Increment Then
                        ControlNumIncrementDec = 1D
                    End If
                    'Update. Avoid an update conflict on rows found or original value parameters.
                    RowsAffected = cADONet.ExecuteCmd(m_SQLIncrDecCtl, CommandType.Text, 600,
                                            New Object() {ControlNumIncrementDec + Increment - 1, DateTime.UtcNow,
                                                    cSPI.SPI_GetLogonId(), ItemName, CDec(RowsFound)},
                                            New String() {"@CurrencyValue", "@AlterDate", "@AlterUser", "@ItemName",
                                                    "@Original_CurrencyValue"}, Nothing, False)
                End If
            Loop Until RowsAffected = 1
        Catch ex As Exception
            SPI_AssertErrAttach(ex)
            Throw
        Finally
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Returning value=" & ControlNumIncrementDec)
            cSPI.SPI_RoutinePop(Entry_Level)
            cADONet.LockAdoNet.ReleaseMutex()
        End Try

    End Function

#End Region

End Class
