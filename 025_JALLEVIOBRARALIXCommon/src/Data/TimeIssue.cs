/*
 * Describes one time deviation, with display text, an IssueType, a value in whole minutes and two
 * flags, and decides through IsFilteredOut whether IssueFilterSettings hide it. The TimeSpan
 * constructor chains to the basic one and then sets the value. IsFilteredOut reads that value for
 * Time, Break, Arrival and Departure issues, so those issues need it set.
 */
using System;

namespace JALLEVIO.BRARALIX.Common.Data {
  public struct TimeIssue {
    #region private vars
    private string text;
    private IssueType type;
    private object issueValue;
    private bool isOverFlexTime;
    private bool isApproved;
    #endregion // private vars

    #region properties
    public string Text {
      get { return text; }
      set { text = value; }
    }

    public IssueType Type {
      get { return type; }
      set { type = value; }
    }

    public object IssueValue {
      get { return issueValue; }
      set { issueValue = value; }
    }

    public bool IsOverFlexTime {
      get { return isOverFlexTime; }
      set { isOverFlexTime = value; }
    }

    public bool IsApproved {
      get { return isApproved; }
      set { isApproved = value; }
    }
    #endregion // properties

    #region constructor
    /// <summary>
    /// Constructor.
    /// </summary>
    /// <param name="text"></param>
    /// <param name="type"></param>
    /// <param name="isOverFlexTime"></param>
    /// <param name="isApproved"></param>
    public TimeIssue(string text, IssueType type, bool isOverFlexTime, bool isApproved) {
      // Assigning a fresh default instance sets every field, leaving issueValue null until the
      // TimeSpan constructor fills it.
      this = new TimeIssue();
      this.text = text;
      this.type = type;
      this.isOverFlexTime = isOverFlexTime;
      this.isApproved = isApproved;
    }

    /// <summary>
    /// Constructor.
    /// </summary>
    /// <param name="text"></param>
    /// <param name="type"></param>
    /// <param name="value">TimeSpan value converted to int using TotalMinutes</param>
    /// <param name="isOverFlexTime"></param>
    /// <param name="isApproved"></param>
    public TimeIssue(string text, IssueType type, TimeSpan value, bool isOverFlexTime, bool isApproved) 
      : this(text, type, isOverFlexTime, isApproved) {

      // The int cast drops the fraction toward zero: 90.9 minutes gives 90 and -2.5 gives -2.
      this.issueValue = (int)value.TotalMinutes;
    }
    #endregion // constructor

    public override string ToString() {
      return text;
    }

    /// <summary>
    /// Returns true when the issue should be hidden, with checks in order. An obsolete unapproved
    /// issue is always shown; OnlyOverFlexTime hides issues without the flex flag except NoData;
    /// OnlyNotApproved hides approved ones. For the four value types, an issue is hidden when its
    /// check is off or its value lies inside the tolerance band. With LessThenPlanned 15 and
    /// MoreThenPlanned 10, a value of -12 is hidden and 11 is shown. Other types are shown.
    /// </summary>
    public bool IsFilteredOut(IssueFilterSettings filter) {
      if (type == IssueType.Obsolete && !this.isApproved)   // never filter out obsolete and unapproved
        return false;
      if (type != IssueType.NoData && filter.OnlyOverFlexTime && !isOverFlexTime)
        return true;
      if (filter.OnlyNotApproved && this.isApproved)
        return true;
      if (type == IssueType.Time) {
        if (!filter.CheckWorkTime || (int)this.issueValue >= - filter.LessThenPlanned && (int)this.issueValue <= filter.MoreThenPlanned)
          return true;
      }
      else if (type == IssueType.Break) {
        if (!filter.CheckBreaks || (int)this.issueValue >= - filter.ShorterBreak && (int)this.issueValue <= filter.LongerBreak)
          return true;
      }
      else if (type == IssueType.Arrival) {
        if (!filter.CheckArrDep || (int)this.issueValue >= - filter.EarlyArrival && (int)this.issueValue <= filter.LateArrival)
          return true;
      }
      else if (type == IssueType.Departure) {
        if (!filter.CheckArrDep || (int)this.issueValue >= - filter.EarlyDeparture && (int)this.issueValue <= filter.LateDeparture)
          return true;
      }
      return false;
    }

  }

}
