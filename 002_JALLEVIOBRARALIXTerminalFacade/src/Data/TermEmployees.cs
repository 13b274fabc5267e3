/*
 * Builds an employee table from one or more arrays of source rows, keeping one row per
 * EMPLOYEE_ID. Each kept row copies names, department, card, birth date and gender. DEP_ID is
 * written into both DepId and DepClockId.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    [DesignerCategory("Code")]
    public class TermEmployees : DataTable
    {
        #region Constants
        public const string TABLE_NAME = "TermEmployees";
        public const string ID_FIELD = "Id";
        public const string FIRSTNAME_FIELD = "FirstName";
        public const string LASTNAME_FIELD = "LastName";
        public const string DEPID_FIELD = "DepId";
        public const string CARDID_FIELD = "CardId";
        public const string DEPCLOCKID_FIELD = "DepClockId";
        public const string BIRTH_DATE_FIELD = "BirthDate";
        public const string GENDER_FIELD = "Gender";
        #endregion

        #region Constructors
        public TermEmployees()
		{
            buildTable();
        }

        public TermEmployees(DataRow[] employeeRows) : this() {
            fillWithData(employeeRows);
        }

        /// <summary>
        /// Arrays are handled in list order, so when an employee appears in several arrays, the
        /// first occurrence is the one kept.
        /// </summary>
        public TermEmployees(IList<DataRow[]> employeeRowList) : this() {
            fillWithData(employeeRowList);
        }
		#endregion

        #region Private methods
        private void fillWithData(IList<DataRow[]> employeeRowList) {
            foreach (DataRow[] employeeRows in employeeRowList)
            {
                fillWithData(employeeRows);
            }
        }

        private void fillWithData(DataRow[] employeeRows) {
            foreach (DataRow row in employeeRows)
            {
                int employeeID = (int) row["EMPLOYEE_ID"];
                // Rows.Contains searches the Id primary key. Skipping known IDs avoids the
                // ConstraintException a duplicate key would raise. For example, a second row for
                // employee 12 with another department adds nothing.
                if (!Rows.Contains(employeeID)) {
                    DataRow newRow = NewRow();

                    newRow[ID_FIELD] = employeeID;
                    newRow[FIRSTNAME_FIELD] = row["FIRST_NAME"];
                    newRow[LASTNAME_FIELD] = row["LAST_NAME"];
                    newRow[DEPID_FIELD] = row["DEP_ID"];
                    newRow[CARDID_FIELD] = row["CARD_ID"];
                    newRow[DEPCLOCKID_FIELD] = row["DEP_ID"];
                    newRow[BIRTH_DATE_FIELD] = row["BIRTH_DATE"];
                    newRow[GENDER_FIELD] = row["GENDER"];

                    this.Rows.Add(newRow);
                }
            }
        }

        private void buildTable() {
            this.TableName = TermEmployees.TABLE_NAME;
            DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(int));
            idColumn.AllowDBNull = false;
            this.PrimaryKey = new DataColumn[]{idColumn};

            // FIRST_NAME and LAST_NAME must be non-null in the source, or Rows.Add throws. The
            // other copied columns accept DBNull.
            this.Columns.Add(FIRSTNAME_FIELD, typeof(string)).AllowDBNull = false;
            this.Columns.Add(LASTNAME_FIELD, typeof(string)).AllowDBNull = false;
            this.Columns.Add(DEPID_FIELD, typeof(int));
            this.Columns.Add(CARDID_FIELD, typeof(string));
            this.Columns.Add(DEPCLOCKID_FIELD, typeof(int));
            this.Columns.Add(BIRTH_DATE_FIELD, typeof(DateTime));
            this.Columns.Add(GENDER_FIELD, typeof(int));
        }
        #endregion
    }
}
