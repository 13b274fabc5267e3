using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// A wrapper class for agreed times for employees
	/// </summary>
	public class AgreedTime
	{
		#region Private vars
		
    // The start date for the agreed time
		private DateTime startDate;
    // The end date for the agreed tiem
		private DateTime endDate;
    // The number of weeks in the cycle, between agreed times
		private int weeksInCycle;
    // The hours, if no schedule is defined
		private double hours;
    // The time value, alternatively to hours, if no schedule is defined
		private TimeSpan time;

    // The rows in the agreement detail table.
    private IList<DataRow> agreementDetailRows;
    // The week schedules for this agreed time. 
    // Hashtable where key is week (calendar) number, and value is a Week rec (see Core)
    // This is used for agreed times in shift scheduling
    private Hashtable weekSchedules;
    // The first date in the schedule when the week schedules are defined (for ShiftScheduling)
    private DateTime scheduleStartDate;
    #endregion Private vars

    // Extra pre-calculated fields for utilization time vs agreed time requirements

    // The agreed hours per day
    private double dayRuleHours;
    // The agreed hours per week
    private WeekRule weekRule;
    // The utilization hours per week
    private WeekRule utWeekRule;

    // Rows with rule defs for this agreement. Used for caching purposes
    private DataRow[] ruleDefRows;

    #region Public properties

    /// <summary>
		/// The start date for the agreed time
		/// </summary>
		public DateTime StartDate
		{
			get { return startDate; }
			set { startDate = value; }
		}

		/// <summary>
		/// The end date for the agreed time
		/// </summary>
		public DateTime EndDate
		{
			get { return endDate; }
			set { endDate = value; }
		}

    /// <summary>
    /// The number of weeks in a cycle
    /// </summary>
    public int WeeksInCycle
    {
      get { return weeksInCycle; }
      set { weeksInCycle = value; }
    }

    /// <summary>
    /// The agreed hours in the cycle - used if no schedule is defined for the period
    /// </summary>
    public double Hours
    {
      get{ return hours; }
      set 
      {
        hours = value;
        // Keeps Time in step with Hours, so a later change to Hours is also seen through Time;
        // Time has no setter of its own.
        time = TimeSpan.FromHours(hours);
      }
    }

    /// <summary>
    /// The precalculated "hours per day" value (for theagreed time metrics vs utilization time)
    /// </summary>
    public double DayRuleHours
    {
      get { return dayRuleHours; }
      set { dayRuleHours = value; }
    }

    /// <summary>
    /// The precalculated "hours per week" value (for theagreed time metrics vs utilization time)
    /// </summary>
    public WeekRule WeekRuleHours
    {
      get { return weekRule; }
      set { weekRule = value; }
    }

    /// <summary>
    /// The precalculated "utilization time per week" value (for theagreed time metrics vs utilization time)
    /// </summary>
    public WeekRule UTWeekRuleHours
    {
      get { return utWeekRule; }
      set { utWeekRule = value; }
    }

    /// <summary>
    /// The rule rows for the period
    /// </summary>
    public DataRow[] RuleDefRows
    {
      get { return ruleDefRows; }
      set { ruleDefRows = value; }
    }

    /// <summary>
    /// The agreed time as a time value
    /// </summary>
    public TimeSpan Time
    {
      get{ return time; }
    }

    /// <summary>
    /// The agreement detail summary rows for the agreed time, in order of acceding start date
    /// </summary>
    public IList<DataRow> AgreementDetailRows
    {
      get { return agreementDetailRows; }
      set{ agreementDetailRows = value; }
    }

    /// <summary>
    /// The week schedules for this agreed time. Hashtable where key is
    /// week numbers, and value is a Week rec. May be null if no week schedules are defined. 
    /// This is used for agreed times in shift scheduling.
    /// </summary>
    public Hashtable WeekSchedules
    {
      get { return weekSchedules; }
    }

    /// <summary>
    /// The first date of the schedule when the week schedules are defined. 
    /// Useful for shift scheduling.
    /// </summary>
    public DateTime ScheduleStartDate
    {
      get { return scheduleStartDate; }
    }
    #endregion

    /// <summary>
    /// Creates a new instance of the AgreedTime class.
    /// </summary>
    /// <param name="startDate">When the agreed time starts</param>
    /// <param name="endDate">When the agreed time ends</param>
    /// <param name="weeksInCycle">The number of weeks in one cycle</param>
    /// <param name="hours">The agreed number of hours - used if no schedule is specified.</param>
    /// <param name="weekSchedules">The week schedules defined for this agreed time, or null if no schedule is defined</param>
    /// <param name="scheduleStartDate">For shift scheduling, the start date of the -all- week schedules defined for the agreed time
    /// (not just the start date of teh agreed time).</param>
    public AgreedTime(DateTime startDate, DateTime endDate, int weeksInCycle, double hours, 
      Hashtable weekSchedules, DateTime scheduleStartDate)
		{
			this.startDate = startDate;
			this.endDate = endDate;
			this.weeksInCycle = weeksInCycle;
			this.hours = hours;
			// Time is derived from hours here because the property setter is bypassed; for example
			// 37.5 hours gives a Time of 1 day, 13 hours and 30 minutes.
			this.time = TimeSpan.FromHours(this.hours);
			this.agreementDetailRows = null;

      // Init the extra values with defaults
      dayRuleHours = 0;
      // Both week rules start as zeroed values rather than null, so callers can read WeekRuleHours
      // and UTWeekRuleHours before any precalculation has run.
      weekRule = new WeekRule(0, false, 0);
      utWeekRule = new WeekRule(0, false, 0);

      // A null weekSchedules means no schedule, and together with zero hours it makes the agreed
      // time count as empty (see IsEmpty).
      this.weekSchedules = weekSchedules;
      this.scheduleStartDate = scheduleStartDate;
      ruleDefRows = null;
    }

    /// <summary>
		/// Determines if a certain date is within this agreed
		/// time's "reign".
		/// </summary>
		/// <param name="date"></param>
		/// <returns></returns>
		public bool CountsFor(DateTime date)
		{
			// Both ends are inclusive, so a date equal to endDate still counts; with time-of-day
			// parts, a time later than endDate on the same day does not.
			return (date >= startDate && date <= endDate);
		}

		/// <summary>
		/// Determines if there is no actually agreed time value specified.
		/// I.e. if this is an "empty" agreed time.
		/// </summary>
    /// <remarks>An agreed time is empty if both the Hours property is 0 and the WeekSchedules property is null.</remarks>
		public bool IsEmpty
		{
			// An agreed time that has a schedule but zero hours is not empty; both conditions must
			// hold.
			get { return hours == 0 && weekSchedules == null; }
		}

		/// <summary>
		/// Overrides Object.ToString().
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			return String.Format("{0} - {1} : {2}", startDate.ToShortDateString(), endDate.ToShortDateString(), hours);
		}

    /// <summary>
    /// Gets an empty agreed time.
    /// </summary>
    public static AgreedTime Empty
    {
      // An empty agreed time == hours are 0. If hours are 0, startdate and enddate are inconsequential
      get { return new AgreedTime(DateTime.MinValue, DateTime.MinValue, 0, 0.0, null, DateTime.MinValue); }
    }

    /// <summary>
    /// Finds the appropriate agreed time for the specified date.
    /// </summary>
    /// <param name="date"></param>
    /// <param name="agreedTimes"></param>
    /// <returns></returns>
    public static AgreedTime FindCurrent(DateTime date, IList<AgreedTime> agreedTimes)
    {
      // The first period in list order that covers the date wins, so with overlapping periods the
      // list order decides. A null list throws.
      foreach (AgreedTime at in agreedTimes)
      {
        if(date >= at.startDate && date <= at.endDate)
        {
          return at;
        }
      }

      // When no period matches, an empty agreed time is returned rather than null.
      return Empty;
    }
  }
}
