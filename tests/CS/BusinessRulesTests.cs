/*
 * Tests the country rules: holiday shortening of a work plan, agreement validation for LT, SE, NO
 * and the fallback rules, and the validation event. AddPlanRow builds a plan with one 8 h cell per
 * day column, each named by its yyyy-MM-dd date, and Hours reads a cell back as hours. Week builds
 * the seven-day arrays that ValidateAgreement takes, indexed by DayOfWeek so that Sunday sits at
 * 0. Several tests reuse one error list across calls, so their counts include every earlier
 * failure.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using JALLEVIO.BRARALIX.BusinessRules;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using Xunit;

public class BusinessRulesTests
{
    /// <summary>
    /// This is a Monday, so offsets 0 to 4 are Monday to Friday in the tests below.
    /// </summary>
    static readonly DateTime Mon = new DateTime(2024, 12, 23);

    static DataRow AddPlanRow(Plan plan, int employeeID, string countryCode)
    {
        DataRow row = plan.NewRow();
        row[Plan.EMPLOYEE_ID_FIELD] = employeeID;
        row[Plan.EMPLOYEE_NAME_FIELD] = "E" + employeeID;
        row[Plan.DEP_ID_FIELD] = 1;
        row[Plan.COUNTRY_CODE_FIELD] = countryCode;
        // Every day from StartDate to EndDate inclusive gets the same 8 h cell with no break.
        for (DateTime d = plan.StartDate; d <= plan.EndDate; d = d.AddDays(1))
            row[d.ToString("yyyy-MM-dd")] = "0800-1600:000";
        plan.Rows.Add(row);
        return row;
    }

    static double Hours(DataRow row, DateTime date)
    {
        return new TimeStringCol((string)row[date.ToString("yyyy-MM-dd")]).Length.TotalHours;
    }

    [Fact]
    public void ApplyHolidayRules_ShortensOnlyTheLithuanianDayBeforeAHolidayRun()
    {
        Plan plan = new Plan(Mon, Mon.AddDays(4));
        DataRow lt = AddPlanRow(plan, 1, "LT");
        DataRow se = AddPlanRow(plan, 2, "SE");
        lt[Mon.ToString("yyyy-MM-dd")] = "0800-1400:000";
        // Holidays on Wed 25 and Thu 26 for both countries, and on Mon 23 (a 6 h day before it).
        Hashtable holidayCells = new Hashtable();
        // Only the key matters: each pair of country code and date is stored with a null value.
        foreach (string cc in new[] { "LT", "SE" })
            foreach (int day in new[] { 0, 2, 3 })
                holidayCells[cc + "_" + Mon.AddDays(day).ToString("yyyy-MM-dd")] = null;

        Rules.ApplyHolidayRules(ref plan, Mon, Mon.AddDays(4), holidayCells);

        Assert.Equal(7, Hours(lt, Mon.AddDays(1)));   // Tue, before the first holiday
        Assert.Equal(8, Hours(lt, Mon.AddDays(2)));   // Wed, the next holiday follows a holiday
        Assert.Equal(6, Hours(lt, Mon));              // under 7 h stays
        Assert.Equal(8, Hours(lt, Mon.AddDays(4)));
        // The SE cells stay at 8 h on every day, holidays included, so the shortening applies to
        // LT only.
        for (int day = 0; day <= 4; day++)
            Assert.Equal(8, Hours(se, Mon.AddDays(day)));
    }

    static double[] Week(double weekday, double sat, double sun)
    {
        return new double[] { sun, weekday, weekday, weekday, weekday, weekday, sat };
    }

    [Fact]
    public void ValidateAgreement_LithuanianWeekChecksEveryLimit()
    {
        Rules lt = Rules.GetCountryRules("LT", false);
        IList<string> errors = new List<string>();
        // A valid LT week has 40 h and 1 h breaks, with -1 marking no break on the free weekend.
        // It has 16 h daily and 24 h weekend rest, and a longest rest of 48 h.
        Assert.True(lt.ValidateAgreement(1, 40, Week(8, 0, 0), Week(1, -1, -1), Week(16, 24, 24), 48, ref errors));
        Assert.Empty(errors);

        double[] breaks = Week(1, -1, -1);
        breaks[(int)DayOfWeek.Monday] = 0.25;
        breaks[(int)DayOfWeek.Friday] = 3;
        double[] rest = Week(16, 24, 24);
        rest[(int)DayOfWeek.Tuesday] = 10;
        // Each limit is broken once: 42 h, work on Saturday and Sunday, a 15 minute break and a 3
        // h break, 10 h rest on Tuesday, and a 30 h longest rest. Together these give seven
        // messages, the third being the Sunday one.
        Assert.False(lt.ValidateAgreement(1, 42, Week(8, 6, 1), breaks, rest, 30, ref errors));
        Assert.Equal(7, errors.Count);
        Assert.All(errors, e => Assert.StartsWith("LT: ", e));
        Assert.Equal("LT: " + Resources.GetString("SundayFree"), errors[2]);
        // The two-argument overload accepts these values for LT.
        Assert.True(lt.ValidateAgreement(1000, 1, ref errors));
    }

    [Fact]
    public void ValidateAgreement_SwedishAndNorwegianLimits()
    {
        Rules se = Rules.GetCountryRules("SE", false);
        Rules no = Rules.GetCountryRules("NO", false);
        double[] none = Week(0, 0, 0);
        IList<string> errors = new List<string>();

        // SE accepts 45 h but fails at 46 h. The other overload passes 160 and fails 168, both
        // with 4.
        Assert.True(se.ValidateAgreement(1, 45, Week(9, 0, 0), none, none, 0, ref errors));
        Assert.False(se.ValidateAgreement(1, 46, Week(9, 1, 0), none, none, 0, ref errors));
        Assert.True(se.ValidateAgreement(160, 4, ref errors));
        Assert.False(se.ValidateAgreement(168, 4, ref errors));

        // NO accepts a 9 h Saturday in a 60 h week, but a 10 h Saturday fails even at 40 h. The
        // overload passes 150 and fails 151.
        Assert.True(no.ValidateAgreement(1, 60, Week(9, 9, 0), none, none, 0, ref errors));
        Assert.False(no.ValidateAgreement(1, 40, Week(8, 10, 0), none, none, 0, ref errors));
        Assert.True(no.ValidateAgreement(150, 4, ref errors));
        Assert.False(no.ValidateAgreement(151, 4, ref errors));

        // There are four failures in all, two per country, appended in call order to the shared
        // list.
        Assert.Equal(4, errors.Count);
        Assert.StartsWith("SE: ", errors[0]);
        Assert.StartsWith("NO: ", errors[3]);
    }

    [Fact]
    public void OtherCountriesAcceptEverythingAndOnlyTheyValidatePlans()
    {
        // Lower-case "lt" does not match the LT rules and gets the fallback rules, which accept
        // even 100 h weeks and zero rest.
        Rules common = Rules.GetCountryRules("lt", false);
        IList<string> errors = new List<string>();
        Assert.True(common.ValidateAgreement(1, 100, Week(20, 20, 20), Week(5, 5, 5), Week(0, 0, 0), 0, ref errors));
        Assert.True(common.ValidateAgreement(1000, 0, ref errors));
        // Only the fallback rules validate a plan here; the NO rules throw a plain Exception.
        Assert.True(common.ValidateWorkPlan(new Plan(Mon, Mon), out errors));
        Assert.Throws<Exception>(() => Rules.GetCountryRules("NO", false).ValidateWorkPlan(new Plan(Mon, Mon), out errors));
    }

    [Fact]
    public void ValidationEvents_HandlerCanStopAndIsRequired()
    {
        // With true, violations go through RuleValidationError. The handler sets stop, which ends
        // the check after the first violation, so one message is kept.
        Rules lt = Rules.GetCountryRules("LT", true);
        object seen = null;
        lt.RuleValidationError += (object data, string error, out bool stop) => { seen = data; stop = true; };
        IList<string> errors = new List<string>();
        Assert.False(lt.ValidateAgreement(7, 42, Week(8, 6, 1), Week(1, -1, -1), Week(16, 24, 24), 48, ref errors));
        Assert.Single(errors);
        // The handler receives the first argument, 7, as its data.
        Assert.Equal(7, seen);

        Rules unhandled = Rules.GetCountryRules("SE", true);
        // With events on and no handler attached, a failing check throws ApplicationException.
        Assert.Throws<ApplicationException>(() => unhandled.ValidateAgreement(168, 4, ref errors));
    }
}
