using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for HolidaySystem.
	/// </summary>
	public class HolidaySystem
	{
		/// <summary>
		/// Shared by every instance; it holds the most recently loaded or saved holiday table.
		/// </summary>
		private static Holidays holidays = null;
		private HolidayData data = new HolidayData();
		private HolidayEditionData holidayEditionData = new HolidayEditionData();
		/// <summary>
		/// Cache of generated holiday tables, one per year, shared by every instance and cleared
		/// whenever the holidays change.
		/// </summary>
		private static System.Collections.Hashtable generatedHolidays = new System.Collections.Hashtable();

		/// <summary>
		/// When cashed is false the table is always reloaded from the database and the shared cache
		/// is replaced.
		/// </summary>
		public Holidays GetHolidays(bool cashed)
		{
			if (holidays == null || !cashed) 
			{
				holidays = data.GetHolidays();
				holidays.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
				// Accepts the text updates made above, so that they do not count as user changes.
				holidays.AcceptChanges();
			}
			return holidays;
		}

		public HolidayEditions GetHolidayEditions()
		{
			return holidayEditionData.GetHolidayEditions();
		}

		public void UpdateHolidays(HolidayEditions holidayEditions, Holidays holidays)
		{
			using (SqlConnection conn = new SqlConnection(Configuration.ConnectionString))
			{
				conn.Open();
				SqlTransaction transaction = conn.BeginTransaction();
				try
				{
					// Holiday editions
					System.Collections.Hashtable addedRows, updatedRows, deletedRows;
					DataHelper.GetChangedRowTables(holidayEditions, "EDITION_ID", out addedRows, out updatedRows, out deletedRows);
					DataHelper.UpdateChangedRowsFromSubTable(holidayEditions, holidays, "EDITION_ID", addedRows, ref updatedRows, deletedRows); 
					holidayEditionData.UpdateHolidayEditions(holidayEditions, transaction);
					// Added editions receive their new IDs from the save above, so the holiday
					// rows are moved onto those IDs before the holidays are saved.
					holidays.UpdateHolidayEditionIDs(addedRows);
					holidays.UpdateEditionDates(holidayEditions, false);

					// Holidays
					updateHolidays(holidays, transaction);

					transaction.Commit();
					LogSystem.AddAsChangesToMemLog("Holidays", addedRows, updatedRows, deletedRows);
				} 
				catch (Exception ex) 
				{
					transaction.Rollback();
					throw ex;
				}
			}
		}

		/// <summary>
		/// The time bank results must be deleted before the holidays are saved, because the deleted
		/// and original row versions can only be read before the update accepts the changes.
		/// </summary>
		private void updateHolidays(Holidays holidays, SqlTransaction transaction)
		{
			// First remove time bank results from all periods for modified or deleted holidays.
			// This is done because all holiday periods and the related time bank list per year are re-generated here.
			// Eg. a modify or delete can affect a following holiday period which must be re-generated.
			// Note that we regenerate all time bank list years in the range from the Time bank from date year to the Time bank to date year.
			// This is because a modification or deletion might cause a date that was previously not a holiday before, to be a holiday period now.
			TimeBankSystem timeBankSystem = new TimeBankSystem();
			DateTime timeBankFromDate;
			DateTime timeBankToDate;
			timeBankSystem.GetTimeBankPeriods(out timeBankFromDate, out timeBankToDate);
			// Runs only when both time bank limits are set; if not, there are no time bank results
			// to remove.
			if (timeBankFromDate > DateTime.MinValue && timeBankToDate > DateTime.MinValue) 
			{
				int fromYear = timeBankFromDate.Year;
				int toYear = timeBankToDate.Year;
				// Generate an empty table with same columns as for periodical holidays.
				HolidaysInPeriod modifiedPeriodHolidays = new HolidaysInPeriod();
				foreach (DataRow holidayRow in holidays.Rows)
				{
					if (holidayRow.RowState == DataRowState.Added) 
					{
						for (int year = fromYear; year <= toYear; year++) 
						{
							generatePeriodHoliday(year, holidayRow, DataRowVersion.Current, ref modifiedPeriodHolidays);
						}
					}
					else if (holidayRow.RowState == DataRowState.Deleted) 
					{
						for (int year = fromYear; year <= toYear; year++) 
						{
							// A deleted row keeps only its original version, so the dates it used
							// to produce are generated from that version.
							generatePeriodHoliday(year, holidayRow, DataRowVersion.Original, ref modifiedPeriodHolidays);
						}
					}
					else if (holidayRow.RowState == DataRowState.Modified) 
					{
						for (int year = fromYear; year <= toYear; year++) 
						{
							// A modified row has both its old dates and its new dates generated,
							// so that time bank results on either set of dates are removed.
							generatePeriodHoliday(year, holidayRow, DataRowVersion.Original, ref modifiedPeriodHolidays);
							generatePeriodHoliday(year, holidayRow, DataRowVersion.Current, ref modifiedPeriodHolidays);
						}
					}
				}
				
				// Now remove time bank results for periods that overlap the generated periodical table. 
				// Send both the original date and the previous day to get a larger range.
				// We will use a sorted dictionary to make sure not to delete the same start/end date twice.
				{
					SortedDictionary<DateTime, object> timeBankPeriodsDictionary = new SortedDictionary<DateTime, object>();
					foreach (DataRow row in modifiedPeriodHolidays.Rows)
					{
						DateTime date = (DateTime)row["DATE"];
						if (!timeBankPeriodsDictionary.ContainsKey(date))
						{
							timeBankPeriodsDictionary.Add(date, null);
						}
						// The day before each holiday is also added, which widens every range by
						// one day at its start.
						date = date.AddDays(-1);
						if (!timeBankPeriodsDictionary.ContainsKey(date))
						{
							timeBankPeriodsDictionary.Add(date, null);
						}
					}

					{
						// The dictionary is already sorted, so we just have to iterate to create time bank ranges of continuous dates.
						IList<DatePeriod> timeBankPeriodList = new List<DatePeriod>();
						{
							SortedDictionary<DateTime, object>.Enumerator timeBankDictionaryEnumerator = timeBankPeriodsDictionary.GetEnumerator();
							{
								DateTime timeBankPeriodStartDate = DateTime.MinValue;
								{
									DateTime lastDate = DateTime.MinValue;
									while (timeBankDictionaryEnumerator.MoveNext())
									{
										if (timeBankPeriodStartDate == DateTime.MinValue) 
										{
											KeyValuePair<DateTime, object> dates = (KeyValuePair<DateTime, object>)timeBankDictionaryEnumerator.Current;
											timeBankPeriodStartDate = dates.Key;
										}
										if (lastDate == DateTime.MinValue)
										{
											KeyValuePair<DateTime, object> dates = (KeyValuePair<DateTime, object>)timeBankDictionaryEnumerator.Current;
											lastDate = dates.Key;
										}
										// Dates follow each other in sorted order, so a gap of
										// more than one day closes the current range. For example,
										// 1, 2 and 5 May give the ranges 1–2 and 5–5.
										if (lastDate.AddDays(1) < timeBankDictionaryEnumerator.Current.Key)
										{
											// A new continuous range -> add the last one
											timeBankPeriodList.Add(new DatePeriod(timeBankPeriodStartDate, lastDate));
											KeyValuePair<DateTime, object> dates = (KeyValuePair<DateTime, object>)timeBankDictionaryEnumerator.Current;
											timeBankPeriodStartDate = dates.Key;
										}
										lastDate = timeBankDictionaryEnumerator.Current.Key;
									}
									// Adds the last range that is still open; when there are no
									// dates this adds nothing.
									if (timeBankPeriodStartDate > DateTime.MinValue && lastDate > DateTime.MinValue)
									{
										timeBankPeriodList.Add(new DatePeriod(timeBankPeriodStartDate, lastDate));
									}
									timeBankSystem.DeleteTimeBank(timeBankPeriodList.GetEnumerator(), transaction);
								}
							}
						}
					}
				}
			}

			// Now holidays can be updated.
			data.UpdateHolidays(holidays, transaction);

			// Remove generated (cashed) holiday periods.
			ClearGeneratedPeriodHolidays();
			// The saved table becomes the new shared cache. This has to come after the clear,
			// because the clear sets it to null.
			HolidaySystem.holidays = holidays;
		}

		/// <summary>
		/// The year tables are merged and then cut to the range from startDate to endDate, both
		/// inclusive.
		/// </summary>
		public HolidaysInPeriod GeneratePeriodHolidays(DateTime startDate, DateTime endDate)
		{
			// Generate one table for each year covering the period, and then combine and cut them into a new table.
			HolidaysInPeriod res = new HolidaysInPeriod();
			int fromYear = startDate.Year;
			int toYear = endDate.Year;
			for (int year = fromYear; year <= toYear; year++) 
			{
				HolidaysInPeriod yearHolidays = this.GeneratePeriodHolidays(year);
				DataHelper.MergeTables(res, yearHolidays, true);
			}
			// Convert to cut new table
			res.DefaultView.RowFilter = String.Format("{0} >= '{1}' AND {2} <= '{3}'", 
				"DATE", startDate.ToShortDateString(), "DATE", endDate.ToShortDateString());
			HolidaysInPeriod cutTable = new HolidaysInPeriod();
			DataHelper.ViewToTable(res.DefaultView, cutTable);
			return cutTable;
		}

		/// <summary>
		/// Generates a holiday table for one specified year.
		/// </summary>
		/// <param name="year">The year to generate holidays for.</param>
		/// <returns>A holiday table for the specified year.</returns>
		public HolidaysInPeriod GeneratePeriodHolidays(int year)
		{
			// The cached table is returned as it is, so callers share the same instance and any
			// change they make to it affects later calls.
			if (generatedHolidays.Contains(year))
			{
				return (HolidaysInPeriod)generatedHolidays[year];
			}
			Holidays holidays = GetHolidays(true);
			HolidaysInPeriod periodHolidays = new HolidaysInPeriod();
			foreach (DataRow holidayRow in holidays.Rows)
			{
				if (holidayRow.RowState != DataRowState.Deleted)
				{
					// Holiday row can be generated to 1 or more holiday rows in the period holiday table. For instance Easter Sunday -4 to +1 -> 6 holiday rows.
					generatePeriodHoliday(year, holidayRow, ref periodHolidays);
				}
			}
			// Moved holidays are added only after every fixed holiday of the year exists, because
			// the choice to move depends on the other holidays that fall on the same date.
			addMovableHolidays(ref periodHolidays);
			generatedHolidays.Add(year, periodHolidays);
			return periodHolidays;
		}

		private void generatePeriodHoliday(int year, DataRow holidayRow, ref HolidaysInPeriod holidaysInPeriod)
		{
			generatePeriodHoliday(year, holidayRow, DataRowVersion.Current, ref holidaysInPeriod);
		}

		/// <summary>
		/// Generates one or more holiday rows specified in holidayRow to the specified holidaysInPeriod for the specified year.
		/// </summary>
		private void generatePeriodHoliday(int year, DataRow holidayRow, DataRowVersion rowVersion, ref HolidaysInPeriod holidaysInPeriod)
		{
			string holidayType = (string)holidayRow["TYPE", rowVersion];
			if (holidayType == "F" || holidayType == "P")
			{
				// MONTH and DAY must make a valid date in the given year, otherwise the DateTime
				// constructor throws; a 29 February fixed holiday is left out in years that are
				// not leap years.
				int month = (byte)holidayRow["MONTH", rowVersion];
				int day = (byte)holidayRow["DAY", rowVersion];
				if (holidayType == "F" && day <= DateTime.DaysInMonth(year, month))
				{
					DateTime holidayDate = new DateTime(year, month, day);
					addPeriodRows(holidayDate, holidayRow, rowVersion, ref holidaysInPeriod);
				}
				else if (holidayType == "P")
				{
					int toMonth = (byte)holidayRow["TO_MONTH", rowVersion];
					int toDay = (byte)holidayRow["TO_DAY", rowVersion];
					int dayOfWeek = (byte)holidayRow["DAY_OF_WEEK", rowVersion];
					DateTime fromDate = new DateTime(year, month, day);
					DateTime toDate = new DateTime(year, toMonth, toDay);
					DateTime holidayDate;
					// A periodic holiday is added only if FindPeriodicDate finds a date inside the
					// window; otherwise nothing is added for that year.
					if (CommonFunctions.FindPeriodicDate(fromDate, toDate, dayOfWeek, out holidayDate)) {
						addPeriodRows(holidayDate, holidayRow, rowVersion, ref holidaysInPeriod);
					}
				}
			} 
			else if (holidayType == "R")
			{
				string relativeTo = (string)holidayRow["RELATIVE_TO", rowVersion];
				// DAYS_TO_ADD may be negative, so the day can fall before the Easter Sunday it
				// refers to.
				int daysToAdd = (short)holidayRow["DAYS_TO_ADD", rowVersion];
				DateTime holidayDate = getRelativeDate(year, relativeTo).AddDays(daysToAdd);
				addPeriodRows(holidayDate, holidayRow, rowVersion, ref holidaysInPeriod);
			}
			else 
			{
				throw new ApplicationException(String.Format("Holiday type '{0}' not implemented!", holidayType));
			}
		}

		/// <summary>
		/// Returns the date of the relative date for the specified relativeTo code.
		/// </summary>
		private DateTime getRelativeDate(int year, string relativeTo)
		{
			if (relativeTo == "E")
			{
				return CommonFunctions.GetEasterSunday(year);
			}
			throw new ApplicationException(String.Format("Relative date code '{0}' not implemented!", relativeTo));
		}

		private void addPeriodRows(DateTime holidayStartDate, DataRow holidayRow, DataRowVersion rowVersion, ref HolidaysInPeriod holidaysInPeriod)
		{
			int holidayId = (int)holidayRow["ID", rowVersion];
			string countryCode = (string)holidayRow["COUNTRY_CODE", rowVersion];
			TimeSpan fromTime = DataHelper.ToTime(holidayRow["FROM_TIME", rowVersion], TimeSpan.Zero);
			string holidayName = (string)holidayRow["NAME", rowVersion];
			object holidayNameEn = holidayRow["NAME_EN", rowVersion];
			int dayCount = (byte)holidayRow["DAY_COUNT", rowVersion];
			bool moveToWorkday = (bool)holidayRow["MOVE_TO_WORKDAY", rowVersion];
			// Days outside the edition's valid period are skipped one by one, so a holiday
			// spanning several days can be partly generated.
			DatePeriod editionDatePeriod = Holidays.GetEditionDatePeriod(holidayRow, rowVersion);
			HolidayPayModes payMode = Holidays.GetHolidayPayMode(holidayRow);

			// With DAY_COUNT 3 starting on 1 May, the days covered are 1 to 3 May; with DAY_COUNT
			// 0 no rows are added.
			DateTime lastDate = holidayStartDate.AddDays(dayCount-1);
			DateTime date;
			for (date = holidayStartDate; date <= lastDate; date = date.AddDays(1))
			{
				if (editionDatePeriod.CoversDate(date)) 
				{
					DataRow periodHolidayRow = holidaysInPeriod.NewRow();
					periodHolidayRow["COUNTRY_CODE"] = countryCode;
					periodHolidayRow["FROM_TIME"] = fromTime;
					periodHolidayRow["NAME"] = holidayName;
					periodHolidayRow["NAME_EN"] = holidayNameEn;
					periodHolidayRow["DATE"] = date;
					periodHolidayRow["HOLIDAY_REF_ID"] = holidayId;
					periodHolidayRow["MOVE_TO_WORKDAY"] = moveToWorkday;
					periodHolidayRow["PAY_MODE"] = payMode;
					holidaysInPeriod.Rows.Add(periodHolidayRow);
				}
			}
		}

		/// <summary>
		/// The new rows are collected first and added after the loop, because the table's Rows
		/// cannot be changed while they are being enumerated.
		/// </summary>
		private void addMovableHolidays(ref HolidaysInPeriod holidaysInPeriod)
		{
			IList<DataRow> newRows = new List<DataRow>();
			Hashtable movedHolidays = new Hashtable();
			// Get movable holiday rows that should be moved and generate rows from those. Add those to existing periodical table.
			foreach (DataRow periodHolidayRow in holidaysInPeriod.Rows)
			{
				DateTime date = (DateTime)periodHolidayRow["DATE"];
				if (shouldBeMoved(date, periodHolidayRow, movedHolidays, holidaysInPeriod))
				{
					DateTime newDate = getNextWorkDay(date, periodHolidayRow, movedHolidays, holidaysInPeriod);
					DataRow newRow = holidaysInPeriod.NewRow();
					newRow.ItemArray = periodHolidayRow.ItemArray;
					string addText = Resources.GetString("Moved") + ": ";
					newRow["NAME"] = addText + newRow["NAME"].ToString();
					newRow["NAME_EN"] = addText + newRow["NAME_EN"].ToString();
					newRow["DATE"] = newDate;
					// Records the day taken so that a later holiday moved in the same pass goes to
					// a different workday.
					movedHolidays.Add(newDate, null);
					newRows.Add(newRow);
				}
			}
			foreach (DataRow newRow in newRows) 
			{
				holidaysInPeriod.Rows.Add(newRow);
			}
		}

		private DateTime getNextWorkDay(DateTime date, DataRow holidayPeriodRow, Hashtable movedHolidays, HolidaysInPeriod holidaysInPeriod)
		{
			DateTime nextWorkDay = date.AddDays(1);
			while (shouldBeMoved(nextWorkDay, holidayPeriodRow, movedHolidays, holidaysInPeriod))
			{
				nextWorkDay = nextWorkDay.AddDays(1);
			}
			return nextWorkDay;
		}

		private bool shouldBeMoved(DateTime date, DataRow holidayPeriodRow, Hashtable movedHolidays, HolidaysInPeriod holidaysInPeriod)
		{
			bool moveToWorkday = (bool)holidayPeriodRow["MOVE_TO_WORKDAY"];
			if (moveToWorkday)
			{
				DayOfWeek weekday = date.DayOfWeek;
				if (weekday == DayOfWeek.Saturday || weekday == DayOfWeek.Sunday) 
				{
					return true;
				}
				// A weekday that already holds another holiday of the same country, or a holiday
				// moved here earlier, also counts as taken.
				return movedHolidays.Contains(date) || countOtherHolidays(date, holidayPeriodRow, holidaysInPeriod) > 0;
			}
			else 
			{
				return false;
			}
		}

		/// <summary>
		/// This changes the table's shared DefaultView.RowFilter as it counts, so the filter is
		/// left set to the last one used.
		/// </summary>
		private int countOtherHolidays(DateTime date, DataRow holidayPeriodRow, HolidaysInPeriod holidaysInPeriod)
		{
			int holidayRefId = (int)holidayPeriodRow["HOLIDAY_REF_ID"];
			DateTime originalDate = (DateTime)holidayPeriodRow["DATE"];
			string countryCode = (string)holidayPeriodRow["COUNTRY_CODE"];
			// On the holiday's own date the holiday itself is excluded by its reference ID, so
			// that only other holidays are counted.
			if (originalDate == date)
			{
				// Holidays that start same day as holiday periodRow belongs to need a more strict equal comparison to return false only if the holidays are identical,
				// otherwise we could return false if the start date is same but it would be 2 different holidays.
				holidaysInPeriod.DefaultView.RowFilter = String.Format("{0} <> {1} AND {2} = '{3}' AND {4} = '{5}'", "HOLIDAY_REF_ID", holidayRefId, "COUNTRY_CODE", countryCode, "DATE", date.ToShortDateString());
			} 
			else 
			{
				holidaysInPeriod.DefaultView.RowFilter = String.Format("{0} = '{1}' AND {2} = '{3}'", "COUNTRY_CODE", countryCode, "DATE", date. ToShortDateString());
			}
			return holidaysInPeriod.DefaultView.Count;
		}

		/// <summary>
		/// Clears the cached holidays and the generated holiday tables.
		/// Use this when Holidays has been changed.
		/// </summary>
		public static void ClearGeneratedPeriodHolidays()
		{
			holidays = null;
			generatedHolidays.Clear();
		}
	}
}
