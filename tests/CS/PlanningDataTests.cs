/*
 * Integration tests that load a small fixed data set into this class's own database once, then
 * drive the planning parts of the business and terminal layers against it and compare what comes
 * back, mostly as compact strings. The three static fields are initialized in textual order, so
 * the database exists before its connection string is read and before LoadDatabase runs its
 * inserts. Every test first calls Ready, directly or through Terminal, which touches Loaded and so
 * forces that load to finish before any facade is used. All tests share the loaded rows, and
 * several of them save rows of their own and delete them again. xUnit builds a fresh instance for
 * each test and calls Dispose after it, so the process-wide holiday cache is emptied between
 * tests.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using JALLEVIO.BRARALIX.BusinessFacade;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.TerminalFacade;
using JALLEVIO.BRARALIX.TerminalFacade.Data;
using Xunit;

/// <summary>
/// Agreements, work plans, holidays, absences, shift roles and default breaks on their own database,
/// loaded from db/ and reached through the SQL Server stand-in (stubs/SqlServer/start.sh must have run).
/// Employee 3001 (department 31, NO) works 08-16 with 30 minutes' break on weekdays from 2024-01-01;
/// 17 May is a Norwegian holiday; 15 May 2024 he is absent; 14 May 2024 is changed by hand to 10-14.
/// </summary>
public class PlanningDataTests : IDisposable
{
    /// <summary>
    /// Must stay first among the statics: Exec goes through Db, so a load running before this field
    /// is set would dereference null.
    /// </summary>
    static readonly TestDb Db = new TestDb("jallevio_plan");
    static readonly string ConnStr = Db.ConnStr;
    /// <summary>
    /// Evaluated once per process, on first use of the class; if any insert throws, the type
    /// initializer fails and every later access to the class fails with it.
    /// </summary>
    static readonly bool Loaded = LoadDatabase();

    static bool LoadDatabase()
    {
        // Only departments 31 and 32 get rows here; 33 and 34, used by employee 3004 and agreement
        // 4, appear only as department ids in those rows.
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME) VALUES (31, 'Kitchen'), (32, 'Bar')");
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, FULL_NAME, COUNTRY_CODE, START_DATE, POSITION_ID) VALUES (3001, 31, 'Berg', 'Ola', 'Ola Berg', 'NO', '2020-01-01', 4), " +
            "(3002, 32, 'Dahl', 'Eva', 'Eva Dahl', 'NO', '2020-01-01', 4), (3003, 31, 'Lie', 'Per', 'Per Lie', 'NO', '2020-01-01', 4), (3004, 33, 'Moe', 'Kari', 'Kari Moe', 'NO', '2020-01-01', 4)");
        // 3002 works evenings in the bar from the start of the employment, on Tuesdays as a cook (mark C); 3004 is agreed 08-12 in
        // department 33 and 16-22 in department 34 on Mondays.
        Exec("INSERT INTO AGREEMENTS (ID, EMPLOYEE_ID, NAME, START_DATE, IS_EMPLOYMENT_DATE) VALUES (1, 3001, 'Full time', '2024-01-01', 0), (2, 3002, 'Evenings', NULL, 1), (4, 3004, 'Split', '2024-01-01', 0)");
        // A time string reads from-to in hhmm, with an optional break in minutes after the colon.
        // Agreement 2's Tuesday carries the leading mark C, which is the TIMESTRING_MARK of the
        // Cook role inserted below.
        Exec("INSERT INTO AGREEMENT_DETAILS (AGREEMENT_ID, WEEK_NR, DEP_ID, MONDAY, TUESDAY, WEDNESDAY, THURSDAY, FRIDAY) VALUES (1, 1, 31, '0800-1600:030', '0800-1600:030', '0800-1600:030', '0800-1600:030', '0800-1600:030'), " +
            "(2, 1, 32, '1600-2200', 'C1600-2200', NULL, NULL, NULL), (4, 1, 33, '0800-1200', NULL, NULL, NULL, NULL), (4, 1, 34, '1600-2200', NULL, NULL, NULL, NULL)");
        // The manual plan has no break part, which is why the schedule shows 14 May with a break
        // of 0.
        Exec("INSERT INTO PLAN_DETAILS (EMPLOYEE_ID, DEP_ID, PLAN_DATE, PLANNED) VALUES (3001, 31, '2024-05-14', '1000-1400')");
        Exec("INSERT INTO HOLIDAY_EDITIONS (EDITION_ID, START_DATE, DESCRIPTION) VALUES (1, '2000-01-01', 'Norway')");
        // Type F is a fixed month and day. The R row counts DAYS_TO_ADD days from Easter and lasts
        // DAY_COUNT days: Easter 2024 is 31 March, minus 3 gives 28 March, and two days give 28
        // and 29 March, which the period-holiday test expects.
        Exec("INSERT INTO HOLIDAYS (EDITION_ID, COUNTRY_CODE, NAME, NAME_EN, TYPE, MONTH, DAY, RELATIVE_TO, DAYS_TO_ADD, DAY_COUNT, MOVE_TO_WORKDAY) VALUES " +
            "(1, 'NO', 'Grunnlovsdag', 'Constitution Day', 'F', 5, 17, NULL, NULL, 1, 0), (1, 'NO', 'Skjaertorsdag', 'Maundy Thursday', 'R', NULL, NULL, 'E', -3, 2, 0)");
        // Sick leave: at most one earlier sick leave within 30 days; paid 100 %, from the 4th day
        // 60 %, counting sick days of the 10 days before.
        Exec("INSERT INTO ABSENCE_REASONS (ID, NAME, NAME_EN, CODE, CODE_EN, TYPE, VALID_MAX_EVENTS, VALID_PERIODS, VALID_PERIOD_TYPE, PAY_PLAN, COUNT_PREV_EVENT_DAYS) VALUES (1, 'Syk', 'Sick', 'S', 'S', 1, 1, 30, 'D', '100,60(>3)', 10)");
        // Links reason 1 to itself; this row is what GetAbsenceReasonValidKeys hands to the
        // frequency validation.
        Exec("INSERT INTO ABSENCE_REASON_VALID_KEYS VALUES (1, 1)");
        // 3002's two sick leaves, 2-3 and 10-11 September, feed both the frequency test and the
        // pay-plan test.
        Exec("INSERT INTO ABSENCES (EMPLOYEE_ID, REASON_ID, DATE_FROM, DATE_TO) VALUES (3001, 1, '2024-05-15', '2024-05-15'), (3002, 1, '2024-09-02', '2024-09-03'), (3002, 1, '2024-09-10', '2024-09-11')");
        // The mark C ties this role to time strings that carry that letter, such as 3002's
        // Tuesdays.
        Exec("INSERT INTO SHIFT_ROLES (ROLE_ID, NAME, EXPERIENCE_YEARS, TIMESTRING_MARK) VALUES (1, 'Cook', 2, 'C')");
        // 08-20 for one cook in department 31 on 13 May; 3001's agreed 08-16 that Monday leaves
        // 16-20 uncovered, which the role-plan test expects as the issue.
        Exec("INSERT INTO SHIFT_ROLE_PLAN (DEP_ID, DATE, ROLE_ID, PLANNED) VALUES (31, '2024-05-13', 1, '0800-2000')");
        // New rows get database keys other than the table's own temporary ones.
        foreach (string table in new[] { "AGREEMENTS", "HOLIDAY_EDITIONS", "ABSENCE_REASONS", "SHIFT_ROLES", "DEFAULT_BREAK_SETS", "DEFAULT_BREAK_SET_EDITIONS" })
            Exec("ALTER TABLE " + table + " AUTO_INCREMENT = 50");
        // Returning true gives Ready something to assert; a failed load throws before this line
        // instead.
        return true;
    }

    // The holidays read here are cached for the whole process; other databases' tests must not see them.
    public void Dispose()
    {
        HolidaySystem.ClearGeneratedPeriodHolidays();
    }

    /// <summary>
    /// Returns what the database returns, so a SELECT can be read as a scalar with Convert.ToInt32.
    /// </summary>
    static object Exec(string sql) => Db.Exec(sql);

    /// <summary>
    /// Builds a fresh terminal interface on this class's connection string for each call, after
    /// Ready has checked the load.
    /// </summary>
    static TerminalInterface Terminal()
    {
        Ready();
        return new TerminalInterface(ConnStr);
    }

    static void Ready()
    {
        // Reading Loaded is what triggers the one-time load.
        Assert.True(Loaded);
        TestDb.OnNorwegianDesktop();
    }

    /// <summary>
    /// Orders rows by date and prints each as employee/department:day of month:from-to/break, hours
    /// with at most one decimal; 13 May, 08-16, half an hour becomes 3001/31:13:8-16/0.5. LINQ's
    /// OrderBy is stable, so rows of the same date keep the schedule's own order, which the
    /// department test relies on.
    /// </summary>
    static string Rows(Schedule schedule)
    {
        return string.Join(" ", schedule.Rows.Cast<DataRow>().OrderBy(r => (DateTime)r["Date"]).Select(r =>
            string.Format("{0}/{1}:{2:dd}:{3:0.#}-{4:0.#}/{5:0.#}", r["EmployeeId"], r["DepartmentId"], r["Date"], r["From"], r["To"], r["Break"])));
    }

    [Fact]
    public void EmployeeScheduleTakesAgreementChangesHolidaysAndAbsences()
    {
        Schedule schedule;
        ScheduleBreaks breaks;
        // Trace of the expected rows: 13 May gives the full agreed day although the range starts
        // at 09:00; 14 May takes the manual 10-14 with no break; 15 May is left out for the
        // absence; 16 May is agreed; 17 May is left out as the Constitution Day holiday.
        Terminal().GenerateSchedule(3001, new DateTime(2024, 5, 13, 9, 0, 0), new DateTime(2024, 5, 17), out schedule, out breaks);
        Assert.Equal("3001/31:13:8-16/0.5 3001/31:14:10-14/0 3001/31:16:8-16/0.5", Rows(schedule));
    }

    [Fact]
    public void DepartmentListScheduleJoinsTheDepartmentsPlans()
    {
        Schedule schedule;
        ScheduleBreaks breaks;
        // 3002's Tuesday string C1600-2200 comes out as 16-22, with the mark dropped from the
        // times. 3003 works in department 31 but has no agreement, so produces no rows.
        Terminal().GenerateDepSchedule(new List<int> { 31, 32 }, new DateTime(2024, 5, 13), new DateTime(2024, 5, 14), out schedule, out breaks);
        Assert.Equal("3001/31:13:8-16/0.5 3002/32:13:16-22/0 3001/31:14:10-14/0 3002/32:14:16-22/0", Rows(schedule));
    }

    [Fact]
    public void PeriodHolidaysAreGeneratedFromFixedAndEasterDays()
    {
        // March to May 2024 holds both Maundy Thursday days, 28 and 29 March, and 17 May. The
        // names are sorted as strings because the row order is not asserted.
        DataTable holidays = Terminal().GeneratePeriodHolidays(new DateTime(2024, 3, 1), new DateTime(2024, 5, 31));
        Assert.Equal("2024-03-28 Maundy Thursday, 2024-03-29 Maundy Thursday, 2024-05-17 Constitution Day", string.Join(", ",
            holidays.Rows.Cast<DataRow>().Select(r => string.Format("{0:yyyy-MM-dd} {1}", r["DATE"], r["NAME_EN"])).OrderBy(s => s)));
    }

    [Fact]
    public void PeriodHolidaysTakeAHolidayWithoutEnglishNameOnTheLeapDay()
    {
        // A row without an English name; the assertion reads NAME, not NAME_EN.
        Exec("INSERT INTO HOLIDAYS (EDITION_ID, COUNTRY_CODE, NAME, NAME_EN, TYPE, MONTH, DAY, DAY_COUNT, MOVE_TO_WORKDAY) VALUES (1, 'SE', 'Skottdagen', NULL, 'F', 2, 29, 1, 0)");
        try
        {
            TerminalInterface terminal = Terminal();
            Assert.Equal("2024-02-29 Skottdagen", string.Join(", ", terminal.GeneratePeriodHolidays(new DateTime(2024, 2, 1), new DateTime(2024, 2, 29)).Rows.Cast<DataRow>()
                .Select(r => string.Format("{0:yyyy-MM-dd} {1}", r["DATE"], r["NAME"]))));
            // February 2025 has no 29th, so this fixed-date holiday yields no row at all.
            Assert.Empty(terminal.GeneratePeriodHolidays(new DateTime(2025, 2, 1), new DateTime(2025, 2, 28)).Rows);
        }
        finally
        {
            // Runs even when an assertion fails, so later tests do not get this holiday.
            Exec("DELETE FROM HOLIDAYS WHERE NAME = 'Skottdagen'");
        }
    }

    /// <summary>
    /// Takes alternating column names and values; an odd count throws when nameValues[i + 1] runs
    /// past the end. The row is returned so that its key can be copied into child rows before
    /// anything is saved.
    /// </summary>
    static DataRow Add(DataTable table, params object[] nameValues)
    {
        DataRow row = table.NewRow();
        for (int i = 0; i < nameValues.Length; i += 2) row[(string)nameValues[i]] = nameValues[i + 1];
        table.Rows.Add(row);
        return row;
    }

    [Fact]
    public void AgreementsAndWeekPlansAreSavedChangedAndDeleted()
    {
        Ready();
        AgreementSystem system = new AgreementSystem();
        // Starts from 3003's agreements, of which there are none.
        Agreements agreements = system.GetAgreements("3003", false, false);
        DataRow agreement = Add(agreements, "EMPLOYEE_ID", 3003, "NAME", "Part time", "START_DATE", new DateTime(2024, 1, 1), "IS_EMPLOYMENT_DATE", false);
        system.UpdateAgreements(agreements);
        // Saving writes the database key back into the same row, the first one after the
        // AUTO_INCREMENT set to 50.
        Assert.Equal(50, agreement["ID"]);

        AgreementDetails details = system.GetAgreementDetails(3003);
        // The agreement id is written as 50 directly, which holds only because of the check just
        // above.
        DataRow week = Add(details, "AGREEMENT_ID", 50, "WEEK_NR", (byte)1, "DEP_ID", 31, "MONDAY", "0900-1300");
        system.UpdateAgreementDetails(details);
        week["DEP_ID"] = 32;
        week["MONDAY"] = "1000-1400";
        // A second save of the same row must update it, not insert a second one; Single below
        // fails on two rows.
        system.UpdateAgreementDetails(details);
        DataRow saved = system.GetAgreementDetails(3003).Rows.Cast<DataRow>().Single();
        Assert.Equal(new object[] { 50, (byte)1, 32, "1000-1400" }, new[] { saved["AGREEMENT_ID"], saved["WEEK_NR"], saved["DEP_ID"], saved["MONDAY"] });

        // The week row is deleted and saved before its agreement.
        week.Delete();
        system.UpdateAgreementDetails(details);
        agreement.Delete();
        system.UpdateAgreements(agreements);
        // A sum of both counts, so it is zero only when the agreement and its week rows are both
        // gone.
        Assert.Equal(0, system.GetAgreements("3003", false, false).Rows.Count + system.GetAgreementDetails(3003).Rows.Count);
    }

    [Fact]
    public void WorkPlanChangesAreSavedReadAndDeleted()
    {
        Ready();
        WorkPlanSystem system = new WorkPlanSystem();
        // 3 June 2024, on which 3003 has no earlier change.
        DateTime day = new DateTime(2024, 6, 3);
        PlanDetails changes = system.GetWorkPlanChanges(3003, day, day);
        DataRow change = Add(changes, "EMPLOYEE_ID", 3003, "DEP_ID", 31, "PLAN_DATE", day, "PLANNED", "0700-1500");
        system.UpdateWorkPlanChanges(changes);
        change["PLANNED"] = "0700-1200";
        system.UpdateWorkPlanChanges(changes);
        // The department query joins the employee's name and must return the key the save wrote
        // back into the change row.
        DataRow saved = system.GetDepartmentWorkPlanChanges(31, day, day).Rows.Cast<DataRow>().Single();
        Assert.Equal(new object[] { change["PLAN_DETAIL_ID"], "0700-1200", "Per Lie" }, new[] { saved["PLAN_DETAIL_ID"], saved["PLANNED"], saved["EMPLOYEE_NAME"] });
        change.Delete();
        system.UpdateWorkPlanChanges(changes);
        // After the deletion the same single-day query finds nothing.
        Assert.Empty(system.GetWorkPlanChanges(3003, day, day).Rows);
    }

    [Fact]
    public void HolidayMaintenanceSavesANewEditionAndClearsTheTimeBankOfItsDays()
    {
        Ready();
        // Stored balances for 24, 25 and 27 December 2025; per the check below, saving a holiday
        // on 25 December removes 24 and 25 and keeps 27.
        Exec("INSERT INTO TIMEBANK_PRECALC (EMPLOYEE_ID, DATE, MINUTES) VALUES (3001, '2025-12-24', 60), (3001, '2025-12-25', 60), (3001, '2025-12-27', 60)");
        HolidaySystem system = new HolidaySystem();
        HolidayEditions editions = system.GetHolidayEditions();
        Holidays holidays = system.GetHolidays(false);
        // The edition gets only a temporary key here, which the holiday row below copies.
        DataRow edition = Add(editions, "START_DATE", new DateTime(2025, 1, 1), "DESCRIPTION", "2025");
        Add(holidays, "EDITION_ID", edition["EDITION_ID"], "COUNTRY_CODE", "NO", "NAME", "1. juledag", "NAME_EN", "Christmas Day", "TYPE", "F",
            "MONTH", (byte)12, "DAY", (byte)25, "DAY_COUNT", (byte)1, "MOVE_TO_WORKDAY", false);
        // Editions and holidays are saved in one call, so the holiday's edition reference must be
        // replaced by the saved edition's key, 50.
        system.UpdateHolidays(editions, holidays);

        Assert.Equal(50, Convert.ToInt32(Exec("SELECT EDITION_ID FROM HOLIDAYS WHERE NAME_EN = 'Christmas Day'")));
        Assert.Equal("2025-12-25", string.Join(",", system.GeneratePeriodHolidays(new DateTime(2025, 12, 1), new DateTime(2025, 12, 31)).Rows.Cast<DataRow>().Select(r => ((DateTime)r["DATE"]).ToString("yyyy-MM-dd"))));
        // December 2024 still falls under edition 1 from 2000, which has only 17 May and Maundy
        // Thursday, so it yields no holiday.
        Assert.Empty(system.GeneratePeriodHolidays(new DateTime(2024, 12, 1), new DateTime(2024, 12, 31)).Rows);
        // The holiday and the day before it are taken out of the stored time bank.
        Assert.Equal(1, Convert.ToInt32(Exec("SELECT COUNT(*) FROM TIMEBANK_PRECALC")));
    }

    [Fact]
    public void AbsenceReasonsKeepTheirAlarmsAndValidKeysAndSumTheAbsences()
    {
        Ready();
        AbsenceSystem system = new AbsenceSystem();
        AbsenceReasons reasons = system.GetAbsenceReasons();
        AbsenceAlarmDefs alarmDefs = system.GetAbsenceAlarmDefs();
        AbsenceReasonValidKeys validKeys = system.GetAbsenceReasonValidKeys();
        // Reason, alarm definition and valid key are filled in memory and linked through the
        // reason's temporary key before one save.
        DataRow reason = Add(reasons, "NAME", "Ferie", "NAME_EN", "Vacation", "CODE", "F", "CODE_EN", "V", "TYPE", 2);
        Add(alarmDefs, "REASON_ID", reason["ID"], "MESSAGE", "Long vacation", "PERIODS", (byte)2, "PERIOD_TYPE", "W", "DIRECTION", "A", "FROM_POINT", "S");
        Add(validKeys, "REASON_ID", reason["ID"], "VALID_REASON_ID", 1);
        system.UpdateAbsenceReasons(reasons, alarmDefs, validKeys);
        // After the save all three tables carry the reason's database key, 50.
        Assert.Equal(50, reason["ID"]);
        Assert.Equal(50, system.GetAbsenceAlarmDefs().Rows.Cast<DataRow>().Single()["REASON_ID"]);
        Assert.Single(system.GetAbsenceReasonValidKeys().Select("REASON_ID = 50 AND VALID_REASON_ID = 1"));

        Absences absences = system.GetEmployeeAbsences(3003);
        DataRow absence = Add(absences, "EMPLOYEE_ID", 3003, "REASON_ID", 50, "DATE_FROM", new DateTime(2024, 7, 1), "DATE_TO", new DateTime(2024, 7, 10));
        system.UpdateAbsences(absences);
        absence["DATE_TO"] = new DateTime(2024, 7, 12);
        system.UpdateAbsences(absences);
        DataRow sum = system.GetEmployeeAbsenceReasonSum(3003, new DateTime(2024, 7, 5), new DateTime(2024, 7, 31)).Rows.Cast<DataRow>().Single();
        // The absence now runs 1-12 July; clipped to the asked range 5-31 July that is 5 to 12
        // July, 8 days, in 1 absence.
        Assert.Equal(new object[] { 50, 8, 1 }, new[] { sum["ID"], sum["DAY_COUNT"], sum["ABSENCE_COUNT"] });
        // An absence with no end yet counts its days up to the date given for it.
        DataRow open = Add(absences, "EMPLOYEE_ID", 3003, "REASON_ID", 50, "DATE_FROM", new DateTime(2024, 8, 1));
        // Counting 1 to 7 August inclusive gives 7.
        system.UpdateAbsenceDayHourCount(open, system.GetAbsenceReasons(), new DateTime(2024, 8, 7), "NO");
        Assert.Equal(7, open["DAY_COUNT"]);

        AbsenceAlarms alarms = system.GetAbsenceAlarms();
        // Uses the absence's saved key and the id of the first alarm definition as read back from
        // the database.
        Add(alarms, "ABSENCE_ID", absence["ID"], "DEF_ID", system.GetAbsenceAlarmDefs().Rows[0]["ID"], "HANDLED_BY", "anne", "NOTE", "ok");
        system.UpdateAbsenceAlarms(alarms);
        Assert.Equal("anne", system.GetAbsenceAlarms().Rows.Cast<DataRow>().Single()["HANDLED_BY"]);
    }

    [Fact]
    public void ShiftRolesWithSkillsPositionsAndRolePlanAreSaved()
    {
        Ready();
        ShiftRoleSystem system = new ShiftRoleSystem();
        ShiftRoles roles = system.GetShiftRoles();
        ShiftRoleSkills skills = system.GetShiftRoleSkills();
        ShiftRolePositions positions = system.GetShiftRolePositions();
        DataRow role = Add(roles, "NAME", "Chef", "TIMESTRING_MARK", "K");
        Add(skills, "ROLE_ID", role["ROLE_ID"], "SKILL_ID", 7, "GRADE", (byte)3);
        Add(positions, "ROLE_ID", role["ROLE_ID"], "POSITION_ID", 4);
        // Role, skill and position rows are saved together, and the two child tables must take the
        // role's new key, 50.
        system.UpdateShiftRoles(roles, skills, positions);
        Assert.Equal(new object[] { 50, 50 }, new[] { system.GetShiftRoleSkills().Rows[0]["ROLE_ID"], system.GetShiftRolePositions().Rows[0]["ROLE_ID"] });

        DateTime day = new DateTime(2024, 5, 20);
        ShiftRolePlan plan = system.GetShiftRolePlan(31, day, day);
        // Sets the plan value for department, day and the saved role 50.
        plan.UpdateRowPlanValue(31, day, 50, "0800-1600");
        system.UpdateShiftRolePlan(plan);
        DataRow saved = system.GetShiftRolePlan(31, day, day).Rows.Cast<DataRow>().Single();
        Assert.Equal(new object[] { 50, "0800-1600" }, new[] { saved["ROLE_ID"], saved["PLANNED"] });
        // The dictionary maps a time-string mark to the role name.
        Assert.Equal("Chef", system.GetShiftRoles().GetTimeStringMarkDictionary()["K"]);
    }

    [Fact]
    public void DefaultBreakSetsEditionsAndDefinitionsAreSavedAndDeletedTogether()
    {
        Ready();
        DefaultBreakSystem system = new DefaultBreakSystem();
        DefaultBreakSets sets = system.GetDefaultBreakSets();
        DefaultBreakSetEditions editions = system.GetDefaultBreakSetEditions();
        DefaultBreakDefs defs = system.GetDefaultBreakDefs();
        DataRow set = Add(sets, "NAME", "Kitchen breaks");
        DataRow edition = Add(editions, "SET_ID", set["SET_ID"], "START_DATE", new DateTime(2024, 1, 1));
        Add(defs, "EDITION_ID", edition["EDITION_ID"], "BREAK_PLAN", "1200-1230");
        // Set, edition and definition are saved in one call, each child taking the key its parent
        // got.
        system.UpdateDefaultBreak(sets, editions, defs);
        Assert.Equal(50, system.GetDefaultBreakSetEditions().Rows.Cast<DataRow>().Single()["SET_ID"]);
        Assert.Equal(50, system.GetDefaultBreakDefs().Rows.Cast<DataRow>().Single()["EDITION_ID"]);

        // The editions and definitions of set 50 are deleted through DeleteSet, and the set row
        // itself below, before one update.
        editions.DeleteSet(50, defs);
        set.Delete();
        system.UpdateDefaultBreak(sets, editions, defs);
        // The leading empty string makes each + a string concatenation, so three empty tables
        // print as 000 rather than adding to 0.
        Assert.Equal("000", "" + system.GetDefaultBreakSets().Rows.Count + system.GetDefaultBreakSetEditions().Rows.Count + system.GetDefaultBreakDefs().Rows.Count);
    }

    [Fact]
    public void SickLeaveTooOftenFailsTheFrequencyValidation()
    {
        Ready();
        AbsenceSystem system = new AbsenceSystem();
        // Employee 3002 is the one with sick leaves on 2-3 and 10-11 September.
        EmployeeRecord employee = new EmployeeRecord(new EmployeeSystem().GetEmployees(3002).Rows[0]);
        bool error;
        int maxEvents, periodLength, otherCount;
        AbsenceValidationPeriodType periodType;
        string otherText;
        // Reason 1 allows 1 earlier event in 30 days. A new sick day on 20 September finds both
        // September leaves in its 30 days, 2 events against a maximum of 1, so error is set.
        system.AbsenceFrequencyValidate(this, employee, 1, null, null, system.GetAbsenceReasons(), system.GetAbsenceReasonValidKeys(),
            new DateTime(2024, 9, 20), new DateTime(2024, 9, 20), true, false, false, out error, out maxEvents, out periodLength, out periodType, out otherCount, out otherText);
        Assert.True(error);
        Assert.Equal(2, otherCount);
        // Thirty days before 5 October starts at 5 September, so only 10-11 September counts: 1
        // event, no error.
        system.AbsenceFrequencyValidate(this, employee, 1, null, null, system.GetAbsenceReasons(), system.GetAbsenceReasonValidKeys(),
            new DateTime(2024, 10, 5), new DateTime(2024, 10, 5), true, false, false, out error, out maxEvents, out periodLength, out periodType, out otherCount, out otherText);
        Assert.False(error);
        Assert.Equal(1, otherCount);
    }

    [Fact]
    public void TodaysAlarmsFindAbsencesStartingWithinAWeek()
    {
        Ready();
        AbsenceSystem system = new AbsenceSystem();
        Absences absences = system.GetEmployeeAbsences(3001);
        // Starts in 3 days, inside the definition's one week; the next row starts in 10 days,
        // outside it. Both dates follow today's date.
        DataRow soon = Add(absences, "EMPLOYEE_ID", 3001, "REASON_ID", 1, "DATE_FROM", DateTime.Today.AddDays(3), "DATE_TO", DateTime.Today.AddDays(4));
        Add(absences, "EMPLOYEE_ID", 3001, "REASON_ID", 1, "DATE_FROM", DateTime.Today.AddDays(10), "DATE_TO", DateTime.Today.AddDays(11));
        system.UpdateAbsences(absences);
        // The definition is only built in memory and never saved; its ID, filled when the row is
        // added, is the key of the returned Hashtable.
        AbsenceAlarmDefs defs = new AbsenceAlarmDefs();
        Add(defs, "REASON_ID", 1, "MESSAGE", "Sick leave ahead", "PERIODS", (byte)1, "PERIOD_TYPE", "W", "DIRECTION", "B", "FROM_POINT", "S");
        AbsenceAlarms alarms;
        System.Collections.Hashtable found = system.FindTodaysAlarmAbsences(defs, out alarms);
        // The hashtable maps the definition's ID to an Absences table that must hold only the
        // absence 3 days ahead.
        Assert.Equal(soon["ID"], ((Absences)found[defs.Rows[0]["ID"]]).Rows.Cast<DataRow>().Single()["ID"]);
        Assert.Empty(alarms.Rows);
    }

    [Fact]
    public void RolePlanIssuesShowTheRoleTimeNoPlannedEmployeeCovers()
    {
        Ready();
        DateTime day = new DateTime(2024, 5, 13);
        ShiftRoleSystem system = new ShiftRoleSystem();
        // On 13 May department 31 has 3001's agreed 08-16; 3003 has no agreement.
        Plan plan = new WorkPlanSystem().GetDepartmentWorkPlan(31, null, day, day);
        ShiftRolePlanEmployees chosen;
        ShiftRolePlanIssues issues = system.FindRolePlanIssues(system.GetShiftRolePlan(31, day, day), plan, system.GetShiftRoles(), system.GetShiftRoleSkills(),
            system.GetShiftRolePositions(), new AbsenceSystem().GetDepartmentAbsences(31, day, day, true, false), new DepartmentSystem().GetDepartments(), out chosen);
        // The role plan asks for one cook 08-20 and 3001 covers 08-16, so the issue is 16-20.
        Assert.Equal("Cook 1 (1600-2000)", issues.Rows.Cast<DataRow>().Select(r => r["ROLE_NAME"] + " " + r["ISSUE_TIME_TEXT"]).Single());
        Assert.Equal(3001, chosen.Rows.Cast<DataRow>().Single()["EMPLOYEE_ID"]);
    }

    [Fact]
    public void DepartmentShareFollowsTheAgreedTimeWorkedInEachDepartment()
    {
        Ready();
        DateTime day = new DateTime(2024, 5, 13);
        AgreementSystem system = new AgreementSystem();
        Plan plan = new WorkPlanSystem().GetEmployeeListWorkPlan(new EmployeeSystem().GetEmployees(3004), null, day, day);
        // Copied before the change below, so the copy keeps the agreed day for comparison.
        Plan agreed = plan.Copy();
        DataRow bar;
        // Plan rows are found by employee and department, and each day is a column named by its
        // date.
        plan.FindRow(3004, 34, out bar);
        bar["2024-05-13"] = "1600-2000";
        System.Collections.Hashtable worked = system.CalculateEmplAgreedWorkedTimes(3004, plan, agreed, new Absences(), new AbsenceReasons(), new System.Collections.Hashtable());
        // 0.5 for department 33, although 3004's agreed Monday is 4 hours there and 6 hours in
        // department 34.
        double defaultShare = system.CalculateDefaultDepShare(3004, 33, agreed, day);
        Assert.Equal(0.5, defaultShare);
        // Worked 4 hours in each department: 4 / (4 + 4) = 0.5.
        Assert.Equal(0.5, system.CalculateWorkingDepartmentShare(33, (IList<CalcAgreedWorkedTime>)worked["2024-05-13"], defaultShare));
        bar["2024-05-13"] = "1600-2200";
        worked = system.CalculateEmplAgreedWorkedTimes(3004, plan, agreed, new Absences(), new AbsenceReasons(), new System.Collections.Hashtable());
        // Worked 4 hours in 33 and 6 in 34: 4 / 10 = 0.4, compared to six decimals.
        Assert.Equal(0.4, system.CalculateWorkingDepartmentShare(33, (IList<CalcAgreedWorkedTime>)worked["2024-05-13"], defaultShare), 6);
    }

    [Fact]
    public void PlanSummaryAddsTheEmployeesDepartmentsAndTimeIssuesShowShortDays()
    {
        Ready();
        DateTime day = new DateTime(2024, 5, 13);
        WorkPlanSystem system = new WorkPlanSystem();
        PlanSum sum = system.SummarizeOnEmployee(system.GetEmployeeListWorkPlan(new EmployeeSystem().GetEmployees(3004), null, day, day), day, day);
        // 4 hours in department 33 plus 6 in department 34 give 10 for the employee.
        Assert.Equal(10.0, Convert.ToDouble(sum.Rows.Cast<DataRow>().Single()["2024-05-13"]));
        // A 4-hour time string set against a 6-hour one gives -120 minutes, which the text shows
        // as -02:00.
        TimeIssue issue = WorkPlanSystem.GetTimeIssues(new TimeStringCol("1600-2000"), new TimeStringCol("1600-2200")).Single();
        Assert.Equal(-120.0, Convert.ToDouble(issue.IssueValue));
        Assert.EndsWith("(-02:00)", issue.Text);
    }

    [Fact]
    public void PayPlanCountsTheSickDaysJustBefore()
    {
        Ready();
        AbsenceSystem system = new AbsenceSystem();
        DateTime start = new DateTime(2024, 9, 5), end = new DateTime(2024, 9, 30);
        // From 5 September on only the 10-11 September leave is returned; the 2-3 September leave
        // lies before the range.
        Absences absences = system.GetEmployeeAbsences(3002, start, end, true);
        system.UpdatePayPlans(absences, system.GetAbsenceReasons(), start, end, (d, e) => true, (d, e) => false);
        AbsencePayPlan payPlan = (AbsencePayPlan)absences.Rows.Cast<DataRow>().Single()["PAY_PLAN"];
        // The pay plan looks back 10 days and finds 2-3 September. 10 September is the third sick
        // day, still 100 %; 11 September is the fourth, and from then on 60 % applies.
        Assert.Equal(100, payPlan.GetCalculatedProcent(new DateTime(2024, 9, 10)));
        Assert.Equal(60, payPlan.GetCalculatedProcent(new DateTime(2024, 9, 11)));
    }

    [Fact]
    public void AvailableVacationDaysAreTheYearsDaysLessThoseTaken()
    {
        Ready();
        // A yearly vacation reason whose year starts on 1 January, with 25 days.
        Exec("INSERT INTO ABSENCE_REASONS (ID, NAME, NAME_EN, CODE, CODE_EN, TYPE, PERIOD_TYPE, PERIOD_START_TYPE, PERIOD_START_MONTH, PERIOD_START_DAY, DAY_COUNT_RULE) VALUES (2, 'Ferie', 'Holiday', 'H', 'H', 2, 'Y', 'F', 1, 1, '25')");
        // 5 days in July 2024 and 5 in July 2023.
        Exec("INSERT INTO ABSENCES (EMPLOYEE_ID, REASON_ID, DATE_FROM, DATE_TO) VALUES (3002, 2, '2024-07-01', '2024-07-05'), (3002, 2, '2023-07-03', '2023-07-07')");
        AbsenceSystem system = new AbsenceSystem();
        EmployeeRecord employee = new EmployeeRecord(new EmployeeSystem().GetEmployees(3002).Rows[0]);
        AbsencePeriods periods;
        int periodDays, transferDays;
        bool continuous;
        // 3002 started in 2020, so the periods run from 2020 to 2024; the returned total 115 is
        // periodDays 20 plus transferDays 95.
        int available = system.CountAvailableAbsenceDays(employee, new DateTime(2024, 8, 1), system.GetAbsenceReasons().Rows.Find(2), null, out periods, out periodDays, out transferDays, out continuous);
        // 2024: 25 less 5 taken; carried over: 25 a year from 2020 to 2022 and 20 of 2023.
        Assert.Equal("115 20 95", available + " " + periodDays + " " + transferDays);
    }
}
