/*
 * Carries one employee's values for one day: text and TimeSpan pairs for agreed, planned,
 * registered, worked and paid time, a balance, lists of issues, pay periods and extra-pay items,
 * and approval and time-bank flags. It is the cell type of RegDayPlan's day columns. Because it is
 * a struct, a value read from a cell is a copy, and changes take effect only when written back to
 * the cell.
 */
using System;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// In a default instance the strings and lists are null and the TimeSpans are zero, so readers
	/// of Issues, PayPeriods or ExtraPayReportItems must handle null.
	/// </summary>
	public struct RegDaySpec
	{
		private DateTime planDate;
		private int employeeID;
		private int departmentID;
		private string countryCode;
		private bool isHoliday;

		private string agreed;
		private TimeSpan agreedTime;
		private string planned;    // value from agreed or another plan
		private TimeSpan plannedTime;
		private string registered;
		private TimeSpan registeredTime;
		private string worked;
		private TimeSpan workedTime;
		private string paid;
		private TimeSpan paidTime;
		private int weeksInCycle;
		private int weekNr;

		/// <summary>
		/// The lists are references, so copies of the struct share the same list objects: adding to
		/// one copy's Issues changes what every copy sees.
		/// </summary>
		private IList<TimeIssue> issues;
		private IList<PayPeriod> payPeriods;
		private IList<ExtraPayReportItem> extraPayReportItems;

		private TimeSpan balanceTime;    // from time and pay table

        // timebank fields
        private double normalTBHours;
		private bool isApproved;
		private string approvedBy;
		private bool shouldUseTimebank;

		public DateTime PlanDate
		{
			get { return planDate; }
			set { planDate = value; }
		}
		public int EmployeeID
		{
			get { return employeeID; }
			set { employeeID = value; }
		}
		public int DepartmentID
		{
			get { return departmentID; }
			set { departmentID = value; }
		}
		public string CountryCode
		{
			get { return countryCode; }
			set { countryCode = value; }
		}
		public bool IsHoliday
		{
			get { return isHoliday; }
			set { isHoliday = value; }
		}
		public string Agreed
		{
			get { return agreed; }
			set { agreed = value; }
		}
		public TimeSpan AgreedTime
		{
			get { return agreedTime; }
			set { agreedTime = value; }
		}
		public string Planned
		{
			get { return planned; }
			set { planned = value; }
		}
		public TimeSpan PlannedTime
		{
			get { return plannedTime; }
			set { plannedTime = value; }
		}

		/// <summary>
		/// Computed on each read from the planned string through CommonFunctions.RemoveBreakPlan;
		/// nothing is stored, and there is no setter.
		/// </summary>
		public string PlannedNoBreakPlan
		{
			get { return CommonFunctions.RemoveBreakPlan(this.planned); }
		}

		public string Registered
		{
			get { return registered; }
			set { registered = value; }
		}
		public TimeSpan RegisteredTime
		{
			get { return registeredTime; }
			set { registeredTime = value; }
		}

		public string Worked
		{
			get { return worked; }
			set { worked = value; }
		}

		public TimeSpan WorkedTime
		{
			get { return workedTime; }
			set { workedTime = value; }
		}

		public string Paid
		{
			get { return paid; }
			set { paid = value; }
		}

		public TimeSpan PaidTime
		{
			get { return paidTime; }
			set { paidTime = value; }
		}

		public int WeeksInCycle
		{
			get { return weeksInCycle; }
			set { weeksInCycle = value; }
		}
		public int WeekNr
		{
			get { return weekNr; }
			set { weekNr = value; }
		}

		public IList<TimeIssue> Issues
		{
			get { return issues; }
			set { issues = value; }
		}

		public IList<PayPeriod> PayPeriods
		{
			get { return payPeriods; }
			set { payPeriods = value; }
		}

		public IList<ExtraPayReportItem> ExtraPayReportItems
		{
			get { return extraPayReportItems; }
			set { extraPayReportItems = value; }
		}

		public TimeSpan BalanceTime
		{
			get { return balanceTime; }
			set { balanceTime = value; }
		}

        public double NormalTBHours
		{
			get { return normalTBHours; }
			set { normalTBHours = value; }
		}

		/// <summary>
		/// Derived from BalanceTime: minus two hours gives "-", plus thirty minutes gives "+", and
		/// exactly zero gives an empty string.
		/// </summary>
		public string BalanceSign
		{
			get
			{
				if (balanceTime < TimeSpan.Zero)
					return "-";
				else if (balanceTime > TimeSpan.Zero)
					return "+";
				return string.Empty;
			}
		}

		public bool IsApproved
		{
			get { return isApproved; }
			set { isApproved = value; }
		}
		public string ApprovedBy
		{
			get { return approvedBy; }
			set { approvedBy = value; }
		}
		public bool ShouldUseTimebank
		{
			get { return shouldUseTimebank; }
			set { shouldUseTimebank = value; }
		}
	}
}
