/*
 * Parses comma-separated time periods into TimeString objects, tracks a validity flag and a minus
 * flag, and derives totals such as length, break length and earliest start and latest end. Parsing
 * happens in split, where commas inside round or square brackets do not separate periods, so
 * per-period break lists stay attached to their period. The four derived totals are cached lazily
 * with TimeSpan.MinValue as the "not computed" marker, and methods that replace or trim the list
 * call resetCalculatedValues. Most combining operations (Join, Clone, RemoveIntersections, Adjust)
 * round-trip through the string form and reparse, so results hold fresh TimeString objects.
 */
using System;
using System.Text;
using System.Collections;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common {
	/// <summary>
	/// Handles timestrings eg "11:00-12:00, 12:30-14:00, (18:00-18:15)" . Each timestring (11:00-12:00) will be converted as TimeString instances,
	/// ie. this class can handle timestring collections which provide also break time information in the last parenthesis.
	/// </summary>
	public class TimeStringCol : ICloneable	{
		/// <summary>
		/// split strips this prefix and sets the minus flag, ToString(true) writes it back in
		/// front, and ContainsMinusTime tests for it.
		/// </summary>
		public const string MINUS_TS_SIGN = "(-)"; // used to express negative timestring collections such as reg case.

		/// <summary>
		/// True only when every parsed period reported IsValid; a minus prefix with nothing after
		/// it also makes it false.
		/// </summary>
		private bool valid;
		private bool minus;
		/// <summary>
		/// This and the next three caches hold TimeSpan.MinValue until first read;
		/// resetCalculatedValues puts that marker back.
		/// </summary>
		private TimeSpan length = TimeSpan.MinValue;
		private TimeSpan breakLength = TimeSpan.MinValue;
		private TimeSpan minStartTime = TimeSpan.MinValue;
		private TimeSpan maxEndTime = TimeSpan.MinValue;
		/// <summary>
		/// Kept in parse or insertion order; output methods sort a copy through getSortedArray
		/// instead of this list.
		/// </summary>
		private IList<TimeString> timeStrings;

		/// <summary>
		/// If true, empty TimeStrings will also be accepted. Otherwise will be ignored (not put in timeStrings list)
		/// </summary>
		private bool allowEmptyTS = true;

		/// <summary>
		/// Returns the live list, so changes made through it bypass the cached totals.
		/// </summary>
		public IList<TimeString> TimeStrings {
			get {return timeStrings;}
		}


		public bool IsValid {
			get {return valid;}
		}


		public bool IsMinusTime {
			get {return minus;}
			// Changing the flag does not clear the cached Length, so the sign is fixed once Length
			// has been read.
			set {minus = value;}
		}


		/// <summary>
		/// Adds the two totals; with the minus flag Length is negated but BreakLength is not, so
		/// Length -1:30 and breaks 0:30 give -1:00.
		/// </summary>
		public TimeSpan NoBreakLength {
			get {
				return this.Length + this.BreakLength;
			}
		}


		/// <summary>
		/// Computed once through getLength and cached until resetCalculatedValues runs.
		/// </summary>
		public TimeSpan Length {
			get {
				if (length == TimeSpan.MinValue)
					length = getLength(timeStrings);
				return length;
			}
		}


		public TimeSpan BreakLength {
			get {
				if (breakLength == TimeSpan.MinValue) {
					breakLength = getBreakLength(timeStrings);
				}
				return breakLength;
			}
		}


		/// <summary>
		/// For an empty list this is TimeSpan.MaxValue, since getMinStartTime starts from that
		/// value.
		/// </summary>
		public TimeSpan MinStartTime {
			get {
				if (minStartTime == TimeSpan.MinValue)
					minStartTime = getMinStartTime(timeStrings);
				return minStartTime;
			}
		}

		/// <summary>
		/// For an empty list getMaxEndTime returns MinValue, which equals the cache marker, so it
		/// is recomputed on every read.
		/// </summary>
		public TimeSpan MaxEndTime {
			get {
				if (maxEndTime == TimeSpan.MinValue)
					maxEndTime = getMaxEndTime(timeStrings);
				return maxEndTime;
			}
		}


		private TimeSpan getMinStartTime(IList<TimeString> timeStrings) {
			TimeSpan minStartTime = TimeSpan.MaxValue;
			foreach(TimeString ts in timeStrings) {
				if (ts.StartTime < minStartTime)
					minStartTime = ts.StartTime;
			}
			return minStartTime;
		}


		private TimeSpan getMaxEndTime(IList<TimeString> timeStrings) {
			TimeSpan maxEndTime = TimeSpan.MinValue;
			foreach(TimeString ts in timeStrings) {
				if (ts.EndTime > maxEndTime)
					maxEndTime = ts.EndTime;
			}
			return maxEndTime;
		}


		/// <summary>
		/// Sums per-period BreakTime with no sign handling, unlike getLength.
		/// </summary>
		private TimeSpan getBreakLength(IList<TimeString>timeStrings) {
			TimeSpan retVal = TimeSpan.Zero;
			foreach(TimeString ts in timeStrings) {
				retVal += ts.BreakTime;
			}
			return retVal;
		}


		/// <summary>
		/// Sums period lengths and negates the total when IsMinusTime is set.
		/// </summary>
		private TimeSpan getLength(IList<TimeString> timeStrings) {
			TimeSpan retVal = TimeSpan.Zero;
			foreach(TimeString ts in timeStrings) {
				retVal += ts.Length;
			}
			if (IsMinusTime)
				return -retVal;
			return retVal;
		}


		/// <summary>
		/// Splits on top-level commas, e.g. "(-) 08:00-10:00, 12:00-13:00(12:15-12:30)" gives minus
		/// true and two periods. Bracket state is a flag, not a depth count, so any closing bracket
		/// ends bracket mode.
		/// </summary>
		private void split(string allTimeStrings, bool withBreaks) {
			// Null is treated as empty, which yields a valid, empty, non-minus collection.
			if (allTimeStrings == null)
				allTimeStrings = string.Empty;

			valid = true;
			minus = false;

			// The prefix is removed before the loop, so its own parenthesis never switches on
			// bracket mode.
			if (allTimeStrings.StartsWith(MINUS_TS_SIGN)) {
				minus = true;
				if (allTimeStrings.Length > MINUS_TS_SIGN.Length)
					allTimeStrings = allTimeStrings.Substring(MINUS_TS_SIGN.Length).Trim();
				else
					allTimeStrings = string.Empty;
				valid = allTimeStrings.Length > 0;
			}

			int searchedFrom = 0;

			timeStrings = new List<TimeString>();
			bool inBrackets = false;
			for (int iChar = 0; iChar < allTimeStrings.Length; iChar++) {
				char aChar = allTimeStrings[iChar];

				if (aChar == '(' || aChar == '[') {
					inBrackets = true;
				}
				else if (aChar == ')' || aChar == ']') { 
					inBrackets = false;
				}
				else {
					// Empty pieces such as those between ", ," are skipped and do not affect
					// validity, but searchedFrom still moves past the comma.
					if (aChar == ',' && ! inBrackets) {
						// create new TimeString
						string timeString = allTimeStrings.Substring(searchedFrom, iChar - searchedFrom).Trim();
						if (timeString.Length > 0) {
							TimeString ts = new TimeString(timeString, false, withBreaks);
							valid &= ts.IsValid;
							if (allowEmptyTS || ts.Length > TimeSpan.Zero) {
								timeStrings.Add(ts);
							}
						}
						searchedFrom = iChar + 1;
					}
				}
			}

			// The loop only emits a piece when it meets a comma, so the text after the last comma
			// is handled here.
			if (searchedFrom < allTimeStrings.Length) {
				string timeString = allTimeStrings.Substring(searchedFrom).Trim();
				if (timeString.Length > 0) {
					TimeString ts = new TimeString(timeString, false, withBreaks);
					valid &= ts.IsValid;
					if (allowEmptyTS || ts.Length > TimeSpan.Zero) {
						timeStrings.Add(ts);
					}
				}
			}		
		}
		/// <summary>
		/// Constructor working with string time sheet time strings, ie. each start end time contains a break time string also. 
		/// Eg "12:00-13:00(12:30-13:30)"
		/// </summary>
		/// <param name="allTimeStrings"></param>
		public TimeStringCol(string allTimeStrings, bool withBreaks) {
			split(allTimeStrings, withBreaks);
		}

		public TimeStringCol(string allTimeStrings) : this(allTimeStrings, true) {
		}

		/// <summary>
		/// split resets minus to false, so the requested flag has to be assigned after it runs.
		/// </summary>
		public TimeStringCol(bool minus, string allTimeStrings) : this (allTimeStrings, true) {
			this.minus = minus;
		}

		/// <summary>
		/// Wraps the given list by reference without parsing, sets valid to true whatever the
		/// entries report, and leaves minus false.
		/// </summary>
		public TimeStringCol(IList<TimeString> timeStrings) {
			this.timeStrings = timeStrings;
			valid = true;
		}

		/// <summary>
		/// Joins the entries with ", " and reparses them, so each entry may itself hold several
		/// periods or bracketed breaks; an empty list gives a valid empty collection.
		/// </summary>
		public static TimeStringCol FromTimeStringList(IList<string> timeStrings) {
			StringBuilder sb = new StringBuilder();
			foreach(string ts in timeStrings) {
				if (sb.Length > 0)
					sb.Append(", ");
				sb.Append(ts);
			}
			return new TimeStringCol(sb.ToString());
		}


		/// <summary>
		/// Merges overlapping periods through their string form and then reparses them; an invalid
		/// collection is left unchanged.
		/// </summary>
		internal void RemoveIntersections() {
			if (valid) {
				IList<string> res = CommonFunctions.RemoveTimeIntersections(ToTimeStringList(false));
				updateTimeStringList(res);
			}
		}


		/// <summary>
		/// Clips the periods to startTime..endTime through CommonFunctions; TimesIntersect and
		/// CutPart rely on this to trim clones.
		/// </summary>
		internal void Adjust(TimeSpan startTime, TimeSpan endTime) {
			if (valid) {
				IList<string> adjusted = CommonFunctions.GetTimeStringsInPeriod(ToTimeStringList(false), startTime, endTime);
				updateTimeStringList(adjusted);
			}
		}


		/// <summary>
		/// Rebuilds the list from strings with the two-argument TimeString constructor, recomputes
		/// valid, keeps minus, and clears the caches.
		/// </summary>
		private void updateTimeStringList(IList<string> timeStringStrArr) {
			timeStrings = new List<TimeString>();
			valid = true;
			TimeString ts;
			foreach(string tsStr in timeStringStrArr) {
				ts = new TimeString(tsStr, true);
				valid &= ts.IsValid;
				if (allowEmptyTS || ts.Length > TimeSpan.Zero) {
					timeStrings.Add(ts);
				}
			}
			resetCalculatedValues();
		}


		private void resetCalculatedValues() {
			length = TimeSpan.MinValue;
			breakLength = TimeSpan.MinValue;
			minStartTime = TimeSpan.MinValue;
			maxEndTime = TimeSpan.MinValue;
		}

		public override string ToString() {
			return ToString(false);
		}
		
		/// <summary>
		/// Output is sorted and joined with ", "; the prefix is added only when requested, the text
		/// is non-empty and the minus flag is set, e.g. "(-) 08:00-10:00".
		/// </summary>
		public string ToString(bool withMinusSign) {
			StringBuilder sb = new StringBuilder();
			TimeString[] sortedArr = getSortedArray();
			foreach(TimeString ts in sortedArr) {
				if (sb.Length > 0)
					sb.Append(", ");
				sb.Append(ts.ToString());
			}

			if (withMinusSign && sb.Length > 0 && IsMinusTime)
				return string.Format("{0} {1}", MINUS_TS_SIGN, sb);

			return sb.ToString();
		}


		/// <summary>
		/// Sorts a copy that shares the TimeString objects, so the stored order stays unchanged
		/// while Shorten can still remove from the real list.
		/// </summary>
		private TimeString[] getSortedArray() {
			TimeString[] sortedArr = new TimeString[timeStrings.Count];
			timeStrings.CopyTo(sortedArr, 0);
			Array.Sort(sortedArr);	
			return sortedArr;	
		}


		/// <summary>
		/// Zero time strings short-circuit to an empty result. Other input is parsed, its overlaps
		/// are merged, and it is returned as sorted text without the minus prefix; the text is
		/// produced even when the result is false.
		/// </summary>
		public static bool ValidateTimeString(string timeString, out string validTimeString) {

			if (CommonFunctions.IsZeroTimeString(timeString)) {
				validTimeString = string.Empty;
				return true;
			}

			TimeStringCol tschk = new TimeStringCol(timeString);
			tschk.RemoveIntersections();
			
			validTimeString = tschk.ToString();
			return tschk.IsValid;
		}


		/// <summary>
		/// DBNull counts as zero minutes; any other non-string object fails the cast.
		/// </summary>
		public static int CountMinutes(object timeString) {
			if (timeString is DBNull)
				return 0;

			return CountMinutes((string)timeString);
		}


		/// <summary>
		/// The int cast truncates toward zero, so 90.5 minutes gives 90 and a minus collection's
		/// -90.5 gives -90.
		/// </summary>
		public static int CountMinutes(string timeString) {
			return (int)CalculateTime(timeString).TotalMinutes;
		}


		public static double CountHours(IList<string> timeStrings) {
			return CalculateTime(timeStrings).TotalHours;
		}


		/// <summary>
		/// Invalid input gives zero rather than an exception, and a minus collection gives a
		/// negative span.
		/// </summary>
		public static TimeSpan CalculateTime(string timeString) {
			if (CommonFunctions.IsZeroTimeString(timeString))
				return TimeSpan.Zero;

			TimeStringCol ts = new TimeStringCol(timeString);
			if (ts.IsValid)
				return ts.Length;

			return TimeSpan.Zero;
		}


		public static TimeSpan CalculateTime(IList<string> timeStrings) {
			if (timeStrings != null) {
				TimeStringCol tsCol = TimeStringCol.FromTimeStringList(timeStrings);
				if (tsCol.IsValid)
					return tsCol.Length;
			}
			return TimeSpan.Zero;
        }


		/// <summary>
		/// For every pair of overlapping periods, builds one string from the overlap window, the
		/// breaks of both periods joined and clipped to that window, and their total length. When
		/// neither period has breaks, Join returns null and the break part stays empty with length
		/// zero.
		/// </summary>
		public static bool TimesIntersect(TimeStringCol time1, TimeStringCol time2, out IList<string> intTimes) {
			intTimes = new List<string>();
			
			bool anyIntersect = false;

			TimeSpan st1, et1;
			TimeStringCol breaks;
			string comp;
			// foreach works here because the class exposes a public GetEnumerator, even though it
			// does not implement IEnumerable.
			foreach(TimeString ts1 in time1) {
				foreach(TimeString ts2 in time2) {
					if (CommonFunctions.TimePeriodsOverlap(ts1.StartTime, ts1.EndTime, ts2.StartTime, ts2.EndTime, out st1, out et1)) {
						
						breaks = TimeStringCol.Join(ts1.Breaks, ts2.Breaks);
						comp = null;
						TimeSpan length = TimeSpan.Zero;
						if (breaks != null) {
							breaks.Adjust(st1, et1);
							comp = breaks.ToString();
							length = breaks.Length;
						}

						string intTime = CommonFunctions.BuildTimeString(st1, et1, length, comp);
						intTimes.Add(intTime);
						anyIntersect = true;
					}
				}
			}
			return anyIntersect;
		}


		public IEnumerator<TimeString> GetEnumerator() {
			return timeStrings.GetEnumerator();
		}

	
		public static TimeStringCol Join(TimeStringCol time, IList<string> periodTimeStrings) {
			return TimeStringCol.Join(time, TimeStringCol.FromTimeStringList(periodTimeStrings));
		}


		public static TimeStringCol Join(TimeStringCol time1, TimeStringCol time2) {
			return Join(time1, time2, true);
		}


		/// <summary>
		/// When one side is null the other instance itself is returned, not a copy. Otherwise both
		/// are joined through ToString(), so the minus flags of the inputs are not carried over.
		/// </summary>
		public static TimeStringCol Join(TimeStringCol time1, TimeStringCol time2, bool removeIntersections) {
			if (time1 == null)
				return time2;

			if (time2 == null)
				return time1;

			return Join(time1.ToString(), time2.ToString(), removeIntersections);
		}


		public static TimeStringCol Join(string time1, string time2) {
			return Join(time1, time2, true);
		}

		/// <summary>
		/// When one side is empty the other is only parsed and its overlaps are not merged;
		/// otherwise the two are concatenated with ", ", parsed, and merged if requested.
		/// </summary>
		public static TimeStringCol Join(string time1, string time2, bool removeIntersections) {
			if (time1 == null || time1.Length == 0)
				return new TimeStringCol(time2);

			if (time2 == null || time2.Length == 0)
				return new TimeStringCol(time1);

			string timeSt = string.Format("{0}, {1}", time1, time2);
			TimeStringCol merged = new TimeStringCol(timeSt);
			if (removeIntersections) {
				merged.RemoveIntersections();
			}
			return merged;
		}


		public TimeStringCol Join(TimeStringCol time2) {
			return TimeStringCol.Join(this, time2, true);
		}


		public TimeStringCol Join(TimeStringCol time2, bool removeIntersections) {
			return TimeStringCol.Join(this, time2, removeIntersections);
		}


		public TimeStringCol Join(IList<string> periodTimeStrings) {
			return Join(periodTimeStrings, true);
		}


		public TimeStringCol Join(IList<string> periodTimeStrings, bool removeIntersections) {
			return TimeStringCol.Join(this, TimeStringCol.FromTimeStringList(periodTimeStrings), removeIntersections);
		}


		/// <summary>
		/// Collects GetAllBreaks output only from periods with positive BreakTime, concatenates it
		/// and parses it as a new collection; a null adjustmentBreaks comes from the parameterless
		/// overload.
		/// </summary>
		public TimeStringCol GetBreaks(TimeStringCol adjustmentBreaks) {
			StringBuilder sb = new StringBuilder();
			TimeStringCol breaks;
			foreach(TimeString ts in timeStrings) {
				if (ts.BreakTime > TimeSpan.Zero) {
					if (sb.Length > 0)
						sb.Append(", ");

					breaks = ts.GetAllBreaks(adjustmentBreaks);
					sb.Append(breaks.ToString());
				}
			}

			return new TimeStringCol(sb.ToString());
		}


		public void InsertAutoBreaks(TimeStringCol adjustmentBreaks) {
			foreach(TimeString ts in timeStrings) {
				ts.InsertAutoBreaks(adjustmentBreaks);
			}
		}


		/// <summary>
		/// The first period that spans all of the breaks and is longer than their total wins at
		/// once. Otherwise the first period longer than that total is used. With periods
		/// 08:00-09:00 and 10:00-14:00 and a break 12:00-12:30, the first period becomes the
		/// fallback and the second then wins.
		/// </summary>
		public void InsertBreaks(TimeStringCol breaks) {
			TimeString insertInTo = null;
			foreach(TimeString ts in timeStrings) {
				if (ts.StartTime <= breaks.MinStartTime && ts.EndTime >= breaks.MaxEndTime && ts.Length > breaks.Length) {
					insertInTo = ts;
					break;
				}
				if (insertInTo == null && ts.Length > breaks.Length) {
					insertInTo = ts;
				}
			}

			// When no period is longer than the breaks the first period in list order is used; an
			// empty list inserts nothing.
			if (insertInTo == null && timeStrings.Count > 0)
				insertInTo = timeStrings[0];

			if (insertInTo != null)
				insertInTo.InsertBreaks(breaks);
		}


		public void InsertAppendBreaks(TimeStringCol breaks) {
			foreach(TimeString ts in timeStrings) {
				ts.InsertAppendBreaks(breaks);
			}
		}

		public void CutFromBreaks(TimeStringCol timeToCut) {
			foreach(TimeString ts in timeStrings) {
				ts.CutFromBreaks(timeToCut);
			}
		}


		public TimeStringCol GetBreaks() {
			return this.GetBreaks(null);
		}


		/// <summary>
		/// Produces the working time with breaks cut out by walking each period's sorted breaks
		/// with a cursor. Each gap before a break is emitted, and the cursor then jumps to that
		/// break's end, so 08:00-16:00 with a break 12:00-12:30 yields two pieces around the break.
		/// The minus flag is kept.
		/// </summary>
		public TimeStringCol CutBreaks(TimeStringCol adjustmentBreaks) {
			StringBuilder sb = new StringBuilder();
			TimeSpan startTime;
			TimeStringCol breaks;
			foreach(TimeString ts in timeStrings) {
				startTime = ts.StartTime;
				breaks = ts.GetAllBreaks(adjustmentBreaks);
				if (breaks != null) {
					TimeString[] tsArr = breaks.getSortedArray();
					foreach(TimeString ts2 in tsArr) {
						if (startTime < ts2.StartTime) {
							if (sb.Length > 0)
								sb.Append(", ");

							sb.Append(CommonFunctions.BuildTimeString(startTime, ts2.StartTime, TimeSpan.Zero));
						}
						startTime = ts2.EndTime;
					}
				}
				// Emits the tail between the last break end (or the period start when there are no
				// breaks) and the period end.
				if (startTime < ts.EndTime) {
					if (sb.Length > 0)
						sb.Append(", ");
					sb.Append(CommonFunctions.BuildTimeString(startTime, ts.EndTime, TimeSpan.Zero));
				}
			}
			return new TimeStringCol(this.minus, sb.ToString());
		}


		public TimeStringCol CutBreaks() {
			return this.CutBreaks(null);
		}


		/// <summary>
		/// Built from text, so the copy shares no TimeString objects with the source and its
		/// IsMinusTime is false.
		/// </summary>
		public object Clone() {
			return new TimeStringCol(ToString());
		}


		public TimeStringCol GetClone() {
			return (TimeStringCol)this.Clone();
        }

		public IList<string> ToTimeStringList(bool sort) {
			if (sort) {
				TimeString[] sortedArr = getSortedArray();
				IList<string> res = new List<string>();
				foreach(TimeString ts in sortedArr) {
					res.Add(ts.ToString());
				}
				return res;
			}
			IList<string> noSort = new List<string>();
			foreach(TimeString ts in timeStrings) {
				noSort.Add(ts.ToString());
			}
			return noSort;
		}

		
		/// <summary>
		/// Cuts the given periods out of each of this collection's periods. After each period, the
		/// part of the cut list that overlapped it is removed, so the next period is cut only by
		/// what remains. The result keeps the minus flag.
		/// </summary>
		public TimeStringCol CutTimeStrings(IList<string> periodTimeStrings) {
			StringBuilder sb = new StringBuilder();

			IList<string> thisTimeStrings = this.ToTimeStringList(false);

			IList<string> newTimeStrings;
			TimeStringCol newTs, thisTs;
			foreach(string thisPeriod in thisTimeStrings) {
				newTimeStrings = CommonFunctions.CutTimeStrings(thisPeriod, periodTimeStrings);
				foreach(string newPeriod in newTimeStrings) {
					if (sb.Length > 0)
						sb.Append(", ");
					sb.Append(newPeriod);
				}

				// remove intersections between periodTimeStrings and thisPeriod
				newTs = TimeStringCol.FromTimeStringList(periodTimeStrings);
				thisTs = new TimeStringCol(thisPeriod);
				TimeStringCol.RemoveIntersections(ref newTs, ref thisTs);
				// Reassigns the local parameter only; the caller's list is not modified.
				periodTimeStrings = newTs.ToTimeStringList(false);
			}

			return new TimeStringCol(minus, sb.ToString());
		}


		public TimeStringCol CutTimeStrings(TimeStringCol timeStringCol2) {
			if (timeStringCol2 != null)
				return CutTimeStrings(timeStringCol2.ToTimeStringList(false));
			
			return this.GetClone();
		}


		public TimeStringCol CutTimeStrings(TimeString periodTimeString) {
			IList<string> periodTimeStrings = new List<string>();
			periodTimeStrings.Add(periodTimeString.ToString());
			return this.CutTimeStrings(periodTimeStrings);
        }


		/// <summary>
		/// Removes time from the latest periods backwards: a period longer than the remainder is
		/// shortened by it, otherwise it is removed and its length subtracted. With 08:00-10:00 and
		/// 11:00-11:30 and 0:45 to remove, the later period goes and the earlier one loses 0:15. An
		/// exact length match removes the period.
		/// </summary>
		public void Shorten(TimeSpan timeToShorten) {
			TimeString[] sortedArr = getSortedArray();
			if (sortedArr.Length > 0) {
				for(int ctr = sortedArr.Length-1; timeToShorten > TimeSpan.Zero && ctr >= 0; ctr--) {
					TimeString ts = sortedArr[ctr];
					if (ts.Length > timeToShorten) {
						ts.Shorten(timeToShorten);
						timeToShorten = TimeSpan.Zero;
					}
					else {
						timeStrings.Remove(ts);
						timeToShorten = timeToShorten - ts.Length;
					}
				}
				resetCalculatedValues();
			}
		}


		/// <summary>
		/// The shift is computed once from the earliest period and applied to every period, so
		/// their spacing is preserved.
		/// </summary>
		internal void MoveBack(TimeSpan timeToMove, TimeSpan startTime) {
			TimeString[] sortedArr = getSortedArray();
			TimeSpan tsMove = TimeSpan.Zero;
			for(int ctr = 0; ctr < sortedArr.Length; ctr++) {
				TimeString ts = sortedArr[ctr];
				
				// do not move back earlier than startTime
				if (ctr == 0) {
					// E.g. earliest start 09:00, timeToMove 2:00 and startTime 08:00 give a shift
					// of 1:00.
					tsMove = ts.StartTime - CommonFunctions.TimeSpanMax(ts.StartTime-timeToMove, startTime);
				}

				ts.MoveBack(tsMove);
			}
			resetCalculatedValues();
		}


		/// <summary>
		/// The lists are taken from the input collections by reference, so removals also show in
		/// the original objects. The refs are then replaced by new collections with minus false and
		/// the caches cleared, and the overlapping parts are returned.
		/// </summary>
		public static TimeStringCol RemoveIntersections(ref TimeStringCol timeStrings1, ref TimeStringCol timeStrings2) {
			IList<TimeString> ts1 = timeStrings1.TimeStrings;
			IList<TimeString> ts2 = timeStrings2.TimeStrings;
			IList<TimeString> intTs = RemoveIntersections(ref ts1, ref ts2);
			timeStrings1 = new TimeStringCol(ts1);
			timeStrings2 = new TimeStringCol(ts2);
			return new TimeStringCol(intTs);
		}


		/// <summary>
		/// Finds the first pair with negative DistanceTo, removes both periods, and lets EatExact
		/// put back the remainders and report the intersection. The scan starts again after each
		/// change because changing a list inside its foreach would throw. It ends when no pair
		/// overlaps.
		/// </summary>
		public static IList<TimeString> RemoveIntersections(ref IList<TimeString> timeStrings1, ref IList<TimeString> timeStrings2) {
			IList<TimeString> intTs = new List<TimeString>();
			bool found = true;
			while (found) {
				TimeString eat = null;
				TimeString eat2 = null;
				TimeSpan distance;
				
				foreach(TimeString ts1 in timeStrings1) {
					foreach(TimeString ts2 in timeStrings2) {
						distance = ts1.DistanceTo(ts2);
						if (distance < TimeSpan.Zero) {
							eat2 = ts2;
							eat = ts1;
							break;
						}
					}
					if (eat != null) 
						break;
				}

				found = eat != null;
				if (found) {
					timeStrings1.Remove(eat);
					timeStrings2.Remove(eat2);
					TimeString intTS;
					TimeString.EatExact(eat, eat2, ref timeStrings1, ref timeStrings2, out intTS);
					intTs.Add(intTS);
				}
			}

			return intTs;
		}


		/// <summary>
		/// Works on a copy with breaks cut out; when the earliest start is before fromTime, the
		/// span from that start up to fromTime is removed from the copy and returned in leftOver,
		/// otherwise leftOver is null.
		/// </summary>
		internal TimeStringCol FromTime(TimeSpan fromTime, out TimeStringCol leftOver) {
			TimeStringCol cpy = CutBreaks();
			if (MinStartTime < fromTime) {
				TimeString ts = new TimeString(MinStartTime, fromTime);
				TimeStringCol addTsCol = new TimeStringCol(ts.ToString());
				leftOver = TimeStringCol.RemoveIntersections(ref cpy, ref addTsCol);
				return cpy;
			}

			leftOver = null;
			return cpy;
		}


		internal IList<TimeString> Find(TimeSpan startTime, TimeSpan endTime) {
			return Find(timeStrings, startTime, endTime);
		}


		/// <summary>
		/// Uses strict comparisons, so touching ends do not count: 10:00-12:00 is not found for a
		/// 12:00-13:00 window.
		/// </summary>
		internal static IList<TimeString> Find(IList<TimeString> timeStrings, TimeSpan startTime, TimeSpan endTime) {
			IList<TimeString> res = new List<TimeString>();
			foreach(TimeString ts in timeStrings) {
				if (ts.StartTime < endTime && ts.EndTime > startTime)
					res.Add(ts);
			}
			return res;
		}


		/// <summary>
		/// Assigns each work period the break objects overlapping it, so a break spanning two work
		/// periods is shared by both. The work TimeStrings are mutated and the same list is
		/// wrapped.
		/// </summary>
		internal static TimeStringCol FromWorkBreakTimes(IList<TimeString> workTimes, IList<TimeString> breakTimes) {
			IList<TimeString> breaks;
			foreach(TimeString ts in workTimes) {
				breaks = Find(breakTimes, ts.StartTime, ts.EndTime);
				ts.Breaks = new TimeStringCol(breaks);
			}

			return new TimeStringCol(workTimes);
        }


		/// <summary>
		/// In each pass every period here eats from its nearest period in tsCol2 by DistanceTo.
		/// Fully consumed tsCol2 periods and emptied periods here are dropped, and passes repeat
		/// until either side is empty. tss2 is tsCol2's own list, so its removals apply directly,
		/// and both caches are cleared at the end.
		/// </summary>
		public void Eat (ref TimeStringCol tsCol2) {

			// assume that this object and tsCol2 do not intersect
			IList<TimeString> tss = this.timeStrings;
			IList<TimeString> tss2 = tsCol2.timeStrings;
			IList<TimeString> newTss;
			TimeSpan minDistance;
			TimeString tmp;
			TimeSpan distance;
			do {
				newTss = tss;
				tss = new List<TimeString>();
				foreach(TimeString ts in newTss) {
					minDistance = TimeSpan.MaxValue;
					tmp = null;

					foreach(TimeString ts2 in tss2) {
						distance = ts.DistanceTo(ts2);
						
						if (distance < minDistance) {
							tmp = ts2;
							minDistance = distance;
						}
					}

					if (tmp != null) {
						ts.Eat(ref tmp);
						if (tmp.Length == TimeSpan.Zero) {
							tss2.Remove(tmp);
						}
					}

					if (ts.Length > TimeSpan.Zero) {
						tss.Add(ts);
					}
				}
			}
			while (tss.Count > 0 && tss2.Count > 0);

			this.timeStrings = tss;
			this.resetCalculatedValues();
			tsCol2.timeStrings = tss2;
			tsCol2.resetCalculatedValues();
		}


		/// <summary>
		/// Null-safe test for the minus prefix, without parsing.
		/// </summary>
		public static bool ContainsMinusTime(string regTimeString) {
			return regTimeString != null && regTimeString.StartsWith(MINUS_TS_SIGN);
		}


		/// <summary>
		/// Picks the latest start strictly before endTime; with starts 08:00, 12:00 and 15:00 and
		/// endTime 14:00 it gives 12:00, and the ref value is left unchanged when nothing
		/// qualifies.
		/// </summary>
		internal bool GetClosestStartTime(TimeSpan endTime, ref TimeSpan closestStartTime) {
			TimeSpan tsClosest = TimeSpan.MinValue;
			bool any = false;
			foreach(TimeString ts in timeStrings) {
				if (ts.StartTime < endTime && ts.StartTime > tsClosest) {
					tsClosest = ts.StartTime;
					any = true;
				}
			}
			
			if (any) {
				closestStartTime = tsClosest;
				return true;
			}
			return false;
		}


		/// <summary>
		/// Mirror of GetClosestStartTime: the earliest end strictly after inTime.
		/// </summary>
		internal bool GetClosestEndTime(TimeSpan inTime, ref TimeSpan closestEndTime) {
			TimeSpan tsClosest = TimeSpan.MaxValue;
			bool any = false;
			foreach(TimeString ts in timeStrings) {
				if (ts.EndTime > inTime && ts.EndTime < tsClosest) {
					tsClosest = ts.EndTime;
					any = true;
				}
			}
			
			if (any) {
				closestEndTime = tsClosest;
				return true;
			}
			return false;
		}


		/// <summary>
		/// Builds a new collection from TimeString.RemoveBreaks copies; the minus flag is not
		/// carried over.
		/// </summary>
		public static TimeStringCol RemoveBreaks(TimeStringCol timeStringCol) {
			IList<TimeString> ts = new List<TimeString>();
			foreach(TimeString tsObj in timeStringCol.TimeStrings) {
				ts.Add(TimeString.RemoveBreaks(tsObj));
			}
			return new TimeStringCol(ts);
		}


		/// <summary>
		/// Every period adds its d1TS to day one, only periods that split add to day two, and
		/// day2TSCol is null when none split.
		/// </summary>
		public bool SplitNightShifts(out TimeStringCol day1TSCol, out TimeStringCol day2TSCol) {
			IList<TimeString> ts1 = new List<TimeString>();
			IList<TimeString> ts2 = new List<TimeString>();
			bool any = false;
			TimeString d1TS, d2TS;
			foreach(TimeString ts in TimeStrings) {
				if (ts.SplitNightShifts(out d1TS, out d2TS)) {
					ts2.Add(d2TS);
					any = true;
				}
				ts1.Add(d1TS);
			}

			day1TSCol = new TimeStringCol(ts1);
			day2TSCol = any ? new TimeStringCol(ts2) : null;

			return any;
		}


		/// <summary>
		/// Returns day2TimeString as null when no period splits.
		/// </summary>
		public static bool SplitNightShifts(string timeString, out string day1TimeString, out string day2TimeString) {
			TimeStringCol tsCol = new TimeStringCol(timeString);
			TimeStringCol d1Col;
			TimeStringCol d2Col;

			bool retVal = tsCol.SplitNightShifts(out d1Col, out d2Col);

			day1TimeString = d1Col.ToString();
			day2TimeString = retVal ? d2Col.ToString() : null;

			return retVal;
		}


		/// <summary>
		/// Drops only periods starting exactly at 00:00.
		/// </summary>
		public TimeStringCol RemoveMidnightShift() {
			IList<TimeString> ts = new List<TimeString>();
			foreach(TimeString tsObj in TimeStrings) {
				if (tsObj.StartTime != TimeSpan.Zero)
					ts.Add(tsObj);
			}
			return new TimeStringCol(ts);
		}

		/// <summary>
		/// Spreads the total break over the periods in list order, each taking at most its
		/// NoBreakLength. With NoBreakLength values 0:20 and 2:00 and a 0:30 break, the first takes
		/// 0:20 and the second 0:10. Later periods are set to zero.
		/// </summary>
		public void SetBreakLength(TimeSpan breakLength) {
			
			foreach(TimeString ts in TimeStrings) {
				if (ts.NoBreakLength >= breakLength) {
					ts.SetBreakLength(breakLength);
					breakLength = TimeSpan.Zero;
				}
				else {
					breakLength = breakLength - ts.NoBreakLength;
					ts.SetBreakLength(ts.NoBreakLength);
				}
			}
		}


		/// <summary>
		/// Each period goes wholly into one bucket, with morning tested before night and everything
		/// else counted as day; periods are not split across buckets.
		/// </summary>
		public void CountDayTimeHours(out double morningHours, out double dayHours, out double nightHours) {
			morningHours = 0;
			dayHours = 0;
			nightHours = 0;

			foreach(TimeString ts in timeStrings) {
				if (ts.IsMorningTime) {
					morningHours += ts.Length.TotalHours;
				}
				else if (ts.IsNightTime) {
					nightHours += ts.Length.TotalHours;
                }
				else {
					dayHours += ts.Length.TotalHours;
				}
			}
		}


		/// <summary>
		/// When NoBreakLength is positive, replaces everything with one period from the earliest
		/// start to the latest end, so 08:00-10:00 and 11:00-11:30 become 08:00-11:30.
		/// </summary>
		public TimeStringCol RemoveGaps() {
			if (this.NoBreakLength > TimeSpan.Zero) {
				return new TimeStringCol(CommonFunctions.BuildTimeString(this.MinStartTime, this.MaxEndTime, TimeSpan.Zero));
			}
			return this.GetClone();
        }


		/// <summary>
		/// startHours are offsets in worked hours counted over the period lengths, not clock times.
		/// No values, or a single 0, returns the input list unchanged as the only slice. An entry
		/// not above the previous one is skipped but still becomes the new lower bound, and empty
		/// slices are left out.
		/// </summary>
		public static IList<string>[] SplitToStartHourPeriods(IList<string> timeStrings, IList<double> startHours) {
			ArrayList list = new ArrayList();
			TimeStringCol timeStringCol;
			if (startHours == null || startHours.Count == 0 || (startHours.Count == 1 && startHours[0] == 0)) {
				list.Add(timeStrings);
			}
			else {
				timeStringCol = TimeStringCol.FromTimeStringList(timeStrings);
				double prevStartHour = 0;
				for(int ctr = 0; ctr < startHours.Count; ctr++) {
					double startHour = startHours[ctr];
					if (startHour > prevStartHour) {
						TimeStringCol tmp = timeStringCol.CutPart(prevStartHour, startHour);
						if (tmp.Length > TimeSpan.Zero)
							list.Add(tmp.ToTimeStringList(false));
					}
					prevStartHour = startHour;
				}

				// add last part.
				TimeStringCol lastPart = timeStringCol.CutPart(prevStartHour, timeStringCol.Length.TotalHours);
				if (lastPart.Length > TimeSpan.Zero)
					list.Add(lastPart.ToTimeStringList(false));
			}

			IList<string>[] res = new IList<string>[list.Count];
			list.CopyTo(res);
			return res;
		}

		
		/// <summary>
		/// Converts both hour offsets to clock times and clips a clone with Adjust.
		/// </summary>
		private TimeStringCol CutPart(double beginHoursFromStart, double endHoursFromStart) {
			TimeSpan beginTime = FindHoursFromStartTime(beginHoursFromStart);
			TimeSpan endTime = FindHoursFromStartTime(endHoursFromStart);
			TimeStringCol res = this.GetClone();
			res.Adjust(beginTime, endTime);
			return res;
		}


		/// <summary>
		/// Accumulates hours in list order, and in the period where the offset is reached shortens
		/// a clone by the overshoot and returns its end. With periods of 2 h and 3 h and an offset
		/// of 3.5, the second period is shortened by 1.5 h. Offsets past the total return
		/// MaxEndTime.
		/// </summary>
		private TimeSpan FindHoursFromStartTime(double hoursFromStart) {
			double sum = 0;
			foreach(TimeString aTS in timeStrings) {
				sum = sum + aTS.Length.TotalHours;
				if (sum >= hoursFromStart) {
					TimeSpan timeToShorten = TimeSpan.FromHours(sum - hoursFromStart);
					TimeString tsClone = new TimeString(aTS.ToString());
					tsClone.Shorten(timeToShorten);
					return tsClone.EndTime;
				}
			}
			return this.MaxEndTime;
		}


		public string GetTimePeriodString() {
			return CommonFunctions.BuildTimePeriodsString(this.ToTimeStringList(true), this.IsMinusTime);
		}


		/// <summary>
		/// Checks periods one at a time, so an interval is covered only if a single period covers
		/// it.
		/// </summary>
		public bool CoversTheInterval(TimeSpan intervalStartTime, TimeSpan intervalEndTime) {
			foreach(TimeString ts in this.timeStrings) {
				if (ts.CoversTheInterval(intervalStartTime, intervalEndTime))
					return true;
			}
			return false;
		}


		public TimeStringCol Join(string payPeriodString) {
			TimeStringCol newCol = new TimeStringCol(payPeriodString);
			return this.Join(newCol);
		}


		/// <summary>
		/// The minus flag comes from a leading "-" when checkMinus is set. If a ")" follows the
		/// first "(", only the text between the first "(" and the first ")" is parsed; otherwise
		/// the whole string is.
		/// </summary>
		public static TimeStringCol FromPayPeriodString(string payPeriodString, bool checkMinus) {
			bool minus = checkMinus && payPeriodString.StartsWith("-");
			int ind = payPeriodString.IndexOf("(");
			if (ind >= 0) {
				int ind2 = payPeriodString.IndexOf(')');
				if (ind2 > ind) {
					string correctTSStr = payPeriodString.Substring(ind + 1, ind2 - ind - 1);
					return new TimeStringCol(minus, correctTSStr);
				}
			}
			return new TimeStringCol(minus, payPeriodString);
		}
	}
}
