/*
 * Holds a weekly hours rule: the hour amount, whether it applies as an average over cycles, and a
 * flex allowance, stored as given without checks.
 */
namespace JALLEVIO.BRARALIX.Common
{
	/// <summary>
	/// Summary description for WeekRule.
	/// </summary>
	public struct WeekRule
	{
		private double hours;
		private bool averageOfCycles;
		private double flexHours;

		public double Hours
		{
			set
			{
				hours = value;
			}
			get
			{
				return hours;
			}
		}
		public bool AverageOfCycles
		{
			set
			{
				averageOfCycles = value;
			}
			get
			{
				return averageOfCycles;
			}
		}
		public double FlexHours
		{
			set
			{
				flexHours = value;
			}
			get
			{
				return flexHours;
			}
		}


		public WeekRule(double hours, bool averageOfCycles, double flexHours)
		{
			this.hours = hours;
			this.averageOfCycles = averageOfCycles;
			this.flexHours = flexHours;
		}
	}
}
