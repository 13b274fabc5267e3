/*
 * Holds holiday records in memory as a DataTable. Each row belongs to an edition (EDITION_ID) and
 * a country, and its date is worked out in one of the ways the code handles: Fixed (a month and
 * day), Period (a day of week within a from/to window) or Relative (an offset from Easter Sunday).
 * Static helpers take single rows, so they work on rows of any table with these columns.
 * UpdateIntTexts fills the derived columns INT_NAME, INT_FULL_NAME, INT_FULL_NAME_SEARCH and
 * SORT_DATE. UpdateEditionDates copies EDITION_START_DATE and EDITION_END_DATE from a
 * HolidayEditions table. The XML export omits the ID, edition ID and derived columns, and
 * LoadFromXml recomputes the names and sort date on import.
 */
using System;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class Holidays
		: DataTable
	{
		public const string TABLE_NAME = "HOLIDAYS"; // Holidays
		// fields :
		public const string ID_FIELD = "ID"; // ID
		public const string EDITION_ID_FIELD = "EDITION_ID"; // EditionID
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE"; // CountryCode
		public const string NAME_FIELD = "NAME"; // Name
		public const string NAME_EN_FIELD = "NAME_EN"; // NameEn
		public const string INT_NAME_FIELD = "INT_NAME"; // IntName
		public const string INT_FULL_NAME_FIELD = "INT_FULL_NAME"; // IntFullName
		public const string INT_FULL_NAME_SEARCH_FIELD = "INT_FULL_NAME_SEARCH"; // IntFullNameSearch
		public const string TYPE_FIELD = "TYPE"; // Type
		public const string FROM_TIME_FIELD = "FROM_TIME"; // FromTime
		public const string MONTH_FIELD = "MONTH"; // Month
		public const string DAY_FIELD = "DAY"; // Day
		public const string DAY_COUNT_FIELD = "DAY_COUNT"; // DayCount
		public const string RELATIVE_TO_FIELD = "RELATIVE_TO"; // RelativeTo
		public const string DAYS_TO_ADD_FIELD = "DAYS_TO_ADD"; // DaysToAdd
		public const string TO_MONTH_FIELD = "TO_MONTH"; // ToMonth
		public const string TO_DAY_FIELD = "TO_DAY"; // ToDay
		public const string DAY_OF_WEEK_FIELD = "DAY_OF_WEEK"; // DayOfWeek
		public const string MOVE_TO_WORKDAY_FIELD = "MOVE_TO_WORKDAY"; // MoveToWorkday
		public const string PAY_MODE_FIELD = "PAY_MODE"; // PayMode
		public const string SORT_DATE_FIELD = "SORT_DATE"; // SortDate
		public const string EDITION_START_DATE_FIELD = "EDITION_START_DATE"; // EditionStartDate
		public const string EDITION_END_DATE_FIELD = "EDITION_END_DATE"; // EditionEndDate

		public Holidays()
		{
			buildTable();
		}

		#region buildTable
		//---------------------------------------------------------------------------
		private void buildTable()
		{
			//---- Table properties ----

			TableName = TABLE_NAME;

			//---- Table fields ----

			DataColumn idField = Columns.Add(
				ID_FIELD, typeof(int));
			// ID is an auto-incrementing primary key starting at 1 and is column 0, which
			// CopyEdition relies on when it skips it.
			idField.AllowDBNull = false;
			idField.AutoIncrement = true;
			idField.AutoIncrementSeed = 1;

			PrimaryKey = new DataColumn[] { idField };

			// EDITION_ID, COUNTRY_CODE and NAME must be set before a row is added, because the
			// table rejects DBNull in them.
			Columns.Add(EDITION_ID_FIELD, typeof(int)
				).AllowDBNull = false;

			Columns.Add(COUNTRY_CODE_FIELD, typeof(string)
				).AllowDBNull = false;

			Columns.Add(NAME_FIELD, typeof(string)
				).AllowDBNull = false;

			Columns.Add(NAME_EN_FIELD, typeof(string));
			Columns.Add(INT_NAME_FIELD, typeof(string));
			Columns.Add(INT_FULL_NAME_FIELD, typeof(string));
			Columns.Add(INT_FULL_NAME_SEARCH_FIELD, typeof(string));

			Columns.Add(TYPE_FIELD, typeof(string));

			Columns.Add(FROM_TIME_FIELD, typeof(string));
			// The month and day columns are bytes, and the date code unboxes them with (byte)
			// casts, so the columns a holiday's type uses must hold values, since unboxing DBNull
			// throws.
			Columns.Add(MONTH_FIELD, typeof(byte));
			Columns.Add(DAY_FIELD, typeof(byte));
			Columns.Add(DAY_COUNT_FIELD, typeof(byte));
			Columns.Add(RELATIVE_TO_FIELD, typeof(string));
			Columns.Add(DAYS_TO_ADD_FIELD, typeof(short));

			Columns.Add(TO_MONTH_FIELD, typeof(byte));
			Columns.Add(TO_DAY_FIELD, typeof(byte));
			Columns.Add(DAY_OF_WEEK_FIELD, typeof(byte));
			Columns.Add(MOVE_TO_WORKDAY_FIELD, typeof(bool));

			Columns.Add(PAY_MODE_FIELD, typeof(string));
			// SORT_DATE holds "MM-dd" text for the current year, so an ordinal string sort gives
			// calendar order.
			Columns.Add(SORT_DATE_FIELD, typeof(string));
			Columns.Add(EDITION_START_DATE_FIELD, typeof(DateTime));
			Columns.Add(EDITION_END_DATE_FIELD, typeof(DateTime));
		}
		//---------------------------------------------------------------------------
		#endregion buildTable

		#region UpdateIntTexts
		//---------------------------------------------------------------------------
		public void UpdateIntTexts(string countryCode)
		{
			foreach (DataRow row in Rows)
			{
				// Deleted rows are skipped because their current values can no longer be read or
				// written.
				if (row.RowState != DataRowState.Deleted)
				{
					UpdateIntTexts(row, countryCode);
				}
			}
		}

		//---------------------------------------------------------------------------
		public static void UpdateIntTexts(DataRow holidayRow, string countryCode)
		{
			// extract the holiday country name
			string holidayCountryCode = DataHelper.ToString(holidayRow[COUNTRY_CODE_FIELD]);

			// sets the names according to the holiday/running cultures
			string intName, intFullName;
			// When the holiday belongs to the running country the native name is used, otherwise
			// the English name, or the native name when the English name is null.
			if (holidayCountryCode == countryCode)
			{
				// country cultures - use the basic fields
				intName = (string)holidayRow[NAME_FIELD];
				// With country code "XX" and name "N", the full name becomes "XX : N"; a null code
				// leaves just "N".
				intFullName = string.Format("{0}{1}",
					(holidayCountryCode != null) ? holidayCountryCode + " : " : string.Empty,
					intName);
			}
			else
			{
				// not the country culture - use the english name
				intName = (holidayRow[NAME_EN_FIELD] as string) ?? (string)holidayRow[NAME_FIELD];
				intFullName = string.Format("{0}{1}",
					(holidayCountryCode != null) ? holidayCountryCode + " : " : string.Empty,
					intName);
			}

			// save to the table
			holidayRow[INT_NAME_FIELD] = intName;
			holidayRow[INT_FULL_NAME_FIELD] = intFullName;
			// The search column is derived from the full name, so it must be written after
			// INT_FULL_NAME is known.
			holidayRow[INT_FULL_NAME_SEARCH_FIELD] = CommonFunctions.NoNationalChars(intFullName);

			// finally update the sort date
			DateTime thisYearHolidayDate = GetThisYearHolidayDate(holidayRow);
			// A holiday falling on 5 March this year gets the sort date "03-05".
			holidayRow[SORT_DATE_FIELD] = string.Format("{0:00}-{1:00}",
				thisYearHolidayDate.Month, thisYearHolidayDate.Day);
		}
		#endregion Update Translated Texts

		#region GetThisYearHolidayDate
		//---------------------------------------------------------------------------
		private static DateTime GetThisYearHolidayDate(DataRow holidayRow)
		{
			// Any type other than Fixed or Period falls through to the Easter-based branch, and
			// every branch uses DateTime.Today's year.
			HolidayType holidayType = GetHolidayType(holidayRow);
			if (holidayType == HolidayType.Fixed)
			{
				// fixed date
				DateTime now = DateTime.Today;
				// A day past the end of the month this year, such as the 29th of February in a
				// non-leap year, is moved to the last day of that month.
				return new DateTime(now.Year,
					(byte)holidayRow[MONTH_FIELD],
					Math.Min((byte)holidayRow[DAY_FIELD], DateTime.DaysInMonth(now.Year, (byte)holidayRow[MONTH_FIELD])));
			}
			else if (holidayType == HolidayType.Period)
			{
				// periodic holiday
				int dayOfWeek = (byte)holidayRow[DAY_OF_WEEK_FIELD];
				// Both ends of the window are built in the current year, so the from and to month
				// and day must form valid dates in that year.
				DateTime fromDate = new DateTime(DateTime.Today.Year,
					(byte)holidayRow[MONTH_FIELD],
					(byte)holidayRow[DAY_FIELD]);
				DateTime toDate = new DateTime(DateTime.Today.Year,
					(byte)holidayRow[TO_MONTH_FIELD],
					(byte)holidayRow[TO_DAY_FIELD]);

				DateTime result;
				// The window and the DAY_OF_WEEK number go to CommonFunctions.FindPeriodicDate,
				// whose result is used only when it reports success.
				if (CommonFunctions.FindPeriodicDate(fromDate, toDate, dayOfWeek, out result))
				{
					return result;
				}
				else
				{
					// in case of error - return the end date
					return toDate;
				}
			}
			else
			{
				// relative holiday
				DateTime easterSunday = CommonFunctions.GetEasterSunday(DateTime.Today.Year);
				// A missing DAYS_TO_ADD counts as 0; a value of -2 gives the date two days before
				// the one GetEasterSunday returns.
				short daysToAdd = DataHelper.ToShort(holidayRow[DAYS_TO_ADD_FIELD], 0);
				return easterSunday.AddDays(daysToAdd);
			}
		}
		#endregion GetThisYearHolidayDate

		#region GetHolidayDateDesc
		//---------------------------------------------------------------------------
		public static string GetHolidayDateDesc(DataRow holidayRow)
		{
			// The text built here is for display only, and desc stays null if none of the three
			// branches matches.
			HolidayType holidayType = GetHolidayType(holidayRow);
			string desc = null;

			// DAY_COUNT is read for every type, so it must hold a value, since unboxing DBNull to
			// byte throws.
			byte dayCount = (byte)holidayRow[DAY_COUNT_FIELD];

			if (holidayType == HolidayType.Fixed)
			{
				byte month = (byte)holidayRow[MONTH_FIELD];
				byte day = (byte)holidayRow[DAY_FIELD];
				desc = CommonFunctions.GetLocalLongMonthDayString(month, day);
			}
			else if (holidayType == HolidayType.Relative)
			{
				HolidayRelType holidayRelTo = GetHolidayRelType(holidayRow);
				short daysToAdd = DataHelper.ToShort(holidayRow[DAYS_TO_ADD_FIELD], 0);

				// The RelativeTo enum name is passed through CommonFunctions.Translate to get its
				// display text.
				string holidayRelToDesc = CommonFunctions.Translate(holidayRelTo.ToString(), null);
				if (daysToAdd == 0)
				{
					desc = holidayRelToDesc;
				}
				else
				{
					// A days-to-add of -3 gives "<text> - 3" and +49 gives "<text> + 49"; the sign
					// is written separately from Math.Abs.
					desc = string.Format("{0} {1} {2}", holidayRelToDesc, (daysToAdd > 0) ? "+" : "-", Math.Abs(daysToAdd));
				}
			}
			else if (holidayType == HolidayType.Period)
			{
				byte dayOfWeek = (byte)holidayRow[DAY_OF_WEEK_FIELD];
				byte month = (byte)holidayRow[MONTH_FIELD];
				byte day = (byte)holidayRow[DAY_FIELD];
				byte toMonth = (byte)holidayRow[TO_MONTH_FIELD];
				byte toDay = (byte)holidayRow[TO_DAY_FIELD];

				string dayOfWeekDesc = CommonFunctions.GetAbrWeekDayName(dayOfWeek);
				string fromMonthDayDesc = CommonFunctions.GetLocalMonthDayString(month, day);
				string toMonthDayDesc = CommonFunctions.GetLocalMonthDayString(toMonth, toDay);

				// The result reads "<weekday> [<from> .. <to>]", using the short weekday name and
				// local month-day strings.
				desc = string.Format("{0} [{1} .. {2}]", dayOfWeekDesc, fromMonthDayDesc, toMonthDayDesc);
			}

			if (dayCount == 1)
			{
				return desc;
			}
			else
			{
				// A count of 3 appends " (3 <word>)", where the word is the DaysDesc resource text
				// in lower case.
				return string.Format("{0} ({1} {2})", desc, dayCount, Resources.GetString("DaysDesc").ToLower());
			}
		}
		#endregion GetHolidayDateDesc


		#region GetHolidayType & Co
		//---------------------------------------------------------------------------
		public static HolidayType GetHolidayType(DataRow holidayRow)
		{
			// Fixed is passed to DataHelper.ToEnum as the fallback value.
			return (HolidayType)DataHelper.ToEnum(
				holidayRow[TYPE_FIELD], typeof(HolidayType),
				HolidayType.Fixed);
		}

		//---------------------------------------------------------------------------
		public static HolidayRelType GetHolidayRelType(DataRow holidayRow)
		{
			// Easter is passed to DataHelper.ToEnum as the fallback value.
			return (HolidayRelType)DataHelper.ToEnum(
				holidayRow[RELATIVE_TO_FIELD], typeof(HolidayRelType),
				HolidayRelType.Easter);
		}
		#endregion Get Types

		#region CopyEdition
		//---------------------------------------------------------------------------
		public void CopyEdition(int copyEditionID, int editionID)
		{
			// The target edition's rows are marked deleted first, so the copy replaces its
			// contents instead of adding to them.
			DataRow[] destRows = Select(
				string.Format("{0} = {1}",
				EDITION_ID_FIELD, editionID));
			foreach (DataRow destRow in destRows)
			{
				destRow.Delete();
			}

			DataRow[] sourceRows = Select(
				string.Format("{0} = {1}",
				EDITION_ID_FIELD, copyEditionID));
			foreach (DataRow sourceRow in sourceRows)
			{
				DataRow newRow = NewRow();
				// The loop starts at 1 to skip ID (column 0), so each copy gets a fresh
				// auto-increment key. It copies every other column, the edition dates included.
				for (int i = 1; i < sourceRow.ItemArray.Length; i++)
				{
					newRow[i] = sourceRow[i];
				}
				// The copied EDITION_ID is overwritten so that the new row belongs to the target
				// edition.
				newRow[EDITION_ID_FIELD] = editionID;
				Rows.Add(newRow);
			}
		}
		//---------------------------------------------------------------------------
		#endregion CopyEdition

		#region Selectors
		//---------------------------------------------------------------------------
		public DataRow[] GetCountryRows(string countryCode)
		{
			// The code is compared as a quoted string literal in the Select filter expression.
			return Select(string.Format("{0} = '{1}'", COUNTRY_CODE_FIELD, countryCode));
		}

		//---------------------------------------------------------------------------
		public DataRow[] GetEditionRows(int editionID)
		{
			// EDITION_ID is an int column, so the ID is compared unquoted.
			return Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
		}
		//---------------------------------------------------------------------------
		#endregion Selectors

		#region UpdateEditionIDs
		//---------------------------------------------------------------------------
		public void UpdateHolidayEditionIDs(System.Collections.Hashtable newHolidayEditionTable)
		{
			// The map and the EDITION_ID column name are handed to DataHelper.ReplaceIDs, which
			// rewrites the edition references.
			DataHelper.ReplaceIDs(this, newHolidayEditionTable, Holidays.EDITION_ID_FIELD);
		}
		//---------------------------------------------------------------------------
		#endregion UpdateEditionIDs

		#region UpdateEditionDates
		//---------------------------------------------------------------------------
		public void UpdateEditionDates(HolidayEditions editions, bool acceptChanges)
		{
			foreach (DataRow row in Rows)
			{
				if (row.RowState != DataRowState.Deleted)
				{
					UpdateEditionDates(row, editions, acceptChanges);
				}
			}
		}

		//---------------------------------------------------------------------------
		public static void UpdateEditionDates(DataRow holidayRow, HolidayEditions editions, bool acceptChanges)
		{
			// The state is captured before any write, so AcceptChanges runs only for rows that had
			// no pending edits. Earlier user edits therefore stay pending.
			bool unchanged = holidayRow.RowState == DataRowState.Unchanged;
			int editionID = (int)holidayRow[EDITION_ID_FIELD];
			// Rows.Find looks the edition up by the HolidayEditions primary key; a holiday whose
			// edition is not found is left unchanged.
			DataRow editionRow = editions.Rows.Find(editionID);
			if (editionRow != null)
			{
				// Comparing first means that values which already match are not assigned again.
				if (!object.Equals(holidayRow[EDITION_START_DATE_FIELD], editionRow["START_DATE"]))
				{
					holidayRow[EDITION_START_DATE_FIELD] = editionRow["START_DATE"];
				}
				if (!object.Equals(holidayRow[EDITION_END_DATE_FIELD], editionRow["END_DATE"]))
				{
					holidayRow[EDITION_END_DATE_FIELD] = editionRow["END_DATE"];
				}

				if (unchanged)
				{
					if (acceptChanges)
					{
						// Accepting here makes the copied dates count as stored values, not as
						// edits to save.
						holidayRow.AcceptChanges();
					}
				}
			}
		}

		//---------------------------------------------------------------------------
		public static DatePeriod GetEditionDatePeriod(DataRow holidayRow)
		{
			// This reads the current version; deleted rows only have an Original version, so for
			// them use the overload with DataRowVersion.Original.
			return GetEditionDatePeriod(holidayRow, DataRowVersion.Current);
		}

		//---------------------------------------------------------------------------
		public static DatePeriod GetEditionDatePeriod(DataRow holidayRow, DataRowVersion rowVersion)
		{
			// A missing start becomes DateTime.MinValue and a missing end DateTime.MaxValue, so an
			// undated edition gives an open-ended period.
			DateTime startDate = DataHelper.ToDateTime(holidayRow[EDITION_START_DATE_FIELD, rowVersion], DateTime.MinValue);
			DateTime endDate = DataHelper.ToDateTime(holidayRow[EDITION_END_DATE_FIELD, rowVersion], DateTime.MaxValue);
			return new DatePeriod(startDate, endDate);
		}
		//---------------------------------------------------------------------------
		#endregion UpdateEditionDates

		#region DeleteEdition
		//---------------------------------------------------------------------------
		public void DeleteEdition(int editionID)
		{
			DataRow[] rows = Select(string.Format("{0} = {1}", EDITION_ID_FIELD, editionID));
			foreach (DataRow row in rows)
			{
				// Delete removes rows in the Added state at once; other rows stay marked Deleted
				// until changes are accepted.
				row.Delete();
			}
		}
		//---------------------------------------------------------------------------
		#endregion DeleteEdition

		#region Export Import
		//---------------------------------------------------------------------------
		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
		{
			// Only the user-entered columns are written, in a fixed order that LoadFromXml reads
			// back. ID, EDITION_ID, the INT_* columns and SORT_DATE are left out.
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			DataHelper.WriteXmlString(row, COUNTRY_CODE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, NAME_EN_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, TYPE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FROM_TIME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlByte(row, MONTH_FIELD, ref xmlWriter);
			DataHelper.WriteXmlByte(row, DAY_FIELD, ref xmlWriter);
			DataHelper.WriteXmlByte(row, DAY_COUNT_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, RELATIVE_TO_FIELD, ref xmlWriter);
			DataHelper.WriteXmlShort(row, DAYS_TO_ADD_FIELD, ref xmlWriter);
			DataHelper.WriteXmlByte(row, TO_MONTH_FIELD, ref xmlWriter);
			DataHelper.WriteXmlByte(row, TO_DAY_FIELD, ref xmlWriter);
			DataHelper.WriteXmlByte(row, DAY_OF_WEEK_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, MOVE_TO_WORKDAY_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, PAY_MODE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, EDITION_START_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, EDITION_END_DATE_FIELD, ref xmlWriter);

			xmlWriter.WriteEndElement();
		}

		//---------------------------------------------------------------------------
		public void LoadFromXml(XmlNode node, int editionID)
		{
			DataRow row = NewRow();
			// The edition comes from the caller, not from the XML, so imported rows can join any
			// edition.
			row[EDITION_ID_FIELD] = editionID;

			DataHelper.ReadXmlString(node, COUNTRY_CODE_FIELD, ref row);
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, NAME_EN_FIELD, ref row);
			DataHelper.ReadXmlString(node, TYPE_FIELD, ref row);
			DataHelper.ReadXmlString(node, FROM_TIME_FIELD, ref row);
			DataHelper.ReadXmlByte(node, MONTH_FIELD, ref row);
			DataHelper.ReadXmlByte(node, DAY_FIELD, ref row);
			DataHelper.ReadXmlByte(node, DAY_COUNT_FIELD, ref row);
			DataHelper.ReadXmlString(node, RELATIVE_TO_FIELD, ref row);
			DataHelper.ReadXmlShort(node, DAYS_TO_ADD_FIELD, ref row);
			DataHelper.ReadXmlByte(node, TO_MONTH_FIELD, ref row);
			DataHelper.ReadXmlByte(node, TO_DAY_FIELD, ref row);
			DataHelper.ReadXmlByte(node, DAY_OF_WEEK_FIELD, ref row);
			DataHelper.ReadXmlBool(node, MOVE_TO_WORKDAY_FIELD, ref row);
			DataHelper.ReadXmlString(node, PAY_MODE_FIELD, ref row);
			DataHelper.ReadXmlDate(node, EDITION_START_DATE_FIELD, ref row);
			DataHelper.ReadXmlDate(node, EDITION_END_DATE_FIELD, ref row);

			// This runs after all fields are read, because it needs the country, names, type and
			// date fields. It runs before Rows.Add so the derived columns are set when the row is
			// added.
			UpdateIntTexts(row, CommonFunctions.GetRunningCultureCountryCode());

			Rows.Add(row);
		}
		//---------------------------------------------------------------------------
		#endregion Export Import

		public static HolidayPayModes GetHolidayPayMode(DataRow holidayRow)
		{
			// NormalOnly is passed to DataHelper.ToEnum as the fallback value.
			return (HolidayPayModes)DataHelper.ToEnum(
				holidayRow[PAY_MODE_FIELD], typeof(HolidayPayModes),
				HolidayPayModes.NormalOnly);
		}
	}
}
