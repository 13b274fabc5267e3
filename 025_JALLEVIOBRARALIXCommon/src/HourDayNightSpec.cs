/*
 * Holds agreed and worked hours, each split into morning, day and night parts, either counted from
 * two TimeStringCol values or passed in directly. It offers totals and the portion of worked
 * morning or night hours covered by the agreement.
 */
using System;


namespace JALLEVIO.BRARALIX.Common
{
	/// <summary>
	/// Summary description for HourDayNightSpec.
	/// </summary>
	public class HourDayNightSpec
	{
		private double agrMorningHours;
		private double agrDayHours;
		private double agrNightHours;
		private double morningHours;
		private double dayHours;
		private double nightHours;

	
		public double AgrMorningHours
		{
			set
			{
				agrMorningHours = value;
			}
			get
			{
				return agrMorningHours;
			}
		}
		public double AgrDayHours
		{
			set
			{
				agrDayHours = value;
			}
			get
			{
				return agrDayHours;
			}
		}
		public double AgrNightHours
		{
			set
			{
				agrNightHours = value;
			}
			get
			{
				return agrNightHours;
			}
		}
		public double MorningHours
		{
			set
			{
				morningHours = value;
			}
			get
			{
				return morningHours;
			}
		}
		public double DayHours
		{
			set
			{
				dayHours = value;
			}
			get
			{
				return dayHours;
			}
		}
		public double NightHours
		{
			set
			{
				nightHours = value;
			}
			get
			{
				return nightHours;
			}
		}

		public double TotalHours
		{
			get
			{
				return this.morningHours + this.dayHours + this.nightHours;
			}
		}
		public double TotalAgrHours
		{
			get
			{
				return this.agrMorningHours + this.agrDayHours + this.agrNightHours;
			}
		}


		public HourDayNightSpec(TimeStringCol agreed, TimeStringCol worked)
		{
			// Each TimeStringCol fills its own three parts through out parameters: the agreed
			// value fills the agreed fields and the worked value fills the worked fields.
			agreed.CountDayTimeHours(out agrMorningHours, out agrDayHours, out agrNightHours);
			worked.CountDayTimeHours(out morningHours, out dayHours, out nightHours);
		}

		public HourDayNightSpec(double agrMorningHours, double agrDayHours, double agrNightHours, double morningHours, double dayHours, double nightHours)
		{
			this.agrMorningHours = agrMorningHours;
			this.agrDayHours = agrDayHours;
			this.agrNightHours = agrNightHours;
			this.morningHours = morningHours;
			this.dayHours = dayHours;
			this.nightHours = nightHours;
		}

		/// <summary>
		/// Worked night hours are counted only up to the agreed amount; for example, 8 agreed and 6
		/// worked gives 6, and 5 agreed and 7 worked gives 5.
		/// </summary>
		public double GetNightAgrWorkedHours()
		{
			return Math.Min(this.agrNightHours, this.nightHours);
		}

		/// <summary>
		/// Same capping rule as for night hours, applied to the morning parts.
		/// </summary>
		public double GetMorningAgrWorkedHours()
		{
			return Math.Min(this.agrMorningHours, this.morningHours);
		}
	}
}
