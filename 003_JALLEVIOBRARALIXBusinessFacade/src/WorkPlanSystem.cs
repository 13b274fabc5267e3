using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;
using JALLEVIO.BRARALIX.DataAccess;
using JALLEVIO.BRARALIX.BusinessRules;
using JALLEVIO.BRARALIX.Common;
using static JALLEVIO.BRARALIX.Common.Configuration;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
  public class WorkPlanSystem
  {
    #region Variables
    private PlanDetailData planData = new PlanDetailData();
    private AgreementSystem agreementSystem = new AgreementSystem();
    private EmployeeSystem employeeSystem = new EmployeeSystem();
    private HolidaySystem holidaySystem = new HolidaySystem();
    #endregion

    /// <summary>
    /// Fills work plan between startDate and endDate - that belongs to the 
    /// given employee
    /// </summary>
    /// <param name="employee">employees record data</param>
    /// <param name="startDate"></param>
    /// <param name="endDate"></param>
    /// <param name="workPlan">work plan to be filled</param>
    internal void FillWorkPlan(EmployeeRecord employee, DateTime startDate, DateTime endDate,
      ref Plan workPlan)
    {
      // Read all employee agreements 
      Agreements employeeAgreements = agreementSystem.GetAgreements(employee);  

      AgreementDetails employeeAgreementDetails = agreementSystem.GetAgreementDetails(
        employee.EmployeeID);

      FillWorkPlan(employee, employeeAgreements, employeeAgreementDetails, startDate,
        endDate, ref workPlan);
    }

    /// <summary>
    /// Fills work plan between startDate and endDate - that belongs to the 
    /// given employee
    /// </summary>
    /// <param name="employee">employees record data</param>
    /// <param name="startDate"></param>
    /// <param name="endDate"></param>
    /// <param name="workPlan">work plan to be filled</param>
    internal void FillWorkPlan(EmployeeRecord employee, Agreements employeeAgreements, 
      AgreementDetails employeeAgreementDetails, DateTime startDate, DateTime endDate,
      ref Plan workPlan)
    {
      agreementSystem.FillWorkPlan(employee, employeeAgreements, employeeAgreementDetails,
        startDate, endDate, ref workPlan);
    }

    /// <summary>
    /// Gets the WorkPlan for an employee
    /// </summary>
    /// <returns></returns>
    public Plan GetWorkPlan(EmployeeRecord employee, DateTime startDate, DateTime endDate)
    {
      // The plan is created with the full date range first, so it still has the date columns when
      // the employee has no agreements.
      Plan workPlan = new Plan(startDate, endDate);         // If no agreements are defined

      FillWorkPlan(employee, startDate, endDate, ref workPlan);

      return workPlan;
    }

    /// <summary>
    /// Gets the WorkPlan for a department
    /// </summary>
    /// <returns></returns>
    public Plan GetDepartmentWorkPlan(int departmentID, Positions positions, DateTime startDate,
      DateTime endDate)
    {
      Employees employees = employeeSystem.GetDepartmentPlanEmployees(departmentID, startDate,
          endDate, false, false, false);

      return GetEmployeeListWorkPlan(employees, positions, startDate, endDate);
    }

    /// <summary>
    /// Gets the WorkPlan for a list of employees
    /// </summary>
    /// <returns></returns>
    public Plan GetEmployeeListWorkPlan(Employees employees, Positions positions,
      DateTime startDate, DateTime endDate)
    {
      return getEmployeeListWorkPlan(employees.Rows.GetEnumerator(), positions, startDate,
        endDate);      
    }

    /// <summary>
    /// Gets the WorkPlan for a list of employees
    /// </summary>
    /// <returns></returns>
    public Plan GetEmployeeListWorkPlan(IList<DataRow> employeeList, Positions positions,
      DateTime startDate, DateTime endDate)
    {
      return getEmployeeListWorkPlan(employeeList.GetEnumerator(), positions, startDate,
        endDate);
    }

    /// <summary>
    /// Gets the WorkPlan for a list of employees
    /// </summary>
    /// <returns></returns>
    private Plan getEmployeeListWorkPlan(IEnumerator employeeEnum, Positions positions,
      DateTime startDate, DateTime endDate)
    {
      Plan workPlan = new Plan(startDate, endDate);

      Agreements allAgreements;
      AgreementDetails allAgreementDetails;
      readEmployeeListAgreements(employeeEnum, positions, out allAgreements, out allAgreementDetails); 

      // Generate the work plans for the employees      
      employeeEnum.Reset();
      while (employeeEnum.MoveNext())
      {
        DataRow employeeRow = (DataRow)employeeEnum.Current;
        EmployeeRecord employee = new EmployeeRecord(employeeRow, positions);

        // This filter must match the one in readEmployeeListAgreements, or an employee could be
        // filled without their agreements having been read.
        if (Options.ShowFormerEmployees || !employee.IsFormer)
        {
          FillWorkPlan(employee, allAgreements, allAgreementDetails, startDate, endDate,
            ref workPlan);
        }
      }

      return workPlan;
    }

    private void readEmployeeListAgreements(IEnumerator employeeEnum, Positions positions,
      out Agreements agreements, out AgreementDetails agreementDetails)
    {
      // Generate employees id list - to read the agreements for all employees at one time
      employeeEnum.Reset();
      StringBuilder employeesIDList = new StringBuilder();
      while (employeeEnum.MoveNext())
      {
        DataRow employeeRow = (DataRow)employeeEnum.Current;
        EmployeeRecord employee = new EmployeeRecord(employeeRow, positions);

        if (Options.ShowFormerEmployees || !employee.IsFormer)
        {
          int employeeID = (int)employeeRow["EMPLOYEE_ID"];

          // This builds a comma-separated list such as "12, 15, 40"; if every employee is filtered
          // out, the list is empty.
          if (employeesIDList.Length > 0)
          {
            employeesIDList.AppendFormat(", {0}", employeeID);
          }
          else
          {
            employeesIDList.Append(employeeID);
          }
        }
      }

      // Get agreements - for all the employees
      agreements = agreementSystem.GetAgreements(
        employeesIDList.ToString(), true, false);

      agreementDetails = agreementSystem.GetAgreementDetails(
        employeesIDList.ToString(), true, false);
    }

    /// <summary>
    /// Gets the changes in WorkPlan for a list of employees
    /// </summary>
    /// <returns></returns>
    public PlanDetails GetEmployeeListWorkPlanChanges(Employees employees, DateTime startDate, 
      DateTime endDate)
    {
      return planData.GetEmployeeListPlanDetails(employees.Rows.GetEnumerator(), startDate, endDate);
    }

    /// <summary>
    /// Gets the changes in WorkPlan for a list of employees
    /// </summary>
    /// <returns></returns>
    public PlanDetails GetEmployeeListWorkPlanChanges(IList<DataRow> employeeList, 
      DateTime startDate, DateTime endDate)
    {
      return planData.GetEmployeeListPlanDetails(employeeList.GetEnumerator(), startDate, endDate);
    }

    /// <summary>
    /// Gets the changes in WorkPlan for an employee
    /// </summary>
    /// <returns></returns>
    public PlanDetails GetWorkPlanChanges(int employeeID, DateTime startDate, DateTime endDate)
    {
      return planData.GetPlanDetails(employeeID, startDate, endDate);
    }

    /// <summary>
    /// Gets the changes in WorkPlan for a department
    /// </summary>
    /// <returns></returns>
    public PlanDetails GetDepartmentWorkPlanChanges(int departmentID, DateTime startDate, DateTime endDate)
    {
      return planData.GetDepPlanDetails(departmentID, startDate, endDate);
    }
    
    /// <summary>
    /// Merges the planned changes to the work plan
    /// </summary>
    /// <param name="plan"></param>
    /// <param name="planChanges"></param>
    public void MergeWorkPlanChanges(ref Plan plan, PlanDetails planChanges)
    {
      Hashtable editedCells = null;
      MergeWorkPlanChanges(ref plan, planChanges, ref editedCells);
    }

    public void MergeWorkPlanChanges(ref Plan plan, PlanDetails planChanges, 
      ref Hashtable editedCells)
    {
      // Merge changes to the plan
      foreach (DataRow changeRow in planChanges.Rows)
      {
        int employeeID = (int)changeRow["EMPLOYEE_ID"];
        int departmentID = (int)changeRow["DEP_ID"];
        DateTime planDate = (DateTime)changeRow["PLAN_DATE"];
        string planDateStr = planDate.ToString("yyyy-MM-dd");
        string planned = (string)changeRow["PLANNED"];
        string employeeName = (string)changeRow["EMPLOYEE_NAME"];

        // FindRows needs DefaultView sorted on exactly the keys it is given, so the sort is set
        // again before each lookup; the fallback further down sorts on EMPLOYEE_ID alone.
        plan.DefaultView.Sort = "EMPLOYEE_ID, DEP_ID";

        // Find the record to update
        DataRowView[] planRows = plan.DefaultView.FindRows(new object[] { employeeID, departmentID });

        // No rows found - also by deiferent dep...
        // Happeneds when a change is made in a vacation planning.
        // The change is made at dep, that vacationer had in plan. This plan must be refreshed.
        // But vacationer can have record with different dep at the plan:
        // - if an employee, that is at plan too, was chosen as a substitute for the vacationer - 
        // the department of vacationer gets changed at plan too (is got the department from
        // substitute).
        // Also after adding the substitute to the plan it gets its own line, but after refreshEmployee
        // he loses his former line and vacationeer takes his place. This operation also changes the departments.
        DataRow planRow;
        // When the employee has no row for this department, a new row is cloned from the
        // employee's first row under the change's department; a change for an employee who is not
        // in the plan at all is skipped.
        if (planRows.Length == 0)
        {
          plan.DefaultView.Sort = "EMPLOYEE_ID";
          planRows = plan.DefaultView.FindRows(employeeID);

          if (planRows.Length > 0)
          {
            DataRow employeePlanRow = planRows[0].Row;

            // Add new row
            planRow = plan.NewRow();

            planRow["DEP_ID"] = departmentID;
            Plan.FillWithEmployeeData(ref planRow, employeePlanRow);

            plan.Rows.Add(planRow);
          }
          else
          {
            continue;
          }
        }
        else
        {
          planRow = planRows[0].Row;
        }

        // Update cell data
        planRow[planDateStr] = planned;

        // Only the first change for a plan row and date is kept in editedCells, even though later
        // changes to the same cell still overwrite its value.
        if (editedCells != null)
        {
          int planID = (int)planRow["PLAN_ID"];
          string key = string.Format("{0}_{1}", planID, planDateStr);
          if (!editedCells.ContainsKey(key))
          {
            editedCells.Add(key, changeRow);
          }
        }
      }
    }

    /// <summary>
    /// Updates the WorkPlanChanges to the database
    /// </summary>
    /// <returns></returns>
    public void UpdateWorkPlanChanges(PlanDetails planDetails)
    {
      planData.UpdatePlanDetails(planDetails);
    }

    public void RefreshPlan(ref Plan plan, Positions positions, Hashtable employeesAdded,
      Hashtable employeesChanged, Hashtable employeesDeleted, out IList<int> planIDsRemoved)
    {
      planIDsRemoved = new List<int>();

      if (plan != null)
      {
        // Remove rows for deleted employees
        foreach (int employeeID in employeesDeleted.Keys)
        {
          plan.DefaultView.Sort = "EMPLOYEE_ID";
          DataRowView[] planRows = plan.DefaultView.FindRows(employeeID);

          // Every row of a deleted employee is removed, across all departments, and each one's
          // PLAN_ID is reported so the caller can drop its cell data.
          foreach (DataRowView rowView in planRows)
          {
            DataRow row = rowView.Row;

            int planID = (int)row["PLAN_ID"];
            planIDsRemoved.Add(planID);

            plan.Rows.Remove(row);
          }          
        }

        // Update records for changed employees
        foreach (int employeeID in employeesChanged.Keys)
        {
          DataRow employeeRow = (DataRow)employeesChanged[employeeID];

          plan.DefaultView.Sort = "EMPLOYEE_ID";
          DataRowView[] planRows = plan.DefaultView.FindRows(employeeID);

          EmployeeRecord employee = new EmployeeRecord(employeeRow);

          foreach (DataRowView rowView in planRows)
          {
            DataRow row = rowView.Row;

            Plan.FillWithEmployeeData(ref row, employee);
          }
        }

        // Add the new employees can't be done here - it would call the DB...
        // Postpone after, when the data in new rows can be calculated.
      }
    }

    public void RefreshPlanChanges(ref PlanDetails planChanges, Hashtable employeesAdded,
      Hashtable employeesChanged, Hashtable employeesDeleted)
    {
      // Only deletions are applied to plan changes; employeesAdded and employeesChanged are not
      // used here.
      if (planChanges != null)
      {
        // Remove rows of deleted employees
        foreach (int employeeID in employeesDeleted.Keys)
        {
          planChanges.DefaultView.Sort = "EMPLOYEE_ID";
          DataRowView[] rows = planChanges.DefaultView.FindRows(employeeID);

          foreach (DataRowView rowView in rows)
          {
            DataRow row = rowView.Row;
            planChanges.Rows.Remove(row);
          }          
        }
      }
    }
    #region Summarize On Employee
    /// <summary>
    /// Summarize plan on employee
    /// </summary>
    /// <param name="plan"></param>
    /// <param name="startDate"></param>
    /// <param name="endDate"></param>
    /// <returns></returns>
    public PlanSum SummarizeOnEmployee(Plan plan, DateTime startDate, DateTime endDate)
    {
      PlanSum planSum = new PlanSum(startDate, endDate);
      Hashtable hashEmployees = new Hashtable();

      // Summarize hours for every employee
      foreach (DataRow planRow in plan.Rows)
      {
        int employeeID = (int)planRow["EMPLOYEE_ID"];

        // An employee with rows in several departments gets one sum row; it takes its employee
        // data from the first row found, and the hours from all of that employee's rows.
        if (!hashEmployees.Contains(employeeID))
        {
          // The sort is set again on every pass because MergeWorkPlanChanges and other callers
          // change DefaultView.Sort on the same table.
          plan.DefaultView.Sort = "EMPLOYEE_ID";
          DataRowView[] planRowViews = plan.DefaultView.FindRows(employeeID);

          // Create plan sum record for employee
          DataRow planSumRow = planSum.NewRow();

          PlanSum.CopyEmployeeData(planRow, ref planSumRow);

          // Summarize hours
          summarizeEmployeeHours(planRowViews, startDate, endDate, ref planSumRow);

          planSum.Rows.Add(planSumRow);

          hashEmployees.Add(employeeID, null);
        }
      }
      return planSum;
    }

    private void summarizeEmployeeHours(DataRowView[] planRowViews,
      DateTime startDate, DateTime endDate, ref DataRow planSumRow)
    {
      // Both ends are inclusive, so a range from the 1st to the 7th gives seven date columns; the
      // column names use the same "yyyy-MM-dd" format as the plan table.
      for (DateTime date = startDate; date <= endDate; date = date.AddDays(1))
      {
        string dateStr = date.ToString("yyyy-MM-dd");

        IList<string> planCells = new List<string>();
        foreach (DataRowView rowView in planRowViews)
        {
          // Zero-time cells are dropped before counting, so a day where every row is zero is
          // counted from an empty list.
          string planCell = DataHelper.ToString(rowView.Row[dateStr]);
          if (!CommonFunctions.IsZeroTimeString(planCell))
          {
            planCells.Add(planCell);
          }
        }

        planSumRow[dateStr] = TimeStringCol.CountHours(planCells);
      }
    }
    #endregion

    #region Time Issues
    /// <summary>
    /// Return the time issue list for planTime and agreedTime.
    /// To validate a plan - used by vacation planning edit
    /// </summary>
    public static IList<TimeIssue> GetTimeIssues(TimeStringCol planTime, TimeStringCol agreedTime)
    {
      IList<TimeIssue> issues = new List<TimeIssue>();

      // A null time counts as zero length and zero break; a time that is there but invalid gives
      // only a WrongValue issue, with no comparison.
      if ((planTime == null || planTime.IsValid) &&
        (agreedTime == null || agreedTime.IsValid))
      {
        // Check if planned time differs from the agreed
        // Plan calculates also breaktime into the length
        TimeSpan planLength = planTime != null ? planTime.Length :
          TimeSpan.Zero;
        TimeSpan agreedLength = agreedTime != null ? agreedTime.Length :
          TimeSpan.Zero;
        TimeSpan lengthDiff = planLength - agreedLength;

        string lengthDiffStr;
        if (lengthDiff == TimeSpan.Zero)
        {
          lengthDiffStr = string.Empty;
        }
        else
        {
          // TotalHours is used, not Hours, so a difference of a day or more is not wrapped; 25h30m
          // shows as "(+25:30)". The sign is written separately and both parts are taken as
          // absolute values.
          lengthDiffStr = string.Format(" ({0}{1:00}:{2:00})",
            lengthDiff > TimeSpan.Zero ? "+" : "-",
            Math.Abs((int)lengthDiff.TotalHours), Math.Abs(lengthDiff.Minutes));
        }

        if (planLength > agreedLength)
        {
          issues.Add(new TimeIssue(
            Resources.GetString("MoreThenAgreed") + lengthDiffStr,
            IssueType.Time, lengthDiff, true, false));
        }
        else if (planLength < agreedLength)
        {
          issues.Add(new TimeIssue(
            Resources.GetString("LessThenAgreed") + lengthDiffStr,
            IssueType.Time, lengthDiff, true, false));
        }

        // Break is a child issue - a separate issue is added only when break times
        // differ and plan end/start equeals agreded (otherwise the break is in a way related to
        // start-end beeing different as agreed)
        TimeSpan planBreak = planTime != null ? planTime.BreakLength : TimeSpan.Zero;
        TimeSpan agreedBreak = agreedTime != null ? agreedTime.BreakLength : TimeSpan.Zero;
        TimeSpan breakDiff = planBreak - agreedBreak;

        string breakDiffStr;
        if (breakDiff == TimeSpan.Zero)
        {
          breakDiffStr = string.Empty;
        }
        else
        {
          // Unlike the length text, this uses Hours, so a break difference of 24h or more loses
          // its whole days.
          breakDiffStr = string.Format(" ({0}{1:00}:{2:00})",
            breakDiff > TimeSpan.Zero ? "+" : "-",
            Math.Abs(breakDiff.Hours), Math.Abs(breakDiff.Minutes));
        }

        // A missing break is reported on its own, without a difference text, and comes before the
        // too-long and too-short checks.
        if (agreedBreak > TimeSpan.Zero && planBreak == TimeSpan.Zero)
        {
          issues.Add(new TimeIssue(Resources.GetString("MissingBreak"),
            IssueType.Break, breakDiff, true, false));
        }
        else if (planBreak > agreedBreak)
        {
          issues.Add(new TimeIssue(Resources.GetString("TooLongBreak") + breakDiffStr,
            IssueType.Break, breakDiff, true, false));
        }
        else if (planBreak < agreedBreak)
        {
          issues.Add(new TimeIssue(Resources.GetString("TooShortBreak") + breakDiffStr,
            IssueType.Break, breakDiff, true, false));
        }
      }
      else
      {
        issues.Add(new TimeIssue(Resources.GetString("WrongValue"),
          IssueType.WrongData, true, false));
      }

      return issues;
    }
    #endregion

    #region Read Final Plan
    /// <summary>
    /// Read agreed times, generate plan, read plan changes, insert holidays, mark changes,
    /// remove holidays
    /// </summary>
    /// <param name="employee"></param>
    /// <param name="agreedPlanNoHolidays"></param>
    /// <param name="agreedPlan"></param>
    /// <param name="planNoHolidays"></param>
    /// <param name="holidayCells"></param>
    /// <returns></returns>
    public Plan ReadFinalPlan(EmployeeRecord employee, Absences absences,
      DateTime startDate, DateTime endDate, out Plan agreedPlanNoHolidays,
      out Plan agreedPlan, out Plan planNoHolidays, out Hashtable holidayCells)
    {
      // Get edited agreed times (used at vacation planning tool) and apply them to the plan
      agreementSystem.GetEmplAgreedTimes(employee, ref startDate, ref endDate);

      Plan plan = GetWorkPlan(employee, startDate, endDate);
      PlanDetails planChanges = GetWorkPlanChanges(employee.EmployeeID, startDate, endDate);

      // Holidays are read and marked up to the day after endDate, so the last day's holidays are
      // included.
      HolidaysInPeriod holidays = holidaySystem.GeneratePeriodHolidays(startDate, endDate.AddDays(1));

      // Used to mark holiday cells, after the plan was merged with the plan changes
      holidayCells = new Hashtable();
      holidays.UpdateHolidayCells(ref holidayCells, startDate, endDate.AddDays(1));

      // Apply holiday rules to the agreed times - not to planned changes!
      // - so that when employee plans some times in a vacation, then the holiday
      // rules will not change it (e.g. vacation would allow 8:00-16:00, holiday
      // changes it to 8:00-15:00). Instead holidays will be shown in edit/print as
      // a separate row.
      // Rules also are applied to plan rows in validation.
      Rules.ApplyHolidayRules(ref plan, startDate, endDate, holidayCells);

      // Save plain plan for Validation (Break is not calculated into the
      // Length - adding it wouldn't make sense, because Validation checks breaks
      // 2 times then: for length minus break and for break for itself).
      // Also don't clear holidays - agreedTimes to be validated should be with holidays
      // No need to save AgreedPlan without changes too...
      agreedPlanNoHolidays = plan.Copy();
      
      // Make a copy of the entire plan data
      // The changes can have been saved in the database and we don't want to 
      // save these changes again.
      // The old plan is used for printing and it's also sent into assistant.
      // It needs the actual changes to be updated correctly

      // Also - if planned row have duplicates, 
      // they are copied in a copy - they are shown double when printing...
      planNoHolidays = plan.Copy();

      // Merge planned changes in the general plan data
      MergeWorkPlanChanges(ref planNoHolidays, planChanges);

      // Clear holidays from plan after having marked in cell attributes
      // Holidays are returned by clearHolidays, if they need to be inserted
      // by the calling method into the plan
      plan.ClearHolidays(startDate, endDate, holidayCells);

      // Use this plan to calculate sums
      agreedPlan = plan.Copy();

      // Changes are merged into the plan without holidays last; the holidays come back through
      // holidayCells.
      MergeWorkPlanChanges(ref plan, planChanges);

      return plan;
    }
    #endregion

    #region Validate Plan
    /// <param name="validRuleSetEditions"></param>
    /// <param name="rules"></param>
    /// <param name="plan"></param>
    /// <param name="agreedPlanNoHolidays"></param>
    /// <param name="allAgreedTimes">Can be read by Rules.ReadAgreedTimes</param>
    /// <param name="holidays"></param>
    /// <param name="absences"></param>
    /// <param name="absenceReasons"></param>
    /// <param name="allErrorMessages"></param>
    /// <returns>Returns true if the plan passed validation</returns>
    public bool ValidatePlan(ValidRuleSetEditions validRuleSetEditions, ValidRuleDefs rules,
      Plan plan, Plan agreedPlanNoHolidays, IDictionary<int, IList<AgreedTime>> allAgreedTimes,
      HolidaysInPeriod holidays, Absences absences, AbsenceReasons absenceReasons, 
      out IList<string> allErrorMessages)
    {      
      // Validate the agreedPlan:      
      //   - rules in ValidRuleSet are method calls in .NET. The methods get
      //   an AgreedTimes object, that contains the agreed timed for an employee
      //   and a Plan object, that contains all plans (planned changes + agreed,
      //   with or without an absence) as DataRows
      //   - the ValidRuleSets should be updated to the database
      bool isValid = false;
      allErrorMessages = new List<string>();
      
      // Done separately for each employee - AgreedTImes are specific for an employee
      ICollection<EmployeeRecord> employeeList = plan.GetEmployeeList();
      foreach (EmployeeRecord emplRec in employeeList)
      {
        SortedList<string, string> agreedErrMsgs = new SortedList<string, string>();
        SortedList<int, string> weeklyErrMsgs = new SortedList<int, string>();

        // Find employee row in agreed plan - to get the agreed times
        DataRow[] agreedRows = plan.FindEmployeeRows(emplRec.EmployeeID);

        // If the employee has no agreements - no validation needed
        if (emplRec.ValidRuleSetID != -1)
        {
          // Get first work week
          DateTime weekDate = plan.StartDate;

          double weeksWorkTime = 0d;

          // Calculate for each week
          while (weekDate < plan.EndDate)
          {
            IList<string> errorMessages = new List<string>();

            // Find the edition 
            DataRow validRuleSetEditionRow = validRuleSetEditions.GetEdition(
              emplRec.ValidRuleSetID, weekDate);

            if (validRuleSetEditionRow != null)
            {
              // If edition is null - a suitable edition is missing or a ruleset was 
              // deleted, but the employee wasnt updated (caused some clients an error)
              int validRuleSetEditionID = (int)validRuleSetEditionRow["EDITION_ID"];

              // Get a list of agreed times from the plan
              // (Get all the agreed times of the current employee for all the year.
              // Allows to calculate correctly the cross-border agreed periods, such 
              // as 32h-40h-40h-40h)
              IList<AgreedTime> agreedTimes = allAgreedTimes[emplRec.EmployeeID];

              // Get current agreed times
              AgreedTime agreedTime = AgreedTime.FindCurrent(weekDate,
                agreedTimes);

              // Agreement rules will be validated separately
              // for different agree lengths. They will be counted toghether at
              // the end of agreed time (not on the end of month)
              int weeksInCycle = agreedTime.WeeksInCycle;

              if (weeksInCycle > 0)
              {
                // Calculate cycle week
                int cycleWeekNr = CommonFunctions.CalculateCycleWeekNr(
                  agreedTime.StartDate, weekDate, agreedTime.WeeksInCycle);

                // Run rules validation from the ruleSet
                // This step gives the hours of the employees absence, acting
                // also as a base for the absence rules.
                double[] dayHours, dayBreakHours, dayRestHours;
                double maxRestHours;

                // agreedRows come from the plan, not from the agreed plan, so the hours that are
                // checked include planned changes and absences.
                double workTime = CountHours(agreedRows, agreedPlanNoHolidays, holidays,
                  absences, absenceReasons, weekDate, out dayHours, out dayBreakHours,
                  true, out dayRestHours, out maxRestHours);

                weeksWorkTime += workTime;

                // Validate weekly work times
                bool validationError = !agreementSystem.ValidateAgreement(
                  validRuleSetEditionID, rules, cycleWeekNr, workTime,
                  dayHours, dayBreakHours, dayRestHours, maxRestHours, ref errorMessages);

                if (validationError)
                {
                  int displayWeekNr = CommonFunctions.GetWeekNr(weekDate);
                  string weekStr = Resources.GetStringFormat("WeekNr", displayWeekNr);
                  // weeklyErrMsgs is keyed by the displayed week number; if two checked weeks give
                  // the same number, Add throws.
                  weeklyErrMsgs.Add(displayWeekNr, string.Format("   {0}:\n{1}", 
                    weekStr, CommonFunctions.BuildMessage(errorMessages, "      *", null)));
                }

                // error occurred
                isValid = isValid ? true : validationError;

                // move to next week
                weekDate = weekDate.AddDays(7);

                // If at agreed time end - run agreed times validation
                if (weekDate > agreedTime.EndDate)
                {
                  IList<string> agreedErrorMessages = new List<string>();

                  bool agreedValidationError = !agreementSystem.ValidateAgreement(
                    validRuleSetEditionID, rules, weeksWorkTime,
                    weeksInCycle, ref agreedErrorMessages);

                  if (agreedValidationError)
                  {
                    // To solve the error about agreedtime keys, that already
                    // exists this complex method of adding to the hashtable was 
                    // needed...
                    int startWeekNr = CommonFunctions.GetWeekNr(agreedTime.StartDate);
                    int endWeekNr = CommonFunctions.GetWeekNr(agreedTime.EndDate);

                    string weekRangeStr = string.Format("{0}..{1}",
                      Resources.GetStringFormat("WeekNr", startWeekNr),
                      Resources.GetStringFormat("WeekNr", endWeekNr));

                    // The key is the week-range text, and SortedList.Add throws if the same range
                    // shows up twice for one employee.
                    agreedErrMsgs.Add(weekRangeStr, string.Format("   {0}:\n{1}",
                      weekRangeStr, CommonFunctions.BuildMessage(agreedErrorMessages, "      *", null)));
                  }

                  // error occurred
                  isValid = isValid ? true : agreedValidationError;

                  // reset
                  weeksWorkTime = 0d;
                }
              }
              else
              {
                // Continue to next week
                weekDate = weekDate.AddDays(7);
              }
            }
            else
            {
              // Continue to next week
              weekDate = weekDate.AddDays(7);
            }
          }

          if (weeklyErrMsgs.Count > 0 || agreedErrMsgs.Count > 0)
          {
            StringBuilder msgBuilder = new StringBuilder();

            msgBuilder.AppendFormat("{0} \"{1}\":\n", 
              Resources.GetString("Employee"), emplRec.EmployeeName);

            if (weeklyErrMsgs.Count > 0)
            {
              msgBuilder.AppendLine(CommonFunctions.BuildMessage(weeklyErrMsgs.Values));
            }

            if (agreedErrMsgs.Count > 0)
            {
              msgBuilder.AppendLine(CommonFunctions.BuildMessage(agreedErrMsgs.Values));
            }

            allErrorMessages.Add(msgBuilder.ToString());
          }
        }
      }

      // Negated because isValid collects "an error occurred" rather than "valid"; an empty plan or
      // employees without rule sets give true.
      return !isValid;
    }
    #endregion

    #region Count Hours
    public double CountHours(DataRow[] employeePlanRows, Plan agreedPlanNoHolidays,
      HolidaysInPeriod holidays, Absences absences, AbsenceReasons absenceReasons,
      DateTime weekDate, out double[] dayHours, out double[] dayBreakHours, bool countRest,
      out double[] dayRestHours, out double maxRestHours)
    {
      double weekHours = 0d;
      dayHours = new double[7];
      // -1 marks a day with no worked time, so the rule checks can tell "no work" apart from
      // "worked with a zero break"; the first row that has time replaces -1, and later rows for
      // the same day add to it.
      dayBreakHours = new double[] { -1, -1, -1, -1, -1, -1, -1 };
      TimeSpan[] dayStarts = countRest ? new TimeSpan[7] : null;
      TimeSpan[] dayEnds = countRest ? new TimeSpan[7] : null;

      // Find start & end of buisness week
      DateTime weekStart = CommonFunctions.GetWeekStartDate(weekDate);
      DateTime weekEnd = CommonFunctions.GetWeekEndDate(weekDate);
      
      // One employee can have several plan rows, one per department, so hours from every row are
      // added together per day and per week.
      foreach (DataRow plannedRow in employeePlanRows)
      {
        // Read general employee data for this row.
        int employeeID = (int)plannedRow["EMPLOYEE_ID"];
        int departmentID = (int)plannedRow["DEP_ID"];
        string fiscalCountry = DataHelper.ToString(plannedRow["COUNTRY_CODE"]);

        // Find employee row in agreed plan
        DataRow agreedEplRow;
        // Agreed times are looked up by both employee and department; if there is no matching
        // agreed row, agreedPlanCol is built from null.
        agreedPlanNoHolidays.FindRow(employeeID, departmentID, out agreedEplRow);

        // Walk the week - all business days (Mon-Sun) from plan
        for (DateTime date = weekStart; date <= weekEnd; date = date.AddDays(1))
        {
          DayOfWeek dayOfWeek = date.DayOfWeek;
          string dateStr = date.ToString("yyyy-MM-dd");
          // dayNum is the DayOfWeek value, so Sunday is index 0 and Monday index 1, whatever day
          // the business week starts on; dayHours, dayBreakHours and the rest arrays all use this
          // order.
          int dayNum = (int)dayOfWeek;

          object planCell = plannedRow[dateStr];
          TimeStringCol planCol = new TimeStringCol(planCell.ToString());
          TimeStringCol agreedPlanCol = new TimeStringCol(
            agreedEplRow != null ? DataHelper.ToString(agreedEplRow[dateStr]) : null);

          // Read holiday data for the date
          DataRow holidayRow;
          bool isHoliday = holidays.FindRow(date, fiscalCountry, out holidayRow);

          // Read absence data for this cell
          DataRow[] absenceRows;
          absences.IsAbsenceCell(employeeID, dateStr, out absenceRows);

          TimeStringCol absenceCol = Absences.GetAbsenceScope(absenceRows,
            absenceReasons, date, planCol, agreedPlanCol, isHoliday, holidayRow);

          // Join plan data
          planCol = planCol.Join(absenceCol);

          // Holiday cells
          if (isHoliday)
          {
            TimeStringCol holidayCol = HolidaysInPeriod.GetHolidayTime(holidayRow, ref agreedPlanCol);
            planCol = planCol.Join(holidayCol);
          }

          // Only days whose joined time is longer than zero count, so a day with nothing worked
          // keeps its -1 break and takes no part in the rest-time start and end.
          if (planCol.Length > TimeSpan.Zero)
          {
            TimeSpan breakLength = planCol.BreakLength;
            double breakHours = breakLength.TotalHours;
            if (dayBreakHours[dayNum] == -1)
            {
              dayBreakHours[dayNum] = breakHours;
            }
            else
            {
              dayBreakHours[dayNum] += breakHours;
            }

            // Update countRest start and end times
            if (countRest)
            {
              AgreementSystem.UpdateDayStartEnd(planCol.MinStartTime,
                planCol.MaxEndTime, dayNum, ref dayStarts, ref dayEnds);
            }

            dayHours[(int)dayOfWeek] += planCol.Length.TotalHours;
            weekHours += planCol.Length.TotalHours;
          }
        }
      }
      
      if (countRest)
      {
        // Rest hours are worked out from each day's earliest start and latest end over all of the
        // employee's rows; without countRest both come back empty.
        dayRestHours = AgreementSystem.CountRestHours(dayStarts, dayEnds, out maxRestHours);
      }
      else
      {
        dayRestHours = null;
        maxRestHours = 0d;
      }

      return weekHours;
    }
    #endregion
  }
}
