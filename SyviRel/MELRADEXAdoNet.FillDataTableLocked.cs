// FillDataTable without NeedLock, the form in which the WPF programs (026) call it.
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Runtime.InteropServices;

namespace SyviRel
{
    public partial class MELRADEXAdoNet
    {
        /// <summary>
        /// Overload that always takes LockAdoNet, as ExecuteCmd's does.
        /// </summary>
        public void FillDataTable(string SQL, [Optional, DefaultParameterValue(null)] ref DataTable DT, [Optional, DefaultParameterValue(CommandType.Text)] CommandType CommandType, [Optional, DefaultParameterValue(600)] int CommandTimeout, [Optional, DefaultParameterValue(null)] object[] Params, [Optional, DefaultParameterValue(null)] string[] ParamNames, [Optional, DefaultParameterValue(false)] bool Append, [Optional, DefaultParameterValue(null)] DataTable Table, [Optional, DefaultParameterValue(0)] ref int RecordsLoaded, [Optional, DefaultParameterValue(null)] ref SqlCommand SQLCommand, [Optional, DefaultParameterValue(null)] ref OleDbCommand OleCommand, bool UsePrepare = false)
        {
            // Passes true where the other overload takes NeedLock, so every call through this form
            // runs under LockAdoNet. All other arguments go through unchanged, including the ref
            // ones, so DT, RecordsLoaded and the two commands come back as that overload leaves
            // them.
            FillDataTable(SQL, true, ref DT, CommandType, CommandTimeout, Params, ParamNames, Append, Table, ref RecordsLoaded, ref SQLCommand, ref OleCommand, UsePrepare);
        }
    }
}
