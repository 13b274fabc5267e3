/*
 * Defines the column layout of a week summary report table. Its columns are the week number, start
 * and end dates as text, StartOn and EndOn as integers, a row type and a name, one text column per
 * weekday, and text totals for work hours, pay hours, salary, salary percentage, sales and
 * products. The table has no key and no column rules. Every value except WeekNr, StartOn and EndOn
 * is stored as ready-formatted text.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    /// <summary>
    /// DesignerCategory("Code") keeps Visual Studio from opening this DataTable subclass in the
    /// component designer.
    /// </summary>
    [DesignerCategory("Code")]
    public class WeekSumReport: DataTable
    {
        #region Constants

        public const string TABLE_NAME = "WeekSumReport";

        public const string WEEKNR_FIELD = "WeekNr";
        public const string STARTDATE_FIELD = "StartDate";
        public const string ENDDATE_FIELD = "EndDate";
        public const string STARTON_FIELD = "StartOn";
        public const string ENDON_FIELD = "EndOn";
        public const string ROW_TYPE_FIELD = "RowType";
        public const string NAME_FIELD = "Name";

        public const string MONDAY_FIELD = "Monday";
        public const string TUESDAY_FIELD = "Tuesday";
        public const string WEDNESDAY_FIELD = "Wednesday";
        public const string THURSDAY_FIELD = "Thursday";
        public const string FRIDAY_FIELD = "Friday";
        public const string SATURDAY_FIELD = "Saturday";
        public const string SUNDAY_FIELD = "Sunday";
        public const string WORK_HOURS_FIELD = "WorkHours";
        public const string PAY_HOURS_FIELD = "PayHours";
        public const string SALARY_FIELD = "Salary";
        public const string SALARYPCT_FIELD = "SalaryPct";
        public const string SALES_FIELD = "Sales";
        public const string PRODUCTS_FIELD = "Products";
        #endregion

        public WeekSumReport()
        {
            this.buildTable();
        }

        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            this.Columns.Add(WEEKNR_FIELD, typeof(Int32));
            this.Columns.Add(STARTDATE_FIELD, typeof(String));
            this.Columns.Add(ENDDATE_FIELD, typeof(String));
            this.Columns.Add(STARTON_FIELD, typeof(Int32));//int
            this.Columns.Add(ENDON_FIELD, typeof(Int32));//int
            this.Columns.Add(ROW_TYPE_FIELD, typeof(String));

            // The weekday columns run Monday to Sunday and, like the totals after them, hold
            // strings, so callers format numbers before storing them.
            this.Columns.Add(NAME_FIELD, typeof(String));
            this.Columns.Add(MONDAY_FIELD, typeof(String));
            this.Columns.Add(TUESDAY_FIELD, typeof(String));
            this.Columns.Add(WEDNESDAY_FIELD, typeof(String));
            this.Columns.Add(THURSDAY_FIELD, typeof(String));
            this.Columns.Add(FRIDAY_FIELD, typeof(String));
            this.Columns.Add(SATURDAY_FIELD, typeof(String));
            this.Columns.Add(SUNDAY_FIELD, typeof(String));
            this.Columns.Add(WORK_HOURS_FIELD, typeof(String));
            this.Columns.Add(PAY_HOURS_FIELD, typeof(String));
            this.Columns.Add(SALARY_FIELD, typeof(String));
            this.Columns.Add(SALARYPCT_FIELD, typeof(String));
            this.Columns.Add(SALES_FIELD, typeof(String));
            this.Columns.Add(PRODUCTS_FIELD, typeof(String));
        }

        /// <summary>
        /// Returns the enum name of the day in upper case, e.g. DayOfWeek.Monday gives "MONDAY". A
        /// value outside the enum makes Enum.GetName return null, and ToUpper then throws
        /// NullReferenceException.
        /// </summary>
        public static String GetWeekDayFieldName(DayOfWeek dayOfWeek)
        {
            return Enum.GetName(typeof(DayOfWeek), dayOfWeek).ToUpper();
        }
    }
}
