using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data {
    /// <summary>
    /// Experience records for one employee.
    /// </summary>
    [DesignerCategory("Code")]
    public class EmployeeExperience : DataTable {
        public const string TABLE_NAME = "EMPLOYEE_EXPERIENCE";
        #region Field name constants
        public const string ID_FIELD = "ID"; // PK, Autoincrement
        public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID"; // NotNull
        public const string EXPERIENCE_ID_FIELD = "EXPERIENCE_ID";
        public const string NAME_FIELD = "NAME"; // NotNull
        public const string PLACE_FIELD = "PLACE";
        public const string PERIOD_FIELD = "PERIOD";
        public const string DESC_FIELD = "DESC";
        #endregion
        // Since Employee property is not stored in DB it has to be stored separately.
        // Setter and getter are defined below.
        private int employeeID;
        public int EmployeeID {
            get {
                return employeeID;
            }
            set {
                employeeID = value;
            }
        }


        /// <summary>
        /// Creates new instance using parameter.
        /// </summary>
        /// <param name="employeeID"></param>
        public EmployeeExperience(int employeeID)
            : this() {
            // Chained to the parameterless constructor, so the columns exist before the field is
            // set.
            this.employeeID = employeeID;
        }

        /// <summary>
        /// Creates new instance not using any parameters.
        /// </summary>
        public EmployeeExperience() {
            buildTable();
        }

        private void buildTable() {
            TableName = TABLE_NAME;
            
            DataColumn idColumn = Columns.Add(ID_FIELD, typeof(Int32));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { idColumn };
            DataColumn employeeIdColumn = Columns.Add(EMPLOYEE_ID_FIELD, typeof(Int32));
            employeeIdColumn.AllowDBNull = false;
            DataColumn experienceIdColumn = Columns.Add(EXPERIENCE_ID_FIELD, typeof(Int32));
            DataColumn nameColumn = Columns.Add(NAME_FIELD, typeof(string));
            nameColumn.AllowDBNull = false;
            DataColumn placeColumn = Columns.Add(PLACE_FIELD, typeof(string));
            DataColumn periodColumn = Columns.Add(PERIOD_FIELD, typeof(string));
            DataColumn descColumn = Columns.Add(DESC_FIELD, typeof(string));
        }


        // Copies the table together with the employeeID value, which the base Copy() leaves out.
        public new EmployeeExperience Copy() {
            EmployeeExperience instanceCopy = (EmployeeExperience)base.Copy();
            instanceCopy.employeeID = this.employeeID;
            return instanceCopy;
        }
    }
}
