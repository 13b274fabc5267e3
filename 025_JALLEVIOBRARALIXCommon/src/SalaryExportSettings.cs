/*
 * Records how hourly, agreed and fixed pay are each exported, as SalaryExportManners values, and
 * renders them as localized text.
 */
using System.Text;


namespace JALLEVIO.BRARALIX.Common
{
	/// <summary>
	/// Summary description for SalaryExportSettings.
	/// </summary>
	public struct SalaryExportSettings
	{
		private SalaryExportManners hourlyPayManner;
		private SalaryExportManners agreedPayManner;
		private SalaryExportManners fixedPayManner;

		public SalaryExportManners HourlyPayManner
		{
			set
			{
				hourlyPayManner = value;
			}
			get
			{
				return hourlyPayManner;
			}
		}
		public SalaryExportManners AgreedPayManner
		{
			set
			{
				agreedPayManner = value;
			}
			get
			{
				return agreedPayManner;
			}
		}
		public SalaryExportManners FixedPayManner
		{
			set
			{
				fixedPayManner = value;
			}
			get
			{
				return fixedPayManner;
			}
		}


		public SalaryExportSettings(SalaryExportManners hourlyPayManner, SalaryExportManners agreedPayManner, SalaryExportManners fixedPayManner)
		{
			this.hourlyPayManner = hourlyPayManner;
			this.agreedPayManner = agreedPayManner;
			this.fixedPayManner = fixedPayManner;
		}


		/// <summary>
		/// By default hourly pay exports full time, agreed pay exports only differences, and fixed
		/// pay exports nothing.
		/// </summary>
		public static SalaryExportSettings GetDefault()
		{
			return new SalaryExportSettings(SalaryExportManners.FullTime, SalaryExportManners.OnlyDifferences,
				SalaryExportManners.Nothing);
		}

		/// <summary>
		/// Both the labels and the values are resource lookups; each value uses its enum member
		/// name as the resource key.
		/// </summary>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.AppendFormat("{0}: {1}, ", Resources.GetString("HourlySal"), Resources.GetString(this.hourlyPayManner.ToString()));
			sb.AppendFormat("{0}: {1}, ", Resources.GetString("AgreedSal"), Resources.GetString(agreedPayManner.ToString()));
			sb.AppendFormat("{0}: {1}", Resources.GetString("FixedSal"), Resources.GetString(fixedPayManner.ToString()));

			return sb.ToString();
		}
	}
}
