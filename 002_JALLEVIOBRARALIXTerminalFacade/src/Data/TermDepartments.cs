/*
 * Copies department rows into a table of Id, Name and ClockId. Both collection constructors pass
 * each source row to addNewRow. That method writes DEP_ID into both Id and ClockId and prefers
 * FULL_NAME over NAME.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    [DesignerCategory("Code")]
    public class TermDepartments : DataTable
    {
        public const string TABLE_NAME = "TermDepartments";
        public const string ID_FIELD = "Id";
        public const string NAME_FIELD = "Name";
        public const string CLOCKID_FIELD = "ClockId";

        public TermDepartments() {
            buildTable();
        }

        public TermDepartments(DataRow[] departmentRows) : this( ) {
            fillWithData(departmentRows);
        }

        public TermDepartments(DataRowCollection departmentRows) : this( ) {
            fillWithData(departmentRows);
        }

        #region Private methods
        private void fillWithData(DataRowCollection departmentRows) {
            foreach (DataRow row in departmentRows)
            {
                addNewRow(row);
            }
        }

        private void fillWithData(DataRow[] departmentRows) {
            foreach (DataRow row in departmentRows)
            {
                addNewRow(row);
            }     
        }
        private void addNewRow(DataRow departmentRow) {
            DataRow row = NewRow();
            row[ID_FIELD] = departmentRow["DEP_ID"];
            // Falls back to NAME only when FULL_NAME is DBNull. If NAME is DBNull too, Rows.Add
            // throws a NoNullAllowedException because Name disallows nulls.
            if (departmentRow["FULL_NAME"] == System.DBNull.Value) {
                row[NAME_FIELD] = departmentRow["NAME"];
            } else {
                row[NAME_FIELD] = departmentRow["FULL_NAME"];    
            }
            row[CLOCKID_FIELD] = departmentRow["DEP_ID"];
            this.Rows.Add(row);
        }

        private void buildTable() {
            this.TableName = TermDepartments.TABLE_NAME;
            // Id is the primary key, so a DEP_ID repeated in the source makes Rows.Add throw a
            // ConstraintException.
            DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(int));
            idColumn.AllowDBNull = false;
            this.PrimaryKey = new DataColumn[]{idColumn};

            this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
            this.Columns.Add(CLOCKID_FIELD, typeof(int)).AllowDBNull = false;
        }
        #endregion
    }
}
