/*
 * Defines the in-memory table behind a per-employee, per-day registration report. Most of its
 * values are kept as ready-to-show strings rather than typed dates or numbers. Rows are keyed by
 * an auto-incremented ID and must name a plan, an employee and a department. CopyData fills a
 * report row's identity and department columns from a day-plan row that uses upper-case,
 * underscore-separated column names.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data {
    [DesignerCategory("Code")]
    public class RegReportRegs : DataTable {
        public const string TABLE_NAME = "REG_REP_REGS";
        public const string ID_FIELD = "ID"; // AutoIncrement, PK
        /// <summary>
        /// Unlike the other tables here, these column names use mixed case. CopyData maps the
        /// source table's PLAN_ID-style names onto them.
        /// </summary>
        public const string PLAN_ID_FIELD = "PlanID"; // NotNull
        public const string EMPLOYEE_ID_FIELD = "EmployeeID"; // NotNull
        public const string EMPLOYEE_NAME_FIELD = "EmployeeName";
        public const string CARD_ID_FIELD = "EmployeeCardID";
        public const string SALARY_NR_FIELD = "EmployeeSalaryNr";
        public const string DEP_ID_FIELD = "DepID";
        public const string DEP_NAME_FIELD = "DepName";
        public const string IS_SUM_FIELD = "IsSum";
        public const string DATE_FIELD = "Date";
        public const string WEEK_DAY_FIELD = "WeekDay";
        public const string PLAN_FIELD = "Plan";
        public const string WORKED_FIELD = "Worked";
        public const string SALARY_TYPES_FIELD = "SalaryTypes";
        public const string SALARY_TIMES_FIELD = "SalaryTimes";
        public const string BALANCE_SIGN_FIELD = "BalanceSign";
        public const string BALANCE_FIELD = "Balance";
        public const string ISSUES_FIELD = "Issues";
        public const string IS_APPROVED_FIELD = "IsApproved";
        public const string APPROVED_BY_FIELD = "ApprovedBy";

        public RegReportRegs() {
            buildTable();
        }

        /// <summary>
        /// PlanID, EmployeeID and DepID reject DBNull, so a row must have them set before it is
        /// added. CopyData provides all three.
        /// </summary>
        private void buildTable() {
            TableName = TABLE_NAME;
            DataColumn idColumn = Columns.Add(ID_FIELD, typeof(Int32)); // Autoincrement PK
            idColumn.AllowDBNull = false; idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { idColumn };
            DataColumn planIdColumn = Columns.Add(PLAN_ID_FIELD, typeof(Int32));
            planIdColumn.AllowDBNull = false;
            DataColumn employeeIdColumn = Columns.Add(EMPLOYEE_ID_FIELD, typeof(Int32));
            employeeIdColumn.AllowDBNull = false;
            DataColumn employeeNameColumn = Columns.Add(EMPLOYEE_NAME_FIELD, typeof(string));
            DataColumn cardIdColumn = Columns.Add(CARD_ID_FIELD, typeof(string));
            DataColumn salaryNrColumn = Columns.Add(SALARY_NR_FIELD, typeof(string));
            DataColumn depIdColumn = Columns.Add(DEP_ID_FIELD, typeof(Int32));
            depIdColumn.AllowDBNull = false;
            DataColumn depNameColumn = Columns.Add(DEP_NAME_FIELD, typeof(string));
            DataColumn isSumColumn = Columns.Add(IS_SUM_FIELD, typeof(bool));
            // Date, Plan, Worked and Balance are strings, so sorting or filtering on them compares
            // text rather than dates or durations. BalanceSign keeps the sign apart from Balance.
            DataColumn dateColumn = Columns.Add(DATE_FIELD, typeof(string));
            DataColumn weekDayColumn = Columns.Add(WEEK_DAY_FIELD, typeof(Int32));
            DataColumn planColumn = Columns.Add(PLAN_FIELD, typeof(string));
            DataColumn workedColumn = Columns.Add(WORKED_FIELD, typeof(string));
            DataColumn salaryTypesColumn = Columns.Add(SALARY_TYPES_FIELD, typeof(string));
            DataColumn salaryTimesColumn = Columns.Add(SALARY_TIMES_FIELD, typeof(string));
            DataColumn balanceSignColumn = Columns.Add(BALANCE_SIGN_FIELD, typeof(string));
            DataColumn balanceColumn = Columns.Add(BALANCE_FIELD, typeof(string));
            DataColumn issuesColumn = Columns.Add(ISSUES_FIELD, typeof(string));
            DataColumn isApprovedColumn = Columns.Add(IS_APPROVED_FIELD, typeof(bool));
            DataColumn approvedByColumn = Columns.Add(APPROVED_BY_FIELD, typeof(string));
        } // buildTable

        /// <summary>
        /// The source row must contain every named column, or the indexer throws. Only the identity
        /// and department columns are copied, and the caller fills the remaining report columns.
        /// The ref parameter is written through but never reassigned.
        /// </summary>
        public static void CopyData(DataRow regDayPlanRow, ref DataRow regReportRow) {
            regReportRow[PLAN_ID_FIELD] = regDayPlanRow["PLAN_ID"];
            regReportRow[EMPLOYEE_ID_FIELD] = regDayPlanRow["EMPLOYEE_ID"];
            regReportRow[EMPLOYEE_NAME_FIELD] = regDayPlanRow["EMPLOYEE_NAME"];
            regReportRow[CARD_ID_FIELD] = regDayPlanRow["CARD_ID"];
            regReportRow[SALARY_NR_FIELD] = regDayPlanRow["SALARY_NR"];
            regReportRow[DEP_ID_FIELD] = regDayPlanRow["DEP_ID"];
            regReportRow[DEP_NAME_FIELD] = regDayPlanRow["DEP_NAME"];
        } // CopyData
    }
}
