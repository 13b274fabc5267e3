/*
 * Builds a table of budget figures keyed by date and type ID for a date range, and turns later
 * edits of it into new Budget and BudgetRealSale tables. Each day can give rows for type 1, type 2
 * and type -1, which holds the BudgetRealSale value, plus any rows FindDateRows returns for that
 * day. The filling constructor computes two period percentages from the type 1, 2 and -1 values
 * and then accepts all rows, so ToBudget works only on rows changed afterward. ToBudget sends type
 * -1 rows to BudgetRealSale and every other type to Budget, marking each result row Modified or
 * Deleted through setBudgetRowState.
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
    public class CostTypedBudget : System.Data.DataTable
    {
        public const string TABLE_NAME = "CostTypedBudget";

        public const string DATE_FIELD = "Date";
        public const string TYPE_ID_FIELD = "TypeID";
        public const string VALUE_FIELD = "Value";

        // global para Informes
        private decimal workCostPctAvg;

        // para Informes
        private decimal realWorkCostPctAvg;

        public CostTypedBudget() : base()
        {
            buildTable();
        }

        /// <summary>
        /// AcceptChanges after filling leaves every loaded row Unchanged, the baseline against
        /// which GetChanges in ToBudget measures edits.
        /// </summary>
        public CostTypedBudget(DateTime startDate, DateTime endDate, Budget budget, BudgetRealSale budgetRealSale, Countries countries, string convertToCurrency) : this()
        {
            fillWithData(startDate, endDate, budget, budgetRealSale, countries, convertToCurrency, out workCostPctAvg, out realWorkCostPctAvg);
            this.AcceptChanges();
        }

        public decimal WorkCostPctAvg { get { return workCostPctAvg; } }
        public decimal RealWorkCostPctAvg { get { return realWorkCostPctAvg; } }

        private void fillWithData(DateTime startDate, DateTime endDate, Budget budget, BudgetRealSale budgetRealSale, Countries countries, string convertToCurrency, out decimal workCostPctAvg, out decimal realWorkCostPctAvg)
        {
            decimal turnoverSum = 0;
            decimal realTurnoverSum = 0;
            decimal workCostSum = 0;

            // The range includes endDate; if startDate is after endDate the table stays empty and
            // all three sums stay 0.
            for(DateTime curDate=startDate; curDate <= endDate; curDate = curDate.AddDays(1))
            {
                decimal curValue;

                if(budget.FindDateValue(curDate, 1, convertToCurrency, countries, out curValue))
                {
                    turnoverSum += curValue;
                    // The sum takes the unrounded value while the row stores it rounded half to
                    // even to two places, so 2.345 is stored as 2.34.
                    addNewRow(curDate, 1, Math.Round(curValue, 2));
                }

                if(budgetRealSale.FindDateValue(curDate, convertToCurrency, countries, out curValue))
                {
                    realTurnoverSum += curValue;
                    // The real sale value is stored under type -1, which is how ToBudget
                    // recognises it and sends it back to BudgetRealSale.
                    addNewRow(curDate, -1, Math.Round(curValue, 2));
                }

                if(budget.FindDateValue(curDate, 2, convertToCurrency, countries, out curValue))
                {
                    workCostSum += curValue;
                    addNewRow(curDate, 2, Math.Round(curValue, 2));
                }

                DataRow[] foundRows;

                // Rows found here are copied unrounded and add to no sum; a DBNull VALUE makes the
                // cast throw, and a type already added for this date makes Rows.Add throw a
                // ConstraintException because of the (Date, TypeID) key.
                if(budget.FindDateRows(curDate, out foundRows, false))
                {
                    foreach(DataRow projRow in foundRows)
                    {
                        curValue = (decimal)projRow["VALUE"];

                        addNewRow(curDate, (int)projRow["TYPE_ID"], curValue);
                    }
                }
            }

            object workCostPct;
            object realWorkCostPct;

            // Both percentages share the type 2 sum; a DBNull result from CalcPct is stored as 0.
            workCostPct = BudgetSystem.CalcPct(turnoverSum, workCostSum);
            workCostPctAvg = workCostPct != System.DBNull.Value ? (decimal)workCostPct : 0;

            realWorkCostPct = BudgetSystem.CalcPct(realTurnoverSum, workCostSum);
            realWorkCostPctAvg = realWorkCostPct != System.DBNull.Value ? (decimal)realWorkCostPct : 0;
        }

        private void addNewRow(DateTime date, int typeID, decimal value)
        {
            DataRow newRow = this.NewRow();

            newRow[DATE_FIELD] = date;
            newRow[TYPE_ID_FIELD] = typeID;
            newRow[VALUE_FIELD] = value;

            Rows.Add(newRow);
        }
        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            DataColumn dateCol = this.Columns.Add(DATE_FIELD, typeof(DateTime));
            dateCol.AllowDBNull = false;

            DataColumn typeIdCol = Columns.Add(TYPE_ID_FIELD, typeof(int));
            typeIdCol.AllowDBNull = false;

            // The two-column key allows many types per date but only one row for each date and
            // type.
            this.PrimaryKey = new DataColumn[] {dateCol, typeIdCol};

            Columns.Add(VALUE_FIELD, typeof(decimal));
        }

        internal void ToBudget(int departmentID, Countries countries, string currency, out Budget budget, out BudgetRealSale budgetRealSale)
        {
            budget = new Budget();
            budget.DepartmentID = departmentID;

            budgetRealSale = new BudgetRealSale();
            budgetRealSale.DepartmentID = departmentID;

            // GetChanges returns null when nothing changed since the last AcceptChanges, and then
            // both returned tables stay empty.
            DataTable costTypeBudgetRows = GetChanges();

            if(costTypeBudgetRows != null)
            {
                string countryCode = CommonFunctions.GetCountryCodeFromCurrency(currency, countries);

                foreach (DataRow costTypedBudget in costTypeBudgetRows.Rows)
                {
                    // Deleted rows can be read only through their Original version, so all three
                    // fields come from it for those rows.
                    DateTime date = (DateTime)costTypedBudget[DATE_FIELD, costTypedBudget.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];
                    int typeId = (int)costTypedBudget[TYPE_ID_FIELD, costTypedBudget.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];
                    object value = costTypedBudget[VALUE_FIELD, costTypedBudget.RowState == DataRowState.Deleted ? DataRowVersion.Original : DataRowVersion.Current];

                    if(typeId != -1)
                    {
                        // Types other than 1 and 2 are taken as they are, with 0 as the fallback
                        // passed to ToDecimal, and keep the given currency; types 1 and 2 are
                        // converted and labeled EUR when a country code was found, so with a code
                        // a type 2 row says EUR while a type 5 row keeps the currency.
                        decimal valueBudgetCurrency = DataHelper.ToDecimal(value, 0);

                        if(typeId == 1 ||
                           typeId == 2)
                        {
                            valueBudgetCurrency = convertToBudgetCurrency(value, countries, countryCode);
                        }

                        DataRow budgetRow = budget.AddNewRow(departmentID, date, typeId, valueBudgetCurrency,
                            (typeId == 1 || typeId == 2) && countryCode != null ? "EUR" : currency);

                        setBudgetRowState(budgetRow, costTypedBudget.RowState, value);
                    }
                    else // El tipo Real
                    {
                        // Real sale rows always go through convertToBudgetCurrency, so the same
                        // EUR rule applies to them as to types 1 and 2.
                        DataRow budgetRow = budgetRealSale.AddNewRow(departmentID, date, convertToBudgetCurrency(value, countries, countryCode),
                            countryCode != null ? "EUR" : currency);

                        setBudgetRowState(budgetRow, costTypedBudget.RowState, value);
                    }
                }
            }
        }

        /// <summary>
        /// DBNull yields 0; otherwise the amount is converted to EUR through double when
        /// countryCode is set, or returned unchanged when it is null.
        /// </summary>
        private decimal convertToBudgetCurrency(object value, Countries countries, string countryCode)
        {
            decimal valueBudgetCurrency = 0;
            if(value != System.DBNull.Value)
            {
                if(countryCode != null)
                {
                    valueBudgetCurrency = (decimal)CommonFunctions.ConvertMoney(countryCode, (double)(decimal)value, "EUR", countries);
                }
                else
                {
                    valueBudgetCurrency = (decimal)value;
                }
            }

            return valueBudgetCurrency;
        }

        /// <summary>
        /// AcceptChanges turns the freshly added row Unchanged so that Delete marks it Deleted
        /// instead of removing it and SetModified is allowed; the result reads as an edit of an
        /// existing row, never as Added, even when the cost row itself was new.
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
