/*
 * Holds one employee's data for a day of scheduling and decides whether that employee fits a shift
 * role. EmployeeShiftData builds up booked and planned time through repeated Add calls and derives
 * available time from the booked time. It checks experience, position and skill grades against
 * data rows. Instances order by SortKey through CompareTo. SuggestedEmployeeRec carries an
 * employee's ID and name with the time taken over for a role, and formats them for display.
 */
using System;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents an employee's shift for one day
	/// </summary>
	public class EmployeeShiftData : IComparable<EmployeeShiftData>
	{
		private int employeeID;
		private string employeeName;
		private int positionID;
		private int experienceYears;
		private EmployeeSkills employeeSkills;
		/// <summary>
		/// Compared with string.Compare in CompareTo, and null when the short constructor is used.
		/// </summary>
		private string sortKey;
		/// <summary>
		/// Stays null until the first AddAsBookedTime call unless the long constructor supplies it.
		/// GetAvailableTime passes it to CutTimeStrings as it is.
		/// </summary>
		private TimeStringCol bookedTime;
		private TimeStringCol plannedTime;

		public int EmployeeID { get {return employeeID;} set {employeeID = value;} }
		public string EmployeeName { get {return employeeName;} set {employeeName = value;} }
		public int PositionID { get {return positionID;} set {positionID = value;}}
		public int ExperienceYears { get {return experienceYears;} set {experienceYears = value;}}
		public EmployeeSkills EmployeeSkillData { get {return employeeSkills;} set {employeeSkills = value;} }
		public string SortKey { get {return sortKey;} set {sortKey = value;} }
		public TimeStringCol PlannedTime { get {return plannedTime;} set {plannedTime = value;} }
		public TimeStringCol BookedTime { get {return bookedTime;} set {bookedTime = value;} }

		/// <summary>
		/// Starts from a collection built from the "00-24" string and returns what CutTimeStrings
		/// yields when given the booked time.
		/// </summary>
		public TimeStringCol GetAvailableTime()
		{
			TimeStringCol timeCol = new TimeStringCol("00-24");
			return timeCol.CutTimeStrings(bookedTime);
		}

		public void AddAsBookedTime(TimeStringCol time)
		{
			// The first call stores the GetClone result of the argument. Later calls replace the
			// field with the Join of the existing time and the new one. AddAsPlannedTime follows
			// the same rule for planned time.
			if (bookedTime == null)
				bookedTime = time.GetClone();
			else
				bookedTime = bookedTime.Join(time);
		}

		public void AddAsPlannedTime(TimeStringCol time)
		{
			if (plannedTime == null)
				plannedTime = time.GetClone();
			else
				plannedTime = plannedTime.Join(time);
		}

		/// <summary>
		/// Leaves sort key, planned time and booked time null, so they come only from the Add
		/// methods or the setters.
		/// </summary>
		public EmployeeShiftData(int employeeID, string employeeName, int positionID, int experienceYears, EmployeeSkills employeeSkills)
			: this(employeeID, employeeName, positionID, experienceYears, employeeSkills, null, null, null) { }

		public EmployeeShiftData(int employeeID, string employeeName, int positionID, int experienceYears, EmployeeSkills employeeSkills, string sortKey, TimeStringCol plannedTime, TimeStringCol bookedTime)
		{
			this.employeeID = employeeID;
			this.employeeName = employeeName;
			this.positionID = positionID;
			this.experienceYears = experienceYears;
			this.employeeSkills = employeeSkills;
			this.sortKey = sortKey;
			this.plannedTime = plannedTime;
			this.bookedTime = bookedTime;
		}

		/// <summary>
		/// Returns false at the first failing requirement, checked in this order: experience, then
		/// position, then each skill. An empty positionsNeeded accepts any position, and an empty
		/// skillsNeeded adds no condition. For example, a skill row asking grade 3 fails against an
		/// employee grade of 2 and passes against grade 3 or more.
		/// </summary>
		public bool CanHandleShiftRole(int experienceYearsNeeded, DataRow[] skillsNeeded, DataRow[] positionsNeeded)
		{
			if (experienceYears < experienceYearsNeeded)
				return false;

			// Check positions
			if (positionsNeeded.Length > 0)
			{
				bool found = false;
				foreach (DataRow row in positionsNeeded)
				{
					int positionId = (int) row["POSITION_ID"];
					if (positionId == positionID)
					{
						found = true;
						break;
					}
				}
				if (!found)
					return false;
			}

			// Check skills
			foreach (DataRow row in skillsNeeded)
			{
				int skillID = (int) row["SKILL_ID"];
				byte gradeAsked = DataHelper.ToByte(row["GRADE"], 0);
				// The lookup key pairs the EmployeeID stored in the skill table with the skill ID.
				// A skill with no row in that table rejects the employee regardless of grade.
				DataRow employeeSkillRow = employeeSkills.Rows.Find(new object[]{employeeSkills.EmployeeID, skillID});
				if (employeeSkillRow == null)
					return false;
				byte gradeGiven = DataHelper.ToByte(employeeSkillRow["GRADE"], 0);
				if (gradeGiven < gradeAsked)
					return false;
			}

			// This employee is capable of handling this shift role
			return true;
		}

		//=================================================================
		// Implementation of IComparable interface
		//=================================================================		
		public int CompareTo(EmployeeShiftData other)
		{
			// Objects without a sort key sort before those that have one.
			return string.Compare(SortKey, other.SortKey);
		}
	}

	/// <summary>
	/// The result of the algorithm suggesting employees for handling a shift role
	///(serves as a reference to a the EmployeeShiftData class object)
	/// </summary>
	public struct SuggestedEmployeeRec
	{
		private int employeeID;
		private string employeeName;
		private TimeStringCol handledTime;
		private bool handlesFullCounterTime;

		public int EmployeeID { get {return employeeID;} set {employeeID = value;} }
		public string EmployeeName { get {return employeeName;} set {employeeName = value;} }
		public TimeStringCol HandledTime { get {return handledTime;} set {handledTime = value;} }
		public bool HandlesFullCounterTime { get {return handlesFullCounterTime;} set {handlesFullCounterTime = value;} }

		public SuggestedEmployeeRec(int employeeID, string employeeName, TimeStringCol handledTime, bool handlesFullCounterTime)
		{
			this.employeeID = employeeID;
			this.employeeName = employeeName;
			this.handledTime = handledTime;
			this.handlesFullCounterTime = handlesFullCounterTime;
		}

		/// <summary>
		/// Returns only the name when the employee covers the full counter time and showFullTime is
		/// false. Otherwise it adds the handled time in parentheses, so handledTime must be
		/// non-null whenever that branch runs.
		/// </summary>
		public string ToString(bool showFullTime)
		{
			if (showFullTime || !handlesFullCounterTime)
				return string.Format("{0} ({1})", employeeName, handledTime.ToString());
			else
				return employeeName;
		}
	}
}
