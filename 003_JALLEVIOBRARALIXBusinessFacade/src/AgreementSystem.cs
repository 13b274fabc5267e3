/*
 * Reads work agreements and their weekly schedule rows through data-access objects and turns them
 * into hour figures: totals for a date range, weekly and monthly averages, and AgreedTime periods
 * that follow each agreement's week cycle. The multi-employee reads go through an in-memory cache
 * keyed by a comma-joined employee ID string. A schedule is split by WEEK_NR into a hashtable of
 * row lists, and each date is mapped to a cycle week and a weekday column. The same day-by-day
 * walk either sums minutes or, when a Plan is passed by reference, writes each day's cell into a
 * plan row per department and employee. Validation recomputes per-week day hours, breaks and rest
 * gaps and checks them against rule rows. Each lookup of detail rows sets the detail table's
 * DefaultView sort to AGREEMENT_ID just before FindRows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;

using JALLEVIO.BRARALIX.Common;
using static JALLEVIO.BRARALIX.Common.Configuration;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
    /// <summary>
    /// Its only state is the three helper objects below, created with each instance.
    /// </summary>
    public class AgreementSystem
    {
        private AgreementData agreementData = new AgreementData();
        private AgreementDetailData agreementDetailData = new AgreementDetailData();
        /// <summary>
        /// Used only by GetDepAgreedTimes, to load the employees of a department plan.
        /// </summary>
        private EmployeeSystem employeeSystem = new EmployeeSystem();

        /// <summary>
        /// Loads one employee's agreements and stores the employee record and ID on the returned
        /// set; the overloads that take only an Agreements object read the employee back from
        /// agreements.Employee.
        /// </summary>
        public Agreements GetAgreements(EmployeeRecord employee)
        {
            Agreements employeeAgreements = agreementData.GetEmployeeAgreements(employee.EmployeeID);
            employeeAgreements.EmployeeID = employee.EmployeeID;
            employeeAgreements.Employee = employee;
            return employeeAgreements;
        }

        /// <summary>
        /// employeeIDs is a comma-separated ID list, as readEmployeeListAgreements builds it, and
        /// it is both the query input and the cache key under "Agreements". Null or empty input
        /// returns a new empty set and does not touch the cache. useCash and saveToCash act
        /// independently, so false/true always queries and then overwrites the cached entry.
        /// </summary>
        public Agreements GetAgreements(string employeeIDs, bool useCash, bool saveToCash)
        {
            if (employeeIDs != null && employeeIDs.Length > 0)
            {
                object obj;
                // The key is the exact string, so "1, 2" and "2, 1" are separate cache entries.
                if (useCash && MemCash.Fetch("Agreements", employeeIDs, out obj))
                {
                    return (Agreements)obj;
                }

                Agreements employeeAgreements = agreementData.GetAgreements(employeeIDs);

                if (saveToCash)
                {
                    MemCash.Cash("Agreements", employeeIDs, employeeAgreements);
                }

                return employeeAgreements;
            }
            else
            {
                return new Agreements();
            }
        }

        /// <summary>
        /// Single-employee read with no cache, used by GetEmplAgreedTimes.
        /// </summary>
        public AgreementDetails GetAgreementDetails(int employeeID)
        {
            return agreementDetailData.GetEmployeeAgreementDetails(employeeID);
        }

        /// <summary>
        /// Same cache pattern as the agreement overload above, under the "AgreementDetails" cache
        /// name.
        /// </summary>
        public AgreementDetails GetAgreementDetails(string employeeIDs, bool useCash, bool saveToCash)
        {
            if (employeeIDs != null && employeeIDs.Length > 0)
            {
                object obj;
                if (useCash && MemCash.Fetch("AgreementDetails", employeeIDs, out obj))
                {
                    return (AgreementDetails)obj;
                }

                AgreementDetails agrDetails = agreementDetailData.GetAgreementDetails(employeeIDs);

                if (saveToCash)
                {
                    MemCash.Cash("AgreementDetails", employeeIDs, agrDetails);
                }

                return agrDetails;
            }
            else
            {
                return new AgreementDetails();
            }
        }

        public void UpdateAgreements(Agreements agreements)
        {
            agreementData.UpdateAgreements(agreements);
        }

        public void UpdateAgreementDetails(AgreementDetails agreementDetails)
        {            
            agreementDetailData.UpdateAgreementDetails(agreementDetails);
        }

        /// <summary>
        /// Count Work Agreement Hours that are in effect during specified period.
        /// Hours are counted one month - from startDate to the end of first month.
        /// </summary>
        /// <param name="agreements">Work agreements.</param>
        /// <param name="agreementDetails">Work agreement schedules.</param>
        /// <param name="startDate">Period start date.</param>
        /// <returns>Agreement Hours.</returns>
        public double CountWorkAgreementHours(JALLEVIO.BRARALIX.Common.Data.Agreements agreements, JALLEVIO.BRARALIX.Common.Data.AgreementDetails agreementDetails, DateTime startDate)
        {
            // The end is the day before startDate plus one calendar month, as both ends are
            // inclusive in the count. Example: Jan 1 gives Jan 31.
            DateTime endDate = startDate.AddMonths(1).AddDays(-1);
            return CountWorkAgreementHours(agreements, agreementDetails, startDate, endDate);
        }

        /// <summary>
        /// Count Work Agreement Hours that are in effect during specified period.
        /// </summary>
        public double CountWorkAgreementHours(Agreements agreements, AgreementDetails agreementDetails, DateTime startDate, DateTime endDate)
        {
            Plan referencePlan = null;
            // A null plan makes the internal overload sum minutes instead of filling plan cells.
            return CountWorkAgreementHours(agreements.Employee, agreements, agreementDetails, startDate, endDate, ref referencePlan);
        }

        /// <summary>
        /// Count Work Agreement Hours that are in effect during specified period.
        /// </summary>
        /// <param name="agreements">Work agreements.</param>
        /// <param name="agreementDetails">Work agreement schedules.</param>
        /// <param name="startDate">Period start date.</param>
        /// <param name="endDate">Period end date.</param>
        /// <param name="workPlan">Plan to search and fill wiht agreements.</param>
        /// <returns>Agreement Hours.</returns>
        internal double CountWorkAgreementHours(EmployeeRecord employee, Agreements agreements, AgreementDetails agreementDetails, DateTime startDate, DateTime endDate, ref Plan workPlan)
        {
            // Agreement hours are summed by minutes and later are converted to hours.
            long minutes = 0;

            // Only this employee's agreement rows are read, even if the set holds rows for several
            // employees.
            DataRow[] agrRows = agreements.FindEmployeeRows(employee.EmployeeID);

            DataTable detailTable = (DataTable)agreementDetails;

            foreach (DataRow agreementRow in agrRows)
            {
                // Deleted rows are skipped because ADO.NET throws when a deleted row's current
                // field values are read.
                if (agreementRow.RowState != DataRowState.Deleted)
                {
                    DateTime agrStartDate = (DateTime)agreementRow["START_DATE"];
                    // A null END_DATE means the agreement is open-ended, so MaxValue makes the end
                    // side of the overlap test always pass.
                    DateTime agrEndDate = DateTime.MaxValue;
                    if (!(agreementRow["END_DATE"] is DBNull))
                    {
                        agrEndDate = (DateTime)agreementRow["END_DATE"];
                    }

                    // Overlap test with both ends inclusive. Example: agreement Jan 10 to Feb 5
                    // and period Feb 1 to Feb 28 overlap, and the counted span is clipped to Feb 1
                    // to Feb 5.
                    if (agrStartDate <= endDate && agrEndDate >= startDate)
                    {
                        DateTime periodStart = agrStartDate < startDate ? startDate : agrStartDate;
                        DateTime periodEnd = agrEndDate > endDate ? endDate : agrEndDate;

                        // FindRows searches on the current sort key, so the sort must be set
                        // before the lookup; this changes the DefaultView of the caller's table.
                        detailTable.DefaultView.Sort = "AGREEMENT_ID";
                        DataRowView[] detailRows = detailTable.DefaultView.FindRows(agreementRow["ID"]);

                        if (detailRows.Length > 0)
                        {
                            // The agreement start, not periodStart, anchors the cycle week
                            // numbering, so week 1 of the schedule stays tied to the day the
                            // agreement began. When workPlan is not null the callee only fills
                            // plan cells and adds 0 minutes.
                            minutes += CountScheduledTimeMinutes(detailRows, agrStartDate, periodStart,  periodEnd, employee, ref workPlan);
                        }
                    }
                }
            }

            // Example: 9000 minutes gives 150.0 hours.
            double hours = minutes / 60.0;
            return hours;
        }

        /// <summary>
        /// Multiplies the weekly average by one of two fixed factors chosen by
        /// Options.BasicAgreementWeekCalcRule. Example: 37.5 week hours give 162.375 with 4.33 or
        /// 163.0546875 with 4.348125.
        /// </summary>
        public double CountWorkAgreementMonthHourAvg(Agreements agreements, AgreementDetails agreementDetails, DateTime theDate, bool isOKToUseLatest)
        {
            double weekHours = CountWorkAgreementWeekHourAvg(agreements, agreementDetails, theDate, isOKToUseLatest);

            if (Options.BasicAgreementWeekCalcRule)
            {
                return weekHours * 4.33;
            }
            else
            {
                return weekHours * 4.348125;
            }
        }

        /// <summary>
        /// Returns the average week hours of the first current agreement whose date range contains
        /// theDate. It returns 0 if none matches or the matching agreement has no detail rows.
        /// </summary>
        public double CountWorkAgreementWeekHourAvg(Agreements agreements, AgreementDetails agreementDetails, DateTime theDate, bool isOKToUseLatest)
        {
            double weekHours = 0.0;

            // Selecting CurrentRows leaves deleted rows out, so their fields are never read.
            DataRow[] currentAgreementRows = agreements.Select(null, null, DataViewRowState.CurrentRows);
            for (int i = 0; i < currentAgreementRows.Length; i++)
            {
                DataRow agreementRow = currentAgreementRows[i];
                DateTime agrStartDate = DataHelper.ToDateTime(agreementRow["START_DATE"]);
                // The helper is given MaxValue as the fallback end, which treats a missing end
                // date as open-ended.
                DateTime agrEndDate = DataHelper.ToDateTime(agreementRow["END_DATE"], DateTime.MaxValue);

                // With isOKToUseLatest, the row whose loop index equals Rows.Count - 1 is accepted
                // even when theDate lies outside its range.
                if ((agrStartDate <= theDate && agrEndDate >= theDate) || (isOKToUseLatest && i == agreements.Rows.Count - 1))
                {
                    // Yes that is a proper agreement on the date.

                    DataTable detailTable = agreementDetails;
                    detailTable.DefaultView.Sort = "AGREEMENT_ID";
                    DataRowView[] detailRows = detailTable.DefaultView.FindRows(agreementRow["ID"]);
                    // The loop stops here instead of trying later agreements, so the result stays
                    // 0.
                    if (detailRows.Length <= 0)
                    {
                        // No agreement valid agreement details have been find.
                        break;
                    }
                    
                    // Only the first accepted agreement counts; the break below ends the search.
                    weekHours = countWorkAgreementWeekHourAvg(detailRows);

                    // A proper agreemnt has been found - break loop.
                    break;
                }
            }                

            return weekHours;
        }

        /// <summary>
        /// Counts agreement average work week hours.
        /// </summary>
        /// <param name="periodSchedule">Agreement work plan cells to count hours.</param>
        /// <returns>Agreement week hours average.</returns>
        private double countWorkAgreementWeekHourAvg(DataRowView[] periodSchedule)
        {
            Hashtable weekSchedules = SplitToWeekSchedules(periodSchedule);
            // Averages over the distinct WEEK_NR values found in the detail rows.
            return countWorkAgreementWeekHourAvg(weekSchedules);
        }

        /// <summary>
        /// Counts agreement average work week hours.
        /// </summary>
        /// <param name="weekSchedules">Agreement work plan.</param>
        /// <returns>Agreement week hours average.</returns>
        private double countWorkAgreementWeekHourAvg(Hashtable weekSchedules)
        {
            IDictionaryEnumerator weekEnum = weekSchedules.GetEnumerator();
            // The divisor is the number of distinct week numbers. Example: a two-week cycle with
            // 40 and 30 hours averages 35.
            int weeksInCycle = weekSchedules.Count;

            double totalHours = 0.0;
            while(weekEnum.MoveNext())
            {
                IList<DataRow> weekSchedule =(IList<DataRow>) weekEnum.Value;

                double[] dayHours, dayBreakHours;
                // Only the week total is needed here, so the per-day arrays are dropped.
                double hours = CountWorkAgreementWeekHours(weekSchedule, out dayHours, out dayBreakHours);

                totalHours += hours;
            }

            return totalHours / weeksInCycle;
        }

        /// <summary>
        /// Count week schedule work hours.
        /// </summary>
        /// <param name="weekSchedule">Week schedule.</param>
        /// <param name="dayHours">Day hours.</param>
        /// <param name="dayBreakHours">Break hours between work days.</param>
        /// <param name="dayRestHours">Hours between starts of work days.</param>
        /// <param name="maxRestHours">Maximum day rest hours.</param>
        /// <returns>Week total work hours.</returns>
        public double CountWorkAgreementWeekHours(IList<DataRow> weekSchedule, out double[] dayHours, out double[] dayBreakHours, out double[] dayRestHours, out double maxRestHours)
        {
            // Passes countRest as true so that rest gaps and the longest gap are computed as well.
            return countWorkAgreementWeekHours(weekSchedule, out dayHours, out dayBreakHours, true, out dayRestHours, out maxRestHours);
        }

        /// <summary>
        /// Count week schedule work hours.
        /// </summary>
        /// <param name="weekSchedule">Week schedule.</param>
        /// <param name="dayHours">Day hours.</param>
        /// <param name="dayBreakHours">Break hours between work days.</param>
        /// <returns>Week total work hours.</returns>
        public double CountWorkAgreementWeekHours(IList<DataRow> weekSchedule, out double[] dayHours, out double[] dayBreakHours)
        {
            double[] rHours;
            double mHours;
            // Rest gaps are not computed, and the two rest outputs are discarded.
            return countWorkAgreementWeekHours(weekSchedule, out dayHours, out dayBreakHours, false, out rHours, out mHours);
        }

        /// <summary>
        /// Count week schedule work hours.
        /// </summary>
        /// <param name="weekSchedule">Week schedule.</param>
        /// <param name="dayHours">Day hours.</param>
        /// <param name="dayBreakHours">Break hours between work days.</param>
        /// <param name="countRest">If should count rest hours.</param>
        /// <param name="dayRestHours">Hours between starts of work days.</param>
        /// <param name="maxRestHours">Maximum day rest hours.</param>
        /// <returns>Week total work hours.</returns>
        private double countWorkAgreementWeekHours(IList<DataRow> weekSchedule, out double[] dayHours, out double[] dayBreakHours, bool countRest, out double[] dayRestHours, out double maxRestHours)
        {
            // Sums every weekday cell of every row in one week schedule. Rows that share a
            // weekday, such as rows for different departments, add into the same day.
            double weekHours = 0.0;

            dayHours = new double[7];
            // -1 marks a day with no work cell in any row; validateRuleDayBreak skips such days.
            dayBreakHours = new double[] { -1, -1, -1, -1, -1, -1, -1 };
            // The start and end arrays exist only when rest is counted; a day with both values
            // still zero counts as not yet seen.
            TimeSpan[] dayStart = countRest ? new TimeSpan[7] : null;
            TimeSpan[] dayEnd = countRest ? new TimeSpan[7] : null;

            foreach (DataRow row in weekSchedule)
            {
                for (DayOfWeek dayOfWeek = DayOfWeek.Sunday; dayOfWeek <= DayOfWeek.Saturday; dayOfWeek += 1)
                {
                    // For each day of week.
                    int dayOfWeekInt = (int)dayOfWeek;

                    string key = AgreementDetails.GetWeekDayFieldName(dayOfWeek);

                    object obj = row[key];
                    // Zero-time cells are skipped, so those days keep 0 hours and the -1 break
                    // sentinel.
                    bool isWorkDay = !CommonFunctions.IsZeroTimeString(obj);
                    if (isWorkDay)
                    {
                        TimeStringCol timeString = new TimeStringCol(obj.ToString());
                        double breakHours = timeString.BreakLength.TotalHours;

                        // The first working cell replaces the sentinel instead of adding to it.
                        // Example: a 0.5 h break gives 0.5, not -0.5.
                        if (dayBreakHours[dayOfWeekInt] == -1)
                        {
                            dayBreakHours[dayOfWeekInt] = breakHours;
                        }
                        else
                        {
                            dayBreakHours[dayOfWeekInt] += breakHours;
                        }

                        if (countRest)
                        {
                            // The start and end of each working block are merged into one span per
                            // weekday, which CountRestHours needs.
                            UpdateDayStartEnd(timeString.MinStartTime, timeString.MaxEndTime, dayOfWeekInt, ref dayStart, ref dayEnd);
                        }

                        // Day and week totals add the same Length, so weekHours equals the sum of
                        // dayHours.
                        dayHours[(int)dayOfWeek] += timeString.Length.TotalHours;
                        weekHours += timeString.Length.TotalHours;
                    }
                }
            }

            if (countRest)
            {
                // Rest is computed only after all rows have been merged into the per-day spans.
                dayRestHours = CountRestHours(dayStart, dayEnd, out maxRestHours);
            }
            else
            {
                dayRestHours = null;
                maxRestHours = 0;
            }

            return weekHours;
        }

        /// <summary>
        /// Widens a weekday's span with one more work block. The first block on a day sets both
        /// start and end.
        /// </summary>
        internal static void UpdateDayStartEnd(TimeSpan startTime, TimeSpan endTime, int dayOfWeekInt, ref TimeSpan[] dayStart, ref TimeSpan[] dayEnd)
        {
            TimeSpan currentDayStart = dayStart[dayOfWeekInt];
            TimeSpan currentDayEnd = dayEnd[dayOfWeekInt];

            if (currentDayStart == TimeSpan.Zero && currentDayEnd == TimeSpan.Zero)
            {
                dayStart[dayOfWeekInt] = startTime;
                dayEnd[dayOfWeekInt] = endTime;
                return;
            }

            // A later block extends the side it lies beyond, where its gap is the larger one.
            // Example: the day is 08:00-12:00 and the block is 13:00-17:00. The gap after is 1h
            // and the gap before is -9h, so 1 > -9 and the end is updated.
            TimeSpan deltaAfter = startTime - currentDayEnd;
            TimeSpan deltaBefore = currentDayStart - endTime;
            // The opposite case: day 13:00-17:00 and block 08:00-12:00 give -9 h after and 1 h
            // before, so -9 > 1 is false and the start becomes 08:00.
            if (deltaAfter > deltaBefore)
            {
                // Update end.
                dayEnd[dayOfWeekInt] = endTime;
                return;
            }
            else
            {
                // Update start.
                dayStart[dayOfWeekInt] = startTime;
                return;
            }
        }

        /// <summary>
        /// For each weekday, gives the hours from that day's end to the next work start found later
        /// in the week, wrapping past Saturday. maxRestHours is the largest of the seven values.
        /// </summary>
        internal static double[] CountRestHours(TimeSpan[] dayStart, TimeSpan[] dayEnd, out double maxRestHours)
        {
            double[] dayRestHours = new double[7];

            maxRestHours = 0;

            for (DayOfWeek dayOfWeek = DayOfWeek.Sunday; dayOfWeek <= DayOfWeek.Saturday; dayOfWeek += 1)
            {
                // For each day of week.
                int dayOfWeekInt = (int)dayOfWeek;
                TimeSpan thisDayEnd = dayEnd[dayOfWeekInt];
                // Non-working days get a value too; their end is zero, so their gap begins at
                // midnight.
                double hoursToNextDayStart = getHoursToNextDayStart(dayOfWeek, thisDayEnd, dayStart);

                maxRestHours = Math.Max(maxRestHours, hoursToNextDayStart);
                dayRestHours[dayOfWeekInt] = hoursToNextDayStart;
            }

            return dayRestHours;
        }

        private static double getHoursToNextDayStart(DayOfWeek thisDayOfWeek, TimeSpan thisDayEnd, TimeSpan[] dayStart)
        {
            // Begins with the rest of this day. Example: an end of 17:00 leaves 7 h.
            double hours = (new TimeSpan(24, 0, 0) - thisDayEnd).TotalHours;

            int thisDayOfWeekInt = (int)thisDayOfWeek;

            int dayOfWeekInt = thisDayOfWeekInt;
            TimeSpan nextDayStart;
            // Each following day without a start adds 24 h, and the first day with a start adds
            // its start hours and ends the walk. Example: Friday ends 17:00, Saturday and Sunday
            // are off and Monday starts 08:00: 7 + 24 + 24 + 8 = 63 h.
            do
            {
                dayOfWeekInt = dayOfWeekInt == 6 ? 0 : dayOfWeekInt + 1;
                nextDayStart = dayStart[dayOfWeekInt];

                // A start of exactly 00:00 is read as no work that day.
                if (nextDayStart == TimeSpan.Zero)
                {
                    // After six empty days the walk returns to this day. It adds this day's own
                    // start if it has one, such as 159 h for a single Monday 08:00-17:00. If the
                    // whole week is empty it adds nothing more, giving 168 h.
                    if (dayOfWeekInt != thisDayOfWeekInt)
                    {
                        hours += 24;
                    }
                }
                else
                {
                    hours += nextDayStart.TotalHours;
                    break;
                }
            } while (dayOfWeekInt != thisDayOfWeekInt);

            return hours;
        }

        /// <summary>
        /// Splits combined schedule record set to week schedules.
        /// </summary>
        /// <param name="periodSchedule">Period schdule cells.</param>
        /// <returns>Table, where Key = week number and Value = list of schedule records for that week.</returns>
        public Hashtable SplitToWeekSchedules(DataRowView[] periodSchedule)
        {
            // Keys are int week numbers and values are List<DataRow> in input order; empty input
            // gives an empty table.
            Hashtable scheduleTable = new Hashtable();

            // Sort out by weeks.
            foreach (DataRowView detailsRow in periodSchedule)
            {
                // Unboxing needs the exact stored type, so WEEK_NR must hold byte values. It is
                // widened to int so that int lookups elsewhere match the keys.
                int weekNr = (byte)detailsRow["WEEK_NR"];

                if (!scheduleTable.Contains(weekNr))
                {
                    IList<DataRow> weekSchedule = new List<DataRow>();
                    weekSchedule.Add(detailsRow.Row);
                    scheduleTable.Add(weekNr, weekSchedule);
                }
                else
                {
                    IList<DataRow> weekSchedule = (List<DataRow>)scheduleTable[weekNr];
                    weekSchedule.Add(detailsRow.Row);
                }
            }

            return scheduleTable;
        }

        /// <summary>
        /// Count scheduled work time.
        /// </summary>
        internal long CountScheduledTimeMinutes(Hashtable weekSchedules, DateTime scheduleStartDate, DateTime periodStart, DateTime periodEnd)
        {
            EmployeeRecord employee = default(EmployeeRecord);
            Plan referencePlan = null;
            // Passes a null plan, so the walk only sums minutes.
            return CountScheduledTimeMinutes(weekSchedules, scheduleStartDate, periodStart, periodEnd, employee, ref referencePlan);
        }

        /// <summary>
        /// Count scheduled work time.
        /// </summary>
        /// <param name="periodSchedule">Period schdule cells.</param>
        /// <param name="scheduleStartDate">Schedule start date.</param>
        /// <param name="periodStart">Period start.</param>
        /// <param name="periodEnd">Period end.</param>
        /// <param name="employee">Employee of the agreement.</param>
        /// <param name="workPlan">Work plan</param>
        /// <returns>Scheduled time in minutes.</returns>
        internal long CountScheduledTimeMinutes(DataRowView[] periodSchedule, DateTime scheduleStartDate, DateTime periodStart, DateTime periodEnd, EmployeeRecord employee, ref Plan workPlan)
        {
            // Split to weeks...
            Hashtable weekSchedules = SplitToWeekSchedules(periodSchedule);            

            // The split happens on every call, so the hashtable is not kept between calls.
            return CountScheduledTimeMinutes(weekSchedules, scheduleStartDate, periodStart, periodEnd, employee, ref workPlan);
        }

        /// <summary>
        /// Count scheduled work time.
        /// </summary>
        /// <param name="scheduleStartDate">Schedule start date.</param>
        /// <param name="periodStart">Period start.</param>
        /// <param name="periodEnd">Period end.</param>
        /// <param name="employee">Employee of the agreement.</param>
        /// <param name="workPlan">Work plan</param>
        /// <returns>Scheduled time in minutes.</returns>
        private long CountScheduledTimeMinutes(Hashtable weekSchedules, DateTime scheduleStartDate, DateTime periodStart, DateTime periodEnd, EmployeeRecord employee, ref Plan workPlan)
        {
            // Walks one day at a time with both ends inclusive, and stops at periodEnd or at the
            // employee's end date, whichever comes first.
            DateTime periodDate = periodStart;
            int weeksInCycle = weekSchedules.Count;
            long workMinutes = 0;
            while (periodDate <= periodEnd && periodDate <= employee.EndDate)
            {
                // The schedule start anchors the cycle, and the week count comes from the number
                // of distinct WEEK_NR keys.
                int cycleWeekNr = CommonFunctions.CalculateCycleWeekNr(scheduleStartDate, periodDate, weeksInCycle);
                IList<DataRow> weekSchedule = (List<DataRow>)weekSchedules[cycleWeekNr];
                string colName = AgreementDetails.GetWeekDayFieldName(periodDate.DayOfWeek);

                // A cycle week number with no matching key yields null, and that day contributes
                // nothing.
                if (weekSchedule != null)
                {
                    foreach (DataRow scheduleRow in weekSchedule)
                    {
                        object itemData = scheduleRow[colName];

                        // With a plan, each schedule row writes its cell into the plan row for its
                        // DEP_ID and the employee, and no minutes are counted. Two rows with the
                        // same DEP_ID on one day leave the later row's value.
                        if (workPlan != null)
                        {
                            object departmentID = scheduleRow["DEP_ID"];

                            DataRow workPlanRow = findAddWorkPlanRow(departmentID, employee, false, ref workPlan);

                            // The column name must match the plan's date columns in the same
                            // yyyy-MM-dd form that CalculateEmplAgreedWorkedTimes reads.
                            string colString = periodDate.ToString("yyyy-MM-dd");

                            workPlanRow[colString] = itemData;
                        }
                        else
                        {
                            workMinutes += TimeStringCol.CountMinutes(itemData);
                        }
                    }
                }

                periodDate = periodDate.AddDays(1);
            }

            return workMinutes;
        }

        /// <summary>
        /// Builds periods with no schedule: the cycle is anchored at startDate, and each period
        /// carries defWeekHours unchanged as its hours.
        /// </summary>
        public IList<AgreedTime> GetDefAgreedTimes(DateTime startDate, DateTime endDate, int defWeeksInCycle, double defWeekHours)
        {
            IList<AgreedTime> agreedTimes = new List<AgreedTime>();
            DateTime minStartDate = startDate;
            DateTime maxEndDate = endDate;

            splitToAgreedTimes(startDate, endDate, null, defWeeksInCycle, defWeekHours, startDate, endDate, ref minStartDate, ref maxEndDate, ref agreedTimes);

            return agreedTimes;
        }

        /// <summary>
        /// The periods follow cycle boundaries and can reach past the requested range. The loop
        /// reloads the department's employees for the widened range until a pass leaves the range
        /// unchanged. Employees already in the result are not recomputed, so later passes only add
        /// employees newly found. On return the ref dates hold the widened range.
        /// </summary>
        public IDictionary<int, IList<AgreedTime>> GetDepAgreedTimes(int departmentID, ref DateTime startDate, ref DateTime endDate, bool checkRegPlan)
        {
            IDictionary<int, IList<AgreedTime>> emplAgreedTimes = new Dictionary<int, IList<AgreedTime>>();

            DateTime minStartDate = startDate;
            DateTime maxEndDate = endDate;

            do
            {
                startDate = minStartDate;
                endDate = maxEndDate;
                Employees deptEmployees = employeeSystem.GetDepartmentPlanEmployees(departmentID, startDate, endDate, checkRegPlan, false, true);

                // The dictionary is shared across passes, which lets the ContainsKey check skip
                // known employees.
                getEmployeeListAgreedTimes(deptEmployees.Rows.GetEnumerator(), ref minStartDate, ref maxEndDate, ref emplAgreedTimes);
            } while (startDate != minStartDate || endDate != maxEndDate);

            return emplAgreedTimes;
        }

        /// <summary>
        /// Makes a single pass over the given rows with no re-run; the ref dates come back widened.
        /// </summary>
        public IDictionary<int, IList<AgreedTime>> GetEmployeeListAgreedTimes(IList<DataRow> employeeList, ref DateTime startDate, ref DateTime endDate)
        {
            IDictionary<int, IList<AgreedTime>> emplAgreedTimes = new Dictionary<int, IList<AgreedTime>>();
            getEmployeeListAgreedTimes(employeeList.GetEnumerator(), ref startDate, ref endDate, ref emplAgreedTimes);
            return emplAgreedTimes;
        }

        private void getEmployeeListAgreedTimes(IEnumerator employeeEnum, ref DateTime startDate, ref DateTime endDate, ref IDictionary<int, IList<AgreedTime>> emplAgreedTimes)
        {
            Agreements agreements;
            AgreementDetails agreementDetails;
            // Loads agreements and details for every listed employee in one batched read before
            // any per-employee work.
            readEmployeeListAgreements(employeeEnum, out agreements, out agreementDetails);

            // The read above consumed the enumerator, so it is rewound here, which relies on the
            // enumerator supporting Reset.
            employeeEnum.Reset();

            // Iterate all Employees to aggregate agreements.
            while (employeeEnum.MoveNext())
            {
                DataRow emplRow = (DataRow)employeeEnum.Current;

                int employeeID = (int)emplRow["EMPLOYEE_ID"];
                // An employee listed more than once, such as one in several departments, is
                // processed only once.
                if (!emplAgreedTimes.ContainsKey(employeeID))
                {
                    EmployeeRecord employee = new EmployeeRecord(emplRow);
                    IList<DataRow> agrRows;
                    // The ref dates serve as both the input range and the widened output. Each
                    // employee is therefore computed over the range already widened by the
                    // employees before it.
                    IList<AgreedTime> agrTimes = GetEmplAgreedTimes(employee, startDate, endDate, ref startDate, ref endDate, agreements, agreementDetails, out agrRows);
                    emplAgreedTimes.Add(employeeID, agrTimes);
                }
            }
        }

        /// <summary>
        /// Builds a list such as "12, 34, 56" for the batched reads. An empty enumerator gives an
        /// empty string, and both reads then return empty sets.
        /// </summary>
        private void readEmployeeListAgreements(IEnumerator employeeEnum, out Agreements agreements, out AgreementDetails agreementDetails)
        {
            employeeEnum.Reset();

            // Generate employee IDs.
            StringBuilder employeeIDs = new StringBuilder();
            while (employeeEnum.MoveNext())
            {
                DataRow emplRow = (DataRow)employeeEnum.Current;
                int employeeID = (int)emplRow["EMPLOYEE_ID"];
                if (employeeIDs.Length > 0)
                {
                    employeeIDs.AppendFormat(", {0}", employeeID);
                }
                else
                {
                    employeeIDs.Append(employeeID);
                }
            }

            // useCash false and saveToCash true: the read always queries and then stores the
            // result in the cache under this ID string.
            agreements = GetAgreements(employeeIDs.ToString(), false, true);
            agreementDetails = GetAgreementDetails(employeeIDs.ToString(), false, true);
        }

        public IList<AgreedTime> GetEmplAgreedTimes(EmployeeRecord employee, ref DateTime startDate, ref DateTime endDate)
        {
            // The by-value copies fix the input range before the ref arguments are widened.
            return GetEmplAgreedTimes(employee, startDate, endDate, ref startDate, ref endDate);
        }

        public IList<AgreedTime> GetEmplAgreedTimes(EmployeeRecord employee, DateTime startDate, DateTime endDate, ref DateTime minStartDate, ref DateTime maxEndDate)
        {
            // Reads this one employee's data with no cache.
            Agreements agreements = GetAgreements(employee);
            AgreementDetails agreementDetails = GetAgreementDetails(employee.EmployeeID);

            IList<DataRow> agreementRows;

            IList<AgreedTime> agreedTimes = GetAgreedTimes(startDate, endDate, ref minStartDate, ref maxEndDate, agreements, agreementDetails, out agreementRows);

            return agreedTimes;
        }

        public IList<AgreedTime> GetAgreedTimes(DateTime startDate, DateTime endDate, ref DateTime minStartDate, ref DateTime maxEndDate, Agreements agreements, AgreementDetails agreementDetails, out IList<DataRow> agreementRows)
        {
            // Takes the employee from agreements.Employee, which GetAgreements(EmployeeRecord)
            // sets.
            return GetEmplAgreedTimes(agreements.Employee, startDate, endDate, ref minStartDate, ref maxEndDate, agreements, agreementDetails, out agreementRows);
        }

        public IList<AgreedTime> GetEmplAgreedTimes(EmployeeRecord employee, DateTime startDate, DateTime endDate, ref DateTime minStartDate, ref DateTime maxEndDate, Agreements agreements, AgreementDetails agreementDetails, out IList<DataRow> agreementRows)
        {
            IList<AgreedTime> agreedTimes = new List<AgreedTime>();
            agreementRows = new List<DataRow>();

            // Collects the overlapping agreement rows in agreementRows, including those without
            // detail rows, and appends cycle periods for each one that has details.
            DataRow[] agrRows = agreements.FindEmployeeRows(employee.EmployeeID);

            DataTable detailTable = agreementDetails;

            foreach (DataRow agreementRow in agrRows)
            {
                if (agreementRow.RowState != DataRowState.Deleted)
                {
                    DateTime agrStartDate = (DateTime)agreementRow["START_DATE"];
                    // Unlike CountWorkAgreementHours, an open-ended agreement here ends at the
                    // employee's end date, or at MaxValue if that is later.
                    DateTime agrEndDate = CommonFunctions.DateTimeMin(DateTime.MaxValue, employee.EndDate);
                    if (!(agreementRow["END_DATE"] is DBNull))
                    {
                        agrEndDate = (DateTime)agreementRow["END_DATE"];
                    }

                    if (agrStartDate <= endDate && agrEndDate >= startDate)
                    {
                        agreementRows.Add(agreementRow);

                        detailTable.DefaultView.Sort = "AGREEMENT_ID";
                        DataRowView[] detailRows = detailTable.DefaultView.FindRows(agreementRow["ID"]);

                        if (detailRows.Length > 0)
                        {
                            Hashtable weekSchedules = SplitToWeekSchedules(detailRows);

                            // The full agreement span and the requested range are both passed, and
                            // the cycle helpers clip the periods to the range.
                            splitToAgreedTimes(agrStartDate, agrEndDate, weekSchedules, 0, 0, startDate, endDate, ref minStartDate, ref maxEndDate, ref agreedTimes);
                        }
                    }
                }
            }

            startDate = minStartDate;
            endDate = maxEndDate;

            return agreedTimes;
        }

        /// <summary>
        /// Cuts the span into consecutive periods of one cycle each and adds an AgreedTime per
        /// period. With a schedule, the cycle length is the schedule's week count; otherwise the
        /// given weeksInCycle is used, and it must be at least 1, since with 0 periodStart never
        /// advances.
        /// </summary>
        private void splitToAgreedTimes(DateTime agrStartDate, DateTime agrEndDate, Hashtable weekSchedule, int weeksInCycle, double defHours, DateTime startDate, DateTime endDate, ref DateTime minStartDate, ref DateTime maxEndDate, ref IList<AgreedTime> agreedTimes)
        {
            if (weekSchedule != null)
            {
                weeksInCycle = weekSchedule.Count;
            }

            int startWeekNr;
            // The cycle helpers also return the week positions of the start and end within the
            // cycle.
            DateTime cycleStart = CommonFunctions.GetWeekCycleStart(agrStartDate, startDate, weeksInCycle, out startWeekNr);
            int endWeekNr;
            DateTime cycleEnd = CommonFunctions.GetWeekCycleEnd(agrStartDate, agrEndDate, endDate, weeksInCycle, out endWeekNr);

            DateTime periodStart = cycleStart;
            // The first period is shortened by startWeekNr days. Example: a 2-week cycle with
            // startWeekNr 0 gives cycleStart + 13, a 14-day inclusive period.
            DateTime periodEnd = periodStart.AddDays(weeksInCycle * 7 - startWeekNr - 1);

            while (periodStart <= cycleEnd)
            {
                // Only the last period is clipped to cycleEnd; every other period covers
                // weeksInCycle * 7 days.
                if (periodEnd > cycleEnd)
                {
                    periodEnd = cycleEnd;
                }

                AgreedTime agreedTime;
                if (weekSchedule != null)
                {
                    // Count hours for the calculated period.
                    double periodHours = CommonFunctions.ToHours(CountScheduledTimeMinutes(weekSchedule, agrStartDate, periodStart, periodEnd));
                    agreedTime = new AgreedTime(periodStart, periodEnd, weeksInCycle, periodHours, weekSchedule, agrStartDate);
                }
                else
                {
                    agreedTime = new AgreedTime(periodStart, periodEnd, weeksInCycle, defHours, null, agrStartDate);
                }

                // Periods follow cycle boundaries, so they can start before or end after the
                // requested range; the ref bounds widen to cover them.
                if (periodStart < minStartDate)
                {
                    minStartDate = periodStart;
                }

                if (periodEnd > maxEndDate)
                {
                    maxEndDate = periodEnd;
                }

                // Save to collection.                    
                agreedTimes.Add(agreedTime);

                // Update periods for the next loop pass
                periodStart = periodEnd.AddDays(1);
                periodEnd = periodStart.AddDays(weeksInCycle * 7 - 1);
            }
        }

        /// <summary>
        /// Finds the plan row for a department and employee, or for the employee alone, and adds a
        /// new row flagged FROM_AGREEMENT when none matches. The workPlan's DefaultView sort
        /// changes on each call.
        /// </summary>
        private DataRow findAddWorkPlanRow(object departmentID, EmployeeRecord employee, bool onlySearchEmployee, ref Plan workPlan)
        {
            DataRowView[] planRows;
            // Searching by employee alone treats any existing row of the employee as a match, so a
            // row is added only when the employee has no row at all.
            if (onlySearchEmployee)
            {
                workPlan.DefaultView.Sort = Plan.EMPLOYEE_ID_FIELD;
                planRows = workPlan.DefaultView.FindRows(employee.EmployeeID);
            }
            else
            {
                workPlan.DefaultView.Sort = Plan.DEP_ID_FIELD + ", " + Plan.EMPLOYEE_ID_FIELD;
                planRows = workPlan.DefaultView.FindRows(new object[] { departmentID, employee.EmployeeID });
            }

            if (planRows.Length == 0)
            {
                DataRow newPlanRow = workPlan.NewRow();
                newPlanRow[Plan.DEP_ID_FIELD] = departmentID;
                Plan.FillWithEmployeeData(ref newPlanRow, employee);
                newPlanRow[Plan.FROM_AGREEMENT_FIELD] = true;
                workPlan.Rows.Add(newPlanRow);
                return newPlanRow;
            }
            else
            {
                // With several matches, the first row in sort order is used.
                return planRows[0].Row;
            }
        }

        internal void FillWorkPlan(EmployeeRecord employee, Agreements agreements, AgreementDetails agreementDetails, DateTime startDate, DateTime endDate, ref Plan workPlan)
        {
            // Fills plan cells from the agreement schedules first; the returned hours are dropped,
            // as they are 0 when a plan is passed.
            CountWorkAgreementHours(employee, agreements, agreementDetails, startDate, endDate, ref workPlan);

            // Add agrement rows for employees that don't have it.
            findAddWorkPlanRow(employee.DepartmentID, employee, true, ref workPlan);
        }

        /// <summary>
        /// Splits an agreed time at dateTo. The returned piece covers StartDate to dateTo, and the
        /// original is shortened to start the next day. Example: Jan 1 to 14 cut at Jan 7 gives Jan
        /// 1 to 7 and Jan 8 to 14. WeekSchedules must be set, because counting reads its Count.
        /// </summary>
        internal AgreedTime CutAgreedTimeStart(ref AgreedTime agreedTime, DateTime dateTo)
        {            
            // Both pieces keep ScheduleStartDate as the anchor, so cycle weeks stay aligned after
            // the split.
            double oldPeriodHours = CommonFunctions.ToHours(CountScheduledTimeMinutes(agreedTime.WeekSchedules, agreedTime.ScheduleStartDate, agreedTime.StartDate, dateTo));

            // New agreed time to return.
            AgreedTime newAgreedTime = new AgreedTime(agreedTime.StartDate, dateTo, agreedTime.WeeksInCycle, oldPeriodHours, agreedTime.WeekSchedules, agreedTime.ScheduleStartDate);

            // ToDate hours are counted inclusinge, so we must adjust dateFrom to not count the boarder line hours twice.
            agreedTime.StartDate = dateTo.AddDays(1);

            // Adjust hour of the original object.
            agreedTime.Hours = CommonFunctions.ToHours(CountScheduledTimeMinutes(agreedTime.WeekSchedules, agreedTime.ScheduleStartDate, agreedTime.StartDate, agreedTime.EndDate));

            return newAgreedTime;
        }

        /// <summary>
        /// Mirror of CutAgreedTimeStart. The returned piece covers dateFrom to EndDate, and the
        /// original now ends the day before dateFrom.
        /// </summary>
        internal AgreedTime CutAgreedTimeEnd(ref AgreedTime agreedTime, DateTime dateFrom)
        {            
            double oldPeriodHours = CommonFunctions.ToHours(CountScheduledTimeMinutes(agreedTime.WeekSchedules, agreedTime.ScheduleStartDate, dateFrom, agreedTime.EndDate));

            // New agreed time to return.
            AgreedTime newAgreedTime = new AgreedTime(dateFrom, agreedTime.EndDate, agreedTime.WeeksInCycle, oldPeriodHours, agreedTime.WeekSchedules, agreedTime.ScheduleStartDate);

            // ToDate hours are counted inclusinge, so we must adjust dateFrom to not count the boarder line hours twice.
            agreedTime.EndDate = dateFrom.AddDays(-1);

            // Adjust hour of the original object.
            agreedTime.Hours = CommonFunctions.ToHours(CountScheduledTimeMinutes(agreedTime.WeekSchedules, agreedTime.ScheduleStartDate, agreedTime.StartDate, agreedTime.EndDate));

            return newAgreedTime;
        }    



        #region Agreement Validation

        /// <summary>
        /// Validates every non-deleted agreement row in the set, each week on its own and then the
        /// whole cycle. It gathers one combined message per failing agreement and returns true only
        /// if no agreement failed.
        /// </summary>
        public bool ValidateAgreement(int ruleEditionID, ValidRuleDefs rules, Agreements agreements, AgreementDetails agreementDetails, out IList<string> allErrorMessages)
        {
            bool isError = false;
            allErrorMessages = new List<string>();

            foreach (DataRow agrRow in agreements.Rows)
            {
                if (agrRow.RowState != DataRowState.Deleted)
                {
                    IList<string> commonErrors = new List<string>();
                    // A SortedList keyed by week number orders the week messages by week. Its keys
                    // come from the hashtable, so Add never meets a duplicate.
                    SortedList<int, string> weekValidationErrors = new SortedList<int, string>();

                    agreementDetails.DefaultView.Sort = "AGREEMENT_ID";
                    DataRowView[] detailRows = agreementDetails.DefaultView.FindRows(agrRow["ID"]);
                    // An agreement with no detail rows yields no weeks; the cycle check then
                    // compares 0 with 0 and passes.
                    Hashtable weekSchedules = SplitToWeekSchedules(detailRows);

                    // Validate each week separately.
                    IDictionaryEnumerator weekEnum = weekSchedules.GetEnumerator();
                    int weekCount = weekSchedules.Count;
                    double totalAgreementHours = 0;
                    while (weekEnum.MoveNext())
                    {
                        IList<string> thisWeekErrors = new List<string>();

                        // The cast works because SplitToWeekSchedules stores int keys.
                        int weekNr = (int)weekEnum.Key;
                        IList<DataRow> weekSchedule = (IList<DataRow>)weekEnum.Value;

                        double[] dayHours, dayBreakHours, dayRestHours;
                        double maxRestHours;
                        double agreementHours = CountWorkAgreementWeekHours(weekSchedule, out dayHours, out dayBreakHours, out dayRestHours, out maxRestHours);
                        totalAgreementHours += agreementHours;

                        bool isValidWeek = ValidateAgreement(ruleEditionID, rules, weekNr, agreementHours, dayHours, dayBreakHours, dayRestHours, maxRestHours, ref thisWeekErrors);

                        if (!isValidWeek)
                        {
                            // The week-number heading and the deeper indent appear only when the
                            // cycle has more than one week.
                            if (weekCount > 1)
                            {
                                string weekNrName = Resources.GetStringFormat("WeekNr", weekNr);
                                weekValidationErrors.Add(weekNr, String.Format("   {0}:\n{1}", weekNrName, CommonFunctions.BuildMessage(thisWeekErrors, "      *", null)));
                            }
                            else
                            {
                                weekValidationErrors.Add(weekNr, CommonFunctions.BuildMessage(thisWeekErrors, "   *", null));
                            }
                        }

                        // |= on bools evaluates both sides, so later weeks are still checked after
                        // a failure.
                        isError |= !isValidWeek;
                    }

                    // Validate data common to the whole agreement.
                    isError |= !ValidateAgreement(ruleEditionID, rules, totalAgreementHours, weekCount, ref commonErrors);

                    if (weekValidationErrors.Count > 0 || commonErrors.Count > 0)
                    {
                        string fullAgreementName = agreements.GetFullAgreementName(agrRow);
                        StringBuilder errorToDisplay = new StringBuilder();
                        errorToDisplay.AppendFormat("{0} \"{1}\":\n", Resources.GetString("Agreement"), fullAgreementName);

                        if (weekValidationErrors.Count > 0)
                        {
                            errorToDisplay.AppendLine(CommonFunctions.BuildMessage(weekValidationErrors.Values));
                        }

                        if (commonErrors.Count > 0)
                        {
                            errorToDisplay.AppendLine(CommonFunctions.BuildMessage(commonErrors, "   *", null));
                        }

                        allErrorMessages.Add(errorToDisplay.ToString());
                    }
                }
            }

            return !isError;
        }

        /// <summary>
        /// The only whole-cycle check is the cycle total against the weekly normal hours.
        /// </summary>
        public bool ValidateAgreement(int ruleEditionID, ValidRuleDefs rules, double totalAgreementHours, int weeksInCycle, ref IList<string> commonErrors)
        {
            bool isError = false;                        

            isError |= !validateRuleWeekMaxAvg(ruleEditionID, rules, totalAgreementHours, weeksInCycle, ref commonErrors);

            return !isError;
        }

        /// <summary>
        /// Runs all five week checks even after one fails, because non-short-circuit |= always
        /// calls each method, so every message is gathered.
        /// </summary>
        public bool ValidateAgreement(int ruleEditionID, ValidRuleDefs rules, int weekNr, double agreementHours, double[] dayHours, double[] dayBreakHours, double[] dayRestHours, double maxRestHours, ref IList<string> thisWeekErrors)
        {
            bool isError = false;            

            isError |= !validateRuleWeekMax(ruleEditionID, rules, agreementHours, ref thisWeekErrors);
            isError |= !validateRuleWeekRestMin(ruleEditionID, rules, maxRestHours, ref thisWeekErrors);            
            isError |= !validateRuleDayMax(ruleEditionID, rules, dayHours, ref thisWeekErrors);
            isError |= !validateRuleDayBreak(ruleEditionID, rules, dayBreakHours, ref thisWeekErrors);
            isError |= !validateRuleDayRest(ruleEditionID, rules, dayRestHours, ref thisWeekErrors);

            return !isError;
        }

        /// <summary>
        /// Passes when the rule is missing or unreadable. Example: 40 normal and 8 overtime hours
        /// allow 48, so a 50-hour week fails.
        /// </summary>
        private bool validateRuleWeekMax(int ruleEditionID, ValidRuleDefs rules, double agreementHours, ref IList<string> thisWeekErrors)
        {
            bool isError = false;            
            DataRow row;

            if (rules.FindRow(ruleEditionID, ValidRuleTypes.WEEK_MAX, out row))
            {
                double normalHours;
                double overtimeHours;
                if (ValidRuleDefs.GetWeekMaxHours(row, out normalHours, out overtimeHours))
                {
                    double max = normalHours + overtimeHours;
                    if (agreementHours > max)
                    {
                        isError = true;
                        thisWeekErrors.Add(Resources.GetStringFormat("WorkTimeWeekNoLonger", max));
                    }
                }
            }

            return !isError;
        }

        private bool validateRuleWeekMaxAvg(int ruleEditionID, ValidRuleDefs rules, double totalAgreementHours, int weeksInCycle, ref IList<string> commonErrors)
        {
            bool isError = false;

            DataRow row;
            if (rules.FindRow(ruleEditionID, ValidRuleTypes.WEEK_MAX, out row))
            {
                double normalHours;
                double overtimeHours;
                if (ValidRuleDefs.GetWeekMaxHours(row, out normalHours, out overtimeHours))
                {
                    // Applies only when overtime is allowed. Example: 40 normal hours over a
                    // 2-week cycle allow 80, so weeks of 48 and 40 (88 in all) fail although each
                    // week is within 48.
                    if (overtimeHours > 0)
                    {
                        double maxWeekHours = normalHours * weeksInCycle;
                        if (totalAgreementHours > maxWeekHours)
                        {
                            isError = true;
                            commonErrors.Add(Resources.GetStringFormat("WorkTimeWeekCycleNoLonger", maxWeekHours, weeksInCycle));
                        }
                    }
                }
            }

            return !isError;
        }

        private bool validateRuleWeekRestMin(int ruleEditionID, ValidRuleDefs rules, double maxRestHours, ref IList<string> thisWeekErrors)
        {
            bool isError = false;            
            DataRow row;

            if (rules.FindRow(ruleEditionID, ValidRuleTypes.WEEK_REST_MIN, out row))
            {
                double requiredValue = ValidRuleDefs.GetParameterValue(row);
                // maxRestHours is the longest gap of the week, so the rule fails only if even that
                // gap is short. Example: work 08:00-17:00 every day gives 15 h gaps, which fail a
                // 35 h minimum.
                if (maxRestHours < requiredValue)
                {
                    isError = true;
                    thisWeekErrors.Add(Resources.GetStringFormat("WeekRestTimeNoLess", requiredValue, maxRestHours));
                }
            }

            return !isError;
        }

        private bool validateRuleDayMax(int ruleEditionID, ValidRuleDefs rules, double[] dayHours, ref IList<string> thisWeekErrors)
        {
            bool isError = false;

            for (DayOfWeek dayOfWeek = DayOfWeek.Sunday; dayOfWeek <= DayOfWeek.Saturday; dayOfWeek += 1)
            {
                PeriodCodes periodCode;
                DataRow row;
                // Rules are looked up per weekday, so each day can have its own limit or none.
                if (rules.FindCurrentDayMaxRule(ruleEditionID, dayOfWeek, out row, out periodCode))
                {
                    double max = ValidRuleDefs.GetParameterValue(row);
                    if (dayHours[(int)dayOfWeek] > max)
                    {
                        isError = true;
                        thisWeekErrors.Add(Resources.GetStringFormat("WorkTimeDayNoLonger", max, CommonFunctions.GetWeekDayName(dayOfWeek, true)));
                    }
                }
            }

            return !isError;
        }

        private bool validateRuleDayBreak(int ruleEditionID, ValidRuleDefs rules, double[] dayBreakHours, ref IList<string> thisWeekErrors)
        {
            bool isError = false;

            for (DayOfWeek dayOfWeek = DayOfWeek.Sunday; dayOfWeek <= DayOfWeek.Saturday; dayOfWeek += 1)
            {
                string dayOfWeekName = CommonFunctions.GetWeekDayName(dayOfWeek, true);

                double actualValue = dayBreakHours[(int)dayOfWeek];
                // Days still at -1 had no work and are not checked.
                if (actualValue != -1)
                {
                    DataRow row;
                    // The same rule row is found for each day; both the minimum and the maximum
                    // are checked. Example: a 0.5 h break fails a 0.75 h minimum.
                    if (rules.FindRow(ruleEditionID, ValidRuleTypes.BREAK_MIN, out row))
                    {
                        double requiredValue = ValidRuleDefs.GetParameterValue(row);
                        if (actualValue < requiredValue)
                        {
                            isError = true;
                            thisWeekErrors.Add(Resources.GetStringFormat("BreakNoLess", requiredValue, dayOfWeekName));
                        }
                    }

                    if (rules.FindRow(ruleEditionID, ValidRuleTypes.BREAK_MAX, out row))
                    {
                        double max = ValidRuleDefs.GetParameterValue(row);
                        if (actualValue > max)
                        {
                            isError = true;
                            thisWeekErrors.Add(Resources.GetStringFormat("BreakNoMore", max, dayOfWeekName));
                        }
                    }
                }
            }

            return !isError;
        }

        private bool validateRuleDayRest(int ruleEditionID, ValidRuleDefs rules, double[] dayRestHours, ref IList<string> thisWeekErrors)
        {
            bool isError = false;

            for (DayOfWeek dayOfWeek = DayOfWeek.Sunday; dayOfWeek <= DayOfWeek.Saturday; dayOfWeek += 1)
            {
                string dayOfWeekName = CommonFunctions.GetWeekDayName(dayOfWeek, true);

                DataRow row;
                // All seven days are checked, including non-working ones, because CountRestHours
                // gives every day a gap.
                if (rules.FindRow(ruleEditionID, ValidRuleTypes.DAY_REST_MIN, out row))
                {
                    double requiredValue = ValidRuleDefs.GetParameterValue(row);

                    double actualValue = dayRestHours[(int)dayOfWeek];
                    if (actualValue < requiredValue)
                    {
                        isError = true;
                        thisWeekErrors.Add(Resources.GetStringFormat("DayRestTimeNoLess", requiredValue, dayOfWeekName));
                    }
                }
            }

            return !isError;
        }

        #endregion
        #region Utility Methods


        /// <summary>
        /// Calculates agreed worked times for Employee.
        /// </summary>
        /// <param name="employeeID">Employee.</param>
        /// <param name="plan">Original plan with work times.</param>
        /// <param name="agreedPlanNoHolidays">Plan table wth agreement schedule without holidays.</param>
        /// <param name="absences">Absences.</param>
        /// <param name="absenceReasons">Absence reasons.</param>
        /// <param name="holidayCells">National holidays.</param>
        /// <returns>Agreed worked times table for Employee. Table is indexed by date.</returns>
        public Hashtable CalculateEmplAgreedWorkedTimes(int employeeID, Plan plan, Plan agreedPlanNoHolidays, Absences absences, AbsenceReasons absenceReasons, Hashtable holidayCells)
        {
            // Builds, for an employee with several plan rows, a table keyed by yyyy-MM-dd with one
            // CalcAgreedWorkedTime per department row for each day that has agreed time or
            // overtime. With one row or none, or if no day qualifies, it returns null.
            DataRow[] planRows = plan.FindEmployeeRows(employeeID);
            Hashtable countryTable = null;

            if (planRows.Length > 1)
            {
                foreach (DataRow row in planRows)
                {
                    string countryCode = (string)row[Plan.COUNTRY_CODE_FIELD];
                    int departmentID = (int)row[Plan.DEP_ID_FIELD];

                    for (DateTime planDate = plan.StartDate; planDate <= plan.EndDate; planDate = planDate.AddDays(1))
                    {
                        string dateString = planDate.ToString("yyyy-MM-dd");

                        string planValue = DataHelper.ToString(row[dateString]);
                        // The agreed value comes from the agreement plan row that matches this
                        // plan row.
                        string agreedPlanValue = Plan.GetPlanRowValue(agreedPlanNoHolidays, row, dateString);

                        TimeStringCol agreedTimes = new TimeStringCol(agreedPlanValue);
                        TimeStringCol times = new TimeStringCol(planValue);

                        // Find if holiday exists for the same day.
                        string holidayKey = CommonFunctions.GetKey(countryCode, dateString);
                        DataRow holidayRow = null;
                        bool isHoliday = holidayCells.Contains(holidayKey);
                        if (isHoliday)
                        {
                            holidayRow = (DataRow)holidayCells[holidayKey];
                        }

                        // Apply absences of the day to worked times.
                        DataRow[] absenceRows;
                        absences.IsAbsenceCell(employeeID, dateString, out absenceRows);
                        TimeStringCol absenceScope = Absences.GetAbsenceScope(absenceRows, absenceReasons, planDate, times, agreedTimes, isHoliday, holidayRow);
                        // Absence scope is joined only into a valid worked value; otherwise the
                        // value is kept as it is.
                        times = times.IsValid ? times.Join(absenceScope) : times;

                        TimeSpan agreedWorkedTime;
                        // On a holiday the full agreed length counts; otherwise the smaller of
                        // worked and agreed counts. Example: 6 h worked against 8 h agreed gives 6
                        // h.
                        if (isHoliday)
                        {
                            agreedWorkedTime = agreedTimes.Length;
                        }
                        else
                        {
                            agreedWorkedTime = CommonFunctions.TimeSpanMin(times.Length, agreedTimes.Length);
                        }

                        // The agreed times are adjusted for the holiday only after
                        // agreedWorkedTime is fixed, so this change affects only the overtime
                        // below.
                        HolidaysInPeriod.GetHolidayTime(holidayRow, ref agreedTimes);                        

                        // Overtime is worked minus agreed, floored at zero. Example: 10 h worked
                        // against 8 h agreed gives 2 h, and 7 h worked gives 0.
                        TimeSpan overtime = agreedTimes != null ? times.Length - agreedTimes.Length : times.Length;
                        if (overtime < TimeSpan.Zero)
                        {
                            overtime = TimeSpan.Zero;
                        }

                        if (agreedWorkedTime > TimeSpan.Zero || overtime > TimeSpan.Zero)
                        {
                            // For the Employee this date agreed worked time exists. 

                            if (countryTable == null)
                            {
                                // Created on first use, which is why the method can return null.
                                countryTable = new Hashtable();
                            }

                            IList<CalcAgreedWorkedTime> calcAgreedTimesList = null;
                            if (countryTable.Contains(dateString))
                            {
                                calcAgreedTimesList = (IList<CalcAgreedWorkedTime>)countryTable[dateString];
                            }
                            else
                            {
                                calcAgreedTimesList = new List<CalcAgreedWorkedTime>();
                                countryTable.Add(dateString, calcAgreedTimesList);
                            }

                            // Rows of the same department on one date each add a separate entry.
                            calcAgreedTimesList.Add(new CalcAgreedWorkedTime(departmentID, agreedWorkedTime, overtime));
                        }
                    }                    
                }
            }

            return countryTable;
        }

        /// <summary>
        /// Calculates default department share of agreed work day.
        /// If there is a sigle Department then returns 1d - all agreed time goes to that department.
        /// If there are more that on department then agreed times are divided between departments equaly.
        /// </summary>
        /// <param name="employeeID">Employee.</param>
        /// <param name="departmentID">Require department. If not exist agreed time is then 0.</param>
        /// <param name="agreedPlanNoHolidays">Plan with agreed time.</param>
        /// <param name="date">Date.</param>
        /// <returns>Department share of agreed worked time.</returns>
        public double CalculateDefaultDepShare(int employeeID, int departmentID, Plan agreedPlanNoHolidays, DateTime date)
        {
            DataRow departmentRow;
            bool inDepartment = agreedPlanNoHolidays.FindRow(employeeID, departmentID, out departmentRow);
            if (inDepartment)
            {
                // Check how many departments.
                DataRow[] planRows = agreedPlanNoHolidays.FindEmployeeRows(employeeID);

                // If just one department record then agreed time belongs to the department and share will be 1.0
                return 1.0 / planRows.Length;
            }

            return 0;
        }

        /// <summary>
        /// Calculates department share of agreed work time.
        /// </summary>
        /// <param name="departmentID">Department to calculate share for.</param>
        /// <param name="calcAgreedTimesList">Agreed worked times table per Department.</param>
        /// <param name="defaultShare">Default share by count of employee departments.</param>
        /// <returns>Department share of the day - value from 0 to 1.</returns>
        public double CalculateWorkingDepartmentShare(int departmentID, IList<CalcAgreedWorkedTime> calcAgreedTimesList, double defaultShare)
        {
            double share = defaultShare;

            // A null or empty list keeps the default share.
            if (calcAgreedTimesList != null && calcAgreedTimesList.Count > 0)
            {
                TimeSpan depAgreedHours = TimeSpan.Zero;
                TimeSpan allAgreedHours = TimeSpan.Zero;

                foreach (CalcAgreedWorkedTime calcAgreedTime in calcAgreedTimesList)
                {
                    allAgreedHours += calcAgreedTime.TotalHours;

                    if (calcAgreedTime.DepartmentID == departmentID)
                    {                        
                        depAgreedHours += calcAgreedTime.TotalHours;
                    }
                }
                
                // Example: department A has 6 h and department B has 2 h on the day, so A's share
                // is 0.75.
                share = depAgreedHours.TotalHours / allAgreedHours.TotalHours;
            }

            return share;
        }

        #endregion
    }
}
