/*
 * Holds typed date ranges that subdivide salary periods, one row per range, linked to a period by
 * PERIOD_ID. Rows are fetched per period in START_DATE order, and the type text is built by
 * parsing the TYPE string into SalaryPeriodTypeDefs and looking up a localized resource. Static
 * helpers test rows against dates or DatePeriod values, and instance methods delete, list or
 * describe all ranges of one period.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlTypes;
using System.ComponentModel;
using System.Text;


namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class SalaryPeriodTypes : DataTable
	{
		public const string TABLE_NAME = "SALARY_PERIOD_TYPES";

		public const string ID_FIELD = "ID";
		public const string PERIOD_ID_FIELD = "PERIOD_ID";
		public const string TYPE_FIELD = "TYPE";
		public const string START_DATE_FIELD = "START_DATE";
		public const string END_DATE_FIELD = "END_DATE";
		#region	constructor
		public SalaryPeriodTypes()
		{
			buildTable();
		}
		#endregion


		#region	private methods
		/// <summary>
		/// builds table structure.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			// ID is an auto-incremented primary key starting at 1, so new rows get locally unique
			// keys without the caller supplying them.
			DataColumn col =  this.Columns.Add(ID_FIELD, typeof(int));
			col.AllowDBNull = false;
			col.AutoIncrement = true;
			col.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { col };
			this.Columns.Add(PERIOD_ID_FIELD, typeof(int)).AllowDBNull = false;	
			this.Columns.Add(TYPE_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(START_DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
			this.Columns.Add(END_DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
		}
		#endregion

		#region	methods

		/// <summary>
		/// Marks every range of the period as deleted; a period with no ranges leaves the table
		/// unchanged.
		/// </summary>
		public void DeletePeriod(int periodID)
		{
			DataRow[] rs = this.Select(string.Format("{0} = {1}", PERIOD_ID_FIELD, periodID));
			foreach (DataRow row in rs)
			{
				row.Delete();
			}
		}
		public static SalaryPeriodTypeDefs GetTypeDef(DataRow periodType)
		{
			// TYPE values that cannot be parsed fall back to SalaryPeriodTypeDefs.Unknown instead
			// of failing.
			return (SalaryPeriodTypeDefs)DataHelper.ToEnum(periodType[TYPE_FIELD], typeof(SalaryPeriodTypeDefs),
				SalaryPeriodTypeDefs.Unknown);
		}
		public static string GetTypeDefText(SalaryPeriodTypeDefs typeDef)
		{
			// The resource key is "SalPeriodType" followed by the enum member name, so renaming an
			// enum member also changes which text is found.
			return Resources.GetString(string.Format("SalPeriodType{0}", typeDef.ToString()));
		}
		public static string GetTypeDefText(DataRow periodType)
		{
			return GetTypeDefText(GetTypeDef(periodType));
		}

		/// <summary>
		/// Lists the period's ranges in start-date order and inserts the Regs text for every
		/// uncovered stretch. For example, with the period running from day 1 to day 31 and one
		/// Plan range from day 10 to day 20, the result is "Regs, Plan, Regs" in localized text.
		/// </summary>
		public string GetPeriodTypeDefText(int periodID, DateTime periodStart, DateTime periodEnd)
		{
			StringBuilder sb = new StringBuilder();
			string regsText = GetTypeDefText(SalaryPeriodTypeDefs.Regs);

			DataRow[] ptRows = this.Select(string.Format("{0} = {1}", PERIOD_ID_FIELD, periodID), START_DATE_FIELD);
			foreach (DataRow ptRow in ptRows)
			{
				SalaryPeriodTypeDefs typeDef = GetTypeDef(ptRow);
				DateTime startDate = (DateTime)ptRow[START_DATE_FIELD];
				DateTime endDate = (DateTime)ptRow[END_DATE_FIELD];

				// A gap before this range, measured from the day after the previous range ended,
				// is reported as Regs.
				if (startDate > periodStart)
				{
					if (sb.Length > 0) sb.Append(", ");
					sb.Append(regsText);
				}
				if (sb.Length > 0) sb.Append(", ");
				sb.Append(GetTypeDefText(typeDef));
				// Moves the cursor to the day after this range, so the next range is checked for a
				// gap from that point.
				periodStart = endDate.AddDays(1);
			}
			// Any days left between the last range and the period end become a trailing Regs
			// entry; with no ranges at all, the result is only the Regs text.
			if (periodStart <= periodEnd)
			{
				if (sb.Length > 0) sb.Append(", ");
				sb.Append(regsText);
			}

			return sb.ToString();
		}

		public void UpdateSalaryPeriodIDs(Hashtable newSalaryPeriodTable)
		{
			DataHelper.ReplaceIDs(this, newSalaryPeriodTable, PERIOD_ID_FIELD);
		}

		public static bool Overlaps(DataRow periodTypeRow, DatePeriod period)
		{
			DateTime startDate = (DateTime)periodTypeRow[START_DATE_FIELD];
			DateTime endDate = (DateTime)periodTypeRow[END_DATE_FIELD];
			// Bounds are inclusive, so ranges that share a single day count as overlapping.
			return (startDate <= period.EndDate) && (endDate >= period.StartDate);
		}
		public static bool Overlaps(DataRow periodType1, DataRow periodType2)
		{
			DateTime startDate1 = (DateTime)periodType1[START_DATE_FIELD];
			DateTime endDate1 = (DateTime)periodType1[END_DATE_FIELD];
			DateTime startDate2 = (DateTime)periodType2[START_DATE_FIELD];
			DateTime endDate2 = (DateTime)periodType2[END_DATE_FIELD];

			// Returns true only when the first row's range encloses the second's, including when
			// the two are equal.
			return (startDate1 <= startDate2) && (endDate1 >= endDate2);
		}
		public static string GetDescription(DataRow periodTypeRow)
		{
			string typeText = GetTypeDefText(GetTypeDef(periodTypeRow));
			DateTime startDate = (DateTime)periodTypeRow[START_DATE_FIELD];
			DateTime endDate = (DateTime)periodTypeRow[END_DATE_FIELD];
			return string.Format("{0} ({1}...{2})", typeText, startDate.ToShortDateString(), endDate.ToShortDateString());
		}

		public DataRow[] GetPeriodRows(int periodID)
		{
			return this.Select(string.Format("{0} = {1}", PERIOD_ID_FIELD, periodID), START_DATE_FIELD);
		}

		public static bool CoversDate(DataRow periodType, DateTime date)
		{
			DateTime startDate = (DateTime)periodType[START_DATE_FIELD];
			DateTime endDate = (DateTime)periodType[END_DATE_FIELD];

			// Both ends are inclusive, and DateTime values compare by time as well as date.
			return (date >= startDate) && (date <= endDate);
		}

		#endregion
	}
}
