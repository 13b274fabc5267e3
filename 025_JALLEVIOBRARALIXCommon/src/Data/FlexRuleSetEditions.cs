using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Xml;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents a flexibel time rule and how the different fields are holded. 
	/// If a rule is defined for different times in different editions or periods etc.
	/// Each edition exists on a periodic basis, say every six month. Meaning, THE WHOLE 
	/// SETS (both FULL_DAY and CORE_DAY) goes from e.g. 1/1-2000 to 30/6-2000. 
	/// When the next edition start (and the other end), the times might be 
	/// diffrent from the previous and new pay elements etc. Always one set for each 
	/// period start...
	/// For an overview of the flex rule tables: 
	/// FlexRuleSets
	/// +-- One row if rules doesn't changed over time
	///     FlexRuleSetEditions
	///     +-- period 1
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	///     +-- period 2
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	///     +-- period 3
	///         Chart
	///         Chart
	/// +-- One set in case definitions change over time
	///     FlexRuleSetEditions
	///     +-- period 1
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	/// </summary>
	[DesignerCategory("Code")]
	public class FlexRuleSetEditions : DataTable
	{
		public const string TABLE_NAME = "FLEX_RULE_SET_EDITIONS";

		public const string EDITION_ID_FIELD = "EDITION_ID";
		public const string SET_ID_FIELD = "SET_ID";
		public const string START_DATE_FIELD = "START_DATE";
		public const string END_DATE_FIELD = "END_DATE";
		public const string FULL_TIME_FIELD = "FULL_TIME";
		public const string CORE_TIME_FIELD = "CORE_TIME";
		public const string IS_RELATIVE_TIME_FIELD = "IS_RELATIVE_TIME";
		public const string BEF_PLAN_START_MINUTES_FIELD = "BEF_PLAN_START_MINUTES";
		public const string AFTER_PLAN_START_MINUTES_FIELD = "AFTER_PLAN_START_MINUTES";
		public const string BEF_PLAN_END_MINUTES_FIELD = "BEF_PLAN_END_MINUTES";
		public const string AFTER_PLAN_END_MINUTES_FIELD = "AFTER_PLAN_END_MINUTES";
		public const string MAX_MINUTES_FIELD = "MAX_MINUTES";
		public const string MAX_MINUTES_REL_PLAN_FIELD = "MAX_MINUTES_REL_PLAN";
		public const string USE_TIMEBANK_FIELD = "USE_TIMEBANK";
		public const string ADD_TO_TIMEBANK_FIELD = "ADD_TO_TIMEBANK";
		public const string DESCRIPTION_FIELD = "DESCRIPTION";

		public FlexRuleSetEditions()
		{
			buildTable();
		}
		
		/*
		 * Method that creates the table object
		 */
		private void buildTable()
		{
			// First create the FlexRuleSetEditions table.
			this.TableName = TABLE_NAME;

			// Create the ID column
			DataColumn idColumn = this.Columns.Add(EDITION_ID_FIELD, typeof(int));
			// Don't allow NULL values in this column
			idColumn.AllowDBNull = false;
			// Starting value
			idColumn.AutoIncrement = true;
			// Increment for each new value
			idColumn.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { idColumn };

			// SETID column
			DataColumn setID = this.Columns.Add(SET_ID_FIELD, typeof(int));
			// Don't allow NULL values in this column
			setID.AllowDBNull = false;

			// Start Date
			DataColumn start = this.Columns.Add(START_DATE_FIELD, typeof(DateTime));
			start.AllowDBNull = false;
			
			// End Date
			this.Columns.Add(END_DATE_FIELD, typeof(DateTime));

			// Full Time
			this.Columns.Add(FULL_TIME_FIELD, typeof(string));
			
			// Core Time
			this.Columns.Add(CORE_TIME_FIELD, typeof(string));
			
			// Relative	
			this.Columns.Add(IS_RELATIVE_TIME_FIELD, typeof(bool));

			// BeforePlannedStart
			this.Columns.Add(BEF_PLAN_START_MINUTES_FIELD, typeof(short));
			
			// AfterPlannedStart
			this.Columns.Add(AFTER_PLAN_START_MINUTES_FIELD, typeof(short));
			
			// BeforePlannedEnd
			this.Columns.Add(BEF_PLAN_END_MINUTES_FIELD, typeof(short));
			
			// AfterPlannedEnd
			this.Columns.Add(AFTER_PLAN_END_MINUTES_FIELD, typeof(short));

			// MaxTime
			this.Columns.Add(MAX_MINUTES_FIELD, typeof(short));
			
			// MaxTimeRelPlan
			this.Columns.Add(MAX_MINUTES_REL_PLAN_FIELD, typeof(short));

			// UseTimebank?
			this.Columns.Add(USE_TIMEBANK_FIELD, typeof(bool));

			// AddToTimebank
			this.Columns.Add(ADD_TO_TIMEBANK_FIELD, typeof(string));

			// Description
			this.Columns.Add(DESCRIPTION_FIELD, typeof(string));
		}

		/// <summary>
		/// Removes all editions where SET_ID = <paramref name="setID"/>.
		/// </summary>
		/// <param name="setID">Set id of the editions to delete</param>
		public void DeleteSet(int setID)
		{	
			// Rows are only marked deleted; Added rows are removed outright by Delete.
			DataRow[] rows = this.Select(SET_ID_FIELD + " = " + setID);
			foreach(DataRow row in rows)
			{
				row.Delete();
			}
		}

		public DataRow GetNewestEdition(int setID)
		{
			// Sorted by start date descending, so the newest edition is first; null when the set
			// has none.
			DataRow[] rows = this.Select(SET_ID_FIELD + " = " + setID, START_DATE_FIELD + " DESC");
			if(rows.Length > 0)
			{
				return rows[0];
			}
			else
			{
				return null;
			}
		}

		public static string GetEditionText(DataRow edition)
		{
			DateTime start = (DateTime)edition[START_DATE_FIELD];
			// A null END_DATE means an open-ended edition and is shown as "...".
			DateTime end = (edition[END_DATE_FIELD] == DBNull.Value) ? DateTime.MaxValue : (DateTime)edition[END_DATE_FIELD];

			return string.Format("{0} - {1}"
				, start.ToShortDateString()
				, (end == DateTime.MaxValue) ? "..." : end.ToShortDateString() );
		}

		/// <summary>
		/// Returns all rows where SET_ID = <paramref name="setID"/>.
		/// </summary>
		/// <param name="setID">Set id to return</param>
		/// <returns>An array with all rows where <see cref="SET_ID_FIELD"/> = <paramref name="setID"/>.</returns>
		public DataRow[] GetSetRows(int setID)
		{	
			return this.Select(SET_ID_FIELD + " = " + setID, START_DATE_FIELD + " ASC");
		}

		public DataRow GetEdition(int setID, DateTime date)
		{
			// With the same date as both bounds this returns the first edition, in start-date
			// order, that covers the date; an edition starting on the date counts.
			DataRow[] editionRows = GetSetRows(setID, date, date);
			if(editionRows.Length > 0)
			{
				return editionRows[0];
			}
			else
			{
				return null;
			}
		}

		/// <summary>
		/// Returns the rows in a set which are relevant or partly relevant within a specified date period.
		/// </summary>
		/// <param name="setID">Set id to return</param>
		/// <param name="startDate">Start date which influences the start of the range returned</param>
		/// <param name="endDate">End date which influences the end of the range returned</param>
		/// <returns>An array with relevant rows where <see cref="SET_ID_FIELD"/> = <paramref name="setID"/>.</returns>
		public DataRow[] GetSetRows(int setID, DateTime startDate, DateTime endDate)
		{
			// The filter keeps editions overlapping [startDate, endDate]: end on or after
			// startDate (or open) and start on or before endDate, both inclusive, compared at day
			// precision.
			return this.Select(SET_ID_FIELD + " = " + setID + " AND (" + END_DATE_FIELD + " >= '" + startDate.ToString(@"yyyy-MM-dd") 
				+ @"' OR " + END_DATE_FIELD + " IS Null) AND (" + START_DATE_FIELD + " <= '" + endDate.ToString(@"yyyy-MM-dd") + @"')", START_DATE_FIELD + " ASC");
		}
		
		public Hashtable GetNewRowTable()
		{
			Hashtable _newRowTable = new Hashtable();
			DataRow[] rows = this.Select(null, null, DataViewRowState.Added);
			foreach(DataRow row in rows)
			{
				// Keyed by the local EDITION_ID assigned by auto-increment.
				int id = (int)row[EDITION_ID_FIELD];
				_newRowTable.Add(id, row);
			}
			return _newRowTable;
		}
		
		/// <summary>
		/// Re-points SET_ID values from the map built by FlexRuleSets.GetNewRowTable, so set ids
		/// must be resolved before editions are.
		/// </summary>
		public void UpdateSetIDs(Hashtable newSetTable)
		{
			DataHelper.ReplaceIDs((DataTable)this, newSetTable, SET_ID_FIELD);
		}

		private static string getTimeStringText(string timeString)
		{
			return getTimeStringText(new TimeString(timeString));
		}
		
		private static string getTimeStringText(TimeString time)
		{
			return CommonFunctions.BuildTimePeriodString(time.Length, time.ToString(), true);
		}

		#region Data access methods

		public static bool IsRelativeTime(DataRow edition)
		{
			return DataHelper.ToBool(edition[IS_RELATIVE_TIME_FIELD], false);
		}

		public static bool ShouldUseTimebank(DataRow edition)
		{
			// Defaults to true when the column is null, unlike IS_RELATIVE_TIME, which defaults to
			// false.
			return DataHelper.ToBool(edition[USE_TIMEBANK_FIELD], true);
		}

		public static string GetFullTimeText(DataRow edition) 
		{
			string fullTime = DataHelper.ToString(edition[FULL_TIME_FIELD], string.Empty);
			return getTimeStringText(fullTime);
		}
		
		public static string GetCoreTimeText(DataRow edition) 
		{
			string coreTime = DataHelper.ToString(edition[CORE_TIME_FIELD], string.Empty); 
			return getTimeStringText(coreTime);
		}
		
		/// <summary>
		/// Returns the possible arrival time, from the start 
		/// of the Full time to the start of the Core time.
		/// </summary>
		/// <param name="edition"></param>
		/// <returns></returns>
		public static TimeString GetArrivalTime(DataRow edition) 
		{
			string fullTime = DataHelper.ToString(edition[FULL_TIME_FIELD], string.Empty); 
			string coreTime = DataHelper.ToString(edition[CORE_TIME_FIELD], string.Empty); 

			TimeString fullTimeString = new TimeString(fullTime);
			TimeString coreTimeString = new TimeString(coreTime);

			// The arrival window runs from full-time start to core-time start, as in full
			// 07:00-18:00 with core 09:00-15:00, giving 07:00-09:00.
			return new TimeString(fullTimeString.StartTime, coreTimeString.StartTime);
		}

		/// <summary>
		/// Returns the possible departure time, from the end 
		/// of the Core time to the end of the Full time.
		/// </summary>
		/// <param name="edition"></param>
		/// <returns></returns>
		public static TimeString GetDepartureTime(DataRow edition) 
		{
			string fullTime = DataHelper.ToString(edition[FULL_TIME_FIELD], string.Empty); 
			string coreTime = DataHelper.ToString(edition[CORE_TIME_FIELD], string.Empty); 

			TimeString fullTimeString = new TimeString(fullTime);
			TimeString coreTimeString = new TimeString(coreTime);

			// The departure window runs from core end to full end; with the same example that
			// gives 15:00-18:00.
			return new TimeString(coreTimeString.EndTime, fullTimeString.EndTime);
		}
		
		public static string GetArrivalTimeText(DataRow edition) 
		{
			TimeString arrivalTime = GetArrivalTime(edition);
			return getTimeStringText(arrivalTime);
		}

		public static string GetDepartureTimeText(DataRow edition)
		{
			TimeString departureTime = GetDepartureTime(edition);
			return getTimeStringText(departureTime);
		}

		public static string GetRelArrivalTimeText(DataRow edition)
		{
			TimeSpan beforePlan = FlexRuleSetEditions.GetBefPlanStartTime(edition);
			TimeSpan afterPlan = FlexRuleSetEditions.GetAfterPlanStartTime(edition);
			// The displayed total is before plus after, as in 15 and 30 minutes giving "0:45
			// (-0:15..+0:30)".
			TimeSpan startTime = beforePlan + afterPlan;
			
			return string.Format(@"{0} (-{1}..+{2})", CommonFunctions.BuildHoursMinsString(startTime)
				, CommonFunctions.BuildHoursMinsString(beforePlan)
				, CommonFunctions.BuildHoursMinsString(afterPlan));
		}
		
		public static string GetRelDepartureTimeText(DataRow edition)
		{
			TimeSpan beforePlan = FlexRuleSetEditions.GetBefPlanEndTime(edition);
			TimeSpan afterPlan = FlexRuleSetEditions.GetAfterPlanEndTime(edition);
			TimeSpan endTime = beforePlan + afterPlan;
			
			return string.Format(@"{0} (-{1}..+{2})", CommonFunctions.BuildHoursMinsString(endTime)
				, CommonFunctions.BuildHoursMinsString(beforePlan)
				, CommonFunctions.BuildHoursMinsString(afterPlan));
		}

		/// <summary>
		/// Gets the time before planned start time (or when relative time is in use) 
		/// in the edition.
		/// </summary>
		public static TimeSpan GetBefPlanStartTime(DataRow edition) 
		{
			// A null column reads as 0 minutes, so a missing bound does not widen the window.
			short minutes = DataHelper.ToShort(edition[BEF_PLAN_START_MINUTES_FIELD], (short)0);
			return TimeSpan.FromMinutes(minutes);
		}

		/// <summary>
		/// Gets the time after planned start time (or when relative time is in use) 
		/// in the edition.
		/// </summary>
		public static TimeSpan GetAfterPlanStartTime(DataRow edition) 
		{
			short minutes = DataHelper.ToShort(edition[AFTER_PLAN_START_MINUTES_FIELD], (short)0);
			return TimeSpan.FromMinutes(minutes);
		}

		/// <summary>
		/// Gets the time before planned end time (or when relative time is in use) 
		/// in the edition.
		/// </summary>
		public static TimeSpan GetBefPlanEndTime(DataRow edition) 
		{
			short minutes = DataHelper.ToShort(edition[BEF_PLAN_END_MINUTES_FIELD], (short)0);
			return TimeSpan.FromMinutes(minutes);
		}

		/// <summary>
		/// Gets the time after planned end time (or when relative time is in use) 
		/// in the edition.
		/// </summary>
		public static TimeSpan GetAfterPlanEndTime(DataRow edition) 
		{
			short minutes = DataHelper.ToShort(edition[AFTER_PLAN_END_MINUTES_FIELD], (short)0);
			return TimeSpan.FromMinutes(minutes);
		}

		public static string GetBefPlanStartTimeText(DataRow edition) 
		{
			return CommonFunctions.BuildHoursMinsString(GetBefPlanStartTime(edition));
		}

		public static string GetAfterPlanStartTimeText(DataRow edition)
		{
			return CommonFunctions.BuildHoursMinsString(GetAfterPlanStartTime(edition));
		}

		public static string GetBefPlanEndTimeText(DataRow edition)
		{
			return CommonFunctions.BuildHoursMinsString(GetBefPlanEndTime(edition));
		}

		public static string GetAfterPlanEndTimeText(DataRow edition)
		{
			return CommonFunctions.BuildHoursMinsString(GetAfterPlanEndTime(edition));
		}

		/// <summary>
		/// Returns the maximum time (if defined) in the edition.
		/// </summary>
		public static double GetMaxHours(DataRow edition) 
		{
			return GetMaxTime(edition).TotalHours;
		}

		/// <summary>
		/// Returns the maximum time (if defined) in the edition.
		/// </summary>
		public static TimeSpan GetMaxTime(DataRow edition) 
		{
			// Returns zero when unset; callers must check HasMaxTime first, because zero also
			// means a limit of no time at all.
			short minutes = DataHelper.ToShort(edition[MAX_MINUTES_FIELD], (short)0);
			return TimeSpan.FromMinutes(minutes);
		}

		/// <summary>
		/// Returns true if this <paramref name="edition"/> has a max time defined.
		/// </summary>
		/// <returns>True or false.</returns>
		public static bool HasMaxTime(DataRow edition) 
		{
			return edition[MAX_MINUTES_FIELD] != DBNull.Value;
		}

		/// <summary>
		/// Returns the maximum time defined in the edition, if it should be counted
		/// relative to planned time. Planned time is not included!
		/// </summary>
		public static double GetMaxHoursRelPlan(DataRow edition) 
		{
			return GetMaxTimeRelPlan(edition).TotalHours;
		}

		/// <summary>
		/// Returns the maximum time defined in the edition, if it should be counted
		/// relative to planned time. Planned time is not included!
		/// </summary>
		public static TimeSpan GetMaxTimeRelPlan(DataRow edition) 
		{
			short minutes = DataHelper.ToShort(edition[MAX_MINUTES_REL_PLAN_FIELD], (short)0);
			return TimeSpan.FromMinutes(minutes);
		}

		/// <summary>
		/// Returns true if this <paramref name="edition"/> has a max time 
		/// defined relative to the planned time.
		/// </summary>
		/// <returns>True or false.</returns>
		public static bool HasMaxTimeRelPlan(DataRow edition) 
		{
			return edition[MAX_MINUTES_REL_PLAN_FIELD] != DBNull.Value;
		}

		public static string GetMaxTimeText(DataRow edition) 
		{
			// MAX_MINUTES takes precedence; MAX_MINUTES_REL_PLAN is shown only when the absolute
			// max is null. Null is returned when neither is set.
			if(HasMaxTime(edition))
			{
				return CommonFunctions.BuildHoursMinsString(GetMaxTime(edition));
			}
			else if(HasMaxTimeRelPlan(edition))
			{
				TimeSpan currHoursPerDay = GetMaxTimeRelPlan(edition);
				string currHoursPerDayString = CommonFunctions.BuildHoursMinsString(currHoursPerDay);
				
				// A positive relative max gets an explicit "+"; zero or negative values use only
				// the formatted value.
				if(currHoursPerDay > TimeSpan.Zero)
				{
					return string.Format(@"+{0}", currHoursPerDayString);
				}

				return currHoursPerDayString;

			}
			else
			{
				return null;
			}

		}

		/// <summary>
		/// Adjust the <paramref name="timeStringCol"/> according to the flex rule edition that matches 
		/// the time the <paramref name="timeStringCol"/> represents.
		/// If the planned time is relative to the actual start time and end time, relative planned time is considered.
		/// Otherwise, plannedTime should be set to start as xx:xx and end as yy:yy, in order to adjust the time to 
		/// the period between xx:xx and yy:yy.
		/// </summary>
		/// <param name="plannedTime">The planned time, that the 
		/// <paramref name="timeStringCol"/> was planned to</param>
		/// <param name="timeStringCol">The time evaluated, adjusted to an outer value based on the flex rules.</param>
		/// <param name="edition">Timerule.</param>
		/// <param name="timeOverFlexTime">The difference between the time before 
		/// <paramref name="timeStringCol"/> was adjusted and the time after the
		/// method has evaluated <paramref name="timeStringCol"/>. This is timeStringCol.Length (old, input) - timeStringCol.Length (returnValue).
		/// That means it's a possitive value, if you exceeded the flex rules in some sense.</param>
		/// <returns>True if timeStringCol was modified, false if no modifications was made.</returns>
		internal static bool AdjustTimeAccFlexRule(string plannedTime, ref TimeStringCol timeStringCol, DataRow edition, out TimeSpan timeOverFlexTime) 
		{
			// The original length is captured before any change so timeOverFlexTime can be
			// computed as the total trimmed.
			TimeSpan rowLength = timeStringCol.Length;			
			
			// Extract some values out of the timestring with full/core time.
			TimeSpan plannedStartTime = timeStringCol.MinStartTime;
			TimeSpan plannedEndTime = timeStringCol.MaxEndTime;

			TimeSpan startTime;
			TimeSpan endTime;

			TimeStringCol plannedTimeCol = new TimeStringCol(plannedTime);

			// The planned length is taken up front because a relative max adds to it, as in a
			// planned 8:00 plus 1:00 giving a 9:00 cap.
			TimeSpan plannedLength = plannedTimeCol.Length;

			// Check whether this is a relative time row.
			if(IsRelativeTime(edition)) 
			{
				// Now this is a time defined as relative planned time.
				if(!CommonFunctions.IsZeroTimeString(plannedTime))
				{
					startTime = GetRelArrivalTime(plannedTimeCol, edition);
					endTime = GetRelDepartureTime(plannedTimeCol, edition);
				}
				else
				{
					// Nothing was planned, so all of the time is over the flex time.
					// Discard any breaks since no time is left.
					timeStringCol = new TimeStringCol(string.Empty);
					timeOverFlexTime = rowLength;
					return true;
				}
			}
			else
			{
				// Get the flex arrival time.
				startTime = GetArrivalTime(edition).StartTime;
				// Get the flex departure time.
				endTime = GetDepartureTime(edition).EndTime;
			}
			
			// Stays false if neither the window nor the max cut anything; timeOverFlexTime is
			// still computed either way.
			bool timeStringUpdated = false;
			// If the planned start time or end time would extends the working period as defined in the flex,
			// then adjust the planned start and end time to the one in the flex.
			if(plannedStartTime < startTime || plannedEndTime > endTime)
			{					
				// Save Breaks.
				TimeStringCol breaks = timeStringCol.GetBreaks();
				// Adjust Timestring.
				timeStringCol.Adjust(startTime, endTime);
				// Put breaks back in place.
				timeStringCol.InsertAutoBreaks(breaks);
				timeStringUpdated = true;
			}

			// Check if the length of the time is greater than the max time defined in the flex period, 
			// then adjust the time making the period that is generated shorter than originally planned.
			// Only if a max time is defined.
			// Also, handle MAX_MINUTES_REL_PLAN and compare to planned time.
			TimeSpan maxTime = TimeSpan.MinValue;
			if(HasMaxTime(edition))
			{
				maxTime = GetMaxTime(edition);
			}
			else if (HasMaxTimeRelPlan(edition))
			{
				maxTime = GetMaxTimeRelPlan(edition) + plannedLength;
			}
			if(maxTime > TimeSpan.MinValue
				&& timeStringCol.Length > maxTime)
			{
				// The cap runs after window clipping, so only time beyond the max, as in 10:00
				// worked against a 9:00 cap, is cut by 1:00.
				TimeSpan timeDifference = timeStringCol.Length - maxTime;
				timeStringCol.Shorten(timeDifference);

				// "Say" that the timeString has been updated.
				timeStringUpdated = true;
			}

			// Right before returning we calculate the timeOverFlexTime.
			timeOverFlexTime = rowLength - timeStringCol.Length;

			return timeStringUpdated;
		}

		/// <summary>
		/// Given the <paramref name="plannedTime"/> the end time will be calculated
		/// to a <see cref="TimeSpan"/>.
		/// </summary>
		/// <param name="plannedTime"></param>
		/// <param name="edition"></param>
		/// <returns>A <see cref="TimeSpan"/> representing where the working period will end.</returns>
		private static TimeSpan GetRelDepartureTime(TimeStringCol plannedTime, DataRow edition) 
		{
			TimeSpan afterPlanEnd = GetAfterPlanEndTime(edition);
				
			// Departure is measured from the latest planned end plus the allowed after-end
			// minutes; before-end minutes are not used here.
			return plannedTime.MaxEndTime + afterPlanEnd;
		}

		/// <summary>
		/// Given the <paramref name="plannedTime"/> the start time will be calculated
		/// to a <see cref="TimeSpan"/>.
		/// </summary>
		/// <param name="plannedTime"></param>
		/// <param name="edition"></param>
		/// <returns>A <see cref="TimeSpan"/> representing where to begin the working period.</returns>
		private static TimeSpan GetRelArrivalTime(TimeStringCol plannedTime, DataRow edition) 
		{
			TimeSpan beforePlanStart = GetBefPlanStartTime(edition);
				
			// Arrival is measured from the earliest planned start minus the allowed before-start
			// minutes, as in 08:00 minus 0:30 giving 07:30.
			return plannedTime.MinStartTime - beforePlanStart;
		}

		public static FlexRuleAddToTBValues GetAddToTimebankValue(DataRow edition) 
		{
			// An unset or unknown value maps to None, which is shown as pay-out.
			return (FlexRuleAddToTBValues)DataHelper.ToEnum(edition[ADD_TO_TIMEBANK_FIELD], typeof(FlexRuleAddToTBValues), FlexRuleAddToTBValues.None);
		}

		public static string GetAddToTimebankText(DataRow edition) 
		{
			FlexRuleAddToTBValues addToTimebank = GetAddToTimebankValue(edition);
			
			if(addToTimebank == FlexRuleAddToTBValues.None)
			{
				return Resources.GetString("PayOut");
			}
			
			if(addToTimebank == FlexRuleAddToTBValues.OT)
			{
				return Resources.GetString("AddOTToTimebank");
			}
			if(addToTimebank == FlexRuleAddToTBValues.Both)
			{
				return Resources.GetString("AddBothToTimebank");
			}

			// Reached only by enum values other than None, OT and Both; the text is not
			// translated.
			return "Not defined";
		}

		#endregion
		#region Edition data methods

		public static DatePeriod GetEditionDatePeriod(DataRow editionRow) 
		{
			// A null date is open on that side: MinValue for start and MaxValue for end.
			DateTime start = DataHelper.ToDateTime(editionRow[START_DATE_FIELD], DateTime.MinValue);
			DateTime end = DataHelper.ToDateTime(editionRow[END_DATE_FIELD], DateTime.MaxValue);
			return new DatePeriod(start, end);
		}

		#endregion

		#region XML Methods

		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
		{
			// This method encodes a FlexRuleSetEditions row as Xml. Its name on the PunchList.xml file will be 
			// FLEX_RULE_SET_EDITION.

			xmlWriter.WriteStartElement(DataHelper.GetItemName(FlexRuleSetEditions.TABLE_NAME));
			
			// Write edition info.
			DataHelper.WriteXmlDate(row, FlexRuleSetEditions.START_DATE_FIELD, ref xmlWriter);
			// Fields go out in the same order LoadFromXml reads them; edition and set ids are not
			// written, so the nesting carries the link to the set.
			DataHelper.WriteXmlDate(row, FlexRuleSetEditions.END_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FlexRuleSetEditions.DESCRIPTION_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FlexRuleSetEditions.FULL_TIME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FlexRuleSetEditions.CORE_TIME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, FlexRuleSetEditions.IS_RELATIVE_TIME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlShort(row, FlexRuleSetEditions.BEF_PLAN_START_MINUTES_FIELD, ref xmlWriter);
			DataHelper.WriteXmlShort(row, FlexRuleSetEditions.AFTER_PLAN_START_MINUTES_FIELD, ref xmlWriter);
			DataHelper.WriteXmlShort(row, FlexRuleSetEditions.BEF_PLAN_END_MINUTES_FIELD, ref xmlWriter);
			DataHelper.WriteXmlShort(row, FlexRuleSetEditions.AFTER_PLAN_END_MINUTES_FIELD, ref xmlWriter);
			DataHelper.WriteXmlShort(row, FlexRuleSetEditions.MAX_MINUTES_FIELD, ref xmlWriter);
			DataHelper.WriteXmlShort(row, FlexRuleSetEditions.MAX_MINUTES_REL_PLAN_FIELD, ref xmlWriter);
			DataHelper.WriteXmlBool(row, FlexRuleSetEditions.USE_TIMEBANK_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FlexRuleSetEditions.ADD_TO_TIMEBANK_FIELD, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Load this edition from a FLEX_RULE_SET_EDITION <see cref="XmlNode"/> into the table.
		/// </summary>
		/// <param name="node">The edition data from XML</param>
		/// <param name="flexRuleSetID">The set the edition belongs to</param>
		public void LoadFromXml(XmlNode node, int flexRuleSetID) 
		{
			DataRow row = this.NewRow();
			// The set id comes from the caller, since it is not stored in the XML.
			row[FlexRuleSetEditions.SET_ID_FIELD] = flexRuleSetID;
			DataHelper.ReadXmlDate(node, FlexRuleSetEditions.START_DATE_FIELD, ref row);
			DataHelper.ReadXmlDate(node, FlexRuleSetEditions.END_DATE_FIELD, ref row);
			DataHelper.ReadXmlString(node, FlexRuleSetEditions.DESCRIPTION_FIELD, ref row);
			DataHelper.ReadXmlString(node, FlexRuleSetEditions.FULL_TIME_FIELD, ref row);
			DataHelper.ReadXmlString(node, FlexRuleSetEditions.CORE_TIME_FIELD, ref row);
			DataHelper.ReadXmlBool(node, FlexRuleSetEditions.IS_RELATIVE_TIME_FIELD, ref row);
			DataHelper.ReadXmlShort(node, FlexRuleSetEditions.BEF_PLAN_START_MINUTES_FIELD, ref row);
			DataHelper.ReadXmlShort(node, FlexRuleSetEditions.AFTER_PLAN_START_MINUTES_FIELD, ref row);
			DataHelper.ReadXmlShort(node, FlexRuleSetEditions.BEF_PLAN_END_MINUTES_FIELD, ref row);
			DataHelper.ReadXmlShort(node, FlexRuleSetEditions.AFTER_PLAN_END_MINUTES_FIELD, ref row);
			DataHelper.ReadXmlShort(node, FlexRuleSetEditions.MAX_MINUTES_FIELD, ref row);
			DataHelper.ReadXmlShort(node, FlexRuleSetEditions.MAX_MINUTES_REL_PLAN_FIELD, ref row);
			DataHelper.ReadXmlBool(node, FlexRuleSetEditions.USE_TIMEBANK_FIELD, ref row);
			DataHelper.ReadXmlString(node, FlexRuleSetEditions.ADD_TO_TIMEBANK_FIELD, ref row);

			// A missing START_DATE in the node leaves the column null, and Rows.Add then fails its
			// not-null constraint.
			Rows.Add(row);
		}

		#endregion
	}
}
