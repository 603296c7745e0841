/*
 * Fills DataTables from a SQL Server or OLE DB database and writes their changes back through data
 * adapters, taking the provider branch from IsSqlServer. DataAdapterInit creates or rebinds an
 * adapter and can generate its write commands through SaveGeneratedCommands. SetConnection binds
 * all four adapter commands to an open connection, and DataAdapterFill and DataAdapterUpdate call
 * it before Fill or Update. DataAdapterUpdate retries failed passes as HandleDataException
 * directs, which may roll back, reconnect or sleep, until a five-minute deadline. The init, fill,
 * update and enlist methods hold the LockAdoNet mutex throughout, so only one thread runs them at
 * a time.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DorleTra;
using System.Runtime.InteropServices;
using System.Transactions;

namespace SyviRel
#nullable disable
{
	using static MELRADEXCommonSource;

	public partial class MELRADEXAdoNet : IDisposable
	{
		/// <summary>
		/// Readies an adapter for Tbl on the current connection, touching only the adapter that
		/// matches IsSqlServer. An adapter that is null or has no select command is replaced by one
		/// built from SelectStmt. An existing adapter only has its connection reassigned. BuildCmds
		/// asks for insert, update and delete commands, and LoadSchema copies the table's schema
		/// into Tbl. The adapters are passed by ref so that a newly created one reaches the caller.
		/// </summary>
		public void DataAdapterInit(DataTable Tbl, bool BuildCmds, [Optional, DefaultParameterValue(null)] ref SqlDataAdapter daSQL, [Optional, DefaultParameterValue(null)] ref OleDbDataAdapter daOle, bool LoadSchema = false, string SelectStmt = "")
		{
			int RoutineId = 0;
			bool CloseConnection = false;

			try
			{
				// Taken first and released in the finally block. Because it is a Mutex, the owning
				// thread may take it again, which happens when SetConnection calls back into this
				// method during a fill or update.
				LockAdoNet.WaitOne();
				RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.DataAdapterInit " + Tbl.TableName, -2);

				// An empty connection string leads to SaveConnectionInfo being called with empty
				// arguments before the database is opened.
				if (Strings.Len(DBConnString) == 0)
				{
					SaveConnectionInfo("", "", "");
				}
				// If OpenDatabase sets CloseConnection to true, the finally block calls CloseDB,
				// so the database is closed again before the method returns.
				OpenDatabase("", ref CloseConnection, true);

				if (Strings.Len(SelectStmt) == 0)
				{
					// Example: a table named Orders gives "Select * from Orders". The name is
					// inserted as it stands, without brackets.
					SelectStmt = "Select * from " + Tbl.TableName;
				}

				if (IsSqlServer)
				{
					if ((daSQL is null) || (daSQL.SelectCommand is null))
					{
                        // A leftover adapter without a select command is disposed before the ref
                        // variable is overwritten.
                        daSQL?.Dispose();
                        daSQL = new SqlDataAdapter(SelectStmt, SQLDBConnection);
                    }
					else
					{
						daSQL.SelectCommand.Connection = SQLDBConnection;
					}

					// The close-and-reopen step is skipped while m_TransactionThreadId is nonzero,
					// leaving the connection as it is. The OLE DB branch has no such step.
					if (m_TransactionThreadId == 0)
					{
						daSQL.SelectCommand.Connection.Close();
						daSQL.SelectCommand.Connection.Open();
					}
					if (BuildCmds)
					{
						// Commands are generated only while the adapter still has no update
						// command, so an adapter that already has them keeps its existing set.
						SaveGeneratedCommands(daSQL);
					}
					if (LoadSchema)
					{
						// SchemaType.Mapped applies the adapter's table and column mappings while
						// adding columns and key information to Tbl.
						daSQL.FillSchema(Tbl, SchemaType.Mapped);
					}
				}
				else
				{
					if ((daOle is null) || (daOle.SelectCommand is null))
					{
                        daOle?.Dispose();
                        daOle = new OleDbDataAdapter(SelectStmt, OleDBConnection);
					}
					else
					{
						daOle.SelectCommand.Connection = OleDBConnection;
					}
					if (BuildCmds)
					{
						SaveGeneratedCommands(null, daOle);
					}
					if (LoadSchema)
					{
						daOle.FillSchema(Tbl, SchemaType.Mapped);
						cMELRADEX.cMELRADEXLog.InsertMsg("Schema loaded for " + Tbl.TableName, true, true);
					}
				}
			}
			catch (Exception ex)
			{
				// Records the error for the Visual Basic runtime and rethrows it unchanged. The
				// finally block still pops the routine and releases the mutex.
				ProjectData.SetProjectError(ex);
				throw;
			}
			finally
			{
				if (CloseConnection)
				{
					CloseDB(false);
				}
				cMELRADEX.MELRADEX_RoutinePop(RoutineId);
				LockAdoNet.ReleaseMutex();
			}
		}

		/// <summary>
		/// Loads rows into Tbl and reports their count through RecordsLoaded. Without Append, Tbl
		/// is emptied first and the constraints of Tables are switched off for the reload. With
		/// Append, fetched rows are merged, and rows whose primary key already exists are
		/// refreshed. Tables may be null when there is no DataSet whose constraints need guarding.
		/// </summary>
		public void DataAdapterFill(DataTable Tbl, DataSet Tables, [Optional, DefaultParameterValue(null)] SqlDataAdapter daSQL, [Optional, DefaultParameterValue(null)] OleDbDataAdapter daOle, [Optional, DefaultParameterValue(false)] bool Append, [Optional, DefaultParameterValue(0)] ref int RecordsLoaded)
		{
			int RoutineId = 0;
			bool PreviousEnforceConstraints = false;

			try
			{
				LockAdoNet.WaitOne();
				RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.DataAdapterFill " + Tbl.TableName, -2);

				if (Tables != null)
				{
					// The prior setting is saved before anything can fail, so the finally block
					// can restore it even when Fill throws.
					PreviousEnforceConstraints = Tables.EnforceConstraints;
				}
				// Reset at once, so a failing fill leaves the caller with zero rather than an
				// older count.
				RecordsLoaded = 0;
				if (!Append)
				{
					if (Tables != null)
					{
						// Switched off so that emptying and refilling Tbl does not break relations
						// or keys with other tables of the DataSet partway through.
						Tables.EnforceConstraints = false;
					}
					Tbl.Clear();
					cMELRADEX.cMELRADEXLog.InsertMsg(Tbl.TableName + " cleared of all records. ", true, true);
				}

				// Creates the adapter if needed and binds it to an open connection. True means
				// SetConnection opened the database itself, so it is closed below after the fill.
				bool CloseConnection = SetConnection(Tbl, ref daSQL, ref daOle);

				if (IsSqlServer)
				{
					// The select command must carry the connection's pending local transaction,
					// because SqlClient refuses to run a command that lacks it. A null
					// SQLTransaction runs the fill outside any transaction.
					daSQL.SelectCommand.Transaction = SQLTransaction;
					// Fill returns the number of rows added or refreshed in Tbl.
					RecordsLoaded = daSQL.Fill(Tbl);
				}
				else
				{
					daOle.SelectCommand.Transaction = OLETransaction;
					RecordsLoaded = daOle.Fill(Tbl);
				}
				if (cMELRADEX.cMELRADEXLog.LogIsActive)
                {
					cMELRADEX.cMELRADEXLog.InsertMsg(Conversions.ToString(RecordsLoaded) + " records added or replaced. TransactionNestingLevel=" + Conversions.ToString(TransactionNestingLevel), true, true);
				}
				if (CloseConnection)
				{
					CloseDB(false);
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				throw;
			}
            finally
			{
				if (Tables != null)
				{
					// Restored whether the fill succeeded or threw, so the DataSet never stays
					// with constraints off.
					Tables.EnforceConstraints = PreviousEnforceConstraints;
				}
				cMELRADEX.MELRADEX_RoutinePop(RoutineId);
				LockAdoNet.ReleaseMutex();
			}
		}

		/// <summary>
		/// Makes the adapter for the current provider usable. It creates the adapter through
		/// DataAdapterInit when it is null, opens the database when the connection is missing or
		/// not open, and binds the select command and any write commands to that connection. It
		/// returns true only when it opened the database itself, which tells the caller to close it
		/// afterwards.
		/// </summary>
		private bool SetConnection(DataTable Tbl, ref SqlDataAdapter SQLAdapter, ref OleDbDataAdapter OleAdapter)
		{
			bool CloseConnection = false;

			try
			{
				// Timeouts below 120 seconds are raised to 120, while longer ones are kept.
				// Example: a command with a 30-second timeout becomes 120, and a generated one set
				// to 600 stays 600.
				int QueryTimeout = 120;

				if (IsSqlServer)
				{
					// A missing adapter is created through DataAdapterInit. Commands are built
					// for both providers. The OLE DB path passes true as well.
					if (SQLAdapter is null)
					{
						DataAdapterInit(Tbl, true, ref SQLAdapter, ref OleAdapter);
					}

					// A null connection is treated the same as a closed one. OpenDatabase's
					// outputs are not used here, so throwaway variables are passed for them.
					if ((SQLDBConnection is null) || (SQLDBConnection.State != ConnectionState.Open))
					{
						string Kludge = "";
						bool Kludge2 = false;
						OpenDatabase(Kludge, ref Kludge2, true);
						CloseConnection = true;
					}
					// Reassigned on every call, since OpenDatabase may have placed a new
					// connection object in SQLDBConnection.
					SQLAdapter.SelectCommand.Connection = SQLDBConnection;
					// Write commands are optional. An adapter set up without BuildCmds has none,
					// and only its select command is rebound.
					if (SQLAdapter.UpdateCommand is not null)
					{
						SQLAdapter.UpdateCommand.Connection = SQLDBConnection;
						if (SQLAdapter.UpdateCommand.CommandTimeout < QueryTimeout)
						{
							SQLAdapter.UpdateCommand.CommandTimeout = QueryTimeout;
						}
					}
					if (SQLAdapter.InsertCommand is not null)
					{
						SQLAdapter.InsertCommand.Connection = SQLDBConnection;
						if (SQLAdapter.InsertCommand.CommandTimeout < QueryTimeout)
						{
							SQLAdapter.InsertCommand.CommandTimeout = QueryTimeout;
						}
					}
					if (SQLAdapter.DeleteCommand is not null)
					{
						SQLAdapter.DeleteCommand.Connection = SQLDBConnection;
						if (SQLAdapter.DeleteCommand.CommandTimeout < QueryTimeout)
						{
							SQLAdapter.DeleteCommand.CommandTimeout = QueryTimeout;
						}
					}
				}
				else
				{
					// The OLE DB branch mirrors the SQL Server one, using OleDBConnection and OLE
					// DB commands.
					if (OleAdapter is null)
					{
						DataAdapterInit(Tbl, true, ref SQLAdapter, ref OleAdapter);
					}

					if ((OleDBConnection is null) || (OleDBConnection.State != ConnectionState.Open))
					{
						string Kludge = "";
						bool Kludge2 = false;
						OpenDatabase(Kludge, ref Kludge2, true);
						CloseConnection = true;
					}
					OleAdapter.SelectCommand.Connection = OleDBConnection;
					if (OleAdapter.UpdateCommand is not null)
					{
						OleAdapter.UpdateCommand.Connection = OleDBConnection;
						if (OleAdapter.UpdateCommand.CommandTimeout < QueryTimeout)
						{
							OleAdapter.UpdateCommand.CommandTimeout = QueryTimeout;
						}
					}
					if (OleAdapter.InsertCommand is not null)
					{
						OleAdapter.InsertCommand.Connection = OleDBConnection;
						if (OleAdapter.InsertCommand.CommandTimeout < QueryTimeout)
						{
							OleAdapter.InsertCommand.CommandTimeout = QueryTimeout;
						}
					}
					if (OleAdapter.DeleteCommand is not null)
					{
						OleAdapter.DeleteCommand.Connection = OleDBConnection;
						if (OleAdapter.DeleteCommand.CommandTimeout < QueryTimeout)
						{
							OleAdapter.DeleteCommand.CommandTimeout = QueryTimeout;
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				throw;
			}
			return CloseConnection;
		}

        /// <summary>
        /// Writes the pending changes of Tbl to the database and returns the number of rows
        /// affected. A table with no changes returns 0 at once, without taking the mutex. Otherwise
        /// Update runs in a loop. Each pass rebinds the adapter, may open its own transaction, and
        /// on failure asks HandleDataException whether to try again before RetryEndTime.
        /// </summary>
        public int DataAdapterUpdate(DataTable Tbl, SqlDataAdapter daSQL = null, OleDbDataAdapter daOle = null)
		{
			int RecordsUpdated = 0;
			bool CloseConnection = false;
			bool TransactionStarted = false;
			bool PreparedRetry = false;
			bool RetryNeeded = true;
			// Set once per call, so every retry shares the same five-minute deadline. Using UTC
			// keeps local clock changes from moving it.
			DateTime RetryEndTime = DateTime.UtcNow.AddMinutes(5.0);
			int RoutineId = 0;

			int NativeError = 0;

			// GetChanges returns null when no row is added, modified or deleted. This copy serves
			// only as the check, because Update still runs on Tbl itself.
			DataTable ChangeTbl = Tbl.GetChanges();

			if (ChangeTbl is null || ChangeTbl.Rows.Count == 0)
			{
				return RecordsUpdated;
			}

			try
			{
				LockAdoNet.WaitOne();
				RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.DataAdapterUpdate " + Tbl.TableName, -2);
				while (RetryNeeded)
				{
					try
					{
						// Cleared at the start of each pass. Only HandleDataException sets it
						// again, so a pass that succeeds ends the loop.
						RetryNeeded = false;
						CloseConnection = SetConnection(Tbl, ref daSQL, ref daOle);

						AllowSQLPrepares = false;
						// A transaction is opened here only when PreparedRetry is false, no
						// transaction is active yet, and the SQL adapter is either absent or sends
						// one row per batch.
						if (!PreparedRetry && !TransactionActive)
						{
							if (daSQL is null || daSQL.UpdateBatchSize == 1)
							{
								if (daSQL is null || !AllowSQLPrepares)
								{
									BeginTransaction(System.Transactions.IsolationLevel.Unspecified, -1);
									// Marks that this call owns the transaction. Only a
									// transaction it owns is committed in the finally block or
									// rolled back after an error.
									TransactionStarted = true;
								}
							}
						}

						if (IsSqlServer)
						{
							var cmd = daSQL;
							// All three write commands are used without null checks, so the
							// adapter is expected to have them, as SaveGeneratedCommands produces.
							cmd.InsertCommand.Transaction = SQLTransaction;
							cmd.UpdateCommand.Transaction = SQLTransaction;
							cmd.DeleteCommand.Transaction = SQLTransaction;
							// Update sends every added, modified and deleted row of Tbl and
							// accepts each row that succeeds. A retry therefore resends only the
							// rows still pending.
							RecordsUpdated = cmd.Update(Tbl);
						}
						else
						{
							var cmd = daOle;
							cmd.InsertCommand.Transaction = OLETransaction;
							cmd.UpdateCommand.Transaction = OLETransaction;
							cmd.DeleteCommand.Transaction = OLETransaction;
							RecordsUpdated = cmd.Update(Tbl);
						}
						if (cMELRADEX.cMELRADEXLog.LogIsActive)
						{
							cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("{0} rows updated in {1}. TransactionNestingLevel={2}", RecordsUpdated, Tbl.TableName, TransactionNestingLevel), true, true);
						}
					}
					catch (Exception ex)
					{
						ProjectData.SetProjectError(ex);
						string SQLState = "";
						// Returns true for an exception type it recognizes. Through its ref
						// arguments it reports whether to retry, along with the SQL state and
						// native error. It may also roll back the transaction and clear
						// TransactionStarted.
						if (HandleDataException(ex, Tbl, ref RetryNeeded, RetryEndTime, false, ref SQLState, ref NativeError, ref PreparedRetry, ref TransactionStarted))
						{
							// For SQL state 3073 the adapter state is displayed, and the error is
							// then rethrown even if a retry was set.
							if (Operators.CompareString(SQLState, "3073", false) == 0)
							{
								SqlDataAdapter loc = null;
								OleDbDataAdapter loc2 = null;

								DisplayDataAdapter(ref loc, ref loc2);
								throw;
							}

							if (!RetryNeeded)
							// Report Exceptions to Log and abort
							{
								throw;
							}
							else if ((PreparedRetry) && IsSqlServer)
							{
								var cmd = daSQL;
								SqlCommand CmdClone = CloneSQLCommand(cmd.InsertCommand);

								cmd.InsertCommand.Dispose();
								cmd.InsertCommand = CmdClone;

								CmdClone = CloneSQLCommand(cmd.UpdateCommand);
								cmd.UpdateCommand.Dispose();
								cmd.UpdateCommand = CmdClone;

								CmdClone = CloneSQLCommand(cmd.DeleteCommand);
								cmd.DeleteCommand.Dispose();
								cmd.DeleteCommand = CmdClone;
							}
						}
						else
						{
							// An exception of a type HandleDataException does not recognize is
							// reported and rethrown without retry. Before that, any transaction
							// this call opened is rolled back.
							MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex);
							if (TransactionStarted)
							// Since Update failed, abandon everything and retry
							{
								RollbackTransaction(false);
								TransactionStarted = false;
							}

							// Report unhandled Exceptions to Log and abort
							if (Operators.CompareString(SQLState, "3073", false) == 0)
							{
								SqlDataAdapter loc = null;
								OleDbDataAdapter loc2 = null;

								DisplayDataAdapter(ref loc, ref loc2);
							}

							throw;
						}
						// Reached only when a retry is due. The error state is cleared and the
						// loop runs another pass.
						ProjectData.ClearProjectError();
					}
					finally
					{
						// A transaction this call opened is committed here unless it was rolled
						// back after a failure. After a rollback inside HandleDataException,
						// TransactionStarted is already false, so nothing is committed twice.
						if (TransactionStarted)
						{
							CommitTransaction(false);
						}

						// The write commands are rebound to whatever transaction is current now,
						// which after a commit or rollback may no longer be the one used during
						// the pass.
						if (IsSqlServer)
						{
							daSQL.InsertCommand.Transaction = SQLTransaction;
							daSQL.UpdateCommand.Transaction = SQLTransaction;
							daSQL.DeleteCommand.Transaction = SQLTransaction;
						}
						else
						{
							daOle.InsertCommand.Transaction = OLETransaction;
							daOle.UpdateCommand.Transaction = OLETransaction;
							daOle.DeleteCommand.Transaction = OLETransaction;
						}
						// The database is closed after each pass in which SetConnection opened it,
						// so the next pass opens it again through SetConnection.
						if (CloseConnection)
						{
							CloseDB(false);
						}
					}
				} // End While
			}
			catch (Exception ex1)
			{
				ProjectData.SetProjectError(ex1);
				throw;
			}
			finally
			{
				// Runs once after the last pass, whether the update succeeded or threw.
				cMELRADEX.MELRADEX_RoutinePop(RoutineId);
				LockAdoNet.ReleaseMutex();
			}

			return RecordsUpdated;
		}

		/// <summary>
		/// Generates insert, update and delete commands with a command builder, but only while the
		/// adapter has no update command, so repeated calls keep the first set. Each command is
		/// cloned, so the adapter holds copies apart from the builder, which is disposed at the end
		/// of the using block. Each clone gets a 600-second timeout. An InvalidOperationException
		/// is retried after a one-second sleep, for at most eleven attempts, while any other
		/// exception is rethrown at once.
		/// </summary>
		private void SaveGeneratedCommands(SqlDataAdapter SQLAdapter = null, OleDbDataAdapter OleAdapter = null, DataTable Table = null)
		{
			int RetryCount = 0;
			while (true)
			{
				try
				{
					if (IsSqlServer)
					{
						var cmd = SQLAdapter;
						if (cmd.UpdateCommand is null)
						{
							using (SqlCommandBuilder cb = new SqlCommandBuilder(SQLAdapter))
							{
								// Square brackets quote table and column names, so names
								// containing spaces or reserved words still work in the generated
								// SQL.
								cb.QuotePrefix = "[";
								cb.QuoteSuffix = "]";
								// SetAllValues makes the update command set every column, not only
								// the columns whose values changed.
								cb.SetAllValues = true;
								// Called before the first Get call, which makes the builder read
								// the table's schema through the adapter's select command.
								CommitTransaction(true);
								// Passing true names the parameters after their columns where
								// possible, rather than by position.
								cmd.InsertCommand = CloneSQLCommand(cb.GetInsertCommand(true));
								cmd.InsertCommand.CommandTimeout = 600;
								cmd.UpdateCommand = CloneSQLCommand(cb.GetUpdateCommand(true));
								cmd.UpdateCommand.CommandTimeout = 600;
								cmd.DeleteCommand = CloneSQLCommand(cb.GetDeleteCommand(true));
								cmd.DeleteCommand.CommandTimeout = 600;
							}

							// When a Table is given, Original-version parameters of the update and
							// delete commands whose source column is not a primary key column are
							// removed. The loops walk from last to first so that RemoveAt does not
							// shift indexes still to be visited. Example: with key Id and a column
							// Name, the original-value parameter for Name goes, and the one for Id
							// stays.
							if (Table is not null)
							{
								if (Table.PrimaryKey is not null)
								{
									for (int Pos = cmd.UpdateCommand.Parameters.Count - 1; Pos >= 0; Pos += -1)
									{
										SqlParameter Par = cmd.UpdateCommand.Parameters[Pos];
										if (Par.SourceVersion == DataRowVersion.Original)
										{
											bool FoundNdx = false;
											foreach (DataColumn Column in Table.PrimaryKey)
											{
												// Column names are compared case-sensitively, using
												// binary comparison.
												if (Operators.CompareString(Column.ColumnName, Par.SourceColumn, false) == 0)
												{
													FoundNdx = true;
													break;
												}
											}
											if (!FoundNdx)
											{
												Strings.Replace(cmd.UpdateCommand.CommandText, Par.ParameterName + ",", "", 1, -1, CompareMethod.Binary);
												Strings.Replace(cmd.UpdateCommand.CommandText, "," + Par.ParameterName, "", 1, -1, CompareMethod.Binary);
												cmd.UpdateCommand.Parameters.RemoveAt(Pos);
											}
										}
									}
                                    for (int Pos = cmd.DeleteCommand.Parameters.Count - 1; Pos >= 0; Pos += -1)
                                    {
                                        SqlParameter Par = cmd.DeleteCommand.Parameters[Pos];
                                        if (Par.SourceVersion == DataRowVersion.Original)
                                        {
                                            bool FoundNdx = false;
                                            foreach (DataColumn Column in Table.PrimaryKey)
                                            {
                                                if (Operators.CompareString(Column.ColumnName, Par.SourceColumn, false) == 0)
                                                {
                                                    FoundNdx = true;
                                                    break;
                                                }
                                            }
                                            if (!FoundNdx)
                                            {
                                                Strings.Replace(cmd.DeleteCommand.CommandText, Par.ParameterName + ",", "", 1, -1, CompareMethod.Binary);
                                                Strings.Replace(cmd.DeleteCommand.CommandText, "," + Par.ParameterName, "", 1, -1, CompareMethod.Binary);
                                                cmd.DeleteCommand.Parameters.RemoveAt(Pos);
                                            }
                                        }
                                    }
                                }
                            }
                        }
					}
					else // OleDB
					{
						var cmd = OleAdapter;
						if (cmd.UpdateCommand is null)
						{
							using (OleDbCommandBuilder cb = new OleDbCommandBuilder(OleAdapter))
							{
								cb.QuotePrefix = "[";
								cb.QuoteSuffix = "]";
								cb.SetAllValues = true;
								CommitTransaction(true);
								cmd.InsertCommand = CloneOleCommand(cb.GetInsertCommand(true));
								cmd.InsertCommand.CommandTimeout = 600;
								cmd.UpdateCommand = CloneOleCommand(cb.GetUpdateCommand(true));
								cmd.UpdateCommand.CommandTimeout = 600;
								cmd.DeleteCommand = CloneOleCommand(cb.GetDeleteCommand(true));
								cmd.DeleteCommand.CommandTimeout = 600;
							}
						}
					}

					// Success!
					break;
				}
				catch (System.InvalidOperationException InvalidEx)
				{
					ProjectData.SetProjectError(InvalidEx);
					// Builder loses patience if another change happens.
					if (RetryCount >= 10)
					{
						throw;
					}
					// Failures 1 to 10 each cost a one-second wait. RetryCount then reaches 10, so
					// the eleventh failure is rethrown.
					cMELRADEX.MELRADEX_Sleep(1000, false);
					RetryCount += 1;
					ProjectData.ClearProjectError();
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					throw;
				}
			} // Retry Loop
		}

		/// <summary>
		/// Copies each column of SourceTable from SourceRow into the same-named column of DestRow.
		/// DestRow must have every such column, or the indexer throws and the error is reported and
		/// rethrown. SourceRow is read in its current version, so a deleted source row throws.
		/// </summary>
		public static void CopyDataRow(DataTable SourceTable, DataRow SourceRow, DataRow DestRow)
		{
			try
			{
				foreach (DataColumn Col in SourceTable.Columns)
				{
					DestRow[Col.ColumnName] = SourceRow[Col];
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
		}

		/// <summary>
		/// Appends a new DestTable row for each source row not marked deleted, copying values by
		/// column name as CopyDataRow does. The new rows are in the Added state. Rows copied before
		/// a failure stay in DestTable.
		/// </summary>
		public static void CopyDataTable(DataTable SourceTable, DataTable DestTable)
		{
			try
			{
				foreach (DataRow SourceRow in SourceTable.Rows)
				{
					// Deleted rows are skipped because their current values cannot be read.
					if (SourceRow.RowState != DataRowState.Deleted)
					{
						DataRow DestRow = DestTable.NewRow();
						foreach (DataColumn Col in SourceTable.Columns)
						{
							DestRow[Col.ColumnName] = SourceRow[Col];
						}
						DestTable.Rows.Add(DestRow);
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex);
				throw;
			}
		}

		/// <summary>
		/// Short overload for callers that need none of the outputs. It passes false for
		/// IgnorePrimaryKeyErrors and discards the SQL state, native error and both flags.
		/// </summary>
		public bool HandleDataException(Exception ex, ref bool RetryNeeded, DataTable Tbl, DateTime RetryEndTime)
		{
			string Kludge1 = "";
			int Kludge2 = 0;
			bool Kludge = false;
			bool Kludge3 = false;
			return HandleDataException(ex, Tbl, ref RetryNeeded, RetryEndTime, false, ref Kludge1, ref Kludge2, ref Kludge, ref Kludge3);
		}

		/// <summary>
		/// Overload that omits the SQL state and native error outputs but keeps the retry and
		/// transaction flags.
		/// </summary>
		public bool HandleDataException(Exception ex, DataTable Tbl, ref bool RetryNeeded, DateTime RetryEndTime, bool IgnorePrimaryKeyErrors, [Optional, DefaultParameterValue(false)] ref bool PreparedRetry, [Optional, DefaultParameterValue(false)] ref bool TransactionStarted)
		{
			string Kludge1 = "";
			int Kludge2 = 0;
			return HandleDataException(ex, Tbl, ref RetryNeeded, RetryEndTime, IgnorePrimaryKeyErrors, ref Kludge1, ref Kludge2, ref PreparedRetry, ref TransactionStarted);
		}

		/// <summary>
		/// Classifies an exception from a data operation, logs it and prepares any retry. It
		/// returns true for DBConcurrencyException, SqlException and OleDbException and false
		/// otherwise. The types are compared exactly, so subclasses count as unrecognized.
		/// RetryNeeded, PreparedRetry, SQLState and NativeError are reset first, and RetryNeeded
		/// becomes true only while the UTC time is before RetryEndTime.
		/// </summary>
		public bool HandleDataException(Exception ex, DataTable Tbl, ref bool RetryNeeded, DateTime RetryEndTime, bool IgnorePrimaryKeyErrors, ref string SQLState, ref int NativeError,
		[Optional, DefaultParameterValue(false)] ref bool PreparedRetry, [Optional, DefaultParameterValue(false)] ref bool TransactionStarted)
		{
			bool PrimaryKeyError = false;
			string ExMessage = "";

			int RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.HandleDataException", -2);
			RetryNeeded = false;

			bool ExceptionHandled = false;
			PreparedRetry = false;
			SQLState = "";
			NativeError = 0;

			if (ex.GetType() == typeof(DBConcurrencyException))
			{
				ExceptionHandled = true;
				DBConcurrencyException CEx = (DBConcurrencyException)ex;

				if (cMELRADEX.cMELRADEXLog.LogIsActive)
				{
					cMELRADEX.cMELRADEXLog.InsertMsg("DBConcurrencyException " + MELRADEXException.MELRADEX_ExceptionMessage(CEx), true, true);
					cMELRADEX.cMELRADEXLog.InsertMsg(DisplayErrorRows(Tbl), true, true);
				}
				// A failed deleted row is given up. AcceptChanges on a deleted row drops it from
				// Tbl, so a retry no longer sends it. A retry is then asked for while the deadline
				// has not passed.
				if (CEx.Row.RowState == DataRowState.Deleted)
				{
					// This happens sometimes when a DBConcurrencyException occurs during a Batch Update.
					// It is an error in the .NET framework where the command builder does not regenerate
					// Delete UPDATE statements with the correct number of parameters. It only provides 2.
					// Plus, I don't understand the reasoning for the missing selection criteria parameter.
					// http://msdn.microsoft.com/en-us/library/xdb8dzyz.aspx
					CEx.Row.AcceptChanges();
					CEx.Row.ClearErrors();
					try
					{
						Tbl.Rows.Remove(CEx.Row);
					}
					catch (Exception ex2)
					{
						ProjectData.SetProjectError(ex2);
						MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex2, "Failed to remove row from table. ");
						ProjectData.ClearProjectError();
					}
					RetryNeeded = DateTime.Compare(DateTime.UtcNow, RetryEndTime) < 0;
				}
				else
				{
					// Problem: We don't what record or where the records are that caused this issue.
					// Solution: Either abandon the whole thing or hope the rows are with the dataset
					// Display the row info for us to follow
					CEx.Row.RejectChanges();
					CEx.Row.ClearErrors();
				}
				// An update that is not retried is abandoned whole, as after the errors below.
				if (TransactionStarted && !RetryNeeded)
				{
					RollbackTransaction(false);
					TransactionStarted = false;
				}
			}
			else if (ex.GetType() == typeof(SqlException))
			{
				ExceptionHandled = true;
				SqlException SqlEx = (SqlException)ex;
				// DisplayDataException fills SQLState and NativeError from the exception and
				// returns the text used in the severe-error message further down.
				ExMessage = DisplayDataException(SqlEx, ref SQLState, ref NativeError);

				if (cMELRADEX.cMELRADEXLog.LogIsActive && Tbl is not null)
				{
					cMELRADEX.cMELRADEXLog.InsertMsg(DisplayErrorRows(Tbl), true, true);
				}

				if (TransactionStarted)
				// Since Update failed, abandon everything and retry
				{
					RollbackTransaction(false);
					TransactionStarted = false;
				}

				// Handle CRITICAL DATABASE errors.
				if (SqlEx.Class >= 20)
				{
					// Severity class 20 or higher sets the PrimaryKeyError flag, which sends the
					// error to the severe-error report at the end.
					PrimaryKeyError = true;
				}

                // With IgnorePrimaryKeyErrors, an added row whose error text contains "PRIMARY
                // KEY" is turned into a modified row. AcceptChanges makes it unchanged and
                // SetModified then marks it modified, so a retry sends an update for the existing
                // key instead of a second insert.
                if (IgnorePrimaryKeyErrors && Tbl is not null)
                {
                    var rowErrors = Tbl.GetErrors();
                    var primaryKeyError = false;
                    foreach (var row in rowErrors)
                    {
                        if (row.RowState == DataRowState.Added && row.RowError.Contains("PRIMARY KEY"))
                        {
                            cMELRADEX.cMELRADEXLog.InsertMsg("Record altered from Add to Modified due to Primary Key error. ", true, true);
                            primaryKeyError = true;
                            row.ClearErrors();
                            row.AcceptChanges();
                            row.SetModified();
                        }
                    }
                    if (primaryKeyError)
                    {
                        RetryNeeded = DateTime.Compare(DateTime.UtcNow, RetryEndTime) < 0;
                    }
                }

                // Handle Connection Problems
                if (NativeError == -2 && (SqlEx.Class == 11))
                {
                    // A reconnect and retry happen only before the deadline and while
                    // TransactionNestingLevel is zero. Otherwise RetryNeeded stays false and the
                    // caller rethrows.
                    if (DateTime.Compare(DateTime.UtcNow, RetryEndTime) < 0 && TransactionNestingLevel == 0)
                    {
                        CloseDB(false);
                        // Sleeps for a randomized interval between the given bounds before the
                        // database is reopened.
                        cMELRADEX.MELRADEX_SleepRandom(500, 4000, false);
                        string Kludge = "";
                        bool Kludge2 = false;
                        OpenDatabase(Kludge, ref Kludge2, true);
                        RetryNeeded = true;
                    }
                }
                else if (NativeError == 1205) // SQL Deadlock Message 1205
                {
                    if (DateTime.Compare(DateTime.UtcNow, RetryEndTime) < 0 && (TransactionNestingLevel == 0))
                    {
                        // No reconnect is made for this error. A shorter randomized pause comes
                        // before the retry, under the same deadline and nesting check.
                        cMELRADEX.MELRADEX_SleepRandom(250, 1000, false);
                        RetryNeeded = true;
                    }
                }
                else if (Versioned.IsNumeric(SQLState)) // Reject Data Errors
                {
                    switch (Conversions.ToInteger(SQLState))
                    {
                        case 3043:
                        case 3046:
                        case 3158:
                        case 3164:
                        // This pattern case covers 3186, 3187 and 3188 together.
                        case var @case when 3186 <= @case && @case <= 3188:
                        case 3197:
                        case 3202:
                        case 3218:
                        case 3260:
                        case 3624:
                        case 3709:
                        case -2147217864:
                        case 1001:
                        case 51:
                        case 52:
                            CloseDB(false);
                            cMELRADEX.MELRADEX_SleepRandom(500, 4000, false);
                            string Kludge3 = "";
                            bool Kludge4 = false;
                            OpenDatabase(Kludge3, ref Kludge4, true);
                            RetryNeeded = DateTime.Compare(DateTime.UtcNow, RetryEndTime) < 0;
                            break;
                    }
                }
            }
            else if (ex.GetType() == typeof(OleDbException))
            {
                ExceptionHandled = true;
                OleDbException SqlEx = (OleDbException)ex;

                ExMessage = DisplayDataException(SqlEx, ref SQLState, ref NativeError);

                if (cMELRADEX.cMELRADEXLog.LogIsActive && Tbl is not null)
                {
                    cMELRADEX.cMELRADEXLog.InsertMsg(DisplayErrorRows(Tbl), true, true);
                }
                if (TransactionStarted)
                // Since Update failed, abandon everything and retry
                {
                    RollbackTransaction(false);
                    TransactionStarted = false;
                }

                // http://msdn.microsoft.com/en-us/library/0d0hy655.aspx
                // Exception.Message [Microsoft][ODBC SQL Server Driver][SQL Server]Violation of PRIMARY KEY constraint 'PK_Types'. Cannot insert duplicate key in object 'Types'.The statement has been terminated.
                // Exception.ErrorCode -2147217873 == System.Data.OleDb.OleDbException
                // Exception.Type (unhandled) SqlState = "23000"
                // Exception.Type (unhandled) NativeError = 2627

                if (Versioned.IsNumeric(SQLState))
                {
                    // Unlike the SqlException branch, 3045 is added to the reconnect list, 3043
                    // only flags a severe error without a retry, and 3052 commits before
                    // reconnecting.
                    switch (Conversions.ToInteger(SQLState))
                    {
                        case 3043:
                            {
                                PrimaryKeyError = true;
                                break;
                            }
                        case 3045:
                        case 3046:
                        case 3158:
                        case 3164:
                        case var @case when 3186 <= @case && @case <= 3188:
                        case 3197:
                        case 3202:
                        case 3218:
                        case 3260:
                        case 3624:
                        case 3709:
                        case -2147217864:
                        case 1001:
                        case 51:
                        case 52:
                            {
                                CloseDB(false);
                                cMELRADEX.MELRADEX_SleepRandom(500, 4000, false);
                                string UnusedKludge4 = "";
                                bool UnusedKludge5 = false;
                                OpenDatabase(UnusedKludge4, ref UnusedKludge5, true);
                                RetryNeeded = DateTime.Compare(DateTime.UtcNow, RetryEndTime) < 0;
                                break;
                            }
                        case 3052:
                            {
                                if (Conversions.ToInteger(SQLState) == 3052)
                                {
                                    // Commits with the argument true before the database is closed
                                    // and reopened.
                                    CommitTransaction(true);
                                }
                                CloseDB(false);
                                cMELRADEX.MELRADEX_SleepRandom(500, 4000, false);
                                string UnusedKludge6 = "";
                                bool UnusedKludge7 = false;
                                OpenDatabase(UnusedKludge6, ref UnusedKludge7, true);
                                RetryNeeded = DateTime.Compare(DateTime.UtcNow, RetryEndTime) < 0;
                                break;
                            }
                    }
                }
            }

            // Handle CRITICAL DATABASE errors.
            if (PrimaryKeyError)
            {
                // The message uses text number 7038 formatted with DatabasePath, followed by the
                // exception text. It is written to the event log as an error and passed to
                // SevereDBErrorCallback when one is set, whether or not a retry follows.
                string ErrMsg = string.Format(MELRADEXCommonSource.MELRADEX_Msg(7038), DatabasePath) + Constants.vbNewLine + ExMessage;
                cMELRADEX.MELRADEX_LogEvent(ErrMsg, EventLogEntryType.Error, 0);
                if (!(SevereDBErrorCallback is null))
                {
                    SevereDBErrorCallback(ErrMsg);
                }
            }

			cMELRADEX.MELRADEX_RoutinePop(RoutineId);
			return ExceptionHandled;
		}

		/// <summary>
		/// Enlists the open connection of the current provider in Transaction.Current, the ambient
		/// System.Transactions transaction. A missing or closed connection is skipped without
		/// notice. Any exception is reported but not rethrown, so callers get no sign of a failure.
		/// </summary>
		public void EnlistTransaction()
		{
			int RoutineId = 0;

			try
			{
				LockAdoNet.WaitOne();
				RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.EnlistTransaction", -2);
				if (IsSqlServer)
				{
					if ((!(SQLDBConnection is null)) && SQLDBConnection.State == ConnectionState.Open)
					{
						SQLDBConnection.EnlistTransaction(Transaction.Current);
					}
				}
				else
				{
					if ((!(OleDBConnection is null)) && OleDBConnection.State == ConnectionState.Open)
					{
						OleDBConnection.EnlistTransaction(Transaction.Current);
					}
				}
			}
			catch (Exception ex2)
			{
				ProjectData.SetProjectError(ex2);
				MELRADEXCommonSource.MELRADEX_AssertErrAttach(ex2);
				ProjectData.ClearProjectError();
			}
			finally
			{
				cMELRADEX.MELRADEX_RoutinePop(RoutineId);
				LockAdoNet.ReleaseMutex();
			}
		}
	}
}
