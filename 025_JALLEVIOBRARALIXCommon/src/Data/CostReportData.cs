/*
 * Defines an in-memory cost report table whose rows carry plan, employee and department IDs, text
 * labels, six double amount columns, an export account, a sort key and an extra-pay flag. The
 * constructor builds the whole schema, so every instance starts with the same columns and no rows.
 * Callers address the columns through the public name constants.
 */
using System;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [DesignerCategory("Code")]
    public class CostReportData : DataTable
    {
        // TABLE
        public const string TABLE_NAME = "COST_REP_DATA";

        // COLUMNS
        public const string ID_FIELD = "ID";
        public const string PLAN_ID_FIELD = "PlanID";
        public const string EMPLOYEE_ID_FIELD = "EmployeeID";
        public const string EMPLOYEE_NAME_FIELD = "EmployeeName";
        public const string CARD_ID_FIELD = "EmployeeCardID";
        public const string SALARY_NR_FIELD = "EmployeeSalaryNr";
        public const string DEP_ID_FIELD = "DepID";
        public const string DEP_NAME_FIELD = "DepName";
        public const string SALARY_TYPE_FIELD = "SalaryType";
        public const string SALARY_TYPE_GROUP_FIELD = "SalaryTypeGroup";
        public const string AGREED_FIELD = "Agreed";
        public const string PLANNED_FIELD = "Planned";
        public const string REGISTERED_FIELD = "Registered";
        public const string PAID_FIELD = "Paid";
        public const string SALARY_FIELD = "Salary";
        public const string TIMEBANK_FIELD = "Timebank";
        public const string EXPORT_ACCOUNT_FIELD = "ExportAccount";
        public const string SORT_FIELD = "Sorting";
        public const string IS_EXTRA_PAY_FIELD = "IsExtraPay";

        /// <summary>
        /// The schema is built once per instance: adding a column name that already exists would
        /// throw a DuplicateNameException.
        /// </summary>
        public CostReportData()
        {
            buildTable();
        }

        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            // With seed 1 and the default step of 1, rows get IDs 1, 2, 3 in the order they are
            // added. As the only primary key, the ID also supports Rows.Find.
            DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(Int32));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            this.PrimaryKey = new DataColumn[] { idColumn };

            // Only PlanID, EmployeeID and DepID reject DBNull besides the key. Adding a row
            // without one of them throws a NoNullAllowedException, while every other column may
            // stay empty.
            this.Columns.Add(PLAN_ID_FIELD, typeof(Int32)).AllowDBNull = false;
            this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(Int32)).AllowDBNull = false;
            this.Columns.Add(EMPLOYEE_NAME_FIELD, typeof(string));
            this.Columns.Add(CARD_ID_FIELD, typeof(string));
            this.Columns.Add(SALARY_NR_FIELD, typeof(string));
            this.Columns.Add(DEP_ID_FIELD, typeof(Int32)).AllowDBNull = false;
            this.Columns.Add(DEP_NAME_FIELD, typeof(string));
            this.Columns.Add(SALARY_TYPE_FIELD, typeof(string));
            this.Columns.Add(SALARY_TYPE_GROUP_FIELD, typeof(string));
            // The amount columns accept DBNull, so a missing amount stays DBNull rather than 0,
            // and readers must test for it before casting to double.
            this.Columns.Add(AGREED_FIELD, typeof(double));
            this.Columns.Add(PLANNED_FIELD, typeof(double));
            this.Columns.Add(REGISTERED_FIELD, typeof(double));
            this.Columns.Add(PAID_FIELD, typeof(double));
            this.Columns.Add(SALARY_FIELD, typeof(double));
            this.Columns.Add(TIMEBANK_FIELD, typeof(double));    // aggregated field
            this.Columns.Add(EXPORT_ACCOUNT_FIELD, typeof(string));
            this.Columns.Add(SORT_FIELD, typeof(string));
            this.Columns.Add(IS_EXTRA_PAY_FIELD, typeof(bool));
        }
    }
}
