/*
 * Models one pay period as a list of time strings plus a type, a display name, an internal name
 * and tariff settings, and it prices and trims that time. The length field holds TimeSpan.MinValue
 * to mean "derive the length from the time strings"; any other value is a fixed length, which the
 * manual and bonus factories set. The constructors and factories fill in type, names and tariffs
 * either directly, from a rule definition row, from a manual-pay row or from a TariffDef. The
 * time-set methods work through TimeStringCol and CommonFunctions, replace the string lists, and
 * reset length so that GetPeriodLength recomputes it. ApplyTariff and CalculateTimeBankHours turn
 * the settings into money and time-bank hours.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Windows.Forms;


namespace JALLEVIO.BRARALIX.Common.Data
{
	public class PayPeriod
	{
		#region Class Members

		/// <summary>
		/// Stays null after the parameterless constructor, so anything that builds a period that
		/// way must assign a list before time strings are added or read. Every factory does so.
		/// </summary>
		private IList<string> timePeriods;

		private PayPeriodTypes type;
		private ManualPayPeriodTypes manualType;

		private string name;
		private string intName;

		private PayTariffType tariffType;
		private double plusPeriodPay;

		private double tariff;
		private double timeBankTariff;

		private bool zeroIndex;
		private bool isNormalizable;

		private bool minus;
		/// <summary>
		/// When this is TimeSpan.MinValue, GetPeriodLength sums the time strings; any other value
		/// is returned as it stands.
		/// </summary>
		private TimeSpan length;
		private double calculatedSalary;
		private bool isOtherSum;

		private bool addToTimebank;

		private IList<DataRow> dataList;
        private bool hidden;

		#endregion

		#region Properties

		public bool IsNormalizable
		{
			get { return isNormalizable; }
			set { isNormalizable = value; }
		}

		public bool IsMinusTime { get { return minus; } set { minus = value; } }

		public IList<string> TimePeriods
		{
			get { return timePeriods; }
		}
		
		public bool AddToTimebank
		{
			get { return addToTimebank; }
			set { addToTimebank = value; }
		}

		public double CalculatedSalary
		{
			get { return calculatedSalary; }
			set { calculatedSalary = value; }
		}

		public bool IsOtherSum
		{
			get { return isOtherSum; }
			set { isOtherSum = value; }
		}

		/// <summary>
		/// Created on first access, so the getter never returns null.
		/// </summary>
		public IList<System.Data.DataRow> DataList
		{
			get
			{
				if (dataList == null)
				{
					dataList = new List<System.Data.DataRow>();
				}

				return dataList;
			}
		}

        public bool Hidden
        {
            get { return hidden; }
            set { hidden = value; }
        }

		#endregion

		#region Constructors
		
		public PayPeriod()
		{
		}

		/// <summary>
		/// Create Normal time period that can be normalized and has no tariffs.
		/// </summary>
		/// <param name="timeString"></param>
		public PayPeriod(string timeString)
			: this()
		{
			// The defaults here, an Index tariff of 0 with zeroIndex off, make ApplyTariff return
			// its input unchanged.
			this.timePeriods = new List<string>();
			this.timePeriods.Add(timeString);

			this.tariffType = PayTariffType.Index;
			this.zeroIndex = false;
			this.tariff = 0;
			this.timeBankTariff = 0;
			this.plusPeriodPay = 0.0;
			this.minus = false;

			this.type = PayPeriodTypes.Normal;
			this.name = "Normal";
			this.intName = "Normal";
			this.isNormalizable = true;
			this.length = TimeSpan.MinValue;
			this.manualType = ManualPayPeriodTypes.Normal;

			this.addToTimebank = false;
			this.calculatedSalary = 0;
            this.hidden = false;
		}

		/// <summary>
		/// Copies the caller's strings into a new list, so later changes to the caller's list do
		/// not reach this period.
		/// </summary>
		public PayPeriod(IList<string> timePeriods, PayPeriodTypes type, string name)
		{
			this.timePeriods = new List<string>();
			this.AddTimePeriods(timePeriods);

			this.tariffType = PayTariffType.Index;
			this.zeroIndex = false;
			this.tariff = 0;
			this.timeBankTariff = 0;
			this.plusPeriodPay = 0.0;
			this.minus = false;

			this.type = type;
			this.name = name;
			this.intName = name;
			this.isNormalizable = true;
			this.length = TimeSpan.MinValue;
			this.manualType = ManualPayPeriodTypes.Normal;

			this.addToTimebank = false;
			this.calculatedSalary = 0;
            this.hidden = false;
		}

		/// <summary>
		/// Starts from the normal defaults of the single-string constructor and then overrides the
		/// type and both names.
		/// </summary>
		public PayPeriod(string timeString, PayPeriodTypes type, string name)
			: this(timeString)
		{
			this.type = type;
			this.name = name;
			this.intName = name;
		}

		public PayPeriod(string timeString, DataRow ruleDefRow)
			: this(timeString, ruleDefRow, 0)
		{
		}

		/// <summary>
		/// Starts from the normal defaults and then reads the type, name, tariff type, tariff and
		/// time-bank tariff from the rule row through RuleDefs. The shorter overload passes 0 as
		/// ruleStartHour.
		/// </summary>
		public PayPeriod(string timeString, DataRow ruleDefRow, double ruleStartHour)
			: this(timeString)
		{
			this.type = RuleDefs.GetPayPeriodType(ruleDefRow);
			this.name = RuleDefs.GetPayPeriodName(ruleDefRow, ruleStartHour);
			this.intName = RuleDefs.GetPayPeriodName(ruleDefRow, ruleStartHour);
			this.tariffType = RuleDefs.GetTariffType(ruleDefRow, ruleStartHour);
			this.tariff = RuleDefs.GetTariff(ruleDefRow, ruleStartHour);
			this.timeBankTariff = RuleDefs.GetTimeBankTariff(ruleDefRow, ruleStartHour);
		}

		public PayPeriod(IList<string> timePeriods, DataRow ruleDefRow)
			: this(timePeriods, ruleDefRow, 0)
		{
		}

		/// <summary>
		/// Repeats the defaults instead of chaining, so hidden keeps the field default of false.
		/// </summary>
		public PayPeriod(IList<string> timePeriods, DataRow ruleDefRow, double ruleStartHour)
		{
			this.timePeriods = new List<string>();
			this.AddTimePeriods(timePeriods);

			this.zeroIndex = false;
			this.plusPeriodPay = 0.0;
			this.minus = false;

			this.isNormalizable = true;
			this.length = TimeSpan.MinValue;
			this.manualType = ManualPayPeriodTypes.Normal;

			this.addToTimebank = false;
			this.calculatedSalary = 0;

			this.type = RuleDefs.GetPayPeriodType(ruleDefRow);
			this.name = RuleDefs.GetPayPeriodName(ruleDefRow, ruleStartHour);
			this.intName = RuleDefs.GetPayPeriodName(ruleDefRow, ruleStartHour);
			this.tariffType = RuleDefs.GetTariffType(ruleDefRow, ruleStartHour);
			this.tariff = RuleDefs.GetTariff(ruleDefRow, ruleStartHour);
			this.timeBankTariff = RuleDefs.GetTimeBankTariff(ruleDefRow, ruleStartHour);
		}

		#endregion

		#region Static Methods

		/// <summary>
		/// Builds a manual-pay period that has no time strings and a fixed length read from the
		/// row. A zero length becomes one hour, and a negative length marks the period as minus
		/// time. The TB manual type sets addToTimebank, which makes ApplyTariff return 0 for the
		/// period.
		/// </summary>
		public static PayPeriod BuildManualPeriod(DataRow manualPayRow, string countryCode)
		{
			PayPeriod manualPayPeriod = new PayPeriod();
			manualPayPeriod.type = PayPeriodTypes.Manual;
			manualPayPeriod.manualType = ManualPay.GetType(manualPayRow);
			manualPayPeriod.length = ManualPay.GetHours(manualPayRow);
			if (manualPayPeriod.length == TimeSpan.Zero)
			{
				manualPayPeriod.length = new TimeSpan(1, 0, 0);
			}

			manualPayPeriod.Name = ManualPay.GetShortName(manualPayRow, countryCode);
			manualPayPeriod.IntName = ManualPay.GetIntShortName(manualPayRow);
			manualPayPeriod.TariffType = ManualPay.GetTariffType(manualPayRow);
			manualPayPeriod.Tariff = ManualPay.GetTariff(manualPayRow);
			manualPayPeriod.minus = manualPayPeriod.length < TimeSpan.Zero;

			manualPayPeriod.timePeriods = new List<string>();
			manualPayPeriod.timeBankTariff = 0;
			manualPayPeriod.isNormalizable = true;
			manualPayPeriod.addToTimebank = manualPayPeriod.manualType == ManualPayPeriodTypes.TB;

			return manualPayPeriod;
		}

		/// <summary>
		/// Builds a bonus period with a fixed length and the OtherSum tariff type. ApplyTariff
		/// therefore returns the per-hour bonus itself: a tariff of 150 gives 150 whatever value is
		/// passed, and a tariff of 0 returns the value unchanged.
		/// </summary>
		public static PayPeriod BuildBonusPeriod(TimeSpan bonusPeriodLength, double bonusSalPerHour)
		{
			PayPeriod bonusPayPeriod = new PayPeriod();
			bonusPayPeriod.Type = PayPeriodTypes.Bonus;

			bonusPayPeriod.length = bonusPeriodLength;
			bonusPayPeriod.Name = Resources.GetString(PayPeriodTypes.Bonus.ToString());
			bonusPayPeriod.IntName = PayPeriodTypes.Bonus.ToString();
			bonusPayPeriod.TariffType = PayTariffType.OtherSum;
			bonusPayPeriod.Tariff = bonusSalPerHour;
			bonusPayPeriod.IsMinusTime = bonusPayPeriod.length < TimeSpan.Zero;

			bonusPayPeriod.timePeriods = new List<string>();
			bonusPayPeriod.TimeBankTariff = 0;
			bonusPayPeriod.IsNormalizable = true;
			bonusPayPeriod.AddToTimebank = false;

			return bonusPayPeriod;
		}

		/// <summary>
		/// Creates a single-string period of type ShiftRole and takes its tariff type, amount and
		/// other-sum flag from the TariffDef. The "ShiftRole_" prefix on IntName is what
		/// GetSortedKey groups shift roles by.
		/// </summary>
		public static PayPeriod BuildShiftRolePeriod(string oneTimeString, PayPeriodTypes payPeriodTypes,
			string shiftRolePeriodName, TariffDef tariff)
		{
			PayPeriod shiftRolePeriod = new PayPeriod(oneTimeString, PayPeriodTypes.ShiftRole, shiftRolePeriodName);
			shiftRolePeriod.TariffType = tariff.GetTariffType();
			shiftRolePeriod.Tariff = tariff.CountTariff();
			shiftRolePeriod.IsOtherSum = tariff.IsOtherSum;
			shiftRolePeriod.IntName = "ShiftRole_" + shiftRolePeriod.Name;
			
			return shiftRolePeriod;
		}

		#endregion

		#region Methods

		public void AddTimePeriod(string timeString)
		{
			this.timePeriods.Add(timeString);
		}

		public void AddTimePeriods(IList<string> timeStrings)
		{
			foreach (string timeString in timeStrings)
			{
				this.timePeriods.Add(timeString);
			}
		}

		public void AddTimePeriod(TimeSpan startTime, TimeSpan endTime)
		{
			this.timePeriods.Add(CommonFunctions.BuildTimeString(startTime, endTime, TimeSpan.Zero));
		}

		/// <summary>
		/// A zero-index period, or a manual period that goes to the time bank, pays 0, and a tariff
		/// of 0 returns the value unchanged. Index tariffs multiply and Fixed tariffs replace or
		/// add. Any other tariff type returns the tariff alone.
		/// </summary>
		public decimal ApplyTariff(decimal applyToValue)
		{
			if ((zeroIndex == true) || ((type == PayPeriodTypes.Manual) && (addToTimebank == true)))
			{
				return 0;
			}

			if (this.tariff != 0)
			{
				if (this.tariffType == PayTariffType.Index)
				{
					// && binds tighter than ||, so this reads as FullNormalTime, or SHIFT, or
					// (ShiftRole and other sum). Example: with value 100 and tariff 0.5, a Normal
					// period gives 50 when FullNormalTime is on and 150 when it is off.
					if (Configuration.Options.FullNormalTime || this.type == PayPeriodTypes.SHIFT ||
						this.type == PayPeriodTypes.ShiftRole && this.isOtherSum)
					{
						if (this.type != PayPeriodTypes.MoreTime)
						{
							// Absence keeps the +1 even in this branch, and a tariff of -1 yields
							// 0.
							if (this.type == PayPeriodTypes.Absence)
							{
								if (this.tariff != -1)
								{
									return applyToValue * (decimal)(this.tariff + 1);
								}
								else
								{
									return 0;
								}
							}
							else
							{
								return applyToValue * (decimal)this.tariff;
							}
						}
						else
						{
							return applyToValue * (decimal)(this.tariff + 1);
						}
					}
					else
					{
						return applyToValue * (decimal)(this.tariff + 1);
					}
				}
				else if (this.tariffType == PayTariffType.Fixed)
				{
					if (Configuration.Options.FullNormalTime || this.type == PayPeriodTypes.SHIFT)
					{
						if (this.type != PayPeriodTypes.MoreTime)
						{
							return (decimal)this.tariff;
						}
						else
						{
							return applyToValue + (decimal)this.tariff;
						}
					}
					else
					{
						return applyToValue + (decimal)this.tariff;
					}
				}
				else
				{
					return (decimal)this.tariff;
				}
			}
			else
			{
				return applyToValue;
			}
		}

		/// <summary>
		/// Hours come from GetPeriodLength, so a minus period gives negative hours. With
		/// addToTimebank off, the raw hours are returned. Otherwise 8 hours with a time-bank tariff
		/// of 0.5 gives 4 under FullNormalTime, and 12 without it or for a manual TB period.
		/// </summary>
		public double CalculateTimeBankHours()
		{
			double payPeriodHours = this.GetPeriodLength().TotalHours;

			double timeBankHours;

			if (!addToTimebank)
			{
				timeBankHours = payPeriodHours;
			}
			else
			{
				if (Configuration.Options.FullNormalTime && !(type == PayPeriodTypes.Manual && manualType == ManualPayPeriodTypes.TB))
				{
					timeBankHours = payPeriodHours * this.timeBankTariff;
				}
				else
				{
					timeBankHours = payPeriodHours * (1 + this.timeBankTariff);
				}
			}

			return timeBankHours;
		}

		#endregion

		#region Properties

		public PayPeriodTypes Type
		{
			get
			{
				return type;
			}
			set
			{
				type = value;
			}
		}

		public ManualPayPeriodTypes ManualType
		{
			get
			{
				return manualType;
			}
			set
			{
				manualType = value;
			}
		}

		public string Name
		{
			get
			{
				return name;
			}
			set
			{
				name = value;
			}
		}

		public string IntName
		{
			get
			{
				return intName;
			}
			set
			{
				intName = value;
			}
		}

		public PayTariffType TariffType
		{
			get
			{
				return tariffType;
			}
			set
			{
				tariffType = value;
			}
		}

		public double Tariff
		{
			get
			{
				return tariff;
			}
			set
			{
				tariff = value;
			}
		}

		public double TimeBankTariff
		{
			get
			{
				return timeBankTariff;
			}
			set
			{
				timeBankTariff = value;
			}
		}

		public double PlusPeriodPay
		{
			get
			{
				return plusPeriodPay;
			}
			set
			{
				plusPeriodPay = value;
			}
		}

		public bool ZeroIndex
		{
			get
			{
				return zeroIndex;
			}
			set
			{
				zeroIndex = value;
			}
		}

		#endregion

		#region Methods

		public string GetTimePeriodString()
		{
			// Time strings take precedence over a fixed length whenever any exist.
			if (this.timePeriods.Count == 0)
			{
				if (this.length > TimeSpan.MinValue)
				{
					// return virtual string
					return CommonFunctions.BuildHoursMinsString(this.length);
				}
				else
				{
					// return arrowed string
					return "*";
				}
			}
			else
			{
				// return string with time periods
				return CommonFunctions.BuildTimePeriodsString(this.timePeriods, minus);
			}
		}

		/// <summary>
		/// A fixed length is returned as stored, with its sign already set by the factories. Only a
		/// derived length is negated for minus periods.
		/// </summary>
		public TimeSpan GetPeriodLength()
		{
			if (this.length == TimeSpan.MinValue)
			{
				TimeSpan periodLength = CommonFunctions.CalculateTotalTime(this.timePeriods);

				if (minus)
					return -periodLength;
				else
					return periodLength;
			}
			else
			{
				return this.length;
			}
		}

		/// <summary>
		/// Builds an ordering key. Manual periods start with "M_", bonus periods with "B_", shift
		/// roles with "01_" plus IntName, and all others with the two-digit type number. Tariffs
		/// are scaled by 10000 and padded to five digits: a type numbered 3 with a tariff of 0.5
		/// and a time-bank tariff of 0 gives "03_05000_00000".
		/// </summary>
		public string GetSortedKey()
		{
			if (this.type == PayPeriodTypes.Manual)
			{
				return string.Format("M_{0:00}_{1:00000}_{2:00000}",
					(int)manualType, tariff * 10000, timeBankTariff * 10000);
			}
			else if (this.type == PayPeriodTypes.Bonus)
			{
				return string.Format("B_{0:00}", (int)type);
			}
			else if (this.type == PayPeriodTypes.ShiftRole)
			{
				return string.Format("01_{0}_{1:00000}", intName, tariff * 10000);
			}
			else
			{
				return string.Format("{0:00}_{1:00000}_{2:00000}",
					(int)type, tariff * 10000, timeBankTariff * 10000);
			}
		}

		/// <summary>
		/// Replaces the type's enum name inside the name with its resource text. When Resources
		/// returns null, the name comes back unchanged.
		/// </summary>
		public string GetLocalizedName()
		{
			string typeName = type.ToString();
			string localizedTypeName = Resources.GetString(typeName);

			if (localizedTypeName != null)
			{
				return name.Replace(typeName, localizedTypeName);
			}
			else
			{
				return name;
			}
		}

		public void NormalizeTimePeriods()
		{
			// Periods that are not normalizable keep their overlapping strings; normalizable ones
			// get a new list.
			if (this.isNormalizable)
			{
				this.timePeriods = CommonFunctions.RemoveTimeIntersections(this.timePeriods);
			}
		}

		/// <returns>True - if any time left after cutting,
		/// False - if nothing left.</returns>
		public bool RemoveTimePeriods(IList<string> timePeriodsToRemove)
		{
			// Every existing string is cut by all the strings to remove. Only pieces with positive
			// length survive, so a string that is fully covered disappears. An empty removal list
			// changes nothing and returns true, even if the period has no strings.
			bool empty = true;

			if (timePeriodsToRemove.Count > 0)
			{
				IList<string> newTimePeriods = new List<string>();

				foreach (string oldTimeString in this.timePeriods)
				{
					TimeStringCol payPeriodTime = new TimeStringCol(oldTimeString);

					payPeriodTime = payPeriodTime.CutTimeStrings(timePeriodsToRemove);

					if (payPeriodTime.Length > TimeSpan.Zero)
					{
						empty = false;

						IList<string> payPeriodTimeStrings = payPeriodTime.ToTimeStringList(false);

						foreach (string payPeriodTimeString in payPeriodTimeStrings)
						{
							newTimePeriods.Add(payPeriodTimeString);
						}
					}
				}

				this.timePeriods = newTimePeriods;
			}
			else
			{
				empty = false;
			}

			// Also discards any fixed length, so the length is recomputed from the remaining
			// strings.
			this.length = TimeSpan.MinValue;

			return !empty;
		}

		/// <summary>
		/// Trims every pair of strings with TimeStringCol.RemoveIntersections. This period's
		/// strings are taken one at a time against the current list of payPeriod2, and that list is
		/// rebuilt after each one. Returns whether this period keeps any strings; if either list
		/// starts empty, nothing changes.
		/// </summary>
		public bool RemoveIntersections(ref PayPeriod payPeriod2)
		{
			if (this.timePeriods.Count > 0 && payPeriod2.timePeriods.Count > 0)
			{
				IList<string> thisTimePeriods = new List<string>();

				foreach (string oldTimeString1 in this.timePeriods)
				{
					TimeStringCol payPeriodTime1 = new TimeStringCol(oldTimeString1);
					IList<string> payPeriodTimePeriods2 = new List<string>();

					foreach (string oldTimeString2 in payPeriod2.timePeriods)
					{
						if (payPeriodTime1.Length > TimeSpan.Zero)
						{
							TimeStringCol payPeriodTime2 = new TimeStringCol(oldTimeString2);

							TimeStringCol.RemoveIntersections(ref payPeriodTime1, ref payPeriodTime2);

							if (payPeriodTime2.Length > TimeSpan.Zero)
							{
								IList<string> payPeriodTeimeStrings2 = payPeriodTime2.ToTimeStringList(false);

								foreach (string payPeriodTimeString2 in payPeriodTeimeStrings2)
								{
									payPeriodTimePeriods2.Add(payPeriodTimeString2);
								}
							}
						}
						else
						{
							// This string has no time left, so the rest of payPeriod2's strings
							// are carried over untouched.
							payPeriodTimePeriods2.Add(oldTimeString2);
						}
					}

					// Replaced after each of this period's strings, so the next one is matched
					// against the already trimmed list. payPeriod2 is a class, so the caller sees
					// this change through the field itself.
					payPeriod2.timePeriods = payPeriodTimePeriods2;

					if (payPeriodTime1.Length > TimeSpan.Zero)
					{
						IList<string> payPeriodTimeStrings1 = payPeriodTime1.ToTimeStringList(false);

						foreach (string payPeriodTimeString1 in payPeriodTimeStrings1)
						{
							thisTimePeriods.Add(payPeriodTimeString1);
						}
					}
				}

				this.timePeriods = thisTimePeriods;

				this.length = TimeSpan.MinValue;
				payPeriod2.length = TimeSpan.MinValue;
			}

			return (this.timePeriods.Count > 0);
		}

		public bool RemoveTimePeriodsOutsideTS(string neededTimeString)
		{
			return this.removeTimePeriodsOutsideTS(new TimeStringCol(neededTimeString));
		}

		public bool RemoveTimePeriodsOutsideTS(IList<string> neededTimeStrings)
		{
			return this.removeTimePeriodsOutsideTS(TimeStringCol.FromTimeStringList(neededTimeStrings));
		}

		/// <summary>
		/// Whatever remains of this period's time after RemoveIntersections with the needed time is
		/// cut away by RemoveTimePeriods. The result tells whether anything is left.
		/// </summary>
		private bool removeTimePeriodsOutsideTS(TimeStringCol neededTime)
		{
			TimeStringCol payPeriodTime = TimeStringCol.FromTimeStringList(this.timePeriods);

			TimeStringCol.RemoveIntersections(ref payPeriodTime, ref neededTime);

			IList<string> outsidePayPeriodTimeStrings = payPeriodTime.ToTimeStringList(false);

			return this.RemoveTimePeriods(outsidePayPeriodTimeStrings);
		}

		public void CutAndEat(PayPeriod payPeriod2)
		{
			// Eat runs only when this period keeps time after trimming and payPeriod2 still has a
			// nonzero length. Both lists are then rebuilt with ToTimeStringList(true), and both
			// lengths are reset.
			if (this.RemoveIntersections(ref payPeriod2) && payPeriod2.GetPeriodLength() != TimeSpan.Zero)
			{
				TimeStringCol thisPayPeriodTime = TimeStringCol.FromTimeStringList(this.timePeriods);
				TimeStringCol payPeriodTime2 = TimeStringCol.FromTimeStringList(payPeriod2.timePeriods);

				thisPayPeriodTime.Eat(ref payPeriodTime2);

				this.timePeriods = thisPayPeriodTime.ToTimeStringList(true);
				payPeriod2.timePeriods = payPeriodTime2.ToTimeStringList(true);

				this.length = TimeSpan.MinValue;
				payPeriod2.length = TimeSpan.MinValue;
			}
		}

		public bool IsEmpty()
		{
			// Looks only at the time strings, never at a fixed length.
			return CommonFunctions.IsZeroTimeString(this.timePeriods);
		}

		/// <summary>
		/// Periods of the same sign simply gain the other period's strings, overlaps included.
		/// Periods of opposite sign are cut against each other through CutAndEat. Returns whether
		/// this period's length is still nonzero.
		/// </summary>
		public bool JoinTimePeriod(PayPeriod payPeriodToJoin)
		{
			if (this.IsMinusTime == payPeriodToJoin.IsMinusTime)
			{
				this.AddTimePeriods(payPeriodToJoin.TimePeriods);
			}
			else
			{
				this.CutAndEat(payPeriodToJoin);
			}

			return this.GetPeriodLength() != TimeSpan.Zero;
		}

		public void SetTimePeriods(IList<string> timePeriods)
		{
			// Keeps the caller's list itself rather than a copy, so later edits to that list
			// change this period.
			this.timePeriods = timePeriods;
			this.length = TimeSpan.MinValue;
		}
		#endregion
	}
}
