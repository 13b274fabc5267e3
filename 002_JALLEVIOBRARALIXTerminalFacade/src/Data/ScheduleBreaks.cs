/*
 * Holds planned breaks as rows of employee, department, start date and start and end hours.
 * AddBreakRows adds one row for each break in a plan's break collection, leaves DateTo empty and
 * lets Id number itself.
 */
using System;
using System.Data;
using System.ComponentModel;

using JALLEVIO.BRARALIX.Common;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    [DesignerCategory("Code")]
    public class ScheduleBreaks : DataTable
    {
        public const string TABLE_NAME = "ScheduleBreaks";
        public const string ID_FIELD = "Id";
        public const string EMPLOYEEID_FIELD = "EmployeeId";
        public const string DEPARTMENTID_FIELD = "DepartmentId";
        public const string DATEFROM_FIELD = "DateFrom";
        public const string DATETO_FIELD = "DateTo";
        public const string TIMEFROM_FIELD = "TimeFrom";
        public const string TIMETO_FIELD = "TimeTo";

        public ScheduleBreaks() {
            buildTable();
        }


        #region Private methods
        private void buildTable() {
            this.TableName = ScheduleBreaks.TABLE_NAME;
            // Id counts up from 1 within each table instance and is never set by AddBreakRows, so
            // Ids are unique only within one ScheduleBreaks.
            DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(int));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            this.PrimaryKey = new DataColumn[]{idColumn};

            this.Columns.Add(EMPLOYEEID_FIELD, typeof(int))
                .AllowDBNull = false;
            this.Columns.Add(DEPARTMENTID_FIELD, typeof(int))
                .AllowDBNull = false;
            this.Columns.Add(DATEFROM_FIELD, typeof(DateTime))
                .AllowDBNull = false;
            this.Columns.Add(DATETO_FIELD, typeof(DateTime));
            this.Columns.Add(TIMEFROM_FIELD, typeof(decimal))
                .AllowDBNull = false;
            this.Columns.Add(TIMETO_FIELD, typeof(decimal))
                .AllowDBNull = false;
        }
        #endregion


        #region Internal methods
        internal void AddBreakRows(
            int employeeID, 
            int departmentID,
            DateTime date, 
            TimeStringCol planBreaks)
        {
            // An empty planBreaks adds nothing. TimeFrom and TimeTo store the start and end as
            // hours, so a break from 12:00 to 12:30 becomes 12 and 12.5. The double TotalHours is
            // converted to decimal when assigned to the column.
            foreach (TimeString breakTime in planBreaks) 
            {
                DataRow row = NewRow();
                row[EMPLOYEEID_FIELD] = employeeID;
                row[DEPARTMENTID_FIELD] = departmentID;
                row[DATEFROM_FIELD] = date;
                row[DATETO_FIELD] = System.DBNull.Value;
                row[TIMEFROM_FIELD] = breakTime.StartTime.TotalHours;
                row[TIMETO_FIELD] = breakTime.EndTime.TotalHours;
                Rows.Add(row); 
            }
        }		
        #endregion
    }
}
