/*
 * Groups a department ID with two time amounts, a base amount and an extra amount, in a mutable
 * value type whose copies are independent.
 */
using System;


namespace JALLEVIO.BRARALIX.Common
{
	/// <summary>
	/// Summary description for CalcAgreedWorkedTime.
	/// </summary>
	public struct CalcAgreedWorkedTime
	{
		private int departmentID;
		private TimeSpan hours;
		private TimeSpan plusHours;


		public int DepartmentID
		{
			set
			{
				departmentID = value;
			}
			get
			{
				return departmentID;
			}
		}
		public TimeSpan Hours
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
		public TimeSpan PlusHours
		{
			set
			{
				plusHours = value;
			}
			get
			{
				return plusHours;
			}
		}
		/// <summary>
		/// Computed on every read rather than stored, so it follows later property changes; for
		/// example 7:30 plus 1:00 gives 8:30, and a negative PlusHours lowers the total.
		/// </summary>
		public TimeSpan TotalHours
		{
			get
			{
				return hours + plusHours;
			}
		}


		public CalcAgreedWorkedTime(int departmentID, TimeSpan hours, TimeSpan plusHours)
		{
			this.departmentID = departmentID;
			this.hours = hours;
			this.plusHours = plusHours;
		}
	}
}
