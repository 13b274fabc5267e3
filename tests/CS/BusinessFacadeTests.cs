/*
 * Checks the business facade's arithmetic by giving fixed inputs and comparing the values that
 * come back. It covers budget percentages, agreement week hours and their average, overtime and
 * undertime scopes, and break adjustment, all through public methods only. AddWeek builds one
 * detail row per week, with the same time string on Monday to Thursday and a separate Friday
 * value. Col turns the scope lists that SalarySystem returns into a TimeStringCol so their length
 * and bounds can be compared.
 */
using System;
using System.Collections.Generic;
using System.Data;
using JALLEVIO.BRARALIX.BusinessFacade;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using Xunit;

public class BusinessFacadeTests
{
    [Fact]
    public void BudgetPercentageArithmetic()
    {
        // Percentage is value over turnover, so 50 of 200 is 25. CalcValue and CalcTurnover invert
        // it: 25% of 200 is 50, and a value of 50 at 25% means a turnover of 200.
        Assert.Equal(25m, BudgetSystem.CalcPct(200m, 50m));
        Assert.Equal(50m, BudgetSystem.CalcValue(200m, 25m));
        Assert.Equal(200m, BudgetSystem.CalcTurnover(50m, 25m));
        // A zero turnover or a DBNull operand yields DBNull, not a number and not a division
        // error.
        Assert.Equal(DBNull.Value, BudgetSystem.CalcPct(0m, 50m));
        Assert.Equal(DBNull.Value, BudgetSystem.CalcValue(200m, DBNull.Value));
        Assert.Equal(DBNull.Value, BudgetSystem.CalcTurnover(DBNull.Value, 25m));
    }

    /// <summary>
    /// Saturday and Sunday columns stay unset, and friday may be null, which gives a week with only
    /// four working days.
    /// </summary>
    static void AddWeek(AgreementDetails details, byte weekNr, string weekday, string friday)
    {
        DataRow row = details.NewRow();
        row[AgreementDetails.AGREEMENT_ID_FIELD] = 1;
        row[AgreementDetails.WEEK_NR_FIELD] = weekNr;
        row[AgreementDetails.DEP_ID_FIELD] = 1;
        foreach (DayOfWeek d in new[] { DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday })
            row[AgreementDetails.GetWeekDayFieldName(d)] = weekday;
        row[AgreementDetails.FRIDAY_FIELD] = friday;
        details.Rows.Add(row);
    }

    [Fact]
    public void AgreementHourArithmetic()
    {
        AgreementDetails details = new AgreementDetails();
        AddWeek(details, 1, "0800-1630:030", "0800-1630:030");
        AddWeek(details, 2, "0800-1630:030", null);
        Agreements agreements = new Agreements(5);
        agreements.Rows.Add(1, 5, "A", new DateTime(2024, 1, 1), false, DBNull.Value);
        AgreementSystem system = new AgreementSystem();

        double[] dayHours, breaks, rest;
        double maxRest;
        // Each day runs 0800-1630 less a 30 minute break, which is 8 h, so five days give 40. A
        // day without work gets break -1. Rest runs from 16:30 to the next 08:00, which is 15.5 h.
        // The longest rest is the weekend, from Friday 16:30 to Monday 08:00: 7.5 + 48 + 8 = 63.5.
        double week = system.CountWorkAgreementWeekHours(new List<DataRow> { details.Rows[0] }, out dayHours, out breaks, out rest, out maxRest);
        Assert.Equal(40, week);
        Assert.Equal(8, dayHours[(int)DayOfWeek.Monday]);
        Assert.Equal(0.5, breaks[(int)DayOfWeek.Monday]);
        Assert.Equal(-1, breaks[(int)DayOfWeek.Saturday]);
        Assert.Equal(15.5, rest[(int)DayOfWeek.Monday]);
        Assert.Equal(63.5, maxRest);

        // A morning and an afternoon block on the same days: the rest runs from the afternoon's end.
        AgreementDetails split = new AgreementDetails();
        AddWeek(split, 1, "0800-1200", "0800-1200");
        // The second row gets another department id, so the two week-1 rows differ by department.
        split.Rows[0][AgreementDetails.DEP_ID_FIELD] = 2;
        AddWeek(split, 1, "1300-1700", "1300-1700");
        system.CountWorkAgreementWeekHours(new List<DataRow> { split.Rows[0], split.Rows[1] }, out dayHours, out breaks, out rest, out maxRest);
        // Rest is counted from 17:00 to the next 08:00, giving 15 h, not 20 h from the morning
        // block's 12:00.
        Assert.Equal(15, rest[(int)DayOfWeek.Monday]);

        // Week 1 has 40 h and week 2, without a Friday, has 32 h, so the average is 36. A
        // reference date before the agreement row's date gives 0.
        Assert.Equal(36, system.CountWorkAgreementWeekHourAvg(agreements, details, new DateTime(2024, 3, 1), false));
        Assert.Equal(0, system.CountWorkAgreementWeekHourAvg(agreements, details, new DateTime(2023, 3, 1), false));
    }

    static TimeStringCol Col(IList<string> timeStrings)
    {
        return TimeStringCol.FromTimeStringList(timeStrings);
    }

    [Fact]
    public void OvertimeAndUndertimeScopes()
    {
        SalarySystem system = new SalarySystem();
        IList<string> ot, ut, plan;

        // Registering until 17:30 against a plan ending at 16:30 gives one hour of overtime
        // starting at 16:30 and no undertime. The plan counts 8 h after its break.
        system.findUTAndOTScopes("0800-1630:030", "0800-1730:030", TimeSpan.Zero, TimeSpan.Zero, out ot, out ut, out plan);
        Assert.Equal(TimeSpan.FromHours(1), Col(ot).Length);
        Assert.Equal(TimeSpan.FromHours(16.5), Col(ot).MinStartTime);
        Assert.Empty(ut);
        Assert.Equal(TimeSpan.FromHours(8), Col(plan).Length);

        // A carried week balance counts as overtime already worked.
        system.findUTAndOTScopes("0800-1630:030", "0800-1630:030", TimeSpan.FromHours(1), TimeSpan.Zero, out ot, out ut, out plan);
        // The times match the plan, yet there is still 1 h of overtime, because the balance
        // supplies it.
        Assert.Equal(TimeSpan.FromHours(1), Col(ot).Length);

        // A positive UT balance leaves the last part of the registered time as undertime.
        system.findUTAndOTScopes("0800-1630:030", "0800-1430:030", TimeSpan.Zero, TimeSpan.FromHours(1), out ot, out ut, out plan);
        // The registration ends two hours early, yet only the 1 h balance becomes undertime, and
        // it ends at 14:30.
        Assert.Empty(ot);
        Assert.Equal(TimeSpan.FromHours(1), Col(ut).Length);
        Assert.Equal(TimeSpan.FromHours(14.5), Col(ut).MaxEndTime);

        // An unparsable plan string gives empty overtime and plan lists instead of an exception.
        system.findUTAndOTScopes("bad", "0800-1630:030", TimeSpan.Zero, TimeSpan.Zero, out ot, out ut, out plan);
        Assert.Empty(ot);
        Assert.Empty(plan);
    }

    [Fact]
    public void AdjustBreaksAddsTheMissingPlannedBreak()
    {
        // The 15 minutes registered grow by the 30 minutes that the plan asks for beyond them.
        Assert.Equal(TimeSpan.FromMinutes(45), new TimeStringCol(new RegPlanSystem().AdjustBreaks("0800-1600:045", "0800-1600:015")).BreakLength);
    }
}
