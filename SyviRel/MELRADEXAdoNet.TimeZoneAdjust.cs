// The time-zone adjustment that the endpoint window (024 UpdateJobDefinitionsAndLaunch) calls. A
// data set read from another computer's XML comes with its dates moved by the difference of the two
// computers' time zones; the date zero (1900-01-01) that empty dates hold shows how far.
using System;
using System.Data;

namespace SyviRel
{
    public partial class MELRADEXAdoNet
    {
        private static readonly DateTime DateZero = new DateTime(1900, 1, 1);

        /// <summary>
        /// How far the dates of the data set were moved: the distance from 1900-01-01 of the first
        /// date within a day of it (an empty date as read here); zero when there is none.
        /// </summary>
        public static TimeSpan FindAdjustTime(DataSet Data)
        {
            foreach (DataTable Table in Data.Tables)
                foreach (DataColumn Column in Table.Columns)
                {
                    if (Column.DataType != typeof(DateTime)) continue;
                    foreach (DataRow Row in Table.Rows)
                    {
                        if (Row.RowState == DataRowState.Deleted || Row.IsNull(Column)) continue;
                        TimeSpan Distance = (DateTime)Row[Column] - DateZero;
                        if (Distance != TimeSpan.Zero && Distance.Duration() < TimeSpan.FromDays(1)) return Distance;
                    }
                }
            return TimeSpan.Zero;
        }

        /// <summary>Moves every date of the data set back by Adjust (so that 1900-01-01 + Adjust reads 1900-01-01 again).</summary>
        public static void AdjustTimeValues(TimeSpan Adjust, DataSet Data)
        {
            foreach (DataTable Table in Data.Tables)
                foreach (DataColumn Column in Table.Columns)
                {
                    if (Column.DataType != typeof(DateTime) || Column.ReadOnly) continue;
                    foreach (DataRow Row in Table.Rows)
                    {
                        if (Row.RowState == DataRowState.Deleted || Row.IsNull(Column)) continue;
                        Row[Column] = (DateTime)Row[Column] - Adjust;
                    }
                }
        }
    }
}
