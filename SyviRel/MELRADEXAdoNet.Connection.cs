using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using System.Threading;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using static Microsoft.VisualBasic.Strings;
using static Microsoft.VisualBasic.Information;
using System.IO;

using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Transactions;

using System.Security.Principal;

using DorleTra;

//-------------------------------------------------------
// Description:
// Handles the database connection. This is not the only class that will interface with 
// the database, but will be the main access route.
//-------------------------------------------------------

namespace SyviRel
{
    using static MELRADEXCommonSource;

    public partial class MELRADEXAdoNet : System.IDisposable
    {
        #region Properties
        ///<summary> Path to the lock database or SQL Server folder </summary>
        public string LockPath {
            get {
                string retval;
                if (m_SQLServer) {
                    retval = DBInfoFolder;
                    retval = MELRADEX_BackslashAtEnd(ControlValueGet("LockFolder", retval), "\\");
                    if (Directory.Exists(retval) == false) {
                        try {
                            Directory.CreateDirectory(retval);
                        } catch (Exception ex) {
                            MELRADEX_AssertErrAttach(ex);
                        }
                    }
                }
                else {
                    retval = MELRADEX_GetDirFromPath(MELRADEX_UNCPath(m_JetPath), true);
                }
                return retval;
            }
        }

        public bool IsJet {
            get {
                return Len(m_JetPath) > 0 && !m_SQLServer;
            }
        }
        public bool IsSqlServer {
            get {
                return m_SQLServer;
            }
        }
        public bool IsSqlServer2005 {
            get {
                return m_SqlVersionNum >= 9;
            }
        }

        [System.Runtime.CompilerServices.IndexerName("MaxTextLength")]
        public string this[bool AsIndex = false] {
            get {
                if (m_SqlVersionNum >= 9) {
                    if (AsIndex) {
                        return "400";
                    } else {
                        return "Max";
                    }
                } else if (m_SQLServer) {
                    if (AsIndex) {
                        return "400";
                    } else {
                        return "2000";
                    }
                } else {
                    return "255";
                }
            }
        }

        
        public int MaxTextLengthNum(bool AsIndex = false) {
            if (m_SqlVersionNum >= 9) {
                if (AsIndex) {
                    return 400;
                } else {
                    return 4000;
                }
            } else if (m_SQLServer) {
                if (AsIndex) {
                    return 400;
                } else {
                    return 2000;
                }
            } else {
                return 255;
            }
        }
        #endregion

