/*
 * Holds hours and converted pay per date and translated account description. The constructor
 * merges consecutive detail rows that share a date and account into one row. AddUpdateValues adds
 * a day's pay periods one at a time, finding or creating the matching row through FindAddRow. The
 * table has no primary key, so rows are found with a Select filter.
 */
using System;
using System.Data;
using System.ComponentModel;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    [DesignerCategory("Code")]
    public class CostPlanSumDetails : DataTable
    {
        #region Constants
        public const string TABLE_NAME = "COST_PLAN_SUM_DETAILS";
        public const string DATE_FIELD = "DATE";
        public const string ACCOUNT_DESC_FIELD = "ACCOUNT_DESC";
        public const string HOURS_FIELD = "HOURS";
        public const string PAY_SUM_FIELD = "PAY_SUM";
        #endregion

        #region Constructors
        public CostPlanSumDetails()
        {
            buildTable();
        }

        public CostPlanSumDetails(
            ExportResultStatDetailSum exportResultStatDetailSum,
            Countries countries,
            string convertToCurrency
            ) : this()
        {
            fillWithData(
                exportResultStatDetailSum,
                countries,
                convertToCurrency);
        }
        #endregion

        #region Private methods
        private void buildTable()
        {
            TableName = CostPlanSumDetails.TABLE_NAME;
            Columns.Add(CostPlanSumDetails.DATE_FIELD, typeof(DateTime));
            Columns.Add(CostPlanSumDetails.ACCOUNT_DESC_FIELD, typeof(string));
            Columns.Add(CostPlanSumDetails.HOURS_FIELD, typeof(double));
            Columns.Add(CostPlanSumDetails.PAY_SUM_FIELD, typeof(double));		
        }

        /// <summary>
        /// Running totals for the current date and account are written as a row whenever either key
        /// changes, and once more after the loop. Equal keys merge only when they are adjacent:
        /// (D,A),(D,A),(D,B),(D,A) gives three rows, for A, B and A again.
        /// </summary>
        private void fillWithData(
            ExportResultStatDetailSum exportResultStatDetailSum,
            Countries countries,
            string convertToCurrency
            )
        {
            DateTime cPlanDate = DateTime.MinValue;			
            string cAccountDesc = null;
            double cHours = 0;
            double cPaySum = 0;
            foreach(DataRow row in exportResultStatDetailSum.Rows)
            {
                DateTime planDate = (DateTime) row[DATE_FIELD];
                string accountDesc = 
                    (string) row["ACCOUNT_DESC_TRANSLATED"];

                // DateTime.MinValue and null mean no group has started, so nothing is written
                // before the first source row is read.
                if (((cPlanDate != planDate)
                    && (cPlanDate != DateTime.MinValue))
                    || ((cAccountDesc != accountDesc)
                    && (cAccountDesc != null))
                    )
                {
                    DataRow newRow = NewRow();				
                    newRow[DATE_FIELD] = cPlanDate;	
                    newRow[ACCOUNT_DESC_FIELD] = cAccountDesc;
                    newRow[HOURS_FIELD] = cHours;
                    newRow[PAY_SUM_FIELD] = cPaySum;
                    Rows.Add(newRow);
                    cHours = 0;
                    cPaySum = 0;
                }

                cPlanDate = planDate;
                cAccountDesc = accountDesc;
                cHours += DataHelper.ToDouble(row[HOURS_FIELD], 0);

                string countryCode = (string) row["COUNTRY_CODE"];
                double paySum = (double) row[PAY_SUM_FIELD];
                paySum = CommonFunctions.ConvertMoney(
                    countryCode,
                    paySum,
                    convertToCurrency,
                    countries);

                cPaySum += paySum;
            }

            // Writes the last open group. An empty source leaves cPlanDate at MinValue and adds no
            // row.
            if (cPlanDate != DateTime.MinValue)
            {
                DataRow row = NewRow();
                row[DATE_FIELD] = cPlanDate;	
                row[ACCOUNT_DESC_FIELD] = cAccountDesc;
                row[HOURS_FIELD] = cHours;
                row[PAY_SUM_FIELD] = cPaySum;
                Rows.Add(row); 
            }
        }
        #endregion

        #region Internal methods
        internal void AddUpdateValues(
            RegDaySpec regDaySpec,
            Countries countries,
            string convertToCurrency)
        {
            string countryCode = regDaySpec.CountryCode;
			foreach (PayPeriod period in regDaySpec.PayPeriods)
			{
				string userPayTypeID = period.IntName;
                // Rows are keyed by the IntName passed through
                // ExportResultStatDetailSum.TranslateAccountDesc, not by the IntName itself.
                string translatedName = ExportResultStatDetailSum.TranslateAccountDesc(userPayTypeID);
                DataRow row = FindAddRow(regDaySpec.PlanDate, translatedName);
                addToRowValue(ref row, HOURS_FIELD, period.GetPeriodLength().TotalHours);
                double calculatedSalary = period.CalculatedSalary;

                calculatedSalary = CommonFunctions.ConvertMoney(
                    countryCode,
                    calculatedSalary,
                    convertToCurrency,
                    countries);

                addToRowValue(ref row, PAY_SUM_FIELD, calculatedSalary);
			}
        }

        /// <summary>
        /// Rounds the running total to four decimals on every call, so 1.23456 is stored as 1.2346.
        /// </summary>
        private void addToRowValue(ref DataRow row, string fieldName, double value) 
        {
            row[fieldName] = Math.Round(
                DataHelper.ToDouble(row[fieldName], 0) + value, 4);
        }

        /// <summary>
        /// Matches rows from midnight of date up to, but not including, the next midnight whose
        /// account description is equal. Single quotes are doubled because a quote ends a string
        /// literal in a DataTable expression. Only the first match is used. A new row keeps date
        /// with its time, and HOURS and PAY_SUM stay DBNull.
        /// </summary>
        internal DataRow FindAddRow(DateTime date, string accountDesc) 
        {
            string filter = "{0} >= '{1}' AND {0} < '{4}' AND {2} = '{3}'";
            string escapedAccountDesc = accountDesc == null ? null : accountDesc.Replace("'", "''");
            DataRow[] rows = Select(
                String.Format(filter, 
                    DATE_FIELD, date.ToString("yyyy-MM-dd"), 
                    ACCOUNT_DESC_FIELD, escapedAccountDesc,
                    date.AddDays(1).ToString("yyyy-MM-dd")));
            DataRow result;
            if (rows == null || rows.Length == 0) 
            {
                result = Rows.Add(new object[]{date, accountDesc});
            } 
            else 
            {
                result = rows[0];
            }
            return result;
        }
        #endregion
    }
}
