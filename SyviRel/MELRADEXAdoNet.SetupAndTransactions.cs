/*
 * Keeps the connection state of MELRADEXAdoNet: the Jet file, the server, the database and the
 * login values. The Jet, server and database setters and ConnectionPooling rebuild the connection
 * string when their value changes, and that rebuild sets m_SQLServer, the provider choice the rest
 * of the class reads. Operations on the connection, transactions or the saved file take LockAdoNet
 * and a routine push, and release both in finally. Transactions nest through m_TransNestIndex,
 * with one store per provider kept in step; when the last level ends, EndOfTransactions resets
 * them and may close the connection. The parameter, check-digit and diagnostic helpers use only
 * what they are given.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Threading;
using System.Transactions;
using Microsoft.VisualBasic;
using DorleTra;

//-------------------------------------------------------
// MELRADEXAdoNet's construction and disposal, the connection string built
// from the saved connection values, the transaction stack, the command and parameter helpers
// and the diagnostic displays that the other pieces and the programs call.
//-------------------------------------------------------

namespace SyviRel
{
    using static MELRADEXCommonSource;

    public partial class MELRADEXAdoNet : IDisposable
    {
        /// <summary> Told of errors that leave the database unusable (class 20 and up, a corrupt Jet file). </summary>
        public delegate void SevereDBErrorDelegate(string ErrMsg);

        /// <summary>
        /// True only when the outermost BeginTransaction opened the connection itself, so that
        /// EndOfTransactions closes only a connection it opened.
        /// </summary>
        private bool m_TransOpenedDB;
        /// <summary>
        /// Set on the first Dispose, so any later call returns at once.
        /// </summary>
        private bool m_Disposed;

        #region Members of cMELRADEX that the slices call unqualified
        /// <summary>
        /// These wrappers forward to cMELRADEX, so the other pieces of this partial class can call
        /// the helpers unqualified.
        /// </summary>
        private static int MELRADEX_RoutinePush(string RoutineName, int Trace = -2) { return cMELRADEX.MELRADEX_RoutinePush(RoutineName, Trace); }
        private static void MELRADEX_RoutinePop(int RoutinePushLevel) { cMELRADEX.MELRADEX_RoutinePop(RoutinePushLevel); }
        private static string MELRADEX_StringFromObj(object ObjVal) { return cMELRADEX.MELRADEX_StringFromObj(ObjVal); }
        private static string MELRADEX_BackslashAtEnd(string Path, string DirSep = "\\") { return cMELRADEX.MELRADEX_BackslashAtEnd(Path, DirSep); }
        private static string MELRADEX_GetDirFromPath(string Path, bool BackSlashAtEnd = false) { return cMELRADEX.MELRADEX_GetDirFromPath(Path, BackSlashAtEnd); }
        private static string MELRADEX_UNCPath(string Path) { return cMELRADEX.MELRADEX_UNCPath(Path); }
        private static void MELRADEX_SleepRandom(int MinDuration, int MaxDuration, bool ReturnOnAnyEvent = false) { cMELRADEX.MELRADEX_SleepRandom(MinDuration, MaxDuration, ReturnOnAnyEvent); }
        private static void MELRADEX_LogEvent(string LogMessage, System.Diagnostics.EventLogEntryType EventType, int EventID = 0) { cMELRADEX.MELRADEX_LogEvent(LogMessage, EventType, EventID); }
        private static int MELRADEXErr_Number { get { return cMELRADEX.MELRADEXErr_Number; } }
        private static void MELRADEX_ErrAttach(int Number = 0, string Desc = "", bool ClearIt = true, bool RaiseIt = false, int DLLErrorCode = -1, bool AddToSaved = false,
            MELRADEXCommon.EventSeverity EventSeverity = MELRADEXCommon.EventSeverity.Event_None, MELRADEXCommon.EventCategory EventCategory = MELRADEXCommon.EventCategory.None, Exception Exception = null, string Suffix = "")
        {
            cMELRADEX.MELRADEX_ErrAttach(Number, Desc, ClearIt, RaiseIt, DLLErrorCode, AddToSaved, EventSeverity, EventCategory, Exception, Suffix);
        }
        #endregion

        /// <summary>
        /// Leaves the store collections empty and the nesting index at -1, meaning no transaction.
        /// The string fields are set to "", so later comparisons and Strings.Len calls never see
        /// null. No setter runs here, so the connection string stays empty until a connection value
        /// is set.
        /// </summary>
        public MELRADEXAdoNet(MELRADEXCommon clsMELRADEX)
        {
            // The lock that WriteConnectionInfo, CloseDB, BeginTransaction and EndTransaction take
            // around their work.
            _LockAdoNet = new MELRADEXMutexTraced("LockAdoNet");
            m_SQLTransaction = new List<SqlTransaction>();
            m_OLETransaction = new Stack<OleDbTransaction>();
            m_TransactionScope = new Stack<TransactionScope>();
            // -1 means no open transaction; TransactionNestingLevel adds one to this value.
            m_TransNestIndex = -1;
            m_StmtCache = new StringBuilder(16384);
            m_JetPath = "";
            m_SQLServerName = "";
            m_SQLDBName = "";
            _SQLFailoverPartner = "";
            _Register1 = "";
            _Register2 = "";
            m_DBConnString = "";
            DBInfoFileName = "";
        }

        #region Connection values
        public string JetPath {
            get { return m_JetPath; }
            set {
                // A null value is stored as "". The string is rebuilt only on a real change, so
                // setting the same path again does nothing.
                if ((value ?? "") != m_JetPath) {
                    m_JetPath = value ?? "";
                    BuildConnectionString();
                }
            }
        }

        public string SQLServerName {
            get { return m_SQLServerName; }
            set {
                if ((value ?? "") != m_SQLServerName) {
                    m_SQLServerName = value ?? "";
                    BuildConnectionString();
                }
            }
        }

        public string SQLDBName {
            get { return m_SQLDBName; }
            set {
                if ((value ?? "") != m_SQLDBName) {
                    m_SQLDBName = value ?? "";
                    BuildConnectionString();
                }
            }
        }

        /// <summary> The SQL login's name as stored: encrypted with key 1 of the licence library. </summary>
        public string Register1 {
            // Unlike the server, database and Jet setters, this setter does not rebuild the
            // connection string. A new login takes effect at the next rebuild.
            get { return _Register1; }
            set { _Register1 = value ?? ""; }
        }

        /// <summary> The SQL login's password as stored: encrypted with key 2 of the licence library. </summary>
        public string Register2 {
            get { return _Register2; }
            set { _Register2 = value ?? ""; }
        }

        public bool ConnectionPooling {
            get { return !m_NoConnPooling; }
            set {
                // m_NoConnPooling holds the opposite of the property, so value == m_NoConnPooling
                // means a change. For example, with pooling on (m_NoConnPooling false), setting
                // false stores true and adds "Pooling=False" to the string.
                if (value == m_NoConnPooling) {
                    m_NoConnPooling = !value;
                    BuildConnectionString();
                }
            }
        }

        /// <summary>
        /// The connection string in use. One set from outside chooses the provider by itself:
        /// an OLE DB string names its Provider, a SqlClient string does not.
        /// </summary>
        public string DBConnString {
            get { return m_DBConnString; }
            set {
                m_DBConnString = value ?? "";
                // The server, database and Jet fields are left untouched here, so DatabasePath and
                // DatabaseName can describe a different database than this string. Any string
                // without "provider=", in any case, counts as SQL Server.
                m_SQLServer = Strings.Len(m_DBConnString) > 0 && m_DBConnString.ToLowerInvariant().Contains("provider=") == false;
            }
        }

        /// <summary> The Jet file, or the database and its server. </summary>
        public string DatabasePath {
            get {
                // m_SQLServer picks the form, so server Server1 and database Db1 give "Db1 on
                // Server1".
                if (m_SQLServer) {
                    return m_SQLDBName + " on " + m_SQLServerName;
                }
                return m_JetPath;
            }
        }

        public string DatabaseName {
            get {
                if (m_SQLServer) {
                    return m_SQLDBName;
                }
                // This gives only the file part of the Jet path, and "" when no path is set.
                return Path.GetFileName(m_JetPath);
            }
        }

        /// <summary>
        /// SQL Server when a server and a database are saved, else Jet when a file is saved. A
        /// saved Register1 gives a SQL login (Register1/Register2 decrypted), otherwise the
        /// Windows login is used.
        /// </summary>
        private void BuildConnectionString()
        {
            // AppendKeyValuePair separates the pairs and quotes values when they need it. The SQL
            // branch is tested first, so a saved server and database win over a saved Jet path.
            StringBuilder CS = new StringBuilder(256);
            if (Strings.Len(m_SQLServerName) > 0 && Strings.Len(m_SQLDBName) > 0) {
                m_SQLServer = true;
                DbConnectionStringBuilder.AppendKeyValuePair(CS, "Data Source", m_SQLServerName);
                DbConnectionStringBuilder.AppendKeyValuePair(CS, "Initial Catalog", m_SQLDBName);
                if (Strings.Len(_SQLFailoverPartner) > 0) {
                    DbConnectionStringBuilder.AppendKeyValuePair(CS, "Failover Partner", _SQLFailoverPartner);
                }
                // Register2 is used only when Register1 is non-empty. Without a login name,
                // Windows authentication is used even if a password is stored.
                if (Strings.Len(_Register1) > 0) {
                    DbConnectionStringBuilder.AppendKeyValuePair(CS, "User ID", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(_Register1, 1));
                    DbConnectionStringBuilder.AppendKeyValuePair(CS, "Password", MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(_Register2, 2));
                } else {
                    DbConnectionStringBuilder.AppendKeyValuePair(CS, "Integrated Security", "SSPI");
                }
                if (m_NoConnPooling) {
                    DbConnectionStringBuilder.AppendKeyValuePair(CS, "Pooling", "False");
                }
                CS.Append(";");
            } else if (Strings.Len(m_JetPath) > 0) {
                m_SQLServer = false;
                DbConnectionStringBuilder.AppendKeyValuePair(CS, "Provider", "Microsoft.Jet.OLEDB.4.0");
                DbConnectionStringBuilder.AppendKeyValuePair(CS, "Data Source", m_JetPath);
                CS.Append(";");
            } else {
                // With nothing saved, the connection string ends up empty and Jet is assumed.
                m_SQLServer = false;
            }
            m_DBConnString = CS.ToString();
        }

        /// <summary> The connection string with its password hidden, for logs and messages. </summary>
        public string DisplayableConnectionString(string ConnectionString)
        {
            // Any string the builder cannot parse gives "", so a bad string never throws from
            // here.
            try {
                DbConnectionStringBuilder B = new DbConnectionStringBuilder();
                B.ConnectionString = ConnectionString;
                // The builder's keys ignore case, so "PASSWORD" and "PWD" are masked too. The
                // returned string is rebuilt by the builder and can differ in layout from the
                // input.
                foreach (string Key in new string[] { "Password", "pwd" }) {
                    if (B.ContainsKey(Key)) {
                        B[Key] = "*****";
                    }
                }
                return B.ConnectionString;
            } catch (Exception) {
                return "";
            }
        }

        /// <summary>
        /// Writes the connection values to the file that SaveConnectionInfo reads: Folder and
        /// FileName default to DBInfoFolder and DBInfoFileName.
        /// </summary>
        public void WriteConnectionInfo(string Folder = "", string FileName = "")
        {
            int RoutineId = 0;
            try {
                LockAdoNet.WaitOne();
                RoutineId = MELRADEX_RoutinePush("MELRADEXAdoNet.WriteConnectionInfo");
                if (Strings.Len(Folder) == 0) {
                    Folder = DBInfoFolder;
                }
                if (Strings.Len(FileName) == 0) {
                    FileName = DBInfoFileName;
                }
                // The trailing backslash lets Folder + FileName below form the full path.
                Folder = MELRADEX_BackslashAtEnd(Folder, "\\");
                if (Directory.Exists(Folder) == false) {
                    Directory.CreateDirectory(Folder);
                }
                // A one-row table named ModuleName becomes the XML file. Register1 and Register2
                // are written as stored, still encrypted.
                using (DataTable DT = new DataTable(ModuleName)) {
                    DT.Columns.Add("JetPath", typeof(string));
                    DT.Columns.Add("SQLServerName", typeof(string));
                    DT.Columns.Add("SQLDBName", typeof(string));
                    DT.Columns.Add("Register1", typeof(string));
                    DT.Columns.Add("Register2", typeof(string));
                    DT.Columns.Add("SQLFailoverPartner", typeof(string));
                    DT.Rows.Add(m_JetPath, m_SQLServerName, m_SQLDBName, _Register1, _Register2, _SQLFailoverPartner);
                    DT.WriteXml(Folder + FileName);
                }
                if (cMELRADEXLog.LogIsActive) {
                    cMELRADEXLog.InsertMsg("Connection values written to " + Folder + FileName);
                }
            } catch (Exception e1) {
                MELRADEX_AssertErrAttach(e1);
                throw;
            } finally {
                MELRADEX_RoutinePop(RoutineId);
                LockAdoNet.ReleaseMutex();
            }
        }
        #endregion

        #region Open and close
        /// <summary>
        /// Closes the connection unless a transaction still needs it. ClearPool also ends any
        /// open transaction (rolled back), empties the connection pool and drops the connection,
        /// so the database's files are released.
        /// </summary>
        public void CloseDB(bool ClearPool = false)
        {
            int RoutineId = 0;
            try {
                LockAdoNet.WaitOne();
                RoutineId = MELRADEX_RoutinePush("MELRADEXAdoNet.CloseDB");
                // Without ClearPool, an open transaction makes this call do nothing but log. With
                // ClearPool, every level is rolled back first; EndOfTransactions then runs inside
                // that rollback, taking LockAdoNet again on this thread.
                if (TransactionActive) {
                    if (!ClearPool) {
                        if (cMELRADEXLog.LogIsActive) {
                            cMELRADEXLog.InsertMsg("Connection kept open for the transaction. TransactionNestingLevel=" + TransactionNestingLevel.ToString());
                        }
                        return;
                    }
                    RollbackTransaction(true);
                }
                if (SQLDBConnection != null) {
                    SQLDBConnection.Close();
                    if (ClearPool) {
                        // This empties the SqlClient pool for this connection's string. Disposing
                        // and nulling the connection makes the next open build a fresh one.
                        SqlConnection.ClearPool(SQLDBConnection);
                        SQLDBConnection.Dispose();
                        SQLDBConnection = null;
                    }
                }
                if (OleDBConnection != null) {
                    OleDBConnection.Close();
                    if (ClearPool) {
                        // This releases the OLE DB pooled objects so the Jet file can be freed.
                        OleDbConnection.ReleaseObjectPool();
                        OleDBConnection.Dispose();
                        OleDBConnection = null;
                    }
                }
            } catch (Exception e1) {
                MELRADEX_AssertErrAttach(e1);
                throw;
            } finally {
                MELRADEX_RoutinePop(RoutineId);
                LockAdoNet.ReleaseMutex();
            }
        }

        public void Dispose()
        {
            if (m_Disposed) {
                return;
            }
            // The flag is set before any work, so a throw below cannot cause the work to run
            // twice. CloseDB sits in finally, so the connection is closed even if the flush
            // throws.
            m_Disposed = true;
            try {
                StmtCacheFlush();
            } finally {
                CloseDB(true);
            }
            // These are the cached commands for each helper and provider. Both the SQL and the OLE
            // DB form are listed, and the null check skips any that were never built.
            foreach (IDisposable Cmd in new IDisposable[] { m_CmdSQLGetInt, m_CmdOleGetInt, m_CmdSQLGetDate, m_CmdOleGetDate, m_CmdSQLGetDec, m_CmdOleGetDec, m_CmdSQLGetString, m_CmdOleGetString, m_CmdSQLUpdateCtl, m_CmdOleUpdateCtl, m_CmdSQLIncrCtl, m_CmdOleIncrCtl, m_CmdSQLIncrDecCtl, m_CmdOleIncrDecCtl }) {
                if (Cmd != null) {
                    Cmd.Dispose();
                }
            }
            m_CmdSQLGetInt = null; m_CmdOleGetInt = null; m_CmdSQLGetDate = null; m_CmdOleGetDate = null;
            m_CmdSQLGetDec = null; m_CmdOleGetDec = null; m_CmdSQLGetString = null; m_CmdOleGetString = null;
            m_CmdSQLUpdateCtl = null; m_CmdOleUpdateCtl = null; m_CmdSQLIncrCtl = null; m_CmdOleIncrCtl = null;
            m_CmdSQLIncrDecCtl = null; m_CmdOleIncrDecCtl = null;
            GC.SuppressFinalize(this);
        }
        #endregion

        #region Transactions
        public int TransactionNestingLevel {
            get { return m_TransNestIndex + 1; }
        }

        public bool TransactionActive {
            get { return m_TransNestIndex >= 0; }
        }

        /// <summary> The SQL Server transaction that commands take; none under a TransactionScope. </summary>
        public SqlTransaction SQLTransaction {
            get {
                if (m_SQLTransaction.Count > 0) {
                    return m_SQLTransaction[m_SQLTransaction.Count - 1];
                }
                return null;
            }
        }

        public OleDbTransaction OLETransaction {
            get {
                if (m_OLETransaction.Count > 0) {
                    return m_OLETransaction.Peek();
                }
                return null;
            }
        }

        /// <summary>
        /// Starts a transaction, or one more nesting level of the running one. SQL Server 2005
        /// and later run under a TransactionScope that the connection enlists in; older servers
        /// under one SqlTransaction that every level shares; Jet under nested OLE DB transactions.
        /// TimeoutSeconds of 0 or less keeps the default timeout.
        /// </summary>
        public void BeginTransaction(System.Transactions.IsolationLevel IsolationLevel = System.Transactions.IsolationLevel.Unspecified, int TimeoutSeconds = -1)
        {
            int RoutineId = 0;
            try {
                LockAdoNet.WaitOne();
                RoutineId = MELRADEX_RoutinePush("MELRADEXAdoNet.BeginTransaction");
                // The conversion goes by name, which works because both IsolationLevel enums use
                // the same member names, such as Unspecified, ReadCommitted and Serializable.
                System.Data.IsolationLevel DataIsolation = (System.Data.IsolationLevel)Enum.Parse(typeof(System.Data.IsolationLevel), IsolationLevel.ToString());
                // Only the outermost level opens the database and records the start time and the
                // owning thread.
                if (m_TransNestIndex < 0) {
                    bool Opened = false;
                    OpenDatabase("", ref Opened, true);
                    m_TransOpenedDB = Opened;
                    m_TransStartTime = DateTime.UtcNow;
                    m_TransactionThreadId = Thread.CurrentThread.ManagedThreadId;
                }
                try {
                    if (m_SQLServer) {
                        if (m_UseTransactionScope) {
                            if (m_TransNestIndex < 0) {
                                // A timeout of 0 or less falls back to
                                // TransactionManager.DefaultTimeout. Unspecified isolation uses
                                // the scope constructor without TransactionOptions.
                                TimeSpan Timeout = TimeoutSeconds > 0 ? TimeSpan.FromSeconds(TimeoutSeconds) : TransactionManager.DefaultTimeout;
                                if (IsolationLevel == System.Transactions.IsolationLevel.Unspecified) {
                                    m_TransactionScope.Push(new TransactionScope(TransactionScopeOption.Required, Timeout));
                                } else {
                                    m_TransactionScope.Push(new TransactionScope(TransactionScopeOption.Required, new TransactionOptions { IsolationLevel = IsolationLevel, Timeout = Timeout }));
                                }
                                // The connection was already open before the scope existed, so it
                                // is enlisted into the ambient transaction explicitly.
                                SQLDBConnection.EnlistTransaction(Transaction.Current);
                            } else {
                                // An inner level is a Required scope, which joins the outer
                                // scope's ambient transaction instead of starting its own.
                                m_TransactionScope.Push(new TransactionScope(TransactionScopeOption.Required));
                            }
                        } else if (m_TransNestIndex < 0) {
                            m_SQLTransaction.Add(SQLDBConnection.BeginTransaction(DataIsolation));
                        } else {
                            // Older servers get no real nesting: the same SqlTransaction is added
                            // once per level, so the list's count matches the nesting depth.
                            m_SQLTransaction.Add(SQLTransaction);
                        }
                    } else if (m_TransNestIndex < 0) {
                        m_OLETransaction.Push(OleDBConnection.BeginTransaction(DataIsolation));
                    } else {
                        // Jet supports true nested transactions, each begun from the innermost
                        // one.
                        m_OLETransaction.Push(m_OLETransaction.Peek().Begin(DataIsolation));
                    }
                } catch (Exception) {
                    // Only a failing first level is undone here, by disposing any scope and
                    // resetting the stores, and closing the connection if this call opened it. A
                    // failing inner level leaves the outer levels as they were.
                    if (m_TransNestIndex < 0) {
                        while (m_TransactionScope.Count > 0) {
                            m_TransactionScope.Pop().Dispose();
                        }
                        EndOfTransactions();
                    }
                    throw;
                }
                // The nesting index is raised only after the level exists, so a failure leaves the
                // count unchanged.
                m_TransNestIndex += 1;
                if (cMELRADEXLog.LogIsActive) {
                    cMELRADEXLog.InsertMsg("Transaction begun. TransactionNestingLevel=" + TransactionNestingLevel.ToString());
                }
            } catch (Exception e1) {
                MELRADEX_AssertErrAttach(e1);
                throw;
            } finally {
                MELRADEX_RoutinePop(RoutineId);
                LockAdoNet.ReleaseMutex();
            }
        }

        /// <summary> Commits the innermost level, or with AllLevels every level still open. </summary>
        public void CommitTransaction(bool AllLevels = false)
        {
            EndTransaction(AllLevels, true);
        }

        /// <summary>
        /// Rolls back the innermost level, or with AllLevels every level still open. A level
        /// rolled back on SQL Server ends the whole transaction, as SQL Server has one per
        /// connection.
        /// </summary>
        public void RollbackTransaction(bool AllLevels = false)
        {
            EndTransaction(AllLevels, false);
        }

        private void EndTransaction(bool AllLevels, bool Commit)
        {
            int RoutineId = 0;
            try {
                LockAdoNet.WaitOne();
                RoutineId = MELRADEX_RoutinePush(Commit ? "MELRADEXAdoNet.CommitTransaction" : "MELRADEXAdoNet.RollbackTransaction");
                // The loop ends one level per pass and stops after one unless AllLevels is set.
                // With no transaction open, it does nothing.
                while (m_TransNestIndex >= 0) {
                    try {
                        if (m_SQLServer && m_TransactionScope.Count > 0) {
                            // Disposing an inner scope without Complete aborts the whole ambient
                            // transaction. Disposing the outermost scope commits only if it and
                            // every inner scope were completed.
                            using (TransactionScope Scope = m_TransactionScope.Pop()) {
                                if (Commit) {
                                    Scope.Complete();
                                }
                            }
                            // Mono's SqlClient keeps an open connection bound to the ended scope's
                            // transaction and refuses the next command on it; reopening unbinds it.
                            if (m_TransactionScope.Count == 0 && Type.GetType("Mono.Runtime") != null && SQLDBConnection?.State == ConnectionState.Open) {
                                SQLDBConnection.Close();
                                SQLDBConnection.Open();
                            }
                        } else if (m_SQLServer) {
                            // This takes the newest entry, which on this path is the same
                            // SqlTransaction object as every other level.
                            SqlTransaction Trans = m_SQLTransaction[m_SQLTransaction.Count - 1];
                            m_SQLTransaction.RemoveAt(m_SQLTransaction.Count - 1);
                            // A rollback at any level rolls back the whole transaction at once.
                            // Afterwards Connection is null, so later levels skip both Rollback
                            // and Commit. For example, at level 2, RollbackTransaction() and then
                            // CommitTransaction() ends with the work rolled back.
                            if (!Commit && Trans.Connection != null) {
                                Trans.Rollback();
                            }
                            // Only the outermost entry commits and disposes the shared
                            // transaction.
                            if (m_SQLTransaction.Count == 0) {
                                if (Commit && Trans.Connection != null) {
                                    Trans.Commit();
                                }
                                Trans.Dispose();
                            }
                        } else if (m_OLETransaction.Count > 0) {
                            using (OleDbTransaction Trans = m_OLETransaction.Pop()) {
                                if (Commit) {
                                    Trans.Commit();
                                } else {
                                    Trans.Rollback();
                                }
                            }
                        }
                    } finally {
                        // The level is counted down in finally, so a failing commit or rollback
                        // still keeps the index in step with the stores.
                        m_TransNestIndex -= 1;
                        if (cMELRADEXLog.LogIsActive) {
                            cMELRADEXLog.InsertMsg((Commit ? "Transaction committed" : "Transaction rolled back") + ". TransactionNestingLevel=" + TransactionNestingLevel.ToString());
                        }
                        if (m_TransNestIndex < 0) {
                            EndOfTransactions();
                        }
                    }
                    if (!AllLevels) {
                        break;
                    }
                }
            } catch (Exception e1) {
                MELRADEX_AssertErrAttach(e1);
                throw;
            } finally {
                MELRADEX_RoutinePop(RoutineId);
                LockAdoNet.ReleaseMutex();
            }
        }

        /// <summary> After the outermost level: no transaction left, and the connection closed if BeginTransaction opened it. </summary>
        private void EndOfTransactions()
        {
            // The stores are cleared outright, since a level rolled back on the shared
            // SqlTransaction path can leave entries behind.
            m_TransNestIndex = -1;
            m_SQLTransaction.Clear();
            m_OLETransaction.Clear();
            m_TransactionThreadId = 0;
            if (m_TransOpenedDB) {
                // The flag is cleared before CloseDB. Because the index is already -1, CloseDB
                // does not see an open transaction, and it closes the connection without clearing
                // the pool.
                m_TransOpenedDB = false;
                CloseDB(false);
            }
        }
        #endregion

        #region Commands and parameters
        public SqlCommand CloneSQLCommand(SqlCommand Cmd)
        {
            return Cmd?.Clone();
        }

        public OleDbCommand CloneOleCommand(OleDbCommand Cmd)
        {
            return Cmd?.Clone();
        }

        /// <summary>
        /// Gives the command one parameter per value, named by ParamNames; a null value is sent as
        /// NULL. ParamTypes, when given, sets each parameter's type.
        /// </summary>
        public void LoadSQLParameters(SqlCommand Cmd, object[] Params, string[] ParamNames, SqlDbType[] ParamTypes)
        {
            // The parameters are cleared even when Params is null, so the command ends with none.
            // ParamNames, and ParamTypes when given, must be at least as long as Params, or the
            // indexing throws.
            Cmd.Parameters.Clear();
            if (Params == null) {
                return;
            }
            for (int i = 0; i < Params.Length; i++) {
                SqlParameter P = Cmd.Parameters.AddWithValue(ParamNames[i], Params[i] ?? DBNull.Value);
                if (ParamTypes != null) {
                    // Setting the type after AddWithValue replaces the type that was inferred from
                    // the value.
                    P.SqlDbType = ParamTypes[i];
                }
            }
        }

        /// <summary> As LoadSQLParameters; OLE DB takes the values in their order, and Jet takes dates as Date. </summary>
        public void LoadOleParameters(OleDbCommand Cmd, object[] Params, string[] ParamNames, OleDbType[] ParamTypes)
        {
            Cmd.Parameters.Clear();
            if (Params == null) {
                return;
            }
            for (int i = 0; i < Params.Length; i++) {
                OleDbParameter P = Cmd.Parameters.AddWithValue(ParamNames[i], Params[i] ?? DBNull.Value);
                if (ParamTypes != null) {
                    P.OleDbType = ParamTypes[i];
                } else if (Params[i] is DateTime) {
                    P.OleDbType = OleDbType.Date;
                }
            }
        }

        /// <summary> New values, in order, for the parameters a command already has. </summary>
        public void SetSQLParameterValues(SqlCommand Cmd, object[] Params)
        {
            if (Params == null) {
                return;
            }
            for (int i = 0; i < Params.Length; i++) {
                // Values go by position. Parameters beyond Params.Length keep their old values,
                // and more values than parameters makes the indexing throw.
                Cmd.Parameters[i].Value = Params[i] ?? DBNull.Value;
            }
        }

        public void SetOleParameterValues(OleDbCommand Cmd, object[] Params)
        {
            if (Params == null) {
                return;
            }
            for (int i = 0; i < Params.Length; i++) {
                Cmd.Parameters[i].Value = Params[i] ?? DBNull.Value;
            }
        }

        /// <summary>
        /// The next number that ends in its own mod-11 check digit, after one that does: the
        /// check digit is dropped, and the base counts up until one has a digit (0 to 9).
        /// </summary>
        public int CheckDigitMod11Next(int WithCheckDigit)
        {
            // Dividing by 10 drops the last digit. For example, 51 gives a base of 5, and the
            // first base tried is 6.
            int Result = WithCheckDigit / 10;
            int Temp;
            do {
                Result += 1;
                // A result of 0 means the base has no usable digit, so the loop moves on. Tracing
                // from 51: base 6 has sum 12 and digit 10, so it is rejected; base 7 has sum 14,
                // 14 % 11 = 3, digit 8, so the method returns 78.
                Temp = CheckDigitMod11(Result);
            } while (Temp <= 0);
            return Temp;
        }

        private static int CheckDigitMod11(int WithoutCheckDigit)
        {
            int x = WithoutCheckDigit;
            // Weights start at 2 on the last digit and go up by one per digit to the left, going
            // back to 2 after 9.
            int w = 2;
            int Sum = 0;
            while (x != 0) {
                Sum += (x % 10) * w;
                w += 1;
                if (w > 9) {
                    w = 2;
                }
                x /= 10;
            }
            // Digit runs from 1 to 11. A remainder of 0 or 1 gives 11 or 10, so the method returns
            // 0, which means no check digit. For example, 124 gives 4·2 + 2·3 + 1·4 = 18, 18 % 11
            // = 7, digit 4, so it returns 1244. An input of 0 also returns 0.
            int Digit = 11 - (Sum % 11);
            if (Digit > 9) {
                return 0;
            }
            return WithoutCheckDigit * 10 + Digit;
        }
        #endregion

        #region Diagnostics
        /// <summary>
        /// Every error the exception carries, one block each, as text. SQLState and NativeError
        /// keep the last error's values: for SQL Server both hold its number.
        /// </summary>
        public string DisplayDataException(SqlException Ex, ref string SQLState, ref int NativeError)
        {
            StringBuilder SB = new StringBuilder(512);
            SQLState = "";
            NativeError = 0;
            for (int i = 0; i < Ex.Errors.Count; i++) {
                SqlError Err = Ex.Errors[i];
                SB.AppendFormat("Index #{0}: Error {1}, Class {2}, State {3}, Line {4}, Server {5}, Procedure {6}: {7}", i, Err.Number, Err.Class, Err.State, Err.LineNumber, Err.Server, Err.Procedure, Err.Message);
                SB.Append(Environment.NewLine);
                // SqlError has no SQLState, so the error number is given in its text form. With no
                // errors, the method returns "" and leaves the out values at "" and 0.
                SQLState = Err.Number.ToString();
                NativeError = Err.Number;
            }
            return SB.ToString();
        }

        public string DisplayDataException(OleDbException Ex, ref string SQLState, ref int NativeError)
        {
            StringBuilder SB = new StringBuilder(512);
            SQLState = "";
            NativeError = 0;
            for (int i = 0; i < Ex.Errors.Count; i++) {
                OleDbError Err = Ex.Errors[i];
                SB.AppendFormat("Index #{0}: SQLState {1}, NativeError {2}, Source {3}: {4}", i, Err.SQLState, Err.NativeError, Err.Source, Err.Message);
                SB.Append(Environment.NewLine);
                // Each pass overwrites these values, so the last error in the collection is the
                // one returned.
                SQLState = Err.SQLState;
                NativeError = Err.NativeError;
            }
            return SB.ToString();
        }

        /// <summary> Logs the commands of the adapters given. </summary>
        public void DisplayDataAdapter(ref SqlDataAdapter SQLAdapter, ref OleDbDataAdapter OLEAdapter)
        {
            List<IDbCommand> Cmds = new List<IDbCommand>();
            if (SQLAdapter != null) {
                // Missing Select, Insert, Update or Delete commands are added as null and skipped
                // in the loop below.
                Cmds.AddRange(new IDbCommand[] { SQLAdapter.SelectCommand, SQLAdapter.InsertCommand, SQLAdapter.UpdateCommand, SQLAdapter.DeleteCommand });
            }
            if (OLEAdapter != null) {
                Cmds.AddRange(new IDbCommand[] { OLEAdapter.SelectCommand, OLEAdapter.InsertCommand, OLEAdapter.UpdateCommand, OLEAdapter.DeleteCommand });
            }
            foreach (IDbCommand Cmd in Cmds) {
                if (Cmd == null) {
                    continue;
                }
                StringBuilder SB = new StringBuilder(512);
                SB.Append("SQL=");
                SB.Append(Cmd.CommandText);
                foreach (IDataParameter P in Cmd.Parameters) {
                    // Each parameter is shown as name(source column)=value. The line is written to
                    // the log whatever cMELRADEXLog.LogIsActive says.
                    SB.AppendFormat(", {0}({1})={2}", P.ParameterName, P.SourceColumn, MELRADEX_StringFromObj(P.Value));
                }
                cMELRADEXLog.InsertMsg(SB.ToString());
            }
        }

        /// <summary> The rows of Tbl that carry an error: the error and the row's values. </summary>
        public string DisplayErrorRows(DataTable Tbl)
        {
            if (Tbl == null || !Tbl.HasErrors) {
                return "";
            }
            StringBuilder SB = new StringBuilder(512);
            SB.Append("Rows with errors in ");
            SB.Append(Tbl.TableName);
            foreach (DataRow Row in Tbl.GetErrors()) {
                SB.Append(Environment.NewLine);
                SB.Append(Row.RowState.ToString());
                SB.Append(": ");
                SB.Append(Row.RowError);
                // A deleted row has no Current version, and reading one would throw, so its
                // Original values are shown instead.
                DataRowVersion Version = Row.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current;
                foreach (DataColumn Col in Tbl.Columns) {
                    SB.AppendFormat(", {0}={1}", Col.ColumnName, MELRADEX_StringFromObj(Row[Col, Version]));
                }
            }
            return SB.ToString();
        }
        #endregion
    }
}
