/*
 * Keeps per-day pay export rows for employees in an in-memory DataTable keyed by an
 * auto-incremented RESULT_ID, and ties them to separate ExportResultDetails tables through that
 * ID. Rows are made by AddNewRow or by copying, where a copy keeps the target table's own new ID.
 * They are found by date, employee or department filters and removed together with their detail
 * rows. AddCorrections compares a database version of a result with a previous version. Only when
 * something differs does it add a correction row and detail rows, each holding previous minus
 * database values, to diff tables.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Holds the export results for an employee such as salary number, department number, payed keys etc. 
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class ExportResults : DataTable
	{
		#region Constant
		public const string TABLE_NAME      = "EXPORT_RESULTS";

		public const string RESULT_ID_FIELD          = "RESULT_ID";
		public const string EMPLOYEE_ID_FIELD        = "EMPLOYEE_ID";
		public const string EMPLOYEE_NAME_FIELD      = "EMPLOYEE_NAME";
		public const string SALARY_NR_FIELD          = "SALARY_NR";
		public const string COUNTRY_CODE_FIELD       = "COUNTRY_CODE";
		public const string DEP_ID_FIELD             = "DEP_ID";
		public const string DEP_EXPORT_ID_FIELD      = "DEP_EXPORT_ID";
		public const string DEP_NAME_FIELD		     = "DEP_NAME";
		public const string SALARY_PERIOD_FIELD      = "SALARY_PERIOD";
		public const string DATE_FIELD               = "DATE";
		public const string IS_HOLIDAY_FIELD         = "IS_HOLIDAY";
		public const string AGREED_FIELD             = "AGREED";
		public const string AGREED_MINUTES_FIELD     = "AGREED_MINUTES";
		public const string PLANNED_FIELD            = "PLANNED";
		public const string PLANNED_MINUTES_FIELD    = "PLANNED_MINUTES";
		public const string REGISTERED_FIELD         = "REGISTERED";
		public const string REGISTERED_MINUTES_FIELD = "REGISTERED_MINUTES";
		public const string PAY_FOR_FIELD            = "PAY_FOR";
		public const string PAYED_FIELD        	     = "PAYED";
		public const string PAY_MINUTES_FIELD        = "PAY_MINUTES";
		public const string PAY_SUM_FIELD            = "PAY_SUM";
		public const string STAT_PAY_SUM_FIELD       = "STAT_PAY_SUM";
		public const string PAY_CURRENCY_FIELD       = "PAY_CURRENCY";
		public const string IS_CORRECTION_FIELD      = "IS_CORRECTION";
		public const string STATS_ONLY_FIELD         = "STATS_ONLY";
		public const string EXPORTED_DATE_FIELD      = "EXPORTED_DATE";
		public const string EXPORTED_BY_FIELD        = "EXPORTED_BY";

		#endregion

		#region Private Functions

		/// <summary>
		/// Builds the Export Results Table with columns, primary key and default values.
		/// </summary>
		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn column;
			
			column = Columns.Add(RESULT_ID_FIELD, typeof(int));
			column.AllowDBNull = false;
			column.AutoIncrement = true;
			// IDs start at 1 and are handed out by NewRow; the primary key on this column makes
			// every RESULT_ID unique within the table.
			column.AutoIncrementSeed = 1L;
			PrimaryKey = new DataColumn[] {column};

			Columns.Add(EMPLOYEE_ID_FIELD, typeof(int));
			Columns.Add(EMPLOYEE_NAME_FIELD, typeof(string));
			Columns.Add(SALARY_NR_FIELD, typeof(string));
			Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
			Columns.Add(DEP_ID_FIELD, typeof(int));
			Columns.Add(DEP_EXPORT_ID_FIELD, typeof(string));
			Columns.Add(DEP_NAME_FIELD, typeof(string));
			Columns.Add(SALARY_PERIOD_FIELD, typeof(string));
			// Unspecified mode stores the DateTime as given, with no local or UTC conversion
			// applied when the table is serialized.
			Columns.Add(DATE_FIELD, typeof(DateTime)).DateTimeMode = System.Data.DataSetDateTime.Unspecified;
			Columns.Add(IS_CORRECTION_FIELD, typeof(bool));
			Columns.Add(IS_HOLIDAY_FIELD, typeof(bool));
			Columns.Add(AGREED_FIELD, typeof(string));
			Columns.Add(AGREED_MINUTES_FIELD, typeof(int));
			Columns.Add(PLANNED_FIELD, typeof(string));
			Columns.Add(PLANNED_MINUTES_FIELD, typeof(int));
			Columns.Add(REGISTERED_FIELD, typeof(string));
			Columns.Add(REGISTERED_MINUTES_FIELD, typeof(int));
			Columns.Add(PAY_FOR_FIELD, typeof(string));
			Columns.Add(PAYED_FIELD, typeof(string));
			Columns.Add(PAY_MINUTES_FIELD, typeof(int));
			Columns.Add(PAY_SUM_FIELD, typeof(double));
			Columns.Add(STAT_PAY_SUM_FIELD, typeof(double));
			Columns.Add(PAY_CURRENCY_FIELD, typeof(string));
			Columns.Add(STATS_ONLY_FIELD, typeof(bool));
			Columns.Add(EXPORTED_DATE_FIELD, typeof(DateTime)).DateTimeMode = System.Data.DataSetDateTime.Unspecified;
			Columns.Add(EXPORTED_BY_FIELD, typeof(string));
		}
		
		#endregion

		/// <summary>
		/// Constructor
		/// </summary>
		public ExportResults()
		{
			buildTable();
		}

		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable = new Hashtable();
			
			// DataViewRowState.Added returns only rows added since the last AcceptChanges, so rows
			// loaded and accepted earlier are left out; the unique primary key keeps Hashtable.Add
			// from meeting a duplicate.
			DataRow[] newRows = Select(null, null, DataViewRowState.Added);
			foreach (DataRow exportResultRow in newRows)
			{
				int exportResultID = (int) exportResultRow[RESULT_ID_FIELD];
				newRowTable.Add(exportResultID, exportResultRow);
			}

			return newRowTable;
		}

		/// <summary>
		/// Removes all rows for an employee.
		/// </summary>
		/// <param name="employeeID">The database ID of the employee.</param>
		public void RemoveRows(int employeeID, int departmentID, ref ExportResultDetails exportResultDetails, ref ExportResultDetails exportResultStatDetails)
		{
			// Both IDs are ints, so the filter needs no quoting, for example "EMPLOYEE_ID = 12 AND
			// DEP_ID = 3".
			DataRow[] employeeRows = Select(string.Format("{0} = {1} AND {2} = {3}", EMPLOYEE_ID_FIELD, employeeID, DEP_ID_FIELD, departmentID));

			removeRows(employeeRows, ref exportResultDetails, ref exportResultStatDetails);
		}

		/// <summary>
		/// Removes all rows for an employee.
		/// </summary>
		/// <param name="employeeID">The database ID of the employee.</param>
		public void RemoveRows(int employeeID, ref ExportResultDetails exportResultDetails, ref ExportResultDetails exportResultStatDetails)
		{
			DataRow[] employeeRows = Select(string.Format("{0} = {1}", EMPLOYEE_ID_FIELD, employeeID));

			removeRows(employeeRows, ref exportResultDetails, ref exportResultStatDetails);
		}

		private void removeRows(DataRow[] rows, ref ExportResultDetails exportResultDetails, ref ExportResultDetails exportResultStatDetails)
		{
			foreach (DataRow row in rows)
			{
				// The ID is read before the row is removed, because a removed row is detached and
				// the detail tables are matched on this ID.
				int exportResultID = (int) row[RESULT_ID_FIELD];

				// A null detail table is skipped, so callers can clean up only one of the two
				// detail tables.
				if (exportResultDetails != null)
				{
					exportResultDetails.RemoveRows(exportResultID);
				}
				if (exportResultStatDetails != null)
				{
					exportResultStatDetails.RemoveRows(exportResultID);
				}

				// Rows.Remove detaches the row outright rather than marking it Deleted, so it does
				// not show up later as a deleted change.
				this.Rows.Remove(row);
			}
		}

		/// <summary>
		/// Adds a row to the table.
		/// </summary>
		/// <returns>That row added (with values set).</returns>
		public DataRow AddNewRow(int employeeID, string employeeName, string salaryNr, string countryCode, int departmentID, string departmentExportID, string departmentName, string salaryPeriod, DateTime date, bool isHoliday)
		{
			// NewRow has already given the row its RESULT_ID; the pay, minute and correction
			// columns stay null until the caller fills them.
			DataRow row = this.NewRow();

			row[EMPLOYEE_ID_FIELD] = employeeID;
			row[EMPLOYEE_NAME_FIELD] = employeeName;
			row[SALARY_NR_FIELD] = salaryNr;
			row[COUNTRY_CODE_FIELD] = countryCode;
			row[DEP_ID_FIELD] = departmentID;
			row[DEP_EXPORT_ID_FIELD] = departmentExportID;
			row[DEP_NAME_FIELD] = departmentName;
			row[SALARY_PERIOD_FIELD] = salaryPeriod;
			row[DATE_FIELD] = date;
			row[IS_HOLIDAY_FIELD] = isHoliday;

			Rows.Add(row);

			return row;			
		}

		/// <summary>
		/// Copies and adds a row to the database.
		/// </summary>
		/// <param name="exportResultRow">The row to copy.</param>
		/// <returns>The new row copy.</returns>
		public DataRow AddRowCopy(DataRow exportResultRow)
		{
			DataRow newRow = NewRowCopy(exportResultRow);

			Rows.Add(newRow);

			return newRow;
		}

		/// <summary>
		/// Copies a row to the database.
		/// </summary>
		/// <param name="exportResultRow">The row to copy.</param>
		/// <returns>The new row copy.</returns>
		public DataRow NewRowCopy(DataRow exportResultRow)
		{
			DataRow newRow = this.NewRow();

			// Saves the fresh ID from NewRow before the ItemArray copy overwrites it. For example,
			// if the next ID is 7 and the source row has ID 3, the copy briefly holds 3 and is
			// then set back to 7. The source must have this table's column layout, and the copy is
			// not added to the table.
			int resultID = (int) newRow[RESULT_ID_FIELD];

			newRow.ItemArray = exportResultRow.ItemArray;

			newRow[RESULT_ID_FIELD] = resultID;

			return newRow;			
		}
		public DataRow FindRow(DateTime date)
		{
			// The quoted text is converted to a DateTime at midnight, so only rows whose DATE has
			// no time part match; with several matches the first returned row is used, and null
			// means none.
			DataRow[] rows = Select(
				string.Format(
					"{0} = '{1}'", 
					DATE_FIELD,
					date.ToString("yyyy-MM-dd"))
				);

			if (rows.Length > 0)
			{
				return rows[0];
			}
			else
			{
				return null;
			}
		}

		public DataRow FindRow(int employeeID, DateTime date)
		{
			DataRow[] rows = Select(
				string.Format(
					"{0} = {1} AND {2} = '{3}'", 
					EMPLOYEE_ID_FIELD,
					employeeID,
					DATE_FIELD,
					date.ToString("yyyy-MM-dd"))
				);

			if (rows.Length > 0)
			{
				return rows[0];
			}
			else
			{
				return null;
			}
		}

		public DataRow[] FindRows(int employeeID, int departmentID)
		{
			return Select(string.Format("{0} = {1} AND {2} = {3}", EMPLOYEE_ID_FIELD, employeeID, DEP_ID_FIELD, departmentID));
		}

		public static bool AddCorrections(
			DataRow exportResultsDBRow, 
			DataRow exportResultsPrevRow, 
			ExportResultDetails exportResultDetailsDB, 
			ExportResultDetails exportResultStatDetailsDB, 
			ExportResultDetails exportResultDetailsPrev, 
			ExportResultDetails exportResultStatDetailsPrev, 
			ref ExportResults exportResultsDiff, 
			ref ExportResultDetails exportResultDetailsDiff, 
			ref ExportResultDetails exportResultStatDetailsDiff,
			out int exportResultDiffID)
		{
			// The correction row copies the previous row, so it keeps the previous row's employee,
			// department and date. NewRowCopy consumes a new ID from exportResultsDiff even when
			// the row is later not added.
			bool hasCorrection = false;

			// Create a new correction row copy
			DataRow exportResultsDiffRow = exportResultsDiff.NewRowCopy(exportResultsPrevRow);
			exportResultDiffID = (int) exportResultsDiffRow[RESULT_ID_FIELD];

			exportResultsDiffRow[IS_CORRECTION_FIELD] = true;
			// Calculate paykey pay without rounding, for to avoid incorrect corrections.
			int payMinutesDB = DataHelper.ToInt(exportResultsDBRow[PAY_MINUTES_FIELD], 0);
			double paySumDB = DataHelper.ToDouble(exportResultsDBRow[PAY_SUM_FIELD], 0);
			double statPaySumDB = DataHelper.ToDouble(exportResultsDBRow[STAT_PAY_SUM_FIELD], 0);
			int payMinutesPrev = DataHelper.ToInt(exportResultsPrevRow[PAY_MINUTES_FIELD], 0);
			// Only the previous sums are rounded to 4 decimals before comparing. For example, a
			// previous 100.123456 becomes 100.1235 and equals a database 100.1235, so that pair is
			// no change; against a database 90 the diff is 10.1235.
			double paySumPrev = Math.Round(DataHelper.ToDouble(exportResultsPrevRow[PAY_SUM_FIELD], 0), 4);
			double statPaySumPrev = Math.Round(DataHelper.ToDouble(exportResultsPrevRow[STAT_PAY_SUM_FIELD], 0), 4);
			exportResultsDiffRow[PAY_SUM_FIELD] = Math.Round(paySumPrev - paySumDB, 4);
			exportResultsDiffRow[STAT_PAY_SUM_FIELD] = Math.Round(statPaySumPrev - statPaySumDB, 4);

			// PAY_MINUTES takes part in the comparison but is not rewritten, so the correction row
			// keeps the previous row's minutes. The two |= steps below always run their calls, so
			// detail corrections are built even when the header already differs.
			hasCorrection = 
				payMinutesDB != payMinutesPrev || paySumDB != paySumPrev || statPaySumDB != statPaySumPrev;

			// Row details
			hasCorrection |= addExportResultDetailCorrections(
				exportResultsDBRow, 
				exportResultsPrevRow, 
				exportResultDetailsDB,
				exportResultDetailsPrev,
				exportResultDiffID,
				ref exportResultDetailsDiff);

			// Stat row details
			hasCorrection |= addExportResultDetailCorrections(
				exportResultsDBRow, 
				exportResultsPrevRow, 
				exportResultStatDetailsDB,
				exportResultStatDetailsPrev,
				exportResultDiffID,
				ref exportResultStatDetailsDiff);

			// Detail correction rows are added only when the helper returns true, and the header
			// is added whenever either helper returns true, so every added detail row points at a
			// header that is also in exportResultsDiff.
			if (hasCorrection)
			{
				exportResultsDiff.Rows.Add(exportResultsDiffRow);
			}

			return hasCorrection;
		}

		/// <summary>
		/// Adds and calculates corrections in exportResultDetailsDiff for two DataRows in exportResultDetails.
		/// </summary>
		private static bool addExportResultDetailCorrections(
			DataRow exportResultsDBRow, 
			DataRow exportResultsPrevRow, 
			ExportResultDetails exportResultDetailsDB, 
			ExportResultDetails exportResultDetailsPrev, 
			int exportResultDiffID, 
			ref ExportResultDetails exportResultDetailsDiff)
		{
			bool hasCorrection = false;
			// The database and previous detail sets are read by their own RESULT_IDs, and each
			// correction row is then re-pointed at exportResultDiffID.
			int exportResultDBID = (int) exportResultsDBRow[RESULT_ID_FIELD];
			DataRow[] exportResultDetailRowsDB = exportResultDetailsDB.FindRows(exportResultDBID);
			int exportResultPrevID = (int) exportResultsPrevRow[RESULT_ID_FIELD];
			DataRow[] exportResultDetailRowsPrev = exportResultDetailsPrev.FindRows(exportResultPrevID);

			// Hashtable containing ids for all previous detail rows that were found 
			// in the database.
			Hashtable foundDetailRows = new Hashtable();

			// Compare each row in the database with the rows in the previous
			// version. If some fields have changed, add a row in the diff table
			// containing the difference. If a row in the database was not present
			// in the previous version, add a row containing the negation of the row.
			foreach (DataRow exportResultDetailRowDB in exportResultDetailRowsDB)
			{
				// Find the previous row corresponding to the DB row.
				// The exportResultDetailRowsDB and exportResultDetailRowsPrev are not
				// guaranteed to be in the same order, and thus we must search
				// for them explicitly.
				string accountDesc = DataHelper.ToString(exportResultDetailRowDB["ACCOUNT_DESC"]);

				// Rows are paired by ACCOUNT_DESC. If two database detail rows share a
				// description, both find the same previous row and the Hashtable.Add below throws
				// on the repeated ID.
				DataRow exportResultDetailRowPrev = exportResultDetailsPrev.FindRow(exportResultPrevID, accountDesc);

				if (exportResultDetailRowPrev != null)
				{
					// Corresponding row was found
					int exportResultDetailRowPrevID = (int) exportResultDetailRowPrev["RESULT_DETAIL_ID"];
					foundDetailRows.Add(exportResultDetailRowPrevID, null);

					// Calculate correction values
					int dBMinutes = DataHelper.ToInt(exportResultDetailRowDB["MINUTES"], 0);
					double dBPaySum = DataHelper.ToDouble(exportResultDetailRowDB[PAY_SUM_FIELD], 0);

					int prevMinutes = DataHelper.ToInt(exportResultDetailRowPrev["MINUTES"], 0);
					double prevPaySum = Math.Round(DataHelper.ToDouble(exportResultDetailRowPrev[PAY_SUM_FIELD], 0), 4);

					// As with the header, only the previous sum is rounded before this comparison;
					// an unchanged pair adds no correction row.
					if (dBMinutes != prevMinutes || dBPaySum != prevPaySum)
					{
						DataRow correctionRow = exportResultDetailsDiff.AddRowCopy(exportResultDetailRowPrev);
						correctionRow[RESULT_ID_FIELD] = exportResultDiffID;

						// Corrections are always previous minus database, for example 90 previous
						// minutes against 60 in the database gives 30.
						int diffMinutes = prevMinutes - dBMinutes;

						correctionRow["MINUTES"] = diffMinutes;
						correctionRow[PAY_SUM_FIELD] = Math.Round(prevPaySum - dBPaySum, 4);

						// A null interval on either side leaves the interval copied from the
						// previous row unchanged.
						if (exportResultDetailRowDB["INTERVAL"] != System.DBNull.Value &&
							exportResultDetailRowPrev["INTERVAL"] != System.DBNull.Value)
						{
							// Short "h:mm" forms are subtracted as time spans. For example, "2:30"
							// previous against "1:45" in the database gives 0:45; a zero or
							// negative difference clears the interval.
							if (isTimeSpanString((string) exportResultDetailRowDB["INTERVAL"]) &&
								isTimeSpanString((string) exportResultDetailRowPrev["INTERVAL"]))
							{
								TimeSpan timeSpanPrev = DataHelper.ToTime(exportResultDetailRowPrev["INTERVAL"], TimeSpan.Zero);
								TimeSpan timeSpanDB = DataHelper.ToTime(exportResultDetailRowDB["INTERVAL"], TimeSpan.Zero);

								TimeSpan timeSpanDiff = timeSpanPrev - timeSpanDB;
								
								if (timeSpanDiff > TimeSpan.Zero)
								{
									correctionRow["INTERVAL"] = CommonFunctions.GetTimeText(timeSpanDiff);
								}
								else
								{
									correctionRow["INTERVAL"] = System.DBNull.Value;
								}
							}
							else
							{
								// Other texts are read as pay-period strings; the previous text
								// goes into tscDB and the database text into tscPrev.
								TimeStringCol tscDB = TimeStringCol.FromPayPeriodString((string) exportResultDetailRowPrev["INTERVAL"], true);
								TimeStringCol tscPrev = TimeStringCol.FromPayPeriodString((string) exportResultDetailRowDB["INTERVAL"], true);

								TimeStringCol.RemoveIntersections(ref tscDB, ref tscPrev);

								tscDB.Eat(ref tscPrev);

								TimeStringCol timeStringCol;								
								// Takes tscDB if it still has length after RemoveIntersections and
								// Eat, otherwise tscPrev; the result is written after the minute
								// difference, or the interval is cleared if both are empty.
								timeStringCol = (tscDB.Length > TimeSpan.Zero) ? tscDB : tscPrev;

								if (timeStringCol.Length > TimeSpan.Zero)
								{
									correctionRow["INTERVAL"] = string.Format("{0} ({1})", CommonFunctions.GetTimeText(diffMinutes), timeStringCol.ToString());
								}
								else
								{
									correctionRow["INTERVAL"] = System.DBNull.Value;
								}
							}
						}

						hasCorrection = true;
					}
				}
				else
				{
					// Row not present in previous
					DataRow correctionRow = exportResultDetailsDiff.AddRowCopy(exportResultDetailRowDB);
					correctionRow[RESULT_ID_FIELD] = exportResultDiffID;
					// A database row with no previous partner is cancelled by negating it. The
					// (int) and (double) casts require MINUTES and PAY_SUM to be non-null.
					correctionRow["MINUTES"] = -(int) exportResultDetailRowDB["MINUTES"];
					correctionRow[PAY_SUM_FIELD] = -(double) exportResultDetailRowDB[PAY_SUM_FIELD];

					if (exportResultDetailRowDB["INTERVAL"] != System.DBNull.Value)
					{
						string intervalMins = (string) exportResultDetailRowDB["INTERVAL"];

						// Toggle the sign
						if (intervalMins.StartsWith("-"))
						{
							// The sign is toggled as text, so "-0:15" becomes "0:15" and "1:30"
							// becomes "-1:30".
							intervalMins = intervalMins.Substring(1);
						}
						else
						{
							intervalMins = "-" + intervalMins;
						}

						correctionRow["INTERVAL"] = intervalMins;
					}
					hasCorrection = true;
				}
			}

			// Add corrections for all previous rows not present in the database
			foreach (DataRow exportRowDetailPrevRow in exportResultDetailRowsPrev)
			{
				// Previous rows never matched by any database row are copied unchanged, with
				// positive values, since previous minus an absent database row is the previous
				// value.
				if (!foundDetailRows.ContainsKey(exportRowDetailPrevRow["RESULT_DETAIL_ID"]))
				{
					DataRow correctionRow = exportResultDetailsDiff.AddRowCopy(exportRowDetailPrevRow);
					correctionRow[RESULT_ID_FIELD] = exportResultDiffID;
					hasCorrection = true;
				}
			}

			return hasCorrection;
		}

		private static bool isTimeSpanString(string timeSpanString)
		{
			// Only texts under six characters with a colon count. "12:30" qualifies, but "123:45"
			// has six characters and goes the pay-period way.
			return timeSpanString.Length < 6 && timeSpanString.Contains(":");
		}

		public static bool IsCorrectionRow(DataRow exportResultRow)
		{
			// A null IS_CORRECTION counts as false, so rows made by AddNewRow are not corrections.
			return DataHelper.ToBool(exportResultRow[IS_CORRECTION_FIELD], false);
		}

		public System.Collections.Generic.ICollection<int> GetEmployeeIDList()
		{
			System.Collections.Generic.IDictionary<int, object> employeeIDTable = new System.Collections.Generic.Dictionary<int, object>();

			foreach (DataRow exportResultRow in Rows)
			{
				int employeeID = (int) exportResultRow[EMPLOYEE_ID_FIELD];

				// Keeps one entry per employee however many day rows that employee has; the keys
				// come back in the dictionary's own order, not sorted.
				if (!employeeIDTable.ContainsKey(employeeID))
				{
					employeeIDTable.Add(employeeID, null);
				}
			}

			return employeeIDTable.Keys;
		}

		/// <summary>
		/// Gets a Hashtable navigating Export Result rows using the employee ID.
		/// </summary>
		/// <returns>The Hashtable</returns>
		public Hashtable GetEmployeeRowTable()
		{
			Hashtable employeeRowTable = new Hashtable();
			foreach (DataRow exportResultRow in Rows)
			{
				int employeeID = (int) exportResultRow[EMPLOYEE_ID_FIELD];

				// Only the first row met for each employee is kept, so this maps an employee to
				// one of its rows, not to all of them.
				if (!employeeRowTable.ContainsKey(employeeID))
				{
					employeeRowTable.Add(employeeID, exportResultRow);
				}
			}

			return employeeRowTable;
		}
	}
}
