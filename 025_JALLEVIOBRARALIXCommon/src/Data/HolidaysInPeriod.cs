/*
 * Caches holiday rows per country and date as a DataTable whose schema is built in the
 * constructor. FULL_NAME and FULL_NAME_EN are display texts derived from the country code, names
 * and start time, and they are rebuilt whenever one of those source columns changes on a row. A
 * non-zero FROM_TIME marks a holiday starting mid-day, and the static helpers use it to split the
 * time that should have been worked into a holiday part and a remaining part. UpdateHolidayCells
 * gathers rows into a caller's hashtable keyed by country and date, appending later rows' names to
 * the first row stored for that key.
 */
using System;
using System.Data;
using System.Collections;
using System.Text;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents in-memory cached holidays in a period, per country.
	/// </summary>
	[global::System.ComponentModel.DesignerCategoryAttribute("Code")]
	public class HolidaysInPeriod : System.Data.DataTable
	{
		public const string TABLE_NAME = "HolidaysInPeriod";
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
		public const string FROM_TIME_FIELD = "FROM_TIME";
		public const string NAME_FIELD = "NAME";
		public const string NAME_EN_FIELD = "NAME_EN";
		public const string DATE_FIELD = "DATE";
		public const string HOLIDAY_REF_ID_FIELD = "HOLIDAY_REF_ID";
		public const string MOVE_TO_WORKDAY_FIELD = "MOVE_TO_WORKDAY";
		public const string PAY_MODE_FIELD = "PAY_MODE";

		/// <summary>Display name of the holiday in local language, prefixed with the country code.
		/// Further holidays on the same date are appended on new lines.
		/// </summary>
		public const string FULL_NAME_FIELD = "FULL_NAME";

		/// <summary>Display name of the holiday in English, prefixed with the country code.
		/// </summary>
		public const string FULL_NAME_EN_FIELD = "FULL_NAME_EN";
                
        public HolidaysInPeriod()
			: base()
		{
			// Subscribing here keeps both full-name columns in step with their source columns on
			// every row edit in this table.
			this.ColumnChanged += new System.Data.DataColumnChangeEventHandler(HolidaysInPeriod_ColumnChanged);
			this.buildTable();
		}

		private void HolidaysInPeriod_ColumnChanged(object sender, System.Data.DataColumnChangeEventArgs e)
		{
			// The full-name columns are not in this list, so the writes ResetFullName makes to
			// them do not re-enter this handler.
			if (e.Column.ColumnName == COUNTRY_CODE_FIELD || e.Column.ColumnName == NAME_FIELD || 
				e.Column.ColumnName == NAME_EN_FIELD || e.Column.ColumnName == FROM_TIME_FIELD)
			{
				ResetFullName(e.Row);
			}
		}

		public static void ResetFullName(System.Data.DataRow holidayInPeriodRow)
		{
			// A zero start time means a full-day holiday, giving "CC: Name"; a start time gives
			// "CC (<start> - ...): Name".
			TimeSpan fromTime = DataHelper.ToTime(holidayInPeriodRow[FROM_TIME_FIELD], TimeSpan.Zero);
			if (fromTime > TimeSpan.Zero)
			{
				holidayInPeriodRow[FULL_NAME_FIELD] = string.Format("{0} ({1} - ...): {2}", 
					DataHelper.ToString(holidayInPeriodRow[COUNTRY_CODE_FIELD]), 
					CommonFunctions.BuildHoursMinsString(fromTime), 
					DataHelper.ToString(holidayInPeriodRow[NAME_FIELD]));
				// NAME is passed alongside NAME_EN, the one name column that allows DBNull, as its
				// alternative.
				holidayInPeriodRow[FULL_NAME_EN_FIELD] = string.Format("{0} ({1} - ...): {2}", 
					DataHelper.ToString(holidayInPeriodRow[COUNTRY_CODE_FIELD]), 
					CommonFunctions.BuildHoursMinsString(fromTime), 
					DataHelper.ToString(holidayInPeriodRow[NAME_EN_FIELD], holidayInPeriodRow[NAME_FIELD]));
				return;
			}
			

			holidayInPeriodRow[FULL_NAME_FIELD] = string.Format("{0}: {1}", 
				DataHelper.ToString(holidayInPeriodRow[COUNTRY_CODE_FIELD]),
				DataHelper.ToString(holidayInPeriodRow[NAME_FIELD]));
			holidayInPeriodRow[FULL_NAME_EN_FIELD] = string.Format("{0}: {1}", 
				DataHelper.ToString(holidayInPeriodRow[COUNTRY_CODE_FIELD]), 
				DataHelper.ToString(holidayInPeriodRow[NAME_EN_FIELD], holidayInPeriodRow[NAME_FIELD]));
		}

		/// <summary>
		/// The same value is appended to both the local and the English text. Text added here lasts
		/// only until a source column changes, because ResetFullName then rebuilds both columns.
		/// </summary>
		public static void AddToFullName(System.Data.DataRow holidayInPeriodRow, object value, bool newLineBefore)
		{
			// DBNull.ToString gives an empty string, so full names that were never set start out
			// empty.
			StringBuilder newStr = new StringBuilder(holidayInPeriodRow[FULL_NAME_FIELD].ToString());
			StringBuilder newStrEn = new StringBuilder(holidayInPeriodRow[FULL_NAME_EN_FIELD].ToString());
			if (newLineBefore)
			{
				newStr.AppendLine();
				newStrEn.AppendLine();
			}
			newStr.Append(value);
			newStrEn.Append(value);
			holidayInPeriodRow[FULL_NAME_FIELD] = newStr.ToString();
			holidayInPeriodRow[FULL_NAME_EN_FIELD] = newStrEn.ToString();
		}

		public static string GetLocalizedFullName(System.Data.DataRow holidayInPeriodRow)
		{
			// The direct casts need non-null values, so the row's full names must already be
			// filled, for example by a column change or UpdateHolidayCells.
			string countryCode = (string)holidayInPeriodRow[HolidaysInPeriod.COUNTRY_CODE_FIELD];
			string runningCountryCode = CommonFunctions.GetRunningCultureCountryCode();

			// The match ignores case under the current culture; any other country gets the English
			// text.
			if (countryCode.Equals(runningCountryCode, StringComparison.CurrentCultureIgnoreCase))
			{
				return (string)holidayInPeriodRow[HolidaysInPeriod.FULL_NAME_FIELD];
			}
			
			return (string)holidayInPeriodRow[HolidaysInPeriod.FULL_NAME_EN_FIELD];
		}


		/// <summary>
		/// Full-day rows store TimeSpan.Zero in FROM_TIME, because that column does not allow
		/// DBNull.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;
			this.Columns.Add(COUNTRY_CODE_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(FROM_TIME_FIELD, typeof(System.TimeSpan)).AllowDBNull = false;
			this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(NAME_EN_FIELD, typeof(string));
			this.Columns.Add(DATE_FIELD, typeof(System.DateTime)).AllowDBNull = false;
			this.Columns.Add(HOLIDAY_REF_ID_FIELD, typeof(int)).AllowDBNull = false;
			this.Columns.Add(MOVE_TO_WORKDAY_FIELD, typeof(bool));
			this.Columns.Add(PAY_MODE_FIELD, typeof(string));
			this.Columns.Add(FULL_NAME_FIELD, typeof(string));
			this.Columns.Add(FULL_NAME_EN_FIELD, typeof(string));
		}
		
		

		/// <param name="holidayPeriodRow">One single holiday row.</param>
		/// <returns>If true, <code>fromTime</code> is a non-zero value. If false, the holiday is full-day.</returns>
		public static bool IsPartTime(System.Data.DataRow holidayPeriodRow, out TimeSpan fromTime)
		{
			fromTime = DataHelper.ToTime(holidayPeriodRow[FROM_TIME_FIELD], TimeSpan.Zero);
			// For example, a FROM_TIME of 13:30 returns true with fromTime 13:30, and a FROM_TIME
			// of zero returns false.
			return fromTime != TimeSpan.Zero;
		}

		
		/// <param name="shouldHaveWorkedTime">The time that should have been worked. This is updated to the time outside the holiday.</param>
		/// <returns>The time considered as holidays, or null if no holiday is applicable.</returns>
		public static TimeStringCol GetHolidayTime(System.Data.DataRow holidayPeriodRow, ref TimeStringCol shouldHaveWorkedTime)
		{
			// A null row means no holiday, so shouldHaveWorkedTime is left as it is and null is
			// returned.
			if (holidayPeriodRow != null)
			{
				TimeSpan fromTime;
				// When a row is given, shouldHaveWorkedTime must be non-null, because both
				// branches call methods on it.
				if (!IsPartTime(holidayPeriodRow, out fromTime))
				{
					//Full-day
					TimeStringCol holidayWorkTime = shouldHaveWorkedTime.GetClone();
					// The whole expected time becomes holiday through the clone, and nulling the
					// ref argument leaves the caller no remaining work time.
					shouldHaveWorkedTime = null;
					return holidayWorkTime;
				}

				//Part-time
				TimeStringCol holidayWorkTime2 = shouldHaveWorkedTime.FromTime(fromTime, out shouldHaveWorkedTime);

                
				// FromTime returns the holiday part and replaces shouldHaveWorkedTime, through its
				// out argument, with the time outside the holiday.
				return holidayWorkTime2;
			}
			
			return null;
		}

		/// <summary>
		/// This returns zero both for a null row and for a full-day holiday, so callers cannot tell
		/// those two cases apart from the result.
		/// </summary>
		public static TimeSpan GetHolidayStartTime(System.Data.DataRow holidayPeriodRow)
		{
			TimeSpan fromTime = TimeSpan.Zero;
			if (holidayPeriodRow != null)
				HolidaysInPeriod.IsPartTime(holidayPeriodRow, out fromTime);

			return fromTime;
		}

		/// <summary>
		/// Rows are visited in table order, so the first row for each country and date becomes the
		/// cell and later rows are merged into it.
		/// </summary>
		public void UpdateHolidayCells(ref System.Collections.Hashtable holidayCells, DateTime startDate, DateTime endDate)
		{
			foreach (DataRow holidayRow in this.Rows)
			{
				updateSingleHolidayCells(ref holidayCells, holidayRow, startDate, endDate);
			}
		}
		
		private void updateSingleHolidayCells(ref System.Collections.Hashtable holidayCells, System.Data.DataRow holidayRow, DateTime startDate, DateTime endDate)
		{
			string countryCode = (string)holidayRow[COUNTRY_CODE_FIELD];
			DateTime holidayDate = (DateTime)holidayRow[DATE_FIELD];
			// Only the date part goes into the key, so rows for the same country and day share a
			// cell whatever their time of day.
			string holidayDateStr = holidayDate.ToString("yyyy-MM-dd");
			string key = CommonFunctions.GetKey(countryCode, holidayDateStr);
			
			// Rebuilding first makes sure the text appended to an earlier cell is this row's
			// current full name.
			ResetFullName(holidayRow);
			if (!holidayCells.Contains(key))
			{
				//New one, add it.
				holidayCells.Add(key, holidayRow);
			}
			else
			{
				//Key already exist in the calendars, so must merge the holiday (partial?) 
				//display into the previous full-day holiday cell.
				DataRow oldHolidayRow = (DataRow)holidayCells[key];
				
				//Add to the left column comment
				AddToFullName(oldHolidayRow, holidayRow[HolidaysInPeriod.FULL_NAME_FIELD], true);
			}
		}




		/// <summary>
		/// Only the first match is returned. The filter compares DATE with midnight of the given
		/// date, and quotes in countryCode are doubled for the Select expression.
		/// </summary>
		public bool FindRow(System.DateTime date, string countryCode, out DataRow holidayRow)
		{
			DataRow[] rows;
			if (countryCode == null)
			{
				rows = this.Select(string.Format("{0} = '{1}'", DATE_FIELD, date.ToString("yyyy-MM-dd")));
			}
			else
			{
				rows = this.Select(string.Format("{0} = '{1}' AND {2} = '{3}'", 
					DATE_FIELD, date.ToString("yyyy-MM-dd"), 
					COUNTRY_CODE_FIELD, countryCode.Replace("'", "''")));
			}
			
			if (rows.Length > 0)
			{
				holidayRow = rows[0];
				return true;
			}
			
			holidayRow = null;
			return false;
		}

		/// <summary>
		/// With a null country code, this checks whether any country has a holiday on that date.
		/// </summary>
		public bool CoversDate(string countryCode, System.DateTime date)
		{
			DataRow row;
			return this.FindRow(date, countryCode, out row);
		}
	}
}
