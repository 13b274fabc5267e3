/*
 * Builds one row per date with agreed, planned, registered and paid hours. Each row also holds
 * money sums split into plain salary and four extra-pay buckets, all converted to one target
 * currency. The table is filled either at construction, from an export summary plus that date's
 * detail rows, or step by step through AddUpdateValues. AddUpdateValues finds the date row with
 * FindAddRow and adds onto what is already stored. Both paths sort each amount into a bucket by
 * the prefix of its name, in the same order.
 */
using System;
using System.Data;
using System.ComponentModel;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    /// <summary>
    /// DATE is the primary key, so each date has at most one row and Rows.Find can reach it
    /// directly.
    /// </summary>
    [DesignerCategory("Code")]
    public class CostPlanSum : DataTable
    {
		#region Constants
		public const string TABLE_NAME = "COST_PLAN_SUM";
		public const string DATE_FIELD = "DATE";
		public const string AGREED_HOURS_FIELD = "AGREED_HOURS";
		public const string PLANNED_HOURS_FIELD = "PLANNED_HOURS";
		public const string REGISTERED_HOURS_FIELD = "REGISTERED_HOURS";
        public const string PAID_HOURS_FIELD = "PAID_HOURS";
        public const string SALARY_SUM_FIELD = "SALARY_SUM";
        public const string EXTRA_VACATION_PAY_SUM_FIELD = "EXTRA_VACATION_PAY_SUM";
        public const string EXTRA_SOCIAL_SECURITY_PAY_SUM_FIELD = "EXTRA_SOCIAL_SECURITY_PAY_SUM";
        public const string EXTRA_INSURANCE_PAY_SUM_FIELD = "EXTRA_INSURANCE_PAY_SUM";
        public const string EXTRA_OTHER_PAY_SUM_FIELD = "EXTRA_OTHER_PAY_SUM";
        #endregion

        #region Constructors
        public CostPlanSum()
        {
            buildTable();
        }

        /// <summary>
        /// Chains to the parameterless constructor so the columns exist before fillWithData adds
        /// rows.
        /// </summary>
        public CostPlanSum(
            ExportResultSum exportResultSum,
            ExportResultStatDetailSum exportResultStatDetailSum,
            Countries countries,
            string convertToCurrency
            ) : this()
        {
            fillWithData( 
                exportResultSum,
                exportResultStatDetailSum,
                countries, 
                convertToCurrency);
        }
		
		#endregion

        #region Private methods
        private void buildTable()
		{
			TableName = CostPlanSum.TABLE_NAME;
			DataColumn dateColumn = Columns.Add(CostPlanSum.DATE_FIELD, typeof(DateTime));
			dateColumn.AllowDBNull = false;

			PrimaryKey = new DataColumn[]{dateColumn};
			
			Columns.Add(CostPlanSum.AGREED_HOURS_FIELD, typeof(decimal));
			Columns.Add(CostPlanSum.PLANNED_HOURS_FIELD, typeof(decimal));
			Columns.Add(CostPlanSum.REGISTERED_HOURS_FIELD, typeof(decimal));
			Columns.Add(CostPlanSum.PAID_HOURS_FIELD, typeof(decimal));			
			Columns.Add(CostPlanSum.SALARY_SUM_FIELD, typeof(decimal));
			Columns.Add(CostPlanSum.EXTRA_VACATION_PAY_SUM_FIELD, typeof(decimal));
			Columns.Add(CostPlanSum.EXTRA_SOCIAL_SECURITY_PAY_SUM_FIELD, typeof(decimal));
			Columns.Add(CostPlanSum.EXTRA_INSURANCE_PAY_SUM_FIELD, typeof(decimal));
			Columns.Add(CostPlanSum.EXTRA_OTHER_PAY_SUM_FIELD, typeof(decimal));
        }

        private void fillWithData(        
            ExportResultSum exportResultSum,
            ExportResultStatDetailSum exportResultStatDetailSum,
            Countries countries, 
            string convertToCurrency
            )
        {
            // Each prefix is "Extra", an underscore and the ToString of an ExtraPayTypes value,
            // e.g. "Extra_" followed by VacationPay.
            string postfix = "Extra";
            string extraPayTypeExtraVPName = String.Format("{0}_{1}", postfix, ExtraPayTypes.VacationPay.ToString());
            string extraPayTypeExtraSocName = String.Format("{0}_{1}", postfix, ExtraPayTypes.SocialSecurity.ToString());
            string extraPayTypeExtraInsName = String.Format("{0}_{1}", postfix, ExtraPayTypes.InsurancePay.ToString());

            // Each export row becomes a new row, so two export rows with the same DATE make
            // Rows.Add throw a ConstraintException. The hour values are copied unchanged from
            // source columns with the same names.
            foreach (DataRow row in exportResultSum.Rows)
            {
                DataRow newRow = NewRow();

                DateTime rDate = (DateTime) row[DATE_FIELD];
                newRow[DATE_FIELD] = rDate;	
                newRow[AGREED_HOURS_FIELD] = row[AGREED_HOURS_FIELD];
                newRow[PLANNED_HOURS_FIELD] = row[PLANNED_HOURS_FIELD];
                newRow[REGISTERED_HOURS_FIELD] = row[REGISTERED_HOURS_FIELD];
                newRow[PAID_HOURS_FIELD] = row[PAID_HOURS_FIELD];

                DataRow[] statRows = exportResultStatDetailSum.FindDateRows(rDate);

                decimal salary = 0;
                decimal extraVPSalary = 0;
                decimal extraSocSalary = 0;
                decimal extraInsSalary = 0;
                decimal extraOtherSalary = 0;				
                // Each detail row for the date is converted with CommonFunctions.ConvertMoney,
                // using its COUNTRY_CODE and convertToCurrency. The amount then goes into exactly
                // one bucket. Casting the double result to decimal throws OverflowException for
                // NaN, infinity or out-of-range values.
                foreach(DataRow statRow in statRows)
                {
                    string accountDesc = (string) statRow["ACCOUNT_DESC"];
                    string countryCode = (string) statRow["COUNTRY_CODE"];
                    double paySum = (double) statRow["PAY_SUM"];
                    paySum = CommonFunctions.ConvertMoney(
                        countryCode,
                        paySum,
                        convertToCurrency,
                        countries);

                    // The three specific prefixes are tested before the bare "Extra". So
                    // "Extra_InsurancePay…" lands in the insurance sum, "Extra_Bonus" in the
                    // other-extra sum, and anything not starting with "Extra" in salary. Changing
                    // the order of the tests would move amounts between buckets.
                    if (accountDesc.StartsWith(extraPayTypeExtraVPName))
                    {
                        extraVPSalary += (decimal) paySum;
                    }
                    else if (accountDesc.StartsWith(extraPayTypeExtraSocName))
                    {
                        extraSocSalary += (decimal) paySum;
                    }
                    else if (accountDesc.StartsWith(extraPayTypeExtraInsName))
                    {
                        extraInsSalary += (decimal) paySum;
                    }
                    else if (accountDesc.StartsWith(postfix))
                    {
                        extraOtherSalary += (decimal) paySum;
                    }
                    else
                    {
                        salary += (decimal) paySum;
                    }
                }

                // Each sum is rounded to four decimals once, after all detail rows of the date
                // have been added.
                newRow[SALARY_SUM_FIELD] = Math.Round(salary, 4);
                newRow[EXTRA_VACATION_PAY_SUM_FIELD] = Math.Round(extraVPSalary, 4);
                newRow[EXTRA_SOCIAL_SECURITY_PAY_SUM_FIELD] = Math.Round(extraSocSalary, 4);
                newRow[EXTRA_INSURANCE_PAY_SUM_FIELD] = Math.Round(extraInsSalary, 4);
                newRow[EXTRA_OTHER_PAY_SUM_FIELD] = Math.Round(extraOtherSalary, 4);

                Rows.Add(newRow);
            }
        }
        #endregion

        #region Internal methods
        /// <summary>
        /// Rows.Find matches the whole DateTime, so a different time of day yields a new row. A new
        /// row sets only DATE, and the other columns stay DBNull until addToRowValue writes them.
        /// </summary>
        internal DataRow FindAddRow(DateTime dateTime)
        {
            DataRow result = Rows.Find(dateTime);
            if (result == null)
            {
                result = this.Rows.Add(new object[] { dateTime });
            }
            return result;
        }

        /// <summary>
        /// Can be called many times for the same plan date. Each call adds its hours and money onto
        /// the existing row instead of replacing it.
        /// </summary>
        internal void AddUpdateValues(
            RegDaySpec regDaySpec,
            Countries countries, 
            string convertToCurrency)
        {
            string postfix = "Extra";
            string extraPayTypeExtraVPName = String.Format("{0}_{1}", postfix, ExtraPayTypes.VacationPay.ToString());
            string extraPayTypeExtraSocName = String.Format("{0}_{1}", postfix, ExtraPayTypes.SocialSecurity.ToString());
            string extraPayTypeExtraInsName = String.Format("{0}_{1}", postfix, ExtraPayTypes.InsurancePay.ToString());

			DataRow planRow = FindAddRow(regDaySpec.PlanDate);
			// TotalHours is a double, so an agreed time of 7 h 30 min adds 7.5.
			addToRowValue(ref planRow, AGREED_HOURS_FIELD, (decimal) regDaySpec.AgreedTime.TotalHours);
			addToRowValue(ref planRow, PLANNED_HOURS_FIELD, (decimal) regDaySpec.PlannedTime.TotalHours);
			addToRowValue(ref planRow, REGISTERED_HOURS_FIELD, (decimal) regDaySpec.RegisteredTime.TotalHours);
			addToRowValue(ref planRow, PAID_HOURS_FIELD, (decimal) regDaySpec.PaidTime.TotalHours);
	

            decimal salary = 0;
            decimal extraVPSalary = 0;
            decimal extraSocSalary = 0;
            decimal extraInsSalary = 0;
            decimal extraOtherSalary = 0;

            string countryCode = regDaySpec.CountryCode;
			// Uses the same bucket rules as fillWithData, applied to each pay period's IntName.
			// Every amount is converted with the day's single CountryCode.
			foreach (PayPeriod period in regDaySpec.PayPeriods)
			{
				string userPayTypeID = period.IntName;
                double calculatedSalary = period.CalculatedSalary;

                calculatedSalary = CommonFunctions.ConvertMoney(
                    countryCode,
                    calculatedSalary,
                    convertToCurrency,
                    countries);

                if (userPayTypeID.StartsWith(extraPayTypeExtraVPName))
                {
                    extraVPSalary += (decimal) calculatedSalary;
                }
                else if (userPayTypeID.StartsWith(extraPayTypeExtraSocName))
                {
                    extraSocSalary += (decimal) calculatedSalary;
                }
                else if (userPayTypeID.StartsWith(extraPayTypeExtraInsName))
                {
                    extraInsSalary += (decimal) calculatedSalary;
                }
                else if (userPayTypeID.StartsWith(postfix))
                {
                    extraOtherSalary += (decimal) calculatedSalary;
                }
                else
                {
                    salary += (decimal) calculatedSalary;
                }
			}

            // This call's share is rounded before it is added, so the stored value is a sum of
            // rounded parts.
            addToRowValue(ref planRow, SALARY_SUM_FIELD, Math.Round(salary, 4));
            addToRowValue(ref planRow, EXTRA_VACATION_PAY_SUM_FIELD, Math.Round(extraVPSalary, 4));
            addToRowValue(ref planRow, EXTRA_SOCIAL_SECURITY_PAY_SUM_FIELD, Math.Round(extraSocSalary, 4));
            addToRowValue(ref planRow, EXTRA_INSURANCE_PAY_SUM_FIELD, Math.Round(extraInsSalary, 4));
            addToRowValue(ref planRow, EXTRA_OTHER_PAY_SUM_FIELD, Math.Round(extraOtherSalary, 4));
        }

        /// <summary>
        /// Reads the current cell through DataHelper.ToDecimal with 0 as the second argument, adds
        /// value and writes the total back.
        /// </summary>
        private void addToRowValue(ref DataRow row, string fieldName, decimal value) 
        {
            row[fieldName] = DataHelper.ToDecimal(row[fieldName], 0) + value;
        }
        #endregion
    }
}
