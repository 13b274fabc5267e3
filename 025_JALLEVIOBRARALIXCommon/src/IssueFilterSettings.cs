/*
 * Holds the settings of an issue filter: three check flags (work time, arrival and departure,
 * breaks), each with integer tolerances, plus two restricting flags for over-flex-time and
 * not-approved issues. GetDefault creates an instance and runs LoadDefaultValues, which turns
 * every check off, zeroes every tolerance and turns both restricting flags on. ToString turns the
 * current settings into one localized, comma-separated summary line.
 */
using System;
using System.Text;
using System.Data;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common
{
	public class IssueFilterSettings
	{
		#region Class Members

		private bool checkWorkTime;

		private int lessThenPlanned;
		private int moreThenPlanned;

		private bool checkArrDep;

		private int earlyArrival;
		private int lateArrival;

		private int earlyDeparture;
		private int lateDeparture;

		private bool checkBreaks;

		private int shorterBreak;
		private int longerBreak;
		
		private bool onlyOverFlexTime;
		private bool onlyNotApproved;

		#endregion

		#region Constructors

		/// <summary>
		/// Leaves every field at the language default (flags false, tolerances 0). This differs
		/// from GetDefault, which turns both restricting flags on.
		/// </summary>
		public IssueFilterSettings()
		{
		}

		#endregion

		#region Properties

		public bool CheckWorkTime
		{
			get
			{
				return this.checkWorkTime;
			}
			set
			{
				this.checkWorkTime = value;
			}
		}

		public int LessThenPlanned
		{
			get
			{
				return this.lessThenPlanned;
			}
			set
			{
				this.lessThenPlanned = value;
			}
		}

		public int MoreThenPlanned
		{
			get
			{
				return this.moreThenPlanned;
			}
			set
			{
				this.moreThenPlanned = value;
			}
		}

		public bool CheckArrDep
		{
			get
			{
				return this.checkArrDep;
			}
			set
			{
				this.checkArrDep = value;
			}
		}

		public int EarlyArrival
		{
			get
			{
				return this.earlyArrival;
			}
			set
			{
				this.earlyArrival = value;
			}
		}

		public int LateArrival
		{
			get
			{
				return this.lateArrival;
			}
			set
			{
				this.lateArrival = value;
			}
		}

		public int EarlyDeparture
		{
			get
			{
				return this.earlyDeparture;
			}
			set
			{
				this.earlyDeparture = value;
			}
		}

		public int LateDeparture
		{
			get
			{
				return this.lateDeparture;
			}
			set
			{
				this.lateDeparture = value;
			}
		}

		public bool CheckBreaks
		{
			get
			{
				return this.checkBreaks;
			}
			set
			{
				this.checkBreaks = value;
			}
		}

		public int ShorterBreak
		{
			get
			{
				return this.shorterBreak;
			}
			set
			{
				this.shorterBreak = value;
			}
		}

		public int LongerBreak
		{
			get
			{
				return this.longerBreak;
			}
			set
			{
				this.longerBreak = value;
			}
		}

		public bool OnlyOverFlexTime
		{
			get
			{
				return this.onlyOverFlexTime;
			}
			set
			{
				this.onlyOverFlexTime = value;
			}
		}

		public bool OnlyNotApproved
		{
			get
			{
				return this.onlyNotApproved;
			}
			set
			{
				this.onlyNotApproved = value;
			}
		}

		#endregion

		#region Methods

		/// <summary>
		/// Writes every field, so it can also reset an instance that is already in use.
		/// </summary>
		public void LoadDefaultValues()
		{
			this.checkWorkTime = false;
			this.lessThenPlanned = 0;
			this.moreThenPlanned = 0;

			this.checkArrDep = false;
			this.earlyArrival = 0;
			this.lateArrival = 0;
			this.earlyDeparture = 0;
			this.lateDeparture = 0;

			this.checkBreaks = false;
			this.shorterBreak = 0;
			this.longerBreak = 0;

			this.onlyOverFlexTime = true;
			this.onlyNotApproved = true;
		}

		#endregion

		#region System.Object Overidens

		/// <summary>
		/// Parts appear in the order time, breaks, arrival, departure, over flex time, not
		/// approved, joined by ", ". A check with any tolerance above 0 shows as "Label:
		/// -low..+high", with each tolerance formatted by GetTimeText; otherwise only the label is
		/// shown, so negative tolerances are hidden.
		/// </summary>
		public override string ToString()
		{
			StringBuilder str = new StringBuilder();

			if (this.checkWorkTime)
			{
				if (this.lessThenPlanned > 0 || this.moreThenPlanned > 0)
				{
					str.AppendFormat("{0}: -{1}..+{2}",
						Resources.GetString("Time"),
						CommonFunctions.GetTimeText(this.lessThenPlanned),
						CommonFunctions.GetTimeText(this.moreThenPlanned));
				}
				else
				{
					str.AppendFormat("{0}",
						Resources.GetString("Time"));
				}
			}

			if (this.checkBreaks)
			{
				if (str.Length > 0) str.Append(", ");

				if (this.shorterBreak > 0 || this.longerBreak > 0)
				{
					str.AppendFormat("{0}: -{1}..+{2}",
						Resources.GetString("Break"),
						CommonFunctions.GetTimeText(this.shorterBreak),
						CommonFunctions.GetTimeText(this.longerBreak));
				}
				else
				{
					str.AppendFormat("{0}",
						Resources.GetString("Break"));
				}
			}

			if (this.checkArrDep)
			{
				// Arrival and departure always appear as two separate entries whenever this check
				// is on.
				if (str.Length > 0) str.Append(", ");

				if (this.earlyArrival > 0 || this.lateArrival > 0)
				{
					str.AppendFormat("{0}: -{1}..+{2}",
						Resources.GetString("ArrivalShort"),
						CommonFunctions.GetTimeText(this.earlyArrival),
						CommonFunctions.GetTimeText(this.lateArrival));
				}
				else
				{
					str.Append(Resources.GetString("ArrivalShort"));
				}

				if (str.Length > 0) str.Append(", ");

				if (this.earlyDeparture > 0 || this.lateDeparture > 0)
				{
					str.AppendFormat("{0}: -{1}..+{2}",
						Resources.GetString("DepartureShort"),
						CommonFunctions.GetTimeText(this.earlyDeparture),
						CommonFunctions.GetTimeText(this.lateDeparture));
				}
				else
				{
					str.Append(Resources.GetString("DepartureShort"));
				}
			}

			if (this.onlyOverFlexTime)
			{
				if (str.Length > 0) str.Append(", ");

				str.Append(Resources.GetString("OverFlexTime"));
			}

			if (this.onlyNotApproved)
			{
				if (str.Length > 0) str.Append(", ");

				str.Append(Resources.GetString("NotApproved"));
			}

			// Nothing is enabled, so the summary falls back to the None resource instead of an
			// empty string.
			if (str.Length == 0)
			{
				str.Append(Resources.GetString("None"));
			}

			return str.ToString();
		}

		#endregion

		#region Static Methods

		/// <summary>
		/// The defaults summarize as the OverFlexTime and NotApproved resources joined by ", ",
		/// because every check is off.
		/// </summary>
		public static IssueFilterSettings GetDefault()
		{
			IssueFilterSettings issueFilterSettings = new IssueFilterSettings();

			issueFilterSettings.LoadDefaultValues();

			return issueFilterSettings;
		}

		#endregion
	}
}
