/*
 * Tracks, for one role, how much of its planned time is still uncovered for each of the required
 * people. Each person slot in an unhandled-time array starts as the planned time. Marking an
 * employee's time carves overlapping parts out of the slots in order, and a trial variant runs the
 * same logic on copies. IsHandled and GetUnhandledTimeText then report what remains. RoleCounter
 * is a struct but its array is a reference, so copies of one counter share and see the same slot
 * changes.
 */
using System;
using System.Data;
using System.Text;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	///  Represents a block of time planned for a particular role
	/// </summary>
	public struct RoleCounter
	{
		private int roleID;
		private int peopleAmount;
		private TimeStringCol plannedTime;
		/// <summary>
		/// Holds one entry per person slot. Loops run up to peopleAmount, so the array must have at
		/// least that many entries. The row constructor takes the array from the UNHANDLED_TIME
		/// column rather than sizing it from PEOPLE_AMMOUNT.
		/// </summary>
		private TimeStringCol[] unhandledTime;
		public int RoleID { get {return roleID;} set {roleID = value;}}
		public int PeopleAmount { get {return peopleAmount;} set {peopleAmount = value;}}
		public TimeStringCol PlannedTime { get {return plannedTime;} set {plannedTime = value;}}
		public RoleCounter(DataRow rolePlanIssueRow)
		{
			roleID = (int) rolePlanIssueRow["ROLE_ID"];
			peopleAmount = (int) rolePlanIssueRow["PEOPLE_AMMOUNT"];
			plannedTime = ((TimeStringCol) rolePlanIssueRow["PLANNED_TIME"]).GetClone();
			unhandledTime = getUnhandledTimeClone((TimeStringCol[]) rolePlanIssueRow["UNHANDLED_TIME"]);
		}
		public RoleCounter(int roleID, int peopleAmount, TimeStringCol plannedTime)
		{
			this.roleID = roleID;
			this.peopleAmount = peopleAmount;
			this.plannedTime = plannedTime;
			unhandledTime = new TimeStringCol[this.peopleAmount];
			for (int i = 0; i < this.peopleAmount; i++)
				unhandledTime[i] = plannedTime.GetClone();
		}

		public bool MarkEmployeeTimeAsHandled(TimeStringCol plannedTime)
		{
			TimeStringCol tsc;
			bool tfct;
			return MarkEmployeeTimeAsHandled(plannedTime, out tsc, out tfct);
		}

		public bool MarkEmployeeTimeAsHandled(TimeStringCol employeeTime, out TimeStringCol handledTime, out bool handlesFullCounterTime)
		{
			return markEmployeeTimeAsHandled(unhandledTime, employeeTime, out handledTime, out handlesFullCounterTime);
		}

		public bool TryMarkEmployeeTimeAsHandled(TimeStringCol employeeTime, out TimeStringCol handledTime, out bool handlesFullCounterTime)
		{
			// Runs the marking logic on a fresh array of GetClone results and on a cloned employee
			// time. Slot replacements therefore land in that array and leave the counter's own
			// slots as they were, so only the out values carry a result.
			TimeStringCol employee_time = employeeTime.GetClone();
			TimeStringCol[] unhandled_time = new TimeStringCol[unhandledTime.Length];
			for (int i = 0; i < unhandledTime.Length; i ++)
				unhandled_time[i] = unhandledTime[i].GetClone();
			return markEmployeeTimeAsHandled(unhandled_time, employee_time, out handledTime, out handlesFullCounterTime);
		}

		private bool markEmployeeTimeAsHandled(TimeStringCol[] unhandledTime, TimeStringCol employeeTime, out TimeStringCol handledTime, out bool handlesFullCounterTime)
		{
			bool marked = false;
			handledTime = null;
			handlesFullCounterTime = false;
			// Walks the slots in order and stops once the employee time has no length left. Each
			// slot with time remaining gives up its intersection with the employee time, and that
			// intersection is joined into handledTime.
			for (int index = 0; index < peopleAmount; index++)
			{
				if (employeeTime.Length <= TimeSpan.Zero)
					break;

				if (unhandledTime[index].Length > TimeSpan.Zero)
				{
					TimeStringCol innerTime = TimeStringCol.RemoveIntersections(
						ref unhandledTime[index],
						ref employeeTime);

					if (innerTime != null && innerTime.Length > TimeSpan.Zero)
					{
						if (handledTime == null)
							handledTime = innerTime;
						else
							handledTime = handledTime.Join(innerTime);
						marked = true;
						// Reflects only the last slot that took time. It is true when that single
						// intersection equals the whole planned length, for example an 8-hour
						// planned block matched by 8 hours in one slot.
						handlesFullCounterTime = innerTime.Length == plannedTime.Length;
					}
				}
			}
			return marked;
		}

		public bool IsHandled()
		{
			// With peopleAmount 0 the loop does nothing and the role counts as handled.
			for (int index = 0; index < peopleAmount; index++)
			{
				if (unhandledTime[index].Length > TimeSpan.Zero)
					return false;
			}
			return true;
		}

		public string GetUnhandledTimeText()
		{
			// Lists partly covered slots one by one and counts fully open slots together against
			// the planned time. For example, 3 people over 8 hours, with slot one done, slot two 4
			// hours short and slot three untouched, yield "1 (slot two time), 1 (planned time)". A
			// slot longer than the planned time counts as fully open.
			int noOfUnhandled = peopleAmount;
			TimeSpan plannedSpan = plannedTime.Length;
			StringBuilder sb = new StringBuilder();
			for (int index = 0; index < peopleAmount; index++)
			{
				TimeSpan unhandledSpan = unhandledTime[index].Length;
				if (unhandledSpan == TimeSpan.Zero)
					noOfUnhandled--;
				else if (unhandledSpan < plannedSpan)
				{
					noOfUnhandled--;
					if (sb.Length > 0)
						sb.Append(", ");
					sb.AppendFormat("1 ({0})", unhandledTime[index].ToString());
				}
			}
			if (noOfUnhandled > 0)
			{
				if (sb.Length > 0)
					sb.Append(", ");
				sb.AppendFormat("{0} ({1})", noOfUnhandled, plannedTime.ToString());
			}
			return sb.ToString();
		}

		/// <summary>
		/// Copies element by element with GetClone, so the returned array can be changed without
		/// replacing the counter's slots.
		/// </summary>
		private static TimeStringCol[] getUnhandledTimeClone(TimeStringCol[] unhandledTime)
		{
			TimeStringCol[] unhandledTimeClone = new TimeStringCol[unhandledTime.Length];
			for (int i = 0; i < unhandledTime.Length; i++)
				unhandledTimeClone[i] = unhandledTime[i].GetClone();
			return unhandledTimeClone;
		}

		public TimeStringCol[] GetUnhandledTimeClone()
		{
			return getUnhandledTimeClone(unhandledTime);
		}
	}
}
