/*
 * Integration tests that load rule sets, salaries, agreements and clock registrations into this
 * class's own database once, then check time banks, cost sums, pay splitting and the saving of
 * rule and salary tables. As in the planning tests, the static fields are initialized in textual
 * order and every test calls Terminal first, which asserts Loaded and so forces the load. Cost
 * results are compared as dumps of whole rows, so their expected strings follow the column order
 * and the value formatting of the returned tables. Tests that save new rows use employee 5003 or
 * dates in 2030, which the other tests do not read, or pick their row by name.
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
/// Rule sets, salaries, time banks and cost calculation on their own database, loaded from db/ and reached
/// through the SQL Server stand-in (stubs/SqlServer/start.sh must have run). Employee 5001 (department 51, NO)
/// is agreed 08-16 with 30 minutes' break on weekdays from 2024-06-03; on 3 June 2024 he works 08-17.
/// </summary>
public class RuleDataTests : IDisposable
{
    /// <summary>
    /// Must stay first among the statics, since LoadDatabase's inserts go through Db.
    /// </summary>
    static readonly TestDb Db = new TestDb("jallevio_rules");
    static readonly string ConnStr = Db.ConnStr;
    static readonly bool Loaded = LoadDatabase();

    static bool LoadDatabase()
    {
        // The shipped example employee goes, so that the time banks of all employees are this class's own.
        Exec("DELETE FROM EMPLOYEES");
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME) VALUES (51, 'Shop')");
        // INSERT IGNORE keeps an existing NO row as it is, including its rate.
        Exec("INSERT IGNORE INTO COUNTRIES (COUNTRY_CODE, NAME, CURRENCY_NAME, RATE_TO_EUR) VALUES ('NO', 'Norge', 'NOK', 0.085)");
        // Employee 5004 (department 53) is agreed like 5001 from 10 June 2024 and works 08-17 that week.
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, FULL_NAME, COUNTRY_CODE, START_DATE) VALUES (5001, 51, 'Berg', 'Ola', 'Ola Berg', 'NO', '2024-06-03'), (5004, 53, 'Lie', 'Per', 'Per Lie', 'NO', '2024-06-10')");
        Exec("INSERT INTO AGREEMENTS (ID, EMPLOYEE_ID, NAME, START_DATE, IS_EMPLOYMENT_DATE) VALUES (1, 5001, 'Full time', '2024-06-03', 0), (3, 5004, 'Full time', '2024-06-10', 0)");
        Exec("INSERT INTO AGREEMENT_DETAILS (AGREEMENT_ID, WEEK_NR, DEP_ID, MONDAY, TUESDAY, WEDNESDAY, THURSDAY, FRIDAY) VALUES (1, 1, 51, '0800-1600:030', '0800-1600:030', '0800-1600:030', '0800-1600:030', '0800-1600:030'), "
            + "(3, 1, 53, '0800-1600:030', '0800-1600:030', '0800-1600:030', '0800-1600:030', '0800-1600:030')");
        // Each listed day gets an In at 08:00 and an Out at 17:00, 9 hours: 3 June for 5001 in
        // department 51, the week of 10 June for 5004 in department 53.
        foreach (string day in new[] { "2024-06-03", "2024-06-10", "2024-06-11", "2024-06-12", "2024-06-13", "2024-06-14" })
            Exec(string.Format("INSERT INTO REGISTRATIONS (EMPLOYEE_ID, DEP_ID, CODE, TIME, REG_TIME) VALUES ({1}, {2}, 'In', '{0} 08:00', '{0} 08:00'), ({1}, {2}, 'Out', '{0} 17:00', '{0} 17:00')",
                day, day == "2024-06-03" ? 5001 : 5004, day == "2024-06-03" ? 51 : 53));
        // Rule set 1 has no rules; 2 pays 50 % more after 17:00 on workdays; 3 pays 50 % more beyond 40 hours a week.
        // 5001 earns 200 an hour under set 1, 5002 (no employee row) 100 under set 2, 5004 100 under set 3.
        Exec("INSERT INTO RULE_SETS (SET_ID, NAME, COUNTRY_CODE) VALUES (1, 'Shop', 'NO'), (2, 'Overtime', 'NO'), (3, 'Week', 'NO')");
        Exec("INSERT INTO RULE_SET_EDITIONS (EDITION_ID, SET_ID, START_DATE) VALUES (1, 1, '2000-01-01'), (2, 2, '2000-01-01'), (3, 3, '2000-01-01')");
        Exec("INSERT INTO RULE_DEFS (EDITION_ID, TYPE, AREA, PARAMETERS) VALUES (2, 'OT', 'D(>17:00)', '50%'), (3, 'WEEK', 'true', '>40'), (3, 'OT', 'D(00:00-24:00)', '50%')");
        Exec("INSERT INTO SALARIES (ID, EMPLOYEE_ID, SALARY_DATE_FROM, HOURLY_PAY, IS_HOURLY_PAY, IS_FIXED_PAY, RULE_SET_ID) VALUES (1, 5001, '2024-01-01', 200, 1, 0, 1), (2, 5002, '2024-01-01', 100, 1, 0, 2), (3, 5004, '2024-01-01', 100, 1, 0, 3)");
        // Definition 90 has no edition or set row; the age test reads it on its own by key.
        Exec("INSERT INTO EXTRA_PAY_DEFS (DEF_ID, EDITION_ID, ORDER_INDEX, TYPE, PAY_RULE) VALUES (90, 90, 1, 'Period', '20%, 30% (AGE > 60)')");
        // New rows in these tables start at key 50, above the fixed ids used here.
        foreach (string table in new[] { "RULE_SETS", "RULE_SET_EDITIONS", "SALARIES", "SALARY_PERIOD_SETS", "SALARY_PERIODS" })
            Exec("ALTER TABLE " + table + " AUTO_INCREMENT = 50");
        return true;
    }

    // The holidays read here are cached for the whole process; other databases' tests must not see them.
    public void Dispose()
    {
        HolidaySystem.ClearGeneratedPeriodHolidays();
    }

    static object Exec(string sql) => Db.Exec(sql);

    /// <summary>
    /// Also the entry point for tests that never use the returned interface, since it is what
    /// asserts the load.
    /// </summary>
    static TerminalInterface Terminal()
    {
        Assert.True(Loaded);
        TestDb.OnNorwegianDesktop();
        return new TerminalInterface(ConnStr);
    }

    /// <summary>
    /// Takes alternating column names and values and returns the added row, so its key can be
    /// copied into child rows before the save.
    /// </summary>
    static DataRow Add(DataTable table, params object[] pairs)
    {
        DataRow row = table.NewRow();
        for (int i = 0; i < pairs.Length; i += 2) row[(string)pairs[i]] = pairs[i + 1];
        table.Rows.Add(row);
        return row;
    }

    [Fact]
    public void TimeBanksGiveTheBalanceOfEveryActiveEmployeeAndSaveTheRecalculatedDays()
    {
        // Both 5001 and 5004 appear, though 5004's employment starts on 10 June.
        TimeBanks banks = Terminal().CalculateTimeBanks(new DateTime(2024, 6, 3), new DateTime(2024, 6, 4));

        // 3 June: 9 hours worked against 7.5 agreed; 4 June: nothing against 7.5.
        Assert.Equal("5001 5004", string.Join(" ", banks.Rows.Cast<DataRow>().Select(r => r[TimeBanks.EMPLOYEEID_FIELD]).OrderBy(id => id)));
        DataRow bank = banks.Rows.Cast<DataRow>().Single(r => (int)r[TimeBanks.EMPLOYEEID_FIELD] == 5001);
        // 3 June gives 9 worked against 7.5 agreed, +90 minutes; 4 June has no registration, -450;
        // together -360 minutes, -6 hours.
        Assert.Equal(-6m, bank[TimeBanks.AMMOUNT_FIELD]);
        Assert.Equal("90 -450", Exec("SELECT GROUP_CONCAT(MINUTES ORDER BY DATE SEPARATOR ' ') FROM TIMEBANK_PRECALC WHERE EMPLOYEE_ID = 5001 AND DATE <= '2024-06-04'"));
    }

    [Fact]
    public void DepartmentTimeBanksAddTheSavedDaysToTheRecalculatedOnes()
    {
        TerminalInterface terminal = Terminal();
        // Stores +30 minutes for 5 June, replacing any row already there.
        Exec("REPLACE INTO TIMEBANK_PRECALC VALUES (5001, '2024-06-05', 30, 0)");

        TimeBanks banks = terminal.CalculateDepTimeBanks(new[] { 51 }, new DateTime(2024, 6, 5), new DateTime(2024, 6, 6));

        // The saved +30 for 5 June plus the recalculated -450 for 6 June give -420 minutes, -7
        // hours.
        Assert.Equal(-7m, banks.Rows.Cast<DataRow>().Single()[TimeBanks.AMMOUNT_FIELD]);
        // Department 52 has no employees, so no rows.
        Assert.Empty(terminal.CalculateDepTimeBanks(new[] { 52 }, new DateTime(2024, 6, 5), new DateTime(2024, 6, 6)).Rows);
    }

    [Fact]
    public void CostAgreementsTellHourlyFromAgreedPay()
    {
        // Read from 5001's salary row: hourly pay 200 from 1 January 2024.
        DataRow agreement = Terminal().GetCostEmployeeAgreements(new[] { 5001 }).Rows.Cast<DataRow>().Single();

        Assert.Equal(new DateTime(2024, 1, 1), agreement[CostEmployeeAgreements.START_DATE_FIELD]);
        Assert.Equal(true, agreement[CostEmployeeAgreements.IS_HOURLY_PAY_FIELD]);
        Assert.Equal(false, agreement[CostEmployeeAgreements.IS_AGREED_PAY_FIELD]);
        Assert.Equal(200m, agreement[CostEmployeeAgreements.HOURLY_PAY_FIELD]);
    }

    [Fact]
    public void PlanSumPaysThePlannedHours()
    {
        CostPlanSumDetails details;
        CostPlanSum sum = Terminal().CalculatePlanSum(new[] { 51 }, new DateTime(2024, 6, 3), new DateTime(2024, 6, 3), "NOK", out details);

        // 7.5 planned hours at 200 an hour give 1500.
        Assert.Equal("06/03/2024 00:00:00|7.5|7.5|7.5|7.5|1500|0|0|0|0", Dump(sum));
        Assert.Equal("06/03/2024 00:00:00|Normal|7.5|1500", Dump(details));
    }

    [Fact]
    public void RegSumPaysTheRegisteredHours()
    {
        CostPlanSumDetails details;
        CostPlanSum sum = Terminal().CalculateRegSum(new[] { 51 }, new DateTime(2024, 6, 3), new DateTime(2024, 6, 3), "NOK", out details);

        // The registered 08-17, 9 hours at 200, give 1800; rule set 1 has no rules, so all of it
        // is Normal.
        Assert.Equal("06/03/2024 00:00:00|7.5|7.5|9|9|1800|0|0|0|0", Dump(sum));
        Assert.Equal("06/03/2024 00:00:00|Normal|9|1800", Dump(details));
    }

    [Fact]
    public void SavedTimeBankDaysAreReadUpdatedBoundedAndDeleted()
    {
        Terminal();
        TimeBankSystem system = new TimeBankSystem();
        // 5003 in 2030 has no other rows, so the test sees only its own.
        TimeBank bank = system.GetSavedTimeBank(5003, new DateTime(2030, 1, 1), new DateTime(2030, 1, 31));
        bank.AddNewRow(5003, new DateTime(2030, 1, 1), 60, 0);
        bank.AddNewRow(5003, new DateTime(2030, 1, 2), 30, 0);
        bank.AddNewRow(5003, new DateTime(2030, 1, 3), 15, 0);
        system.UpdateTimeBank(bank);
        // Rows[1] is 2 January; the second save turns its 30 into 45.
        bank.Rows[1]["MINUTES"] = 45;
        system.UpdateTimeBank(bank);

        DateTime start, end;
        system.GetTimeBankPeriods(out start, out end);
        // The last saved day in the table is 3 January 2030, later than every other row.
        Assert.Equal(new DateTime(2030, 1, 3), end);
        Assert.Equal("60 45 15", string.Join(" ", system.GetSavedTimeBank(5003, new DateTime(2030, 1, 1), new DateTime(2030, 1, 31)).Rows.Cast<DataRow>().Select(r => r["MINUTES"])));
        // Deletes 3 January for every employee, since no employee list is given, and then 1
        // January for 5003 alone.
        system.DeleteTimeBank(new List<DatePeriod> { new DatePeriod(new DateTime(2030, 1, 3), new DateTime(2030, 1, 3)) }.GetEnumerator(), null);
        system.DeleteTimeBank(new List<int> { 5003 }.GetEnumerator(), new DateTime(2030, 1, 1), new DateTime(2030, 1, 1));
        Assert.Equal("45", string.Join(" ", system.GetSavedTimeBank(5003, new DateTime(2030, 1, 1), new DateTime(2030, 1, 31)).Rows.Cast<DataRow>().Select(r => r["MINUTES"])));
    }

    [Fact]
    public void PayRuleSetsAreSavedWithTheirEditionsAndDefinitions()
    {
        Terminal();
        RuleSetSystem system = new RuleSetSystem();
        RuleSets sets = system.GetRuleSets();
        RuleSetEditions editions = system.GetRuleSetEditions();
        RuleDefs defs = system.GetRuleDefs();
        DataRow set = Add(sets, "NAME", "Evening", "COUNTRY_CODE", "NO");
        DataRow edition = Add(editions, "SET_ID", set["SET_ID"], "START_DATE", new DateTime(2024, 1, 1));
        Add(defs, "EDITION_ID", edition["EDITION_ID"], "TYPE", "Overtime", "PARAMETERS", "50");
        system.UpdateRules(sets, editions, defs);

        DataRow saved = system.GetRuleDefs().Rows.Cast<DataRow>().Single(r => (string)r["TYPE"] == "Overtime");
        // Def, edition and set are linked by keys the save assigned; Rows.Find walks them back
        // through each table's primary key.
        DataRow savedEdition = system.GetRuleSetEditions().Rows.Find(saved["EDITION_ID"]);
        Assert.Equal("Evening", system.GetRuleSets().Rows.Find(savedEdition["SET_ID"])["NAME"]);
    }

    [Fact]
    public void ValidFlexAndExtraPayRuleSetsAreSavedAndRead()
    {
        Terminal();
        ValidRuleSetSystem valid = new ValidRuleSetSystem();
        ValidRuleSets validSets = valid.GetRuleSets();
        ValidRuleSetEditions validEditions = valid.GetRuleSetEditions();
        ValidRuleDefs validDefs = valid.GetRuleDefs();
        // The inner Add creates the set first, so its temporary key is there for the edition.
        DataRow validEdition = Add(validEditions, "SET_ID", Add(validSets, "NAME", "Youth")["SET_ID"], "START_DATE", new DateTime(2024, 1, 1));
        Add(validDefs, "EDITION_ID", validEdition["EDITION_ID"], "TYPE", "MaxDayHours", "PARAMETERS", "8");
        valid.UpdateRules(validSets, validEditions, validDefs);
        FlexRuleSystem flex = new FlexRuleSystem();
        FlexRuleSets flexSets = flex.GetFlexRuleSets();
        FlexRuleSetEditions flexEditions = flex.GetFlexRuleSetEditions();
        Add(flexEditions, "SET_ID", Add(flexSets, "NAME", "Office")["SET_ID"], "START_DATE", new DateTime(2024, 1, 1), "CORE_TIME", "0900-1500");
        flex.UpdateFlexRules(flexSets, flexEditions);
        ExtraPaySystem extra = new ExtraPaySystem();
        ExtraPaySets extraSets = extra.GetExtraPaySets();
        ExtraPaySetEditions extraEditions = extra.GetExtraPaySetEditions();
        ExtraPayDefs extraDefs = extra.GetExtraPayDefs();
        DataRow extraEdition = Add(extraEditions, "SET_ID", Add(extraSets, "NAME", "Night")["SET_ID"], "START_DATE", new DateTime(2024, 1, 1));
        Add(extraDefs, "EDITION_ID", extraEdition["EDITION_ID"], "ORDER_INDEX", 1, "TYPE", "Period", "PAY_RULE", "2200-0600:40");
        extra.UpdateExtraPay(extraSets, extraEditions, extraDefs);

        DataRow def = valid.GetRuleDefs().Rows.Cast<DataRow>().Single();
        Assert.Equal("Youth", valid.GetRuleSets().Rows.Find(valid.GetRuleSetEditions().Rows.Find(def["EDITION_ID"])["SET_ID"])["NAME"]);
        DataRow flexEdition = flex.GetFlexRuleSetEditions().Rows.Cast<DataRow>().Single();
        Assert.Equal("Office", flex.GetFlexRuleSets().Rows.Find(flexEdition["SET_ID"])["NAME"]);
        // Skips the fixed definition in edition 90 loaded with the database.
        DataRow extraDef = extra.GetExtraPayDefs().Rows.Cast<DataRow>().Single(r => (int)r["EDITION_ID"] != 90);
        Assert.Equal("Night", extra.GetExtraPaySets().Rows.Find(extra.GetExtraPaySetEditions().Rows.Find(extraDef["EDITION_ID"])["SET_ID"])["NAME"]);
    }

    [Fact]
    public void SalariesWithShiftRolesAndManualPayAreSavedAndRead()
    {
        Terminal();
        SalarySystem system = new SalarySystem();
        Salaries salaries = system.GetEmployeeSalaries(5003, false);
        DataRow salary = Add(salaries, "EMPLOYEE_ID", 5003, "SALARY_DATE_FROM", new DateTime(2024, 1, 1), "MONTHLY_PAY", 30000m, "IS_HOURLY_PAY", false);
        // The shift-role pay row is tied to the salary through the salary's temporary key, which
        // the save must carry over.
        Add(salaries.SalaryShiftRoleData, "SALARY_ID", salary["ID"], "TIME_STRING_MARK", "C", "PAYMENT", "+20");
        system.UpdateSalaries(salaries, false);
        ManualPay pay = system.GetManualPay(5003, new DateTime(2024, 6, 1), new DateTime(2024, 6, 30));
        Add(pay, "EMPLOYEE_ID", 5003, "DEP_ID", 51, "DATE", new DateTime(2024, 6, 10), "TYPE", "Bonus", "PAYMENT", "500");
        system.UpdateManualPay(pay);

        Salaries saved = system.GetEmployeeSalaries(5003, false);
        Assert.Equal(30000m, saved.Rows.Cast<DataRow>().Single()["MONTHLY_PAY"]);
        Assert.Equal(saved.Rows[0]["ID"], saved.SalaryShiftRoleData.Rows.Cast<DataRow>().Single()["SALARY_ID"]);
        Assert.Equal("500", system.GetManualPay(5003, new DateTime(2024, 6, 1), new DateTime(2024, 6, 30)).Rows.Cast<DataRow>().Single()["PAYMENT"]);
        // The June bonus must not appear in July.
        Assert.Empty(system.GetManualPay(5003, new DateTime(2024, 7, 1), new DateTime(2024, 7, 31)).Rows);
    }

    [Fact]
    public void SalaryPeriodsAreSavedWithTheirSetsAndTypes()
    {
        Terminal();
        SalaryPeriodSystem system = new SalaryPeriodSystem();
        SalaryPeriodSets sets = system.GetSalaryPeriodSets();
        SalaryPeriods periods = system.GetSalaryPeriods();
        SalaryPeriodTypes types = system.GetSalaryPeriodTypes();
        DataRow period = Add(periods, "SET_ID", Add(sets, "NAME", "Monthly")["SET_ID"], "NAME", "June", "START_DATE", new DateTime(2024, 6, 1), "END_DATE", new DateTime(2024, 6, 30));
        Add(types, "PERIOD_ID", period["PERIOD_ID"], "TYPE", "Overtime", "START_DATE", new DateTime(2024, 5, 1), "END_DATE", new DateTime(2024, 5, 31));
        system.UpdateSalaryPeriods(sets, periods, types);

        DataRow savedType = system.GetSalaryPeriodTypes().Rows.Cast<DataRow>().Single();
        DataRow savedPeriod = system.GetSalaryPeriods().Rows.Find(savedType["PERIOD_ID"]);
        Assert.Equal("June", savedPeriod["NAME"]);
        Assert.Equal("Monthly", system.GetSalaryPeriodSets().Rows.Find(savedPeriod["SET_ID"])["NAME"]);
    }

    [Fact]
    public void PaymentRulesAreSavedAndRead()
    {
        Terminal();
        PaymentRuleSystem system = new PaymentRuleSystem();
        PaymentRules rules = system.GetPaymentRules();
        Add(rules, "NAME", "Trainee", "HOURLY_PAY", 150m, "IS_HOURLY_PAY", true);
        system.UpdatePaymentRules(rules, null);

        Assert.Equal(150m, system.GetPaymentRules().Rows.Cast<DataRow>().Single(r => (string)r["NAME"] == "Trainee")["HOURLY_PAY"]);
    }

    [Fact]
    public void PayHoursSplitIntoNormalAndOvertimeByTheRuleSetOfTheSalary()
    {
        Terminal();
        SalarySystem system = new SalarySystem();
        RuleSetSystem rules = new RuleSetSystem();
        SalaryInfo info;
        Assert.True(system.GetDateSalaryInfo(system.GetEmployeeSalaries(5002, false), new DateTime(2024, 6, 3), rules.GetRuleSetEditions(), rules.GetRuleDefs(), new FlexRuleSystem().GetFlexRuleSetEditions(), out info));

        // With set 2 paying 50 % more after 17:00, the registered 0800-1900 splits into normal at
        // tariff 0 until 17:00 and overtime at 0.5 for 17:00-19:00, although the agreed day ends
        // at 16:00.
        IList<PayPeriod> periods = system.SplitPayHours("0800-1900", "0800-1600", "0800-1600", new DateTime(2024, 6, 3), info, null, TimeSpan.Zero, TimeSpan.Zero, new DataRow[0], new AbsenceSystem().GetAbsenceReasons());

        Assert.Equal("Normal 0 0800-1700|OT 0.5 1700-1900:000", string.Join("|", periods.Select(p => p.Type + " " + p.Tariff + " " + string.Join(";", p.TimePeriods))));
    }

    [Fact]
    public void ExtraPayTariffFollowsTheEmployeesAge()
    {
        Terminal();
        SalarySystem system = new SalarySystem();
        DataRow def = new ExtraPaySystem().GetExtraPayDefs().Rows.Find(90);
        bool isPercentage;
        string text, intText;

        // Born 1 January 1960, the employee is 64 on 3 June 2024, above 60, so 30 % applies; born
        // 1990 gives 34 and the 20 % base.
        Assert.Equal(0.3, system.GetTariff(def, new DateTime(2024, 6, 3), 5002, "NO", new DateTime(1960, 1, 1), -1, null, 51, out isPercentage, out text, out intText), 3);
        Assert.True(isPercentage);
        Assert.Equal(0.2, system.GetTariff(def, new DateTime(2024, 6, 3), 5002, "NO", new DateTime(1990, 1, 1), -1, null, 51, out isPercentage, out text, out intText), 3);
    }

    [Fact]
    public void WeekRulePaysOvertimeOnlyForTheHoursBeyondTheWeeksLimit()
    {
        CostPlanSumDetails details;
        Terminal().CalculateRegSum(new[] { 53 }, new DateTime(2024, 6, 10), new DateTime(2024, 6, 16), "NOK", out details);

        // 45 hours registered: the 2.5 hours between the agreed 37.5 and 40 are normal pay, the 5 after them overtime.
        Assert.Equal("06/11/2024 00:00:00|Overtime (50%)|0.5|75 06/12/2024 00:00:00|Overtime (50%)|1.5|225 06/13/2024 00:00:00|Overtime (50%)|1.5|225 06/14/2024 00:00:00|Overtime (50%)|1.5|225",
            string.Join(" ", Dump(details).Split('\n').Where(r => r.Contains("Overtime"))));
        // Day by day: Monday's 1.5 hours above 7.5 stay normal, so 9; Tuesday's 1.5 uses the 1
        // hour left below 40, so 8.5 normal and 0.5 overtime; Wednesday to Friday each give 7.5
        // normal and 1.5 overtime. Normal totals 40 and overtime 5, each overtime hour at 100 ×
        // 1.5 = 150.
        Assert.Equal("9 8.5 7.5 7.5 7.5", string.Join(" ", Dump(details).Split('\n').Where(r => r.Contains("Normal")).Select(r => r.Split('|')[2])));
    }

    static string Dump(DataTable t)

    {
        // Joins each row's values with | and the rows with newlines; values print with the current
        // culture's ToString, so the expected dates and decimals depend on the culture the tests
        // run under.
        return string.Join("\n", t.Rows.Cast<DataRow>().Select(r => string.Join("|", r.ItemArray)));
    }
}
