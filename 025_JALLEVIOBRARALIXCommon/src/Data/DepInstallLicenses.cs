/*
 * Defines license rows that belong to an installation, keyed by an auto-numbered LICENSE_ID and
 * grouped by INSTALL_ID. It provides helpers to add a license to an installation, to fetch or
 * delete all licenses of one installation, and to remap installation IDs through
 * DataHelper.ReplaceIDs.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    /// <summary>
    /// Table definition and handling for table DEP_INSTALL_LICENSES
    /// </summary>
    [DesignerCategory("Code")]
    public class DepInstallLicenses : DataTable
    {
        // table name and field names
        public const string TABLE_NAME = "DEP_INSTALL_LICENSES";
        public const string LICENSE_ID_FIELD = "LICENSE_ID";
        public const string INSTALL_ID_FIELD = "INSTALL_ID";
        public const string LICENSE_KEY_FIELD = "LICENSE_KEY";
        public const string TYPE_FIELD = "TYPE";
        public const string START_DATE_FIELD = "START_DATE";
        public const string END_DATE_FIELD = "END_DATE";
        public const string NOTE_FIELD = "NOTE";

        public DepInstallLicenses() : base()
        {
            BuildTable();
        }

        // BuildTable()
        // build the DEP_INSTALL_LICENSES tables columns
        // =============================================
        private void BuildTable()
        {
            // table name
            TableName = TABLE_NAME;

            // columns
            DataColumn col;

            col = this.Columns.Add(LICENSE_ID_FIELD, typeof(Int32));
            col.AllowDBNull = false; // cannot be NULL
            // Keys are generated from 1 upward, so AddNewRow never sets LICENSE_ID.
            col.AutoIncrement = true;
            col.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { col };

            col = this.Columns.Add(INSTALL_ID_FIELD, typeof(Int32));
            col.AllowDBNull = false; // cannot be NULL

            col = this.Columns.Add(LICENSE_KEY_FIELD, typeof(string));
            col.AllowDBNull = false; // cannot be NULL

            this.Columns.Add(TYPE_FIELD, typeof(string));
            this.Columns.Add(START_DATE_FIELD, typeof(DateTime));
            this.Columns.Add(END_DATE_FIELD, typeof(DateTime));

            this.Columns.Add(NOTE_FIELD, typeof(string));
        }

        /// <summary>
        /// Delegates to DataHelper.ReplaceIDs, naming INSTALL_ID as the column the given map is
        /// applied to.
        /// </summary>
        public void UpdateDepInstallIDs(Hashtable newInstallRows)
        {
            DataHelper.ReplaceIDs(this, newInstallRows, INSTALL_ID_FIELD);
        }

        public DataRow AddNewRow(int installID, string licenseKey, string type)
        {
            // Add new Row in table
            DataRow newRow = this.NewRow();

            // Install ID
            newRow[INSTALL_ID_FIELD] = installID;

            // A null argument leaves its column unset; LICENSE_KEY does not allow null, so
            // Rows.Add accepts the row only when a license key is given.
            if (licenseKey != null)
                newRow[LICENSE_KEY_FIELD] = licenseKey;

            if (type != null)
                newRow[TYPE_FIELD] = type;

            Rows.Add(newRow);
            return newRow;
        }

        public DataRow[] FindInstallRows(int installID)
        {
            // INSTALL_ID is numeric, so the value goes into the filter unquoted, e.g. INSTALL_ID =
            // 7.
            return Select(string.Format("{0} = {1}", INSTALL_ID_FIELD, installID));
        }

        public void DeleteInstallRows(int installID)
        {
            DataRow[] rows = FindInstallRows(installID);
            // The loop runs over the array that Select returned, not over Rows, so rows that
            // Delete removes outright (those added since the last AcceptChanges) do not disturb
            // it; all other rows are only marked Deleted.
            foreach (DataRow row in rows)
                row.Delete();
        }
    }
}
