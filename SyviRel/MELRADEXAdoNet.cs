/*
 * Reads and writes named settings in the MELRADEX_Control table, which holds one row per ItemName
 * with a separate column for each value type. The same code runs over SQL Server through
 * SqlConnection or over OLE DB through OleDbConnection. Each ControlValueGet overload waits on the
 * LockAdoNet mutex and runs a single-column SELECT, mostly through ExecutePreparedCmd using the
 * cached command pair for that query. It returns DefaultValue when no row or a DBNull comes back.
 * Each ControlValueSet overload reads the current value and inserts a defaulted row if none
 * exists; otherwise it issues an UPDATE whose WHERE also matches the value just read, and repeats
 * the read while that statement reports a row count other than one. LockAdoNet must be assigned
 * before any of these methods runs, because each one waits on it first and releases it in its
 * finally block.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DorleTra;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Transactions;
namespace SyviRel
{
	using static MELRADEXCommonSource;

	public partial class MELRADEXAdoNet : IDisposable
	{
		private const string ModuleName = "MELRADEXAdoNet";
		private const int RetryLimit = 300;
		public SevereDBErrorDelegate SevereDBErrorCallback;
		public int DBOpenCount;
		public int DBOpenFails;
		public OleDbConnection OleDBConnection;
		public SqlConnection SQLDBConnection;
		public bool AllowSQLPrepares;
		private bool m_SQLServer;
		private int m_SqlVersionNum;
		private string m_JetPath;
		private string m_SQLServerName;
		private string m_SQLDBName;
		private bool m_NoConnPooling;
		private string m_DBConnString;
		private bool m_UseTransactionScope;
		private List<SqlTransaction> m_SQLTransaction;
		private Stack<OleDbTransaction> m_OLETransaction;
		private Stack<TransactionScope> m_TransactionScope;
		private int m_TransNestIndex;
		private DateTime m_TransStartTime;
		private bool m_AllowTruncate;
		private int m_ConnectionThreadId;
		private string m_ConnectionThreadName;
		private MELRADEXMutexTraced _LockAdoNet;
		private int m_TransactionThreadId;
		/// <summary>
		/// Each control query text is paired with a SqlCommand and an OleDbCommand field, and
		/// ExecutePreparedCmd receives both fields by ref together with the text, so one pair
		/// serves every call that runs that query.
		/// </summary>
		private const string m_SQLGetInt = "SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName";
		private SqlCommand m_CmdSQLGetInt;
		private OleDbCommand m_CmdOleGetInt;
		private const string m_SQLGetDate = "SELECT DateValue FROM MELRADEX_Control WHERE ItemName = @ItemName";
		private SqlCommand m_CmdSQLGetDate;
		private OleDbCommand m_CmdOleGetDate;
		private const string m_SQLGetDec = "SELECT CurrencyValue FROM MELRADEX_Control WHERE ItemName = @ItemName";
		private SqlCommand m_CmdSQLGetDec;
		private OleDbCommand m_CmdOleGetDec;
		/// <summary>
		/// This query has no cached command pair; the double overload of ControlValueGet sends it
		/// through ExecuteCmd instead.
		/// </summary>
		private const string m_SQLGetFloat = "SELECT FloatValue FROM MELRADEX_Control WHERE ItemName = @ItemName";
		private const string m_SQLGetString = "SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName";
		private SqlCommand m_CmdSQLGetString;
		private OleDbCommand m_CmdOleGetString;
		/// <summary>
		/// The insert supplies all nine columns, so each ControlValueSet overload fills the columns
		/// it does not own with zero, an empty string or the fixed base date.
		/// </summary>
		private const string m_SQLInsertCtl = "INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [ItemDescription], [ItemName], [AlterDate], [AlterUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @ItemDescription, @ItemName, @LastAltered, @LastUser, @StringValue)";
		private const string m_SQLUpdateCtl = "UPDATE MELRADEX_Control SET CurrencyValue = @CurrencyValue, DateValue = @DateValue, FloatValue = @FloatValue, IntegerValue = @IntegerValue, ItemDescription = @ItemDescription, AlterDate = @LastAltered, AlterUser = @LastUser, StringValue = @StringValue WHERE (ItemName = @ItemName)";
		private SqlCommand m_CmdSQLUpdateCtl;
		private OleDbCommand m_CmdOleUpdateCtl;
		private const string m_SQLIncrCtl = "UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, AlterDate = @LastAltered, AlterUser = @LastUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue";
		private SqlCommand m_CmdSQLIncrCtl;
		private OleDbCommand m_CmdOleIncrCtl;
		private const string m_SQLIncrDecCtl = "UPDATE MELRADEX_Control SET CurrencyValue = @CurrencyValue, AlterDate = @LastAltered, AlterUser = @LastUser WHERE ItemName = @ItemName and CurrencyValue = @Original_CurrencyValue";
		private SqlCommand m_CmdSQLIncrDecCtl;
		private OleDbCommand m_CmdOleIncrDecCtl;
		private StringBuilder m_StmtCache;
		private string m_DBInfoFolder;
		private string m_DBInfoFileName;
		private string _SQLFailoverPartner;
		private string _Register1;
		private string _Register2;
		/// <summary>
		/// Mutex that every ControlValueGet and ControlValueSet overload waits on before touching
		/// the database and releases in its finally block, so calls on this instance run one at a
		/// time.
		/// </summary>
		public MELRADEXMutexTraced LockAdoNet
		{
			get
			{
				return _LockAdoNet;
			}
			set
			{
				_LockAdoNet = value;
			}
		}
		public string SQLFailoverPartner
		{
			get
			{
				return _SQLFailoverPartner;
			}
			set
			{
				// The final false selects a binary, case-sensitive comparison, so only a real
				// change logs and rebuilds the connection string; assigning the same value again
				// does nothing.
				if (Operators.CompareString(value, _SQLFailoverPartner, false) != 0)
				{
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("MELRADEXAdoNet Set SQLFailoverPartner={0}", value), true, true);
					}
					_SQLFailoverPartner = value;
					// Rebuilding here puts the new failover partner into the connection string
					// used for later connections.
					BuildConnectionString();
				}
			}
		}
		public string DBInfoFolder
		{
			get
			{
				// Strings.Len returns 0 for both null and empty, so an unset folder falls back to
				// the shared data folder and that value is kept for later reads.
				if (Strings.Len(m_DBInfoFolder) == 0)
				{
					m_DBInfoFolder = cMELRADEX.SharedDataFolderForProductVersion;
				}
				return m_DBInfoFolder;
			}
			set
			{
				// Stores the folder with a trailing backslash, so a file name can be appended
				// directly.
				m_DBInfoFolder = cMELRADEX.MELRADEX_BackslashAtEnd(value, "\\");
			}
		}
		public string DBInfoFileName
		{
			get
			{
				return m_DBInfoFileName;
			}
			set
			{
				// A null or empty name resets to the default file name instead of leaving the
				// field blank.
				if (Strings.Len(value) > 0)
				{
					m_DBInfoFileName = value;
				}
				else
				{
					m_DBInfoFileName = "MELRADEXAdoNet.xml";
				}
			}
		}
		public bool CanTruncate
		{
			get
			{
				// Truncation is reported as allowed only when it was enabled and the connection is
				// SQL Server; on OLE DB this is always false.
				return m_AllowTruncate && IsSqlServer;
			}
			set
			{
				m_AllowTruncate = value;
			}
		}
		/// <summary>
		/// Returns the StringValue column for ItemName, or DefaultValue when there is no row or the
		/// column is null.
		/// </summary>
		public string ControlValueGet(string ItemName, string DefaultValue)
		{
			checked
			{
				string result;
				// Starts at 0 so the finally block has a value to pass to MELRADEX_RoutinePop even
				// if the push is never reached.
				int RoutineId = 0;
				try
				{
					// The mutex is taken before the routine push and the query; the finally block
					// pops and then releases in the reverse order.
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet", -2);
					object ValueEx = null;
					ExecutePreparedCmd("SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetString, ref m_CmdOleGetString, 60, new object[]
					{
						ItemName
					}, new string[]
					{
						"@ItemName"
					}, ref ValueEx, true);
					string ValueGet;
					// A null result means no row has this ItemName, and DBNull means the row
					// exists but the column is null; both cases return DefaultValue.
					if (ValueEx == null || Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
					{
						ValueGet = DefaultValue;
					}
					else
					{
						ValueGet = cMELRADEX.MELRADEX_StringFromObj(RuntimeHelpers.GetObjectValue(ValueEx));
					}
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" + ValueGet, true, true);
					}
					result = ValueGet;
				}
				catch (Exception ex)
				{
					// Records the exception for the VB Err object and attaches it to the error
					// trail; the bare throw then rethrows it with its stack unchanged.
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Returns the IntegerValue column for ItemName, or DefaultValue when the row is missing or
		/// the column is null.
		/// </summary>
		public int ControlValueGet(string ItemName, int DefaultValue)
		{
			checked
			{
				int result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet", -2);
					object ValueEx = null;
					ExecutePreparedCmd("SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetInt, ref m_CmdOleGetInt, 60, new object[]
					{
						ItemName
					}, new string[]
					{
						"@ItemName"
					}, ref ValueEx, true);
					int ValueGet;
					if (ValueEx == null || Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
					{
						ValueGet = DefaultValue;
					}
					else
					{
						ValueGet = Conversions.ToInteger(ValueEx);
					}
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" + Conversions.ToString(ValueGet), true, true);
					}
					result = ValueGet;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Reads the same IntegerValue column as the int overload and shares its cached commands.
		/// Conversions.ToBoolean turns any nonzero number into true, so stored 0 gives false and
		/// stored 1 or 5 gives true.
		/// </summary>
		public bool ControlValueGet(string ItemName, bool DefaultValue)
		{
			checked
			{
				bool result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet", -2);
					object ValueEx = null;
					ExecutePreparedCmd("SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetInt, ref m_CmdOleGetInt, 60, new object[]
					{
						ItemName
					}, new string[]
					{
						"@ItemName"
					}, ref ValueEx, true);
					bool ValueGet;
					if (ValueEx == null || Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
					{
						ValueGet = DefaultValue;
					}
					else
					{
						ValueGet = Conversions.ToBoolean(ValueEx);
					}
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" + Conversions.ToString(ValueGet), true, true);
					}
					result = ValueGet;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Returns the DateValue column for ItemName, or DefaultValue when the row is missing or
		/// the column is null.
		/// </summary>
		public DateTime ControlValueGet(string ItemName, DateTime DefaultValue)
		{
			checked
			{
				DateTime result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet", -2);
					object ValueEx = null;
					ExecutePreparedCmd("SELECT DateValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetDate, ref m_CmdOleGetDate, 60, new object[]
					{
						ItemName
					}, new string[]
					{
						"@ItemName"
					}, ref ValueEx, true);
					DateTime ValueGet;
					if (ValueEx == null || Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
					{
						ValueGet = DefaultValue;
					}
					else
					{
						ValueGet = Conversions.ToDate(ValueEx);
					}
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" + Conversions.ToString(ValueGet), true, true);
					}
					result = ValueGet;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Unlike the other getters, this one runs an unprepared ExecuteCmd with CommandType.Text
		/// and the value 600, because FloatValue has no cached command pair.
		/// </summary>
		public double ControlValueGet(string ItemName, double DefaultValue)
		{
			checked
			{
				double result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet", -2);
					object ValueEx = null;
					ExecuteCmd("SELECT FloatValue FROM MELRADEX_Control WHERE ItemName = @ItemName", CommandType.Text, 600, new object[]
					{
						ItemName
					}, new string[]
					{
						"@ItemName"
					}, ref ValueEx, true);
					double ValueGet;
					if (ValueEx == null || Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
					{
						ValueGet = DefaultValue;
					}
					else
					{
						ValueGet = Conversions.ToDouble(ValueEx);
					}
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" + Conversions.ToString(ValueGet), true, true);
					}
					result = ValueGet;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Returns the CurrencyValue column for ItemName as a decimal, or DefaultValue when the row
		/// is missing or the column is null.
		/// </summary>
		public decimal ControlValueGet(string ItemName, decimal DefaultValue)
		{
			checked
			{
				decimal result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet", -2);
					object ValueEx = null;
					ExecutePreparedCmd("SELECT CurrencyValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetDec, ref m_CmdOleGetDec, 60, new object[]
					{
						ItemName
					}, new string[]
					{
						"@ItemName"
					}, ref ValueEx, true);
					decimal ValueGet;
					if (ValueEx == null || Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
					{
						ValueGet = DefaultValue;
					}
					else
					{
						ValueGet = Conversions.ToDecimal(ValueEx);
					}
					if (cMELRADEX.cMELRADEXLog.LogIsActive)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" + Conversions.ToString(ValueGet), true, true);
					}
					result = ValueGet;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Returns a 64-bit value stored in two 32-bit columns: IntegerValue and CurrencyValue are
		/// combined by MELRADEX_IntegersToLong. When the row is missing, DefaultValue is returned
		/// and LastAltered is reset to the same base date used as the DateValue default on insert.
		/// </summary>
		public long ControlValueGet(string ItemName, long DefaultValue, [Optional] [DateTimeConstant(599266080000000000L)] ref DateTime LastAltered)
		{
			checked
			{
				long result;
				int RoutineId = 0;
				// Created before the try block so the finally block can dispose it whatever path
				// the method takes.
				DataTable dt = new DataTable();
				string SqlStmt = "";
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueGet", -2);
					DataTable ReturnTable = null;
					int RowsFilled = 0;
					SqlCommand SqlCmd = null;
					OleDbCommand OleCmd = null;
					// Fills dt with CurrencyValue, IntegerValue and AlterDate for ItemName. All
					// three columns come back in one query, so the two halves and the date belong
					// to the same row.
					FillDataTable("SELECT CurrencyValue, IntegerValue, AlterDate FROM MELRADEX_Control WHERE ItemName=@ItemName", false, ref ReturnTable, CommandType.Text, 600, new object[]
					{
						ItemName
					}, new string[]
					{
						"@ItemName"
					}, false, dt, ref RowsFilled, ref SqlCmd, ref OleCmd, false);
					checked
					{
						long ValueGet;
						// Only the first row is read; if rows exist, AlterDate is copied to
						// LastAltered with the value.
						if (dt.Rows.Count > 0)
						{
							ValueGet = MELRADEXCommon.MELRADEX_IntegersToLong(Conversions.ToInteger(dt.Rows[0]["IntegerValue"]), Conversions.ToInteger(dt.Rows[0]["CurrencyValue"]));
							LastAltered = Conversions.ToDate(dt.Rows[0]["AlterDate"]);
						}
						else
						{
							ValueGet = DefaultValue;
							LastAltered = new DateTime(599266080000000000L);
						}
						if (cMELRADEX.cMELRADEXLog.LogIsActive)
						{
							cMELRADEX.cMELRADEXLog.InsertMsg("Returning value=" + Conversions.ToString(ValueGet), true, true);
						}
						result = ValueGet;
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					cMELRADEX.MELRADEX_ErrAttach(0, "SQL=" + SqlStmt, true, false, -1, false, default(MELRADEXCommon.EventSeverity), default(MELRADEXCommon.EventCategory), ex, "");
					throw;
				}
				finally
				{
					// Disposes the table on both success and failure, before the routine pop and
					// mutex release.
					if (dt != null)
					{
						dt.Dispose();
						dt = null;
					}
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Sets StringValue for ItemName. When OriginalValue is non-empty, the write happens only
		/// if the stored text still equals it; otherwise the method returns false and puts the
		/// stored text into OriginalValue.
		/// </summary>
		public bool ControlValueSet(string ItemName, string NewValue, [Optional] [DefaultParameterValue("")] ref string OriginalValue, string NetUserId = "")
		{
			checked
			{
				bool result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet", -2);
					// An empty NetUserId is replaced by the current logon id, which is written to
					// AlterUser.
					if (Strings.Len(NetUserId) == 0)
					{
						NetUserId = cMELRADEX.MELRADEX_GetLogonId();
					}
					// A null NewValue becomes an empty string, so the length check and the SQL
					// parameter always get a string.
					if (NewValue == null)
					{
						NewValue = "";
					}
					// Text longer than 255 characters is logged and cut to its first 255; for
					// example, a 300-character value keeps characters 1 to 255.
					if (Strings.Len(NewValue) > 255)
					{
						cMELRADEX.cMELRADEXLog.InsertMsg(string.Format("String is too long ({0} bytes) and is being truncated to {1} bytes. ", Strings.Len(NewValue), 255), true, true);
						NewValue = Strings.Left(NewValue, 255);
					}
					int Rows;
					// Optimistic retry loop: read the current value, then insert or conditionally
					// update, and go round again when the update reports a row count other than
					// one.
					while (true)
					{
						object ValueEx = null;
						ExecutePreparedCmd("SELECT StringValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetString, ref m_CmdOleGetString, 60, new object[]
						{
							ItemName
						}, new string[]
						{
							"@ItemName"
						}, ref ValueEx, true);
						// No row for ItemName, so a new row is inserted with NewValue in
						// StringValue and defaults in every other column.
						if (ValueEx == null)
						{
							object Value3 = null;
							Rows = ExecuteCmd("INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [ItemDescription], [ItemName], [AlterDate], [AlterUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @ItemDescription, @ItemName, @LastAltered, @LastUser, @StringValue)", CommandType.Text, 600, new object[]
							{
								decimal.Zero,
								new DateTime(599266080000000000L),
								0.0,
								0,
								"",
								ItemName,
								DateTime.UtcNow,
								NetUserId,
								NewValue
							}, new string[]
							{
								"@CurrencyValue",
								"@DateValue",
								"@FloatValue",
								"@IntegerValue",
								"@ItemDescription",
								"@ItemName",
								"@LastAltered",
								"@LastUser",
								"@StringValue"
							}, ref Value3, false);
							// The insert's returned count is overwritten with 1, so the loop
							// always ends after the insert path.
							Rows = 1;
						}
						else
						{
							// A null column is compared and matched as an empty string from here
							// on.
							if (Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
							{
								ValueEx = "";
							}
							// An empty OriginalValue skips the check. Example: with OriginalValue
							// "A" and stored "B", the method returns false and OriginalValue
							// becomes "B", so the caller can decide again using the current text.
							if (Strings.Len(OriginalValue) > 0 && Operators.CompareString(cMELRADEX.MELRADEX_StringFromObj(RuntimeHelpers.GetObjectValue(ValueEx)), OriginalValue, false) != 0)
							{
								OriginalValue = cMELRADEX.MELRADEX_StringFromObj(RuntimeHelpers.GetObjectValue(ValueEx));
								result = false;
								return result;
							}
							object Value4 = null;
							// The WHERE clause also requires StringValue to equal the text just
							// read, so a concurrent change leaves zero rows affected. This
							// statement goes through unprepared ExecuteCmd, not a cached command.
							Rows = ExecuteCmd("UPDATE MELRADEX_Control SET StringValue = @StringValue, AlterDate = @LastAltered, AlterUser = @LastUser WHERE ItemName = @ItemName and StringValue = @Original_StringValue", CommandType.Text, 600, new object[]
							{
								NewValue,
								DateTime.UtcNow,
								NetUserId,
								ItemName,
								cMELRADEX.MELRADEX_StringFromObj(RuntimeHelpers.GetObjectValue(ValueEx))
							}, new string[]
							{
								"@StringValue",
								"@LastAltered",
								"@LastUser",
								"@ItemName",
								"@Original_StringValue"
							}, ref Value4, false);
						}
						// Any count other than exactly one sends control back to a fresh read.
						if (Rows == 1)
						{
							break;
						}
					}
					result = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Sets IntegerValue for ItemName. OriginalValue defaults to int.MinValue, which acts as
		/// the "no check" value, so that number itself can never be used as an expected original.
		/// </summary>
		public bool ControlValueSet(string ItemName, int NewValue, [Optional] [DefaultParameterValue(-2147483648)] ref int OriginalValue, string NetUserId = "")
		{
			checked
			{
				bool result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet", -2);
					if (Strings.Len(NetUserId) == 0)
					{
						NetUserId = cMELRADEX.MELRADEX_GetLogonId();
					}
					int Rows;
					while (true)
					{
						object ValueEx = null;
						ExecutePreparedCmd("SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetInt, ref m_CmdOleGetInt, 60, new object[]
						{
							ItemName
						}, new string[]
						{
							"@ItemName"
						}, ref ValueEx, true);
						if (ValueEx == null)
						{
							object Value3 = null;
							Rows = ExecuteCmd("INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [ItemDescription], [ItemName], [AlterDate], [AlterUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @ItemDescription, @ItemName, @LastAltered, @LastUser, @StringValue)", CommandType.Text, 600, new object[]
							{
								decimal.Zero,
								new DateTime(599266080000000000L),
								0.0,
								NewValue,
								"",
								ItemName,
								DateTime.UtcNow,
								NetUserId,
								""
							}, new string[]
							{
								"@CurrencyValue",
								"@DateValue",
								"@FloatValue",
								"@IntegerValue",
								"@ItemDescription",
								"@ItemName",
								"@LastAltered",
								"@LastUser",
								"@StringValue"
							}, ref Value3, false);
							Rows = 1;
						}
						else
						{
							if (Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
							{
								ValueEx = 0;
							}
							// Example: with OriginalValue 7 and stored 9, the method returns false
							// and OriginalValue becomes 9; with OriginalValue int.MinValue the
							// check is skipped.
							if (OriginalValue != -2147483648 && Conversions.ToInteger(ValueEx) != OriginalValue)
							{
								OriginalValue = Conversions.ToInteger(ValueEx);
								result = false;
								return result;
							}
							// Writing the same value again would still change AlterDate and
							// AlterUser; skipping the UPDATE keeps those columns unchanged when the
							// value has not changed.
							if (Conversions.ToInteger(ValueEx) == NewValue)
							{
								cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" + Conversions.ToString(NewValue), true, true);
								Rows = 1;
							}
							else
							{
								object Value4 = null;
								// Runs through the cached m_CmdSQLIncrCtl/m_CmdOleIncrCtl pair,
								// with @Original_IntegerValue set to the value just read, so a
								// concurrent change makes the count 0 and the loop reads again.
								Rows = ExecutePreparedCmd("UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, AlterDate = @LastAltered, AlterUser = @LastUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue", ref m_CmdSQLIncrCtl, ref m_CmdOleIncrCtl, 60, new object[]
								{
									NewValue,
									DateTime.UtcNow,
									NetUserId,
									ItemName,
									Conversions.ToInteger(ValueEx)
								}, new string[]
								{
									"@IntegerValue",
									"@LastAltered",
									"@LastUser",
									"@ItemName",
									"@Original_IntegerValue"
								}, ref Value4, false);
							}
						}
						if (Rows == 1)
						{
							break;
						}
					}
					result = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
		/// <summary>
		/// Sets a boolean stored in IntegerValue. A bool has no spare value to mean "no check", so
		/// TestOrigValue decides whether OriginalValue is compared.
		/// </summary>
		public bool ControlValueSet(string ItemName, bool NewValue, [Optional] [DefaultParameterValue(false)] ref bool OriginalValue, string NetUserId = "", bool TestOrigValue = false)
		{
			checked
			{
				bool result;
				int RoutineId = 0;
				try
				{
					LockAdoNet.WaitOne();
					RoutineId = cMELRADEX.MELRADEX_RoutinePush("MELRADEXAdoNet.ControlValueSet", -2);
					if (Strings.Len(NetUserId) == 0)
					{
						NetUserId = cMELRADEX.MELRADEX_GetLogonId();
					}
					int Rows;
					while (true)
					{
						object ValueEx = null;
						ExecutePreparedCmd("SELECT IntegerValue FROM MELRADEX_Control WHERE ItemName = @ItemName", ref m_CmdSQLGetInt, ref m_CmdOleGetInt, 60, new object[]
						{
							ItemName
						}, new string[]
						{
							"@ItemName"
						}, ref ValueEx, true);
						if (ValueEx == null)
						{
							object Value3 = null;
							// Math.Abs(-(NewValue ? 1 : 0)) stores 1 for true and 0 for false.
							Rows = ExecuteCmd("INSERT INTO [MELRADEX_Control] ([CurrencyValue], [DateValue], [FloatValue], [IntegerValue], [ItemDescription], [ItemName], [AlterDate], [AlterUser], [StringValue]) VALUES (@CurrencyValue, @DateValue, @FloatValue, @IntegerValue, @ItemDescription, @ItemName, @LastAltered, @LastUser, @StringValue)", CommandType.Text, 600, new object[]
							{
								decimal.Zero,
								new DateTime(599266080000000000L),
								0.0,
								Math.Abs(-(NewValue ? 1 : 0)),
								"",
								ItemName,
								DateTime.UtcNow,
								NetUserId,
								""
							}, new string[]
							{
								"@CurrencyValue",
								"@DateValue",
								"@FloatValue",
								"@IntegerValue",
								"@ItemDescription",
								"@ItemName",
								"@LastAltered",
								"@LastUser",
								"@StringValue"
							}, ref Value3, false);
							Rows = 1;
						}
						else
						{
							if (Information.IsDBNull(RuntimeHelpers.GetObjectValue(ValueEx)))
							{
								// A null column counts as false in both the original-value test
								// and the no-change test.
								ValueEx = false;
							}
							// Only when TestOrigValue is true: if the stored flag differs from
							// OriginalValue, the method returns false and puts the stored flag
							// into OriginalValue.
							if (TestOrigValue && Conversions.ToBoolean(ValueEx) != OriginalValue)
							{
								OriginalValue = Conversions.ToBoolean(ValueEx);
								result = false;
								return result;
							}
							// Any nonzero stored number converts to true, so setting true over a
							// stored 5 is treated as no change and the 5 stays.
							if (Conversions.ToBoolean(ValueEx) == NewValue)
							{
								cMELRADEX.cMELRADEXLog.InsertMsg("No change in value. NewValue=" + Conversions.ToString(NewValue), true, true);
								Rows = 1;
							}
							else
							{
								object Value4 = null;
								// The expected original is the stored number, not a 0/1 form. For
								// example, a stored 5 being set to false writes 0 only if the row
								// still holds 5.
								Rows = ExecutePreparedCmd("UPDATE MELRADEX_Control SET IntegerValue = @IntegerValue, AlterDate = @LastAltered, AlterUser = @LastUser WHERE ItemName = @ItemName and IntegerValue = @Original_IntegerValue", ref m_CmdSQLIncrCtl, ref m_CmdOleIncrCtl, 60, new object[]
								{
									Math.Abs(-(NewValue ? 1 : 0)),
									DateTime.UtcNow,
									NetUserId,
									ItemName,
									Conversions.ToInteger(ValueEx)
								}, new string[]
								{
									"@IntegerValue",
									"@LastAltered",
									"@LastUser",
									"@ItemName",
									"@Original_IntegerValue"
								}, ref Value4, false);
							}
						}
						// Any count other than exactly one repeats the read and comparison.
						if (Rows == 1)
						{
							break;
						}
					}
					result = true;
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					MELRADEX_AssertErrAttach(ex, "", "");
					throw;
				}
				finally
				{
					cMELRADEX.MELRADEX_RoutinePop(RoutineId);
					LockAdoNet.ReleaseMutex();
				}
				return result;
			}
		}
	}
}
