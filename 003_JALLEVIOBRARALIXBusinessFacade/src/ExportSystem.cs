/*
 * Saves calculated export results for a salary period to the database and turns stored results
 * into flat-text or XML export files. UpdateExportResults runs in one transaction: it deletes the
 * old rows for the same employee/department pairs and period, then inserts the results and their
 * detail rows. BuildAsciiFile walks the results sorted by department, employee and correction
 * flag, and writes one header record per employee/department change and one record per detail row.
 * Totals are computed once per employee/department/account and cached in a table passed by
 * reference. Employee address and bank account lookups are cached for the last employee read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using DataAccess=JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class ExportSystem
	{
		/// <summary>
		/// Progress bound and counter used by data_RowUpdated; UpdateExportResults sets both before
		/// any rows are written.
		/// </summary>
		int maxProgress = 0;
		int progress = 0;

		DataAccess.ExportResultData data;
		DataAccess.ExportResultDetailData detailData;
		EmployeeSystem employeeSystem;

		/// <summary>
		/// Single-entry caches for employee lookups; an ID of -1 means nothing has been loaded yet,
		/// so the first lookup always queries.
		/// </summary>
		DataRow readEmployeeAddress = null;
		string readEmployeeBankAccount = null;
		int readAddressEmployeeID = -1;
		int readBankAccountEmployeeID = -1;

		/// <summary>
		/// Built-in total-sum layout, built on first use by generateTotalSumExportFileData and
		/// reused by later calls on the same instance.
		/// </summary>
		ExportFiles totalSumFiles = null;
		ExportFileDetails totalSumFileDetails = null;

		/// <summary>
		/// Progress events are wired only when updateProgress is true, so the data-access objects
		/// report rows only to a listener that asked for them.
		/// </summary>
		public ExportSystem (bool updateProgress)
		{
			data = new DataAccess.ExportResultData(updateProgress);
			detailData = new DataAccess.ExportResultDetailData(updateProgress);

			if(updateProgress)
			{
				data.RowUpdated += new DataAccess.RowUpdatedEvent(data_RowUpdated);
				detailData.RowUpdated += new DataAccess.RowUpdatedEvent(data_RowUpdated);
			}
		}

		/// <summary>
		/// Reports one step per updated row; once progress passes maxProgress, further row events
		/// are ignored.
		/// </summary>
		private void data_RowUpdated(object sender, DataRow updatedRow)
		{
			if(progress <= maxProgress)
				StatusSender.ProgressUpdate(maxProgress, progress ++);
		}

		/// <summary>
		/// Replaces the stored results for every employee/department pair in results within one
		/// transaction. On any exception the transaction is rolled back and the exception rethrown.
		/// The connection is always closed and the progress display cleared.
		/// </summary>
		public void UpdateExportResults(int departmentID, ExportResults results, ExportResultDetails resultDetails, ExportResultDetails resultStatDetails, DataRow salaryPeriod, bool saveStatsOnly)
		{
			SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
			connection.Open();

			SqlTransaction transaction = connection.BeginTransaction();

			// One progress step per result row and per detail row. Stat detail rows are not
			// counted.
			this.maxProgress = results.Rows.Count + resultDetails.Rows.Count;
			this.progress = 1;

			try
			{
				// Old rows are deleted before the insert and inside the same transaction, so a
				// failed insert also restores the deleted rows.
				DeleteOldData(results, salaryPeriod, transaction);

				// AcceptChanges followed by MarkAllRowsAsAdded puts every row into the Added
				// state, so the updates below insert all rows whatever state they were loaded in.
				results.AcceptChanges();
				resultDetails.AcceptChanges();
				resultStatDetails.AcceptChanges();

				DataHelper.MarkAllRowsAsAdded(results);
				DataHelper.MarkAllRowsAsAdded(resultDetails);
				DataHelper.MarkAllRowsAsAdded(resultStatDetails);

				// Read from results before they are written; after the write, both detail sets
				// pass it to UpdateResultIDs, so detail rows are updated only after their parent
				// results are saved.
				Hashtable resultIDTable = results.GetNewRowTable();
				
				foreach(DataRow nextExportResultRow in results.Rows)
				{
					 nextExportResultRow["STATS_ONLY"] = saveStatsOnly;
				}

				data.UpdateExportResults(results, transaction, true);

				resultDetails.UpdateResultIDs(resultIDTable);
				resultStatDetails.UpdateResultIDs(resultIDTable);

				// With saveStatsOnly the ordinary detail rows are not saved, while stat details
				// are always saved.
				if(!saveStatsOnly)
				{
					detailData.UpdateExportResultDetails(resultDetails, transaction, true);
				}

				detailData.UpdateExportResultStatDetails(resultStatDetails, transaction, true);

				transaction.Commit();

				// A department ID of -1 logs the export against each employee in results instead
				// of against a department. The log is written only after the commit succeeds.
				if(departmentID != -1)
					LogSystem.AddToMemLog("Results", LogActionType.Exported, "Departments", departmentID);
				else
				{
					Hashtable ids = results.GetEmployeeRowTable();
					LogSystem.AddToMemLog("Results", LogActionType.Exported, "Employees", ids);
				}

  			}
			catch(Exception ex)
			{
				transaction.Rollback();
				throw ex;
			}
			finally
			{
				connection.Close();
				StatusSender.ClearProgress();
			}
		}

		/// <summary>
		/// Builds a comma-separated list of distinct "employeeID departmentID" pairs. For example,
		/// rows (5,2), (5,2) and (7,3) give "5 2,7 3". All old results for those pairs in the given
		/// salary period are then deleted.
		/// </summary>
		protected void DeleteOldData(ExportResults results, DataRow salaryPeriod, SqlTransaction transaction)
		{
			StringBuilder employeeIDDepIDArray = new StringBuilder();
			Hashtable employeeIDDepIDTable = new Hashtable();

			foreach(DataRow nextExportResultRow in results.Rows)
			{
				int employeeID = (int)nextExportResultRow["EMPLOYEE_ID"];
				int departmentID = (int)nextExportResultRow["DEP_ID"];

				string valueStr = string.Format("{0} {1}", employeeID, departmentID);

				// The hashtable only tracks which pairs are already listed, so a pair that repeats
				// across correction rows is added once.
				if(!employeeIDDepIDTable.ContainsKey(valueStr))  {

					if(employeeIDDepIDArray.Length > 0)
						employeeIDDepIDArray.Append(",");

					employeeIDDepIDArray.Append(valueStr);

					employeeIDDepIDTable.Add(valueStr, null);
				}
			}
			
			DateTime salaryPeriodStartDate = (DateTime)salaryPeriod["START_DATE"];
			DateTime salaryPeriodEndDate = (DateTime)salaryPeriod["END_DATE"];
			string salaryPeriodName = (string)salaryPeriod["FULL_NAME_INT"];
			data.DeleteExportResultsMultiple( employeeIDDepIDArray.ToString(), salaryPeriodStartDate, salaryPeriodEndDate, 
                                              salaryPeriodName, transaction);
		}

		public ExportResults GetExportResults(int employeeID, DateTime startDate, DateTime endDate, bool includeCorrections, bool includeStatsOnly)
		{
			return data.GetExportResults(employeeID, startDate, endDate, includeCorrections, includeStatsOnly);
		}
		
		public ExportResultDetails GetExportResultDetails(int employeeID, DateTime startDate, DateTime endDate, bool includeCorrections)
		{
			return detailData.GetExportResultDetails(employeeID, startDate, endDate, includeCorrections);
		}
		
		public ExportResultDetails GetExportResultStatDetails(int employeeID, DateTime startDate, DateTime endDate, bool includeCorrections)
		{
			return detailData.GetExportResultStatDetails(employeeID, startDate, endDate, includeCorrections);
		}
		
		public Hashtable GetExportedEmployees(string salaryPeriodName)
		{
			return data.GetExportedEmployees(salaryPeriodName);
		}

		public Hashtable GetExportedEmployeesDeps(string salaryPeriodName)
		{
			return data.GetExportedEmployeesDeps(salaryPeriodName);
		}
		
		/// <summary>
		/// Joins the enumerated employee IDs with ", " (for example 4, 9 and 12 give "4, 9, 12")
		/// and fetches their export dates in one query. The enumerator is reset first, so an
		/// enumerator that was already used is read from the start. An empty enumerator yields an
		/// empty list string.
		/// </summary>
		public IDictionary<int, Hashtable> GetExportedEmployeeListDates(IEnumerator employeeIDEnum, DateTime startDate, DateTime endDate)
		{
			StringBuilder employeeIDList = new StringBuilder();

			employeeIDEnum.Reset();

			while(employeeIDEnum.MoveNext())
			{
				// Each element must be a boxed int; any other type makes the cast throw.
				int employeeID = (int)employeeIDEnum.Current;

				if(employeeIDList.Length>0)
					employeeIDList.AppendFormat(", {0}", employeeID);
				else
					employeeIDList.Append(employeeID);
			}

			return data.GetExportedEmployeeDatesMultipleEmpl(employeeIDList.ToString(), startDate, endDate);
		}

		public Hashtable GetExportedEmployeeDates(int employeeID, DateTime startDate, DateTime endDate)
		{
			return data.GetExportedEmployeeDates(employeeID, startDate, endDate);
		}

		public bool CheckEmployeeDatesExported(int employeeID, DateTime startDate, DateTime endDate)
		{
			return data.CheckEmployeeDatesExported(employeeID, startDate, endDate);
		}

		/// <summary>
		/// Unlocks export results for the listed employees in batches, keeping each ID list at a
		/// little over 3900 characters at most. It logs per employee when departmentID is -1, and
		/// otherwise logs once for the department.
		/// </summary>
		public void UnlockEmployeeListExportResults(int departmentID, IList<EmployeeRecord> employeeList, DateTime startDate, DateTime endDate)
		{
			StringBuilder employeeIDList = new StringBuilder();

			foreach(EmployeeRecord employeeRecord in employeeList)
			{
				if(employeeIDList.Length > 0)
					employeeIDList.Append(",");

				employeeIDList.Append(employeeRecord.EmployeeID);

				// Flushes the batch once it passes 3900 characters. The new builder starts empty,
				// so the next ID gets no leading comma.
				if(employeeIDList.Length > 3900)
				{
					data.UnlockExportResultsMultipleEmployees(employeeIDList.ToString(), startDate, endDate);
					employeeIDList = new StringBuilder();
				}

				if(departmentID == -1)
					LogSystem.AddToMemLog("Results", LogActionType.Unlocked, "Employees", employeeRecord.EmployeeID);
			}

			if(departmentID != -1)
				LogSystem.AddToMemLog("Results", LogActionType.Unlocked, "Departments", departmentID);

			// Sends the last partial batch. An empty employee list sends nothing.
			if(employeeIDList.Length > 0)
			{
				data.UnlockExportResultsMultipleEmployees(employeeIDList.ToString(), startDate, endDate);
			}
		}

		/// <summary>
		/// Builds the export file text. An exportFileID of -1 selects the built-in total-sum
		/// layout, which replaces the passed exportFiles and exportFileDetails. asciiDisplayText is
		/// the file text with an extra line break after each record, or the file text itself for
		/// XML.
		/// </summary>
		public string BuildAsciiFile(int exportFileID, ExportFiles exportFiles, 
			ExportFileDetails exportFileDetails, ExportResults results, ExportResultDetails resultDetails, 
            out string asciiDisplayText, out bool isXmlFileFormat, out string xmlRootTag )
		{
			if(exportFileID == -1)
			{
				generateTotalSumExportFileData(out exportFiles, out exportFileDetails);
			}

			DataRow exportFileRow = exportFiles.Rows.Find(exportFileID);
			isXmlFileFormat = ExportFiles.IsXMLFileFormat(exportFileRow);

            string fieldRecordSep = DataHelper.ToString( exportFileRow[ "RECORD_SEPARATOR" ] );

            string fieldRecordLineSep = DataHelper.ToString( exportFileRow[ "RECORD_LINE_SEPARATOR" ] );

			// The total-sum layout always includes detail rows without an export account ID; other
			// layouts take this setting from the file row.
			bool addEmptyExportAccountIDRecs = exportFileID != -1  ?  ExportFiles.ShouldAddEmptyExportAccountIDRecs(exportFileRow)   :   true;
			bool addColumnNames = ExportFiles.ShouldAddColumnNames(exportFileRow);

			// Layout rows flagged as header define the per-employee header record, and the other
			// rows define the per-detail record.
			DataRow[] headerExportFileDetailRows = exportFileDetails.GetFileRows(exportFileID, true);
			DataRow[] detailExportFileDetailRows = exportFileDetails.GetFileRows(exportFileID, false);

			StringBuilder asciiFileStr = new StringBuilder();
			StringBuilder asciiDisplayStr = isXmlFileFormat  ?  null  :  new StringBuilder();

			int lastEmployeeID = -1;
			int lastDepartmentID = -1;

			Hashtable sumTable = new Hashtable();

            int tagLevel = 0;

			if(isXmlFileFormat)
			{
                xmlRootTag = DataHelper.ToString(exportFileRow["XML_ROOT_TAG"]);
                appendXMlTag(exportFileRow["XML_ROOT_TAG"], ref asciiFileStr, false, ref tagLevel, true);
                appendXMlTag(exportFileRow["XML_RECORDS_TAG"], ref asciiFileStr, false, ref tagLevel, true);
			}
            else {
                xmlRootTag = null;
			}

			if(addColumnNames)
			{
				// Column names come from each detail layout row's XML_TAG value. An empty result
				// adds no line.
				string columnNamesRecord = generateAsciiColumnNameRecord(detailExportFileDetailRows, fieldRecordSep);
				
				if(columnNamesRecord.Length > 0)
					appendRecordString(columnNamesRecord, fieldRecordLineSep, ref asciiFileStr, ref asciiDisplayStr);
			}

			DataView sortedResults = new DataView(results);
			// Sorting groups all rows of one employee in one department together, which the header
			// check below depends on. Rows are ordered by the IS_CORRECTION column within each
			// employee.
			sortedResults.Sort = string.Format("{0}, {1}, {2}", "DEP_NAME", "EMPLOYEE_NAME", "IS_CORRECTION");

			foreach(DataRowView nextResultRowView in sortedResults)
			{
				DataRow nextResultRow = nextResultRowView.Row;

				// Snapshot of the XML text before this result's tags are opened, used to remove
				// those tags if the result writes no record.
				string parentStr = isXmlFileFormat ? asciiFileStr.ToString() : null; 
				bool mainRecordWritten = false;

				if(isXmlFileFormat)
				{
					appendXMlTag(exportFileRow["XML_RECORD_TAG"], ref asciiFileStr, false, ref tagLevel, true);
				}

                int employeeID = (int)nextResultRow[ "EMPLOYEE_ID" ];
                int departmentID = (int)nextResultRow[ "DEP_ID" ];
                int exportResultID = (int)nextResultRow[ "RESULT_ID" ];

                DataRow[] nextExportResultDetailRows = resultDetails.FindRows(exportResultID);

                if(headerExportFileDetailRows.Length > 0) 
				{
                    // A header is written only when the employee/department pair differs from the
                    // previous row's, so it appears once per group in the sorted order.
                    if(lastEmployeeID != employeeID || lastDepartmentID != departmentID)
                    {
						string headerRecord;

                        // The header fields are generated one level deeper when a header tag is
                        // configured, because that tag is opened around them only after they are
                        // generated.
                        if(isXmlFileFormat)
							headerRecord = generateXmlRecord(headerExportFileDetailRows, nextResultRow, null, results, resultDetails, tagLevel + (exportFileRow["XML_HEADER_TAG"] != DBNull.Value ? 1 : 0), ref sumTable);
						else
							headerRecord = generateAsciiRecord(headerExportFileDetailRows, fieldRecordSep, nextResultRow, null, results, resultDetails, ref sumTable);

						if(headerRecord.Length > 0)
						{
							if(isXmlFileFormat)
								appendXMlTag(exportFileRow["XML_HEADER_TAG"], ref asciiFileStr, false, ref tagLevel, true);

							appendRecordString(headerRecord, fieldRecordLineSep, ref asciiFileStr, ref asciiDisplayStr);
							mainRecordWritten = true;

							if(isXmlFileFormat)
								appendXMlTag(exportFileRow["XML_HEADER_TAG"], ref asciiFileStr, true, ref tagLevel, true);
						}

                        lastEmployeeID = employeeID;
                        lastDepartmentID = departmentID;
                    }
				}

				if(isXmlFileFormat)
					appendXMlTag(exportFileRow["XML_DETAILS_TAG"], ref asciiFileStr, false, ref tagLevel, true);

				foreach(DataRow nextExportResultDetailRow in nextExportResultDetailRows)
				{					
                    // Detail rows without an export account ID are skipped unless the layout asks
                    // to keep them.
                    if ( addEmptyExportAccountIDRecs || nextExportResultDetailRow["EXPORT_ACCOUNT_ID"] != DBNull.Value ) {
					
						// Once a total for this employee/department/account key has been computed,
						// later detail rows with the same key are skipped, so each total is
						// written once. The key is added only when the layout includes an
						// HOURS_TOTAL or SUM_TOTAL field. Without those fields no rows are
						// skipped.
						if(!isInSumTable(sumTable, nextResultRow, nextExportResultDetailRow))
						{
							string detailRecord;

							if(isXmlFileFormat)
								detailRecord = generateXmlRecord(detailExportFileDetailRows, nextResultRow, nextExportResultDetailRow, results, resultDetails, tagLevel + 1, ref sumTable);
							else
								detailRecord = generateAsciiRecord(detailExportFileDetailRows, fieldRecordSep, nextResultRow, nextExportResultDetailRow, results, resultDetails, ref sumTable);

							if(detailRecord.Length > 0)
							{
								if(isXmlFileFormat)
									appendXMlTag(exportFileRow["XML_DETAIL_TAG"], ref asciiFileStr, false, ref tagLevel, true);

								appendRecordString(detailRecord, fieldRecordLineSep, ref asciiFileStr, ref asciiDisplayStr);
								mainRecordWritten = true;

								if(isXmlFileFormat)
									appendXMlTag(exportFileRow["XML_DETAIL_TAG"], ref asciiFileStr, true, ref tagLevel, true);
							}
						}
					}
				}

				if(isXmlFileFormat)
				{
					if(mainRecordWritten)
					{
						appendXMlTag(exportFileRow["XML_DETAILS_TAG"], ref asciiFileStr, true, ref tagLevel, true);
						appendXMlTag(exportFileRow["XML_RECORD_TAG"], ref asciiFileStr, true, ref tagLevel, true);
					}
					else if(parentStr != null)
					{
						tagLevel -= 2;
						asciiFileStr = new StringBuilder(parentStr);
					}
				}
			}

			if(isXmlFileFormat)
			{
				appendXMlTag(exportFileRow["XML_RECORDS_TAG"], ref asciiFileStr, true, ref tagLevel, true);
				appendXMlTag(exportFileRow["XML_ROOT_TAG"], ref asciiFileStr, true, ref tagLevel, true);
			}

			// For XML no separate display text is built, so the display text is the file text.
			asciiDisplayText = asciiDisplayStr == null ? asciiFileStr.ToString() : asciiDisplayStr.ToString();

			return asciiFileStr.ToString();
		}

		/// <summary>
		/// Appends the record and its line separator to the file text. When display text is kept,
		/// it gets the same text plus an extra line break unless the separator is "/n", so each
		/// record is on its own line there.
		/// </summary>
		private void appendRecordString(string record, string fieldRecordLineSep, ref StringBuilder fileString, ref StringBuilder displayString)
		{
			fileString.Append(record);
			appendRecordLineSep(fieldRecordLineSep, ref fileString);
						
			if(displayString != null)
			{
				displayString.Append(record);
				appendRecordLineSep(fieldRecordLineSep, ref displayString);

				if(fieldRecordLineSep != "/n")
					displayString.AppendLine();
			}
		}

		/// <summary>
		/// The separator "/n" is written as a real line break, and any other value is written
		/// literally. A null separator or still-empty text adds nothing.
		/// </summary>
		private void appendRecordLineSep(string fieldRecordLineSep, ref StringBuilder fileString)
		{
			if(fieldRecordLineSep != null && fileString.Length > 0)
			{
				if(fieldRecordLineSep == "/n")
					fileString.AppendLine();
				else
					fileString.Append(fieldRecordLineSep);
			}
		}

        /// <summary>
        /// Writes an indented opening or closing tag and tracks nesting in level. A DBNull tag name
        /// writes nothing and leaves level unchanged. Indentation is three spaces per level. For
        /// example, opening root at level 0 writes "&lt;root&gt;" and sets level 1; opening records
        /// then writes "   &lt;records&gt;" and sets level 2; closing records first drops to level
        /// 1, so "   &lt;/records&gt;" lines up with its opening tag.
        /// </summary>
        private void appendXMlTag(object value, ref StringBuilder sb, bool endTag, ref int level, bool newLine)
		{
			if(value != DBNull.Value)
			{
				if(endTag)
					level -= 1;

                string spaceString = level > 0 ? new string(' ', level * 3) : null;

				if(!endTag)
				{
					sb.AppendFormat("{0}<{1}>", spaceString, value);
					level += 1;
				}
				else
					sb.AppendFormat("{0}</{1}>", spaceString, value);

				if(newLine)
					sb.AppendLine();
			}
		}

		/// <summary>
		/// Builds the total-sum layout once and returns the cached tables. The header reads
		/// "EMPLOYEE_NAME, DEP_NAME:" and each detail reads the account description, then " [hours
		/// hours] = sum", with hours and sum formatted as "0.00".
		/// </summary>
		private void generateTotalSumExportFileData(out ExportFiles totalSumFiles, out ExportFileDetails totalSumFileDetails)
		{
			if(this.totalSumFiles == null)
			{
				this.totalSumFiles = new ExportFiles();
				this.totalSumFileDetails = new ExportFileDetails();

				this.totalSumFiles.Rows.Add ( new object[] { -1, "Total sum" } ); 

				this.totalSumFileDetails.AddNewFieldRow(true, -1, ExportFileDetailFields.EMPLOYEE_NAME);
                this.totalSumFileDetails.AddNewConstantRow(true, -1, ", ");
				this.totalSumFileDetails.AddNewFieldRow(true, -1, ExportFileDetailFields.DEP_NAME);
                this.totalSumFileDetails.AddNewConstantRow(true, -1, ":");

				this.totalSumFileDetails.AddNewConstantRow(false, -1, " ", 10);
				this.totalSumFileDetails.AddNewFieldRow(false, -1, ExportFileDetailFields.ACCOUNT_DESC);
				this.totalSumFileDetails.AddNewConstantRow(false, -1, " [");
				this.totalSumFileDetails.AddNewFieldRow(false, -1, ExportFileDetailFields.HOURS_TOTAL, "0.00");
                this.totalSumFileDetails.AddNewConstantRow(false, -1, " hours]");
                this.totalSumFileDetails.AddNewConstantRow(false, -1, " = ");
				this.totalSumFileDetails.AddNewFieldRow(false, -1, ExportFileDetailFields.SUM_TOTAL, "0.00");
			}

            // The out parameters share names with the fields; the this-qualified fields are the
            // cache, and these lines copy them out.
            totalSumFiles = this.totalSumFiles;
			totalSumFileDetails = this.totalSumFileDetails;
		}

        /// <summary>
        /// Expands placeholders in the file name format, without regard to case. The result is true
        /// only if no '&lt;' or '&gt;' is left, so an unknown placeholder, or a substituted value
        /// containing either character, gives false. Double quotes are removed from the result.
        /// </summary>
        public static bool BuildAsciiFileName(string fileNameFormat, DateTime periodEndDate, string periodName, string longerPeriodName, 
                                              string fullPeriodName, string departmentExportID, string departmentName, out string fileName) {

            fileName = fileNameFormat.Trim();

            // The short user form prefers the full name; the long form is "UserName (FullName)".
            // When no full name is set, both fall back to the user name.
            string shortUserString = Configuration.FullUserName != null ? Configuration.FullUserName : Configuration.UserName;
            string longUserString = Configuration.FullUserName != null ? string.Format("{0} ({1})", Configuration.UserName, Configuration.FullUserName) : Configuration.UserName;

            string shortMonthString = periodEndDate.ToString("MM");
            string shortYearString = periodEndDate.ToString("yyyy");

            string depString = string.Format("{0} ({1})", departmentExportID, departmentName);

            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<user>", Configuration.UserName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<u>", Configuration.UserName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<uu>", shortUserString);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<uuu>", longUserString);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<uuuu>", longUserString);

            // The "M " format with the space trimmed is the month without a leading zero: month 3
            // gives "3", while "<mm>" gives "03".
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<m>", periodEndDate.ToString("M ").Trim());
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<mm>", shortMonthString);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<month>", shortMonthString);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<mmm>", periodEndDate.ToString("MMM"));
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<mmmm>", periodEndDate.ToString("MMMM"));

            // The "y " format, trimmed, gives the year within its century without a leading zero;
            // "<yyyy>" and "<year>" give the four-digit year.
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<y>", periodEndDate.ToString("y ").Trim());
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<yy>", periodEndDate.ToString("yy"));
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<yyy>", periodEndDate.ToString("yyy"));
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<yyyy>", shortYearString);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<year>", shortYearString);

            // "<d>" uses the department export ID when there is one, and falls back to the
            // department name.
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<d>", departmentExportID != null ? departmentExportID : departmentName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<department#>", departmentExportID);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<dd>", departmentName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<department>", departmentName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<ddd>", depString);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<dddd>", depString);

            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<period>", periodName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<p>", periodName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<pp>", longerPeriodName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<ppp>", fullPeriodName);
            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "<pppp>", fullPeriodName);

            fileName = CommonFunctions.StringReplaceIgnoreCasing(fileName, "\"", string.Empty);

            return !fileName.Contains("<") && !fileName.Contains(">");
        }

        /// <summary>
        /// Joins the formatted values of the layout rows into one flat record. Constant rows
        /// contribute their PARAMETER text, and field rows contribute their value from the result
        /// or detail row. The separator goes only between fields: three fields with ";" give
        /// "a;b;c", and a null or empty separator concatenates them.
        /// </summary>
        string generateAsciiRecord(DataRow[] exportFileDetailRows, string fieldRecordSep, DataRow resultRow,
			DataRow resultDetailRow, ExportResults results, ExportResultDetails resultDetails, ref Hashtable sumTable)
		{
			StringBuilder builder = new StringBuilder();

			for(int i = 0; i < exportFileDetailRows.Length; i++)
			{
				DataRow exportFileDetailRow = exportFileDetailRows[i];

				object fieldValue;

                if(ExportFileDetails.GetDetailType(exportFileDetailRow) == ExportFileDetailTypes.CONST)
                {
                    fieldValue = DataHelper.ToString(exportFileDetailRow["PARAMETER"]);
                }
                else
			    {
                    ExportFileDetailFields detailField = ExportFileDetails.GetDetailField(exportFileDetailRow);
				    fieldValue = getDetailFieldValue(detailField, resultRow, resultDetailRow, results, resultDetails, ref sumTable);
                }

				string valueString = ExportFileDetails.FormatValue(fieldValue, exportFileDetailRow);
				builder.Append(valueString);

				if(fieldRecordSep != null && fieldRecordSep.Length > 0 && i < exportFileDetailRows.Length-1)
					builder.Append(fieldRecordSep);
			}

			return builder.ToString();
		}

		/// <summary>
		/// Builds the column-name line from each layout row's XML_TAG, using the same separator
		/// rule as generateAsciiRecord.
		/// </summary>
		string generateAsciiColumnNameRecord(DataRow[] exportFileDetailRows, string fieldRecordSep)
		{
			StringBuilder builder = new StringBuilder();

			for(int i = 0; i < exportFileDetailRows.Length; i++)
			{
				DataRow exportFileDetailRow = exportFileDetailRows[i];

                string valueString = DataHelper.ToString(exportFileDetailRow["XML_TAG"]);
				builder.Append(valueString);

				if(fieldRecordSep != null && fieldRecordSep.Length > 0 && i < exportFileDetailRows.Length-1)
					builder.Append(fieldRecordSep);
			}

			return builder.ToString();
		}

        /// <summary>
        /// Writes each layout field as one indented "&lt;tag&gt;value&lt;/tag&gt;" line. Values are
        /// XML-escaped with SecurityElement.Escape.
        /// </summary>
        string generateXmlRecord(DataRow[] exportFileDetailRows, DataRow resultRow, DataRow resultDetailRow,
                                 ExportResults results, ExportResultDetails resultDetails, 
			int level, ref Hashtable sumTable)
		{
			StringBuilder builder = new StringBuilder();
			
			for(int i = 0; i < exportFileDetailRows.Length; i++)
			{
				DataRow exportFileDetailRow = exportFileDetailRows[i];

                string xmlTag = DataHelper.ToString(exportFileDetailRow["XML_TAG"]);

                object fieldValue;

                if(ExportFileDetails.GetDetailType(exportFileDetailRow) == ExportFileDetailTypes.CONST)
                {
                    fieldValue = DataHelper.ToString(exportFileDetailRow["PARAMETER"]);
                }
                else
                { 
				    ExportFileDetailFields detailField = ExportFileDetails.GetDetailField(exportFileDetailRow);
				    fieldValue = getDetailFieldValue(detailField, resultRow, resultDetailRow, results, resultDetails, ref sumTable);
                }

				string valueString = ExportFileDetails.FormatValue(fieldValue, exportFileDetailRow); 

                // A copy of level is passed because appendXMlTag increments it after an opening
                // tag, and the closing tag here is written inline.
                int tagLevel = level;
                appendXMlTag(xmlTag, ref builder, false, ref tagLevel, false); 
				builder.Append(System.Security.SecurityElement.Escape(valueString));
				builder.AppendFormat("</{0}>", xmlTag);
				builder.AppendLine();
			}

			return builder.ToString();
		}

        /// <summary>
        /// Maps a layout field to its value. Result-level fields read resultRow, and account fields
        /// read resultDetailRow. Totals, addresses and bank accounts go through cached lookups. A
        /// field not listed here throws ApplicationException.
        /// </summary>
        object getDetailFieldValue(ExportFileDetailFields field, DataRow resultRow, DataRow resultDetailRow, ExportResults results,
	                               ExportResultDetails resultDetails, ref Hashtable sumTable)
		{
			switch(field)
			{
				case ExportFileDetailFields.DEP_ID: 
					return resultRow["DEP_EXPORT_ID"];
				case ExportFileDetailFields.DEP_NAME: 
					return resultRow["DEP_NAME"];
				case ExportFileDetailFields.ACCOUNT_ID: 
					return resultDetailRow["ACCOUNT_ID"];
				case ExportFileDetailFields.EXPORT_ACCOUNT_ID: 
					return DataHelper.ToString(resultDetailRow["EXPORT_ACCOUNT_ID"]);
				case ExportFileDetailFields.ACCOUNT_DESC: 
					return DataHelper.ToString(resultDetailRow["ACCOUNT_DESC"]);
				case ExportFileDetailFields.PERIOD:
					// Takes the ten characters just before the last character of SALARY_PERIOD and
					// parses them as a date with the current culture. For a 30-character value
					// this is Substring(19, 10). Values shorter than 11 characters throw.
					string salaryPeriodStr = (string)resultRow["SALARY_PERIOD"];
					string salaryPeriodEndDateStr = salaryPeriodStr.Substring(salaryPeriodStr.Length - 11, 10);
					return DateTime.Parse(salaryPeriodEndDateStr);
				case ExportFileDetailFields.DATE: 
					return resultRow["DATE"];
				case ExportFileDetailFields.HOURS: 
					// Minutes are converted to hours, so 90 gives 1.5. A missing value counts as
					// 0.
					return DataHelper.ToInt(resultDetailRow["MINUTES"], 0) / 60.0;
				case ExportFileDetailFields.HOURLY_SATS: 
					return DataHelper.ToDouble(resultDetailRow["PAY_PER_HOUR"], 0);
				case ExportFileDetailFields.SUM: 
					return DataHelper.ToDouble(resultDetailRow["PAY_SUM"], 0);
				case ExportFileDetailFields.HOURS_TOTAL: 
					return getDetailFieldSumHours(resultRow, resultDetailRow, results, resultDetails, ref sumTable);
				case ExportFileDetailFields.SUM_TOTAL: 
					return getDetailFieldSumPay(resultRow, resultDetailRow, results, resultDetails, ref sumTable);
				case ExportFileDetailFields.EMPLOYEE_ID: 
					return resultRow["EMPLOYEE_ID"];
				case ExportFileDetailFields.EMPLOYEE_SALARY_NR: 
					return resultRow["SALARY_NR"];
				case ExportFileDetailFields.EMPLOYEE_NAME: 
					return resultRow["EMPLOYEE_NAME"];
				// All three address fields read the first stored address. With no address they
				// return null.
				case ExportFileDetailFields.EMPLOYEE_ADDRESS: 
                    { 
                       DataRow addressRow = getEmployeeAddress((int)resultRow["EMPLOYEE_ID"]);
                       return addressRow != null ? addressRow["STREET"] : null;
                    }
				case ExportFileDetailFields.EMPLOYEE_POST_NR: 
                    { 
                       DataRow addressRow = getEmployeeAddress((int)resultRow["EMPLOYEE_ID"]); 
                       return addressRow != null ? addressRow["ZIP"] : null;
                    }
				case ExportFileDetailFields.EMPLOYEE_CITY: 
                    { 
                       DataRow addressRow = getEmployeeAddress((int)resultRow["EMPLOYEE_ID"]);
                       return addressRow != null ? addressRow["CITY"] : null;
                    }
				case ExportFileDetailFields.EMPLOYEE_BANK_ACCOUNT_NR: 
					return getEmployeeBankAccount((int)resultRow["EMPLOYEE_ID"]);
				default: 
					throw new ApplicationException(string.Format("{0} field not implemented", field.ToString()));
			}
		}
		
		/// <summary>
		/// Returns the cached hour total for this row's employee/department/account key, computing
		/// it if needed.
		/// </summary>
		double getDetailFieldSumHours(DataRow resultRow, DataRow resultDetailRow, ExportResults results, 
			ExportResultDetails resultDetails, ref Hashtable sumTable)
		{
			double hourSum;
			double paySum;
			
			getDetailFieldSum(resultRow, resultDetailRow, results, resultDetails, ref sumTable, out hourSum, out paySum);

			return hourSum;
		}

		/// <summary>
		/// Returns the pay total for the same key. Whichever total field runs first computes and
		/// caches both values.
		/// </summary>
		double getDetailFieldSumPay(DataRow resultRow, DataRow resultDetailRow, ExportResults results, 
			ExportResultDetails resultDetails, ref Hashtable sumTable)
		{
			double hourSum;
			double paySum;
			
			getDetailFieldSum(resultRow, resultDetailRow, results, resultDetails, ref sumTable, out hourSum, out paySum);

			return paySum;
		}

		/// <summary>
		/// Totals minutes and pay over all result rows of the employee in this department and their
		/// detail rows matching the account. For example, 90 and 30 minutes with pay 100 and 50
		/// give 2.0 hours and 150. Each total is cached in sumTable as [hours, pay]. MINUTES must
		/// hold an int and PAY_SUM a double, or the casts throw.
		/// </summary>
		void getDetailFieldSum(DataRow resultRow, DataRow resultDetailRow, ExportResults results, 
			ExportResultDetails resultDetails, ref Hashtable sumTable, out double hourSum, out double paySum)
		{
			int employeeID = (int)resultRow["EMPLOYEE_ID"];
			int departmentID = (int)resultRow["DEP_ID"];
			int accountID = DataHelper.ToInt(resultDetailRow["ACCOUNT_ID"], -1);
			string exportAccountID = DataHelper.ToString(resultDetailRow["EXPORT_ACCOUNT_ID"]);
			string accountDesc = (string)resultDetailRow["ACCOUNT_DESC"];

			string sumKeyString = buildSumKey(employeeID, departmentID, accountID, exportAccountID, accountDesc);

			if(sumTable.ContainsKey(sumKeyString))
			{
				double[] arr = (double[])sumTable[sumKeyString];
				hourSum = arr[0];
				paySum = arr[1];
			}
			else
			{
				DataRow[] empRefMonthRows = results.FindRows(employeeID, departmentID);
				DataRow[] empAccountRows = resultDetails.FindRows(empRefMonthRows, accountID, exportAccountID, accountDesc);

				hourSum = 0;
				paySum = 0;

				foreach(DataRow accBalRow in empAccountRows)
				{
					hourSum += ((int)accBalRow["MINUTES"])/ 60.0;
					paySum += (double)accBalRow["PAY_SUM"];
				}

                sumTable.Add(sumKeyString, new double[] { hourSum, paySum });
			}
		}

		/// <summary>
		/// With an export account ID, rows are grouped by it alone (employee 5, department 2,
		/// "A100" gives "5_2_A100"). Otherwise account ID and description are used
		/// ("5_2_17_Overtime"). This must match the key used in getDetailFieldSum for the skip
		/// check to work.
		/// </summary>
		string buildSumKey(int employeeID, int departmentID, int accountID, string exportAccountID, string accountDesc)
		{
			if(exportAccountID != null)
				return string.Format("{0}_{1}_{2}", employeeID, departmentID, exportAccountID);
			else
				return string.Format("{0}_{1}_{2}_{3}", employeeID, departmentID, accountID, accountDesc);
		}

		/// <summary>
		/// Builds the same key as getDetailFieldSum from the two rows and checks whether that total
		/// is already cached.
		/// </summary>
		bool isInSumTable(Hashtable sumTable, DataRow resultRow, DataRow resultDetailRow)
		{
			int employeeID = (int)resultRow["EMPLOYEE_ID"];
			int departmentID = (int)resultRow["DEP_ID"];
			int accountID = DataHelper.ToInt(resultDetailRow["ACCOUNT_ID"], -1);
			string exportAccountID = DataHelper.ToString(resultDetailRow["EXPORT_ACCOUNT_ID"]);
			string accountDesc = (string)resultDetailRow["ACCOUNT_DESC"];

			return isInSumTable(sumTable, employeeID, departmentID, accountID, exportAccountID, accountDesc);
		}
		
		bool isInSumTable(Hashtable sumTable, int employeeID, int departmentID, int accountID, string exportAccountID, string accountDesc)
		{
			string sumKeyString = buildSumKey(employeeID, departmentID, accountID, exportAccountID, accountDesc);

			return sumTable.ContainsKey(sumKeyString);
		}

		/// <summary>
		/// Caches only the last employee's bank account. Because results are processed sorted by
		/// employee, repeated fields for one employee query once. The EmployeeSystem is created on
		/// first use and shared with getEmployeeAddress.
		/// </summary>
		string getEmployeeBankAccount(int employeeID)
		{
            if (readBankAccountEmployeeID != employeeID)
            {
                if (employeeSystem == null)
                    employeeSystem = new EmployeeSystem();

                readEmployeeBankAccount = DataHelper.ToString(employeeSystem.GetEmployeeGiro(employeeID));
                readBankAccountEmployeeID = employeeID;
            }

            return readEmployeeBankAccount;
		}

		/// <summary>
		/// Caches the last employee's first address row, or null when the employee has none, so a
		/// missing address is not queried again for the same employee.
		/// </summary>
		DataRow getEmployeeAddress(int employeeID)
		{
			if(readAddressEmployeeID != employeeID)
			{
				if(employeeSystem == null)
					employeeSystem = new EmployeeSystem();

				Addresses addresses = employeeSystem.GetEmployeeAddresses(employeeID);

				readAddressEmployeeID = employeeID;

				if(addresses.Rows.Count > 0)
					readEmployeeAddress = addresses.Rows[0];
				else
					readEmployeeAddress = null;
			}

			return readEmployeeAddress;
		}

    }
}
