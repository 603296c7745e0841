/*
 * Runs SQL against SQL Server through SqlClient or against another provider through OleDb, with
 * the provider chosen per call by m_SQLServer. There are three entry points: filling a DataTable,
 * executing a command once, and executing a command whose object is handed back to the caller
 * through a ref argument. Each method follows the same path. It pushes a routine marker, takes the
 * LockAdoNet mutex, opens the database and builds or reuses a command bound to the current
 * connection and transaction. It then runs the command and logs the outcome when logging is
 * active. Failures go to HandleDataException, whose return value and ref flags decide whether the
 * loop tries again, wraps and throws, or rethrows the original. The finally blocks close what was
 * opened, pop the routine marker and release the mutex.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Text;
using System.Transactions;
using DorleTra;
using DateTime = System.DateTime;
using Environment = System.Environment;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Information = Microsoft.VisualBasic.Information;
using System.Runtime.CompilerServices;

namespace SyviRel
{
    public partial class MELRADEXAdoNet: IDisposable
    {
        /// <summary>
        /// Loads the result of SQL into DT and reports the row count through RecordsLoaded. DT
        /// takes precedence over Table: Table is used only when DT is null, and a new DataTable is
        /// created only when both are null. The chosen table is always assigned back to DT, so the
        /// caller receives it. A caller may pass its own SQLCommand or OleCommand to reuse. In that
        /// case the command's text, type and timeout stay as they are, only parameter values come
        /// from Params, and ParamNames is ignored.
        /// </summary>
        public void FillDataTable(string SQL, bool NeedLock, [Optional, DefaultParameterValue(null)] ref DataTable DT, [Optional, DefaultParameterValue(CommandType.Text)] CommandType CommandType, [Optional, DefaultParameterValue(600)] int CommandTimeout, [Optional, DefaultParameterValue(null)] object[] Params, [Optional, DefaultParameterValue(null)] string[] ParamNames, [Optional, DefaultParameterValue(false)] bool Append, [Optional, DefaultParameterValue(null)] DataTable Table, [Optional, DefaultParameterValue(0)] ref int RecordsLoaded, [Optional, DefaultParameterValue(null)] ref SqlCommand SQLCommand, [Optional, DefaultParameterValue(null)] ref OleDbCommand OleCommand, bool UsePrepare = false)
        {
            // Token from MELRADEX_RoutinePush that the outer finally hands back to
            // MELRADEX_RoutinePop.
            int StackPushPop = 0;
            bool Retry = true;
            bool OpenDB = false;
            // Computed once before any attempt and passed unchanged to HandleDataException after
            // every failure, so all attempts share one deadline 12 minutes after the call began
            // instead of each getting its own.
            DateTime RetryTimeOutAt = DateTime.UtcNow.AddMinutes(12);
            bool DropMELRADEXCommand = false;
            bool SaveDBCorrupt = false;
            int SQLErrorNumber = 0;
            bool CloseThisTransaction = false;
            try
            {
                // Pushed inside the outer try, so the outer finally pops it whatever fails later,
                // including the lock or OpenDatabase.
                StackPushPop = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.FillDataTable", -2);
                if (NeedLock == true)
                {
                    // With NeedLock false there is no wait here, and the outer finally releases
                    // nothing, so acquire and release stay paired in both cases.
                    LockAdoNet.WaitOne();
                }

                // UsePrepare is forced off here, so DropMELRADEXCommand is always true for a
                // command created in this method. Such a command is disposed and the ref argument
                // reset to null after each attempt. A command the caller passed in is left alone.
                UsePrepare = false;
                // Called once before the loop, not per attempt as in ExecuteCmd. OpenDB comes back
                // through ref, and the outer finally calls CloseDB only when it is true.
                OpenDatabase("", ref OpenDB, true);

                // Each pass is one attempt. Retry is cleared at the top and can be set again only
                // through HandleDataException's ref argument, so a successful attempt ends the
                // loop.
                while (Retry)
                {
                    try
                    {
                        // Reset per attempt so that a failed attempt does not leave a count from
                        // an earlier one behind.
                        RecordsLoaded = 0;
                        Retry = false;
                        if (CommandType != CommandType.Text)
                        {
                            UsePrepare = false;
                        }

                        // When DT is null and Table is null, the new table is empty and needs no
                        // clearing. When DT is null and Table is given, Table is cleared unless
                        // Append is true. On a retry, DT was already assigned by the first
                        // attempt, so it takes the else-if branch and is cleared again unless
                        // Append is true.
                        if (DT == null)
                        {
                            if (Table == null)
                            {
                                DT = new DataTable();
                            }
                            else
                            {
                                DT = Table;
                                if (Append == false)
                                {
                                    DT.Clear();
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Table cleared of all records. ", true, true);
                                }
                            }
                        }
                        else if (Append == false)
                        {
                            DT.Clear();
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("Table cleared of all records. ", true, true);
                        }

                        // m_SQLServer selects the provider for the whole call. The SqlClient and
                        // OleDb branches below perform the same steps with their own types.
                        if (m_SQLServer)
                        {
                            // The connection object is only created here with the stored
                            // connection string, not opened. The command is bound to whatever
                            // SQLDBConnection holds.
                            if (SQLDBConnection == null)
                            {
                                SQLDBConnection = new SqlConnection();
                                SQLDBConnection.ConnectionString = m_DBConnString;
                            }

                            // A null command is built from SQL, CommandTimeout and CommandType and
                            // gets its parameters created from Params and ParamNames. A non-null
                            // command keeps its text, timeout, type and parameter set and only has
                            // its connection, transaction and parameter values refreshed.
                            if (SQLCommand == null)
                            {
                                SQLCommand = new SqlCommand();
                                // DropMELRADEXCommand is set only when this method creates the
                                // command. The finally block therefore never disposes a command
                                // the caller owns.
                                DropMELRADEXCommand = !UsePrepare;
                                SqlCommand withBlock = SQLCommand;
                                withBlock.CommandText = SQL;
                                withBlock.CommandTimeout = CommandTimeout;
                                withBlock.CommandType = CommandType;
                                withBlock.Connection = SQLDBConnection;
                                // The fill joins the transaction held in SQLTransaction at this
                                // moment, or runs without one if that is null.
                                withBlock.Transaction = SQLTransaction;
                                // The log text is only assembled when logging is active, so the
                                // StringBuilder work is skipped otherwise.
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                // Parameters are created only here. The reuse branch only sets
                                // values, so a caller-held command keeps the parameter set it was
                                // first built with.
                                LoadSQLParameters(SQLCommand, Params, ParamNames, null);
                            }
                            else
                            {
                                SqlCommand withBlock1 = SQLCommand;
                                // The connection and transaction are rebound on every use, so a
                                // command held by the caller follows whatever connection and
                                // transaction the instance has now.
                                withBlock1.Connection = SQLDBConnection;
                                withBlock1.Transaction = SQLTransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock1.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock1.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                SetSQLParameterValues(SQLCommand, Params);
                            }

                            // The adapter lives only for this fill. Fill opens a closed connection
                            // itself and closes it afterwards. It returns the number of rows added
                            // or refreshed, which becomes RecordsLoaded.
                            using (SqlDataAdapter SQLAdapter = new SqlDataAdapter())
                            {
                                SQLAdapter.SelectCommand = SQLCommand;
                                RecordsLoaded = SQLAdapter.Fill(DT);
                            }
                        }
                        else
                        {
                            // Same steps as the SqlClient branch, using OleDbConnection,
                            // OleDbCommand and OLETransaction.
                            if (OleDBConnection == null)
                            {
                                OleDBConnection = new OleDbConnection();
                                OleDBConnection.ConnectionString = m_DBConnString;
                            }

                            if (OleCommand == null)
                            {
                                OleCommand = new OleDbCommand();
                                DropMELRADEXCommand = !UsePrepare;
                                OleDbCommand withBlock2 = OleCommand;
                                withBlock2.CommandText = SQL;
                                withBlock2.CommandTimeout = CommandTimeout;
                                withBlock2.CommandType = CommandType;
                                withBlock2.Connection = OleDBConnection;
                                withBlock2.Transaction = OLETransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock2.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock2.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                LoadOleParameters(OleCommand, Params, ParamNames, null);
                            }
                            else
                            {
                                OleDbCommand withBlock3 = OleCommand;
                                withBlock3.Connection = OleDBConnection;
                                withBlock3.Transaction = OLETransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock3.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock3.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                SetOleParameterValues(OleCommand, Params);
                            }

                            using (OleDbDataAdapter OLEAdapter = new OleDbDataAdapter())
                            {
                                OLEAdapter.SelectCommand = OleCommand;
                                RecordsLoaded = OLEAdapter.Fill(DT);
                            }
                        }

                        // Logged after a successful fill only, together with the current
                        // transaction nesting level.
                        if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(Conversions.ToString(RecordsLoaded) + " records loaded or refreshed. TransactionNestingLevel=" + Conversions.ToString(TransactionNestingLevel), true, true);
                        }
                    }
                    catch (Exception TempException)
                    {
                        // Records the exception in the Visual Basic Err state before deciding how
                        // to treat it.
                        ProjectData.SetProjectError(TempException);
                        string ErrMsg = "";
                        // If the result is true and Retry is set, the catch falls through and the
                        // loop runs another attempt. If the result is true and Retry is clear, a
                        // wrapped exception is built and thrown. If the result is false, the
                        // original exception is rethrown as it is.
                        if (HandleDataException(TempException, DT, ref Retry, RetryTimeOutAt, false, ref ErrMsg, ref SQLErrorNumber, ref SaveDBCorrupt, ref CloseThisTransaction))
                        {
                            if (Retry == false)
                            {
                                // For this ErrMsg value DisplayDataAdapter is called with two null
                                // locals. The failed attempt's adapter is out of scope and was
                                // already disposed by its using block.
                                if (ErrMsg == "3073")
                                {
                                    SqlDataAdapter SQLAdapter = null;
                                    OleDbDataAdapter OLEAdapter = null;
                                    DisplayDataAdapter(ref SQLAdapter, ref OLEAdapter);
                                }

                                // The wrapped message holds the formatted original message plus
                                // the SQL text, and the original exception is kept as
                                // InnerException.
                                StringBuilder SB = new StringBuilder(512);
                                SB.Append(MELRADEXException.MELRADEX_ExceptionMessage(TempException));
                                SB.Append("\r\n");
                                SB.Append("SQL=");
                                SB.Append(SQL);
                                // At most four row errors are appended, because the loop breaks
                                // once i reaches 4. For example, a table with 6 rows in error adds
                                // the messages of rows 0 to 3 only.
                                if (DT != null && DT.HasErrors == true)
                                {
                                    DataRow[] Rows = DT.GetErrors();
                                    for (int i = 0; i <= Rows.GetLength(0) - 1; i++)
                                    {
                                        if (i > 3)
                                        {
                                            break;
                                        }

                                        SB.Append("\r\n");
                                        SB.Append(Rows[i].RowError);
                                    }
                                }

                                throw new Exception(SB.ToString(), TempException);
                            }
                        }
                        else
                        {
                            // Assert information is attached here, and the outer catch attaches
                            // again before rethrowing once more.
                            MELRADEXCommonSource.MELRADEX_AssertErrAttach(TempException, "", "");
                            throw;
                        }
                    }
                    finally
                    {
                        // Runs after every attempt, whether it succeeded or failed. A command this
                        // method created is never carried into the next attempt, so a retry builds
                        // it again from SQL and reloads its parameters. m_SQLServer decides which
                        // ref argument is disposed, and the other one is left as it is.
                        if (DropMELRADEXCommand)
                        {
                            if (m_SQLServer)
                            {
                                SQLCommand.Dispose();
                                SQLCommand = null;
                            }
                            else
                            {
                                OleCommand.Dispose();
                                OleCommand = null;
                            }
                        }
                    }
                }
            }
            catch (Exception ee)
            {
                // Catches the rethrows from the inner catch as well as failures before the loop,
                // such as in the lock wait or OpenDatabase.
                ProjectData.SetProjectError(ee);
                MELRADEXCommonSource.MELRADEX_AssertErrAttach(ee, "", "");
                throw;
            }
            finally
            {
                // CloseDB runs only if OpenDatabase reported opening through OpenDB, and it runs
                // while the mutex is still held.
                if (OpenDB)
                {
                    CloseDB(false);
                }

                MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(StackPushPop);
                if (NeedLock == true)
                {
                    // Released last, and only when it was taken at the top.
                    LockAdoNet.ReleaseMutex();
                }
            }
        }

        /// <summary>
        /// Overload that always takes the LockAdoNet mutex and passes every other argument through
        /// unchanged.
        /// </summary>
        public int ExecuteCmd(string SQL, [Optional, DefaultParameterValue(CommandType.Text)] CommandType CommandType, [Optional, DefaultParameterValue(600)] int CommandTimeout, [Optional, DefaultParameterValue(null)] object[] Params, [Optional, DefaultParameterValue(null)] string[] ParamNames, [Optional, DefaultParameterValue(null)] ref object ScalarValue, bool ReturnScalar = false)
        {
            return ExecuteCmd(SQL, true, CommandType, CommandTimeout, Params, ParamNames, ref ScalarValue, ReturnScalar);
        }

        /// <summary>
        /// Runs SQL as a non-query, or with ReturnScalar as a scalar query, and returns the
        /// affected row count. A fresh command is built and disposed on each attempt, so nothing is
        /// reused across calls or retries. In a scalar call the scalar goes out through ScalarValue
        /// and the return is 1 when it is neither null nor DBNull, otherwise 0. For example, a
        /// COUNT query that finds nothing returns ScalarValue 0 and a result of 1, while a query
        /// with no rows gives null and 0.
        /// </summary>
        public int ExecuteCmd(string SQL, bool NeedLock, [Optional, DefaultParameterValue(CommandType.Text)] CommandType CommandType, [Optional, DefaultParameterValue(600)] int CommandTimeout, [Optional, DefaultParameterValue(null)] object[] Params, [Optional, DefaultParameterValue(null)] string[] ParamNames, [Optional, DefaultParameterValue(null)] ref object ScalarValue, bool ReturnScalar = false)
        {
            int RecAffected = 0;
            int RoutineId = 0;
            bool OpenDB = false;
            bool Retry = true;
            // One deadline shared by all attempts, 12 minutes after the call began, and passed to
            // HandleDataException on every failure.
            DateTime RetryTimeOutAt = DateTime.UtcNow.AddMinutes(12);
            bool SaveDBCorrupt = false;
            int SQLErrorNumber = 0;
            // Set only through HandleDataException. The transaction is rolled back when the
            // original error is rethrown, and committed in the inner finally in every other case.
            bool CloseThisTransaction = false;
            try
            {
                RoutineId = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ExecuteCmd", -2);
                if (NeedLock)
                {
                    LockAdoNet.WaitOne();
                }


                while (Retry)
                {
                    try
                    {
                        Retry = false;
                        // Called inside the loop, so each attempt calls OpenDatabase, and the
                        // inner finally calls CloseDB when OpenDB is true.
                        OpenDatabase("", ref OpenDB, true);

                        if (m_SQLServer)
                        {
                            // The command belongs to this attempt alone. The using block disposes
                            // it even when execution throws.
                            using (SqlCommand SQLCommand = new SqlCommand())
                            {
                                SqlCommand withBlock = SQLCommand;
                                withBlock.CommandText = SQL;
                                withBlock.CommandTimeout = CommandTimeout;
                                withBlock.CommandType = CommandType;
                                withBlock.Connection = SQLDBConnection;
                                withBlock.Transaction = SQLTransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                LoadSQLParameters(SQLCommand, Params, ParamNames, null);
                                if (ReturnScalar)
                                {
                                    // ExecuteScalar yields the first column of the first row. It
                                    // gives null when there are no rows and DBNull when that
                                    // column is NULL, and both count as zero records.
                                    ScalarValue = withBlock.ExecuteScalar();
                                    if ((ScalarValue == null) || (Information.IsDBNull(ScalarValue)))
                                    {
                                        RecAffected = 0;
                                    }
                                    else
                                    {
                                        RecAffected = 1;
                                        if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                        {
                                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" + ScalarValue.ToString(), true, true);
                                        }
                                    }
                                }
                                else
                                {
                                    // ExecuteNonQuery returns the rows affected by INSERT, UPDATE
                                    // and DELETE, and -1 for statements that report no count, such
                                    // as SELECT.
                                    RecAffected = withBlock.ExecuteNonQuery();
                                }
                            }
                        }
                        else
                        {
                            using (OleDbCommand OleCommand = new OleDbCommand())
                            {
                                OleDbCommand withBlock = OleCommand;
                                withBlock.CommandText = SQL;
                                withBlock.CommandTimeout = CommandTimeout;
                                withBlock.CommandType = CommandType;
                                withBlock.Connection = OleDBConnection;
                                // The OleDb command takes its transaction from
                                // m_OLETransaction.Peek() only while m_TransNestIndex is zero or
                                // more. At -1 it runs with no transaction. The other two methods
                                // use the OLETransaction property instead.
                                if (m_TransNestIndex >= 0)
                                {
                                    withBlock.Transaction = m_OLETransaction.Peek();
                                }

                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                LoadOleParameters(OleCommand, Params, ParamNames, null);
                                if (ReturnScalar)
                                {
                                    ScalarValue = withBlock.ExecuteScalar();
                                    if ((ScalarValue == null) || (Information.IsDBNull(ScalarValue)))
                                    {
                                        RecAffected = 0;
                                    }
                                    else
                                    {
                                        RecAffected = 1;
                                        if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                        {
                                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" + ScalarValue.ToString(), true, true);
                                        }
                                    }
                                }
                                else
                                {
                                    RecAffected = withBlock.ExecuteNonQuery();
                                }
                            }
                        }

                        if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(Conversions.ToString(RecAffected) + " records affected by command. TransactionNestingLevel=" + Conversions.ToString(TransactionNestingLevel), true, true);
                        }
                    }
                    catch (Exception TempException)
                    {
                        ProjectData.SetProjectError(TempException);
                        string ErrMsg = "";
                        // Same decision logic as in FillDataTable, but there is no table to add
                        // row errors from.
                        if (HandleDataException(TempException, null, ref Retry, RetryTimeOutAt, false, ref ErrMsg, ref SQLErrorNumber, ref SaveDBCorrupt, ref CloseThisTransaction))
                        {
                            if (Retry == false)
                            {
                                if (ErrMsg == "3073")
                                {
                                    SqlDataAdapter SQLAdapter = null;
                                    OleDbDataAdapter OLEAdapter = null;
                                    DisplayDataAdapter(ref SQLAdapter, ref OLEAdapter);
                                }

                                StringBuilder SB = new StringBuilder(512);
                                SB.Append(MELRADEXException.MELRADEX_ExceptionMessage(TempException));
                                SB.Append("\r\n");
                                SB.Append("SQL=");
                                SB.Append(SQL);
                                throw new Exception(SB.ToString(), TempException);
                            }
                        }
                        else
                        {
                            MELRADEXCommonSource.MELRADEX_AssertErrAttach(TempException, "", "");
                            // On this rethrow path the flagged transaction is rolled back and the
                            // flag is cleared, so the finally below does not commit it as well.
                            if (CloseThisTransaction == true)
                            {
                                RollbackTransaction(false);
                                CloseThisTransaction = false;
                            }
                            throw;
                        }
                    }
                    finally
                    {
                        // Any attempt that ends with the flag still set commits the transaction,
                        // including a handled failure that is about to retry. Only the rollback
                        // path clears the flag first, and nothing else resets it between attempts.
                        if (CloseThisTransaction == true)
                        {
                            CommitTransaction(false);
                        }

                        // Closes per attempt, whenever OpenDatabase reported opening through
                        // OpenDB.
                        if (OpenDB)
                        {
                            CloseDB(false);
                        }
                    }
                }
            }
            catch (Exception ee)
            {
                // Only records the exception and rethrows it. Assert information was attached in
                // the inner catch, and only on its rethrow path.
                ProjectData.SetProjectError(ee);
                throw;
            }
            finally
            {
                // The routine marker is popped before the mutex is released, the reverse of the
                // push-then-lock order at the top.
                MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId);
                if (NeedLock)
                {
                    LockAdoNet.ReleaseMutex();
                }
            }

            // Reached only when the loop ends without an exception, meaning the last attempt
            // succeeded.
            return RecAffected;
        }

        /// <summary>
        /// Works like ExecuteCmd, with these differences: it always locks, it always uses
        /// CommandType.Text, and it defaults to a 60 second timeout. It hands the command it built
        /// back through SQLCommand or OleCommand instead of disposing it. Both ref arguments are
        /// set to null at the start, so a command passed in is not reused and a new one is built on
        /// the first attempt. The reuse branches serve only later attempts of the same call. On
        /// success the command is not disposed here, so it stays with the caller.
        /// </summary>
        public int ExecutePreparedCmd(string SQL, [Optional, DefaultParameterValue(null)] ref SqlCommand SQLCommand, [Optional, DefaultParameterValue(null)] ref OleDbCommand OleCommand, [Optional, DefaultParameterValue(60)] int CommandTimeout, [Optional, DefaultParameterValue(null)] object[] Params, [Optional, DefaultParameterValue(null)] string[] ParamNames, [Optional, DefaultParameterValue(null)] ref object ScalarValue, bool ReturnScalar = false)
        {
            int RecAffected = 0;
            int RoutineId = 0;
            bool OpenDB = false;
            bool CloseThisTransaction = false;
            bool Retry = true;
            DateTime RetryTimeOutAt = DateTime.UtcNow.AddMinutes(12);
            bool SaveDBCorrupt = false;
            int SQLErrorNumber = 0;
            try
            {
                // Here the mutex is taken before the routine push, the reverse of the other two
                // methods. Locking is not optional in this method.
                LockAdoNet.WaitOne();
                RoutineId = MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ExecutePreparedCmd", -2);
                SQLCommand = null;
                OleCommand = null;
                while (Retry)
                {
                    try
                    {
                        Retry = false;
                        OpenDatabase("", ref OpenDB, true);

                        if (m_SQLServer)
                        {
                            if (SQLCommand == null)
                            {
                                SQLCommand = new SqlCommand();
                                SqlCommand withBlock = SQLCommand;
                                withBlock.CommandText = SQL;
                                withBlock.CommandTimeout = CommandTimeout;
                                withBlock.CommandType = CommandType.Text;
                                withBlock.Connection = SQLDBConnection;
                                withBlock.Transaction = SQLTransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                LoadSQLParameters(SQLCommand, Params, ParamNames, null);
                            }
                            else
                            {
                                // Reached only on a retry within this call, when the command built
                                // by an earlier attempt was kept. It keeps its text and parameter
                                // set, and its parameter values, connection and transaction are
                                // refreshed. The log marks it with the Prepared prefix.
                                SqlCommand withBlock = SQLCommand;
                                withBlock.Connection = SQLDBConnection;
                                withBlock.Transaction = SQLTransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("Prepared SQL=");
                                    SB.Append(withBlock.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                SetSQLParameterValues(SQLCommand, Params);
                            }

                            // Same scalar rule as ExecuteCmd: a real value gives 1, and null or
                            // DBNull gives 0.
                            if (ReturnScalar)
                            {
                                ScalarValue = SQLCommand.ExecuteScalar();
                                if ((ScalarValue == null) || (Information.IsDBNull(ScalarValue)))
                                {
                                    RecAffected = 0;
                                }
                                else
                                {
                                    RecAffected = 1;
                                    if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" + ScalarValue.ToString(), true, true);
                                    }
                                }
                            }
                            else
                            {
                                RecAffected = SQLCommand.ExecuteNonQuery();
                            }
                        }
                        else
                        {
                            if (OleCommand == null)
                            {
                                OleCommand = new OleDbCommand();
                                OleDbCommand withBlock = OleCommand;
                                withBlock.CommandText = SQL;
                                withBlock.CommandTimeout = CommandTimeout;
                                withBlock.CommandType = CommandType.Text;
                                withBlock.Connection = OleDBConnection;
                                // Unlike ExecuteCmd, this OleDb command takes the OLETransaction
                                // property and does not peek m_OLETransaction.
                                withBlock.Transaction = OLETransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("SQL=");
                                    SB.Append(withBlock.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                LoadOleParameters(OleCommand, Params, ParamNames, null);
                            }
                            else
                            {
                                OleDbCommand withBlock = OleCommand;
                                withBlock.Connection = OleDBConnection;
                                withBlock.Transaction = OLETransaction;
                                if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                {
                                    StringBuilder SB = new StringBuilder(512);
                                    SB.Append("Prepared SQL=");
                                    SB.Append(withBlock.CommandText);
                                    SB.Append(", CommandType=");
                                    SB.Append(withBlock.CommandType.ToString());
                                    MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(SB.ToString(), false, true);
                                }
                                SetOleParameterValues(OleCommand, Params);
                            }

                            if (ReturnScalar)
                            {
                                // Same scalar rule on the OleDb side. ScalarValue keeps whatever
                                // ExecuteScalar returned, including null or DBNull.
                                ScalarValue = OleCommand.ExecuteScalar();
                                if ((ScalarValue == null) || (Information.IsDBNull(ScalarValue)))
                                {
                                    RecAffected = 0;
                                }
                                else
                                {
                                    RecAffected = 1;
                                    if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                                    {
                                        MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg("ScalarValue=" + ScalarValue.ToString(), true, true);
                                    }
                                }
                            }
                            else
                            {
                                RecAffected = OleCommand.ExecuteNonQuery();
                            }
                        }

                        if (MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                        {
                            MELRADEXCommonSource.cMELRADEX.cMELRADEXLog.InsertMsg(Conversions.ToString(RecAffected) + " records affected by command. TransactionNestingLevel=" + Conversions.ToString(TransactionNestingLevel), true, true);
                        }
                    }
                    catch (Exception TempException)
                    {
                        ProjectData.SetProjectError(TempException);
                        string ErrMsg = "";
                        // Same decision logic as ExecuteCmd. A true result with Retry clear ends
                        // in a wrapped exception that carries the SQL text.
                        if (HandleDataException(TempException, null, ref Retry, RetryTimeOutAt, false, ref ErrMsg, ref SQLErrorNumber, ref SaveDBCorrupt, ref CloseThisTransaction))
                        {
                            if (Retry == false)
                            {
                                if (ErrMsg == "3073")
                                {
                                    SqlDataAdapter SQLAdapter = null;
                                    OleDbDataAdapter OLEAdapter = null;
                                    DisplayDataAdapter(ref SQLAdapter, ref OLEAdapter);
                                }

                                StringBuilder SB = new StringBuilder(512);
                                SB.Append(MELRADEXException.MELRADEX_ExceptionMessage(TempException));
                                SB.Append("\r\n");
                                SB.Append("SQL=");
                                SB.Append(SQL);
                                throw new Exception(SB.ToString(), TempException);
                            }

                            // Reached only when a handled failure will retry, because a clear
                            // Retry has already thrown above. For SQL Server with SaveDBCorrupt
                            // raised, the command is discarded so that the next attempt rebuilds
                            // it from SQL. Otherwise the same command object is tried again, and
                            // an OleDb command is always kept.
                            if (SaveDBCorrupt && IsSqlServer)
                            {
                                SQLCommand.Dispose();
                                SQLCommand = null;
                            }
                        }
                        else
                        {
                            MELRADEXCommonSource.MELRADEX_AssertErrAttach(TempException, "", "");
                            // The flagged transaction is rolled back and the flag cleared before
                            // the rethrow, so the finally does not commit it.
                            if (CloseThisTransaction == true)
                            {
                                RollbackTransaction(false);
                                CloseThisTransaction = false;
                            }
                            throw;
                        }
                    }
                    finally
                    {
                        // Commits whenever the flag survives to the end of an attempt, including
                        // before a retry.
                        if (CloseThisTransaction == true)
                        {
                            CommitTransaction(false);
                        }

                        if (OpenDB)
                        {
                            CloseDB(false);
                        }
                    }
                }
            }
            catch (Exception ee)
            {
                ProjectData.SetProjectError(ee);
                throw;
            }
            finally
            {
                // Released before the pop, the reverse of the acquire order at the top of this
                // method.
                LockAdoNet.ReleaseMutex();
                MELRADEXCommonSource.cMELRADEX.MELRADEX_RoutinePop(RoutineId);
            }

            // The return value follows the same rules as ExecuteCmd. The command built for the
            // last attempt stays in the ref argument for the caller.
            return RecAffected;
        }
    }
}
