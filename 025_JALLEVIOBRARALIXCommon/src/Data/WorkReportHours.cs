/*
 * Defines the column layout of a work-hours table whose TableName is "WORK_MATRIX". It has no
 * methods of its own, and callers fill and read the rows through the field-name constants. Each
 * row carries employee details, agreed weekly hours and a column number, text and description,
 * together with a row number and a text DATA value. A new table has the full schema and an
 * auto-numbered key from construction on.
 */
using System;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [System.ComponentModel.DesignerCategory("Code")]
    public class WorkReportHours : DataTable
    {
        public const string TABLE_NAME = "WORK_MATRIX";

        public const string ID_FIELD = "ID";
        public const string EMPLOYEE_NR_FIELD = "EMPLOYEE_NR";
        public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
        public const string FULL_NAME_FIELD = "FULL_NAME";
        public const string POSITION_FIELD = "POSITION";    // AGREED_POSITION resp. CONTRACT_POSITION
        // AGREED_HOURS  resp. JOB_CONTRACT_HOURS
        // (the number of hours the employee should work each week)
        public const string AGREED_HOURS_FIELD = "AGREED_HOURS";

        public const string COL_NR_FIELD = "COL_NR";
        public const string COL_TEXT_FIELD = "COL_TEXT";
        public const string COL_DESC_FIELD = "COL_DESC";
        public const string ROW_NR_FIELD = "ROW_NR";
        public const string DATA_FIELD = "DATA";

        public WorkReportHours()
        {
            buildTable();
        }

        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            // Create columns
            DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(Int32));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            // ID starts at 1, increases by one and is the primary key, so Rows.Find looks rows up
            // by this id.
            this.PrimaryKey = new DataColumn[] { idColumn };
            // Except for ID, every column accepts DBNull, because AllowDBNull is left at its
            // default.
            this.Columns.Add(EMPLOYEE_NR_FIELD, typeof(Int32));
            this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(Int32));
            this.Columns.Add(FULL_NAME_FIELD, typeof(string));
            this.Columns.Add(POSITION_FIELD, typeof(string));
            // Agreed hours are stored as a double, so fractional weekly hours such as 37.5 are
            // kept.
            this.Columns.Add(AGREED_HOURS_FIELD, typeof(double));
            this.Columns.Add(COL_NR_FIELD, typeof(Int32));
            this.Columns.Add(COL_TEXT_FIELD, typeof(string));
            this.Columns.Add(COL_DESC_FIELD, typeof(string));
            this.Columns.Add(ROW_NR_FIELD, typeof(Int32));
            this.Columns.Add(DATA_FIELD, typeof(string));
        }
    }
}
