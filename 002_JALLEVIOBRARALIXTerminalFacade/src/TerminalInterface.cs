/*
 * Serves terminal clients by delegating to business facade systems: schedules, terminals,
 * contacts, employees, departments, clockings, time banks, terminal messages, budgets, currencies
 * and cost sums. The constructor writes the connection string and shift role marks into the static
 * Configuration, so it must run before any other call. Each business system is created on first
 * use. Reference tables are loaded into fields on first request and, apart from terminal messages,
 * are not reloaded for the life of the instance. Schedules come from GenerateFinalPlan or
 * GenerateDepFinalPlan, which merge work plans, changes, holidays and absences into a Plan that
 * Schedule.FillWithPlanData reads. Employee lists drop anyone whose END_DATE is before today, and
 * calculations that walk several departments keep a handled set so each employee is counted once.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Collections;
using System.Data;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.BusinessFacade;
using JALLEVIO.BRARALIX.BusinessRules;

using JALLEVIO.BRARALIX.TerminalFacade.Data;


namespace JALLEVIO.BRARALIX.TerminalFacade
{
	/// <summary>
	/// The caches below are per instance, but Configuration is static. Constructing a second
	/// instance with another connection string therefore replaces the values the first instance
	/// works with.
	/// </summary>
	public class TerminalInterface
	{
		/// <summary>
		/// Each cache field stays null until its first request fills it, and none is ever cleared.
		/// Repeated calls return the same table objects, so a caller that edits a returned table
		/// changes what later calls see.
		/// </summary>
		private Employees employees = null;
		private Departments departments = null;
		/// <summary>
		/// Employees per department ID, filled by getDepEmployees. getEmployee also searches it
		/// before going to the database.
		/// </summary>
		private IDictionary<int, Employees> depEmployees = null;
        /// <summary>
        /// Single employee rows fetched by ID in getEmployee when no other cache held them. Only
        /// found rows are stored.
        /// </summary>
        private IDictionary<int, DataRow> singleEmployees = null;
		private Terminals terminals = null;
		private TerminalDeps terminalDeps = null;
        /// <summary>
        /// Messages for one date range. GetTerminalMsgs replaces it whenever a different range is
        /// asked for.
        /// </summary>
        private TerminalMsgs terminalMsgs = null;
		private Countries countries = null;
		/// <summary>
		/// The rule tables from here to extraPayDefs are shared by the time bank and plan sum
		/// calculations, so whichever calculation runs first loads them.
		/// </summary>
		private RuleSetEditions ruleSetEditions = null;
		private RuleDefs ruleDefs = null;
		private FlexRuleSetEditions flexRuleSetEditions = null;
		private AbsenceReasons absenceReasons = null;
		private ExtraPaySetEditions extraPaySetEditions = null;
		private ExtraPayDefs extraPayDefs = null;

		#region Business Facade System properties

		/// <summary>
		/// Every system property below follows the same pattern: the backing field starts null, the
		/// getter creates the system on first access, and later accesses return that same object.
		/// </summary>
		private JALLEVIO.BRARALIX.BusinessFacade.TerminalSystem terminalSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.TerminalSystem terminalSystem
		{
			get
			{
				if (terminalSystemL == null)
				{
					terminalSystemL = new JALLEVIO.BRARALIX.BusinessFacade.TerminalSystem();
				}
				return terminalSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.EmployeeSystem employeeSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.EmployeeSystem employeeSystem
		{
			get
			{
				if (employeeSystemL == null)
				{
					employeeSystemL = new JALLEVIO.BRARALIX.BusinessFacade.EmployeeSystem();
				}
				return employeeSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.ContactSystem contactSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.ContactSystem contactSystem
		{
			get
			{
				if (contactSystemL == null)
				{
					contactSystemL = new JALLEVIO.BRARALIX.BusinessFacade.ContactSystem();
				}
				return contactSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.AgreementSystem agreementSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.AgreementSystem agreementSystem
		{
			get
			{
				if (agreementSystemL == null)
				{
					agreementSystemL = new JALLEVIO.BRARALIX.BusinessFacade.AgreementSystem();
				}
				return agreementSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.WorkPlanSystem workPlanSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.WorkPlanSystem workPlanSystem
		{
			get
			{
				if (workPlanSystemL == null)
				{
					workPlanSystemL = new JALLEVIO.BRARALIX.BusinessFacade.WorkPlanSystem();
				}
				return workPlanSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.HolidaySystem holidaySystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.HolidaySystem holidaySystem
		{
			get
			{
				if (holidaySystemL == null)
				{
					holidaySystemL = new JALLEVIO.BRARALIX.BusinessFacade.HolidaySystem();
				}
				return holidaySystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.AbsenceSystem absenceSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.AbsenceSystem absenceSystem
		{
			get
			{
				if (absenceSystemL == null)
				{
					absenceSystemL = new JALLEVIO.BRARALIX.BusinessFacade.AbsenceSystem();
				}
				return absenceSystemL;
			}

		}


		private JALLEVIO.BRARALIX.BusinessFacade.DepartmentSystem departmentSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.DepartmentSystem departmentSystem
		{
			get
			{
				if (departmentSystemL == null)
				{
					departmentSystemL = new JALLEVIO.BRARALIX.BusinessFacade.DepartmentSystem();
				}
				return departmentSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.RegPlanSystem regPlanSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.RegPlanSystem regPlanSystem
		{
			get
			{
				if (regPlanSystemL == null)
				{
					regPlanSystemL = new JALLEVIO.BRARALIX.BusinessFacade.RegPlanSystem();
				}
				return regPlanSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.TimeBankSystem timeBankSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.TimeBankSystem timeBankSystem
		{
			get
			{
				if (timeBankSystemL == null)
				{
					timeBankSystemL = new JALLEVIO.BRARALIX.BusinessFacade.TimeBankSystem();
				}
				return timeBankSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.RuleSetSystem ruleSetSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.RuleSetSystem ruleSetSystem
		{
			get
			{
				if (ruleSetSystemL == null)
				{
					ruleSetSystemL = new JALLEVIO.BRARALIX.BusinessFacade.RuleSetSystem();
				}
				return ruleSetSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.FlexRuleSystem flexRuleSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.FlexRuleSystem flexRuleSystem
		{
			get
			{
				if (flexRuleSystemL == null)
				{
					flexRuleSystemL = new JALLEVIO.BRARALIX.BusinessFacade.FlexRuleSystem();
				}
				return flexRuleSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.CountrySystem countrySystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.CountrySystem countrySystem
		{
			get
			{
				if (countrySystemL == null)
				{
					countrySystemL = new JALLEVIO.BRARALIX.BusinessFacade.CountrySystem();
				}
				return countrySystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.BudgetSystem budgetSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.BudgetSystem budgetSystem
		{
			get
			{
				if (budgetSystemL == null)
				{
					budgetSystemL = new JALLEVIO.BRARALIX.BusinessFacade.BudgetSystem();
				}
				return budgetSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.StatisticSystem statisticSystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.StatisticSystem statisticSystem
		{
			get
			{
				if (statisticSystemL == null)
				{
					statisticSystemL = new JALLEVIO.BRARALIX.BusinessFacade.StatisticSystem();
				}
				return statisticSystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.SalarySystem salarySystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.SalarySystem salarySystem
		{
			get
			{
				if (salarySystemL == null)
				{
					salarySystemL = new JALLEVIO.BRARALIX.BusinessFacade.SalarySystem();
				}
				return salarySystemL;
			}

		}

		private JALLEVIO.BRARALIX.BusinessFacade.ExtraPaySystem extraPaySystemL = null;
		private JALLEVIO.BRARALIX.BusinessFacade.ExtraPaySystem extraPaySystem
		{
			get
			{
				if (extraPaySystemL == null)
				{
					extraPaySystemL = new JALLEVIO.BRARALIX.BusinessFacade.ExtraPaySystem();
				}
				return extraPaySystemL;
			}

		}

		#endregion

		/// <summary>
		/// The connection string is stored first because it is global state for the library. The
		/// shift role marks are then read once and kept in Configuration, so shift role changes
		/// made later are not seen through this instance.
		/// </summary>
		public TerminalInterface(string connectionString)
		{
			// The string goes through CommonFunctions.AddEncryptionToConnStr, and the result is
			// what gets stored, not the value the caller passed.
			Configuration.ConnectionString = CommonFunctions.AddEncryptionToConnStr(connectionString);
			Configuration.ShiftRoleTimeStringMarks = new ShiftRoleSystem().GetShiftRoles().GetTimeStringMarkDictionary();
		}

		#region General

		/// <summary>
		/// GetDepAgreedTimes may change the span through its ref parameters, and the span is then
		/// widened by one day. startDate and endDate are value parameters, so these changes stay
		/// local. The caller still fills the schedule with its own dates.
		/// </summary>
		internal Plan GenerateDepFinalPlan(int departmentID, DateTime startDate, DateTime endDate, out Plan agreedPlan)
		{
			// Handle agreement's missing start and/or end dates			
			agreementSystem.GetDepAgreedTimes(departmentID, ref startDate, ref endDate, false);

            // work plans are inclusive of the end date
            endDate = endDate.AddDays(1);

			// The plan and its changes are read over the same widened range, so they line up day
			// by day.
			Plan plannedPlan = workPlanSystem.GetDepartmentWorkPlan(departmentID, null, startDate, endDate);
			PlanDetails planDetails = workPlanSystem.GetDepartmentWorkPlanChanges(departmentID, startDate, endDate);

			HolidaysInPeriod periodHolidays = holidaySystem.GeneratePeriodHolidays(startDate, endDate);
			// holidayCells starts empty and is filled by UpdateHolidayCells. The same table is
			// then used both to apply holiday rules and to clear holidays.
			Hashtable holidayCells = new Hashtable();
			periodHolidays.UpdateHolidayCells(ref holidayCells, startDate, endDate);

			Absences absences = absenceSystem.GetDepartmentAbsences(departmentID, startDate, endDate, true, false);

			// Holiday rules are applied before agreedPlan is taken, so the agreed plan includes
			// holiday adjustments but, being taken before the merge, none of the manual changes.
			Rules.ApplyHolidayRules(ref plannedPlan, startDate, endDate, holidayCells);
			agreedPlan = plannedPlan.Copy();

			// The merge comes after agreedPlan is taken; that order is what separates the agreed
			// plan from the final plan.
			workPlanSystem.MergeWorkPlanChanges(ref plannedPlan, planDetails);

			// Holidays and absences are cleared only after the merge, so the clearing is applied
			// to the merged plan, manual changes included.
			plannedPlan.ClearHolidays(startDate, endDate, holidayCells);
			plannedPlan.ClearAbsences(absences);

			return plannedPlan;
		}

        /// <summary>
        /// It gets the plan of the employee (planned, agreed and holidays) and applies rules on them.
        /// The final plan will be returned.
        /// </summary>
        /// <param name="employeeID">Employee's Id</param>
        /// <param name="startDate">Date to be generated from</param>
        /// <param name="endDate">Date to be generated to</param>
        /// <param name="agreedPlan">Employee's agreed plan until it is manually changed</param>
        /// <returns>The newly generated final plan</returns>
        internal Plan GenerateFinalPlan(int employeeID, DateTime startDate, DateTime endDate, out Plan agreedPlan)
		{
			
			// getEmployee checks the caches and then the database. When it finds nothing, both the
			// returned plan and agreedPlan are null.
			DataRow empl = getEmployee(employeeID);
			if (empl != null)
			{
				EmployeeRecord emplRec = new EmployeeRecord(empl);
	
				// Handle agreement's missing start and/or end dates			
				agreementSystem.GetEmplAgreedTimes(emplRec, ref startDate, ref endDate);

				// Unlike the department version, the plan and its changes here use endDate as
				// given, without adding a day.
				Plan plannedPlan = workPlanSystem.GetWorkPlan(emplRec, startDate, endDate);
				PlanDetails planDetails = workPlanSystem.GetWorkPlanChanges(employeeID, startDate, endDate);

				// Only the holiday lookups are extended to the day after endDate, so holiday cells
				// cover the full last day.
				HolidaysInPeriod periodHolidays = holidaySystem.GeneratePeriodHolidays(startDate, endDate.AddDays(1));
				Hashtable holidayCells = new Hashtable();
				periodHolidays.UpdateHolidayCells(ref holidayCells, startDate, endDate.AddDays(1));

				// Absences are requested with the start date only; no end date is passed.
				Absences absences = absenceSystem.GetEmployeeAbsences(employeeID, startDate);

				// The steps from here on follow the same order as GenerateDepFinalPlan: holiday
				// rules, take agreedPlan, merge changes, then clear holidays and absences.
				Rules.ApplyHolidayRules(ref plannedPlan, startDate, endDate, holidayCells);
				agreedPlan = plannedPlan.Copy();

				workPlanSystem.MergeWorkPlanChanges(ref plannedPlan, planDetails);

				plannedPlan.ClearHolidays(startDate, endDate, holidayCells);
				plannedPlan.ClearAbsences(absences);

				return plannedPlan;
			}
			else
			{
				// Callers test the returned plan for null and leave their schedule empty in that
				// case.
				agreedPlan = null;
                return null;
			}

		}

		/// <summary>
		/// Generates the schedule for the employee between the specified dates
		/// </summary>
		/// <param name="employeeID">Employee's Id</param>
		/// <param name="startDate">Date to be generated from</param>
		/// <param name="endDate">Date to be generated to</param>
		/// <param name="schedule">Output parameter for the newly generated schedule</param>
		public void GenerateSchedule(int employeeID, DateTime startDate, DateTime endDate, out Schedule schedule, out ScheduleBreaks scheduleBreaks)
		{
			// The time of day is dropped, so a call made at 14:30 on some day starts from midnight
			// of that day. Plan building and schedule filling then work on whole days.
			startDate = startDate.Date;
			endDate = endDate.Date;

			Plan agreedPlan;
			Plan plan = GenerateFinalPlan(employeeID, startDate, endDate, out agreedPlan);

			schedule = new Schedule();
			scheduleBreaks = new ScheduleBreaks();
			// An unknown employee gives an empty Schedule and ScheduleBreaks rather than null
			// outputs.
			if (plan != null)
			{
				schedule.FillWithPlanData(plan, agreedPlan, startDate, endDate, ref scheduleBreaks);
			}

		}

		/// <summary>
		/// Generates the schedule of the specified department between the specified dates
		/// </summary>
		/// <param name="departmentID">Department's Id</param>
		/// <param name="startDate">Date to be generated from</param>
		/// <param name="endDate">Date to be generated to</param>
		/// <param name="schedule">Output parameter for the newly generated schedule</param>
		/// <param name="scheduleBreaks">Output parameter with additional breaks</param>
		public void GenerateDepSchedule(int departmentID, DateTime startDate, DateTime endDate, out Schedule schedule, out ScheduleBreaks scheduleBreaks)
		{
			// The department's dates are truncated the same way as in the employee version. Any
			// adjustment made inside GenerateDepFinalPlan does not reach the FillWithPlanData call
			// here.
			startDate = startDate.Date;
			endDate = endDate.Date;

			Plan agreedPlan;
			Plan plan = GenerateDepFinalPlan(departmentID, startDate, endDate, out agreedPlan);

			schedule = new Schedule();
			scheduleBreaks = new ScheduleBreaks();
			if (plan != null)
			{
				schedule.FillWithPlanData(plan, agreedPlan, startDate, endDate, ref scheduleBreaks);
			}

		}

		/// <summary>
		/// Generates the schedule of the specified departments between the specified dates
		/// </summary>
		/// <param name="departmentIDs">List of department Ids</param>
		/// <param name="startDate">Date to be generated from</param>
		/// <param name="endDate">Date to be generated to</param>
		/// <param name="schedule">Output parameter for the newly generated schedule</param>
		/// <param name="scheduleBreaks">Output parameter with additional breaks</param>
		public void GenerateDepSchedule(IList<int> departmentIDs, DateTime startDate, DateTime endDate, out Schedule schedule, out ScheduleBreaks scheduleBreaks)
		{
			startDate = startDate.Date;
			endDate = endDate.Date;
 
			// One Schedule and one ScheduleBreaks are shared by all departments, and each
			// department's plan is added to them in list order. An empty list gives empty outputs.
			schedule = new Schedule();
			scheduleBreaks = new ScheduleBreaks();
			
			Plan agreedPlan;
			Plan plan;
			foreach (int departmentID in departmentIDs)
			{
                plan = GenerateDepFinalPlan(departmentID, startDate, endDate, out agreedPlan);

                if (plan != null)
                {
                    schedule.FillWithPlanData(plan, agreedPlan, startDate, endDate, ref scheduleBreaks);
                }
            }
		}

		#endregion

		#region Terminal data

		/// <summary>
		/// Loaded once from terminalSystem. Later calls return the same cached Terminals table.
		/// </summary>
		public DataTable GetTerminals()
		{
			if (terminals == null)
			{
				terminals = terminalSystem.GetTerminals();
			}

			return terminals;
		}

		public DataView GetTerminalsNoCMSView()
		{
			DataTable dt = GetTerminals();
			DataView dv = new DataView(dt);
			// The view hides rows whose TYPE column equals 9. Because it is a live view over the
			// cached table, later edits to that table show through it.
			dv.RowFilter = string.Format("{0} <> {1}", "TYPE", 9);
			return dv;
		}

		public DataRow[] GetTerminalsNoCMS()
		{
			DataTable dt = GetTerminals();
			// Same filter as the view above, but Select returns a fixed array of the rows that
			// match at the time of the call.
			return dt.Select(string.Format("{0} <> {1}", "TYPE", 9));
		}

		public IList<int> GetTerminalsReps(int terminalID)
		{
			// The cast holds because the cache field is typed Terminals. Rows.Find looks the ID up
			// by the table's primary key.
			Terminals terminals = (Terminals)GetTerminals();
			DataRow terminalRow = terminals.Rows.Find(terminalID);
			if (terminalRow == null)
			{
				// A missing terminal ID raises ApplicationException instead of returning an empty
				// list.
				throw new ApplicationException("Terminal with this ID not found: " + terminalID);
			}

			return terminals.GetTerminalRepIDList(terminalRow);
		}

		/// <summary>
		/// Cached in the same way as the terminals table.
		/// </summary>
		public DataTable GetTerminalDeps()
		{
			if (terminalDeps == null)
			{
				terminalDeps = terminalSystem.GetTerminalDeps();
			}

			return terminalDeps;
		}
		#endregion

        #region Contacts

        public DataTable GetContacts()
        {
            // Contacts are not cached; every call goes to contactSystem.
            return contactSystem.GetContacts();
        }

        public DataTable GetContacts(IList<int> employeeIDs)
        {
            // The IDs are joined by DataHelper.GetCommaSepString and then take the same path as
            // the string overload.
            return GetContacts(DataHelper.GetCommaSepString(employeeIDs));
        }
        public DataTable GetContacts(string employeeIDs)
        {
            return contactSystem.GetEmployeeContacts(employeeIDs);
        }
        #endregion

		#region Employee data

		public TermEmployees GetEmployees()
		{
			IList<int> empDepIDs;
			// The department ID list is not wanted here, so getEmployees leaves it null.
			return getEmployees(false, out empDepIDs);
		}

		public TermEmployees GetEmployees(out IList<int> employeeDepIds)
		{
			return getEmployees(true, out employeeDepIds);
		}

		/// <summary>
		/// The rows come from the cached all-employees table, filtered by end date. Department IDs
		/// are collected only when returnEmployeeDepIds is true; otherwise the out value is null.
		/// </summary>
		private TermEmployees getEmployees(bool returnEmployeeDepIds, out IList<int> employeeDepIDs)
		{
			DataRow[] empRows = getEmployeeRows();

			if (returnEmployeeDepIds)
			{
				Hashtable diffDepIds = new Hashtable();
				fillDepIDList(empRows, ref diffDepIds);

				// The IDs are distinct, but their order follows the Hashtable keys and is not
				// defined.
				employeeDepIDs = getDepIDList(diffDepIds);
			}
			else
			{
				employeeDepIDs = null;
			}

			return new TermEmployees(empRows);
		}
		
		/// <summary>
		/// The lookup order is the all-employees cache, then each department cache, then
		/// singleEmployees, and last a database query. The first hit wins. No END_DATE filter is
		/// applied here, so employees whose employment has ended are still found.
		/// </summary>
		private DataRow getEmployee(int employeeID)
		{
			DataRow employee = null;
      
			if (employees != null)
			{
				// Rows.Find needs a primary key on the table; here it is used with the employee
				// ID.
				employee = employees.Rows.Find(employeeID);
			}
			if(employee == null && depEmployees != null)
			{
				IEnumerator<KeyValuePair<int, Employees>> enumerator = depEmployees.GetEnumerator();
				// The loop stops at the first department table that holds the ID.
				while (enumerator.MoveNext() && employee == null)
				{
					employee = enumerator.Current.Value.Rows.Find(employeeID);
				} 
			}
			if (employee == null && singleEmployees != null && singleEmployees.ContainsKey(employeeID))
			{
			    employee = singleEmployees[employeeID];
			}

            if (employee == null)
			{
				// An ID that is not found is not cached, so each later lookup for it queries the
				// database again.
				Employees emplNew = employeeSystem.GetEmployees(employeeID);
				if (emplNew.Rows.Count > 0)
				{
					employee = emplNew.Rows[0];

					if (singleEmployees == null)
					{
                        singleEmployees = new Dictionary<int, DataRow>();
					}
					// Add cannot hit a duplicate, because an ID already in singleEmployees would
					// have been returned by the step above.
					singleEmployees.Add(employeeID, employee);
				}
			}

			return employee;
		}

		private Employees getEmployees()
		{
			if (employees == null)
			{
				employees = employeeSystem.GetEmployees();
			}

			return employees;
		}

        /// <summary>
        /// Each department is fetched once and stored under its ID, and later calls return the
        /// stored table.
        /// </summary>
        private Employees getDepEmployees(int departmentID)
        {
            if (depEmployees != null && depEmployees.ContainsKey(departmentID))
            {
                return depEmployees[departmentID];
            }

            Employees depEmpls = employeeSystem.GetDepartmentEmployees(departmentID);

            if (depEmployees == null)
            {
                depEmployees = new Dictionary<int, Employees>();
            }
            depEmployees.Add(departmentID, depEmpls);
   
            return depEmpls;
        }

		private DataRow[] getEmployeeRows()
		{
			// Get Employee DataRow array
			Employees employees = getEmployees();

			// Keeps rows with no END_DATE, or with an END_DATE on or after today written as
			// yyyy-MM-dd. An employee ending today stays in; one who ended yesterday is dropped.
			// Today is read on every call, so a long-lived instance filters by the current day
			// even though the table itself is cached.
			DataRow[] empRows = employees.Select(string.Format("{0} Is Null OR {0} >= '{1}'", 
				"END_DATE", DateTime.Today.ToString("yyyy-MM-dd")));

            return empRows;
        }

        private DataRow[] getDepEmployeeRows(int departmentID)
        {
            // Get Employee DataRow array
            Employees employees = getDepEmployees(departmentID);

            // The same end date filter as getEmployeeRows, applied to the department's cached
            // table.
            DataRow[] empRows = employees.Select(string.Format("{0} Is Null OR {0} >= '{1}'",
                "END_DATE", DateTime.Today.ToString("yyyy-MM-dd")));

            return empRows;
        }

        public TermEmployees GetDepEmployees(int departmentID)
        {
            DataRow[] empRows = getDepEmployeeRows(departmentID);

            return new TermEmployees(empRows);
        }

        public TermEmployees GetDepEmployees(IList<int> departmentIDs, out IList<int> employeeDepIDs)
        {
            return getDepEmployees(departmentIDs, true, out employeeDepIDs);
        }

        public TermEmployees GetDepEmployees(IList<int> departmentIDs)
        {
            IList<int> empDepIDs;
            return getDepEmployees(departmentIDs, false, out empDepIDs);
        }

        /// <summary>
        /// One row array is kept per department, and nothing is removed across departments, so an
        /// employee listed under two departments appears in both arrays. Only the department ID
        /// list is made distinct.
        /// </summary>
        private TermEmployees getDepEmployees(IList<int> departmentIDs, bool returnEmployeeDepIds, out IList<int> employeeDepIDs)
        {
            IList<DataRow[]> empRows = new List<DataRow[]>();
            Hashtable diffDepIds = returnEmployeeDepIds ? new Hashtable() : null;

            DataRow[] rows;

            foreach (int departmentID in departmentIDs)
            {
                // Get Employee DataRow array
                rows = getDepEmployeeRows(departmentID);

                empRows.Add(rows);

                if (returnEmployeeDepIds)
                {
                    fillDepIDList(rows, ref diffDepIds);
                }
            }

            if (returnEmployeeDepIds)
            {
                employeeDepIDs = getDepIDList(diffDepIds);
            }
            else
            {
                employeeDepIDs = null;
            }

            return new TermEmployees(empRows);
        }

		private IList<int> getDepIDList(Hashtable diffDepIds)
		{
			// Copies the keys of the distinct-ID table into a list. The order of the list follows
			// Hashtable enumeration.
			IList<int> depIDList = new List<int>(diffDepIds.Count);
			foreach (int id in diffDepIds.Keys)
			{
				depIDList.Add(id);
			}

			return depIDList;
		}

		/// <summary>
		/// Adds each row's DEP_ID once. A DEP_ID of DBNull would fail the int cast.
		/// </summary>
		private void fillDepIDList(DataRow[] employeeRows, ref Hashtable diffDepIds)
		{
			int departmentID;
			foreach (DataRow empRow in employeeRows)
			{
				departmentID = (int)empRow["DEP_ID"];
				if (!diffDepIds.ContainsKey(departmentID))
				{
					diffDepIds.Add(departmentID, null);
				}
			}
		}
		#endregion

		#region Departments data

		/// <summary>
		/// The departments table is cached. Rows are chosen by the filter from
		/// Departments.GetDepartmentRowFilter(null, false, false).
		/// </summary>
		public TermDepartments GetDepartments()
		{
			if (departments == null)
			{
				departments = departmentSystem.GetDepartments();
			}

			DataRow[] depRows = departments.Select(
				Departments.GetDepartmentRowFilter(null, false, false));
		
			return new TermDepartments(depRows);
		}

		public TermDepartments GetDepartments(IList<int> departmentIDs)
		{
			if (departments == null)
			{
				departments = departmentSystem.GetDepartments();
			}

			// For IDs 3 and 7 the filter becomes "(<department filter>) AND (DEP_ID IN (3, 7))",
			// so only those departments that also pass the general filter are returned.
			DataRow[] depRows = departments.Select(string.Format("({0}) AND ({1} IN ({2}))",
				Departments.GetDepartmentRowFilter(null, false, false), "DEP_ID", 
				toString(departmentIDs)));

			return new TermDepartments(depRows);
		}
		
		/// <summary>
		/// Joins the IDs with ", ", for example [3, 7] becomes "3, 7", for use inside a DataTable
		/// IN clause.
		/// </summary>
		private string toString(IList<int> departmentIDs)
		{
			StringBuilder sb = new StringBuilder();
			foreach (int id in departmentIDs)
			{
				if (sb.Length > 0)
				{
					sb.Append(", ");
				}
				sb.Append(id);
			}

			return sb.ToString();
		}

		#endregion

		#region Time and Attendance

        public void SaveClockings(Clockings clockings)
        {
            // The cast sends Clockings to the DataTable overload, which saves it as not coming
            // from the web.
            SaveClockings((DataTable)clockings);
            
        }
        /// <summary>
        /// Saves clockings to DB
        /// </summary>
        /// <param name="clockings">table containing an array of clocking data. For example from LC1000-Clockings</param>
        public void SaveClockings(DataTable clockings)
		{
            SaveClockings(clockings, false);
        }

        /// <summary>
        /// Saves clockings to DB
        /// </summary>
        /// <param name="clockings">table containing an array of clocking data. For example from LC1000-Clockings</param>
        /// <param name="fromWeb">is it from LC3000 (web)?</param>
        public void SaveClockings(DataTable clockings, bool fromWeb)
        {
            Hashtable empIDs;
            Registrations regs = Clockings.ToRegistrations(clockings, fromWeb, out empIDs);

            // Transform clockings to registrations and save them
            regPlanSystem.SaveTermRegistrations(regs);
		}

		/// <summary>
		/// The rule tables are loaded into the shared cache only if they are still null. The time
		/// bank is then calculated for every employee who passes the end date filter.
		/// </summary>
		public TimeBanks CalculateTimeBanks(DateTime startDate, DateTime endDate)
		{
			Hashtable handledEmployees = new Hashtable();
			TimeBanks timeBanks = new TimeBanks();

			// Get rules
			if (ruleSetEditions == null)
			{
				ruleSetEditions = ruleSetSystem.GetRuleSetEditions();
			}

			if (ruleDefs == null)
			{
				ruleDefs = ruleSetSystem.GetRuleDefs();
			}

			if (flexRuleSetEditions == null)
			{
				flexRuleSetEditions = flexRuleSystem.GetFlexRuleSetEditions();
			}

			if (absenceReasons == null)
			{
				absenceReasons = absenceSystem.GetAbsenceReasons();
			}

			DataRow[] employeeRows = getEmployeeRows();
			calculateTimeBanks(employeeRows, startDate, endDate, absenceReasons, ruleSetEditions,
				ruleDefs, flexRuleSetEditions, ref handledEmployees, ref timeBanks);

            return timeBanks;		
		}

        /// <summary>
        /// Same as CalculateTimeBanks, but only for the listed departments. handledEmployees spans
        /// the whole loop, so an employee in two departments is calculated once, under the first
        /// department that lists them.
        /// </summary>
        public TimeBanks CalculateDepTimeBanks(IList<int> departmentIds, DateTime startDate, DateTime endDate)
        {
            Hashtable handledEmployees = new Hashtable();
            TimeBanks timeBanks = new TimeBanks();

            // Get rules
            if (ruleSetEditions == null)
            {
                ruleSetEditions = ruleSetSystem.GetRuleSetEditions();
            }

            if (ruleDefs == null)
            {
                ruleDefs = ruleSetSystem.GetRuleDefs();
            }

            if (flexRuleSetEditions == null)
            {
                flexRuleSetEditions = flexRuleSystem.GetFlexRuleSetEditions();
            }

            if (absenceReasons == null)
            {
                absenceReasons = absenceSystem.GetAbsenceReasons();
            }

            DataRow[] employeeRows;
            foreach (int departmentID in departmentIds)
            {
                employeeRows = getDepEmployeeRows(departmentID);
                calculateTimeBanks(employeeRows, startDate, endDate, absenceReasons, ruleSetEditions,
                    ruleDefs, flexRuleSetEditions, ref handledEmployees, ref timeBanks);
            }

            return timeBanks;		
        }

        /// <summary>
        /// Each time bank row records the employee ID, endDate and the calculated value.
        /// handledEmployees is updated only after AddRow, so an exception in the calculation leaves
        /// that employee unmarked.
        /// </summary>
        private void calculateTimeBanks(DataRow[] employeeRows, DateTime startDate, DateTime endDate, AbsenceReasons absenceReasons, 
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions, 
            ref Hashtable handledEmployees, ref TimeBanks timeBanks)
        {
            int employeeID;
            EmployeeRecord empRec;
            TimeBankRec timeBank;
            
            foreach (DataRow empRow in employeeRows)
            {
                employeeID = (int)empRow["EMPLOYEE_ID"];
                if (!handledEmployees.ContainsKey(employeeID))
                {
                    empRec = new EmployeeRecord(empRow);
                    timeBank = timeBankSystem.CalculateTimeBank(empRec, absenceReasons, ruleSetEditions,
                        ruleDefs, flexRuleSetEditions, startDate, endDate);

                    timeBanks.AddRow(employeeID, endDate, timeBank.Value);
                    handledEmployees.Add(employeeID, null);
                }
            }      
        }

		#endregion

		#region Monitoring

        /// <summary>
        /// It returns all terminal messages which may have impact on the desired department and its employees.
        /// </summary>
        /// <param name="departmentIDs">List of department ids</param>
        /// <param name="terminalIDs">List of terminal ids</param>
        /// <param name="startDate">Start Date</param>
        /// <param name="endDate">End Date</param>
        /// <returns>List of terminal messages</returns>
        public TermMsgs GetTerminalMsgs(IList<int> departmentIDs, IList<int> terminalIDs, DateTime startDate, DateTime endDate)
        {
            // This local Hashtable holds distinct employee IDs and hides the depEmployees cache
            // field for the rest of the method.
            Hashtable depEmployees = getDepEmployeeIDs(departmentIDs);
            Hashtable depsTable = toHashtable(departmentIDs);
            Hashtable trmTable = toHashtable(terminalIDs);

            // Messages are reused only when both dates match the cached range exactly. A request
            // for the same start date but an end date one day later reloads the whole range.
            if (terminalMsgs == null || terminalMsgs.StartDate != startDate || terminalMsgs.EndDate != endDate)
            {
                terminalMsgs = terminalSystem.GetTerminalMsgs(startDate, endDate);
            }

            IList<DataRow> filteredRows = terminalMsgs.FilterRows(depEmployees, depsTable, trmTable);

            return new TermMsgs(filteredRows);
        }

        public TermMsgs GetTerminalMsgs(IList<int> departmentIDs, int terminalID, DateTime startDate, DateTime endDate)
        {
            // A single terminal is wrapped in a one-item list so that the list overload does all
            // the filtering.
            IList<int> trmList = new List<int>();
            trmList.Add(terminalID);
            return GetTerminalMsgs(departmentIDs, trmList, startDate, endDate);
        }

        public TermMsgs GetTerminalMsgs(int terminalID, DateTime startDate, DateTime endDate)
        {
            // Passing null departments means only terminals are used to filter.
            return GetTerminalMsgs((IList<int>)null, terminalID, startDate, endDate);
        }

        public TermMsgs GetTerminalMsgs(IList<int> terminalIDs, DateTime startDate, DateTime endDate)
        {
            return GetTerminalMsgs((IList<int>)null, terminalIDs, startDate, endDate);
        }

        /// <summary>
        /// Builds the set of distinct, currently employed IDs across all listed departments, using
        /// the same cached department tables and end date filter as elsewhere.
        /// </summary>
        private Hashtable getDepEmployeeIDs(IList<int> departmentIDs)
        {
            if (departmentIDs == null)
            {
                return null;
            }

            Hashtable depEmployees = new Hashtable();
            DataRow[] rows;
            int empID;
            foreach (int depID in departmentIDs)
            {
                rows = getDepEmployeeRows(depID);
                foreach (DataRow empRow in rows)
                {
                    empID = (int)empRow["EMPLOYEE_ID"];
                    if (!depEmployees.ContainsKey(empID))
                    {
                        depEmployees.Add(empID, null);
                    }
                }
            }

            return depEmployees;
        }

        /// <summary>
        /// Turns a list into a set of distinct keys with null values, or returns null for a null
        /// list. For example, [5, 5, 8] gives keys 5 and 8.
        /// </summary>
        private Hashtable toHashtable(IList<int> list)
        {
            if (list == null)
            {
                return null;
            }

            Hashtable ht = new Hashtable();
            foreach (int id in list)
            {
                if (!ht.ContainsKey(id))
                {
                    ht.Add(id, null);
                }
            }
            return ht;            
        }

		#endregion

        #region Budget

        /// <summary>
        /// Both the budget and the real sale figures are read with the true flag for the
        /// department, over the same dates and with the cached countries. CostBudget then combines
        /// them for the requested currency.
        /// </summary>
        public CostBudget GetCostBudget(int depID, DateTime startDate, DateTime endDate, string convertToCurrency)
        {
            Countries countr = getCountries();
            Budget budget = budgetSystem.GetBudgetUnderDepSum(depID, true, startDate, endDate, countr);
            BudgetRealSale budgetRealSale = budgetSystem.GetBudgetRealSaleUnderDepSum(depID, true, startDate, endDate, countr);

            CostBudget costBudget = new CostBudget(startDate, endDate, budget, budgetRealSale, countr, convertToCurrency);

            return costBudget;
        }

        public CostTypedBudget GetCostTypedBudget(int depID, DateTime startDate, DateTime endDate, string convertToCurrency)
        {
            Countries countr = getCountries();
            Budget budget = budgetSystem.GetBudgetUnderDepSum(depID, true, startDate, endDate, countr);
            BudgetRealSale budgetRealSale = budgetSystem.GetBudgetRealSaleUnderDepSum(depID, true, startDate, endDate, countr);

            CostTypedBudget costTypedBudget = new CostTypedBudget(startDate, endDate, budget, budgetRealSale, countr, convertToCurrency);

            return costTypedBudget;
        }

        public CostTypedBudget GetCostTypedBudget(int depID, DateTime startDate, DateTime endDate, int budgetTypeID, string convertToCurrency)
        {
            // Both objects start empty, and only the one matching budgetTypeID is replaced, so the
            // other one reaches CostTypedBudget empty.
            Budget budget = new Budget();
            BudgetRealSale budgetRealSale = new BudgetRealSale();
            Countries countr = getCountries();
            // The RealSale type reads only real sale figures. Any other ID reads the budget of
            // that type.
            if (budgetTypeID == (int)PredefinedBudgetTypes.RealSale)
            {
                budgetRealSale = budgetSystem.GetBudgetRealSaleUnderDepSum(depID, true, startDate, endDate, countr);
            }
            else
            {
                budget = budgetSystem.GetBudgetUnderDepSum(depID, true, startDate, endDate, countr, budgetTypeID);
            }

            CostTypedBudget costTypedBudget = new CostTypedBudget(startDate, endDate, budget, budgetRealSale, countr, convertToCurrency);

            return costTypedBudget;
        }


        public CostBudgetTypes GetBudgetTypes(string translateToCountryCode)
        {
            // An empty or null code falls back to the PC culture's country code.
            if (translateToCountryCode == null || translateToCountryCode == String.Empty)
            {
                translateToCountryCode = CommonFunctions.GetPCCultureCountryCode();
            }
            // Only the first two characters are kept, so a value such as "USA" becomes "US".
            if (translateToCountryCode != null && translateToCountryCode.Length > 2)
            {
                translateToCountryCode = translateToCountryCode.Substring(0, 2);
            }

            BudgetTypes origBudgetTypes = budgetSystem.GetBudgetTypes(translateToCountryCode);

            CostBudgetTypes budgetTypes = new CostBudgetTypes();

            // The resulting order is Turnover if present, then RealSale, then WorkCost if present,
            // then every non-predefined type in table order.
            DataRow row = origBudgetTypes.Rows.Find((int)PredefinedBudgetTypes.Turnover);
            if (row != null)
            {
                budgetTypes.AddNewRow(row);
            }

            // RealSale is always added, whether or not the source table holds it. It gets a US
            // caption and a caption translated for the requested country, both from Resources.
            string realSalesCaption = Resources.GetCountryString(PredefinedBudgetTypes.RealSale.ToString(), "US");
            string translatedRealSalesCaption = Resources.GetCountryString(PredefinedBudgetTypes.RealSale.ToString(), translateToCountryCode);
            budgetTypes.AddNewRow((int)PredefinedBudgetTypes.RealSale, realSalesCaption, translatedRealSalesCaption);

            row = origBudgetTypes.Rows.Find((int)PredefinedBudgetTypes.WorkCost);
            if (row != null)
            {
                budgetTypes.AddNewRow(row);
            }

            foreach (DataRow trow in origBudgetTypes.Rows)
            {
                if (!BudgetTypes.IsPredefined(trow))
                {
                    budgetTypes.AddNewRow(trow);
                }
            }

            // Accepting changes marks the newly added rows as unchanged, so the returned table
            // reports no pending edits.
            budgetTypes.AcceptChanges();

            return budgetTypes;
        }

        public void SaveCostBudget(int depID, CostBudget costBudget, string currency)
        {
            Countries countr = getCountries();

            Budget budget;
            BudgetRealSale budgetRealSale;
            // ToBudget splits the cost figures into a Budget and a BudgetRealSale for the
            // department, and both are then saved in one SaveBudget call.
            costBudget.ToBudget(depID, countr, currency, out budget, out budgetRealSale);
            budgetSystem.SaveBudget(depID, ref budget, ref budgetRealSale);
        }

        public void SaveCostTypedBudget(int depID, CostTypedBudget costTypedBudget, string currency)
        {
            Countries countr = getCountries();

            Budget budget;
            BudgetRealSale budgetRealSale;
            costTypedBudget.ToBudget(depID, countr, currency, out budget, out budgetRealSale);
            budgetSystem.SaveBudget(depID, ref budget, ref budgetRealSale);
        }

        /// <summary>
        /// Loaded once, using the running culture's country code. A culture change after the first
        /// call does not reload the table.
        /// </summary>
        private Countries getCountries()
        {
            if (countries == null)
            {
                string country = CommonFunctions.GetRunningCultureCountryCode();
                countries = countrySystem.GetCountries(country);
            }
            return countries;
        }

        public string[] GetCurrencies()
        {
            Countries countr = getCountries();

            SortedDictionary<string, string> currencies = new SortedDictionary<string, string>();
            // EUR is stored under the key "AAA" so that it sorts ahead of currency names that sort
            // after "AAA". The loop skips "EUR" so it is not added a second time.
            currencies.Add("AAA", "EUR");
            string currency;
            foreach (DataRow row in countr.Rows)
            {
                currency = (string)row["CURRENCY_NAME"];
                if (currency != "EUR" && !currencies.ContainsKey(currency))
                {
                    currencies.Add(currency, currency);
                }
            }

            // Values are copied in key order. With rows for SEK and DKK the result is EUR, DKK,
            // SEK, and duplicate currency names appear once.
            string[] res = new string[currencies.Keys.Count];
            currencies.Values.CopyTo(res, 0);
            return res;
        }
        #endregion

		#region CostPlan

        public CostPlanSum GetCostPlanSum(IList<int> departmentIDs, DateTime startDate, DateTime endDate, string convertToCurrency, out CostPlanSumDetails costPlanSumDetails)
        {
            return GetCostPlanSum(DataHelper.GetCommaSepString(departmentIDs), startDate, endDate, convertToCurrency, out costPlanSumDetails);
        }

		/// <summary>
		/// Export sums and their detail sums are read by date for the comma-separated department
		/// IDs. The cached countries are used to convert both the sum and its details to
		/// convertToCurrency.
		/// </summary>
		public CostPlanSum GetCostPlanSum(string depIDs, DateTime startDate, DateTime endDate, string convertToCurrency, out CostPlanSumDetails costPlanSumDetails)
		{
            ExportResultSum exSum;
            ExportResultStatDetailSum exDetailsSum;

            exSum = statisticSystem.GetExportResultSumByDate(startDate, endDate, depIDs);
            exDetailsSum = statisticSystem.GetExportResultStatDetailSumByDate(startDate, endDate, depIDs);
            Countries countr = getCountries();
            
            CostPlanSum costPlanSum = new CostPlanSum(exSum, exDetailsSum, countr, convertToCurrency);
            costPlanSumDetails = new CostPlanSumDetails(exDetailsSum, countr, convertToCurrency);

            return costPlanSum;
        }
        #endregion

        #region Costs

        public CostEmployeeAgreements GetCostEmployeeAgreements(IList<int> employeeIDs)
        {
            return GetCostEmployeeAgreements(DataHelper.GetCommaSepString(employeeIDs));
        }

        /// <summary>
        /// Salaries for all listed employees are read in one call and wrapped as
        /// CostEmployeeAgreements.
        /// </summary>
        public CostEmployeeAgreements GetCostEmployeeAgreements(string employeeIDs)
        {
            Salaries salaries = salarySystem.GetSalariesMultipleEmpl(employeeIDs);

            CostEmployeeAgreements costEmployeeAgreements = new CostEmployeeAgreements(salaries);

            return costEmployeeAgreements;
        }

        #endregion

        #region Statistics
        public CostPlanSum CalculatePlanSum(IList<int> departmentIds, DateTime startDate, DateTime endDate, 
            string convertToCurrency, out CostPlanSumDetails costPlanSumDetails)
        {
            // Passes true for calculateAsPlanned. CalculateRegSum below passes false; that flag is
            // the only difference between the two.
            return calculatePlanSum(departmentIds, startDate, endDate, convertToCurrency, true, out costPlanSumDetails);
        }

        public CostPlanSum CalculateRegSum(IList<int> departmentIds, DateTime startDate, DateTime endDate, 
            string convertToCurrency, out CostPlanSumDetails costPlanSumDetails)
        {
            return calculatePlanSum(departmentIds, startDate, endDate, convertToCurrency, false, out costPlanSumDetails);
        }

        /// <summary>
        /// The departments, rule, absence and extra pay tables are loaded into the instance caches
        /// if still null. Each department's current employees are then summed, with one handled set
        /// and one pair of result objects shared across all departments.
        /// </summary>
        private CostPlanSum calculatePlanSum(IList<int> departmentIds, DateTime startDate, DateTime endDate, 
            string convertToCurrency, bool calculateAsPlanned, out CostPlanSumDetails costPlanSumDetails)
        {
            Hashtable handledEmployees = new Hashtable();
            CostPlanSum costPlanSum = new CostPlanSum();
            costPlanSumDetails = new CostPlanSumDetails();

            // Get rules
            Countries countr = getCountries();

            if (departments == null)
            {
                departments = departmentSystem.GetDepartments();
            }

            if (ruleSetEditions == null)
            {
                ruleSetEditions = ruleSetSystem.GetRuleSetEditions();
            }

            if (ruleDefs == null)
            {
                ruleDefs = ruleSetSystem.GetRuleDefs();
            }

            if (flexRuleSetEditions == null)
            {
                flexRuleSetEditions = flexRuleSystem.GetFlexRuleSetEditions();
            }

            if (absenceReasons == null)
            {
                absenceReasons = absenceSystem.GetAbsenceReasons();
            }

            if (extraPaySetEditions == null)
            {
                extraPaySetEditions = extraPaySystem.GetExtraPaySetEditions();
            }

            if (extraPayDefs == null)
            {
                extraPayDefs = extraPaySystem.GetExtraPayDefs();
            }

            DataRow[] employeeRows;
            foreach (int departmentID in departmentIds)
            {
                employeeRows = getDepEmployeeRows(departmentID);
                calculatePlanSum(employeeRows, startDate, endDate, absenceReasons, 
                    ruleSetEditions, ruleDefs, flexRuleSetEditions, countr, departments,
                    extraPaySetEditions, extraPayDefs, convertToCurrency, calculateAsPlanned, ref handledEmployees, ref costPlanSum, ref costPlanSumDetails);
            }

            return costPlanSum;
        }

        /// <summary>
        /// For each employee not yet handled, RecalculateTimebank produces day specs. Each spec is
        /// then added to both the sum and its details, so the two always cover the same days and
        /// employees.
        /// </summary>
        private void calculatePlanSum(DataRow[] employeeRows, DateTime startDate, DateTime endDate, AbsenceReasons absenceReasons, 
            RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions, Countries countries,
            Departments departments, ExtraPaySetEditions extraPaySetEditions, ExtraPayDefs extraPayDefs, string convertToCurrency,
            bool calculateAsPlanned, ref Hashtable handledEmployees, ref CostPlanSum costPlanSum, ref CostPlanSumDetails costPlanSumDetails)
        {
            int employeeID;
            EmployeeRecord empRec;
            IList<RegDaySpec> regDaySpecs;

            foreach (DataRow empRow in employeeRows)
            {
                employeeID = (int)empRow["EMPLOYEE_ID"];
                if (!handledEmployees.ContainsKey(employeeID))
                {
                    empRec = new EmployeeRecord(empRow);
                    timeBankSystem.RecalculateTimebank(empRec, absenceReasons, startDate, endDate, ruleSetEditions,
                        ruleDefs, flexRuleSetEditions, countries, departments, extraPaySetEditions, extraPayDefs, 
                        calculateAsPlanned, out regDaySpecs);

                    foreach (RegDaySpec regDaySpec in regDaySpecs)
                    {
                        costPlanSum.AddUpdateValues(regDaySpec, countries, convertToCurrency);
                        costPlanSumDetails.AddUpdateValues(regDaySpec, countries, convertToCurrency);
                    }

                    // Marking the employee here stops a later department in the list from adding
                    // the same person's days again.
                    handledEmployees.Add(employeeID, null);
                }
            }
        }

        public DataTable GeneratePeriodHolidays(DateTime startDate, DateTime endDate)
        {
            // Not cached: each call asks holidaySystem to generate the holidays again.
            return holidaySystem.GeneratePeriodHolidays(startDate, endDate);
        }
        #endregion
        }
}
