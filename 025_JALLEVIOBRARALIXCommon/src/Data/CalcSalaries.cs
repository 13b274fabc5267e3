/*
 * Builds a DataTable with one row per employee and department pair and one column per day from a
 * start date to an end date. Each day cell holds a CalcSalaryItem or DBNull. Day columns are named
 * "yyyy-MM-dd" and every accessor rebuilds that name from a date, so a date outside the
 * construction range makes the column lookup throw. The UpdateRowItemValues overloads fill cells
 * through FindAddItem. GetItemSum and GetJoinedEmployeeRow add up one employee's cells across
 * departments. The parameterless constructor creates no columns at all.
 */
using System;
using System.Data;
using System.ComponentModel;

using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [DesignerCategory("Code")]
    public class CalcSalaries : DataTable
    {
        public const string TABLE_NAME = "CalcSalaries";

        public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
        public const string DEP_ID_FIELD = "DEP_ID";
        public const string SALARY = "SALARY";

        #region DataTable members
        /// <summary>
        /// Setting StartDate or EndDate does not add or remove day columns. GetJoinedEmployeeRow
        /// loops over these dates, so changing them can make it look up columns that do not exist.
        /// </summary>
        DateTime startDate;
        public DateTime StartDate
        {
            get { return startDate; }
            set { startDate = value; }
        }

        DateTime endDate;
        public DateTime EndDate
        {
            get { return endDate; }
            set { endDate = value; }
        }
        #endregion

        public CalcSalaries()
        {
        }

        public CalcSalaries(DateTime startDate, DateTime endDate)
        {
            this.startDate = startDate;
            this.endDate = endDate;
            buildTable(startDate, endDate);
        }

        private void buildTable(DateTime startDate, DateTime endDate)
        {
            this.TableName = TABLE_NAME;

            // Create datetime columns and primary key
            DataColumn employeeIDCol = this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(Int32));
            DataColumn departmentIDCol = this.Columns.Add(DEP_ID_FIELD, typeof(Int32));
            // The composite key makes Rows.Find take the employee id and the department id, in
            // that order.
            this.PrimaryKey = new DataColumn[] { employeeIDCol, departmentIDCol };

            // Create columns for each day
            for (DateTime i = startDate; i <= endDate; i = i.AddDays(1))
            {
                // Both ends are included: equal start and end dates give one day column, and an
                // end before the start gives none. The time of day is dropped from the column
                // name.
                string dayStr = i.ToString("yyyy-MM-dd");
                this.Columns.Add(dayStr, typeof(CalcSalaryItem));
            }
        }

        public DataRow FindAddRow(int employeeID, int departmentID)
        {
            DataRow row = FindRow(employeeID, departmentID);
            if (row == null)
            {
                // A new row starts with every day cell set to DBNull until an update fills it.
                row = NewRow();
                row[EMPLOYEE_ID_FIELD] = employeeID;
                row[DEP_ID_FIELD] = departmentID;
                this.Rows.Add(row);
            }
            return row;
        }

        // Find row with primary key
        public DataRow FindRow(int employeeID, int departmentID)
        {
            // The key values must follow the PrimaryKey order, employee first and then department.
            return this.Rows.Find(new object[] { employeeID, departmentID });
        }

        public DataRow[] FindEmployeeRows(int employeeID)
        {
            // Find row
            string query = string.Format("{0} = {1}",
                EMPLOYEE_ID_FIELD, employeeID);

            // CurrentRows leaves out deleted rows, so removed department rows do not count toward
            // any sum.
            return this.Select(query, null, DataViewRowState.CurrentRows);
        }

        public DataRow GetJoinedEmployeeRow(int employeeID)
        {

            DataRow[] teams = FindEmployeeRows(employeeID);

            // The row comes from NewRow but is never added, so the caller gets a detached row. If
            // the employee has no rows, all of its cells are DBNull.
            DataRow row = NewRow();
            // Set all columns
            if (teams.Length > 0)
            {
                // This copies the first row whole, including its DEP_ID. With a single department,
                // that row's day cells are used unchanged.
                row.ItemArray = teams[0].ItemArray;
                if (teams.Length > 1)
                {
                    // Update values for days
                    for (DateTime i = startDate; i <= endDate; i = i.AddDays(1))
                    {
                        string dayStr = i.ToString("yyyy-MM-dd");

                        CalcSalaryItem itemSum = new CalcSalaryItem();
                        foreach (DataRow teamRow in teams)
                        {
                            if (teamRow[dayStr] != DBNull.Value)
                            {
                                itemSum.Add((CalcSalaryItem)teamRow[dayStr]);
                            }
                        }
                        // With several departments every day is overwritten by a sum. A day that
                        // is empty in all of them gets a zeroed item, not DBNull.
                        row[dayStr] = itemSum;
                    }
                }
            }
            return row;
        }

        public CalcSalaryItem GetItemSum(int employeeID, DateTime date)
        {

            DataRow[] rows = FindEmployeeRows(employeeID);
            string dateStr = date.ToString("yyyy-MM-dd");

            // With no rows or only empty cells, the result is a zeroed item, not null.
            CalcSalaryItem itemSum = new CalcSalaryItem();
            foreach (DataRow row in rows)
            {
                if (row[dateStr] != DBNull.Value)
                {
                    itemSum.Add((CalcSalaryItem)row[dateStr]);
                }
            }
            return itemSum;
        }

        public CalcSalaryItem GetItem(int employeeID, int departmentID, DateTime date)
        {

            DataRow row = FindRow(employeeID, departmentID);

            string dateStr = date.ToString("yyyy-MM-dd");

            CalcSalaryItem item = new CalcSalaryItem();
            // A missing row and an empty cell both return a default item, so callers cannot tell
            // them apart from real zeros.
            if(row != null && row[dateStr] != DBNull.Value)
                item = (CalcSalaryItem)row[dateStr];
            return item;
        }

        /// <summary>
        /// Returns the cell's item, first storing a fresh one when the cell is DBNull. Because
        /// CalcSalaryItem is a struct, the caller receives a copy.
        /// </summary>
        private CalcSalaryItem FindAddItem(DataRow calculatedDaySalaryRow, string fieldName)
        {
            CalcSalaryItem item;
            if (calculatedDaySalaryRow[fieldName] == DBNull.Value)
            {
                item = new CalcSalaryItem();
                calculatedDaySalaryRow[fieldName] = item;
            }
            else
            {
                item = (CalcSalaryItem)calculatedDaySalaryRow[fieldName];
            }
            return item;
        }

        public void UpdateRowItemValues(ref DataRow calculatedDaySalaryRow, DateTime date, double salary, TimeSpan payTime, TimeStringCol workedTS)
        {
            string dateStr = date.ToString("yyyy-MM-dd");

            CalcSalaryItem item = FindAddItem(calculatedDaySalaryRow, dateStr);

            item.Salary = salary;
            item.PayTime = payTime;
            item.WorkedTS = workedTS;

            // The item is a copy, so it must be written back to the cell or the new values would
            // be lost.
            calculatedDaySalaryRow[dateStr] = item;
        }

        public void UpdateRowItemValues(ref DataRow calculatedDaySalaryRow, DateTime date, TimeSpan bonusTime)
        {
            string dateStr = date.ToString("yyyy-MM-dd");

            CalcSalaryItem item = FindAddItem(calculatedDaySalaryRow, dateStr);

            // Only BonusTime changes, and the salary, pay time and worked times already in the
            // cell are kept.
            item.BonusTime = bonusTime;

            calculatedDaySalaryRow[dateStr] = item;

        }
    }
}
