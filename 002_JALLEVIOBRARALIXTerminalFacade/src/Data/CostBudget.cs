/*
 * Builds an in-memory table with one row per calendar day holding turnover, real turnover and work
 * cost figures read from a Budget and a BudgetRealSale, and turns later edits of that table into
 * new Budget and BudgetRealSale tables. The filling constructor builds the schema, walks the date
 * range, fills the rows and computes two period percentages, then calls AcceptChanges. Because of
 * that, ToBudget later sees only rows changed after loading. ToBudget converts each changed row
 * into budget rows through convertToBudgetCurrency and gives them states that mirror the cost
 * row's change through setBudgetRowState.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Security.Principal;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.BusinessFacade;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    /// <summary>
    /// Summary description for CostBudget.
    /// </summary>
    [DesignerCategory("Code")]
    public class CostBudget : System.Data.DataTable
    {
        public const string TABLE_NAME = "CostBudget";

        public const string DATE_FIELD = "Date";
        public const string TURNOVER_FIELD = "Turnover";
        public const string REAL_TURNOVER_FIELD = "RealTurnover";
        public const string WORK_COST_FIELD = "WorkCost";

        // global para Informes
        private decimal workCostPctAvg;

        // para Informes
        private decimal realWorkCostPctAvg;

        public CostBudget() : base()
        {
            buildTable();
        }

        /// <summary>
        /// Loads the range and then accepts all rows so they start as Unchanged, which makes edits
        /// made after construction the only ones GetChanges returns in ToBudget.
        /// </summary>
        public CostBudget(DateTime startDate, DateTime endDate, Budget budget, BudgetRealSale budgetRealSale, Countries countries, string convertToCurrency) : this()
        {
            fillWithData(startDate, endDate, budget, budgetRealSale, countries, convertToCurrency, out workCostPctAvg, out realWorkCostPctAvg);
            this.AcceptChanges();
        }

        /// <summary>
        /// Both averages stay 0 when the parameterless constructor is used, since only the filling
        /// constructor sets them.
        /// </summary>
        public decimal WorkCostPctAvg { get { return workCostPctAvg; } }
        public decimal RealWorkCostPctAvg { get { return realWorkCostPctAvg; } }

        /// <summary>
        /// The sums take the unrounded values while the cells hold values rounded to two places, so
        /// the averages can differ slightly from figures rebuilt from the rounded cells.
        /// </summary>
        private void fillWithData(DateTime startDate, DateTime endDate, Budget budget, BudgetRealSale budgetRealSale, Countries countries, string convertToCurrency, out decimal workCostPctAvg, out decimal realWorkCostPctAvg)
        {
            decimal turnoverSum = 0;
            decimal realTurnoverSum = 0;
            decimal workCostSum = 0;

            // The range includes endDate and keeps startDate's time of day; if startDate is after
            // endDate no rows are added and all three sums stay 0.
            for(DateTime curDate=startDate; curDate <= endDate; curDate = curDate.AddDays(1))
            {
                DataRow newRow = this.NewRow();
                newRow[DATE_FIELD] = curDate;

                decimal value;
                // A day gets a row only if at least one of the three lookups finds a value, and
                // columns with no value stay DBNull; each date is visited once, so the Date key
                // never collides here.
                bool addRow = false;

                if(budget.FindDateValue(curDate, 1, convertToCurrency, countries, out value))
                {
                    turnoverSum += value;
                    // Math.Round on decimal rounds half to even by default: 10.005 is stored as
                    // 10.00 and 10.015 as 10.02.
                    newRow[TURNOVER_FIELD] = Math.Round(value, 2);
                    addRow = true;
                }

                if(budgetRealSale.FindDateValue(curDate, convertToCurrency, countries, out value))
                {
                    realTurnoverSum += value;
                    newRow[REAL_TURNOVER_FIELD] = Math.Round(value, 2);
                    addRow = true;
                }

                // Type 2 from the same Budget feeds the WorkCost column, while type 1 above feeds
                // Turnover.
                if(budget.FindDateValue(curDate, 2, convertToCurrency, countries, out value))
                {
                    workCostSum += value;
                    newRow[WORK_COST_FIELD] = Math.Round(value, 2);
                    addRow = true;
                }

                if(addRow)
                {
                    Rows.Add(newRow);
                }
            }

            object workCostPct;
            object realWorkCostPct;

            // Both percentages use the same work cost sum, one against budget turnover and one
            // against real turnover; a DBNull result from CalcPct is stored as 0.
            workCostPct = BudgetSystem.CalcPct(turnoverSum, workCostSum);
            workCostPctAvg = workCostPct != System.DBNull.Value ? (decimal)workCostPct : 0;

            realWorkCostPct = BudgetSystem.CalcPct(realTurnoverSum, workCostSum);
            realWorkCostPctAvg = realWorkCostPct != System.DBNull.Value ? (decimal)realWorkCostPct : 0;
        }

        private void buildTable()
        {
            TableName = TABLE_NAME;

            DataColumn dateCol = Columns.Add(DATE_FIELD, typeof(DateTime));
            dateCol.AllowDBNull = false;

            // Date is the only key column, so the table holds at most one row per date.
            PrimaryKey = new DataColumn[] {dateCol};

            Columns.Add(TURNOVER_FIELD, typeof(decimal));
            Columns.Add(REAL_TURNOVER_FIELD, typeof(decimal));
            Columns.Add(WORK_COST_FIELD, typeof(decimal));
        }

        /// <summary>
        /// Returns fresh tables for the department with three rows for every changed cost row: two
        /// Budget rows (types 1 and 2) and one BudgetRealSale row; both stay empty when nothing
        /// changed since the last AcceptChanges.
        /// </summary>
        internal void ToBudget(int departmentID, Countries countries, string currency, out Budget budget, out BudgetRealSale budgetRealSale)
        {
            budget = new Budget();
            budget.DepartmentID = departmentID;

            budgetRealSale = new BudgetRealSale();
            budgetRealSale.DepartmentID = departmentID;

            // GetChanges returns null when no row was added, modified or deleted, hence the null
            // check below.
            DataTable costBudgetRows = GetChanges();

            if(costBudgetRows != null)
            {
                string countryCode = CommonFunctions.GetCountryCodeFromCurrency(currency, countries);
                // When the currency resolves to a country code, amounts are converted to EUR and
                // labeled EUR; otherwise they keep the given currency and its label.
                string budgetCurrency = countryCode != null ? "EUR" : currency;

                foreach(DataRow costBudget in costBudgetRows.Rows)
                {
                    // A deleted row's Current version cannot be read, so for deleted rows all four
                    // fields come from the Original version.
                    DateTime date = (DateTime)costBudget[DATE_FIELD, costBudget.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];
                    object turnover = costBudget[TURNOVER_FIELD, costBudget.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];
                    object workCost = costBudget[WORK_COST_FIELD, costBudget.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];
                    object realTurnover = costBudget[REAL_TURNOVER_FIELD, costBudget.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];

                    DataRow budgetRow;

                    // Each of the three targets gets a row even when its value is DBNull; the
                    // amount passed is then 0 and setBudgetRowState marks that row deleted.
                    budgetRow = budget.AddNewRow(departmentID, date, 1, convertToBudgetCurrency(turnover, countries, countryCode), budgetCurrency);
                    setBudgetRowState(budgetRow, costBudget.RowState, turnover);

                    budgetRow = budget.AddNewRow(departmentID, date, 2, convertToBudgetCurrency(workCost, countries, countryCode), budgetCurrency);
                    setBudgetRowState(budgetRow, costBudget.RowState, workCost);

                    budgetRow = budgetRealSale.AddNewRow(departmentID, date, convertToBudgetCurrency(realTurnover, countries, countryCode), budgetCurrency);
                    setBudgetRowState(budgetRow, costBudget.RowState, realTurnover);
                }
            }
        }

        /// <summary>
        /// DBNull becomes 0; with a country code the amount passes through double for ConvertMoney
        /// and comes back as decimal, without one it is returned as it is.
        /// </summary>
        private decimal convertToBudgetCurrency(object value, Countries countries, string countryCode)
        {
            if(value != System.DBNull.Value)
            {
                if(countryCode != null)
                {
                    return (decimal)CommonFunctions.ConvertMoney(countryCode, (double)(decimal)value, "EUR", countries);
                }
                else
                {
                    return (decimal)value;
                }
            }
            else // El valor es NULO
            {
                return 0;
            }
        }

        /// <summary>
        /// AcceptChanges first turns the newly added row from Added to Unchanged, so Delete then
        /// leaves it in the table marked Deleted instead of removing it, and SetModified is
        /// allowed; a cost row that was itself new still yields a Modified budget row.
        /// </summary>
        private void setBudgetRowState(DataRow budgetRow, DataRowState costBudgetRowState, object rowValue)
        {
            budgetRow.AcceptChanges();

            if(costBudgetRowState == DataRowState.Deleted || rowValue == System.DBNull.Value)
            {
                budgetRow.Delete();
            }
            else
            {
                budgetRow.SetModified();
            }
        }
    }
}