        public int OpenDatabase([Optional, DefaultParameterValue("")] string ConnectionString, [Optional, DefaultParameterValue(false)] ref bool DBOpened, bool RaiseError = true)
        {
            int RoutineId = default;
            int r = 1010;
            bool b = default;
            try {
                LockAdoNet.WaitOne();
                RoutineId = MELRADEX_RoutinePush("MELRADEXAdoNet.OpenDatabase");
                DBOpened = false;
                if (Len(ConnectionString) == 0) { // No connect string given, use existing
                    ConnectionString = m_DBConnString;
                    if (Len(ConnectionString) == 0) {
                        MELRADEX_ErrAttach(1010, MELRADEX_Msg(2933));
                        if (MELRADEXErr_Number != 0) {
                            r = MELRADEXErr_Number;
                        }
                        return r;
                    }
                }
                if (m_SQLServer) {
                    // This appears to be how we fix 'The connection pool has been exhausted' errors.
                    // Often this error happens when SQL Server loses a connection, it cantakes a while before this is recognized.
                    // in aggregate all of those disconnects put up an error.
                    // This queuing with a delay seems to fix that error,sorta a poor man's connection pool.
                    DateTime dtWaitLimit = DateTime.UtcNow.AddMinutes(4); // Duration past start that we'll wait for a connection to open

                    do {
                        try {
                            b = false;

                            // Recover the existing connection or make a new one
                            if (SQLDBConnection == null) {
                                SQLDBConnection = new SqlConnection();
                            } else {
                                if (SQLDBConnection.State == ConnectionState.Open) {
                                    r = 0;
                                    cMELRADEXLog.InsertMsg("SQLDBConnection already open.");
                                    continue;
                                }
                            }

                            // Keep the connection from trapping in a connect before we can even connect
                            if (ConnectionString.ToLower().Contains("connecttimeout") == false &&
                                    ConnectionString.ToLower().Contains("connection timeout") == false) {
                                if (ConnectionString.EndsWith(";") == false) {
                                    ConnectionString += ";";
                                }
                                ConnectionString += "Connection Timeout=120;";
                            }

                            // Make the connection
                            SQLDBConnection.ConnectionString = ConnectionString;
                            cMELRADEXLog.InsertMsg("Connecting to SQL database. Connection String=" + DisplayableConnectionString(ConnectionString));
                            SQLDBConnection.Open();
                            DBOpened = true;

                            // Check SQL Server version. SQL Server 2005 and later use Transaction Scopes.
                            string[] sVersNums = SQLDBConnection.ServerVersion.Split(".".ToCharArray());
                            if (sVersNums.Length > 0 && IsNumeric(sVersNums[0])) {
                                m_SqlVersionNum = int.Parse(sVersNums[0]);
                            } else {
                                m_SqlVersionNum = 8;
                            }
                            if (IsSqlServer2005) {
                                m_UseTransactionScope = true;
                            }

                            break;
                            // There was an error talking to the database, maybe the service stopped for now. Possibly the server stopped.?
                        } catch (SqlException e1) {
                            string sReport = "";
                            int SqlErrState = 0;
                            //** DisplayDataException sets Err.Number to the last number number for reasons unknown. Preserving here so routines don't need it.
                            string sSqlMsg = DisplayDataException(e1, ref sReport, ref SqlErrState);
                            if (cMELRADEXLog.LogIsActive) {
                                cMELRADEXLog.InsertMsg(sSqlMsg);
                            }

                            // Class = 14 / Err.Number = 18456 Login error.
                            // Class = 11 / Err.Number = 4060 Login error: cannot open SQL database.
                            // Allowing a retry within 5 minutes due to co-location db and services restart and brief lack of authority.
                            bool bForceRetry = false;
                            string sMsg = MELRADEX_Msg(7036); // "Initial attempt to connect to SQL Server database failed."
                            if (SqlErrState == 18456 && e1.Class == 14 || SqlErrState == 4060 && e1.Class == 11) {
                                sMsg += MELRADEX_Msg(7037); // "If the database and services are on the same server chances are the services were restarted before the database."
                                if (MELRADEX_TimerValue() < 5 * 60 * 1000) {
                                    bForceRetry = true;
                                }
                            }
                            if (e1.Class >= 20 && MELRADEX_TimerValue() < (5 * 60 * 1000) || bForceRetry == true) // Hard error locators are >= 20
                            {
                                if (DateTime.Compare(DateTime.UtcNow, dtWaitLimit) < 0) {
                                    MELRADEX_SleepRandom(1000, 3000, false);
                                    b = true;
                                }
                            }
                            if (!b) {
                                if (e1.Class >= 20) // Hard error locators are >= 20
                                {
                                    sSqlMsg = string.Format(MELRADEX_Msg(7038), DatabasePath) + Environment.NewLine + sSqlMsg;
                                    MELRADEX_LogEvent(sSqlMsg, EventLogEntryType.Error);
                                    if (SevereDBErrorCallback != null) {
                                        SevereDBErrorCallback(sSqlMsg);
                                    }
                                }
                                throw;
                            }
                        }
                    } while (b);
                } else {
                    DateTime dtWaitLimit = DateTime.UtcNow.AddSeconds(60); // Duration past start we'll wait for connection to open.
                    AllowSQLPrepares = false;

                    do {
                        try {
                            b = false;
                            // Recover the existing connection or make a new one
                            if (OleDBConnection == null) {
                                OleDBConnection = new OleDbConnection();
                            } else {
                                if (OleDBConnection.State == ConnectionState.Open) {
                                    r = 0;
                                    cMELRADEXLog.InsertMsg("OleDBConnection already open.");
                                    continue;
                                }
                            }

                            // Make the connection
                            OleDBConnection.ConnectionString = ConnectionString;
                            cMELRADEXLog.InsertMsg("Connecting to Jet database. Connection String=" + DisplayableConnectionString(ConnectionString));
                            OleDBConnection.Open();
                            DBOpened = true;
                            m_SqlVersionNum = 0; // Jet databases just use transactions
                            break;

                            // There was an error talking to the database, maybe the service stopped for now. Possibly the server stopped.?
                        } catch (OleDbException e2) {
                            string sReport = "";
                            int SqlErrState = 0;
                            //** DisplayDataException sets Err.Number to the last number number for reasons unknown. Preserving here so routines don't need it.
                            string sSqlMsg = DisplayDataException(e2, ref sReport, ref SqlErrState);
                            if (cMELRADEXLog.LogIsActive) {
                                cMELRADEXLog.InsertMsg(sSqlMsg);
                            }
                            // Note: Even the Jet 4.0 ADONet was killing itself on this error, "Unspecified error"
                            if (sSqlMsg.Contains("Unspecified error") && DateTime.Compare(DateTime.UtcNow, dtWaitLimit) < 0) {
                                OleDBConnection.Dispose();
                                OleDBConnection = null;
                                MELRADEX_SleepRandom(1000, 3000, false);
                                b = true;
                            } else if (sReport == "3043" // Disk or network error.
                            || sReport == "3045" // CreateFile(\\server\share\data.mdb) failed.
                            || sReport == "3049" // Unrecognized database format.
                            || sReport == "3073" // Operation must use an updatable query
                            || sReport == "3239" // Database needs to be repaired or is an unrecognized version.
                            || sReport == "3734") // Query Object is not a valid filename.
                            {
                                if ((DateTime.Compare(DateTime.UtcNow, dtWaitLimit) < 0)) {
                                    OleDBConnection.Dispose();
                                    OleDBConnection = null;
                                    MELRADEX_SleepRandom(1000, 3000, false);
                                    b = true;
                                } else {
                                    sSqlMsg = string.Format(MELRADEX_Msg(7038), DatabasePath) + Environment.NewLine + sSqlMsg;
                                    MELRADEX_LogEvent(sSqlMsg, EventLogEntryType.Error);
                                    if (SevereDBErrorCallback != null) {
                                        SevereDBErrorCallback(sSqlMsg);
                                    }
                                    throw;
                                }
                            } else {
                                throw;
                            }
                        }
                    } while (b);
                }
                r = 0;
                DBOpenCount += 1;
                m_ConnectionThreadId = Thread.CurrentThread.ManagedThreadId;
                m_ConnectionThreadName = Thread.CurrentThread.Name;
                return r;

                //**********************************************************
                // If there is a distributed transaction taking place, there appears to be a possibility of encountering a 
                // distributed transaction manager communication exception when opening a connection.
                // One option to avoid this is to set the Enlist parameter to False in the connection string.
                //**********************************************************
            } catch (TransactionManagerCommunicationException eTMC) {
                MELRADEX_ErrAttach(1010, "Probably a DB Open/Close within a transaction. ", EventSeverity: MELRADEXCommon.EventSeverity.Event_Exception, Exception: eTMC);
                DBOpenFails += 1;
                if (SQLDBConnection != null) {
                    SQLDBConnection.Dispose();
                    SQLDBConnection = null;
                }
                if (OleDBConnection != null) {
                    OleDBConnection.Dispose();
                    OleDBConnection = null;
                }
                if (MELRADEXErr_Number != 0) {
                    r = MELRADEXErr_Number;
                }
                // Normally caller skips this error and retries open
                if (RaiseError) {
                    throw;
                }
                return r;
            } catch (MELRADEXException eMELRADEX) {
                MELRADEX_AssertErrAttach(eMELRADEX);
                DBOpenFails += 1;
                if (SQLDBConnection != null) {
                    SQLDBConnection.Dispose();
                    SQLDBConnection = null;
                }
                if (OleDBConnection != null) {
                    OleDBConnection.Dispose();
                    OleDBConnection = null;
                }
                if (eMELRADEX.ErrNumber != 0) {
                    r = eMELRADEX.ErrNumber;
                }
                // Normally caller skips this error and retries open
                MELRADEX_LogEvent(eMELRADEX.Message, EventLogEntryType.Warning);
                if (RaiseError) {
                    throw;
                }
                return r;
            } catch (SqlException e3) {
                string sReport = "";
                int SqlErrState = 0;
                //** DisplayDataException sets Err.Number to the last number number for reasons unknown. Preserving here so routines don't need it.
                string sSqlMsg = DisplayDataException(e3, ref sReport, ref SqlErrState);
                MELRADEX_ErrAttach(1010, sSqlMsg, EventSeverity: MELRADEXCommon.EventSeverity.Event_Exception, Exception: e3);
                DBOpenFails += 1;

                if (SQLDBConnection != null) {
                    SQLDBConnection.Dispose();
                    SQLDBConnection = null;
                }
                if (OleDBConnection != null) {
                    OleDBConnection.Dispose();
                    OleDBConnection = null;
                }
                if (MELRADEXErr_Number != 0) {
                    r = MELRADEXErr_Number;
                }
                MELRADEX_LogEvent(MELRADEX_Msg(4129) + sSqlMsg, EventLogEntryType.Warning);
                // Normally caller skips this error and retries open
                if (RaiseError) {
                    throw;
                }
                return r;
            } catch (OleDbException eO) {
                MELRADEX_AssertErrAttach(eO);
                string sReport = "";
                int SqlErrState = 0;
                //** DisplayDataException sets Err.Number to the last number number for reasons unknown. Preserving here so routines don't need it.
                string sSqlMsg = DisplayDataException(eO, ref sReport, ref SqlErrState);
                MELRADEX_ErrAttach(1010, sSqlMsg, EventSeverity: MELRADEXCommon.EventSeverity.Event_Exception, Exception: eO);
                DBOpenFails += 1;
                if (SQLDBConnection != null) {
                    SQLDBConnection.Dispose();
                    SQLDBConnection = null;
                }
                if (OleDBConnection != null) {
                    OleDBConnection.Dispose();
                    OleDBConnection = null;
                }
                if (MELRADEXErr_Number != 0) {
                    r = MELRADEXErr_Number;
                }
                MELRADEX_LogEvent(MELRADEX_Msg(4129) + sSqlMsg, EventLogEntryType.Warning);
                // Normally caller skips this error and retries open
                if (RaiseError) {
                    throw;
                }
                return r;
            } catch (Exception eOpen) {
                MELRADEX_ErrAttach(1010, "", Exception: eOpen);
                DBOpenFails += 1;
                if (SQLDBConnection != null) {
                    SQLDBConnection.Dispose();
                    SQLDBConnection = null;
                }
                if (OleDBConnection != null) {
                    OleDBConnection.Dispose();
                    OleDBConnection = null;
                }
                if (MELRADEXErr_Number != 0) {
                    r = MELRADEXErr_Number;
                }
                if (RaiseError) {
                    throw;
                }
                return r;
            } finally {
                MELRADEX_RoutinePop(RoutineId);
                LockAdoNet.ReleaseMutex();
            }
        }

