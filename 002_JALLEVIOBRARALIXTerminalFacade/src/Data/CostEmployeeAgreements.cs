/*
 * Copies salary rows into a table of employee pay agreements, renaming the salary date columns to
 * start and end dates and deriving three pay flags from the source values. Hourly and agreed pay
 * always exclude each other, and fixed pay can be set only for agreed pay. No AcceptChanges is
 * called, so the filled rows stay in the Added state.
 */
using System;
using System.Data;
using System.ComponentModel;

using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.BusinessFacade;


namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    /// <summary>
    /// Summary description for CostEmployeeAgreements.
    /// </summary>
    [DesignerCategory("Code")]
    public class CostEmployeeAgreements : System.Data.DataTable
    {
        public const string TABLE_NAME = "COST_EMPLOYEE_AGREEMENT";

        public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
        public const string START_DATE_FIELD = "START_DATE";
        public const string END_DATE_FIELD = "END_DATE";
        public const string IS_HOURLY_PAY_FIELD = "IS_HOURLY_PAY";
        public const string IS_AGREED_PAY_FIELD = "IS_AGREED_PAY";
        public const string IS_FIXED_PAY_FIELD = "IS_FIXED_PAY";
        public const string HOURLY_PAY_FIELD = "HOURLY_PAY";
        public const string MONTHLY_PAY_FIELD = "MONTHLY_PAY";

        public CostEmployeeAgreements() : base()
        {
            buildTable();
        }

        public CostEmployeeAgreements(Salaries salaries) : this()
        {
            fillWithData(salaries);
        }

        private void buildTable()
        {
            TableName = TABLE_NAME;

            // No primary key is set, so several rows for the same employee, even with the same
            // dates, are accepted.
            Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
            Columns.Add(START_DATE_FIELD, typeof(DateTime));
            Columns.Add(END_DATE_FIELD, typeof(DateTime));
            Columns.Add(IS_HOURLY_PAY_FIELD, typeof(bool));
            Columns.Add(IS_AGREED_PAY_FIELD, typeof(bool));
            Columns.Add(IS_FIXED_PAY_FIELD, typeof(bool));
            Columns.Add(HOURLY_PAY_FIELD, typeof(decimal));
            Columns.Add(MONTHLY_PAY_FIELD, typeof(decimal));
        }

        private void fillWithData(Salaries salaries)
        {
            DataRow newRow;
            bool isHourlyPay;
            bool isAgreedPay;
            bool isFixedPay;

            foreach (DataRow row in salaries.Rows)
            {
                newRow = NewRow();

                newRow[EMPLOYEE_ID_FIELD] = row[EMPLOYEE_ID_FIELD];
                // The source's SALARY_DATE_FROM and SALARY_DATE_TO become START_DATE and END_DATE,
                // while the other copied columns use the same names in source and target.
                newRow[START_DATE_FIELD] = row["SALARY_DATE_FROM"];
                newRow[END_DATE_FIELD] = row["SALARY_DATE_TO"];

                // Hourly comes from the source with false as the fallback passed to ToBool, agreed
                // is its negation, and fixed needs agreed plus the source flag with true as its
                // fallback; a row with IS_HOURLY_PAY true therefore gives hourly true, agreed
                // false and fixed false whatever IS_FIXED_PAY holds.
                isHourlyPay = DataHelper.ToBool(row[IS_HOURLY_PAY_FIELD], false);
                isAgreedPay = !isHourlyPay;
                isFixedPay = isAgreedPay && DataHelper.ToBool(row[IS_FIXED_PAY_FIELD], true);

                newRow[IS_HOURLY_PAY_FIELD] = isHourlyPay;
                newRow[IS_AGREED_PAY_FIELD] = isAgreedPay;
                newRow[IS_FIXED_PAY_FIELD] = isFixedPay;

                newRow[HOURLY_PAY_FIELD] = row[HOURLY_PAY_FIELD];
                newRow[MONTHLY_PAY_FIELD] = row[MONTHLY_PAY_FIELD];

                this.Rows.Add(newRow);
            }
        }
    }
}
