// The data set helpers that the status hub (020 GetConfiguration) calls: its rows as log text, its
// dates in UTC.
using System;
using System.Data;
using System.Text;

namespace SyviRel
{
    public partial class MELRADEXAdoNet
    {
        /// <summary>
        /// The rows of every table of a data set as text (one line per row, "Column=Value" pairs),
        /// for the log. WithTableNames puts each table's name and row count before its rows.
        /// </summary>
        public static string DisplayDatasetRows(DataSet Data, bool WithTableNames)
        {
            var Text = new StringBuilder();
            foreach (DataTable Table in Data.Tables)
            {
                if (WithTableNames)
                    Text.AppendFormat("{0} ({1:n0} rows)", Table.TableName, Table.Rows.Count).AppendLine();
                foreach (DataRow Row in Table.Rows)
                {
                    if (Row.RowState == DataRowState.Deleted) continue;
                    for (int i = 0; i < Table.Columns.Count; i++)
                    {
                        if (i > 0) Text.Append(", ");
                        Text.Append(Table.Columns[i].ColumnName).Append('=').Append(Row[i]);
                    }
                    Text.AppendLine();
                }
            }
            return Text.ToString();
        }

        /// <summary>
        /// Converts every date value of the data set to UTC (local values are converted, values of
        /// unspecified kind are taken as UTC).
        /// </summary>
        public static void ForceAllUTCTimes(DataSet Data)
        {
            foreach (DataTable Table in Data.Tables)
                foreach (DataColumn Column in Table.Columns)
                {
                    if (Column.DataType != typeof(DateTime)) continue;
                    foreach (DataRow Row in Table.Rows)
                    {
                        if (Row.RowState == DataRowState.Deleted || Row.IsNull(Column)) continue;
                        var Value = (DateTime)Row[Column];
                        if (Value.Kind == DateTimeKind.Local) Row[Column] = Value.ToUniversalTime();
                        else if (Value.Kind == DateTimeKind.Unspecified) Row[Column] = DateTime.SpecifyKind(Value, DateTimeKind.Utc);
                    }
                }
        }
    }
}