        public string FormatSQLCommands(string SQL, string[] Params =null, bool ForStoredProcedure = false, object[] ObjParams =null)
        {
            int i;
            string ParamText;
            var S = SQL;
            if (m_SQLServer == true) {
                // For use when MessageDebugAndPresent used to run SQL for debug
                S = Replace(S, "<LEFTJOIN>", "*");
                S = Replace(S, "<DATEQUOTE>", "'");
                S = Replace(S, "<&>", "+");
                S = Replace(S, "<DELETE *>", "DELETE");
                S = Replace(S, "<.*>", "");
                S = Replace(S, "<True>", "1");
                if (ForStoredProcedure) {
                    S = Replace(S, "<N>", ""); // SQL does not allow "N'" for unicode as a string param to a stored procedure
                } else {
                    S = Replace(S, "<N>", "N"); // Needed for unicode columns
                }
            }
            else {
                S = Replace(S, "<DATEQUOTE>", "#");
                S = Replace(S, "<&>", "&");
                S = Replace(S, "<DELETE *>", "DELETE *");
                S = Replace(S, "<.*>", ".*");
                S = Replace(S, "<True>", "True");
                S = Replace(S, "<N>", "");
            }
            int ParamNumber = 0;
            if (Params != null) {
                int LastIndex = UBound(Params, 1);
                for (i = 0; i <= LastIndex; i++) {
                    ParamText = Params[i];
                    ParamNumber += 1;
                    if (ForStoredProcedure) {
                        S = Replace(S, "'<" + ParamNumber.ToString() + ">'", ParamText); // QUOTED CHECK MUST BE DONE FIRST
                        S = Replace(S, "#<" + ParamNumber.ToString() + ">#", ParamText); // QUOTED CHECK MUST BE DONE FIRST
                    } else {
                        ParamText = Replace(ParamText, "'", "''");
                    }
                    S = Replace(S, "<" + ParamNumber.ToString() + ">", ParamText);
                }
            } else if (ObjParams != null) {
                int LastIndex = UBound(ObjParams, 1);
                for (i = 0; i <= LastIndex; i++) {
                    ParamText = MELRADEX_StringFromObj(ObjParams[i]);
                    ParamNumber += 1;
                    if (ForStoredProcedure) {
                        S = Replace(S, "'<" + ParamNumber.ToString() + ">'", ParamText); // QUOTED CHECK MUST BE DONE FIRST
                        S = Replace(S, "#<" + ParamNumber.ToString() + ">#", ParamText); // QUOTED CHECK MUST BE DONE FIRST
                    } else {
                        ParamText = Replace(ParamText, "'", "''");
                    }
                    S = Replace(S, "<" + ParamNumber.ToString() + ">", ParamText);
                }
            }
            return S;
        }

