/*
 * Holds salary periods per employee as a DataTable whose schema every constructor builds. A period
 * has a required from-date and an optional to-date, where a null to-date means open-ended. Date
 * queries compare against yyyy-MM-dd literals, so both ends of every range are inclusive. Static
 * helpers label the pay type from the two pay flags and write a salary with its rule, extra-pay
 * and flex-rule sets as XML.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class Salaries : DataTable
	{
		public const string TABLE_NAME = "SALARIES";
		public const string ID_FIELD = "ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string SALARY_DATE_FROM_FIELD = "SALARY_DATE_FROM";
		public const string SALARY_DATE_TO_FIELD = "SALARY_DATE_TO";
		public const string PAYMENT_RULE_ID_FIELD = "PAYMENT_RULE_ID";
		public const string HOURLY_PAY_FIELD = "HOURLY_PAY";
		public const string MONTHLY_PAY_FIELD = "MONTHLY_PAY";
		public const string HOURS_PER_MONTH_FIELD = "HOURS_PER_MONTH";
		public const string VACATION_PAY_FIELD = "VACATION_PAY";
		public const string HOURLY_SERVICE_INCREMENT_FIELD = "HOURLY_SERVICE_INCREMENT";
		public const string IS_HOURLY_PAY_FIELD = "IS_HOURLY_PAY";
		public const string IS_FIXED_PAY_FIELD = "IS_FIXED_PAY";
		public const string PAY_DIFF_TIMEBANK_FIELD = "PAY_DIFF_TIMEBANK";
		public const string PAY_BONUS_FIELD = "PAY_BONUS";
		public const string RULE_SET_ID_FIELD = "RULE_SET_ID";
		public const string EXTRA_PAY_SET_ID_FIELD = "EXTRA_PAY_SET_ID";
		public const string FLEX_RULE_SET_ID_FIELD = "FLEX_RULE_SET_ID";
		public const string LAST_CHANGED_FIELD = "LAST_CHANGED";
		public const string USER_ID_FIELD = "USER_ID";

		private int employeeID;
		private SalaryShiftRoles salaryShiftRoles;

		public int EmployeeID
		{
			get
			{
				return this.employeeID;
			}
			set
			{
				this.employeeID = value;
			}
		}

		public SalaryShiftRoles SalaryShiftRoleData
		{
			get
			{
				return this.salaryShiftRoles;
			}
			set
			{
				this.salaryShiftRoles = value;
			}
		}


		/// <summary>
		/// Chains to the parameterless constructor, so the schema exists before the employee ID is
		/// stored.
		/// </summary>
		public Salaries(int employeeID)
			: this()
		{
			this.employeeID = employeeID;
		}

		public Salaries()
		{
			buildTable();
		}

		private void buildTable()
		{
			TableName = Salaries.TABLE_NAME;

			// Auto-increment from 1 makes ID the primary key, which GetNewRowTable relies on for
			// unique keys.
			DataColumn iDCol = Columns.Add(Salaries.ID_FIELD, typeof(int));
			iDCol.AllowDBNull = false;
			iDCol.AutoIncrement = true;
			iDCol.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] { iDCol };

			DataColumn employeeIDCol = Columns.Add(Salaries.EMPLOYEE_ID_FIELD, typeof(int));
			employeeIDCol.AllowDBNull = false;

			DataColumn salaryDateFromCol = Columns.Add(Salaries.SALARY_DATE_FROM_FIELD, typeof(DateTime));
			salaryDateFromCol.AllowDBNull = false;

			Columns.Add(Salaries.SALARY_DATE_TO_FIELD, typeof(DateTime));
			Columns.Add(Salaries.PAYMENT_RULE_ID_FIELD, typeof(int));
			Columns.Add(Salaries.HOURLY_PAY_FIELD, typeof(decimal));
			Columns.Add(Salaries.MONTHLY_PAY_FIELD, typeof(decimal));
			Columns.Add(Salaries.HOURS_PER_MONTH_FIELD, typeof(decimal));
			Columns.Add(Salaries.VACATION_PAY_FIELD, typeof(decimal));
			Columns.Add(Salaries.HOURLY_SERVICE_INCREMENT_FIELD, typeof(decimal));
			Columns.Add(Salaries.IS_HOURLY_PAY_FIELD, typeof(bool));
			Columns.Add(Salaries.IS_FIXED_PAY_FIELD, typeof(bool));
			Columns.Add(Salaries.PAY_DIFF_TIMEBANK_FIELD, typeof(bool));
			Columns.Add(Salaries.PAY_BONUS_FIELD, typeof(bool));
			Columns.Add(Salaries.RULE_SET_ID_FIELD, typeof(int));
			Columns.Add(Salaries.EXTRA_PAY_SET_ID_FIELD, typeof(int));
			Columns.Add(Salaries.FLEX_RULE_SET_ID_FIELD, typeof(int));
			Columns.Add(Salaries.LAST_CHANGED_FIELD, typeof(DateTime));
			Columns.Add(Salaries.USER_ID_FIELD, typeof(string));
		}

		/// <summary>
		/// A salary ending on the period's first day, or starting on its last day, is included
		/// because both comparisons are inclusive.
		/// </summary>
		public DataRow[] GetRows(DateTime startDate, DateTime endDate)
		{
			// retrieve all salaries that ended after the beginning of the period
			// and that started before the end of period
			string filter = string.Format("({0} >= '{1}' OR {0} IS Null) AND {2} <= '{3}'",
				Salaries.SALARY_DATE_TO_FIELD, startDate.ToString("yyyy-MM-dd"), Salaries.SALARY_DATE_FROM_FIELD, endDate.ToString("yyyy-MM-dd"));
			
			return Select(filter);
		}

		public DataRow[] GetEmployeeRows(int employeeID)
		{
			return Select(string.Format("{0} = {1}", EMPLOYEE_ID_FIELD, employeeID));
		}

		/// <summary>
		/// Writes one element named through DataHelper.GetItemName with the from and to dates,
		/// followed by the rule set, extra-pay set and flex-rule set in that order. A set is
		/// written only when both its row and its editions are given.
		/// </summary>
		public static void EncodeAsXml(DataRow salaryRow,
			DataRow ruleSet, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs,
			DataRow extraPaySet, ExtraPaySetEditions extraPaySetEditions, ExtraPayDefs extraPayDefs,
			DataRow flexRuleSet, FlexRuleSetEditions flexRuleSetEditions, 
			ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlDate(salaryRow, SALARY_DATE_FROM_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(salaryRow, SALARY_DATE_TO_FIELD, ref xmlWriter);

			if (ruleSet != null && ruleSetEditions != null)
			{
				RuleSets.EncodeAsXml(ruleSet, ruleSetEditions, ruleDefs, ref xmlWriter);
			}

			if (extraPaySet != null && extraPaySetEditions != null)
			{
				ExtraPaySets.EncodeAsXml(extraPaySet, extraPaySetEditions, extraPayDefs, ref xmlWriter);
			}

			if (flexRuleSet != null && flexRuleSetEditions != null)
			{
				FlexRuleSets.EncodeAsXml(flexRuleSet, flexRuleSetEditions, ref xmlWriter);
			}

			// Closes the element opened above, so the nested sets end up inside it.
			xmlWriter.WriteEndElement();
		}


		/// <summary>
		/// Maps ID to row for rows added since changes were last accepted. Hashtable.Add throws on
		/// a duplicate key, which the ID primary key prevents.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newTable = new Hashtable();
			DataRow[] rows = this.Select(null, null, DataViewRowState.Added);
			foreach (DataRow row in rows)
			{
				int id = (int)row[Salaries.ID_FIELD];
				newTable.Add(id, row);
			}

			return newTable;
		}

		/// <summary>
		/// Finds a period containing the date, with an open-ended period matching any later date.
		/// If periods overlap, the first row Select returns wins. Returns null when there is no
		/// match.
		/// </summary>
		public DataRow FindRowForDate(int employeeID, DateTime dateTime)
		{
			string filterExp = string.Format("{0} = {1} AND {2} <= '{4}' AND ({3} IS NULL OR {3} >= '{4}')",
				Salaries.EMPLOYEE_ID_FIELD, employeeID, Salaries.SALARY_DATE_FROM_FIELD,
				Salaries.SALARY_DATE_TO_FIELD, dateTime.ToString("yyyy-MM-dd"));
			DataRow[] salaryRows = Select(filterExp);

			if (salaryRows.Length > 0)
				return salaryRows[0];

			return null;
		}

		/// <summary>
		/// Hourly pay is checked first, then fixed pay; pay difference is the remaining case.
		/// </summary>
		public static object GetSalaryTypeText(DataRow salaryRow)
		{
			if (Salaries.IsHourlyPay(salaryRow))
				return Resources.GetString("HourlySal");
			else if (Salaries.IsFixedPay(salaryRow))
				return string.Format("{0} ({1})", Resources.GetString("AgreedSal"), Resources.GetString("FixedSal"));

			return string.Format("{0} ({1})", Resources.GetString("AgreedSal"), Resources.GetString("PayDifference"));
		}

		public static bool IsHourlyPay(DataRow salaryRow)
		{
			return DataHelper.ToBool(salaryRow[Salaries.IS_HOURLY_PAY_FIELD], false);
		}

		/// <summary>
		/// The fallback is true, so a row with neither flag set reads as fixed agreed pay. Pay
		/// difference shows only when IS_FIXED_PAY is explicitly false.
		/// </summary>
		public static bool IsFixedPay(DataRow salaryRow)
		{
			return DataHelper.ToBool(salaryRow[Salaries.IS_FIXED_PAY_FIELD], true);
		}

	}
}
