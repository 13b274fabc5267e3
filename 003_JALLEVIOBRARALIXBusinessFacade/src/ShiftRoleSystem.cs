/*
 * Maintains shift roles with their skill and position links and a per-department daily role plan.
 * It also matches the employees planned for each day against the people and times that plan asks
 * for. For every day from the plan's StartDate to EndDate, findDayRolePlanTable turns the day's
 * plan rows into role counters ordered by role importance key. findDayRoleEmployeeTable builds one
 * record per employee with planned and booked time. addDayRolePlanIssues then fills counters
 * greedily, records assignments in chosenEmployees and writes an issue row with suggestions for
 * each counter left unfilled. GetShiftRolePlan sets the department and dates those methods read.
 */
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
	public class ShiftRoleSystem
	{
		ShiftRoleData roleData = new ShiftRoleData();
		ShiftRoleSkillData roleSkillData = new ShiftRoleSkillData();
		ShiftRolePositionData rolePositionData = new ShiftRolePositionData();
		ShiftRolePlanData rolePlanData = new ShiftRolePlanData();
		
		/// <summary>
		/// Shared by every call; employee skills are read through its cache.
		/// </summary>
		SkillSystem skillSystem = new SkillSystem();

		public ShiftRoles GetShiftRoles()
		{
			return roleData.GetShiftRoles();
		}

		public ShiftRoleSkills GetShiftRoleSkills()
		{
			return roleSkillData.GetShiftRoleSkills();
		}

		public ShiftRolePositions GetShiftRolePositions()
		{
			return rolePositionData.GetShiftRolePositions();
		}

		public ShiftRolePlan GetShiftRolePlan(int depID, DateTime startDate, DateTime endDate)
		{
			ShiftRolePlan plan = rolePlanData.GetShiftRolePlan(depID, startDate, endDate);
			// FindRolePlanIssues loops over StartDate..EndDate and findDayRoleEmployeeTable
			// compares departments with DepartmentID, so these must be set on the loaded plan.
			plan.DepartmentID = depID;
			plan.StartDate = startDate;
			plan.EndDate = endDate;
			return plan;
		}

		public void UpdateShiftRoles(ShiftRoles shiftRoles, ShiftRoleSkills shiftRoleSkills, ShiftRolePositions shiftRolePositions)
		{
			SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
			conn.Open();
			SqlTransaction transaction = conn.BeginTransaction();

			try
			{
				Hashtable insertedRows, modifiedRows, deletedRows;
				// One set of role change tables drives both link tables; modifiedRows is passed by
				// ref to each call, so the position pass sees what the skill pass left, and the
				// log uses the final state.
				DataHelper.GetChangedRowTables(shiftRoles, "ROLE_ID", out insertedRows, out modifiedRows, out deletedRows);

				DataHelper.UpdateChangedRowsFromSubTable(shiftRoles, shiftRoleSkills, "ROLE_ID", insertedRows, ref modifiedRows, deletedRows);
				DataHelper.UpdateChangedRowsFromSubTable(shiftRoles, shiftRolePositions, "ROLE_ID", insertedRows, ref modifiedRows, deletedRows);

				// Roles are written first, then each link table gets the inserted roles' IDs
				// before it is written; any exception rolls back the whole transaction and is
				// rethrown.
				roleData.UpdateShiftRoles(shiftRoles, transaction);
				shiftRoleSkills.UpdateShiftRoleIDs(insertedRows);
				roleSkillData.UpdateShiftRoleSkills(shiftRoleSkills, transaction);
				shiftRolePositions.UpdateShiftRoleIDs(insertedRows);
				rolePositionData.UpdateShiftRolePositions(shiftRolePositions, transaction);

				transaction.Commit();

				LogSystem.AddAsChangesToMemLog("Shif roles", insertedRows, modifiedRows, deletedRows);
			}
			catch (Exception e)
			{
				transaction.Rollback();
				throw e;
			}
			finally
			{
				conn.Close();
			}
		}


		public void UpdateShiftRolePlan(ShiftRolePlan shiftRolePlan)
		{
			// Written without a transaction; the log entry names only the department ID, not
			// individual changes.
			rolePlanData.UpdateShiftRolePlan(shiftRolePlan);
			LogSystem.AddToMemLog("Shift role plan", LogActionType.Updated, "Departments", shiftRolePlan.DepartmentID);
		}

		private EmployeeShiftData[] findDayRoleEmployeeTable(DateTime date, ShiftRolePlan shiftRolePlan, Plan plan, Absences absences, Departments departments)
		{
			// Keyed by employee ID because one employee can have several plan rows, e.g. with
			// different DEP_ID values; the first row seen supplies name, start date and position.
			Hashtable roleEmployeeTable = new Hashtable();
			// The plan holds one column per day, named by the date as yyyy-MM-dd.
			string columnName = date.ToString("yyyy-MM-dd");

			foreach (DataRow row in plan.Rows)
			{
				int depID = (int)row["DEP_ID"];
				int employeeID = (int)row["EMPLOYEE_ID"];
				string plannedText = DataHelper.ToString(row[columnName]);

				TimeStringCol plannedTime = new TimeStringCol(plannedText);

				// The employee's absences for this one day become the initial booked time.
				DataRow[] employeeAbsences = absences.FindDateAbsences(employeeID, date, date, null);
				TimeStringCol bookedTime = Absences.GetTimeStringCol(employeeAbsences, date);

				EmployeeShiftData roleEmployee;

				if (roleEmployeeTable.ContainsKey(employeeID))
					roleEmployee = (EmployeeShiftData)roleEmployeeTable[employeeID];
				else
				{
					string employeeName = (string)row["EMPLOYEE_NAME"];
					DateTime employeeStartDate = (DateTime)row["EMPLOYEE_START_DATE"];
					int employeeExperienceYears = CountExperienceYears(employeeStartDate);

					int positionID = (int)row["POSITION_ID"];

					EmployeeSkills employeeSkills = skillSystem.GetEmployeeSkills(employeeID, true);
					string employeeImportanceKey = getEmployeeImportanceKey(employeeExperienceYears, employeeSkills);

					// Planned time starts empty and is built up from the rows below.
					roleEmployee = new EmployeeShiftData(
						employeeID, employeeName, positionID, employeeExperienceYears, employeeSkills, employeeImportanceKey,
						new TimeStringCol(string.Empty), bookedTime);
					roleEmployeeTable.Add(employeeID, roleEmployee);
				}

				// Only time in a department that IsParentDep relates to the plan's department
				// becomes planned time, minus absences; time planned in an unrelated department
				// only adds to booked time.
				if (departments.IsParentDep(shiftRolePlan.DepartmentID, depID))
					roleEmployee.AddAsPlannedTime(plannedTime.CutTimeStrings(bookedTime));

				// Every planned time, in any department, is added as booked.
				roleEmployee.AddAsBookedTime(plannedTime);
			}

			EmployeeShiftData[] roleEmployeeArray = new EmployeeShiftData[roleEmployeeTable.Count];
			roleEmployeeTable.Values.CopyTo(roleEmployeeArray, 0);
			// Sorted by EmployeeShiftData's own comparison; this order decides who is offered to
			// counters first.
			Array.Sort(roleEmployeeArray);

			return roleEmployeeArray;
		}

		/// <summary>
		/// Whole years from the start date to today: e.g. a start on day 15 of month 6 and today
		/// day 10 of month 6 five years later gives 5 − 1 = 4; a start in a later year gives a
		/// negative count.
		/// </summary>
		public static int CountExperienceYears(DateTime employeeStartDate)
		{
			DateTime today = DateTime.Today;

			int experienceYears = today.Year - employeeStartDate.Year;
			if (today.Month < employeeStartDate.Month ||
				today.Month == employeeStartDate.Month && today.Day < employeeStartDate.Day)
			{
				experienceYears--;
			}

			return experienceYears;
		}

		private string getEmployeeImportanceKey(int experienceYears, EmployeeSkills employeeSkills)
		{
			// Subtracting from 100000 and padding to six digits makes more experience sort first
			// as text: 3 years gives 099997, 10 years gives 099990; the skill key after the
			// underscore orders equal experience.
			string experienceYearsKey = (100000 - experienceYears).ToString("000000");
			string skillImportatnceKey = employeeSkills.GetImportanceKey();
			return string.Format("{0}_{1}", experienceYearsKey, skillImportatnceKey);
		}


		private IList<RoleCounter>[] findDayRolePlanTable(DateTime date, ShiftRolePlan shiftRolePlan,
			ShiftRoles shiftRoles, ShiftRoleSkills shiftRoleSkills, ShiftRolePositions shiftRolePositions)
		{
			ArrayList planTable = new ArrayList();
			ArrayList importanceKeyArray = new ArrayList();

			// Picks this date's plan rows by comparing DATE with the yyyy-MM-dd text; each row
			// becomes one list of counters.
			DataRow[] shiftRoleRows = shiftRolePlan.Select(string.Format("{0} = '{1}'", "DATE", date.ToString("yyyy-MM-dd")));
			foreach (DataRow row in shiftRoleRows)
			{
				int roleID = (int)row["ROLE_ID"];
				string planned = (string)row["PLANNED"];

				string importanceKey = shiftRoles.GetShiftRoleImportanceKey(roleID, shiftRoleSkills);
				IList<RoleCounter> roleCounters = getRoleCountersList(roleID, planned);

				planTable.Add(roleCounters);
				importanceKeyArray.Add(importanceKey);
			}

			IList<RoleCounter>[] planArray = (IList<RoleCounter>[])planTable.ToArray(typeof(IList<RoleCounter>));
			string[] importanceKeys = (string[])importanceKeyArray.ToArray(typeof(string));

			// Sorts the counter lists by importance key in ascending text order, so lower keys are
			// filled first; Array.Sort is not stable, so lists with equal keys may change order.
			Array.Sort(importanceKeys, planArray);
			return planArray;
		}

		/// <summary>
		/// A plain integer yields one counter with that size and an empty time. Otherwise
		/// comma-separated groups are either a time (size 1) or "size(time)".
		/// </summary>
		private IList<RoleCounter> getRoleCountersList(int roleID, string planned)
		{
		    IList<RoleCounter> res = new List<RoleCounter>();
            int size;
            // A plain number such as "3" gives one counter for three people with an empty time.
            if (int.TryParse(planned, out size))
                res.Add(new RoleCounter(roleID, size, new TimeStringCol(string.Empty)));
            else
            {
                // Empty groups from doubled or trailing commas are dropped; an empty planned
                // string gives an empty list.
                string[] roleGroups = planned.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (string roleGroup in roleGroups)
                {
                    TimeStringCol clock = new TimeStringCol(roleGroup);
                    // A group that reads as a time is one person for that time.
                    if (clock.IsValid)
                    {
                        RoleCounter counter = new RoleCounter(roleID, 1, clock);
                        res.Add(counter);
                    }
                    else
                    {
                        // Otherwise the group must read size(time): size is the text before '('
                        // and the time runs from after '(' up to the next-to-last character, so
                        // ')' is expected to end the group; e.g. "2(T)" gives size 2 and time T.
                        int openIndex = roleGroup.IndexOf('(');
                        int closeIndex = roleGroup.LastIndexOf(')');
                        string sizeStr = roleGroup.Substring(0, openIndex);
                        string clockStr = roleGroup.Substring(openIndex + 1, roleGroup.Length - openIndex - 2);

                        // A group without '(' already throws in Substring above; a size that is
                        // not an integer makes int.Parse throw FormatException.
                        size = int.Parse(sizeStr);
                        clock = new TimeStringCol(clockStr);

                        RoleCounter counter = new RoleCounter(roleID, size, clock);
                        res.Add(counter);
                    }
                }
            }

            return res;
		}

		public IList<SuggestedEmployeeRec> FindSuggestedEmployees(DateTime date, RoleCounter counter,
			ShiftRolePlan shiftRolePlan, Plan plan, ShiftRoles shiftRoles, ShiftRoleSkills shiftRoleSkills,
			ShiftRolePositions shiftRolePositions, Absences absences, Departments departments)
		{
			// The day's employee table is rebuilt here, and the result only lists candidates; no
			// plan or issue table is written.
			EmployeeShiftData[] roleEmployeeTable = findDayRoleEmployeeTable(date, shiftRolePlan, plan, absences, departments);
			return findAllSuggestedEmployees(counter, shiftRoles, shiftRoleSkills, shiftRolePositions, roleEmployeeTable);
		}

		private IList<SuggestedEmployeeRec> findAllSuggestedEmployees(RoleCounter counter, 
			ShiftRoles shiftRoles, ShiftRoleSkills shiftRoleSkills, ShiftRolePositions shiftRolePositions, EmployeeShiftData[] roleEmployeeTable)
		{
			IList<SuggestedEmployeeRec> suggestedEmployees = new List<SuggestedEmployeeRec>();

			// A counter already handled yields an empty list.
			if (!counter.IsHandled())
			{
				// Rows.Find looks up the role ID by the table's primary key; a miss returns null
				// and the indexer below throws.
				DataRow row = shiftRoles.Rows.Find(counter.RoleID);
				// A missing required experience counts as zero.
				int roleExperienceYears = DataHelper.ToInt(row["EXPERIENCE_YEARS"], 0);
				DataRow[] roleSkillRows = shiftRoleSkills.GetShiftRoleSkillRows(counter.RoleID);
				DataRow[] rolePositionRows = shiftRolePositions.GetShiftRolePositionRows(counter.RoleID);

				foreach (EmployeeShiftData roleEmployee in roleEmployeeTable)
				{
					// Each employee's planned time is replaced by GetAvailableTime before the
					// check.
					roleEmployee.PlannedTime = roleEmployee.GetAvailableTime();

					TimeStringCol takenClock;
					bool isFullTake;
					// Unlike the assignment pass, this loop never stops early and uses
					// TryMarkEmployeeTimeAsHandled, so every capable employee it accepts is
					// listed.
					if (roleEmployee.CanHandleShiftRole(roleExperienceYears, roleSkillRows, rolePositionRows) &&
						counter.TryMarkEmployeeTimeAsHandled(roleEmployee.PlannedTime, out takenClock, out isFullTake))
					{
						SuggestedEmployeeRec suggestedEmployee = new SuggestedEmployeeRec(
							roleEmployee.EmployeeID,
							roleEmployee.EmployeeName,
							takenClock,
							isFullTake);
						suggestedEmployees.Add(suggestedEmployee);
					}
				}
			}
			return suggestedEmployees;
		}

		public JALLEVIO.BRARALIX.Common.Data.ShiftRolePlanIssues FindRolePlanIssues(JALLEVIO.BRARALIX.Common.Data.ShiftRolePlan shiftRolePlan, JALLEVIO.BRARALIX.Common.Data.Plan plan, JALLEVIO.BRARALIX.Common.Data.ShiftRoles shiftRoles, JALLEVIO.BRARALIX.Common.Data.ShiftRoleSkills shiftRoleSkills, JALLEVIO.BRARALIX.Common.Data.ShiftRolePositions shiftRolePositions, JALLEVIO.BRARALIX.Common.Data.Absences absences, JALLEVIO.BRARALIX.Common.Data.Departments departments, out JALLEVIO.BRARALIX.Common.Data.ShiftRolePlanEmployees chosenEmployees)
		{
			JALLEVIO.BRARALIX.Common.Data.ShiftRolePlanIssues shiftRolePlanIssues = new JALLEVIO.BRARALIX.Common.Data.ShiftRolePlanIssues();
			// New tables each call, filled across all days of the range.
			chosenEmployees = new JALLEVIO.BRARALIX.Common.Data.ShiftRolePlanEmployees();

			// Inclusive day loop; a StartDate after EndDate yields empty results. Both tables are
			// rebuilt per day, so no marks carry across days.
			for (DateTime date = shiftRolePlan.StartDate; date <= shiftRolePlan.EndDate; date = date.AddDays(1))
			{
				IList<RoleCounter>[] rolePlanTable = findDayRolePlanTable(date, shiftRolePlan, shiftRoles, shiftRoleSkills, shiftRolePositions);
				EmployeeShiftData[] roleEmployeeTable = findDayRoleEmployeeTable(date, shiftRolePlan, plan, absences, departments);

				addDayRolePlanIssues(ref shiftRolePlanIssues, ref chosenEmployees, date, shiftRoles, shiftRoleSkills, shiftRolePositions, rolePlanTable, roleEmployeeTable);
			}

			return shiftRolePlanIssues;
		}

		private void addDayRolePlanIssues(ref JALLEVIO.BRARALIX.Common.Data.ShiftRolePlanIssues rolePlanIssues, ref JALLEVIO.BRARALIX.Common.Data.ShiftRolePlanEmployees shiftEmployees, DateTime date, JALLEVIO.BRARALIX.Common.Data.ShiftRoles shiftRoles, JALLEVIO.BRARALIX.Common.Data.ShiftRoleSkills shiftRoleSkills, JALLEVIO.BRARALIX.Common.Data.ShiftRolePositions shiftRolePositions, IList<RoleCounter>[] rolePlanTable, EmployeeShiftData[] roleEmployeeTable)
		{
			// First pass: counters in importance order are offered employees in sorted order, so
			// earlier counters get first pick.
			foreach (IList<RoleCounter> rolePlan in rolePlanTable)
			{
				foreach (RoleCounter rolePlanRole in rolePlan)
				{
					DataRow row = shiftRoles.Rows.Find(rolePlanRole.RoleID);
					int roleID = (int)row["ROLE_ID"];
					string roleName = (string)row["NAME"];
					int roleExperienceYears = DataHelper.ToInt(row["EXPERIENCE_YEARS"], 0);
					DataRow[] roleSkillRows = shiftRoleSkills.GetShiftRoleSkillRows(rolePlanRole.RoleID);
					DataRow[] rolePositionRows = shiftRolePositions.GetShiftRolePositionRows(rolePlanRole.RoleID);

					foreach (EmployeeShiftData roleEmployee in roleEmployeeTable)
					{
						// Stop offering employees once this counter is filled.
						if (rolePlanRole.IsHandled())
							break;

						TimeStringCol takenClock;
						bool isFullTake;
						// The employee's current PlannedTime is used as it stands, without the
						// GetAvailableTime refresh the later passes do.
						if (roleEmployee.CanHandleShiftRole(roleExperienceYears, roleSkillRows, rolePositionRows) &&
							rolePlanRole.MarkEmployeeTimeAsHandled(roleEmployee.PlannedTime, out takenClock, out isFullTake))
						{
							shiftEmployees.AddOrUpdateRow(roleID, roleName, date, roleEmployee.EmployeeID, roleEmployee.EmployeeName, takenClock, isFullTake);
						}
					}
				}
			}

			// Second pass: each counter still unfilled after every counter's first pass becomes
			// one issue row.
			foreach (IList<RoleCounter> rolePlan in rolePlanTable)
			{
				foreach (RoleCounter rolePlanRole in rolePlan)
				{
					if (!rolePlanRole.IsHandled())
					{
						DataRow row = shiftRoles.Rows.Find(rolePlanRole.RoleID);
						string roleName = (string)row["NAME"];
						int roleExperienceYears = DataHelper.ToInt(row["EXPERIENCE_YEARS"], 0);
						DataRow[] roleSkillRows = shiftRoleSkills.GetShiftRoleSkillRows(rolePlanRole.RoleID);
						DataRow[] rolePositionRows = shiftRolePositions.GetShiftRolePositionRows(rolePlanRole.RoleID);

						// Added before the suggestion loops, so its unhandled time and text show
						// the shortfall left by the first pass.
						DataRow issue = rolePlanIssues.AddRow(
							date, rolePlanRole.RoleID, roleName, rolePlanRole.PeopleAmount,
							rolePlanRole.PlannedTime.GetClone(), rolePlanRole.GetUnhandledTimeClone(), rolePlanRole.GetUnhandledTimeText());

						// Lists as all suggestions every capable employee that
						// TryMarkEmployeeTimeAsHandled accepts, without stopping early.
						foreach (EmployeeShiftData roleEmployee in roleEmployeeTable)
						{
							roleEmployee.PlannedTime = roleEmployee.GetAvailableTime();

							TimeStringCol takenClock;
							bool isFullTake;
							if (roleEmployee.CanHandleShiftRole(roleExperienceYears, roleSkillRows, rolePositionRows) &&
								rolePlanRole.TryMarkEmployeeTimeAsHandled(roleEmployee.PlannedTime, out takenClock, out isFullTake))
							{
								JALLEVIO.BRARALIX.Common.Data.SuggestedEmployeeRec suggestedEmployee = new JALLEVIO.BRARALIX.Common.Data.SuggestedEmployeeRec(
									roleEmployee.EmployeeID,
									roleEmployee.EmployeeName,
									takenClock,
									isFullTake);
								rolePlanIssues.AddToAllSuggestedEmployees(ref issue, suggestedEmployee);
							}

						}

						// Then fills the counter with MarkEmployeeTimeAsHandled until handled;
						// those employees become the issue's suggested employees, separate from
						// the full list above.
						foreach (EmployeeShiftData roleEmployee in roleEmployeeTable)
						{
							if (rolePlanRole.IsHandled())
								break;

							roleEmployee.PlannedTime = roleEmployee.GetAvailableTime();

							TimeStringCol takenClock;
							bool isFullTake;
							if (roleEmployee.CanHandleShiftRole(roleExperienceYears, roleSkillRows, rolePositionRows) &&
								rolePlanRole.MarkEmployeeTimeAsHandled(roleEmployee.PlannedTime, out takenClock, out isFullTake))
							{
								JALLEVIO.BRARALIX.Common.Data.SuggestedEmployeeRec suggestedEmployee = new JALLEVIO.BRARALIX.Common.Data.SuggestedEmployeeRec(
									roleEmployee.EmployeeID,
									roleEmployee.EmployeeName,
									takenClock,
									isFullTake);
								rolePlanIssues.AddToSuggestedEmployees(ref issue, suggestedEmployee);
							}
						}
					}
				}

			}
		}

	} // class
}