        public string SqlLike(string InputStr)
        {
            InputStr = Replace(InputStr, "*", "%");
            return Replace(InputStr, "?", "_");

        }

        public string SqlRemoveLikeCharacters(string InputStr)
        {
            int n;
            StringBuilder B = new StringBuilder(256);
            {
                int n1 = Len(InputStr);
                for (n = 1; n <= n1; n++) {
                    string s = Mid(InputStr, n, 1);
                    // use brackets if like character in search string
                    if (s == "["
                    || s == "_"
                    || s == "%") {
                        B.Append("[" + Mid(InputStr, n, 1) + "]");
                    } else {
                        B.Append(Mid(InputStr, n, 1));
                    }
                }
            }
            return B.ToString();
        }

        public string SQLDateTime(DateTime OrigDateAndTime, bool ForParam=false)
        {
            OrigDateAndTime = MELRADEX_UseDBDateZero(OrigDateAndTime);
            string r = string.Format("{0:yyyy}-{0:MM}-{0:dd} {0:HH}:{0:mm}:{0:ss}", OrigDateAndTime);
            if (IsJet) {
                r = "#" + r + "#";
            } else {
                if (ForParam == true) {
                    // Native data type for the SQL DATETIME data type, and is the format 
                    // used by the ODBC driver internally to represent SQL Server DATETIME values.
                    r = "{ts'" + r + "'}";
                } else {
                    r = "Convert(DateTime,'" + r + "',120)";
                }
            }
            return r;
        }

