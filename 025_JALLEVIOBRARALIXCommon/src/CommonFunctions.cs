/*
 * Static helpers for a scheduling and payroll style application. They cover Monday-based week and
 * month arithmetic, time strings of the form mark + HHMM-HHMM:HMM(plan), money formatting through
 * cultures and a currency lookup, name filtering that folds national letters to plain Latin ones,
 * composite keys, SQL connection strings and server detection, and small file, culture and OS
 * helpers. For time strings, the lenient SplitTimeString validates user input, ValidateTimeString
 * rebuilds it in canonical form, and the SplitValidTimeString family then reads that canonical
 * form at fixed character positions. Merging and cutting (RemoveTimeIntersections, CutTimeStrings)
 * build new strings through BuildTimeString and feed them back into the same readers. The only
 * shared state is two static fields, the IP regex and the national-letter table, each created on
 * first use.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Collections;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Drawing;
using System.Data;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Data.SqlClient;
using System.Security.Cryptography;
using JALLEVIO.BRARALIX.Common.Data;


namespace JALLEVIO.BRARALIX.Common
{
	/// <summary>
	/// Every member is static and the class holds no instance state; the two static fields at the
	/// bottom are its only stored data.
	/// </summary>
	public class CommonFunctions
	{
        #region fluff
        /// <summary>
        /// Win32 call that writes the current logon name into Buffer and updates BufferLength; the
        /// return value is not checked by the caller below.
        /// </summary>
        [DllImport("advapi32.dll", EntryPoint = "GetUserName")]
        private static extern int GetUserName([MarshalAs(UnmanagedType.LPStr)]StringBuilder Buffer, ref int BufferLength);

        /// <summary>
        /// Returns the whole logon name converted to upper case, not letters picked out of it; the
        /// 256-character buffer caps how much of the name is read.
        /// </summary>
        public static string GetUserInitials()
        {
            StringBuilder builder = new StringBuilder(256);
            int buffLen = builder.Capacity;

            GetUserName(builder, ref buffLen);
            return builder.ToString().ToUpper();
        }


        /// <summary>
        /// Gets the Windows user name.
        /// </summary>
        /// <returns></returns>
        public static string GetWindowsUserName()
        {
            string wName = GetFullWindowsIdentityName();
            string[] arr = wName.Split(new char[]{'/', '\\'},2);

            // A name with no separator yields a one-element array and is returned whole.
            if (arr.Length > 1)
                return arr[1];
            else
                return wName;
        }

        /// <summary>
        /// Same split as GetWindowsUserName, but returns the part before the first separator, or an
        /// empty string when the identity name has no domain part.
        /// </summary>
        public static string GetWindowsDomainName()
        {
            string wName = GetFullWindowsIdentityName();
            string[] arr = wName.Split(new char[] { '/', '\\' }, 2);

            if (arr.Length > 1)
                return arr[0];
            else
                return string.Empty;
        }

        public static string GetFullWindowsIdentityName()
        {
            // Reads the identity of the current Windows security context; both methods above
            // depend on its Name.
            WindowsIdentity wi = WindowsIdentity.GetCurrent();

            return wi.Name;
        }


		/// <summary>
		/// Nustato savaites pradzia
		/// </summary>
		/// <param name="date">Data, pagal kuria reikia nustatyti savaites pradzia</param>
		/// <returns>Savaites pradzios data</returns>
		public static DateTime GetWeekStartDate(DateTime date)
		{
			return date.AddDays(1-GetDayOfWeekInt(date));
		}


		/// <summary>
		/// Sunday of the same Monday-based week: a Wednesday (3) gets AddDays(4), and a Sunday (7)
		/// is returned unchanged.
		/// </summary>
		public static DateTime GetWeekEndDate(DateTime date)
		{
			return date.AddDays(7-GetDayOfWeekInt(date));
		}


		/// <summary>
		/// Friday of the same week. A Saturday (6) gets AddDays(-1) and a Sunday (7) gets
		/// AddDays(-2), so weekend dates go back to the preceding Friday.
		/// </summary>
		public static DateTime GetWorkWeekEndDate(DateTime date)
		{
			return date.AddDays(5-GetDayOfWeekInt(date));
		}


		public static DateTime GetMonthStartDate(DateTime date)
		{
			// The time part is dropped because only year, month and day are passed to the
			// constructor.
			return new DateTime(date.Year, date.Month, 1);
		}


		public static DateTime GetMonthEndDate(DateTime date)
		{
			// The first of the month plus one month, minus one day, is the last day of the month,
			// including in February and leap years; the time part is zero.
			DateTime startDate = GetMonthStartDate(date);
			return startDate.AddMonths(1).AddDays(-1);
		}


		public static int GetDayOfWeekInt(DateTime date)
		{
			return GetDayOfWeekInt(date.DayOfWeek);
		}


		/// <summary>
		/// Maps DayOfWeek to 1 = Monday ... 6 = Saturday, 7 = Sunday, unlike DayOfWeek where Sunday
		/// is 0. The week helpers above and FindPeriodicDate rely on this numbering.
		/// </summary>
		public static int GetDayOfWeekInt(DayOfWeek dayOfWeek)
		{
			if (dayOfWeek == DayOfWeek.Sunday)
				return 7;
			else
				return (int)dayOfWeek;
		}


        /// <summary>
        /// Inverse of GetDayOfWeekInt. An input of 0 also gives Sunday through the plain cast.
        /// Values outside 0-7 become undefined enum values without an exception, because an
        /// int-to-enum cast does not check range.
        /// </summary>
        public static DayOfWeek GetDayOfWeekFromInt(int dayOfWeek)
        {
            if (dayOfWeek == 7)
                return DayOfWeek.Sunday;
            else
                return (DayOfWeek)dayOfWeek;
        }


        /// <summary>
        /// Returns the 1-based week of a repeating cycle of weeksInCycle weeks, counted from the
        /// Monday of the week that holds cycleStartDate. Both dates are first moved to their
        /// Mondays, so any day within a week gets the same number.
        /// </summary>
        public static int CalculateCycleWeekNr(DateTime cycleStartDate, DateTime date, int weeksInCycle)
        {
            if (weeksInCycle == 1)
                return 1;

            // Both values are Mondays that keep their times of day, so the day difference below is
            // a whole number of weeks when the two times match.
            DateTime firstWeekStart = GetWeekStartDate(cycleStartDate);
            DateTime weekStart = GetWeekStartDate(date);
            if (firstWeekStart == weekStart)
                return 1;

            // Example: with weeksInCycle 3 and a date four weeks later, daysBetween is 28, DivRem
            // gives 4, and 4 mod 3 = 1, so the result is week 2.
            int daysBetween = (int)weekStart.Subtract(firstWeekStart).TotalDays;
            int mod;
            int divRes = Math.DivRem(daysBetween, 7, out mod);

            // Dates within the first pass of the cycle need no modulo: two weeks after the start
            // with a 4-week cycle gives 3. Dates in earlier weeks give a negative divRes and a
            // result of 0 or less; one week before the start gives 0.
            if (divRes < weeksInCycle)
                return divRes + 1;

            // Only the remainder is used here; the quotient is discarded.
            Math.DivRem(divRes, weeksInCycle, out mod);

            return mod + 1;
        }


        /// <summary>
        /// Counts hours using time string list, so remove intersections beforehand
        /// </summary>
        /// <param name="timeStrings"></param>
        /// <returns></returns>
		public static double CountHours(IList<string> timeStrings)
		{
            // Overlapping strings are merged first so shared time is counted once: "0800-1200:000"
            // and "1000-1400:000" become "0800-1400:000", giving 6.0 hours instead of 8.0.
            IList<string> newList = RemoveTimeIntersections(timeStrings);

			double count = 0;
            foreach(string timeString in newList)
            {
				// A string is not an IList<string>, so this resolves to CountHours(object), which
				// goes through CountMinutes(string) and expects canonical strings.
				count += CountHours(timeString);
            }

			return count;
		}


        // the result list has to be checked against intersections again,
        // cause we could cut time between time strings...
        /// <summary>
        /// Removes all parts in a given timeString that are present in timeStringsToCut
        /// </summary>
        /// <param name="timeString"></param>
        /// <param name="timeStringsToCut"></param>
        /// <returns>List of Time strings</returns>
        public static IList<string> CutTimeStrings(string timeString, IList<string> timeStringsToCut)
        {
            // create a single string list, to add timestrings to, as we go
            IList<string> destTimeStrings = new List<string>();
            // The list starts with the whole source string. Each cut is then applied to every
            // piece produced so far, and the resulting pieces replace the list before the next
            // cut.
            destTimeStrings.Add(timeString);

            // remove itersections beforehand
            timeStringsToCut = RemoveTimeIntersections(timeStringsToCut);

            // for all timeStrings we're going to cut
            foreach(string timeStringToCut in timeStringsToCut)
            {
                // Example: "0800-1700:100" cut by "1000-1100" and then by "1400-1500" gives
                // "0800-1000:100" and "1100-1700:000" after the first pass, then "0800-1000:100",
                // "1100-1400:000" and "1500-1700:000" after the second.
                IList<string> newList = new List<string>();

                // cut the given strings out of the strings that are in the list of timeStrings, 
                // if they are present in the source.
                // put new data to newList
                foreach(string str in destTimeStrings)
                {
                    // Pieces that the current cut does not touch are copied into newList
                    // unchanged, so nothing is lost between passes.
                    CutOneTimeString(str, timeStringToCut, ref newList);
                }

                // If a cut covers a piece entirely, no output is produced for it, and that piece
                // drops out of the result.
                destTimeStrings = newList;
            }
        
            // this list will contain parts of timeString, or raw timeString,
            // if none of the timeStringsToCut, were present in the given timeString
            return destTimeStrings;
        }


        /// <summary>
        /// Cuts timeString2 from timeString1.
        /// If timeString2 is entirely present in timeString1, result pieces will be added to the destTimeStrings list
        /// If timeString2 is not intersecting timeString1, result will consist only of timeString1
        /// </summary>
        /// <param name="timeString1"></param>
        /// <param name="timeString2"></param>
        /// <param name="destTimeStrings"></param>
        public static void CutOneTimeString(string timeString1, string timeString2, ref IList<string> destTimeStrings)
        {
            string shiftRoleMark1;
            TimeSpan startTime1;
            TimeSpan endTime1;
            TimeSpan breakTime1;
            // SplitValidTimeString reads fixed character positions, so both strings must already
            // be in canonical form; the marks are read but not used in the cut.
            SplitValidTimeString(timeString1, out shiftRoleMark1, out startTime1, out endTime1, out breakTime1);

            string shiftRoleMark2;
            TimeSpan startTime2;
            TimeSpan endTime2;
            TimeSpan breakTime2;
            SplitValidTimeString(timeString2, out shiftRoleMark2, out startTime2, out endTime2, out breakTime2);

            // This overload counts touching spans as intersecting. A cut that only touches, such
            // as "1200-1300" against "0800-1200:000", leads to the left piece "0800-1200:000"
            // being added. The result equals the original apart from the mark.
            if(TimesIntersect(startTime1, endTime1, startTime2, endTime2))
            {
                // split timeString1 into two parts it intersects with timeString2

                // add results, if they exist
                bool breakAdded = false;

                // The left remainder runs from the original start to the cut start and keeps the
                // full original break.
                if(startTime2 > startTime1) // if len > 0
                {
                    destTimeStrings.Add(BuildTimeString(startTime1, startTime2, breakTime1));
                    breakAdded = true;
                }

                // The right remainder runs from the cut end to the original end.
                if(endTime2 < endTime1) // if len > 0
                {
                    // The break is given to only one piece. The right piece gets it only when
                    // there is no left piece. Example: "0800-1700:100" minus "1200-1300" gives
                    // "0800-1200:100" and "1300-1700:000". Pieces built here carry no shift role
                    // mark.
                    destTimeStrings.Add(BuildTimeString(endTime2, endTime1, breakAdded ? TimeSpan.Zero : breakTime1));
                }
            }
            else
            {
                // timeString2 does not intersect timeString1 
                destTimeStrings.Add(timeString1);
            }
        }


        public static IList<string> RemoveTimeIntersections(IList<string> timeStrings)
        {
            // Output keeps the order of each group's first string. Strings absorbed into an
            // earlier one are not output on their own, and an empty input gives an empty list.
            IList<string> result = new List<string>();

            // processed holds the indexes not yet absorbed into an earlier string; only its keys
            // matter, and every value is null.
            Hashtable processed = new Hashtable();
            for(int i = 0; i < timeStrings.Count; i++)
            {
                processed.Add(i, null);
            }

            for(int i = 0; i < timeStrings.Count; i++)
            {
                if(processed.Contains(i))
                {
                    string timeString = timeStrings[i];

                    bool changed = true;
                    // A merge can widen the current span so that it reaches strings skipped
                    // earlier in the same pass, so the scan repeats until a full pass absorbs
                    // nothing.
                    while(changed)
                    {
                        changed = false;
                        // The keys are copied to an array because removing entries from a
                        // Hashtable while enumerating its Keys would invalidate the enumerator.
                        int[] keys = new int[processed.Count];
                        processed.Keys.CopyTo(keys, 0);
                        foreach(int j in keys)
                        {
                            // Only later indexes are compared. Earlier ones are either already
                            // output or already absorbed.
                            if(j > i)
                            {
                                string timeString2 = timeStrings[j];
                                string merged;
                                // Identical strings also intersect, so duplicates collapse into
                                // one entry.
                                if(TimeStringsIntersect(timeString, timeString2, out merged))
                                {
                                    timeString = merged;
                                    changed = true;
                                    // The absorbed index is dropped so that the outer loop skips
                                    // it and it is never output separately.
                                    processed.Remove(j);
                                }
                            }
                        }
                    }

                    result.Add(timeString);
                }
            }

            return result;
        }


        /// <summary>
        /// Checks if two strings intersect, doesn't check for consistency.
        /// </summary>
        /// <param name="timeString1">First string to check</param>
        /// <param name="timeString2">Second string to check</param>
        /// <param name="timeStringMerged">If return value is true, this holds a merged string,
        /// that covers time in original two plus hours. Longer break is taken.</param>
        /// <returns>Returns true, if two strings intersect, otherwise false.</returns>
        public static bool TimeStringsIntersect(string timeString1, string timeString2, out string timeStringMerged)
        {
            string timeStringStrArr1;
            TimeSpan startTime1;
            TimeSpan endTime1;
            TimeSpan breakTime1;
            string breakPlan1;
            // timeStringStrArr1 and timeStringStrArr2 receive the shift role marks; they are
            // compared below and otherwise unused.
            SplitValidTimeString(timeString1, out timeStringStrArr1, out startTime1, out endTime1, out breakTime1,
                out breakPlan1);

            string timeStringStrArr2;
            TimeSpan startTime2;
            TimeSpan endTime2;
            TimeSpan breakTime2;
            string breakPlan2;
            SplitValidTimeString(timeString2, out timeStringStrArr2, out startTime2, out endTime2, out breakTime2,
                out breakPlan2);

            // When the marks differ, spans that only touch do not count as intersecting. When the
            // marks are equal, including both absent, a shared boundary is enough to merge.
            if(TimesIntersect(startTime1, endTime1, startTime2, endTime2, timeStringStrArr1 != timeStringStrArr2))
            {
                // Each branch below replaces or restates this starting value, so it never survives
                // on its own.
                TimeSpan breakTime = breakTime1 + breakTime2;

                string breakPlan = null;
                if(breakPlan1 != null && breakPlan2 != null)
                {
                    // When both sides have break plans, the plans are joined through
                    // TimeStringCol; its ToString becomes the new plan and its Length the new
                    // break.
                    TimeStringCol timeStringCol = TimeStringCol.Join(breakPlan1, breakPlan2);
                    breakPlan = timeStringCol.ToString();
                    breakTime = timeStringCol.Length;
                }
                else if(breakPlan1 != null && breakTime2 == TimeSpan.Zero)
                {
                    // Only side 1 has a plan and side 2 has no break, so side 1's plan and break
                    // are kept as they are.
                    breakPlan = breakPlan1;
                    breakTime = breakTime1;
                }
                else if(breakPlan2 != null && breakTime1 == TimeSpan.Zero)
                {
                    // The mirror case of the branch above, for a plan on side 2 only.
                    breakPlan = breakPlan2;
                    breakTime = breakTime2;
                }
                else if (endTime1 == startTime2 || endTime2 == startTime1)
                {
                    breakTime = breakTime1 + breakTime2;
                }
                else if(breakTime1 >= breakTime2)
                {
                    breakTime = breakTime1;
                    breakPlan = breakPlan1;
                }
                else
                {
                    breakTime = breakTime2;
                    breakPlan = breakPlan2;
                }

                // The merged span runs from the earlier start to the later end. The result carries
                // no shift role mark, even when both inputs had one.
                timeStringMerged = BuildTimeString(TimeSpanMin(startTime1, startTime2),
                    TimeSpanMax(endTime1, endTime2), breakTime, breakPlan);

                return true;
            }

            timeStringMerged = null;
            return false;
        }


        /// <summary>
        /// Closed-interval test: each start is checked against the other span inclusively. So 08-10
        /// and 10-12 intersect, and a span lying fully inside another is caught by its own start.
        /// </summary>
        public static bool TimesIntersect(DateTime startTime1, DateTime endTime1, DateTime startTime2, DateTime endTime2,
            bool equalEndsOK)
        {
            // With equalEndsOK, a shared boundary alone does not count. Example: 08-10 and 10-12
            // return false here but true without the flag.
            if(equalEndsOK)
            {
                if(startTime1 == endTime2 || startTime2 == endTime1)
                    return false;
            }

            return (InRange(startTime1, startTime2, endTime2) || InRange(startTime2, startTime1, endTime1));
        }


        public static bool TimesIntersect(TimeSpan startTime1, TimeSpan endTime1, TimeSpan startTime2,
            TimeSpan endTime2, bool equalEndsOK)
        {
            if(equalEndsOK)
            {
                if (startTime1 == endTime2 || startTime2 == endTime1)
                    return false;
            }

            return (InRange(startTime1, startTime2, endTime2) || InRange(startTime2, startTime1, endTime1));
        }


        /// <summary>
        /// The default treats touching spans as intersecting.
        /// </summary>
        public static bool TimesIntersect(TimeSpan startTime1, TimeSpan endTime1, TimeSpan startTime2, TimeSpan endTime2)
        {
            return TimesIntersect(startTime1, endTime1, startTime2, endTime2, false);
        }


        /// <summary>
        /// The overlap bounds are computed before the test and are returned even when there is no
        /// intersection, so callers must check the result. For touching spans the start equals the
        /// end.
        /// </summary>
        public static bool TimesIntersect(TimeSpan startTime1, TimeSpan endTime1, TimeSpan startTime2,
            TimeSpan endTime2, out TimeSpan intStartTime, out TimeSpan intEndTime)
        {
            intStartTime = TimeSpanMax(startTime1, startTime2);
            intEndTime = TimeSpanMin(endTime1, endTime2);

            return TimesIntersect(startTime1, endTime1, startTime2, endTime2);
        }


        /// <summary>
        /// Unlike the TimeSpan overloads, this one validates both strings with SplitTimeString and
        /// requires a non-empty overlap. Touching strings therefore return false. Marks and breaks
        /// are dropped: "0800-1200:030" and "1000-1400:000" give "1000-1200:000".
        /// </summary>
        public static bool TimesIntersect(string timeString1, string timeString2, out string intTimeString)
        {
            intTimeString = null;

            string dummystr;
            TimeSpan st1;
            TimeSpan et1;
            TimeSpan brk1;
            TimeSpan st2;
            TimeSpan et2;
            TimeSpan brk2;
            TimeSpan ist;
            TimeSpan iet;

            if(SplitTimeString(timeString1, out dummystr, out st1, out et1, out brk1)
                && SplitTimeString(timeString2, out dummystr, out st2, out et2, out brk2)
                && TimesIntersect(st1, et1, st2, et2, out ist, out iet))
            {
                if(ist < iet)
                {
                    intTimeString = BuildTimeString(ist, iet, TimeSpan.Zero);
                    return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Every pair across the two lists is compared, so the result can hold overlapping or
        /// repeated pieces. With no overlaps it returns false and an empty list, not null.
        /// </summary>
        public static bool TimesIntersect(IList<string> timeStringList1, IList<string> timeStringList2,
            out IList<string> intTimeStringList)
        {
            bool res = false;
            intTimeStringList = new List<string>();

            foreach(string timeStr1 in timeStringList1)
            {
                foreach(string timeStr2 in timeStringList2)
                {
                    string resTimeStr;
                    if(TimesIntersect(timeStr1, timeStr2, out resTimeStr))
                    {
                        res = true;
                        intTimeStringList.Add(resTimeStr);
                    }
                }
            }

            return res;
        }


		/// <summary>
		/// No mark, and the break is always written, so a zero break appears as ":000".
		/// </summary>
		public static string BuildTimeString(TimeSpan startTime, TimeSpan endTime, TimeSpan breakTime)
		{
            return buildTimeString(null, startTime, endTime, breakTime, null, true);
		}


        public static string BuildTimeString(string shiftRoleMark, TimeSpan startTime, TimeSpan endTime, 
            TimeSpan breakTime)
        {
            return buildTimeString(shiftRoleMark, startTime, endTime, breakTime, null, true);
        }


        /// <summary>
        /// With addZeroBreak false, a zero break is left out entirely: "0800-1200".
        /// </summary>
        public static string BuildTimeString(TimeSpan startTime, TimeSpan endTime, TimeSpan breakTime,
            bool addZeroBreak)
        {
            return buildTimeString(null, startTime, endTime, breakTime, null, addZeroBreak);
        }


        public static string BuildTimeString(string shiftRoleMark, TimeSpan startTime, TimeSpan endTime,
            TimeSpan breakTime, bool addZeroBreak)
        {
            return buildTimeString(shiftRoleMark, startTime, endTime, breakTime, null, addZeroBreak);
        }


        /// <summary>
        /// Produces mark + HHMM-HHMM, then ":" plus break hours and two-digit break minutes, then
        /// "(plan)" when a plan is given. The end uses TotalHours, so 24:00 prints as "2400" while
        /// the start uses Hours. Break hours are not padded: 1:30 prints as "130", which matches
        /// the single hour digit SplitValidTimeString reads at pos + 10.
        /// </summary>
        private static string buildTimeString(string shiftRoleMark, TimeSpan startTime, TimeSpan endTime, 
            TimeSpan breakTime, string breakPlan, bool addZeroBreak)
        {
            string strBreakPlan = breakPlan != null ? String.Format("({0})", breakPlan) : string.Empty;
            if(addZeroBreak || breakTime > TimeSpan.Zero)
            {
                // Example: start 8:00, end 17:00, break 1:00, plan "x" gives "0800-1700:100(x)".
                return string.Format("{0}{1:00}{2:00}-{3:00}{4:00}:{5}{6:00}{7}", shiftRoleMark, startTime.Hours,
                    startTime.Minutes, (int)endTime.TotalHours, endTime.Minutes, breakTime.Hours,
                    breakTime.Minutes, strBreakPlan);
            }

            // With the break left out but a plan present, the plan still follows a colon:
            // "0800-1700:(x)".
            return string.Format("{0}{1:00}{2:00}-{3:00}{4:00}{5}", shiftRoleMark, startTime.Hours, startTime.Minutes,
                (int)endTime.TotalHours, endTime.Minutes, strBreakPlan.Length > 0 ? string.Format(":{0}", strBreakPlan) : string.Empty);
        }


        public static string BuildTimeString(TimeSpan startTime, TimeSpan endTime, TimeSpan breakTime, string breakPlan)
        {
            return buildTimeString(null, startTime, endTime, breakTime, breakPlan, true);
        }


        public static string BuildTimeString(string shiftRoleMark, TimeSpan startTime, TimeSpan endTime,
            TimeSpan breakTime, string breakPlan)
        {
            return buildTimeString(shiftRoleMark, startTime, endTime, breakTime, breakPlan, true);
        }


        /// <summary>
        /// Integer form used by ValidateTimeString; it always writes the break and never a plan,
        /// with break hours unpadded as above.
        /// </summary>
        public static string BuildTimeString(string shiftRoleMark, int startHours, int startMins, int endHours, int endMins, int breakHours, int breakMins)
        {
			return string.Format("{0}{1:00}{2:00}-{3:00}{4:00}:{5}{6:00}", shiftRoleMark, startHours, startMins, endHours, endMins, breakHours, breakMins);
		}


		public static TimeSpan TimeSpanMax(TimeSpan time1, TimeSpan time2)
		{
			return time1 > time2 ? time1 : time2;
		}


		public static TimeSpan TimeSpanMin(TimeSpan time1, TimeSpan time2)
		{
			return time1 < time2 ? time1 : time2;
		}


		/// <summary>
		/// Inclusive on both ends; this is what makes touching spans count in TimesIntersect.
		/// </summary>
		private static bool InRange(DateTime startTime1, DateTime startTime2, DateTime endTime2)
		{
			return (startTime1 >= startTime2 && startTime1 <= endTime2);
		}


		private static bool InRange(TimeSpan startTime1, TimeSpan startTime2, TimeSpan endTime2)
		{
			return (startTime1 >= startTime2 && startTime1 <= endTime2);
		}


		/// <summary>
        /// Skaičiuoja darbe, neįskaitant pertraukų, praleistą laiką 
        /// Laikų susikirtimai netikrinami
		/// </summary>
		public static TimeSpan CalculateTotalTime(IList<string> timeStrings)
		{
			// Unlike CountHours(IList), nothing is merged here, so overlapping strings add their
			// full lengths, and invalid strings add zero through CalculateTime.
			TimeSpan totalTime = TimeSpan.Zero;

            foreach (string timeString in timeStrings)
            {

                totalTime += CalculateTime(timeString);
            }

			return totalTime;
		}


        public static TimeSpan CalculateTime(string timeString)
        {
            // Null, DBNull and empty strings count as no time.
            if(IsZeroTimeString(timeString))
            {
                return TimeSpan.Zero;
            }

            string shiftRoleMark;
            TimeSpan startTime, endTime, breakTime;
            // The validating parser is used, so a malformed string returns zero instead of
            // throwing.
            if(SplitTimeString(timeString, out shiftRoleMark, out startTime, out endTime, out breakTime))
            {
                // Example: "0800-1700:100" gives 9h minus 1h = 8h.
                return CalculateTime(startTime, endTime, breakTime);
            }
            return TimeSpan.Zero;
        }


        public static TimeSpan CalculateTime(TimeSpan startTime, TimeSpan endTime, TimeSpan breakTime)
        {
            // No checks are made; a break longer than the span gives a negative result.
            return endTime - startTime - breakTime;
        }


        public static double CountHours(object timeString)
        {
            // Example: 525 minutes gives 8.75 hours.
            return (double)CountMinutes(timeString) / 60;
        }


        public static int CountMinutes(object timeString)
        {
            // DBNull counts as zero. Any other object that is not a string makes the cast below
            // throw InvalidCastException.
            if (timeString is DBNull)
                return 0;

            return CountMinutes((string) timeString);
        }


        public static int CountMinutes(string timeString)
        {
            // Nine characters is the length of the shortest canonical form, "HHMM-HHMM", so
            // shorter input counts as zero. Longer input is read at fixed positions and should be
            // canonical, for example as ValidateTimeString produces.
            if(timeString == null || timeString.Length < 9)
                return 0;

            string shiftRoleMark;
            int startHours;
            int startMins;
            int endHours;
            int endMins;
            int breakHours;
            int breakMins;
            string breakPlan;
            SplitValidTimeString(timeString, out shiftRoleMark, out startHours, out startMins, out endHours, out endMins, 
                out breakHours, out breakMins, out breakPlan);

            return CountMinutes(startHours, startMins, endHours, endMins, breakHours, breakMins);
        }


        /// <summary>
        /// Splits the valid time string. Doesn't check if it's valid.
        /// </summary>
        /// <param name="timeString">The time string.</param>
        /// <param name="startTime">The start time.</param>
        /// <param name="endTime">The end time.</param>
        /// <param name="breakTime">The break time.</param>
        public static void SplitValidTimeString(string timeString, out string shiftRoleMark, out TimeSpan startTime,
            out TimeSpan endTime, out TimeSpan breakTime)
        {
            string dummyStr;
            // Same parse with the break plan discarded.
            SplitValidTimeString(timeString, out shiftRoleMark, out startTime, out endTime, out breakTime, out dummyStr);
        }


        public static void SplitValidTimeString(string timeString, out string shiftRoleMark, out TimeSpan startTime,
            out TimeSpan endTime, out TimeSpan breakTime, out string breakPlan)
        {
            int startHoursInt;
            int startMinsInt;
            int endHoursInt;
            int endMinsInt;
            int breakHoursInt;
            int breakMinsInt;
            SplitValidTimeString(timeString, out shiftRoleMark, out startHoursInt, out startMinsInt, 
                out endHoursInt, out endMinsInt, out breakHoursInt, out breakMinsInt, out breakPlan);

            // An end of 24:00 becomes a TimeSpan of one day, because the constructor normalises 24
            // hours.
            startTime = new TimeSpan(startHoursInt, startMinsInt, 0);
            endTime = new TimeSpan(endHoursInt, endMinsInt, 0);
            breakTime = new TimeSpan(breakHoursInt, breakMinsInt, 0);
        }


        public static void SplitValidTimeString(string timeString, out string shiftRoleMark, out int startHours,
            out int startMins, out int endHours, out int endMins, out int breakHours, out int breakMins,
            out string breakPlan)
        {
            // Canonical layout after an optional mark at pos: HHMM at pos, '-' at pos+4, HHMM at
            // pos+5, ':' at pos+9, one break-hour digit at pos+10, two break-minute digits at
            // pos+11, and an optional bracketed plan from pos+13. No validation is done, and
            // int.Parse throws on non-digit text.
            shiftRoleMark = null;
            int pos = 0;
            // When a mark prefixes the string, every fixed position shifts by the mark's length.
            if(timeString != null && startsWithShiftRoleMark(timeString, Configuration.ShiftRoleTimeStringMarks, out shiftRoleMark))
            {
                pos = shiftRoleMark.Length;
            }

            if(timeString != null && timeString.Length > 0)
            {
                startHours = int.Parse(timeString.Substring(pos, 2));
                startMins = int.Parse(timeString.Substring(pos + 2, 2));
                endHours = int.Parse(timeString.Substring(pos + 5, 2));
                endMins = int.Parse(timeString.Substring(pos + 7, 2));
				// A break is read only when there are characters past pos+10. "0800-1700" gives a
				// zero break, and "0800-1700:100" gives 1:00.
				if(timeString.Length > pos + 10)
				{
					breakHours = int.Parse(timeString.Substring(pos + 10, 1));
					breakMins = int.Parse(timeString.Substring(pos + 11, 2));
				}
				else
				{
					breakHours = 0;
					breakMins = 0;
				}

                // The plan needs at least one character between the brackets. It is taken from
                // pos+14 up to, but not including, the final character. "0800-1700:100(1200-1300)"
                // gives "1200-1300", and "...:100()" gives null.
                if(timeString.Length > pos + 15)
                {
                    breakPlan = timeString.Substring(pos + 14, timeString.Length - 15 - pos);
                }
                else
                {
                    breakPlan = null;
                }
			}
			else
			{
				// Null or empty input yields all zeros and no plan; shiftRoleMark stays null.
				startHours = 0;
				startMins = 0;
				endHours = 0;
				endMins = 0;
				breakHours = 0;
				breakMins = 0;
                breakPlan = null;
			}
		}


		public static int CountMinutes(int startHours, int startMins, int endHours, int endMins, int breakHours, int breakMins)
		{
			// Minutes are borrowed from the hour when the end minutes are smaller. For
			// "0845-1730:000", 17:30 becomes 16:90, and (16 - 8) * 60 + 90 - 45 = 525.
			if (endMins < startMins)
			{
				endMins += 60;
				endHours--;
			}

			// Example without borrowing: 08:00-17:30 with a 0:30 break gives (17 - 8 - 0) * 60 +
			// 30 - 0 - 30 = 540.
			return (endHours - startHours - breakHours) * 60 + endMins - startMins - breakMins;
		}


        /// <summary>
        /// Validates time string. Returns true if timeString is valid, false if it's not. 
        /// validTimeString holds fixed string (correct leading zeros).
        /// Performance: accepts both zero and ""
        /// </summary>
        /// <param name="timeString"></param>
        /// <param name="validTimeString"></param>
        /// <returns></returns>
        public static bool ValidateTimeString(string timeString, out string validTimeString)
        {
            // On failure the output keeps the original input, so callers must use the return
            // value, not the string, to decide.
            validTimeString = timeString;

            // An empty string is accepted unchanged and means no time.
            if (timeString.Length == 0)
                return true;

            string shiftRoleMark;
            int startHours;
            int startMins;
            int endHours;
            int endMins;
            int breakHours;
            int breakMins;
            string breakPlan;
            // The lenient parser accepts short forms such as "8-17:30".
            if(SplitTimeString(timeString, out shiftRoleMark, out startHours, out startMins, 
                out endHours, out endMins,out breakHours, out breakMins, out breakPlan))
            {
                // The rebuilt string is canonical but carries no break plan; the mark is kept in
                // the dictionary key's own spelling. Example: "8-17:30" becomes "0800-1700:030".
                validTimeString = BuildTimeString(shiftRoleMark, startHours, startMins, endHours, endMins, breakHours, breakMins);
                return true;
            }

            return false;
        }


        /// <summary>
        /// Hours to TimeSpan conversion
        /// </summary>
        /// <param name="hours"></param>
        /// <param name="value"></param>
        /// <param name="allowZeroHours"></param>
        /// <returns></returns>
        public static bool ValidateHours(string hours, out TimeSpan value, bool allowZeroHours)
        {
            // By default the result must lie between -24:00 and 24:00.
            return ValidateHours(hours, out value, allowZeroHours, true);
        }


        public static bool ValidateHours(string hours, out TimeSpan value, bool allowZeroHours, bool checkMinMax24Hours)
        {
	        // added check for maximum and minimum values (-24:00 - 24:00)
            if(checkMinMax24Hours)
            {
                // Both limits are inclusive, so exactly 24:00 and -24:00 pass.
                return ValidateHours(hours, out value, allowZeroHours, new TimeSpan(-24, 0, 0), new TimeSpan(24, 0, 0));
            }

            // Without the check, the limits are the full TimeSpan range, so only parse failure or
            // overflow can reject.
            return ValidateHours(hours, out value, allowZeroHours, TimeSpan.MinValue, TimeSpan.MaxValue);
        }


        /// <summary>
        /// Hours to TimeSpan conversion
        /// </summary>
        /// <param name="hourString"></param>
        /// <param name="value"></param>
        /// <param name="allowZeroHours"></param>
        /// <param name="minTimeValue"></param>
        /// <param name="maxTimeValue"></param>
        /// <returns></returns>
        public static bool ValidateHours(string hourString, out TimeSpan value, bool allowZeroHours,
            TimeSpan minTimeValue, TimeSpan maxTimeValue)
        {
            // value is zero on every false return.
            value = TimeSpan.Zero;
            // A comma is turned into a dot before the invariant-culture parse, so "1,5" and "1.5"
            // both mean 1.5 hours.
            hourString = hourString.Replace(',', '.'); // decimal separator should be .

            // Input without a colon is read as a decimal number of hours. Input with one is read
            // as hours:minutes.
            if(!hourString.Contains(":")) // decimal value
            {
                double hourValue;
                // NumberStyles.Any also accepts signs, spaces and a currency symbol. "-0.25" gives
                // minus 15 minutes.
                if(double.TryParse(hourString, NumberStyles.Any, NumberFormatInfo.InvariantInfo, out hourValue))
                {
                    // Zero is rejected only in this decimal branch when allowZeroHours is false;
                    // "0:00" goes through the hh:mm branch below.
                    if(!(hourValue == 0 && allowZeroHours == false))
                    {
                        // minutes have to fit into int
                        if(Math.Abs(hourValue * 60) <= int.MaxValue)
                        {
                            // The minutes bound checked just above keeps TimeSpan.FromHours within
                            // range.
                            value = TimeSpan.FromHours(hourValue);
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else // hh:mm value
            {
                // reikia skaidyti po galimai greta esanciu minusu arba pliusu.
                int i = hourString.IndexOf(':');
                // The colon must have text on both sides, so ":30" and "8:" are rejected.
                if(i > 0 && i < hourString.Length - 1)
                {
                    string firstVal = hourString.Substring(0, i);
                    string secondVal = hourString.Substring(i + 1, hourString.Length - i - 1);

                    // A sign is taken from the hour part only. "-1:30" is read as 1 h 30 min and
                    // negated below, giving -01:30.
                    bool isNegative = firstVal.StartsWith("-");
                    bool isPositive = firstVal.StartsWith("+");
                    if (isNegative || isPositive)
                    {
                        firstVal = firstVal.Substring(1);
                    }

                    int h;
                    int mm;
                    // Minutes must be below 60; the hour count has no upper bound here apart from
                    // the range check at the end.
                    if(int.TryParse(firstVal, out h) && int.TryParse(secondVal, out mm) && mm < 60)
                    {
                        double mins = h * 60 + mm;
                        if(mins <= int.MaxValue)
                        {
                            value = TimeSpan.FromMinutes(mins);
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }

                    if (isNegative)
                    {
                        // Negation comes after the conversion, so the sign covers both hours and
                        // minutes.
                        value = -value;
                    }
                    
                }
                else
                {
                    return false;
                }
            }

            // Example: "25:00" with the ±24h check returns false, but value still holds 25 hours.
            return value >= minTimeValue && value <= maxTimeValue;
        }


        public static bool SplitTimeString(string timeString, out string shiftRoleMark, out int startHours, out int startMins, 
            out int endHours, out int endMins, out int breakHours, out int breakMins, out string breakPlan)
        {
            // All outputs are zeroed first. A false return therefore leaves whatever parts were
            // read before the failing check.
            shiftRoleMark = null;
            startHours = 0;
            startMins = 0;
            endHours = 0;
            endMins = 0;
            breakHours = 0;
            breakMins = 0;
            breakPlan = null;

			// Null or empty input counts as valid and yields all zeros.
			if(timeString == null || timeString.Length == 0)
			{
				return true;
			}

            int pos = 0;
            // A recognised mark is skipped when reading the start time, but the dash, colon and
            // bracket positions below are searched in the whole string.
            if(startsWithShiftRoleMark(timeString, Configuration.ShiftRoleTimeStringMarks, out shiftRoleMark))
            {
                pos = shiftRoleMark.Length;
            }

            int dashInd = timeString.IndexOf('-');
            int breakSeparatorInd = timeString.IndexOf(':');
            // A break plan may open with '(', '[' or '{'.
            int firstBracketInd = timeString.IndexOfAny(new char[]{'(', '[', '{'});

            // tikrinam, kad būtų simbolis - ir jis nebūtų pirmoje vietoje, 
            // jei būtų, tai būtų pertraukos verte (tik pakeitus simbolius...)
            if (dashInd > 0 &&
                (breakSeparatorInd == -1 || breakSeparatorInd > dashInd) &&
                (firstBracketInd == -1 || firstBracketInd > breakSeparatorInd))
            {
                // TrimStart with an empty array trims leading white space.
                string startTimeStr = timeString.Substring(pos, dashInd - pos).TrimStart(new char[0]);
                // Without a colon, everything after the dash is the end time, so "0800-1700" has
                // no break.
                string endTimeStr = breakSeparatorInd > 0 ? timeString.Substring(dashInd + 1, breakSeparatorInd - dashInd - 1) : timeString.Substring(dashInd + 1);

                // Strings such as "-1700" or "0800-:100" are rejected here.
                if(startTimeStr.Length == 0 || endTimeStr.Length == 0)
                {
                    return false;
                }

                if(!SplitHoursMins(startTimeStr, out startHours, out startMins))
                {
                    return false;
                }

                if(!SplitHoursMins(endTimeStr, out endHours, out endMins))
                {
                    return false;
                }

                if(breakSeparatorInd > 0)
                {
                    // The break text runs from the colon to the first bracket, or to the end of
                    // the string when there is no bracket.
                    string breakTimeStr = firstBracketInd > 0
                        ? timeString.Substring(breakSeparatorInd + 1, firstBracketInd - breakSeparatorInd - 1)
                        : timeString.Substring(breakSeparatorInd + 1);

                    if(breakTimeStr.Length > 0)
                    {
                        // jei breakTime tik du arba vienas simbolis
                        if(breakTimeStr.Length < 3)
                        {
                            // One or two characters are read as minutes only: "30" means 0:30.
                            if(!int.TryParse(breakTimeStr, out breakMins))
                            {
                                return false;
                            }
                        }
                        else
                        {
                            // Three or more characters give the first character as hours and the
                            // rest as minutes: "130" means 1:30, and "045" means 0:45.
                            if(!int.TryParse(breakTimeStr.Substring(0, 1), out breakHours))
                            {
                                return false;
                            }

                            if(!int.TryParse(breakTimeStr.Substring(1), out breakMins))
                            {
                                return false;
                            }
                        }
                    }
                }

                // The plan is the text between the first bracket and the final character, which is
                // taken to be the closing bracket.
                if(firstBracketInd > 0)
                {
                    if(firstBracketInd < timeString.Length - 1)
                    {
                        breakPlan = timeString.Substring(firstBracketInd + 1, timeString.Length - firstBracketInd - 2);
                    }
                    else
                    {
                        // A bracket as the last character leaves no plan text and fails.
                        return false;
                    }
                }

                // po konversijų turim int šituos visus kintamuosius

                // validi laiko rekšmės hh:mm; hh:mm; bbbb(bb)

                // patikrinam laikų validumą
                // start laikai: 00:00-23:59
                if(startHours < 0 || startHours > 23)
                {
                    return false;
                }

                if(startMins < 0 || startMins > 59)
                {
                    return false;
                }

                // end laikai: 00:00-24:00
                if(endHours < 0 || endHours > 24)
                {
                    // End may be 24:00 but no later; the minute check follows.
                    return false;
                }

                if(endHours == 24 && endMins > 0)
                {
                    return false;
                }

                if(endMins < 0 || endMins > 59)
                {
                    return false;
                }

                // likę: start < end
                if(startHours > endHours)
                {
                    return false;
                }

                if(startHours == endHours && startMins > endMins)
                {
                    return false;
                }

                // break: <0,0000>:00-do kiek gali siekti...
                if(breakHours < 0)
                {
                    return false;
                }

                if(breakMins < 0 || breakMins > 59)
                {
                    return false;
                }

                // breakas negali būti ilgesnis negu darbo laikas
                TimeSpan totalMins = new TimeSpan(endHours, endMins, 0) - new TimeSpan(startHours, startMins, 0);
                // The break may equal the span but not exceed it. "0800-0900:100" passes, and
                // "0800-0900:130" fails.
                if(
                    totalMins <
                    new TimeSpan(breakHours, breakMins, 0))
                {
                    return false;
                }

                return true;
            }

            // Reached when the dash is missing or first, a colon comes before the dash, or a
            // bracket comes before the colon. Hours written as "8:00-17:00" therefore fail,
            // because a colon only separates the break.
            return false;
        }


        /// <summary>
        /// Checks if timeString starts with shiftRoleOrType mark
        /// </summary>
        /// <param name="timeString"></param>
        /// <param name="shiftRoleTimeStringMarkDictionary"></param>
        /// <param name="shiftRoleMark"></param>
        /// <returns></returns>
        private static bool startsWithShiftRoleMark(string timeString, 
            IDictionary<string, string> shiftRoleTimeStringMarkDictionary, out string shiftRoleMark)
        {
            // Only the dictionary's keys are used as marks; values are ignored.
            shiftRoleMark = null;

            IEnumerator<KeyValuePair<string, string>> en = shiftRoleTimeStringMarkDictionary.GetEnumerator();
            bool found = false;
            // The first key in enumeration order that prefixes the string wins, compared
            // case-insensitively. If one mark is a prefix of another, that order decides which one
            // is found.
            while(!found && en.MoveNext())
            {
                found = timeString.StartsWith(en.Current.Key.ToString(), StringComparison.InvariantCultureIgnoreCase);
                if(found)
                {
                    // The key's own spelling is returned, not the text as typed, so a rebuilt
                    // string uses the dictionary's casing.
                    shiftRoleMark = en.Current.Key;
                }
            }

            return found;
        }


        /// <summary>
        /// Splits vs. timeString.
        /// </summary>
        /// <param name="timeString">Time string</param>
        /// <param name="startTime">Output: Start time</param>
        /// <param name="endTime">Output: End time</param>
        /// <param name="breakTime">Output: Break time</param>
		public static bool SplitTimeString(string timeString, out string shiftRoleMark, out TimeSpan startTime, out TimeSpan endTime, 
			out TimeSpan breakTime, out string breakPlan)
		{
			int startHours;
			int endHours;
			int startMins;
			int endMins;
			int breakHours;
			int breakMins;
			// The TimeSpans are filled even when the parse fails, from whatever parts were read;
			// callers must check the result first.
			bool success = SplitTimeString(timeString, out shiftRoleMark, out startHours, out startMins, 
                out endHours, out endMins, out breakHours, out breakMins, out breakPlan);

			startTime = new TimeSpan(startHours, startMins, 0);
			endTime = new TimeSpan(endHours, endMins, 0);
			breakTime = new TimeSpan(breakHours, breakMins, 0);

			return success;
		}


        public static bool SplitTimeString(string timeString, out string shiftRoleMark, out TimeSpan startTime,
            out TimeSpan endTime, out TimeSpan breakTime)
        {
            string dummyStr;
            // Same parse with the break plan discarded.
            return SplitTimeString(timeString, out shiftRoleMark, out startTime, out endTime, out breakTime,
                out dummyStr);
        }


        /// <summary>
        /// Valides and splits string in format HHmm, or H:mm to two integers
        /// </summary>
        /// <param name="timeString">Input string</param>
        /// <param name="hours">Integer hours</param>
        /// <param name="mins">Integer mins</param>
        public static bool SplitHoursMins(string timeString, out int hours, out int mins)
        {
            hours = 0;
            mins = 0;

            // Empty input and anything longer than four characters are rejected.
            if (timeString.Length == 0)
                return false;

            if (timeString.Length > 4)
                return false;

            // One or two characters mean whole hours: "9" and "09" both give 9:00.
            if (timeString.Length <= 2) // hours: 9 or 09
            {
                if(!int.TryParse(timeString, out hours))
                {
                    return false;
                }
            }
            else if (timeString.Length == 3) // hours & mins: 9:0
            {
                // Three characters split after the first: "930" gives 9:30.
                if (!int.TryParse(timeString.Substring(0, 1), out hours))
                {
                    return false;
                }

                if (!int.TryParse(timeString.Substring(1), out mins))
                {
                    return false;
                }
            }
            else if (timeString.Length == 4) // 9099
            {
                // Four characters split in the middle: "0930" gives 9:30, and "1745" gives 17:45.
                if (!int.TryParse(timeString.Substring(0, 2), out hours))
                {
                    return false;
                }

                if (!int.TryParse(timeString.Substring(2), out mins))
                {
                    return false;
                }
            }

            // int.TryParse accepts a leading '-', so negative parts are rejected here. Upper
            // ranges are left to SplitTimeString.
            return hours >= 0 && mins >= 0;
        }


		public static string GetWeekDayName(DateTime date)
		{
			// Shortest day name in the UI culture, with the first letter upper case and the rest
			// lower case.
			return GetWeekDayName(date.DayOfWeek, false);
		}


		public static string GetWeekDayName(DayOfWeek dayOfWeek, bool longName)
		{
            string name;
            if(longName)
            {
                // Names come from CurrentUICulture, not CurrentCulture, so they follow the
                // interface language.
                name = CultureInfo.CurrentUICulture.DateTimeFormat.GetDayName(dayOfWeek);
            }
            else
            {
                name = CultureInfo.CurrentUICulture.DateTimeFormat.GetShortestDayName(dayOfWeek);
            }

			return FirstLetterUp(name);
		}


		public static string GetWeekDayName(int dayOfWeek, bool longName)
		{
			// Uses the 1 = Monday ... 7 = Sunday numbering.
			return GetWeekDayName(GetDayOfWeekFromInt(dayOfWeek), longName);
		}

        public static string GetGenitiveMonthName(int month, bool firstLetterUp)
        {
            // Month is 1-based (1-12), hence the index month - 1. Genitive names differ from
            // nominative ones in cultures that inflect month names.
            string monthName = CultureInfo.CurrentUICulture.DateTimeFormat.MonthGenitiveNames[month - 1];

            if(firstLetterUp)
                return FirstLetterUp(monthName);

            return monthName;
        }

        public static string GetMonthName(int month, bool firstLetterUp)
        {
            string monthName = CultureInfo.CurrentUICulture.DateTimeFormat.GetMonthName(month);

            if (firstLetterUp)
                return FirstLetterUp(monthName);

            return monthName;
        }


        internal static string GetAbrWeekDayName(int dayOfWeek)
        {
            // Abbreviated name with the culture's own casing; FirstLetterUp is not applied.
            return CultureInfo.CurrentUICulture.DateTimeFormat.GetAbbreviatedDayName(GetDayOfWeekFromInt(dayOfWeek));
        }


        public static string FirstLetterUp(string name)
        {
            return FirstLetterUp(name, true);
        }


        public static string FirstLetterUp(string name, bool lowerAllOthers)
        {
            // Example: "monday" gives "Monday". With lowerAllOthers false, the rest of the string
            // is kept as is. An empty string is returned unchanged.
            if(name.Length > 0)
            {
                return name.Substring(0, 1).ToUpper() + 
                    (lowerAllOthers ? name.Substring(1).ToLower() : name.Substring(1));
            }

            return name;
        }


		public static int GetWeekNr(DateTime date)
		{
			// Weeks start on Monday, and week 1 is the first week with at least four days in the
			// new year; the current culture's calendar does the counting.
			return  CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(date, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday);
		}


		public static string GetTimeText(int timeMinutes)
		{
		    // Math.DivRem truncates toward zero, so both parts share the input's sign, and
		    // absolute values are printed after a single '-'. Example: -90 gives "-01:30", and 125
		    // gives "02:05". Hours above 99 print in full.
		    int hours = Math.DivRem(timeMinutes, 60, out var mins);

		    return $"{(timeMinutes < 0 ? "-" : string.Empty)}{Math.Abs(hours):00}:{Math.Abs(mins):00}";
		}


		public static string GetTimeText(TimeSpan time)
		{
            // Fractional minutes are truncated by the int cast.
            return GetTimeText((int)time.TotalMinutes);
        }


        public static bool IsZeroTimeString(object timeString)
        {
            // performance
            if (timeString is DBNull || timeString == null)
                return true;

            if (timeString.ToString().Length == 0)
                return true;

            return false;
        }


        public static bool IsZeroTimeString(IList<string> timeStrings)
        {
            // A null or empty list, or a list whose entries are all null or empty, counts as zero.
            if(timeStrings == null || timeStrings.Count == 0)
            {
                return true;
            }

            foreach(string timeString in timeStrings)
            {
                if(!IsZeroTimeString(timeString))
                {
                    return false;
                }
            }

            return true;
        }


        /// <summary>
        /// Calculates Easter sunday for a given year
        /// </summary>
        /// <param name="year">Year for wich to calculate easter sunday.</param>
        /// <returns>Returns easter date.</returns>
        /// <see cref="http://kalendorius.nl.lt/naudingi.htm"/>
        public static DateTime GetEasterSunday(int year)
        {
            int month = 0;
            int day = 0;

            // Computed with integer division throughout. day ends up as a day number counted from
            // the start of March.
            int a = year%19;
            int b = year/100;
            int c;
            c = ((b - (b/4)) - (((8*b) + 13)/25) + (19*a) +15) % 30;
            int d = (c - (c/28)*(1 - (c/28)*(29/(c + 1))*((21 - a)/11)));
            day = (((d - (((year) + (year/4) + d + 2 - b) + (b/4)) % 7)) + 28);

            month = 3;
            // Day numbers above 31 spill into April: 35 becomes month 4, day 4.
            if (day > 31)
            {
                month++;
                day -= 31;
            }

            return new DateTime(year, month, day);
        }


        public static bool TimeSpanTryParse(string value, out TimeSpan timeSpan)
        {
            string converted = value;
            // Short inputs are padded to hh:mm before parsing: "8" becomes "08:00", "17" becomes
            // "17:00", "930" becomes "09:30", and "1745" becomes "17:45". Longer inputs are parsed
            // as given.
            if (value.Length == 1)
            {
                converted = string.Format("0{0}:00", value);
            } 
            else if (value.Length == 2)
            {
                converted = string.Format("{0}:00", value);
            } 
            else if (value.Length == 3)
            {
                converted = string.Format("0{0}:{1}", value.Substring(0, 1), value.Substring(1, 2));
            } 
            else if (value.Length == 4)
            {
                converted = string.Format("{0}:{1}", value.Substring(0, 2), value.Substring(2, 2));
            }

            // "24:00", including the padded form of "2400", is mapped explicitly to 24 hours
            // instead of being passed to TimeSpan.TryParse.
            if (converted == "24:00")
            {
                timeSpan = new TimeSpan(24, 0, 0);
                return true;
            }
            return TimeSpan.TryParse(converted, out timeSpan);
        }


		public static Image MergeImages(Image image1, Image image2, int x, int y, int width, int height)
		{
            // When either image is null, the other instance is returned itself, not a copy.
            if (image1 == null)
                return image2;

            if(image2 == null)
                return image1;

            // The result has image1's size. image2 is scaled into the given rectangle on top of
            // it, and anything outside the bounds is clipped.
            Bitmap mergedImage = new Bitmap(image1.Width, image1.Height);
            Graphics dg = Graphics.FromImage(mergedImage);
            dg.DrawImage(image1, 0, 0);
            //drawing the second picture to the graph
            dg.DrawImage(image2, x, y, width, height);
            // Only the Graphics object is released here; the returned Bitmap belongs to the
            // caller.
            dg.Dispose();
            
			return mergedImage;

		}


        public static string BuildMessage(ICollection<string> messages, string preOneMessageString, string preWholeMessageString, string postWholeMessageString)
        {
            // Example: header "H", prefix "- " and messages "a" and "b" give H, a blank line, "-
            // a", "- b". The blank line appears because the header's own line break is followed by
            // the per-message separator.
            StringBuilder sb = new StringBuilder();

            if(preWholeMessageString != null)
            {
                sb.Append(preWholeMessageString);
                sb.AppendLine();
            }

            foreach(string message in messages)
            {
                // Messages are separated by Environment.NewLine; the first message gets no leading
                // break when there is no header.
                if(sb.Length > 0)
                {
                    sb.AppendLine();
                }
                if(preOneMessageString != null)
                {
                    sb.Append(preOneMessageString);
                }
                sb.Append(message);
            }


            // The footer goes on its own line after the last message.
            if(postWholeMessageString != null)
            {
                sb.AppendLine();
                sb.Append(postWholeMessageString);
            }

            return sb.ToString();

        }


        public static string BuildMessage(ICollection<string> messages)
        {
            return BuildMessage(messages, null, null, null);
        }


        public static string BuildMessage(ICollection<string> messages, string preOneMessageString, string preWholeMessageString)
        {
            return BuildMessage(messages, preOneMessageString, preWholeMessageString, null);
        }


        public static string GetRunningCultureCountryCode()
        {
            string fullCultureCode = Thread.CurrentThread.CurrentUICulture.Name;
            // Takes the last two characters of the culture name: "lt-LT" gives "LT". A neutral
            // name such as "en" is returned whole.
            return fullCultureCode.Substring(fullCultureCode.Length - 2);
        }


        public static string GetPCCultureCountryCode()
        {
            // Same as above, but for the formatting culture rather than the UI culture.
            string fullCultureCode = Thread.CurrentThread.CurrentCulture.Name;
            return fullCultureCode.Substring(fullCultureCode.Length - 2);
        }


        public static DateTime GetFirstMonthDayDate(DateTime startDate)
        {
	        return new DateTime(startDate.Year, startDate.Month, 1);
        }


        public static DateTime GetLastMonthDayDate(DateTime startDate)
        {
	        // DaysInMonth gives the last day directly; the time part is dropped.
	        var daysInMonth = DateTime.DaysInMonth(startDate.Year, startDate.Month);
	        return new DateTime(startDate.Year, startDate.Month, daysInMonth);
        }


        public static DateTime DateTimeMin(DateTime dateTime, DateTime dateTime_2)
        {
	        return dateTime < dateTime_2 ? dateTime : dateTime_2;
        }


        public static DateTime DateTimeMax(DateTime dateTime, DateTime dateTime_2)
        {
	        return dateTime > dateTime_2 ? dateTime : dateTime_2;
        }

        public static DateTime GetLastWorkDay(DateTime startDate, DateTime endDate)
        {
	        //Last day of month, or end day if it is earlier than last day of month
	        var day = GetLastMonthDayDate(startDate);

	        if (day > endDate)
		        day = endDate;

	        //Up until friday is reached
	        while (day.DayOfWeek == DayOfWeek.Saturday || day.DayOfWeek == DayOfWeek.Sunday)
		        day = day.AddDays(-1);

	        return day;
        }

        // calculates salary for the period
        public static double CalculateSalary(TimeSpan hours, double sats)
        {
	        // Example: 7:30 at a rate of 10 gives 75.
	        return hours.TotalHours*sats;
        }


        public static CultureInfo FindCultureInfo(string countryCode)
        {
            if(countryCode != null)
            {
                // jei esama kultura EndsWith( countryCode ), tai grazinam ja
                if(CultureInfo.CurrentCulture.Name.EndsWith(countryCode, true, null))
                {
                    return CultureInfo.CurrentCulture;
                }

                // Only specific cultures are searched. The first one in array order whose name
                // ends with the code is returned, and null is returned when none match or the code
                // is null.
                CultureInfo[] culturesArr = CultureInfo.GetCultures(CultureTypes.SpecificCultures);

                foreach(CultureInfo culture in culturesArr)
                {
                    if(culture.Name.EndsWith(countryCode, true, null))
                    {
                        return culture;
                    }
                }
            }

            return null;
        }


        public static string[] GetCountryNames()
        {
            // Produces entries such as "LT - Lithuania", one per two-letter code and sorted by
            // code.
            CultureInfo[] culturesArr = CultureInfo.GetCultures(CultureTypes.SpecificCultures);

            SortedDictionary<string, string> countries = new SortedDictionary<string, string>();

            foreach(CultureInfo culture in culturesArr)
            {
                // The code is the last two characters of the culture name in upper case.
                string countryCode = culture.Name.Substring(culture.Name.Length - 2).ToUpper();

                // The first culture seen for a code supplies its name; later cultures with the
                // same code are skipped.
                if(countryCodeValid(countryCode) && countries.ContainsKey(countryCode) == false)
                {
                    string countryName;

                    // "ES" is given a fixed English name instead of the one parsed from a
                    // culture's English name.
                    if(countryCode == "ES")
                        countryName = "Spain";
                    else
                        countryName = getCountryNameFromCultureName(culture.EnglishName);

                    // Names marked "(Former)" are left out of the list.
                    if(!countryName.Contains("(Former)"))
                    {
                        countries.Add(countryCode, string.Format("{0} - {1}", countryCode, countryName));
                    }
                }
            }

            string[] retArr = new string[countries.Count];
            countries.Values.CopyTo(retArr, 0);
            return retArr;
        }


        /// <summary>
        /// Tikrina ar countryCode ne tuscias, butent 2 raides ir abi raides
        /// </summary>
        /// <param name="countryCode"></param>
        /// <returns></returns>
        private static bool countryCodeValid(string countryCode)
        {
            // Exactly two letters; numeric region suffixes such as the "19" of "es-419" are
            // rejected.
            return (countryCode.Length == 2 && Char.IsLetter(countryCode, 0) && Char.IsLetter(countryCode, 1));
        }


        private static string getCountryNameFromCultureName(string cultureName)
        {
            // Finds where the last parenthesised group begins. For "A (B) (C)", the index of ") ("
            // plus 2 points at the final '('.
            int breakInd = cultureName.LastIndexOf(") (");

            if(breakInd > 0)
                breakInd += 2;
            else
            {
                // The same search for groups written without a space, such as "A (B)(C)".
                breakInd = cultureName.LastIndexOf(")(");

                if(breakInd > 0)
                {
                    breakInd++;
                }
                else
                    breakInd = cultureName.IndexOf('(');

            }

            if(breakInd > 0)
            {
                // Drops the opening bracket and the final character: "English (United States)"
                // gives "United States".
                string countryName = cultureName.Substring(breakInd + 1, cultureName.Length - breakInd - 2);
                breakInd = countryName.IndexOf(',');
                // Inside "(X, Y)", only the text after the first comma is kept, with leading
                // spaces trimmed, giving "Y".
                if(breakInd > 0)
                {
                    countryName = countryName.Substring(breakInd + 1);
                    countryName = countryName.TrimStart(new char[0]);
                }

                return countryName;
            }

            // A name without brackets yields null.
            return null;
        }


        /// <summary>
        /// metodas grazina formated string, valiutos pavadinimu... 
        /// </summary>
        public static string FormatMoney(string countryCode, double salary)
        {
            CultureInfo money = FindCultureInfo(countryCode);
            if(money != null)
            {
                // The current culture's number format is cloned, since it may be read-only.
                // Grouping and decimal marks stay local, and only the currency symbol comes from
                // the looked-up culture.
                NumberFormatInfo numberFormat = (NumberFormatInfo)CultureInfo.CurrentCulture.NumberFormat.Clone();
                numberFormat.CurrencySymbol = money.NumberFormat.CurrencySymbol;

                return string.Format(numberFormat, "{0:C}", salary);
            }
            // When no culture matches, the current culture's own currency symbol is used.
            return string.Format("{0:C}", salary);
        }


        public static bool GetCurrencyMoneyFormat(string currency, Countries countries, out NumberFormatInfo numberFormat)
        {
            // numberFormat stays null on every false return.
            numberFormat = null;
            if(currency != null)
            {
                // The currency is mapped to a country code first, and the culture is then found
                // through that code.
                string countryCode = GetCountryCodeFromCurrency(currency, countries);
                CultureInfo money = FindCultureInfo(countryCode);
                if(money != null)
                {
                    numberFormat = (NumberFormatInfo)CultureInfo.CurrentCulture.NumberFormat.Clone();
                    numberFormat.CurrencySymbol = money.NumberFormat.CurrencySymbol;
                    return true;
                }
            }
            return false;
        }


        public static string GetCountryCodeFromCurrency(string currency, Countries countries)
        {
            if (currency == null)
            {
                return null;
            }
            // "EUR" is mapped straight to "FR" without a lookup.
            if (currency == "EUR")
            {
                return "FR";
            }

            DataRow countryRow;

            // Other currencies are resolved through the countries object, and the row's
            // COUNTRY_CODE column is returned.
            if(countries.FindByCurrency(currency, out countryRow))
            {
                return (string) countryRow["COUNTRY_CODE"];
            }

            return null;
        }


        public static bool IsMoneyValue(string text)
        {
            decimal d;
            // Succeeds when any listed culture parses the text with NumberStyles.Currency, which
            // allows a currency symbol, group separators and parentheses. The cultures are tried
            // in the order written.
            return decimal.TryParse(text, NumberStyles.Currency, CultureInfo.CurrentCulture, out d)
                || decimal.TryParse(text, NumberStyles.Currency, CultureInfo.CurrentUICulture, out d)
                || decimal.TryParse(text, NumberStyles.Currency, CultureInfo.InvariantCulture, out d)
                || decimal.TryParse(text, NumberStyles.Currency, CommonFunctions.FindCultureInfo ("LT"), out d)
                || decimal.TryParse(text, NumberStyles.Currency, CommonFunctions.FindCultureInfo("SE"), out d)
                || decimal.TryParse(text, NumberStyles.Currency, CommonFunctions.FindCultureInfo("NO"), out d)
                || decimal.TryParse(text, NumberStyles.Currency, CommonFunctions.FindCultureInfo("FR"), out d);
        }


        public static string FormatConvertMoney(string countryCode, double salary, string convertToCurrency, Countries countries)
        {
            string convertedCountryCode;
            double convertedSalary;
            // On success, both the amount and the country code used for formatting switch to the
            // converted ones. Otherwise the original values are formatted.
            if(ConvertMoney(countryCode, salary, convertToCurrency, countries, out convertedSalary, out convertedCountryCode))
            {
                countryCode = convertedCountryCode;
                salary = convertedSalary;
            }

            return FormatMoney(countryCode, salary);
        }


        public static string FormatAsConvertedMoney(string convertToCurrency, Countries countries, double salary)
        {
            // the assumption is, salary will already be converted, and we only display with formatting.
            if(convertToCurrency != null)
            {
                // The amount is not converted here, only formatted with the target currency's
                // symbol.
                string countryCode = GetCountryCodeFromCurrency(convertToCurrency, countries);
                if(countryCode != null)
                {
                    return FormatMoney(countryCode, salary);
                }
            }

            // Without a known currency, the amount is formatted as a plain number in the current
            // culture, with no symbol.
            return salary.ToString("N");
        }


        public static double ConvertMoney(string countryCode, double salary, string convertToCurrency, Countries countries)
        {
            string dummyStr;
            double convertedSalary;
            if(ConvertMoney(countryCode, salary, convertToCurrency, countries, out convertedSalary, out dummyStr))
                return convertedSalary;

            // The unchanged amount is returned when no conversion applies.
            return salary;

        }


        public static bool ConvertMoney(string countryCode, double salary, string convertToCurrency, Countries countries,
            out double convertedSalary, out string convertedCountryCode)
        {
            // The outputs default to the inputs, so a false return still leaves usable values.
            convertedCountryCode = countryCode;
            convertedSalary = salary;

            // Conversion needs a target currency, the countries object and a source country code.
            if(convertToCurrency != null && countries != null && countryCode != null)
            {
                string fromCountryCode;
                double exchangeRate;
                if(countries.FindExchangeRate(countryCode, convertToCurrency, out fromCountryCode, out exchangeRate))
                {
                    convertedCountryCode = fromCountryCode;
                    // The rate is a multiplier: 100 at a rate of 0.5 gives 50.
                    convertedSalary = salary*exchangeRate;
                    return true;
                }
            }

            return false;
        }


        public static string GetCurrencySymbol(string countryCode)
        {
            // Null when no specific culture ends with the code.
            CultureInfo money = FindCultureInfo(countryCode);
            if(money != null)
            {
                return money.NumberFormat.CurrencySymbol;
            }

            return null;
        }


        public static string BuildHoursMinsString(double hours)
        {
            // Example: 1.5 gives "01:30", and -0.25 gives "-00:15".
            return BuildHoursMinsString(TimeSpan.FromHours(hours));
        }


        public static string BuildHoursMinsString(TimeSpan hours)
        {
            return BuildHoursMinsString(hours, true);
        }


        public static string BuildHoursMinsString(TimeSpan hours, bool separator)
        {
	        return BuildHoursMinsString(hours, separator, false);
        }


		public static string BuildHoursMinsString(TimeSpan hours, bool separator, bool plusSign)
		{
			if(separator)
			{
				// The sign comes first: '-' for negative values, '+' only when plusSign is set and
				// the value is not negative. Whole hours come from TotalHours, so 25.25 hours
				// prints "25:15" and not a day count. Seconds are dropped.
				return String.Format("{0}{1:00}:{2:00}", hours < TimeSpan.Zero ? "-" : plusSign ? "+" : string.Empty, Math.Floor(Math.Abs(hours.TotalHours)),
					Math.Abs(hours.Minutes));
			}
			else
			{
				// The same layout without the colon: "0130".
				return String.Format("{0}{1:00}{2:00}", hours < TimeSpan.Zero ? "-" : plusSign ? "+" : string.Empty, Math.Floor(Math.Abs(hours.TotalHours)),
					Math.Abs(hours.Minutes));
			}
		}


		public static string BuildTimePeriodsString(IList<string> timePeriods, bool minus)
		{
			TimeSpan tsTime = TimeSpan.Zero;

			StringBuilder sb = new StringBuilder();

            string dummyStr;
			TimeSpan startTime;
			TimeSpan endTime;
			TimeSpan breakTime;
			foreach(string step in timePeriods)
			{
                // Invalid strings are skipped entirely; they neither add time nor appear in the
                // list.
                if (SplitTimeString(step, out dummyStr, out startTime, out endTime, out breakTime))
				{
					tsTime += endTime - startTime - breakTime;
				    if (sb.Length > 0)
				    {
				        sb.Append(", ");
				    }
				    // Zero breaks are left out of the listed periods: "1300-1500" rather than
				    // "1300-1500:000".
				    sb.Append(BuildTimeString(startTime, endTime, breakTime, false));
				}
			}

            if(minus)
            {
                tsTime = -tsTime;
			}
            if(sb.Length > 0)
            {
                // Example: "0800-1200:030" and "1300-1500" give "05:30 (0800-1200:030,
                // 1300-1500)", or "-05:30 (...)" when minus is set.
                return BuildTimePeriodString(tsTime, sb.ToString());
            }

            return string.Empty;
        }


        public static string BuildTimePeriodString(TimeSpan hours, string period)
        {
            return BuildTimePeriodString(hours, period, false);
        }


        public static string BuildTimePeriodString(TimeSpan hours, string period, bool allowZeroLength)
        {
            // A zero total gives an empty string unless allowZeroLength is set, even when period
            // text is present.
            if(allowZeroLength || hours != TimeSpan.Zero)
            {
                if(period != null && period.Length > 0)
                {
                    // Uses the same hours and minutes layout as BuildHoursMinsString, with the
                    // period text in brackets after it.
                    return string.Format("{0}{1:00}:{2:00} ({3})", hours < TimeSpan.Zero ? "-" : string.Empty, Math.Floor(Math.Abs(hours.TotalHours)), Math.Abs(hours.Minutes), period);
                }
                else
                {
                    return String.Format("{0}{1:00}:{2:00}", hours < TimeSpan.Zero ? "-" : string.Empty, Math.Floor(Math.Abs(hours.TotalHours)),
                        Math.Abs(hours.Minutes));


                }
            }

            return string.Empty;
        }


        public static bool TimePeriodsOverlap(TimeSpan startTime, TimeSpan endTime, TimeSpan startTime1, TimeSpan endTime1, out TimeSpan periodStart, out TimeSpan periodEnd)
        {
	        // startTime and endTime are copies here, so the caller's values are not changed.
	        return TimePeriodsOverlap(ref startTime, ref endTime, startTime1, endTime1, out periodStart, out periodEnd);
        }


        public static bool TimePeriodsOverlap(ref TimeSpan startTime, ref TimeSpan endTime, TimeSpan startTime1, TimeSpan endTime1, out TimeSpan periodStart, out TimeSpan periodEnd)
        {
	        // end day is null, so end at midnight
	        if (endTime1 == TimeSpan.Zero)
		        endTime1 = new TimeSpan(23, 59, 59);

            // An endTime1 of zero stands for the end of the day, 23:59:59. The tests are strict,
            // so periods that only touch do not overlap. On overlap, startTime and endTime are
            // updated by ref to the part of the first period still left.
            if(startTime < endTime1 && endTime > startTime1)
            {
                // Fully inside: the whole period is reported, and both ref values are set to zero.
                // Example: 10-12 within 09-17.
                if(startTime >= startTime1 && endTime <= endTime1)
                {
                    periodStart = startTime;
                    periodEnd = endTime;
                    startTime = TimeSpan.Zero;
                    endTime = TimeSpan.Zero;
                }
                else if(startTime >= startTime1)
                {
                    // Starts inside and runs past the end: 10-20 within 09-17 reports 10-17, and
                    // startTime becomes 17, leaving 17-20.
                    periodStart = startTime;
                    periodEnd = endTime1;
                    startTime = endTime1;
                }
                else if(endTime <= endTime1)
                {
                    // Starts before and ends inside: 07-12 within 09-17 reports 09-12, and endTime
                    // becomes 09, leaving 07-09.
                    periodStart = startTime1;
                    periodEnd = endTime;
                    endTime = startTime1;
                }
                else
                {
                    // Covers the whole window: 08-18 within 09-17 reports 09-17. Only the part
                    // before the window, 08-09, is kept in the ref values; the part after 17 is
                    // not carried.
                    periodStart = startTime1;
                    periodEnd = endTime1;
                    endTime = startTime1;
                }

                return true;
            }

            // Without overlap, both outputs are zero and the ref values are left unchanged.
            periodStart = TimeSpan.Zero;
            periodEnd = TimeSpan.Zero;

            return false;
        }


        /// <summary>
        /// Galima naudoti ir metodo rezultata, jei reik papildyti. Be DB
        /// </summary>
        /// <param name="start"></param>
        /// <param name="end"></param>
        /// <returns></returns>
        public static int CountWorkDays(DateTime start, DateTime end)
        {
            int count = 0;

            // Both ends are inclusive, and only weekends are excluded, not holidays. A start later
            // than the end gives 0.
            for(DateTime date = start; date <= end; date = date.AddDays(1))
            {
                if(CommonFunctions.IsWorkDay(date))
                    count++;
            }

            return count;
        }


        public static int CountWorkDaysInMonth(DateTime date)
        {
	        return CountWorkDays(GetFirstMonthDayDate(date), GetLastMonthDayDate(date));
        }


        public static double CalculateAproxDayPay(DateTime date, double monthlySal)
        {
	        // Weekends pay zero. On a weekday, the monthly amount is divided by that month's
	        // weekday count: 2200 over 22 weekdays gives 100.
	        if (IsWorkDay(date))
	        {
		        int workdays = CountWorkDaysInMonth(date);
		        return monthlySal/workdays;
	        }
	        return 0;
        }


        public static bool IsWorkDay(DateTime date)
        {
            return (date.DayOfWeek != DayOfWeek.Saturday && date.DayOfWeek != DayOfWeek.Sunday);
        }


        private static bool IsWorkDay(DateTime date, string countryCode, HolidaysInPeriod holidays)
        {
	        // A weekday that holidays.CoversDate does not report for the given country.
	        return IsWorkDay(date) && !holidays.CoversDate(countryCode, date);
        }


        public static DateTime GetWeekCycleStart(DateTime agrStartDate, DateTime currentDate, int weeksInCycle, out int offset)
        {
            // A date before the agreement starts returns the agreement start itself, with offset
            // 0.
            if(agrStartDate > currentDate)
            {
                offset = 0;
                return agrStartDate;
            }

            int weekNr = CommonFunctions.CalculateCycleWeekNr(agrStartDate, currentDate, weeksInCycle);

            // Steps back to the cycle's first week: in week 3, for example, it moves 14 days
            // earlier.
            if(weekNr > 1)
            {
                currentDate = currentDate.AddDays(-7 * (weekNr - 1));
            }

            // Aligns to that week's Monday, then clips to the agreement start. Offset is the
            // number of days between that Monday and the start. Example: an agreement starting on
            // a Wednesday in that week gives offset 2.
            currentDate = GetWeekStartDate(currentDate);
            if(agrStartDate > currentDate)
            {
                offset = agrStartDate.Subtract(currentDate).Days;
                return agrStartDate;
            }

            offset = 0;

            return currentDate;
        }


        public static DateTime GetWeekCycleEnd(DateTime agrStartDate, DateTime agrEndDate, DateTime currentDate, int weeksInCycle, out int offset)
        {
	        // arba grazini savaites pabaiga (sekmadieni), arba sutarties pabaiga.

            int weekNr = CalculateCycleWeekNr(agrStartDate, currentDate, weeksInCycle);

            // Steps forward to the cycle's last week: in week 1 of a 2-week cycle, it moves 7 days
            // later.
            if(weekNr < weeksInCycle)
            {
                currentDate = currentDate.AddDays(7 * (weeksInCycle - weekNr));
            }

            // Moves to that week's Sunday and clips to the agreement end, with offset counting the
            // days cut off. Example: an agreement ending on the Friday before that Sunday gives
            // offset 2.
            currentDate = GetWeekEndDate(currentDate);
            if(agrEndDate < currentDate)
            {
                offset = currentDate.Subtract(agrEndDate).Days;
                return agrEndDate;
            }

            offset = 0;

            return currentDate;
        }

		public static double ToHours(long agrMinutes)
		{
			// Example: 90 gives 1.5.
			return (double)agrMinutes/60;
		}


		public static string GetShortDateTimeFormat()
		{
            // The culture's short date and short time patterns joined by a space, ready to be used
            // as a custom format string.
            return string.Format("{0} {1}", CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern, CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern);
		}


        public static string GetShortDateFormat()
        {
            return CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern;
        }


        /// <summary>
        /// Returns range of timeStringStrArr that fits in range set by start time and end time. Doesn't split min and max values.
        /// </summary>
        /// <param name="timeStringStrArr"></param>
        /// <param name="perStartTime"></param>
        /// <param name="perEndTime"></param>
        /// <returns></returns>
        public static IList<string> GetTimeStringsInPeriod(IList<string> timeStringStrArr,
            TimeSpan perStartTime, TimeSpan perEndTime)
        {
            // Each string is clipped to the period. Strings that only touch the period are dropped
            // because their clipped length is zero.
            IList<string> list = new List<string>();

            string shiftRoleMark;
            TimeSpan startTime;
            TimeSpan endTime;
            TimeSpan breakTime;
            foreach(string timeString in timeStringStrArr)
            {
                // The fixed-position reader is used, so the entries must be canonical; the marks
                // are not carried into the output.
                CommonFunctions.SplitValidTimeString(timeString, out shiftRoleMark, out startTime, out endTime, out breakTime);
                if(startTime <= perEndTime && endTime >= perStartTime)
                {
                    // resize start and end times
                    startTime = CommonFunctions.TimeSpanMax(startTime, perStartTime);
                    endTime = CommonFunctions.TimeSpanMin(endTime, perEndTime);

                    // get length
                    TimeSpan length = endTime - startTime;
                    if(length > TimeSpan.Zero)
                    {
                        // if break time > length
                        if(breakTime > length)
                        {
                            // The break is capped at the clipped length. "0800-1700:100" clipped
                            // to 12:00-12:30 becomes "1200-1230:030", while clipped to 12:00-13:30
                            // it keeps its "100" break.
                            breakTime = length;
                        }

                        list.Add(CommonFunctions.BuildTimeString(startTime, endTime, breakTime));
                    }
                }
            }

            return list;
        }


        public static TimeSpan[] GetArrayDifference(TimeSpan[] arr1, TimeSpan[] arr2)
        {
            // The result has arr1's length, and arr2 must be at least as long.
            TimeSpan[] res = new TimeSpan[arr1.Length];

            for(int i = 0; i < arr1.Length; i++)
            {
                res[i] = arr1[i] - arr2[i];
            }

            return res;
        }


        public static TimeSpan GetArraySum(TimeSpan[] values)
        {
	        TimeSpan sum = TimeSpan.Zero;
	        foreach (TimeSpan value in values)
	        {
		        sum += value;
	        }
	        return sum;
        }


		public static TimeSpan TimeSpanDiv(TimeSpan value, int divideBy)
		{
			// Divides in minutes as a double: 1:00 divided by 4 gives 0:15.
			return TimeSpan.FromMinutes(value.TotalMinutes / divideBy);
		}


        /// <summary>
        /// Round time span to minutes
        /// </summary>
        /// <param name="value"></param>
        /// <param name="leftOver">The left over parts of minutes.</param>
        /// <returns></returns>
        public static TimeSpan TimeSpanRoundToMinutes(TimeSpan value, out TimeSpan leftOver)
        {
            // Thirty seconds past the whole minute is the rounding point: 10:05:30 and above round
            // up to 10:06, and 10:05:29.9 rounds down to 10:05.
            TimeSpan middle = new TimeSpan(value.Days, value.Hours, value.Minutes, 30);
            TimeSpan ts;

            if(value >= middle)
            {
                ts = (new TimeSpan(value.Days, value.Hours, value.Minutes, 0)).Add(new TimeSpan(0, 1, 0));
            }
            else
            {
                ts = new TimeSpan(value.Days, value.Hours, value.Minutes, 0);
            }

            // leftOver is the original minus the rounded value, so it is negative when rounding
            // up. For 10:05:45 it is -0:00:15.
            leftOver = value - ts;

            return ts;
        }


        /// <summary>
        /// Round time hours to minutes
        /// </summary>
        /// <param name="hours"></param>
        /// <param name="leftOver">The left over parts of minutes as hours.</param>
        /// <returns></returns>
        public static double TimeHoursRoundToMinutes(double hours, out TimeSpan leftOver)
        {
            // Example: 1.51 hours is 1:30:36, which rounds to 1:31 and returns 1.5166... hours.
            return TimeSpanRoundToMinutes(TimeSpan.FromHours(hours), out leftOver).TotalHours;
        }


        /// <summary>
        /// Round time hours to minutes
        /// </summary>
        /// <param name="hours"></param>
        /// <returns></returns>
        public static double TimeHoursRoundToMinutes(double hours)
        {
            TimeSpan leftOver;
            return TimeSpanRoundToMinutes(TimeSpan.FromHours(hours), out leftOver).TotalHours;
        }


		/// <summary>
		/// Returns national chars hash.
		/// </summary>
		/// <returns></returns>
        private static IDictionary<char, char[]> getNationalChars()
		{
			// The table is built once on first use and then reused through the static field.
			if(nationalChars == null)
			{
				nationalChars = new Dictionary<char, char[]>();
				// Each key is a plain lower-case Latin letter, and each value lists the lower-case
				// Latin letters with diacritics and Cyrillic letters that are folded to it.
				// Upper-case forms are handled by the callers.
				nationalChars.Add('a', new char[]{'ą', 'æ', 'å', 'ä', 'а', 'я'});
				nationalChars.Add('b', new char[]{'б'});
				nationalChars.Add('c', new char[]{'č', 'ц', 'ч'});
				nationalChars.Add('d', new char[]{'д'});
				nationalChars.Add('e', new char[]{'ę', 'ė', 'е', 'э', 'ё'});
				nationalChars.Add('f', new char[]{'ф'});
				nationalChars.Add('g', new char[]{'г'});
				nationalChars.Add('h', new char[]{'х'});
				nationalChars.Add('i', new char[]{'į', 'и','ы' });
                nationalChars.Add('j', new char[] { 'ю', 'й' });
				nationalChars.Add('k', new char[]{'к'});
				nationalChars.Add('l', new char[]{'л'});
				nationalChars.Add('m', new char[]{'м'});
				nationalChars.Add('n', new char[]{'н'});
				nationalChars.Add('o', new char[]{'ø', 'ö', 'о'});
				nationalChars.Add('p', new char[]{'п'});
				nationalChars.Add('r', new char[]{'р'});
				nationalChars.Add('s', new char[]{'š', 'с', 'ш', 'щ'});
				nationalChars.Add('t', new char[]{'т'});
				nationalChars.Add('u', new char[]{'ų', 'ū', 'ü', 'у'});
				nationalChars.Add('v', new char[]{'в'});
				nationalChars.Add('z', new char[]{'ž', 'з', 'ж'}); 
			}
			return nationalChars;
		}


		/// <summary>
		/// Returns text, transformed so all national chars are replaced with english analogs.
		/// </summary>
		/// <param name="text"></param>
		/// <returns></returns>
		public static string NoNationalChars(string text)
		{
			// Each listed letter and its upper-case form are replaced by the key letter in
			// matching case, so "ž" becomes "z" and "Ž" becomes "Z". Letters not in the table pass
			// through unchanged.
			IDictionary<char, char[]> chars = getNationalChars();

			IEnumerator<KeyValuePair<char, char[]> > en = chars.GetEnumerator();
		    while(en.MoveNext())
			{
				char charKey = en.Current.Key;
				char[] charArray = en.Current.Value;

				foreach(char currentChar in charArray)
				{
					text = text.Replace(currentChar, charKey);
					text = text.Replace(Char.ToUpper(currentChar), Char.ToUpper(charKey));
				}
			}
			return text;
		}


        /// <summary>
        /// Returns true if text contains national (not english) characters
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public static bool ContainsNationalChars(string text)
        {
            IDictionary<char, char[]> chars = getNationalChars();

            IEnumerator<KeyValuePair<char, char[]>> en = chars.GetEnumerator();
            // The text is lowered first because the table holds lower-case letters only.
            text = text.ToLower();
            while(en.MoveNext())
            {
                char[] charArray = en.Current.Value;

                if(text.IndexOfAny(charArray) != -1)
                {
                    return true;
                }
            }
            return false;
        }


		public static string BuildFilterExp(string fieldName, string nationalFieldName, string filterText)
		{
			if(filterText != null)
			{
				// When the filter holds national letters, the expression targets nationalFieldName
				// instead of fieldName.
				if(CommonFunctions.ContainsNationalChars(filterText))
				{
					fieldName = nationalFieldName;
				}

				if(filterText.Length > 0)
				{
					StringBuilder res = new StringBuilder();

					// The filter is split on '*' and spaces, and each part becomes a
					// contains-style LIKE term joined with AND. "ab cd" gives "F Like '*ab*' AND F
					// Like '*cd*'".
					string[] filterArr = filterText.Split(new char[]{'*', ' '});
					
					foreach(string filterStr in filterArr)
					{
						if(filterStr.Length > 0)
						{
							if(res.Length > 0)
							{
								res.Append(" AND ");
							}

							res.AppendFormat("{0} Like '*{1}*'", fieldName, escapeLikeValue(filterStr));
						}
					}

					// A filter made only of spaces or '*' gives an empty string, while null or ""
					// give null.
					return res.ToString();
				}
				return null;
			}

			return null;
		}


        private static string escapeLikeValue(string value)
        {
            StringBuilder sb = new StringBuilder();
            foreach(char ch in value)
            {
                // Brackets and wildcard characters are wrapped in brackets so that they match
                // literally, and single quotes are doubled for the string literal. "50%" becomes
                // "50[%]".
                if(ch == '[' || ch == ']' || ch == '%' || ch == '*')
                    sb.Append('[').Append(ch).Append(']');
                else if(ch == '\'')
                    sb.Append("''");
                else
                    sb.Append(ch);
            }

            return sb.ToString();
        }


		internal static string GetLocalMonthDayString(int month, int day)
		{
            // Month comes first when the short date pattern has the month before the day.
            string datePattern = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower();
            // Month comes first when 'm' appears before 'd' in the lowered short date pattern; a
            // pattern with no 'm' also picks month first. Example: month 3, day 9, separator "."
            // gives "03.09".
            if(datePattern.IndexOf('m') < datePattern.IndexOf('d'))
            {
                return string.Format("{0:00}{1}{2:00}", month, CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, day);
            }
            else
            {
                return string.Format("{0:00}{1}{2:00}", day, CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, month);
            }
		}


        internal static string GetLocalLongMonthDayString(int month, int day)
        {
            // The capitalised genitive month name followed by the day number.
            return string.Format("{0} {1}", GetGenitiveMonthName(month, true), day);
        }


        public static string Translate(object value)
        {
            if (value != null)
            {
                string key = value.ToString();
                // The value's ToString is the resource key. When the lookup gives null or an empty
                // string, the key itself is returned.
                string res = Resources.GetString(key);
                if (res == null || res.Length == 0)
                {
                    res = key;
                }

                return res;
            }
            return null;
        }


        public static string Translate(string value, string postString)
        {
            // The two parts are concatenated into a single key before the lookup.
            return Translate(string.Format("{0}{1}", value, postString));
        }


        /// <summary>
        /// Vertalinu bendra laiko grafiko data.
        /// </summary>
        public static string Translate(PeriodCodes code, DateTime specialDayDate)
        {
            string result;

            // A special day with a real date shows that date in the short date format.
            if (specialDayDate != DateTime.MinValue && code == PeriodCodes.SpecialDay)
            {
                result = specialDayDate.ToShortDateString();
            }
            else
            {
                // Other codes look up "On" + enum name + "s" in the resources.
                result = Resources.GetString(string.Format("On{0}s", code.ToString()));
            }

            // When that lookup returns null, the enum name is shown instead. An empty string is
            // returned as it is.
            if (result != null)
            {
                return result;
            }

            return code.ToString();
        }


		/// <summary>
		///  randam pirmada sekancia data pagal pasirinkta diena
		/// </summary>
		public static bool FindPeriodicDate(DateTime periodStartDate, DateTime periodEndDate, int dayOfWeek, out DateTime periodicDate)
		{
			// dayOfWeek uses 1 = Monday ... 7 = Sunday. The first match from the start date is
			// returned, with both ends inclusive.
			for (DateTime i = periodStartDate; i <= periodEndDate; i = i.AddDays (1))
			 {
				 int i_dayOfWeek = GetDayOfWeekInt(i);
				 if (i_dayOfWeek == dayOfWeek)
				 {
					 periodicDate = i;
					 return true;
				 }
			 }

			// Without a match, the out value is the period end, and the method returns false.
			periodicDate = periodEndDate; // jei tikrai neichitinam tokiu dayOfWeek...
			return false;
		}


        public static bool IsValidIP(string ip, bool emptyIsValid)
        {
            // A null or empty address is accepted or rejected according to emptyIsValid.
            if (ip == null || ip.Length == 0)
                return emptyIsValid;

            // The regex is compiled once and cached in the static field.
            if (ipWithPortRegex == null)
            {
                ipWithPortRegex =
                    new Regex(
                        @"^([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}(:[\d]{1,5})?$");
            }

            bool res = ipWithPortRegex.IsMatch(ip);

            return res;
        }


        public static void SetLanguage(string languageCode)
        {
            // Cached culture data is cleared so that changed regional settings are read again.
            Thread.CurrentThread.CurrentCulture.ClearCachedData();

            if(languageCode == null)
            {
                Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture;
            }
            else
            {
                // The code is matched as a suffix of specific culture names through
                // FindCultureInfo, so "LT" selects a culture ending in "LT". When nothing matches,
                // the UI culture falls back to the formatting culture.
                CultureInfo cultureInfoo = CommonFunctions.FindCultureInfo(languageCode);
                if(cultureInfoo != null)
                {
                    Thread.CurrentThread.CurrentUICulture = cultureInfoo;
                }
                else
                {
                    Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture;
                }
            }
        }


        public static string RemoveBreakPlan(string timeString)
        {
            if(timeString != null && timeString.Length > 0)
            {
                int breakStartInd = timeString.IndexOf('(');
                int breakEndInd = 0;
                // Removes every "(...)" group: "0800-1700:100(1200-1300)" becomes "0800-1700:100".
                // Only round brackets are handled. The loop stops when no '(' is left, when '(' is
                // the last character, or when it has no ')' after it.
                while (breakStartInd > -1 && breakStartInd < timeString.Length - 1 && breakEndInd > -1)
                {
                    breakEndInd = timeString.IndexOf(')', breakStartInd + 1);
                    if (breakEndInd > -1)
                    {
                        timeString = timeString.Remove(breakStartInd, breakEndInd - breakStartInd + 1);
                        breakStartInd = timeString.IndexOf('(');
                    }
                }
            }

            return timeString;
        }


        public static string GetTempDir()
        {
            return Path.GetTempPath();
        }


        public static DateTime AddWorkDays(DateTime date, int dayCount, string countryCode, HolidaysInPeriod holidays)
        {
            // Counting starts from the next day, and weekends and holidays do not count. Friday
            // plus 1 gives Monday when Monday is not a holiday. A count of zero or less returns
            // the date unchanged.
            while (dayCount > 0)
            {
                date = date.AddDays(1);
                if (IsWorkDay(date, countryCode, holidays))
                {
                    dayCount--;
                }
            }

            return date;
        }

        public static int CalculateAge(DateTime birthDate)
        {
            return CalculateAge(birthDate, DateTime.Now);
        }

        public static int CalculateAge(DateTime birthDate, DateTime date)
        {
            int age;

            // One year is subtracted when the birthday has not yet come in the year of date.
            age = date.Year - birthDate.Year;
            if (date.Month < birthDate.Month || (date.Month == birthDate.Month && date.Day < birthDate.Day))
                age--;

            return age;
        }


        public static long GetFileSizeInBytes(string filePath)
        {
            FileInfo info = new FileInfo (filePath);
            // A missing file counts as 0 bytes instead of causing an exception.
            if (!info.Exists)
            {
                return 0;
            }
            return info.Length;
        }


        public static decimal GetFileSizeInKB(string filePath)
        {
            // Bytes divided by 1024 as a decimal, so fractions of a kilobyte are kept.
            return ((decimal) GetFileSizeInBytes(filePath))/1024M;
        }


        public static void ShowFile(string filePath, bool createFile)
        {
            // With createFile set, a missing file is first created empty so that Process.Start has
            // something to open.
            if (createFile && !System.IO.File.Exists(filePath))
            {
                ClearFile(filePath);
            }
            // The path is handed to Process.Start, which opens it with the program the system
            // associates with the file.
            Process.Start(filePath);
        }


        public static void ShowFile(string filePath)
        {
            ShowFile(filePath, true);
        }


        public static void ClearFile(string filePath)
        {
            // Any existing file is deleted and replaced by an empty one.
            if (System.IO.File.Exists(filePath))
            {
                System.IO.File.Delete(filePath);
            }

            StreamWriter writer = System.IO.File.CreateText(filePath);
            // The writer is closed at once, so only the empty file remains.
            writer.Close();
        }


        public static string GetTimeBankString(double tbHours)
        {
            // Example: 1.5 gives "+01:30 " followed by the translation of "TB". A negative value
            // gets its '-' from BuildHoursMinsString, and zero gets no sign.
            return string.Format("{0}{1} {2}", tbHours > 0 ? "+" : string.Empty, BuildHoursMinsString(tbHours), Translate("TB"));
        }


        public static string GetKey(object id1, object id2)
        {
            // Example: 5 and 7 give "5_7"; GetIDFromKey and GetIDsFromKey split such keys at the
            // last '_'.
            return string.Format("{0}_{1}", id1, id2);
        }


        public static string GetKey(object id, object id2, string colName)
        {
            return string.Format("{0}_{1}_{2}", id, id2, colName);
        }


        public static string GetIDFromKey(object key)
        {
            string keyStr = key.ToString();
            // Splitting at the last '_' lets the first part contain underscores. For a three-part
            // key, the first two parts are returned together. A key with no '_' makes Substring
            // throw.
            int index = keyStr.LastIndexOf('_');
            return keyStr.Substring(0, index);
        }


        public static void GetIDsFromKey(object key, out string id1, out string id2)
        {
            string keyStr = key.ToString();
            int index = keyStr.LastIndexOf('_');
            id1 = keyStr.Substring(0, index);
            id2 = keyStr.Substring(index + 1);
        }


        public static void GetIDsFromKey(object key, out int id1, out int id2)
        {
            string keyStr = key.ToString();
            int index = keyStr.LastIndexOf('_');
            id1 = int.Parse(keyStr.Substring(0, index));
            id2 = int.Parse(keyStr.Substring(index + 1));
        }


        public static void GetIDsFromKey(object key, out DateTime id1, out int id2)
        {
            string keyStr = key.ToString();
            int index = keyStr.LastIndexOf('_');
            // The date part is written by string.Format and read by DateTime.Parse, both using the
            // current culture, so the key must be parsed under the same culture it was built with.
            id1 = DateTime.Parse(keyStr.Substring(0, index));
            id2 = int.Parse(keyStr.Substring(index + 1));
        }


        public static string StringReplaceIgnoreCasing(string fullString, string findString, string replaceString)
        {
            if(fullString != null && fullString.Length > 0 && !string.IsNullOrEmpty(findString))
            {
                // Matching ignores case under the invariant culture. A null replacement is treated
                // as an empty string.
                int ind = fullString.IndexOf(findString, StringComparison.InvariantCultureIgnoreCase);
                while(ind >= 0)
                {
                    fullString = fullString.Remove(ind, findString.Length).Insert(ind, replaceString ?? string.Empty);
                    // The search resumes after the inserted text, so a replacement that contains
                    // the search text is not replaced again: "aXa" with "x" replaced by "xx" gives
                    // "axxa".
                    ind = fullString.IndexOf(findString, ind + (replaceString ?? string.Empty).Length, StringComparison.InvariantCultureIgnoreCase);
                }
            }

            return fullString;
        }


        /// <summary>
        /// Returns computer name, taken from DNS
        /// </summary>
        /// <returns></returns>
        public static string GetComputerName()
        {
            return Dns.GetHostName();
        }


        /// <summary>
        /// Returns computer IP addresses in "|" Separated string
        /// </summary>
        /// <returns></returns>
        public static string GetComputerIPString(bool ignoreV6)
        {
            // Resolves the host's own name and joins its addresses with '|'.
            IPAddress[] ipAddresses = Dns.GetHostAddresses(CommonFunctions.GetComputerName());
            StringBuilder ipAddressString = new StringBuilder();
            foreach (IPAddress ip in ipAddresses)
            {
                // With ignoreV6 set, IPv6 addresses are skipped.
                if (!ignoreV6 || ip.AddressFamily != AddressFamily.InterNetworkV6)
                {
                    if (ipAddressString.Length > 0)
                    {
                        ipAddressString.Append("|");
                    }

                    ipAddressString.Append(ip.ToString());
                }
            }
            return ipAddressString.ToString();
        }


        public static bool FilterMatch(string name, string filter)
        {
            filter = filter.Trim();

            // A filter wrapped in double quotes must appear as one phrase. Otherwise every word
            // must appear somewhere in the name. Both tests ignore case.
            if (filter.StartsWith("\"") && filter.EndsWith("\""))
            {
                filter = filter.Replace("\"", string.Empty);
                if (name.IndexOf(filter, 0, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    return true;
                }
                // The phrase test is retried with national letters folded in both name and filter,
                // so "ž" in either matches "z" in the other.
                string noNatName = CommonFunctions.NoNationalChars(name);
                string noNatFilter = CommonFunctions.NoNationalChars(filter);
                if (noNatName.IndexOf(noNatFilter, 0, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    return true;
                }
            }
            else
            {
                // Stray quotes are removed before the word test.
                filter = filter.Replace("\"", string.Empty);
                if(filterWordsMatch(name, filter))
                {
                    return true;
                }

                string noNatName = CommonFunctions.NoNationalChars(name);
                string noNatFilter = CommonFunctions.NoNationalChars(filter);
                if(filterWordsMatch(noNatName, noNatFilter))
                {
                    return true;
                }
            }

            return false;
        }


        private static bool filterWordsMatch(string name, string filter)
        {
            // Words are separated by '*' or spaces. A filter with no words matches every name.
            string[] filterWords = filter.Split(new char[] { '*', ' ' }, StringSplitOptions.RemoveEmptyEntries);

            foreach (string filterWord in filterWords)
            {
                if (name.IndexOf(filterWord, 0, StringComparison.InvariantCultureIgnoreCase) < 0)
                {
                    return false;
                }
            }

            return true;
        }


        public static string AddEncryptionToConnStr(string loginConnStr)
        {
            SqlConnectionStringBuilder sb = new SqlConnectionStringBuilder(loginConnStr);

            // Turns on encryption and certificate validation while keeping every other setting of
            // the given string.
            sb.Encrypt = true;
            sb.TrustServerCertificate = false;

            return sb.ToString();
        }


        public static string BuildConnString(string serverName)
        {
            return BuildConnString(serverName, null, null);
        }


        public static string BuildConnString(string serverName, string userName, string password)
        {
            return BuildConnString(serverName, null, userName, password);
        }


        /// <summary>
        /// Without a user name, Windows integrated security is used and the password is ignored.
        /// </summary>
        public static string BuildConnString(string serverName, string databaseName, string userName, string password)
        {
            SqlConnectionStringBuilder scsb = new SqlConnectionStringBuilder();

            scsb.DataSource = serverName;

            if(userName == null || userName.Length == 0)
            {
                scsb.IntegratedSecurity = true;
            }
            else
            {
                scsb.UserID = userName;
                scsb.Password = password;
            }

            // No initial catalog is set when databaseName is null, leaving the server's default
            // database.
            if(databaseName != null)
            {
                scsb.InitialCatalog = databaseName;
            }

            // Every string built here asks for an encrypted connection with the server certificate
            // validated.
            scsb.Encrypt = true;
            scsb.TrustServerCertificate = false;

            return scsb.ConnectionString;
        }


        public static SqlServerVersion GetSQLServerVersion(string serverName, string userName, string password)
        {
            string connString = BuildConnString(serverName, userName, password);
            return GetSQLServerVersion(connString);
        }


        public static SqlServerVersion GetSQLServerVersion(string connString)
        {
            SqlServerVersion version;
            SqlConnection conn = new SqlConnection(connString);
            // The connection is closed in the finally block even when the query throws.
            try
            {
                conn.Open();
                version = GetSQLServerVersion(conn);
            }
            finally
            {
                conn.Close();
            }

            return version;
        }


        public static SqlServerVersion GetSQLServerVersion(SqlConnection connection)
        {
            SqlServerVersion version;
            SqlCommand comm = new SqlCommand("SELECT @@VERSION", connection);

            // The server's version text comes back as one string from the @@VERSION query.
            string commRes = (string) comm.ExecuteScalar();

            // The checks run in order, and the first phrase found in the version text decides;
            // anything unmatched gives Other.
            if(commRes.IndexOf("SQL Server 2005", StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                version = SqlServerVersion.SQL_2005;
            }
            else if(commRes.IndexOf("SQL Server 2008", StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                version = SqlServerVersion.SQL_2008;
            }
            else if(commRes.IndexOf("SQL Azure", StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                version = SqlServerVersion.SQL_Azure;
            }
            else
            {
                version = SqlServerVersion.Other;
            }

            return version;
        }


        public static string RemoveNotSupportedSQLAzureFeatures(string sqlText)
        {
            // Each fragment must match exactly, including the double spaces.
            sqlText = sqlText.Replace("PAD_INDEX  = OFF, ", string.Empty);
            // The "TEXTIMAGE_ON [PRIMARY]" fragment must go before "ON [PRIMARY]". Reversing the
            // two lines would leave a stray "TEXTIMAGE_" behind.
            sqlText = sqlText.Replace("TEXTIMAGE_ON [PRIMARY]", string.Empty);
            sqlText = sqlText.Replace("ON [PRIMARY]", string.Empty);
            sqlText = sqlText.Replace("ALLOW_ROW_LOCKS  = ON, ", string.Empty);
            sqlText = sqlText.Replace(", ALLOW_PAGE_LOCKS  = ON", string.Empty);
            sqlText = sqlText.Replace("SORT_IN_TEMPDB = OFF, ", string.Empty);

            return sqlText;
        }


        public static bool IsWindowsXPSystem()
        {
            OperatingSystem os = Environment.OSVersion;

            // Each check compares the Win32NT platform and the major and minor version against one
            // fixed pair: 5.1 here, 5.2 and 6.1 in the next methods, and 6.0 in
            // IsWindowsVistaSystem.
            return os.Platform == PlatformID.Win32NT &&
                os.Version.Major == 5 && os.Version.Minor == 1;
        }


        public static bool IsWindows2003System()
        {
            OperatingSystem os = Environment.OSVersion;

            return os.Platform == PlatformID.Win32NT &&
                os.Version.Major == 5 && os.Version.Minor == 2;
        }


        public static bool IsWindows2008System()
        {
            OperatingSystem os = Environment.OSVersion;

            return os.Platform == PlatformID.Win32NT &&
                os.Version.Major == 6 && os.Version.Minor == 1;
        }


        public static bool IsWindows7System()
        {
            // Uses the same 6.1 check as IsWindows2008System.
            return IsWindows2008System();
        }


        public static bool IsWindowsVistaSystem()
        {
            OperatingSystem os = Environment.OSVersion;

            return os.Platform == PlatformID.Win32NT &&
                os.Version.Major == 6 && os.Version.Minor == 0;
        }


        public static string ToLongDateStringWithDayOfWeek(DateTime date)
        {
            string format = CultureInfo.CurrentUICulture.DateTimeFormat.LongDatePattern;
            // When the long date pattern has no day-name token, a full day name and a comma are
            // put in front. The pattern comes from the UI culture, while ToString formats with the
            // current culture.
            if (!format.Contains("ddd"))
            {
                format = string.Format("dddd, {0}", format);
            }
            return date.ToString(format);
        }

        /// <summary>
        /// Builds comma-separated list of values from input string array
        /// </summary>
        /// <param name="fields"></param>
        /// <returns></returns>
        public static string BuildCommaSepList(IEnumerable fields)
        {
            // Values are joined with bare commas and no quoting or escaping. A null value adds
            // nothing but still gets its separator.
            StringBuilder res = new StringBuilder();
            foreach (object field in fields)
            {
                if(res.Length > 0)
                {
                    res.Append(",");
                }

                res.Append(field);
            }

            return res.ToString();
        }


        /// <summary>
        /// Builds comma-separated list of values found in fieldName column of field rows
        /// </summary>
        /// <param name="rows"></param>
        /// <returns></returns>
        public static string BuildCommaSepList(DataRow[] rows, string fieldName)
        {
            StringBuilder res = new StringBuilder();
            foreach (DataRow row in rows)
            {
                // DBNull cells are skipped, so they leave no empty slot in the list.
                if (row[fieldName] != DBNull.Value)
                {
                    if (res.Length > 0)
                    {
                        res.Append(",");
                    }

                    res.Append(row[fieldName].ToString());
                }
            }

            return res.ToString();
        }


        public static IList<string> ParseCommaSepList(string csString)
        {
            // Empty entries are dropped and spaces are kept: "a,,b" gives ["a", "b"]. The result
            // is a fixed-size array, so Add or Remove on it throws.
            string[] res = csString.Split(new string[] {","}, StringSplitOptions.RemoveEmptyEntries);

            return res;
        }
        #endregion

        #region Fields
        /// <summary>
        /// Filled on first use by IsValidIP and reused afterwards.
        /// </summary>
        private static Regex ipWithPortRegex;
        /// <summary>
        /// Filled on first use by getNationalChars and shared by NoNationalChars and
        /// ContainsNationalChars.
        /// </summary>
        private static IDictionary<char, char[]> nationalChars;
        #endregion
	}
}
