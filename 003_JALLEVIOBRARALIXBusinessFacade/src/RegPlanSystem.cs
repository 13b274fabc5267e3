/*
 * Reads registrations and their edited details through two data-access objects, and merges them
 * into Plan grids. In those grids each row is keyed by employee and department, and each day from
 * StartDate to EndDate is a column named in yyyy-MM-dd form. The FillPayPlan overloads walk every
 * row and day and overwrite cells. Registrations are applied first and edited details second,
 * which is the order ReadFinalRegPlan uses. String helpers parse time strings into TimeStringCol
 * objects to clip registrations to a plan, adjust breaks and list TimeIssue differences between
 * registered and planned time. SaveTermRegistrations runs its backup insert and copy steps in one
 * SQL transaction.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using System.Data;
using System.Collections;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class RegPlanSystem
	{
		#region fields

		/// <summary>
		/// Registration data access, covering both the main queries and the backup (Bkp) variants.
		/// </summary>
		RegistrationData regData = new RegistrationData();
		/// <summary>
		/// Data access for registration details, which this class returns as plan changes.
		/// </summary>
		RegDetailData regDetailData = new RegDetailData();

		#endregion fields
		
		#region public methods

		public Registrations GetRegistrations(int employeeID, DateTime startDate, DateTime endDate)
		{
			return regData.GetRegistrations(employeeID, startDate, endDate);
		}

		public Registrations GetRegistrationsBkp(int employeeID, DateTime startDate, DateTime endDate)
		{
			return regData.GetRegistrationsBkp(employeeID, startDate, endDate);
		}

		/// <summary>
		/// Both overloads pass an enumerator over the employee rows to the data layer. They differ
		/// only in where the rows come from.
		/// </summary>
		public Registrations GetEmployeeListRegistrations(IList<DataRow> employeeList, DateTime startDate, DateTime endDate)
		{
			return regData.GetEmployeeListRegistrations(employeeList.GetEnumerator(), startDate, endDate);
		}

		public Registrations GetEmployeeListRegistrations(Employees employees, DateTime startDate, DateTime endDate)
		{
			return regData.GetEmployeeListRegistrations(employees.Rows.GetEnumerator(), startDate, endDate);
		}
		
		public Registrations GetEmployeeListRegistrationsBkp(IList<DataRow> employeeList, DateTime startDate, DateTime endDate)
		{
			return regData.GetEmployeeListRegistrationsBkp(employeeList.GetEnumerator(), startDate, endDate);
		}

		public Registrations GetEmployeeListRegistrationsBkp(Employees employees, DateTime startDate, DateTime endDate)
		{
			return regData.GetEmployeeListRegistrationsBkp(employees.Rows.GetEnumerator(), startDate, endDate);
		}
		
		public Registrations GetDepRegistrations(int departmentID, DateTime startDate, DateTime endDate)
		{
			return regData.GetDepRegistrations(departmentID, startDate, endDate);
		}

		public Registrations GetDepRegistrationsBkp(int departmentID, DateTime startDate, DateTime endDate)
		{
			return regData.GetDepRegistrationsBkp(departmentID, startDate, endDate);
		}
		
		/// <summary>
		/// Inserts the given registrations into the backup table. It then works out, per employee,
		/// the earliest and latest registration time, and copies that span back from the backup.
		/// Every step shares one transaction, so a failure rolls back the insert as well as the
		/// copies.
		/// </summary>
		public void SaveTermRegistrations(Registrations registrations)
		{
			// insert the registrations to backup table
			using(SqlConnection connection = new SqlConnection(Configuration.ConnectionString))
			{
				connection.Open();
				SqlTransaction transaction = connection.BeginTransaction();
				try
				{
					regData.InsertRegistrationsBKP(registrations, transaction);
					
					// Maps employee ID to the span of registration times seen. For example, rows
					// for one employee at day 3 08:00, day 1 09:00 and day 2 17:00 end up as day 1
					// 09:00 to day 3 08:00.
					IDictionary<int, DatePeriod> periods = new Dictionary<int,DatePeriod>();

					int employeeID;
					DateTime time;
					foreach(DataRow regRow in registrations.Rows)
					{
						employeeID = (int)regRow[Registrations.EMPLOYEE_ID_FIELD];
						time = (DateTime)regRow[Registrations.TIME_FIELD];

						if (periods.ContainsKey(employeeID))
						{
							DatePeriod period = periods[employeeID];

							if (period.StartDate > time)
								period.StartDate = time;

							if (period.EndDate < time)
								period.EndDate = time;

							// Writing the period back keeps the dictionary current even if
							// DatePeriod is a value type, where changing only the local copy would
							// be lost.
							periods[employeeID] = period;
						}
						else
						{
							periods.Add(employeeID, new DatePeriod(time, time));
						}
					}

					foreach(KeyValuePair<int, DatePeriod> pair in periods)
					{
						employeeID = pair.Key;
						DatePeriod period = pair.Value;

						// Each copy is bounded by that employee's first and last registration
						// time, not by whole days.
						regData.CopyRegistrationsFromBKP(employeeID, period.StartDate, period.EndDate, transaction);
					}

					// commit the transaction
					transaction.Commit();
				}
				catch (Exception exc)
				{
					// roll back the transaction
					transaction.Rollback();
					throw exc;
				}
				finally
				{
					// close the cnnection 
					connection.Close();
				}


			}
		}

		public void InsertRegistrationsBKP(Registrations registrations)
		{
			regData.InsertRegistrationsBKP(registrations);
		}

		public void CopyRegistrationsFromBKP(int employeeID, DateTime fromTime, DateTime toTime)
		{
			// No transaction is passed here, unlike the copy step inside SaveTermRegistrations.
			regData.CopyRegistrationsFromBKP(employeeID, fromTime, toTime, null);
		}
		
		public void UpdateRegistrations(Registrations registrations)
		{
			regData.UpdateRegistrations(registrations);
		}

		public void UpdateRegDetails(RegDetails regDetails)
		{
			regDetailData.UpdateRegDetails(regDetails);
		}

		/// <summary>
		/// These details are what the second FillPayPlan overload writes over registration values.
		/// </summary>
		public RegDetails GetRegPlanChanges(int employeeID, DateTime startDate, DateTime endDate)
		{
			return regDetailData.GetRegDetails(employeeID, startDate, endDate);
		}

		public RegDetails GetEmployeeListRegPlanChanges(IList<DataRow> employeeList, DateTime startDate, DateTime endDate)
		{
			return regDetailData.GetEmployeeListRegDetails(employeeList.GetEnumerator(), startDate, endDate);
		}

		public RegDetails GetEmployeeListRegPlanChanges(Employees employees, DateTime startDate, DateTime endDate)
		{
			return regDetailData.GetEmployeeListRegDetails(employees.Rows.GetEnumerator(), startDate, endDate);
		}

		public RegDetails GetDepRegPlanChanges(int departmentID, DateTime startDate, DateTime endDate)
		{
			return regDetailData.GetDepRegDetails(departmentID, startDate, endDate);
		}

		public void FillPayPlan(ref Plan plan, Registrations registrations)
		{
			// With a null table, wrong-registration cells are still filled but are not collected.
			Hashtable taggedCells = null;
			FillPayPlan(ref plan, registrations, ref taggedCells);
		}

		// adds the employee rows that appears in registrations but do not appear in the plan
		public void AddMissingRowsToPlan(ref Plan plan, Registrations registrations, RegDetails regPlanChanges, DateTime startDate, DateTime endDate)
		{
			// Adds a row only for an employee who already has a plan row under some other
			// department. Employees missing from the plan entirely are skipped, because there is
			// no row to copy their data from. The new row takes the registration's department and
			// the existing row's employee data, and is flagged as not coming from the agreement.
			int employeeID;
			int depID;
			DateTime date;

			// find employees rows in the registrations that are missing in the plan
			// then add rows for those employees
			foreach (DataRow regRow in registrations.Rows)
			{
				employeeID = (int)regRow[Registrations.EMPLOYEE_ID_FIELD];
				depID = (int)regRow[Registrations.DEP_ID_FIELD];
				// Only the date part is compared, so a registration at any time of day on endDate
				// still counts as inside the range.
				date = ((DateTime)regRow[Registrations.TIME_FIELD]).Date;
				
				// filter out registrations outside the start date
				// and end date
				if (date >= startDate && date <= endDate)
				{		
					DataRow planRow;

					// A row already exists for this employee and department, so there is nothing
					// to add.
					if (plan.FindRow(employeeID, depID, out planRow))
						continue;
					
					if (!plan.FindFirstEmployeeRow(employeeID, out planRow))
						continue;

					// employee row is missing in the plan, add it
					DataRow newPlanRow = plan.NewRow();
					newPlanRow[Plan.DEP_ID_FIELD] = depID;
					
					// copy the data from existing employee row
					Plan.FillWithEmployeeData(ref newPlanRow, planRow);

				
					newPlanRow[Plan.FROM_AGREEMENT_FIELD] = false;

					plan.Rows.Add(newPlanRow);
				}
			}

			// find employees rows in the regPlanChanges that are missing in the plan
			// then add rows for those employees
			foreach (DataRow row in regPlanChanges.Rows)
			{
				// Same rules as the loop above, so employee-department pairs that appear only in
				// edited details also get a plan row.
				employeeID = (int)row[RegDetails.EMPLOYEE_ID_FIELD];
				depID = (int)row[RegDetails.DEP_ID_FIELD];
				date = ((DateTime)row[RegDetails.REG_DATE_FIELD]).Date;
				
				// filter out registrations outside the start date
				// and end date
				if (date >= startDate && date <= endDate)
				{		
					DataRow planRow;

					if (plan.FindRow(employeeID, depID, out planRow))
						continue;
	
					if (!plan.FindFirstEmployeeRow(employeeID, out planRow))
						continue;

					// employee row is missing in the plan, add it
					DataRow newPlanRow = plan.NewRow();
					newPlanRow[Plan.DEP_ID_FIELD] = depID;
					
					// copy the data from existing employee row
					Plan.FillWithEmployeeData(ref newPlanRow, planRow);

					newPlanRow[Plan.FROM_AGREEMENT_FIELD] = false;

					plan.Rows.Add(newPlanRow);
				}
			}
		}

		public void FillPayPlan(ref Plan plan, Registrations registrations, 
			ref Hashtable wrongRegistrationCells)
		{
			// Every day cell is replaced by the registered value for its employee, department and
			// day. The old cell text, read as empty when null, is passed in for GetRegisteredValue
			// to use. When a result is flagged wrong and a table is given, a key built from
			// employee, department and column name is added. Hashtable.Add throws on a duplicate
			// key, so reusing one table over the same cells throws.
			int employeeID, depID;

			// go through the rows of the plan
			foreach(DataRow row in plan.Rows)
			{
				employeeID = (int)row[Plan.EMPLOYEE_ID_FIELD];
				depID = (int)row[Plan.DEP_ID_FIELD];

				// for each day of the plan search and fill in the corresponding registrations
				for(DateTime date = plan.StartDate; date <= plan.EndDate; date = date.AddDays(1))
				{
					string colName = date.ToString("yyyy-MM-dd");
					// Converts the current cell to text, with an empty string when it holds no
					// value.
					string oldTS = DataHelper.ToString(row[colName], string.Empty);
					bool isWrongRegistration;

					row[colName] = registrations.GetRegisteredValue(employeeID, depID, 
						date, oldTS, out isWrongRegistration);
					
					if (isWrongRegistration && wrongRegistrationCells != null)
					{
						string key = CommonFunctions.GetKey(employeeID, depID, colName);
						wrongRegistrationCells.Add(key, null);
					}
				}
			}
		}
		
		public void AdjustToPlanned(ref Plan plan, Plan workPlan, Plan regPlan)
		{
			// For each row, finds the matching rows in workPlan and regPlan by employee and
			// department, then sets each day cell to the overlap of planned work and registration.
			// Both plans need a row for every employee-department pair in plan, because the found
			// rows are indexed directly.
			int employeeID, depID;
			DateTime date;
			string colName;
			string regString, workString;
			DataRow workRow, regRow;

			// go through the rows of the plan
			foreach(DataRow row in plan.Rows)
			{
				employeeID = (int)row[Plan.EMPLOYEE_ID_FIELD];
				depID = (int)row[Plan.DEP_ID_FIELD];

				workPlan.FindRow(employeeID, depID, out workRow);
				regPlan.FindRow(employeeID, depID, out regRow);

				for (date = plan.StartDate; date <= plan.EndDate; date = date.AddDays(1))
				{
					colName = date.ToString("yyyy-MM-dd");
					workString = DataHelper.ToString(workRow[colName], string.Empty);
					regString = DataHelper.ToString(regRow[colName], string.Empty);

					row[colName] = AdjustToPlanned(workString, regString);
				}
			}
		}

		public string AdjustToPlanned(string planString, string regString)
		{
			// Strips breaks from the plan only, then returns the intersection of plan and
			// registration as a time string. The result is empty when the two do not intersect.
			TimeStringCol planTSCol = new TimeStringCol(planString);
			TimeStringCol regTSCol = new TimeStringCol(regString);

			planTSCol = TimeStringCol.RemoveBreaks(planTSCol);
			
			IList<string> resTSList;
				
			if (TimeStringCol.TimesIntersect(planTSCol, regTSCol, out resTSList))
				return TimeStringCol.FromTimeStringList(resTSList).ToString();
			
			return string.Empty;
		}

		public string AdjustToMoreIn(string planString, string regString)
		{
			// For each overlapping pair, the result keeps the registration's start and ends at the
			// earlier of the two ends, and carries the registration's breaks. Here regTS walks the
			// plan and planTS walks the registration. Example: plan 08:00-16:00 with registration
			// 07:30-17:00 gives 07:30-16:00. A registration span overlapping two plan spans yields
			// two result spans.
			TimeStringCol planCol = new TimeStringCol(planString);
			TimeStringCol regCol = new TimeStringCol(regString);

			IList<TimeString> resList = new List<TimeString>();

			foreach (TimeString regTS in planCol.TimeStrings)
			{
				foreach (TimeString planTS in regCol.TimeStrings)
				{
					if (regTS.Overlaps(planTS))
					{
						TimeString ts = new TimeString(planTS.StartTime, 
							CommonFunctions.TimeSpanMin(regTS.EndTime, planTS.EndTime));
						ts.Breaks = planTS.Breaks;
						resList.Add(ts);
					}
				}
			}

			return new TimeStringCol(resList).ToString();
		}

		public string AdjustToMoreOut(string planString, string regString)
		{
			// Mirror of AdjustToMoreIn: the result starts at the later of the two starts and keeps
			// the registration's end and breaks. Example: plan 08:00-16:00 with registration
			// 07:30-17:00 gives 08:00-17:00.
			TimeStringCol planCol = new TimeStringCol(planString);
			TimeStringCol regCol = new TimeStringCol(regString);

			IList<TimeString> resList = new List<TimeString>();

			foreach (TimeString regTS in planCol.TimeStrings)
			{
				foreach (TimeString planTS in regCol.TimeStrings)
				{
					if (regTS.Overlaps(planTS))
					{
						TimeString ts = new TimeString(CommonFunctions.TimeSpanMax(regTS.StartTime, 
							planTS.StartTime), planTS.EndTime);
						ts.Breaks = planTS.Breaks;
                        resList.Add(ts);
					}
				}
			}

			return new TimeStringCol(resList).ToString();
		}

		public string AdjustBreaks(string planString, string regString)
		{
			// Lengthens breaks in the registration until its total break length reaches the
			// plan's. If the plan's total is not longer, the registration string is returned
			// unchanged.
			TimeStringCol regCol = new TimeStringCol(regString);

			TimeStringCol planCol;

			// A zero plan string means there is no planned break to match. In that case the
			// registration itself, carrying the configured default break length, serves as the
			// plan.
			if (!CommonFunctions.IsZeroTimeString(planString))
			{
				planCol = new TimeStringCol(planString);
			}
			else
			{
				// create new planCol from regCol but with breaks
				planCol = regCol.GetClone();
				planCol.SetBreakLength(TimeSpan.FromMinutes(
					Configuration.Options.DefaultBreakLengthMin));
			}

			IList<TimeString> resColList = regCol.TimeStrings;

			if (planCol.BreakLength > regCol.BreakLength)
			{
				// Example: plan break 30 min and registration break 10 min leave 20 min missing.
				// An overlapping plan span with a 30 min break against a registration span with 10
				// min extends that span by min(20, 20) = 20, so nothing remains for the second
				// loop.
				TimeSpan missingBreakLength = planCol.BreakLength - regCol.BreakLength;

				// look for common registration strings
				// extend break with common length if not longer than break in registration
				foreach (TimeString planTS in planCol)
				{
					if (missingBreakLength <= TimeSpan.Zero)
						break;

					foreach (TimeString regTS in regCol)
					{
						if (missingBreakLength <= TimeSpan.Zero)
							break;

						if (planTS.Overlaps(regTS) && planTS.BreakTime > regTS.BreakTime)
						{
							TimeSpan extendTime = planTS.BreakTime - regTS.BreakTime;
							extendTime = CommonFunctions.TimeSpanMin(extendTime, missingBreakLength);

							// Capped at the span's own length, so a span can at most become all
							// break.
							if (extendTime >= regTS.Length)
								extendTime = regTS.Length;

							regTS.ExtendBreak(extendTime);
							missingBreakLength -= extendTime;
						}
					}
				}

				// look for remaining registration strings
				// extend breaks if the strings are not longer than the remaining break length
				foreach (TimeString regTS in resColList)
				{
					// Whatever is still missing is taken from the registration spans in order.
					// Example: 45 min missing with spans of 30 min and 4 h. The first span becomes
					// all break and 15 min remain, then the second span's break grows by 15 min.
					if (missingBreakLength <= TimeSpan.Zero)
						break;

					if (regTS.Length <= missingBreakLength)		// fully extend break
					{
						missingBreakLength -= regTS.Length;
						regTS.ExtendBreak(regTS.Length);
					}
					else										// partially extend break
					{
						regTS.ExtendBreak(missingBreakLength);
						missingBreakLength = TimeSpan.Zero;
					}
				}

				return new TimeStringCol(resColList).ToString();
			}

			return regString;
		}

		public string RemoveBreaks(string regString)
		{
			// Parses the string, drops every break and formats it back.
			TimeStringCol regCol = new TimeStringCol(regString);
			return TimeStringCol.RemoveBreaks(regCol).ToString();
		}

		public void FillPayPlan(ref Plan plan, RegDetails regDetails)
		{
			// With a null table, edited values are written but the edited cells are not collected.
			Hashtable editedCells = null;
			FillPayPlan(ref plan, regDetails, ref editedCells);
		}

		public void FillPayPlan(ref Plan plan, RegDetails regDetails, ref Hashtable editedCells)
		{
			// go through the rows of the plan
			foreach(DataRow row in plan.Rows)
			{
				
				// for each day of the plan search and fill in 
				for(DateTime date = plan.StartDate; date <= plan.EndDate; date = date.AddDays(1))
				{
					string colName = date.ToString("yyyy-MM-dd");
					int employeeID = (int)row[Plan.EMPLOYEE_ID_FIELD];
					int depID = (int)row[Plan.DEP_ID_FIELD];
					
					DataRow regRow;
					// A null result means no edit exists for this cell, so the cell keeps its
					// value, for example one filled from registrations. With a table given, each
					// edited cell is keyed by plan ID and column name and mapped to its detail
					// row. A second call with the same table over the same plan throws on the
					// duplicate key.
					string editedValue = regDetails.GetRegisteredValue(employeeID, depID, date, out regRow);
                    					
					if (editedValue != null)
					{
						if (editedCells != null)
						{
							int planID = (int)row[Plan.PLAN_ID_FIELD];
							string key = CommonFunctions.GetKey(planID, colName);
							editedCells.Add(key, regRow);
						}
						row[colName] = editedValue;
					}
				}
			}
		}

		public static IList<TimeIssue> GetTimeIssues(TimeStringCol regTSCol, TimeStringCol planTSCol,
			bool isOverFlexTime, TimeSpan timeOverFlexTime, bool wrongRegistrations, bool isApproved)
		{
			// The returned issues follow a fixed order: wrong registrations, then total length,
			// arrival, departure, break and flex time. If either collection is invalid, the list
			// holds only a wrong-value issue.
			IList<TimeIssue> issueList = new List<TimeIssue>();

			bool isZeroReg = regTSCol.Length == TimeSpan.Zero;
			bool isZeroPlan = planTSCol.Length == TimeSpan.Zero;

			if (planTSCol.IsValid && regTSCol.IsValid)
			{
				if (wrongRegistrations)
				{
					issueList.Add(new TimeIssue(Resources.GetString("WrongRegistrations"),
						IssueType.WrongData, isOverFlexTime, isApproved));
				}

				// Time was planned but none was registered and there are no time strings. Only the
				// no-registration issue (plus any wrong-registration issue) is returned, and the
				// remaining comparisons are skipped.
				if (isZeroReg && !isZeroPlan && regTSCol.TimeStrings.Count == 0)
				{
					issueList.Add(new TimeIssue(Resources.GetString("NoRegistrations"),
						IssueType.NoData, isOverFlexTime, isApproved));

					return issueList;
				}
				
				TimeSpan plannedLength = planTSCol.Length;
				TimeSpan regLength = regTSCol.Length;
				// The difference is registered minus planned, shown as a (+hh:mm) or (-hh:mm)
				// suffix. Example: 7:45 registered against 8:00 planned gives -15 min. TotalHours
				// -0.25 truncates to 0, Minutes -15 becomes 15, so the suffix is (-00:15). Equal
				// lengths add no suffix and no issue.
				TimeSpan diffLength = regLength - plannedLength;

				string diffLengthStr;
				if (diffLength == TimeSpan.Zero)
					diffLengthStr = string.Empty;
				else
					diffLengthStr = string.Format(" ({0}{1:00}:{2:00})", 
						diffLength > TimeSpan.Zero ? "+" : "-", 
						Math.Abs((int)diffLength.TotalHours), 
						Math.Abs(diffLength.Minutes));
				
				// more time is spended than planned
				if(regLength > plannedLength)
				{
					issueList.Add(new TimeIssue(Resources.GetString("MoreThenPlanned") 
						+ diffLengthStr, IssueType.Time, 
						diffLength, isOverFlexTime, isApproved));
				}
				// less time is spended than planned
				else if(regLength < plannedLength)
				{
					issueList.Add(new TimeIssue(Resources.GetString("LessThenPlanned") 
						+ diffLengthStr, IssueType.Time, 
						diffLength, isOverFlexTime, isApproved));
				}

				TimeSpan plannedMinStartTime = planTSCol.MinStartTime;
				TimeSpan regMinStartTime = regTSCol.MinStartTime;

				// Arrival is compared only when neither earliest start is TimeSpan.MaxValue. A
				// positive difference means a later arrival.
				if (plannedMinStartTime < TimeSpan.MaxValue 
					&& regMinStartTime < TimeSpan.MaxValue)
				{
					TimeSpan diffMinStartTime = regMinStartTime - plannedMinStartTime;

					string diffMinStartTimeStr;
					if (diffMinStartTime == TimeSpan.Zero)
						diffMinStartTimeStr = string.Empty;
					else
						diffMinStartTimeStr = string.Format(" ({0}{1:00}:{2:00})", 
							diffMinStartTime > TimeSpan.Zero ? "+" : "-", 
							Math.Abs((int)diffMinStartTime.TotalHours), 
							Math.Abs(diffMinStartTime.Minutes));

					// arrives earlier than planned
					if(regMinStartTime < plannedMinStartTime)
					{
						issueList.Add(new TimeIssue(Resources.GetString("EarlyArrival") 
							+ diffMinStartTimeStr, IssueType.Arrival, 
							diffMinStartTime, isOverFlexTime, isApproved));
					}
					// arrives later than planned
					else if(regMinStartTime > plannedMinStartTime)
					{
						issueList.Add(new TimeIssue(Resources.GetString("LateArrival") 
							+ diffMinStartTimeStr, IssueType.Arrival, 
							diffMinStartTime, isOverFlexTime, isApproved));
					}
				}

				TimeSpan plannedMaxEndTime = planTSCol.MaxEndTime;
				TimeSpan regMaxEndTime = regTSCol.MaxEndTime;

				// Departure is compared only when neither latest end is TimeSpan.MinValue. A
				// positive difference means a later departure.
				if (plannedMaxEndTime > TimeSpan.MinValue 
					&& regMaxEndTime > TimeSpan.MinValue)
				{
					TimeSpan diffEndTime = regMaxEndTime - plannedMaxEndTime;

					string diffEndTimeStr;
					if (diffEndTime == TimeSpan.Zero)
						diffEndTimeStr = string.Empty;
					else
						diffEndTimeStr = string.Format(" ({0}{1:00}:{2:00})", 
							diffEndTime > TimeSpan.Zero ? "+" : "-", 
							Math.Abs((int)diffEndTime.TotalHours), 
							Math.Abs(diffEndTime.Minutes));

					// departes earlier than planned
					if(regMaxEndTime < plannedMaxEndTime)
					{
						issueList.Add(new TimeIssue(Resources.GetString("EarlyDeparture") 
							+ diffEndTimeStr, IssueType.Departure, 
							diffEndTime, isOverFlexTime, isApproved));
					}
					// departes later than planned
					else if(regMaxEndTime > plannedMaxEndTime)
					{
						issueList.Add(new TimeIssue(Resources.GetString("LateDeparture") 
							+ diffEndTimeStr, IssueType.Departure, 
							diffEndTime, isOverFlexTime, isApproved));
					}
				}
				
				TimeSpan plannedBreakLength = planTSCol.BreakLength;
				TimeSpan regBreakLength = regTSCol.BreakLength;
				TimeSpan diffBreakLength = regBreakLength - plannedBreakLength;
				
				string diffBreakLengthStr;
				if (diffBreakLength == TimeSpan.Zero)
					diffBreakLengthStr = string.Empty;
				else
					diffBreakLengthStr = string.Format(" ({0}{1:00}:{2:00})", 
						diffBreakLength > TimeSpan.Zero ? "+" : "-", 
						Math.Abs(diffBreakLength.Hours),
						Math.Abs(diffBreakLength.Minutes));

				// A planned break with none registered is reported as missing, without a suffix,
				// and takes precedence over the too-short case.
				if (plannedBreakLength > TimeSpan.Zero
					&& regBreakLength == TimeSpan.Zero)
				{
					issueList.Add(new TimeIssue(Resources.GetString("MissingBreak"),
						IssueType.Break, diffBreakLength, isOverFlexTime, isApproved));
				}
				else if (regBreakLength > plannedBreakLength)
				{
					// break is longer than planned
					issueList.Add(new TimeIssue(Resources.GetString("TooLongBreak") 
						+ diffBreakLengthStr, IssueType.Break, 
						diffBreakLength, isOverFlexTime, isApproved));
				}
				else if (regBreakLength < plannedBreakLength)
				{
					// break is shorter than planned
					issueList.Add(new TimeIssue(Resources.GetString("TooShortBreak") 
						+ diffBreakLengthStr, IssueType.Break, 
						diffBreakLength, isOverFlexTime, isApproved));
				}
									
				string timeOverFlexString = string.Format(" ({0}{1:00}:{2:00})", 
					timeOverFlexTime > TimeSpan.Zero ? "+" : "-", 
					Math.Abs((int)timeOverFlexTime.TotalHours), 
					Math.Abs(timeOverFlexTime.Minutes));

				// Over-flex needs both the flag and a positive amount. A negative amount reports
				// under-flex whatever the flag says, and zero reports nothing.
				if(isOverFlexTime && timeOverFlexTime > TimeSpan.Zero)
				{
					issueList.Add(new TimeIssue(Resources.GetString("OverFlexTime") + 
						timeOverFlexString, IssueType.FlexTime, 
						isOverFlexTime, isApproved));
				}
				else if(timeOverFlexTime < TimeSpan.Zero)
				{
					issueList.Add(new TimeIssue(Resources.GetString("UnderFlexTime") +
						timeOverFlexString, IssueType.FlexTime,
						isOverFlexTime, isApproved));
				}
			}
			else
			{
				// Either collection is invalid, so no comparisons are made.
				issueList.Add(new TimeIssue(Resources.GetString("WrongValue"),
					IssueType.WrongData, isOverFlexTime, isApproved));
			}

			return issueList;
		}
			
		public void DeleteRegistrations(int employeeID, DatePeriod period)
		{
			regData.DeleteRegistrations(employeeID, period.StartDate, period.EndDate);
		}

		public Plan ReadFinalRegPlan(Plan plan, int employeeID, 
			DateTime startDate, DateTime endDate, 
			out RegDetails regPlanChanges, out Hashtable editedCells)
		{
			// read registrations and changed plans
			Registrations registrations = 
				GetRegistrations(employeeID, startDate, endDate.AddDays(1));
			regPlanChanges = GetRegPlanChanges(employeeID, startDate, endDate);

			// fill in regPlan to get a final plan
			Plan regFinalPlan = plan.Copy();
			editedCells = new Hashtable();

			FillPayPlan(ref regFinalPlan, registrations);
			FillPayPlan(ref regFinalPlan, regPlanChanges, ref editedCells);

			return regFinalPlan;
		}

		#endregion public methods


	}
}
