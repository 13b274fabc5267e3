/*
 * Integration tests that run the terminal interface and the employee, registration, contact and
 * terminal systems against one shared database, filled once per process. The static fields
 * initialize in order: the database handle, its connection string, then LoadDatabase. LoadDatabase
 * clears employees and terminals, then inserts a small set of departments, employees, contacts,
 * terminals, messages and registrations. Every test calls Terminal first, which checks the load
 * and applies the desktop settings before returning an interface on the connection string; tests
 * of the other systems call it only for those effects. All tests share the same rows, so many
 * assertions depend on exact fixture contents, and several tests delete or restore what they
 * wrote.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using JALLEVIO.BRARALIX.BusinessFacade;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;
using JALLEVIO.BRARALIX.TerminalFacade;
using JALLEVIO.BRARALIX.TerminalFacade.Data;
using Xunit;

/// <summary>
/// Employees, contacts, terminals, terminal messages and registrations on their own database, loaded
/// from db/ and reached through the SQL Server stand-in (stubs/SqlServer/start.sh must have run).
/// Departments 41 and 42, virtual group 43; employees 4001 (41, NO), 4002 (41, SE, left in 2021),
/// 4003 (42, NO), 4004 (43, NO); terminals 1 and 2 (clocks) and 3 (the CMS).
/// </summary>
public class EmployeeDataTests
{
    /// <summary>
    /// Static initializers run in the order written, so Db must come before ConnStr and before
    /// Loaded, whose load calls Exec on Db. If Loaded were moved above Db, Exec would run against a
    /// null handle.
    /// </summary>
    static readonly TestDb Db = new TestDb("jallevio_emp");
    static readonly string ConnStr = Db.ConnStr;
    /// <summary>
    /// Reading any static of the class triggers this single load for the whole run; Terminal
    /// asserts on the flag before a test touches the database.
    /// </summary>
    static readonly bool Loaded = LoadDatabase();
    /// <summary>
    /// 13 May 2024 is a Monday; it is the clocking day and the start of the message window in the
    /// tests below.
    /// </summary>
    static readonly DateTime May13 = new DateTime(2024, 5, 13);

    /// <summary>
    /// Inserts follow the links between tables: departments before the employees in them, and
    /// employees before their contacts, addresses and registrations. Terminals come before the
    /// department links and messages that refer to them. Its true result is stored in Loaded, which
    /// Terminal asserts.
    /// </summary>
    static bool LoadDatabase()
    {
        Exec("DELETE FROM EMPLOYEES"); // the reference data's own rows would be counted and listed too
        // Terminals are cleared too, so GetTerminals lists exactly terminals 1, 2 and 3, and the
        // terminals added by the last test are the only ones with ids from 50.
        Exec("DELETE FROM TERMINALS");
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, FULL_NAME, DEP_TYPE) VALUES (41, 'Shop', 'Demo Shop', 'D'), (42, 'Store', 'Demo Store', 'D'), (43, 'Group', 'Demo Group', 'V')");
        // Each employee covers a case. 4001 is the only one with a salary number, giro,
        // municipality and birth date. 4002 ended in 2021, so the lists that leave out former
        // employees skip it. 4003 and 4004 have nulls for the null-value tests. Card ids '17',
        // 'X9' and '23' are what the free-card and card-existence tests work from.
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, FULL_NAME, COUNTRY_CODE, START_DATE, END_DATE, CARD_ID, SALARY_NR, GIRO, MUNICIPALITY_ID, BIRTH_DATE) VALUES "
            + "(4001, 41, 'Berg', 'Ola', 'Ola Berg', 'NO', '2020-01-01', NULL, '17', 'S1', '1234.56.78903', 301, '1980-06-15'), (4002, 41, 'Dahl', 'Eva', 'Eva Dahl', 'SE', '2019-01-01', '2021-01-01', 'X9', NULL, NULL, NULL, NULL), "
            + "(4003, 42, 'Lie', 'Per', 'Per Lie', 'NO', '2020-01-01', NULL, '23', NULL, NULL, NULL, NULL), (4004, 43, 'Moe', 'Kari', 'Kari Moe', 'NO', '2020-01-01', NULL, NULL, NULL, NULL, NULL, NULL)");
        // 4002 gets no contact here, so the contact-saving test starts and ends with an empty list
        // for that employee.
        Exec("INSERT INTO EMPLOYEE_CONTACTS (EMPLOYEE_ID, TYPE_ID, VALUE) VALUES (4001, 1, '+4791111111'), (4003, 1, '+4793333333'), (4004, 1, '+4794444444')");
        // 4003's only address is in SE while the employee row says NO, so a search by address
        // country and one by employee country give different names for the same person.
        Exec("INSERT INTO EMPLOYEE_ADDRESSES (EMPLOYEE_ID, STREET, CITY, COUNTRY_CODE) VALUES (4003, 'Storgatan 1', 'Lund', 'SE')");
        // Terminal 3 is the CMS type that the NoCMS queries drop. The tests expect REP_TERMINALS
        // '2' on terminal 1 to give [2], and '*' on terminal 2 to give [1]: the other clock
        // terminal, not terminal 3.
        Exec("INSERT INTO TERMINALS (ID, NAME, TYPE, REP_TERMINALS) VALUES (1, 'Front', 3, '2'), (2, 'Back', 3, '*'), (3, 'CMS', 9, NULL)");
        // Terminal 3 serves no department, so GetTerminalDeps lists just 41 and 42.
        Exec("INSERT INTO TERMINAL_DEPS (TERMINAL_ID, DEP_ID) VALUES (1, 41), (2, 42)");
        // Going by what the filters keep, Receiver names a terminal on rows 2 to 4, employee 4001
        // on row 5 and department 42 on row 6. Row 1 has no receiver and no period. Row 4 lies in
        // 2023, outside every window the tests ask for.
        Exec("INSERT INTO Msgs (RecordID, MsgText, StartDate, EndDate, Type, Receiver) VALUES (1, 'Welcome', NULL, NULL, 100, NULL), (2, 'Front closes early', '2024-05-14 00:00', '2024-05-14 23:59', 101, 1), "
            + "(3, 'Back is painted', '2024-05-14', '2024-05-15', 102, 2), (4, 'Old news', '2023-01-01', '2023-01-02', 102, 1), (5, 'See your manager', '2024-05-13', '2024-05-20', 202, 4001), (6, 'Store stocktaking', '2024-05-16', '2024-05-16', 302, 42)");
        // 4003 clocks in and out on 3 June and in again on 10 June, so a one-day window holds two
        // of those rows and an eight-day window all three. 4001's 4 June row is in department 42
        // although 4001 belongs to 41, which is how 4001 shows up in department 42's results.
        // 4002's row is there to be left out.
        Exec("INSERT INTO REGISTRATIONS (EMPLOYEE_ID, DEP_ID, CODE, TIME, REG_TIME) VALUES (4003, 42, 'In', '2024-06-03 08:10', '2024-06-03 08:10'), (4003, 42, 'Out', '2024-06-03 15:00', '2024-06-03 15:00'), "
            + "(4001, 41, 'In', '2024-06-03 09:00', '2024-06-03 09:00'), (4002, 41, 'In', '2024-06-03 09:00', '2024-06-03 09:00'), (4003, 42, 'In', '2024-06-10 08:00', '2024-06-10 08:00'), (4001, 42, 'In', '2024-06-04 10:00', '2024-06-04 10:00')");
        // New terminal ids start at 50; the last test removes them with ID >= 50, so ids 1 to 3
        // are never touched.
        Exec("ALTER TABLE TERMINALS AUTO_INCREMENT = 50");
        return true;
    }

    /// <summary>
    /// Its result is used only by the terminal test, which compares it with a single stored value.
    /// </summary>
    static object Exec(string sql) => Db.Exec(sql);

    /// <summary>
    /// Every test calls this before touching the database, so the load and the desktop settings are
    /// in place whichever test runs first.
    /// </summary>
    static TerminalInterface Terminal()
    {
        Assert.True(Loaded);
        TestDb.OnNorwegianDesktop();
        return new TerminalInterface(ConnStr);
    }

    /// <summary>
    /// Convert.ToInt32 lets id columns of any integer type compare equal to int arrays, and sorting
    /// makes assertions independent of the order a query returns rows in. Duplicates are kept, so
    /// the registration tests count an employee once per row.
    /// </summary>
    static int[] Ids(IEnumerable<DataRow> rows, string column) => rows.Select(r => Convert.ToInt32(r[column])).OrderBy(i => i).ToArray();

    /// <summary>
    /// Overload for a whole table, using the same conversion and sort.
    /// </summary>
    static int[] Ids(DataTable table, string column) => Ids(table.Rows.Cast<DataRow>(), column);

    [Fact]
    public void TerminalInterface_lists_current_employees_with_their_departments()
    {
        TerminalInterface ti = Terminal();
        IList<int> deps;
        // 4002 left in 2021 and is missing; the out list gives the departments of the listed
        // employees, including virtual group 43 through 4004.
        Assert.Equal(new[] { 4001, 4003, 4004 }, Ids(ti.GetEmployees(out deps), "Id"));
        Assert.Equal(new[] { 41, 42, 43 }, deps.OrderBy(i => i).ToArray());
        // Asking for departments 41 and 42 drops 4004, who is in group 43, and the out list
        // narrows to the requested departments.
        Assert.Equal(new[] { 4001, 4003 }, Ids(ti.GetDepEmployees(new List<int> { 41, 42 }, out deps), "Id"));
        Assert.Equal(new[] { 41, 42 }, deps.OrderBy(i => i).ToArray());
    }

    [Fact]
    public void TerminalInterface_reads_contacts_of_all_or_listed_employees()
    {
        TerminalInterface ti = Terminal();
        // Without an argument every stored contact comes back: one each for 4001, 4003 and 4004.
        Assert.Equal(new[] { 4001, 4003, 4004 }, Ids(ti.GetContacts(), "EMPLOYEE_ID"));
        // With a list, only those employees' contacts are read, here two of the three.
        DataTable contacts = ti.GetContacts(new List<int> { 4001, 4003 });
        Assert.Equal(new[] { "+4791111111", "+4793333333" }, contacts.Rows.Cast<DataRow>().Select(r => (string)r["VALUE"]).OrderBy(v => v).ToArray());
    }

    [Fact]
    public void TerminalInterface_lists_terminals_replication_targets_and_departments()
    {
        TerminalInterface ti = Terminal();
        Assert.Equal(new[] { 1, 2, 3 }, Ids(ti.GetTerminals(), "ID"));
        // Terminal 3 has type 9 and is the one dropped; the view form returns the same two rows.
        Assert.Equal(new[] { 1, 2 }, Ids(ti.GetTerminalsNoCMS(), "ID"));
        Assert.Equal(2, ti.GetTerminalsNoCMSView().Count);
        // Traced from the fixture: terminal 1 names '2' directly, and terminal 2's '*' expands to
        // the other clock terminal only.
        Assert.Equal(new[] { 2 }, ti.GetTerminalsReps(1).ToArray());
        Assert.Equal(new[] { 1 }, ti.GetTerminalsReps(2).ToArray());
        Assert.Equal(new[] { 41, 42 }, Ids(ti.GetTerminalDeps(), "DEP_ID"));
    }

    [Fact]
    public void TerminalInterface_filters_terminal_messages_by_period_terminal_department_and_employee()
    {
        TerminalInterface ti = Terminal();
        // end is 26 May; rows 2, 3, 5 and 6 fall inside the window and row 4 does not.
        DateTime end = May13.AddDays(13);
        // Without departments, employee and department messages are not filtered.
        Assert.Equal(new[] { 1, 2, 5, 6 }, Ids(ti.GetTerminalMsgs(1, May13, end), "RecordID"));
        // A terminal list gives the union, so row 3 for terminal 2 joins the single-terminal
        // result.
        Assert.Equal(new[] { 1, 2, 3, 5, 6 }, Ids(ti.GetTerminalMsgs(new List<int> { 1, 2 }, May13, end), "RecordID"));
        // Department 41 keeps row 5, for 4001 who is in 41, and drops row 6, which is for
        // department 42.
        Assert.Equal(new[] { 1, 2, 5 }, Ids(ti.GetTerminalMsgs(new List<int> { 41 }, 1, May13, end), "RecordID"));
        // Department 42 with terminal 2 keeps rows 3 and 6. It drops row 2, which is for terminal
        // 1, and row 5, for 4001, whose department is 41 although 4001 also has a registration in
        // 42.
        Assert.Equal(new[] { 1, 3, 6 }, Ids(ti.GetTerminalMsgs(new List<int> { 42 }, new List<int> { 2 }, May13, end), "RecordID"));
    }

    [Fact]
    public void TerminalInterface_saves_clockings_as_registrations_once()
    {
        TerminalInterface ti = Terminal();
        Clockings clockings = new Clockings();
        // The decimal is the clock time in hours, as the assertion below shows: 8.25 gives 08:15
        // and 16.5 gives 16:30.
        clockings.Rows.Add(1, 4004, 41, null, "2024-05-13", false, 8.25m, false, (int)ClockingCodes.ClockIn);
        // The department change from 41 to 42 at noon becomes two registrations: 12:00 Out in 41
        // and 12:00 In in 42.
        clockings.Rows.Add(2, 4004, 42, 41, "2024-05-13", false, 12m, false, (int)ClockingCodes.DepChange);
        clockings.Rows.Add(3, 4004, 42, null, "2024-05-13", false, 16.5m, false, (int)ClockingCodes.ClockOut);
        // The failed clocking at 17:00 yields no registration; only four rows appear below.
        clockings.Rows.Add(4, 4004, 42, null, "2024-05-13", false, 17m, false, (int)ClockingCodes.Failed);
        ti.SaveClockings(clockings);
        ti.SaveClockings(clockings); // a terminal sending the same clockings again adds nothing

        // The window is the single day of 13 May.
        Registrations regs = new RegPlanSystem().GetRegistrations(4004, May13, May13.AddDays(1));
        Assert.Equal(new[] { "08:15 41 In", "12:00 41 Out", "12:00 42 In", "16:30 42 Out" },
            regs.Rows.Cast<DataRow>().Select(r => string.Format("{0:HH:mm} {1} {2}", r["TIME"], r["DEP_ID"], r["CODE"])).OrderBy(s => s).ToArray());
        // The backup holds 8 rows, twice the four sent per call, so both deliveries are kept there
        // while the registrations hold one copy.
        Assert.Equal(8, new RegPlanSystem().GetRegistrationsBkp(4004, May13, May13.AddDays(1)).Rows.Count);
    }

    [Fact]
    public void RegPlanSystem_reads_registrations_of_an_employee_list_and_a_department_leaving_out_former_employees()
    {
        // Only the load and the settings are wanted; the returned interface is not used.
        Terminal();
        RegPlanSystem regPlan = new RegPlanSystem();
        Employees employees = new EmployeeSystem().GetEmployees();
        DateTime day = new DateTime(2024, 6, 3);
        // The list holds all four employees, but former 4002's 3 June row is left out, and 4001's
        // 4 June row falls after the one-day window.
        Assert.Equal(new[] { 4001, 4003, 4003 }, Ids(regPlan.GetEmployeeListRegistrations(employees, day, day.AddDays(1)), "EMPLOYEE_ID"));
        // Department 42 over eight days gives 4003's three rows plus 4001's 4 June row there.
        Assert.Equal(new[] { 4001, 4003, 4003, 4003 }, Ids(regPlan.GetDepRegistrations(42, day, day.AddDays(8)), "EMPLOYEE_ID"));
        // A list holding only 4002 gives no rows, although 4002 has a registration that day.
        Assert.Empty(regPlan.GetEmployeeListRegistrations(new List<DataRow> { employees.Rows.Find(4002) }, day, day.AddDays(1)).Rows);
        // Several hundred employees listed before these give more ids than one parameter holds.
        List<DataRow> many = Enumerable.Range(5000, 800).Select(id => { DataRow row = employees.NewRow(); row["EMPLOYEE_ID"] = id; return row; }).Concat(employees.Rows.Cast<DataRow>()).ToList();
        Assert.Equal(new[] { 4001, 4003, 4003 }, Ids(regPlan.GetEmployeeListRegistrations(many, day, day.AddDays(1)), "EMPLOYEE_ID"));
    }

    [Fact]
    public void RegPlanSystem_reports_time_issues_of_stored_registrations_against_the_plan()
    {
        Terminal();
        DateTime day = new DateTime(2024, 6, 3);
        // 4003 on 3 June: In at 08:10 and Out at 15:00 in department 42.
        Registrations regs = new RegPlanSystem().GetRegistrations(4003, day, day.AddDays(1));
        bool wrong;
        string registered = regs.GetRegisteredValue(4003, 42, day, "0800-1600", out wrong);
        // Against the 08:00-16:00 plan: arrival is 10 minutes late, departure 60 minutes early,
        // and 6:50 worked against 8:00 planned gives -70 minutes.
        IList<TimeIssue> issues = RegPlanSystem.GetTimeIssues(new TimeStringCol(registered), new TimeStringCol("0800-1600"), false, TimeSpan.Zero, wrong, false);
        Assert.False(wrong);
        Assert.Contains(issues, i => i.Type == IssueType.Arrival && (int)i.IssueValue == 10);
        Assert.Contains(issues, i => i.Type == IssueType.Departure && (int)i.IssueValue == -60);
        Assert.Contains(issues, i => i.Type == IssueType.Time && (int)i.IssueValue == -70);
    }

    [Fact]
    public void RegPlanSystem_maintains_registrations_and_day_details()
    {
        Terminal();
        RegPlanSystem regPlan = new RegPlanSystem();
        // 1 July has no fixture registrations for 4001, so the reads below see only what this test
        // writes.
        DateTime day = new DateTime(2024, 7, 1);
        Registrations regs = new Registrations();
        regs.AddNewRow(4001, 41, day.AddHours(8), RegCodes.In);
        regs.AddNewRow(4001, 41, day.AddHours(15), RegCodes.Out);
        regPlan.UpdateRegistrations(regs);
        regs = regPlan.GetRegistrations(4001, day, day.AddDays(1));
        // Rows[1] is taken to be the 15:00 Out row read back after the 08:00 In. The edit moves it
        // to 16:00, the delete removes the In, and the one update call below applies both.
        regs.Rows[1]["TIME"] = day.AddHours(16);
        regs.Rows[0].Delete();
        regPlan.UpdateRegistrations(regs);
        Assert.Equal(new[] { "16:00 Out" }, regPlan.GetRegistrations(4001, day, day.AddDays(1)).Rows.Cast<DataRow>().Select(r => string.Format("{0:HH:mm} {1}", r["TIME"], r["CODE"])).ToArray());

        RegDetails details = new RegDetails();
        details.AddNewRow(4001, 41, day)["NOTE"] = "Doctor";
        // The first save inserts the detail row. Reading it back gives a row that the second save
        // updates in place, which Single below confirms.
        regPlan.UpdateRegDetails(details);
        details = regPlan.GetRegPlanChanges(4001, day, day);
        details.Rows[0]["APPROVED_BY"] = "boss";
        regPlan.UpdateRegDetails(details);
        DataRow detail = regPlan.GetRegPlanChanges(4001, day, day).Rows.Cast<DataRow>().Single();
        Assert.Equal("Doctor boss", detail["NOTE"] + " " + detail["APPROVED_BY"]);

        // The period covers the whole day, so the remaining 16:00 row goes as well.
        regPlan.DeleteRegistrations(4001, new DatePeriod(day, day.AddDays(1)));
        Assert.Empty(regPlan.GetRegistrations(4001, day, day.AddDays(1)).Rows);
    }

    [Fact]
    public void EmployeeSystem_lists_internal_plan_period_employees_and_records()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        // 4004 is left out, being in group 43 of type 'V'; former 4002 is included.
        Assert.Equal(new[] { 4001, 4002, 4003 }, Ids(system.GetInternalEmployees(), "EMPLOYEE_ID"));
        DateTime june = new DateTime(2024, 6, 1);
        // With the first flag set, 4001 also appears; its only June link to department 42 is the 4
        // June registration there.
        Assert.Equal(new[] { 4001, 4003 }, Ids(system.GetDepartmentPlanEmployees(42, june, june.AddDays(29), true, false, false), "EMPLOYEE_ID"));
        // With the flag cleared only 4003, whose department is 42, remains.
        Assert.Equal(new[] { 4003 }, Ids(system.GetDepartmentPlanEmployees(42, june, june.AddDays(29), false, false, false), "EMPLOYEE_ID"));
        EmployeeRecord ola = system.GetEmployeeRecs(new List<int> { 4001, 4003 }).Single(r => r.EmployeeID == 4001);
        // Name, department, country and municipality all come from 4001's fixture row.
        Assert.Equal("Ola Berg 41 NO 301", ola.EmployeeName + " " + ola.DepartmentID + " " + ola.CountryCode + " " + ola.MunicipalityID);
    }

    [Fact]
    public void EmployeeSystem_saves_updates_and_deletes_an_employee_with_a_full_name_from_the_database()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        Employees employees = new Employees();
        DataRow row = employees.NewRow();
        // No FULL_NAME is given; UpdateEmployees fills it on this same row object from first and
        // last name, as the next assertion reads.
        row["EMPLOYEE_ID"] = 4100; row["FIRST_NAME"] = "Anne"; row["LAST_NAME"] = "Vik"; row["DEP_ID"] = 42; row["COUNTRY_CODE"] = "DK"; row["MUNICIPALITY_ID"] = (short)5;
        employees.Rows.Add(row);
        system.UpdateEmployees(employees);
        Assert.Equal("Anne Vik", row["FULL_NAME"]);

        employees = system.GetEmployees(4100);
        // Changing only the last name rebuilds the full name on save, and the non-ASCII letter
        // survives the round trip through the database.
        employees.Rows[0]["LAST_NAME"] = "Ås";
        system.UpdateEmployees(employees);
        Assert.Equal("Anne Ås", employees.Rows[0]["FULL_NAME"]);
        DataRow stored = system.GetEmployees(4100).Rows[0];
        Assert.Equal("Anne Ås 42 5", stored["FULL_NAME"] + " " + stored["DEP_ID"] + " " + stored["MUNICIPALITY_ID"]);

        // Deleting the new employee leaves the employee count at the fixture's four for the
        // counting test.
        system.DeleteEmployees(4100);
        Assert.False(system.CheckEmployeeExists(4100));
    }

    [Fact]
    public void EmployeeSystem_checks_existence_by_id_card_and_salary_number_and_finds_a_free_card()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        Assert.True(system.CheckEmployeeExists(4001));
        Assert.False(system.CheckEmployeeExists(4999));
        // X9 belongs to 4002, who left in 2021, so card checks include former employees.
        Assert.True(system.CheckEmployeeWithCardIDExists("X9"));
        Assert.False(system.CheckEmployeeWithCardIDExists("X8"));
        Assert.True(system.CheckEmployeeWithSalaryNrExists("S1"));
        // 24 is one above 23, the highest numeric card in the fixture; X9 plays no part in it.
        Assert.Equal(24, system.GetEmployeeFreeCardID());
    }

    [Fact]
    public void EmployeeSystem_keeps_memo_and_image()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        system.UpdateEmployeeMemo(4003, "Keys to the store");
        Assert.Equal("Keys to the store", system.GetEmployeeMemo(4003));
        // An employee without a memo gives an empty string, not null, while a missing image below
        // gives null.
        Assert.Equal("", system.GetEmployeeMemo(4004));
        // A 3 by 2 bitmap stored and read back keeps its size.
        system.UpdateEmployeeImage(4003, new Bitmap(3, 2));
        Image image = system.GetEmployeeImage(4003, false);
        Assert.Equal(new Size(3, 2), image.Size);
        Assert.Null(system.GetEmployeeImage(4004, false));
    }

    [Fact]
    public void EmployeeSystem_saves_addresses_children_and_single_parent_periods()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        // 4004 has no address in the fixture, so after one insert the joined text holds just that
        // row.
        Addresses addresses = system.GetEmployeeAddresses(4004);
        DataRow address = addresses.NewRow();
        address["EMPLOYEE_ID"] = 4004; address["STREET"] = "Vei 2"; address["CITY"] = "Oslo";
        addresses.Rows.Add(address);
        system.UpdateEmployeeAddresses(addresses);
        Assert.Equal("Vei 2 Oslo", string.Join(" ", system.GetEmployeeAddresses(4004).Rows.Cast<DataRow>().Select(r => r["STREET"] + " " + r["CITY"])));

        EmployeeChildren children = system.GetEmployeeChildren(4004);
        DataRow child = children.NewRow();
        child["EMPLOYEE_ID"] = 4004; child["NAME"] = "Siri"; child["BIRTH_DATE"] = new DateTime(2015, 3, 1);
        children.Rows.Add(child);
        system.UpdateEmployeeChildren(children);
        Assert.Equal(new DateTime(2015, 3, 1), system.GetEmployeeChildren(4004).Rows.Cast<DataRow>().Single()["BIRTH_DATE"]);

        EmployeeSinglePeriods periods = system.GetEmployeeSinglePeriods(4004);
        DataRow period = periods.NewRow();
        // Only a start date is set, and a period with no end date includes 1 January 2024.
        period["EMPLOYEE_ID"] = 4004; period["START_DATE"] = new DateTime(2022, 1, 1);
        periods.Rows.Add(period);
        system.UpdateEmployeeSinglePeriods(periods);
        periods = system.GetEmployeeSinglePeriods(4004);
        Assert.True(periods.IncludesDate(new DateTime(2024, 1, 1)));
        // Deleting the read-back row and saving again removes it from the database.
        periods.Rows[0].Delete();
        system.UpdateEmployeeSinglePeriods(periods);
        Assert.Empty(system.GetEmployeeSinglePeriods(4004).Rows);
    }

    [Fact]
    public void EmployeeSystem_reads_giro_region_birth_date_age_and_search_text()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        // The giro number is read through the data access class directly rather than through the
        // system.
        Assert.Equal("1234.56.78903", new EmployeeData().GetEmployeeGiro(4001));
        Assert.Equal(301, system.GetEmployeeRegion(4001));
        // The expected age uses the same CommonFunctions.CalculateAge on the fixture's 1980-06-15
        // birth date, so the test does not depend on today's date.
        Assert.Equal(CommonFunctions.CalculateAge(new DateTime(1980, 6, 15)), system.GetEmployeeAge(4001));
        // 4003 has no birth date, and the age comes back as DBNull.Value rather than a number.
        Assert.Equal(DBNull.Value, system.GetEmployeeAge(4003));
        DataRow employee = system.GetEmployees(4001).Rows[0];
        // Clearing SEARCH first makes the assertion see text built by the refresh, not a stored
        // value.
        employee["SEARCH"] = DBNull.Value;
        system.RefreshEmployeeSearchText(ref employee);
        // Traced from the fixture: id 4001, full name Ola Berg, salary number S1 and card 17,
        // joined by spaces.
        Assert.Equal("4001 Ola Berg S1 17", employee["SEARCH"]);
    }

    [Fact]
    public void EmployeeSystem_lists_names_per_country_and_counts_employees()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        // Kari Moe is included although 4004 is in a virtual group; Eva Dahl is SE and absent.
        Assert.Equal(new[] { "Kari Moe", "Ola Berg", "Per Lie" }, system.FindCountryEmployeeNames("NO").OrderBy(n => n).ToArray());
        // Per Lie comes from his SE address, though his employee row says NO.
        Assert.Equal(new[] { "Per Lie" }, system.FindCountryAddressEmployeeNames("SE").ToArray());
        // The count of 4 includes former 4002; the method is static and takes the connection
        // string directly.
        Assert.Equal(4, EmployeeSystem.CountEmployees(ConnStr));
    }

    [Fact]
    public void EmployeeSystem_builds_contact_list_data_with_phone_and_card()
    {
        Terminal();
        EmployeeSystem system = new EmployeeSystem();
        Employees employees = system.GetEmployees();
        // Rows.Find works because the employees table is keyed on EMPLOYEE_ID.
        IList<DataRow> rows = new List<DataRow> { employees.Rows.Find(4001), employees.Rows.Find(4003) };
        ContactTypes types = new ContactSystem().GetContactTypes("NO");
        // Three fields are asked for, yet DEP_NAME is filled as well, as the assertions below read
        // it.
        DataTable list = system.GetEmployeeListContactListData(rows, new List<string> { "FirstName", "Phone", "CardID" },
            new DepartmentSystem().GetDepartments(), true, default(DepartmentRecord), types, new Positions());
        // The result table is keyed on employee id, so Find picks out each employee's row.
        DataRow ola = list.Rows.Find(4001);
        // DEP_NAME is the department's FULL_NAME, Demo Shop, not its short name Shop; Phone holds
        // the type 1 contact from the fixture.
        Assert.Equal("Ola +4791111111 17 Demo Shop", ola["FirstName"] + " " + ola["Phone"] + " " + ola["CardID"] + " " + ola["DEP_NAME"]);
        Assert.Equal("+4793333333 23", list.Rows.Find(4003)["Phone"] + " " + list.Rows.Find(4003)["CardID"]);
    }

    [Fact]
    public void ContactSystem_saves_employee_contacts()
    {
        Terminal();
        ContactSystem system = new ContactSystem();
        // 4002 starts with no contacts, so the new row is the only one.
        Contacts contacts = system.GetEmployeeContacts(4002);
        DataRow contact = contacts.NewRow();
        contact["EMPLOYEE_ID"] = 4002; contact["TYPE_ID"] = 1; contact["VALUE"] = "+46700000002"; contact["IS_DEFAULT"] = true;
        contacts.Rows.Add(contact);
        system.UpdateEmployeeContacts(contacts);
        contacts = system.GetEmployeeContacts(4002);
        // A second save of the read-back table updates the row rather than adding one, as Single
        // below shows.
        contacts.Rows[0]["NOTE"] = "evenings";
        system.UpdateEmployeeContacts(contacts);
        // The string overload reads the same employee's contacts as the integer one.
        DataRow stored = system.GetEmployeeContacts("4002").Rows.Cast<DataRow>().Single();
        Assert.Equal("+46700000002 evenings True", stored["VALUE"] + " " + stored["NOTE"] + " " + stored["IS_DEFAULT"]);
        stored.Delete();
        // The deleted row's own table is the Contacts instance that was read, so saving it sends
        // the deletion.
        system.UpdateEmployeeContacts((Contacts)stored.Table);
        Assert.Empty(system.GetEmployeeContacts(4002).Rows);
    }

    [Fact]
    public void TerminalSystem_saves_terminals_with_new_ids_in_replication_lists_and_their_departments()
    {
        Terminal();
        TerminalSystem system = new TerminalSystem();
        Terminals terminals = (Terminals)system.GetTerminals();
        DataRow first = terminals.NewRow();
        first["NAME"] = "Side"; first["TYPE"] = (byte)3;
        terminals.Rows.Add(first);
        // Before saving, the new row already holds an id from the table, and the second terminal
        // names that id in its replication list.
        int temporaryID = (int)first["ID"];
        DataRow second = terminals.NewRow();
        second["NAME"] = "Yard"; second["TYPE"] = (byte)3; second["REP_TERMINALS"] = temporaryID.ToString();
        terminals.Rows.Add(second);
        // Saving gives the first terminal a database id and rewrites the second row's stored
        // REP_TERMINALS to that id.
        system.UpdateTerminals(terminals);
        int newID = (int)first["ID"];
        Assert.NotEqual(temporaryID, newID);
        Assert.Equal(newID.ToString(), Exec("SELECT REP_TERMINALS FROM TERMINALS WHERE NAME = 'Yard'"));

        TerminalDeps deps = system.GetTerminalDeps();
        deps.Rows.Add(newID, 42);
        // Terminal 1's link to 41 is removed in the same save that adds the new link.
        deps.Rows.Cast<DataRow>().Single(r => (int)r["TERMINAL_ID"] == 1).Delete();
        system.UpdateTerminalDeps(deps);
        // New ids are at least 50, so sorting by length before text puts "2 42" ahead of the new
        // terminal's line.
        Assert.Equal(new[] { "2 42", newID + " 42" }, system.GetTerminalDeps().Rows.Cast<DataRow>().Select(r => r["TERMINAL_ID"] + " " + r["DEP_ID"]).OrderBy(s => s.Length).ThenBy(s => s).ToArray());
        // The cleanup removes the new terminals, restores terminal 1's link to 41 and drops the
        // new terminals' links, putting the shared rows back as loaded.
        Exec("DELETE FROM TERMINALS WHERE ID >= 50");
        Exec("INSERT INTO TERMINAL_DEPS VALUES (1, 41)");
        Exec("DELETE FROM TERMINAL_DEPS WHERE TERMINAL_ID >= 50");
    }
}
