/*
 * Represents an inclusive date range as a mutable value type, with membership, overlap, full-month
 * and full-week checks and text formatting. Overlap checking is delegated to
 * CommonFunctions.TimesIntersect.
 */
using System;


namespace JALLEVIO.BRARALIX.Common
{
	/// <summary>
	/// Summary description for DatePeriod.
	/// </summary>
	public struct DatePeriod
	{
		private DateTime startDate;
		private DateTime endDate;


		public DateTime StartDate
		{
			set
			{
				startDate = value;
			}
			get
			{
				return startDate;
			}
		}
		public DateTime EndDate
		{
			set
			{
				endDate = value;
			}
			get
			{
				return endDate;
			}
		}
		/// <summary>
		/// Taken as end minus start, so a period of a single day has zero length and a reversed
		/// period has a negative one.
		/// </summary>
		public TimeSpan Length
		{
			get
			{
				return endDate - startDate;
			}
		}


		public DatePeriod(DateTime startDate, DateTime endDate)
		{
			this.startDate = startDate;
			this.endDate = endDate;
		}


		public override string ToString()
		{
			return this.ToString(null, " - ");
		}
		/// <summary>
		/// A null dateFormat falls back to the culture's short date for both ends.
		/// </summary>
		public string ToString(string dateFormat, string separator)
		{
			if (dateFormat != null)
				return string.Format("{0}{1}{2}", this.startDate.ToString(dateFormat), separator, this.endDate.ToString(dateFormat));
			else
				return string.Format("{0}{1}{2}", this.startDate.ToShortDateString(), separator, this.endDate.ToShortDateString());
		}

		public bool CoversDate(DateTime date)
		{
			return (date >= this.startDate) && (date <= this.endDate);
		}

		public bool Overlaps(DatePeriod datePeriod)
		{
			return CommonFunctions.TimesIntersect(this.startDate, this.endDate, datePeriod.StartDate, datePeriod.EndDate, false);
		}

		/// <summary>
		/// True only when both ends lie in the same month, the day before the start falls in a
		/// different month (so the start is the 1st), and the day after the end falls in a
		/// different month (so the end is the last day).
		/// </summary>
		public bool IsFullMonth()
		{
			int startMonth = this.startDate.Month;
			int finishMonth = this.endDate.Month;

			if (startMonth == finishMonth)
				if (startMonth != this.startDate.AddDays(-1).Month)
					if (finishMonth != this.endDate.AddDays(1).Month)
						return true;
			return false;
		}

		public bool IsFullWeek()
		{
			if ((startDate.DayOfWeek == DayOfWeek.Monday) && (endDate.DayOfWeek == DayOfWeek.Sunday))
			{
				// Requires exactly six days between the two values, so a Monday and the following
				// Sunday with different times of day do not qualify.
				if (endDate.Subtract(startDate).TotalDays == 6)
				{
					return true;
				}
			}

			return false;
		}
	}
}