        private DateTime MELRADEX_UseDBDateZero(DateTime DateVal)
        {
            DateTime r, B;
            if (DateVal < new DateTime(1899, 12, 30))
            {
                B = new DateTime(1900, 1, 1);
                r = B.AddTicks(DateVal.Subtract(DateTime.MinValue).Ticks);
            } else if (DateVal < new DateTime(1900, 1, 1))
            {
                B = new DateTime(1900, 1, 1);
                r = B.AddTicks(DateVal.Subtract(new DateTime(1899, 12, 30)).Ticks);
            } else {
                r = DateVal;
            }
            return r;
        }

        private DateTime MELRADEX_UseDBDateZero(object DateObj)
        {
            DateTime r;
            if (Information.IsDBNull(DateObj)) {
                r = new DateTime(1900, 1, 1);
            } else {
                r = MELRADEX_UseDBDateZero(Conversions.ToDate(DateObj));
            }
            return r;
        }


        public void StmtCacheAdd(string SQL)
        {
            int RoutineId = default;
            try {
                LockAdoNet.WaitOne();
                RoutineId = MELRADEX_RoutinePush("MELRADEXAdoNet.StmtCacheAdd");
                // SQL statements accumulate in the statement cache.
                // Flush when the cache exceeds 16,000 characters. Ease up on non SQL Server use.
                m_StmtCache.Append(SQL);
                if (Strings.Right(SQL, 1) != ";")
                    m_StmtCache.Append(";");
                if (m_StmtCache.Length > 16000 || m_SQLServer == false) {
                    StmtCacheFlush();
                }
            } catch (Exception E1) {
                MELRADEX_AssertErrAttach(E1);
                throw;
            } finally {
                MELRADEX_RoutinePop(RoutineId);
                LockAdoNet.ReleaseMutex();
            }
        }


        public void StmtCacheFlush()
        {
            int RoutineId = default;
            try {
                LockAdoNet.WaitOne();
                RoutineId = MELRADEX_RoutinePush("MELRADEXAdoNet.StmtCacheFlush");
                if (m_StmtCache.Length > 0) {
                    string ECmd;
                    ECmd = m_StmtCache.ToString();
                    m_StmtCache.Remove(0, m_StmtCache.Length);
                    object RetVal = null;
                    ExecuteCmd(ECmd, CommandType.Text, 600, null, null, ref RetVal, false);
                }

            } catch (Exception) {
                m_StmtCache.Remove(0, m_StmtCache.Length);
                throw;
            } finally {
                MELRADEX_RoutinePop(RoutineId);
                LockAdoNet.ReleaseMutex();
            }
        }

