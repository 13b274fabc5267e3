/*
 * Models one time interval, such as a shift, built from a start, an end, an optional role mark and
 * either a plain break duration or an explicit collection of break intervals. Instances come from
 * parsing a time string through CommonFunctions or from two TimeSpan values, and ToString turns
 * them back into text. Length is cached and cleared by each property setter. Other methods
 * compare, measure, split and reshape intervals against each other, and place automatic breaks
 * near a set of reference breaks when only a break duration is known.
 */
using System;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common
{
    public class TimeString : IComparable<TimeString>
    {
        /// <summary>
        /// Set only in the constructors, so later edits to times or breaks never change it.
        /// </summary>
        private bool valid;
        /// <summary>
        /// Comes only from parsing; the TimeSpan constructor leaves it null.
        /// </summary>
        private string shiftRoleMark;
        private TimeSpan startTime;
        private TimeSpan endTime;
        /// <summary>
        /// Total break duration subtracted by Length. While breaks is non-null the Breaks setter
        /// keeps this equal to breaks.Length, but the BreakTime setter and Shorten can change it on
        /// their own.
        /// </summary>
        private TimeSpan breakTime;
        /// <summary>
        /// Null means no explicit break intervals; the Breaks setter never stores a collection
        /// whose total length is zero.
        /// </summary>
        private TimeStringCol breaks;

        public string ShiftRoleMark
        {
            get { return shiftRoleMark; }
            set { shiftRoleMark = value; }
        }
        
        public TimeSpan StartTime
        {
            get { return startTime; }
            set
            {
                startTime = value;
                resetCalculatedValues();
            }
        }
        
        public TimeSpan EndTime
        {
            get { return endTime; }
            set 
            { 
                endTime = value;
                resetCalculatedValues();
            }
        }
        
        public TimeSpan BreakTime
        {
            get { return breakTime; }
            set 
            { 
                breakTime = value;
                resetCalculatedValues();
            }
        }
        
        public TimeStringCol Breaks
        {
            get { return breaks; }
            set 
            {
                // An empty collection is treated like null, so HasBreaks stays false and the break
                // duration is zeroed rather than kept.
                if (value == null || value.Length == TimeSpan.Zero)
                {
                    breaks = null;
                    breakTime = TimeSpan.Zero;
                }
                else
                {
                    breaks = value;
                    // The break duration is always taken from the collection, replacing any value
                    // set earlier through BreakTime.
                    breakTime = breaks.Length;
                }
                resetCalculatedValues();
            }
        }

        public bool IsValid
        {
            get { return valid; }
        }

        public bool HasBreaks
        {
            get { return breaks != null; }
        }

        /// <summary>
        /// Lenght without break, if break is inteded inside.
        /// </summary>
        public TimeSpan Length
        {
            // TimeSpan.MinValue marks the cache as stale; each setter that changes a time or the
            // breaks puts it back through resetCalculatedValues.
            get 
            {
                if (length == TimeSpan.MinValue)
                {
                    length = getLength();
                }
                return length;
            }
        }

        /// <summary>
        /// Lenght with break.
        /// </summary>
        public TimeSpan NoBreakLength
        {
            // Adding the break back gives endTime minus startTime; for example 08:00 to 16:30 with
            // a 30 minute break gives Length 8:00 and NoBreakLength 8:30.
            get { return Length + BreakTime; }
        }

        private void resetCalculatedValues()
        {
            // Any code that writes startTime, endTime or breakTime directly must call this, or
            // Length keeps returning the old value.
            length = TimeSpan.MinValue;
        }

        private TimeSpan length = TimeSpan.MinValue;
        private TimeSpan getLength()
        {

            return endTime - startTime - breakTime;
        }

        /// <summary>
        /// Constructor without break data.
        /// </summary>
        /// <param name="startTime"></param>
        /// <param name="endTime"></param>
        public TimeString(TimeSpan startTime, TimeSpan endTime)
        {
            // The role mark is left null and there are no breaks, so the instance is valid with a
            // zero break.
            this.startTime = startTime;
            this.endTime = endTime;
            this.breakTime = TimeSpan.Zero;
            this.breaks = null;
            this.valid = true;
        }

        /// <summary>
        /// Parses the time string.
        /// </summary>
        /// <param name="timeString"></param>
        public TimeString(string timeString) : this(timeString,false) 
        { 
        }

        /// <summary>
        /// The one-argument constructor comes here with tsValidated false, so its input is checked;
        /// both shorter forms keep breaks.
        /// </summary>
        public TimeString(string timeString, bool tsValidated)
            : this(timeString, tsValidated, true)
        {
        }

        public TimeString(string timeString, bool tsValidated, bool withBreak)
        {
            split(timeString,tsValidated, withBreak);
        }


        /// <summary>
        /// Fills every field from the text: tsValidated chooses whether the string is trusted or
        /// checked, and withBreak chooses whether break data is kept at all.
        /// </summary>
        private void split(string timeString,bool tsValidated, bool withBreak)
        {
            string breakString;

            if (tsValidated)
            {
                valid = true;
                // For a string already known to be valid, the result of parsing is not checked and
                // validity is forced to true.
                CommonFunctions.SplitValidTimeString(timeString, out shiftRoleMark, out startTime, out endTime, out breakTime, out breakString);
            }
            else
            {
                valid = CommonFunctions.SplitTimeString(timeString, out shiftRoleMark, out startTime, out endTime, out breakTime, out breakString);    
            }

            if (!withBreak)
            {
                // Without breaks both the duration and the break text are dropped; breaks keeps
                // its default null.
                breakTime = TimeSpan.Zero;
                breakString = null;
            }
            else if (breakString != null)
            {
                // parse breaks
                breaks = new TimeStringCol(breakString, false);
                // Break intervals are clipped to the shift and overlaps between them removed
                // before their length is compared with the parsed break duration.
                breaks.Adjust(startTime, endTime);
                breaks.RemoveIntersections();
                if (breaks.Length == TimeSpan.Zero)
                {
                    // If no break time is left inside the shift the collection is dropped, but
                    // breakTime keeps the duration read from the string.
                    breaks = null;
                }
                else if (breaks.Length != breakTime)
                {
                    // When explicit breaks remain, their real length wins over the duration
                    // written in the string.
                    breakTime = breaks.Length;
                }
            }
            else
            {
                breaks = null;
            }
            // A shift is valid only if the string parsed and any kept break collection is valid
            // too.
            valid = valid && (breaks == null || breaks.IsValid);
        }
        
        public override string ToString()
        {
            // The base text carries breakTime; explicit breaks follow in parentheses, preceded by
            // a colon only when breakTime is zero.
            string baseString = CommonFunctions.BuildTimeString(shiftRoleMark, startTime, endTime, breakTime, false);
            if (breaks != null)
            {
                return string.Format("{0}{1}({2})",
            baseString,
            breakTime == TimeSpan.Zero ? ":" : string.Empty,
            breaks.ToString());
            }
            else
            {
                return baseString;
            }
        }

        #region IComparable<TimeString> Members

        /// <summary>
        /// Orders by start time, then end time, both ascending; break time is compared the other
        /// way round, so among equal intervals the longer break sorts first.
        /// </summary>
        public int CompareTo(TimeString ts)
        {
            int compValue = startTime.CompareTo(ts.StartTime);
            if (compValue == 0)
            {
                compValue = endTime.CompareTo(ts.EndTime);
            }
            if (compValue == 0)
            {
                compValue = ts.BreakTime.CompareTo(breakTime);
            }
            return compValue;
        }

        #endregion

        /// <summary>
        /// Calculates distance to ts2. This function always sets this value as first in the time string.
        /// </summary>
        /// <param name="ts2"></param>
        /// <returns></returns>
        public TimeSpan DistanceTo(TimeString ts2)
        {
            // Returns a signed gap: negative while the two overlap, otherwise the positive time
            // between them. For example 08:00-10:00 against 12:00-14:00 gives 2:00 from the second
            // return, and against 06:00-07:00 gives 1:00 from the last one.
            TimeSpan olTime;
            if (Overlaps(ts2, out olTime))
            {
                // Negating the overlap length lets callers rank overlapping intervals below any
                // gap; getAutoBreaks relies on this sign.
                return -olTime;
            }
            if (endTime < ts2.StartTime)
            {
                return ts2.startTime - endTime;
            }
            return startTime - ts2.endTime;
        }

        private bool Overlaps(TimeString ts2, out TimeSpan overlapingTime)
        {
            TimeSpan rs1,re1;
            bool res;
            res = CommonFunctions.TimesIntersect(startTime,endTime, ts2.startTime, ts2.endTime, out rs1, out re1);
            // The overlap length is the span between the two times returned by
            // CommonFunctions.TimesIntersect.
            overlapingTime = re1 - rs1;
            return res;
        }

        /// <summary>
        /// Takes beginning of this timestring and end of second ts2 and bites this part into ts2Bite.
        /// </summary>
        public void Eat(ref TimeString ts2, out TimeString ts2Bite)
        {
            // Both lengths are taken before anything is changed, because the setters below move
            // start and end points that these lengths depend on.
            TimeSpan eatingLength = endTime - startTime;
            TimeSpan ts2Lenght = ts2.endTime - ts2.startTime;
            TimeSpan insertStartTime;
            if (startTime <= ts2.startTime)
            {
                // eat the start of ts2
                insertStartTime = ts2.startTime;
                // Example: this 08:00-12:00 and ts2 09:00-10:00 give ts2 10:00-10:00, a bite of
                // 09:00-10:00, and this shortened by ts2's old length to 08:00-11:00. The Min and
                // Max keep each start no later than its end.
                ts2.StartTime = CommonFunctions.TimeSpanMin(ts2.startTime + eatingLength, ts2.endTime);
                ts2Bite = new TimeString(insertStartTime, ts2.startTime);
                EndTime = CommonFunctions.TimeSpanMax(endTime - ts2Lenght, startTime);
            }
            else
            {
                // eat the end of ts2
                TimeSpan endTime2 = ts2.endTime;
                // Mirror case: ts2 loses its tail by this interval's length, never below its own
                // start, and this start moves forward by ts2's old length, never past this end.
                ts2.EndTime = CommonFunctions.TimeSpanMax(ts2.endTime - eatingLength, ts2.startTime);
                ts2Bite = new TimeString(ts2.endTime, endTime2);
                StartTime = CommonFunctions.TimeSpanMin(startTime + ts2Lenght, endTime);
            }
        }

        /// <summary>
        /// Same reshaping of both intervals, with the bitten piece thrown away.
        /// </summary>
        public void Eat(ref TimeString ts2)
        {
            TimeString ignore;
            Eat(ref ts2, out ignore);
        }

        /// <summary>
        /// Calculates two lists of time strings , that are exact.
        /// </summary>
        /// <param name="ts1"></param>
        /// <param name="ts2"></param>
        /// <param name="destTS1s"></param>
        /// <param name="destTS2s"></param>
        public static void EatExact(TimeString ts1, TimeString ts2, ref IList<TimeString> destTS1s,ref  IList<TimeString> destTS2s)
        {
            TimeString ignore;
            EatExact(ts1, ts2,ref destTS1s,ref destTS2s, out ignore);
        }

        /// <summary>
        /// Splits two intervals into the common part and the leftovers. Example: ts1 08:00-12:00
        /// and ts2 10:00-14:00 add 08:00-10:00 to destTS1s and 12:00-14:00 to destTS2s, and the
        /// bite is 10:00-12:00. Neither input is changed, and equal starts or equal ends add
        /// nothing to either list.
        /// </summary>
        public static void EatExact(TimeString ts1, TimeString ts2, ref IList<TimeString> destTS1s, ref IList<TimeString> destTS2s, out TimeString bite)
        {
            TimeSpan biteStartTime = TimeSpan.MinValue;
            TimeSpan biteEndTime = TimeSpan.MinValue;
            // calculate eated data intersection
            // fint intersection of eated data
            if (ts1.startTime < ts2.startTime)
            {
                // The interval that starts earlier keeps the piece before the other begins.
                destTS1s.Add(new TimeString(ts1.startTime, ts2.startTime));
                biteStartTime = ts2.startTime;
            }
            else if (ts2.startTime < ts1.startTime)
            {
                destTS2s.Add(new TimeString(ts2.startTime, ts1.startTime));
                biteStartTime = ts1.startTime;
            }
            else
            {
                biteStartTime = ts1.startTime;
            }
            // for end time
            if (ts1.endTime > ts2.endTime)
            {
                // The interval that ends later keeps the piece after the other stops.
                destTS1s.Add(new TimeString(ts2.endTime, ts1.endTime));
                biteEndTime = ts2.endTime;
            }
            else if (ts2.endTime > ts1.endTime)
            {
                destTS2s.Add(new TimeString(ts1.endTime, ts2.endTime));
                biteEndTime = ts1.endTime;
            }
            else
            {
                biteEndTime = ts1.endTime;
            }

            // Every branch above sets biteStartTime, so bite is null only when that start equals
            // TimeSpan.MinValue itself.
            if (biteStartTime > TimeSpan.MinValue)
            {
                // there are some intersections
                bite = new TimeString(biteStartTime, biteEndTime);
            }
            else
            {
                bite = null;
            }
         
        }

        /// <summary>
        /// Builds one break of breakTime length. It goes next to the overlapping reference break
        /// that overlaps most, or in the middle of the working time if no such break can place it.
        /// </summary>
        private TimeStringCol getAutoBreaks(TimeStringCol adjustmentBreaks)
        {
            TimeSpan breakStartTime = TimeSpan.MinValue;
            TimeSpan breakEndTime = TimeSpan.MinValue;

            if (adjustmentBreaks != null)
            {
                TimeSpan minDistance = TimeSpan.MaxValue;
                TimeString nearestBreak = null;
                TimeSpan distance;
                // find nearest break
                foreach (TimeString br in adjustmentBreaks)
                {
                    // DistanceTo is negative for an overlap, so the smallest value picks the
                    // reference break that overlaps most, or else the nearest one.
                    distance = br.DistanceTo(this);
                    if (distance < minDistance)
                    {
                        nearestBreak = br;
                        minDistance = distance;
                    }
                }

                // return TimeString with auto breaks nearest to the breaks in timeString
                if (nearestBreak != null && minDistance < TimeSpan.Zero)
                {
                    // make breaks according to roles brakes
                    if (nearestBreak.startTime >= startTime)
                    {
                        // A reference break that starts inside the shift sets the break start,
                        // pulled earlier if needed so the whole break still ends by endTime.
                        breakStartTime = CommonFunctions.TimeSpanMin(nearestBreak.startTime, endTime - breakTime);
                        breakEndTime = breakStartTime + breakTime;
                    }
                    else if (nearestBreak.endTime <= endTime)
                    {
                        // A reference break that starts before the shift but ends inside it sets
                        // the break end, pushed later if needed so the break starts no earlier
                        // than startTime.
                        breakStartTime = CommonFunctions.TimeSpanMax(startTime, nearestBreak.endTime - breakTime);
                        breakEndTime = breakStartTime + breakTime;
                    }
                }
            }
            // if there are positive break time and break is not recognized. split them into halves
            if (breakStartTime == TimeSpan.MinValue)
            {
                // Reached also when the reference break covers the whole shift, because neither
                // branch above sets a start then.
                TimeSpan effectiveLength = endTime - startTime;
                TimeSpan worklength = effectiveLength - breakTime;
                // Half of the working time in whole minutes, with integer division; for
                // 08:00-16:30 and a 30 minute break the work is 480 minutes, so the break runs
                // 12:00-12:30.
                TimeSpan minuteshalfTime = TimeSpan.FromMinutes(((worklength.Hours * 60) + worklength.Minutes) / 2);
                breakStartTime = startTime.Add(minuteshalfTime);
                breakEndTime = breakStartTime.Add(breakTime);
            }

            // 'No size breake. only one break is possible
            string autoTimeString = CommonFunctions.BuildTimeString(breakStartTime, breakEndTime, TimeSpan.Zero);
            // The break is written as a time string with zero break and parsed again, so the
            // collection always holds exactly one interval.
            return new TimeStringCol(autoTimeString);
        }

        /// <summary>
        /// Gets all breaks qithin the time string. It can be entered breaks or automatic breaks are counted.
        /// </summary>
        /// <returns></returns>
        public TimeStringCol GetAllBreaks(TimeStringCol adjustmentBreaks)
        {
            // Explicit breaks are returned as they are; automatic ones are computed on each call
            // and are not stored.
            if (breaks != null)
            {
                return breaks;
            }
            else if (breakTime > TimeSpan.Zero)
            {
                return  getAutoBreaks(adjustmentBreaks);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Shortens time by subbstract timeToShorten string from the end of time range.
        /// </summary>
        /// <param name="timeToShorten"></param>
        public void Shorten(TimeSpan timeToShorten)
        {
            // Only the end moves; breakTime is kept, so Length drops by exactly timeToShorten.
            endTime -= timeToShorten;
            if (breaks != null)
            {
                TimeSpan endBreakTime = breaks.MaxEndTime;
                if (endBreakTime > endTime)
                {
                    // Breaks are shifted only when the last one now ends past the new end time.
                    breaks.MoveBack(timeToShorten, startTime);
                }
            }
            resetCalculatedValues();
        }

        internal void MoveBack(TimeSpan  balance)
        {
            // Shifts the whole interval earlier by balance, breaks included, so its length and
            // break time stay the same.
            startTime -= balance;
            endTime -= balance;
            if (breaks != null)
            {
                breaks.MoveBack(balance, startTime);
            }
            resetCalculatedValues();
        }

        internal void InsertAutoBreaks(TimeStringCol adjustmentBreaks)
        {
            // Does nothing if explicit breaks already exist or there is no break duration to
            // place.
            if (breaks == null && breakTime > TimeSpan.Zero)
            {
                TimeStringCol autoBreaks= getAutoBreaks(adjustmentBreaks);
                // Going through the setter makes breakTime equal to the placed break's length.
                Breaks = autoBreaks;
            }
        }

        internal void InsertBreaks(TimeStringCol breaks)
        {
            TimeStringCol newBreaks = breaks.GetClone();
            // A clipped clone is used only to test whether any given break falls inside this
            // interval; the caller's collection is not changed.
            newBreaks.Adjust(this.startTime, this.endTime);
            if (newBreaks.Length == TimeSpan.Zero)
            {
                // if interval length is longer than break times then create auto breaks.
                if (Length > breaks.Length)
                {
                    breakTime = breaks.Length;
                    // insert auto breaks
                    InsertAutoBreaks(breaks);
                }
                
            }
            else
            {
                // Stores the caller's whole collection, not the clipped clone, and takes breakTime
                // from its length.
                Breaks = breaks;    
            }
        }

        internal void InsertAppendBreaks(TimeStringCol breaks)
        {
            TimeStringCol newBreaks = breaks.GetClone();
            newBreaks.Adjust(this.startTime, this.endTime);
            // Breaks that fall fully outside the interval add nothing.
            if (newBreaks.Length > TimeSpan.Zero)
            {
                if (this.breaks != null)
                {
                    Breaks = this.breaks.Join(newBreaks);
                }
                else
                {
                    Breaks = breaks;
                }
            }
        }

        internal void CutFromBreaks(TimeStringCol timeToCut)
        {
            if (breaks != null)
            {
                // Through the setter, a cut that leaves no break time clears the breaks and zeroes
                // breakTime.
                Breaks = breaks.CutTimeStrings(timeToCut);
            }
        }

        /// <summary>
        /// Simple copy without breaks.
        /// </summary>
        /// <param name="timeString"></param>
        /// <returns></returns>
        public static TimeString RemoveBreaks(TimeString timeString)
        {
            // Only the times are copied; the role mark is dropped and the result is valid with no
            // break.
            return new TimeString(timeString.startTime, timeString.endTime);
        }

        public bool Overlaps(TimeString timeString2)
        {
            return CommonFunctions.TimesIntersect(this.startTime, this.endTime, timeString2.startTime, timeString2.endTime,true);
        }

        public void ExtendBreak(TimeSpan breakToAdd)
        {
            TimeStringCol originalBrakes;
            originalBrakes = breaks;
            // The explicit breaks are cleared first so that InsertAutoBreaks, which skips
            // intervals that have breaks, places the longer break.
            breaks = null;
            // extend by overlaping break limits.
            if (originalBrakes != null)
            {
                breakTime = originalBrakes.Length + breakToAdd;
            }
            else
            {
                breakTime += breakToAdd;
            }
            // The old breaks serve as reference, so the new single break is placed next to where
            // they were.
            InsertAutoBreaks(originalBrakes);
        }

       public bool SplitNightShifts(out TimeString day1TS,out TimeString day2TS)
        {
           // Shift at midnight: 24:00:00 - 02:00:00
           // too many hours
           if (EndTime.TotalHours > 24 && EndTime.TotalHours < 48 
               ||StartTime > EndTime && EndTime.TotalHours > 0x0)
           {
               TimeSpan startTime2 = StartTime.TotalHours > 24 ? StartTime - new TimeSpan(24, 0, 0) : TimeSpan.Zero;
               TimeSpan endTime2 = StartTime > EndTime 
                   ? EndTime 
                   : EndTime - new TimeSpan(24, 0, 0); // 00:00:00
               // A start past 24 hours means nothing falls on the first day, so that part is
               // parsed from a null string instead of being built from times.
               day1TS = StartTime.TotalHours > 24
                   ? new TimeString(null)
                   : new TimeString(StartTime, new TimeSpan(24, 0, 0)); // two rows in calculation 
               day2TS = new TimeString(startTime2, endTime2);

               if (this.Breaks != null)
               {
                   TimeStringCol newBreaks1;
                   TimeStringCol newBreaks2;
                   if (this.Breaks.SplitNightShifts(out newBreaks1, out newBreaks2))
                   {
                       day2TS.Breaks = newBreaks2;
                   }
                   // The first day always takes the first part of the split breaks; the second day
                   // gets its part only when the break collection really split.
                   day1TS.Breaks = newBreaks1;
               }
               else
               {
                   if (this.BreakTime > TimeSpan.Zero)
                   {
                       // try to split breks
                       if (this.BreakTime < day1TS.Length)
                       {
                           // A break shorter than the first day's part goes there whole.
                           day1TS.BreakTime= this.BreakTime;
                       }
                       else
                       {
                           // Example: 23:00-27:00 with a 1:30 break has a 1:00 first part, so the
                           // break is halved and 0:45 goes to each day, since both parts are long
                           // enough.
                           double halfBreakHours = this.BreakTime.TotalHours / 2;
                           if (halfBreakHours <= day1TS.Length.TotalHours 
                               && halfBreakHours <= day2TS.Length.TotalHours )
                           {
                               day1TS.BreakTime = TimeSpan.FromHours(halfBreakHours);
                               day2TS.BreakTime = day1TS.BreakTime;
                           }
                           else
                           {
                               // If half does not fit in both parts, the first day becomes all
                               // break and the second day takes the rest.
                               day2TS.BreakTime = this.BreakTime - day1TS.Length;
                               day1TS.BreakTime = day1TS.Length;
                           }

                       }
                   }
               }

               return true;
            }
            else
            {
                // When nothing is split, day1TS is this same instance, not a copy.
                day1TS = this;
                day2TS = null;
                return false;
            }
        }

       public void SetBreakLength(TimeSpan breakLength)
       {
           // Order matters: the Breaks setter zeroes breakTime, so clearing breaks after setting
           // the length would lose it.
           Breaks = null;
           BreakTime = breakLength;
       }

       public bool IsMorningTime 
       {
           get { return StartTime == TimeSpan.Zero; }
       }

       public bool IsNightTime 
       {
           // True only for an interval ending exactly at midnight of the next day, 24:00.
           get { return EndTime == new TimeSpan(24, 0, 0); }
       }

       public bool CoversTheInterval(TimeSpan intervalStartTime, TimeSpan intervalEndTime)
       {
           // Both limits are inclusive, so an interval equal to the given one counts as covering
           // it.
           return startTime <= intervalStartTime && endTime >= intervalEndTime;
       }

    }
}
