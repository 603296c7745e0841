// The row check that 019 QuaroTo's server item calls before it counts a row as changed.
using System.Data;

namespace SyviRel
{
    public partial class MELRADEXAdoNet
    {
        /// <summary>
        /// A row marked Modified whose current values all equal its original ones is set back to
        /// Unchanged, so only real changes count as pending.
        /// </summary>
        public void VerifyRowChanged(DataTable Table, DataRow Row)
        {
            if (Row == null || Row.RowState != DataRowState.Modified) return;
            foreach (DataColumn Column in Table.Columns)
            {
                if (!Equals(Row[Column, DataRowVersion.Original], Row[Column, DataRowVersion.Current])) return;
            }
            Row.AcceptChanges();
        }
    }
}
