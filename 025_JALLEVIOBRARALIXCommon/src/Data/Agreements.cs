/*
 * Holds an employee's agreements as a DataTable with an auto-incrementing ID key, a required
 * employee ID and employment-date flag, and an optional name and start and end dates. It also
 * formats an agreement's display name and looks up one employee's rows.
 */
using System;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [System.ComponentModel.DesignerCategory("Code")]
	public class Agreements : DataTable
	{
        public const string TABLE_NAME = "AGREEMENTS";
        public const string ID_FIELD = "ID";
        public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
        public const string NAME_FIELD = "NAME";
        public const string START_DATE_FIELD = "START_DATE";
        public const string IS_EMPLOYMENT_DATE_FIELD = "IS_EMPLOYMENT_DATE";
        public const string END_DATE_FIELD = "END_DATE";

        private int employeeID;
        private EmployeeRecord employee;

        public int EmployeeID
        {
			get { return employeeID; }
			set { employeeID = value; }
        }

        public EmployeeRecord Employee
        {
            get { return employee; }
            // Copies the record's EmployeeID into employeeID, so both properties describe the same
            // employee until EmployeeID is set separately.
            set
            {
                employee = value;
                employeeID = value.EmployeeID;
            }
        }

        public Agreements( int employeeID ) : this()
        {
            this.employeeID = employeeID;
        }

        public Agreements()
        {
            buildTable();
        }

        private void buildTable()
        {
            TableName = TABLE_NAME;

            DataColumn idColumn = Columns.Add( ID_FIELD, typeof( int ) );
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { idColumn };

            Columns.Add( EMPLOYEE_ID_FIELD, typeof( int ) ).AllowDBNull = false;
            Columns.Add( NAME_FIELD, typeof( string ) );
            Columns.Add( START_DATE_FIELD, typeof( DateTime ) );
            Columns.Add( IS_EMPLOYMENT_DATE_FIELD, typeof( bool ) ).AllowDBNull = false;
            Columns.Add( END_DATE_FIELD, typeof( DateTime ) );
        }

        public string GetFullAgreementName(DataRow agreementRow)
        {
            // Builds text such as 'Name (start...end)' with short-date formatting. A DBNull end
            // date formats as empty, giving 'Name (start...)'. START_DATE must hold a date,
            // because DBNull cannot be cast to DateTime.
            return string.Format("{0} ({1}...{2})", agreementRow[NAME_FIELD],
                (((DateTime)agreementRow[START_DATE_FIELD]).ToShortDateString()),
                (agreementRow[END_DATE_FIELD] != DBNull.Value ?((DateTime)agreementRow[END_DATE_FIELD]).ToShortDateString() : null));
        }

        public DataRow[] FindEmployeeRows(int employeeID)
        {
            // Builds a filter expression such as 'EMPLOYEE_ID = 5'. Select returns the matching
            // current rows, or an empty array when none match.
            return Select(string.Format("{0} = {1}", EMPLOYEE_ID_FIELD, employeeID));
        }
	}
}
