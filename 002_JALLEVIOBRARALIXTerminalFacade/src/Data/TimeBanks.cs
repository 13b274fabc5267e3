/*
 * Defines a table of per-employee time bank entries with an auto-numbered key, filled one entry at
 * a time through AddRow.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    /// <summary>
    /// Summary description for TimeBanks.
    /// </summary>
    [DesignerCategory("Code")]
    public class TimeBanks : System.Data.DataTable
    {
        public const string TABLE_NAME = "TimeBanks";

        public const string ID_FIELD = "Id";
        public const string EMPLOYEEID_FIELD = "EmployeeId";
        public const string DATEBANK_FIELD = "DateBank";
        public const string AMMOUNT_FIELD = "Ammount";

        public TimeBanks() : base()
        {
            buildTable();
        }

        private void buildTable()
        {
            TableName = TABLE_NAME;

            DataColumn idCol = Columns.Add(ID_FIELD, typeof(int));
            idCol.AllowDBNull = false;
            // Ids are generated by NewRow starting from the seed of 1, so callers of AddRow never
            // supply one.
            idCol.AutoIncrement = true;
            idCol.AutoIncrementSeed = 1;

            PrimaryKey = new DataColumn[] {idCol};

            DataColumn employeeIDCol = Columns.Add(EMPLOYEEID_FIELD, typeof(int));
            employeeIDCol.AllowDBNull = false;

            Columns.Add(DATEBANK_FIELD, typeof(DateTime)).AllowDBNull = false;
            Columns.Add(AMMOUNT_FIELD, typeof(decimal)).AllowDBNull = false;
        }

        /// <summary>
        /// The double hours value is converted to the decimal Ammount column when assigned, and the
        /// row is added at once and returned so the caller can read its generated Id. Employee,
        /// date and amount all reject DBNull, which is why each is set before Rows.Add.
        /// </summary>
        internal DataRow AddRow(int employeeID, DateTime tbDate, double timeBankHours)
        {
            DataRow newRow = NewRow();

            newRow[EMPLOYEEID_FIELD] = employeeID;
            newRow[DATEBANK_FIELD] = tbDate;
            newRow[AMMOUNT_FIELD] = timeBankHours;

            Rows.Add(newRow);

            return newRow;
        }
    }
}
