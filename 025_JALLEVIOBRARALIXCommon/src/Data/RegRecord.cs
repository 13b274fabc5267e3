using System;
using System.Collections.Generic;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// One punch: a code plus a time of day with no date, along with who made it and when.
	/// </summary>
	public struct RegRecord
	{
		private RegCodes code;
        private TimeSpan time;
		private DateTime regTime;
        private bool fromWeb;
        private string registeredBy;

        public RegCodes Code
        {
            get { return code; }
            set { code = value; }
        }
        public TimeSpan Time
        {
            get { return time; }
            set { time = value; }
        }
        public DateTime RegTime
        {
            get { return regTime; }
            set { regTime = value; }
        }
        public bool FromWeb
        {
            get { return fromWeb; }
            set { fromWeb = value; }
        }
        public string RegisteredBy
        {
            get { return registeredBy; }
            set { registeredBy = value; }
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="RegRecord"/> structure
        /// using data from the specified registration data row.
        /// </summary>
        /// <param name="regRow">A data row containing registration data.</param>
        public RegRecord(DataRow regRow)
        {
            this.code = (RegCodes)DataHelper.ToEnum(regRow[Registrations.CODE_FIELD], typeof(RegCodes), null);
            this.time = ((DateTime)regRow[Registrations.TIME_FIELD]).TimeOfDay;
			// REG_TIME allows null, so a row with DBNull there gets DateTime.MinValue.
			this.regTime = DataHelper.ToDateTime(regRow[Registrations.REG_TIME_FIELD]);
			this.fromWeb = DataHelper.ToBool(regRow[Registrations.FROM_WEB_FIELD], false);
            this.registeredBy = DataHelper.ToString(regRow[Registrations.REG_BY_FIELD]);
        }


		/// <summary>
		/// Initializes a new instance of the <see cref="RegRecord"/> structure
		/// using the specified data.
		/// </summary>
		/// <param name="code">The registration code.</param>
		/// <param name="time">The registration time.</param>
		/// <param name="registeredBy">Employee name of who made the registration.</param>
        public RegRecord(RegCodes code, TimeSpan time, string registeredBy)
        {
            this.code = code;
            this.time = time;
			// Hand-made records are stamped with the current local time as their registration
			// time.
			this.regTime = DateTime.Now;
			this.fromWeb = false;
            this.registeredBy = registeredBy;
        }


		/// <summary>
		/// Splits the specified registrations times string into a list of registration records
		/// that when added to a registrations table will create the exact same registrations time string. 
		/// </summary>
		/// <param name="regTimeString">The registrations time string to split.</param>
		/// <param name="planTimeString">The plan time string to be used for automatic planned breaks if any.</param>
		/// <param name="userName">The name of the person registering.</param>
		/// <param name="registrations">The list of registrations to be returned.</param>
		/// <param name="timeString">The time string to be passed in, if the time string was not correct.</param>
		/// <returns>Success or not.</returns>
		public static bool SplitRegTimeString(string regTimeString, string planTimeString, string userName, out IList<RegRecord> registrations, out string timeString, bool acceptMidnightRegs)
		{
			// Turns an edited time string back into punches: per work period, an In, break out/in
			// pairs, then an Out.
			TimeStringCol workTimes = new TimeStringCol(regTimeString);
			if (workTimes.IsValid)
			{
				TimeStringCol plannedBreak = new TimeStringCol(planTimeString);
				// Planned breaks are inserted before timeString is taken, so the caller sees the
				// string including those automatic breaks.
				workTimes.InsertAutoBreaks(plannedBreak.GetBreaks());
				timeString = workTimes.ToString();

				TimeStringCol breakTimes = workTimes.GetBreaks(plannedBreak.GetBreaks());
				registrations = new List<RegRecord>();

				foreach (TimeString workTime in workTimes)
				{
					// A period starting at 00:00 is taken to continue from the previous day, so it
					// gets no In unless midnight punches are accepted.
					if (acceptMidnightRegs || workTime.StartTime > TimeSpan.Zero)
						registrations.Add(new RegRecord(RegCodes.In, workTime.StartTime, userName));

					IList<TimeString> breaks = breakTimes.Find(workTime.StartTime, workTime.EndTime);
					foreach (TimeString theBreak in breaks)
					{
						registrations.Add(new RegRecord(RegCodes.BreakOut, theBreak.StartTime, userName));
						registrations.Add(new RegRecord(RegCodes.BreakIn, theBreak.EndTime, userName));
					}

					// A period ending at 24:00 runs on into the next day, so it gets no Out. For
					// example 22:00-24:00 gives only an In at 22:00.
					if (workTime.EndTime < new TimeSpan(24, 0, 0))
						registrations.Add(new RegRecord(RegCodes.Out, workTime.EndTime, userName));
				}

				return true;
			}
			else
			{
				registrations = null;
				timeString = regTimeString;
				return false;
			}
		}


		/// <summary>
		/// Builds a registrations time string from a list of registrations.
		/// </summary>
		/// <param name="regs">The list of registrations.</param>
		/// <param name="yesterdayRegs">List of registrations made yesterday.</param>
		/// <param name="tomorrowRegs">List of registrations made tomorrow.</param>
		/// <param name="planString">The plan time string. Used for automatic INs and OUTs if not listed in the registrations list.</param>
		/// <param name="timeString">The resulting registrations time string.</param>
		public static bool BuildRegTimeString(IList<RegRecord> regs, IList<RegRecord> yesterdayRegs, IList<RegRecord> tomorrowRegs, string planString, out string timeString)
		{
			// Replays the punches as a state machine keyed on the previous code. TimeSpan.MinValue
			// means no start has been seen yet. Bad sequences are repaired where possible and
			// reported through the return value.
			TimeSpan firstIN = TimeSpan.MinValue;
			TimeSpan lastOUT = TimeSpan.MinValue;
			TimeSpan breakOUT = TimeSpan.MinValue;
			bool wrongRegistrations = false;

            IList<TimeString> workTimes = new List<TimeString>();
            IList<TimeString> breakTimes = new List<TimeString>();

			RegCodes previousRecordCode = RegCodes.None;
			RegCodes currentRecordCode = RegCodes.None;
			TimeSpan currentRecordTime = TimeSpan.MinValue;

			foreach (RegRecord regRecord in regs)
			{
				currentRecordCode = regRecord.Code;
				currentRecordTime = regRecord.Time;

				// the first IN or OUT
				if (previousRecordCode == RegCodes.None)
				{
					if (currentRecordCode == RegCodes.In)
					{
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						lastOUT = currentRecordTime;
						// A day that opens with an Out needs an In from before midnight.
						// Yesterday's punches or the plan decide this, and only an open shift
						// yesterday counts as correct.
						wrongRegistrations = !getAutoInTime(yesterdayRegs, planString, lastOUT, out firstIN);
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// he has taken the wrong break code (BREAK IN instead of BREAK OUT)
						wrongRegistrations = true;
						// A stray BreakIn is handled as an In, so the later state checks treat it
						// as one.
						currentRecordCode = RegCodes.In;
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						breakOUT = currentRecordTime;
						wrongRegistrations = !getAutoInTime(yesterdayRegs, planString, breakOUT, out firstIN);
					}
				}
				else if (previousRecordCode == RegCodes.In)
				{
					if (currentRecordCode == RegCodes.In)
					{
						// too many IN, cannot save
						wrongRegistrations = true;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// too many IN, cannot save
						wrongRegistrations = true;
						currentRecordCode = RegCodes.In;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						breakOUT = currentRecordTime;
					}
				}
				else if (previousRecordCode == RegCodes.Out)
				{
					if (currentRecordCode == RegCodes.In)
					{
						// A new In after an Out closes the previous work period before starting
						// the next one.
						addRegTime(ref firstIN, lastOUT, ref workTimes);
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						wrongRegistrations = true;
						currentRecordCode = RegCodes.In;
						addRegTime(ref firstIN, lastOUT, ref workTimes);
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						wrongRegistrations = true;
						// A BreakOut after an Out is handled as a second Out.
						currentRecordCode = RegCodes.Out;
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						// too many OUT, cannot save
						wrongRegistrations = true;
						lastOUT = currentRecordTime;
					}
				}
				else if (previousRecordCode == RegCodes.BreakIn)
				{
					if (currentRecordCode == RegCodes.In)
					{
						// too many INs, cannot save
						wrongRegistrations = true;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// too many INs, cannot save
						wrongRegistrations = true;
						currentRecordCode = RegCodes.In;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						breakOUT = currentRecordTime;
					}
				}
				else if (previousRecordCode == RegCodes.BreakOut)
				{
					if (currentRecordCode == RegCodes.In)
					{
						// An In after a BreakOut with no BreakIn ends the work period at the break
						// start; the open break is dropped.
						addRegTime(ref firstIN, breakOUT, ref workTimes);
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// close and save break time for this break
						addRegTime(ref breakOUT, currentRecordTime, ref breakTimes);
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						// too many OUT, cannot save
						wrongRegistrations = true;
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						// too many BREAK OUTs, cannot save
						wrongRegistrations = true;
						breakOUT = currentRecordTime;
					}
				}

				previousRecordCode = currentRecordCode;
			}

			// An open shift at the end of the day is closed by tomorrow's first punch, which gives
			// 24:00, or else by the nearest planned end. Only the first case counts as correct.
			if (previousRecordCode == RegCodes.In || previousRecordCode == RegCodes.BreakIn)
			{
				if (!getAutoOutTime(tomorrowRegs, planString, firstIN, out lastOUT))
					wrongRegistrations = true;
				addRegTime(ref firstIN, lastOUT, ref workTimes);
			}
			else if (previousRecordCode == RegCodes.Out)
			{
				addRegTime(ref firstIN, lastOUT, ref workTimes);
			}
			else if (previousRecordCode == RegCodes.BreakOut)
			{
				addRegTime(ref firstIN, breakOUT, ref workTimes);
			}

			TimeStringCol workTimeString = TimeStringCol.FromWorkBreakTimes(workTimes, breakTimes);
			timeString = workTimeString.ToString();
			return !wrongRegistrations;
		}


        /// <summary>
        /// Returns true only when yesterday ended in an open shift, leaving autoIn at 00:00. A plan
        /// start time is only a guess, so it still returns false.
        /// </summary>
        private static bool getAutoInTime(IList<RegRecord> yesterdayRegs, string planString, TimeSpan outTime, out TimeSpan autoIn)
		{
			autoIn = TimeSpan.Zero;
			if (yesterdayRegs.Count > 0)
			{
				RegRecord lastRegYesterday = yesterdayRegs[yesterdayRegs.Count - 1];
				if (lastRegYesterday.Code == RegCodes.In || lastRegYesterday.Code == RegCodes.BreakIn)
				{
					return true;
				}
			}

			if (planString != null && planString.Length > 0)
			{
				TimeStringCol planTimes = new TimeStringCol(planString);
				if (planTimes.Length > TimeSpan.Zero)
				{
					// Uses the plan start closest to the Out time. With no usable plan, autoIn
					// stays 00:00.
					planTimes.GetClosestStartTime(outTime, ref autoIn);
					return false;
				}
			}
			return false;
		}


        /// <summary>
        /// Mirror of getAutoInTime: defaults to 24:00, and returns true only when tomorrow opens
        /// with an Out or BreakOut.
        /// </summary>
        private static bool getAutoOutTime(IList<RegRecord> tomorrowRegs, string planString, TimeSpan inTime, out TimeSpan autoOut)
		{
			autoOut = new TimeSpan(24, 0, 0);
			if (tomorrowRegs.Count > 0)
			{
				RegRecord firstRegTomorrow = tomorrowRegs[0];
				if (firstRegTomorrow.Code == RegCodes.Out || firstRegTomorrow.Code == RegCodes.BreakOut)
				{
					return true;
				}
			}

			if (planString != null && planString.Length > 0)
			{
				TimeStringCol planTimes = new TimeStringCol(planString);
				if (planTimes.Length > TimeSpan.Zero)
				{
					planTimes.GetClosestEndTime(inTime, ref autoOut);
					return false;
				}
			}
			return false;
		}


		/// <summary>
		/// Same state machine without neighbouring days or a plan: an open shift always runs to
		/// 24:00, and a leading Out or BreakOut starts at 00:00 without being flagged.
		/// </summary>
		public static bool BuildRegTimeString(IList<RegRecord> registrations, out string timeString)
		{
			TimeSpan firstIN = TimeSpan.MinValue;
			TimeSpan lastOUT = TimeSpan.MinValue;
			TimeSpan breakOUT = TimeSpan.MinValue;
			bool wrongRegistrations = false;

            IList<TimeString> workTimes = new List<TimeString>();
            IList<TimeString> breakTimes = new List<TimeString>();

			RegCodes previousRecordCode = RegCodes.None;
			RegCodes currentRecordCode = RegCodes.None;
			TimeSpan currentRecordTime = TimeSpan.MinValue;

			foreach (RegRecord regRecord in registrations)
			{
				currentRecordCode = regRecord.Code;
				currentRecordTime = regRecord.Time;

				// the first IN or OUT
				if (previousRecordCode == RegCodes.None)
				{
					if (currentRecordCode == RegCodes.In)
					{
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// he has taken the wrong break code (BREAK IN instead of BREAK OUT)
						wrongRegistrations = true;
						currentRecordCode = RegCodes.In;
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						breakOUT = currentRecordTime;
					}
				}
				else if (previousRecordCode == RegCodes.In)
				{
					if (currentRecordCode == RegCodes.In)
					{
						// too many IN, cannot save
						wrongRegistrations = true;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// too many IN, cannot save
						wrongRegistrations = true;
						currentRecordCode = RegCodes.In;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						breakOUT = currentRecordTime;
					}
				}
				else if (previousRecordCode == RegCodes.Out)
				{
					if (currentRecordCode == RegCodes.In)
					{
						addRegTime(ref firstIN, lastOUT, ref workTimes);
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						wrongRegistrations = true;
						currentRecordCode = RegCodes.In;
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						wrongRegistrations = true;
						currentRecordCode = RegCodes.Out;
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						// too many OUT, cannot save
						wrongRegistrations = true;
						lastOUT = currentRecordTime;
					}
				}
				else if (previousRecordCode == RegCodes.BreakIn)
				{
					if (currentRecordCode == RegCodes.In)
					{
						// too many INs, cannot save
						wrongRegistrations = true;
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// too many INs, cannot save
						wrongRegistrations = true;
						currentRecordCode = RegCodes.In;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						breakOUT = currentRecordTime;
					}
				}
				else if (previousRecordCode == RegCodes.BreakOut)
				{
					if (currentRecordCode == RegCodes.In)
					{
						addRegTime(ref firstIN, breakOUT, ref workTimes);
						firstIN = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakIn)
					{
						// close and save break time for this break
						addRegTime(ref breakOUT, currentRecordTime, ref breakTimes);
					}
					else if (currentRecordCode == RegCodes.Out)
					{
						// too many OUT, cannot save
						wrongRegistrations = true;
						lastOUT = currentRecordTime;
					}
					else if (currentRecordCode == RegCodes.BreakOut)
					{
						// too many BREAK OUTs, cannot save
						wrongRegistrations = true;
						breakOUT = currentRecordTime;
					}
				}

				previousRecordCode = currentRecordCode;
			}

			if (previousRecordCode == RegCodes.In)
			{
				addRegTime(ref firstIN, new TimeSpan(24, 0, 0), ref workTimes);
			}
			else if (previousRecordCode == RegCodes.Out)
			{
				addRegTime(ref firstIN, lastOUT, ref workTimes);
			}
			else if (previousRecordCode == RegCodes.BreakIn)
			{
				addRegTime(ref firstIN, new TimeSpan(24, 0, 0), ref workTimes);
			}
			else if (previousRecordCode == RegCodes.BreakOut)
			{
				// last break was not closed
				addRegTime(ref firstIN, breakOUT, ref workTimes);
			}

			TimeStringCol workTimeString = TimeStringCol.FromWorkBreakTimes(workTimes, breakTimes);
			timeString = workTimeString.ToString();

			return !wrongRegistrations;
		}


        /// <summary>
        /// A start of MinValue, meaning no In was seen, becomes 00:00. The start is reset after use
        /// so the next period needs a new In. This always returns true.
        /// </summary>
        private static bool addRegTime(ref TimeSpan startTime, TimeSpan endTime, ref IList<TimeString> times)
		{
			bool result = false;

			if (startTime > TimeSpan.MinValue)
			{
				times.Add(new TimeString(startTime, endTime));
			}
			else
			{
				times.Add(new TimeString(TimeSpan.Zero, endTime));
			}
			startTime = TimeSpan.MinValue;

			return !result;
		}
	}
}