        public void SaveConnectionInfo(string JetPath ="", string SQLServerName ="", string SQLDBName ="")
        {
            SaveConnectionInfo("","",JetPath,SQLServerName,SQLDBName);
        }

        public void SaveConnectionInfo(string SqlCePath, string JetPath = "", string SQLServerName = "", string SQLDBName = "")
        {
            SaveConnectionInfo(SqlCePath, "", JetPath, SQLServerName, SQLDBName);
        }

        public void SaveConnectionInfo(string SqlCePath, string SQLFailoverPartner, string JetPath = "", string SQLServerName = "", string SQLDBName = "")

        {
            try {
                LockAdoNet.WaitOne();
                // If not parameters are passed then retrieve them from an existing file
                if (Len(JetPath) == 0
                        && Len(SqlCePath) == 0
                        && Len(SQLServerName) == 0
                        && Len(SQLDBName) == 0) {
                   
                    string s = DBInfoFolder + DBInfoFileName;
                    if (File.Exists(s) == false) {
                        if (DBInfoFileName.ToUpperInvariant() != "SPIADONET.XML") {
                            s = DBInfoFolder + "MELRADEXAdoNet.xml";
                            if (File.Exists(s) == false) {
                                s = "";
                            }
                        } else {
                            s = "";
                        }
                    }
                    if (Len(s) > 0) {
                        if (cMELRADEXLog.LogIsActive) {
                            cMELRADEXLog.InsertMsg(string.Format("SaveConnectionInfo loading DB values from {0}", s));
                        }
                        DataTable DT = new DataTable(ModuleName);
                        {
                            var DT1 = DT;
                            DT1.Columns.Add("JetPath", typeof(string));
                            DT1.Columns.Add("SQLServerName", typeof(string));
                            DT1.Columns.Add("SQLDBName", typeof(string));
                            DT1.Columns.Add("Register1", typeof(string));
                            DT1.Columns.Add("Register2", typeof(string));
                            DT1.Columns.Add("SQLFailoverPartner", typeof(string));
                            DT1.ReadXml(s);
                            DT1.AcceptChanges();
                            if (DT1.Rows.Count > 0) {
                                JetPath = MELRADEX_StringFromObj(DT1.Rows[0]["JetPath"]);
                                SQLServerName = MELRADEX_StringFromObj(DT1.Rows[0]["SQLServerName"]);
                                SQLDBName = MELRADEX_StringFromObj(DT1.Rows[0]["SQLDBName"]);
                                Register1 = MELRADEX_StringFromObj(DT1.Rows[0]["Register1"]);
                                Register2 = MELRADEX_StringFromObj(DT1.Rows[0]["Register2"]);
                                SQLFailoverPartner = MELRADEX_StringFromObj(DT1.Rows[0]["SQLFailoverPartner"]);
                            }
                            DT1 = null; // do not use with
                            DT.Dispose();
                        }
                    }
                }

                JetPath = (JetPath ?? "");
                SQLServerName = (SQLServerName ?? "");
                SQLDBName = (SQLDBName ?? "");
                SQLFailoverPartner = (SQLFailoverPartner ?? "");

                if (JetPath != m_JetPath
                        || SQLServerName != m_SQLServerName
                        || SQLDBName != m_SQLDBName
                        || SQLFailoverPartner != _SQLFailoverPartner) {
                    if (cMELRADEXLog.LogIsActive) {
                        cMELRADEXLog.InsertMsg(string.Format("SaveConnectionInfo Set JetPath={0}, SQLServerName={1}, SQLDBName={2}, SQLFailoverPartner={3}", JetPath, SQLServerName, SQLDBName, SQLFailoverPartner));
                    }
                    m_JetPath = (JetPath ?? "");
                    m_SQLServerName = (SQLServerName ?? "");
                    m_SQLDBName = (SQLDBName ?? "");
                    _SQLFailoverPartner = SQLFailoverPartner;
                }
                BuildConnectionString();
                return;

            } catch (Exception e1) {
                MELRADEX_AssertErrAttach(e1);
                throw;

            } finally {
                LockAdoNet.ReleaseMutex();
            }
        }
    }

}
