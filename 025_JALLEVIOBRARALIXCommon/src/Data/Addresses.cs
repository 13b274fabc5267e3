/*
 * Defines an in-memory DataTable schema for employee addresses: an auto-incrementing integer ID as
 * primary key, a required employee ID, street and city, and optional zip, country code and note.
 * The EmployeeID property lives on the table object and not in any row, so each added row still
 * needs its own EMPLOYEE_ID value.
 */
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [System.ComponentModel.DesignerCategory("Code")]
	public class Addresses : DataTable
	{
        public const string TABLE_NAME = "EMPLOYEE_ADDRESSES";
        public const string ID_FIELD = "ID";
        public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
        public const string STREET_FIELD = "STREET";
        public const string CITY_FIELD = "CITY";
        public const string ZIP_FIELD = "ZIP";
        public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
        public const string NOTE_FIELD = "NOTE";

        private int employeeID;

        public int EmployeeID
        {
			get { return employeeID; }
			set { employeeID = value; }
		}


        /// <summary>
        /// Chains to the parameterless constructor first, so the columns already exist when the
        /// employee ID is stored.
        /// </summary>
        public Addresses( int employeeID ) : this()
        {
            this.employeeID = employeeID;
        }

        public Addresses()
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
            Columns.Add( STREET_FIELD, typeof( string ) ).AllowDBNull = false;
            Columns.Add( CITY_FIELD, typeof( string ) ).AllowDBNull = false;
            Columns.Add( ZIP_FIELD, typeof( string ) );
            Columns.Add( COUNTRY_CODE_FIELD, typeof( string ) );
            Columns.Add( NOTE_FIELD, typeof( string ) );
        }
    }
}
