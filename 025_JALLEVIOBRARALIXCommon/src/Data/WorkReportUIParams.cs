/*
 * Holds the options for a work report and moves them between memory and per-user settings kept
 * under the "WorkRep" section. Passing true to the constructor loads defaults and then saved
 * values; SaveCurrentValues writes every field back under the same names, with booleans stored as
 * their ToString text.
 */
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Summary description for WorkReportUIParams.
	/// </summary>
	public class WorkReportUIParams
	{
		public const string DATE_TYPE_TODAY = "TODAY";
		public const string DATE_TYPE_LASTWORKDAY = "LAST_WORKDAY";

		#region Constructors

		/// <summary>
		/// With false, every string field stays null and every bool false until a load method or a
		/// setter fills them.
		/// </summary>
		public WorkReportUIParams(bool loadValues)
		{
			if (loadValues)
			{
				LoadDefaultValues();
				// LoadSavedValues hands each field's current value to LoadSetting along with its
				// name, so the defaults must be in place first; CompanyName, DepartmentName and
				// the creator fields get no default and are still null at that point.
				LoadSavedValues();
			}
			
		}

		#endregion Constructors

		#region Properties

		public string CompanyName
		{
			get { return companyName; }
			set { companyName = value; }
		}

		public string DepartmentName
		{
			get { return departmentName; }
			set { departmentName = value; }
		}

		public string ReportVersion1
		{
			get { return reportVersion1; }
			set { reportVersion1 = value; }
		}

		public string ReportVersion2
		{
			get { return reportVersion2; }
			set { reportVersion2 = value; }
		}

		public string CreatorPosition
		{
			get { return creatorPosition; }
			set { creatorPosition = value; }
		}

		public string CreatorFullName
		{
			get { return creatorFullName; }
			set { creatorFullName = value; }
		}

		public string LogoPath
		{
			get { return logoPath; }
			set { logoPath = value; }
		}

		public bool ShowEmptyCodes
		{
			get { return showEmptyCodes; }
			set { showEmptyCodes = value; }
		}
		
		public bool ShowCodeNames
		{
			get { return showCodeNames; }
			set { showCodeNames = value; }
		}

		/// <summary>
		/// LoadDefaultValues sets DATE_TYPE_TODAY, but any string read from settings or passed to
		/// the setter is kept without a check against the two constants.
		/// </summary>
		public string DateType
		{
			get { return dateType; }
			set { dateType = value; }
		}

		public bool SortByTableNr
		{
			get { return sortByTableNr; }
			set { sortByTableNr = value; }
		}

		#endregion Properties

		#region Public Methods

		public void LoadDefaultValues()
		{
			reportVersion1 = Resources.GetString("ReportVersion1");
			reportVersion2 = Resources.GetString("ReportVersion2");
			showEmptyCodes = false;
			showCodeNames = false;
			dateType = DATE_TYPE_TODAY;
			sortByTableNr = false;
			logoPath = string.Empty;
		}

		public void LoadSavedValues()
		{
			companyName = (string) RegSettings.User.LoadSetting("WorkRep", "CompanyName", companyName);
			departmentName = (string) RegSettings.User.LoadSetting("WorkRep", "DepartmentName", departmentName);
			reportVersion1 = (string) RegSettings.User.LoadSetting("WorkRep", "ReportVersion1", reportVersion1);
			reportVersion2 = (string) RegSettings.User.LoadSetting("WorkRep", "ReportVersion2", reportVersion2);
			creatorPosition = (string) RegSettings.User.LoadSetting("WorkRep", "CreatorPosition", creatorPosition);
			creatorFullName = (string) RegSettings.User.LoadSetting("WorkRep", "CreatorFullName", creatorFullName);
			logoPath = (string) RegSettings.User.LoadSetting("WorkRep", "LogoPath", logoPath);
			// The saved text is cast to string and parsed with bool.Parse, which accepts "True" or
			// "False" in any case and throws a FormatException on any other text.
			showEmptyCodes = bool.Parse((string) RegSettings.User.LoadSetting("WorkRep", "ShowEmptyCodes", showEmptyCodes.ToString()));
			showCodeNames = bool.Parse((string) RegSettings.User.LoadSetting("WorkRep", "ShowCodeNames", showCodeNames.ToString()));
			dateType = (string) RegSettings.User.LoadSetting("WorkRep", "DateType", dateType);
			sortByTableNr = bool.Parse((string) RegSettings.User.LoadSetting("WorkRep", "SortByTableNr", sortByTableNr.ToString()));
		}

		public void SaveCurrentValues()
		{
			RegSettings.User.SaveSetting("WorkRep", "CompanyName", companyName);
			RegSettings.User.SaveSetting("WorkRep", "DepartmentName", departmentName);
			RegSettings.User.SaveSetting("WorkRep", "ReportVersion1", reportVersion1);
			RegSettings.User.SaveSetting("WorkRep", "ReportVersion2", reportVersion2);
			RegSettings.User.SaveSetting("WorkRep", "CreatorPosition", creatorPosition);
			RegSettings.User.SaveSetting("WorkRep", "CreatorFullName", creatorFullName);
			RegSettings.User.SaveSetting("WorkRep", "LogoPath", logoPath);
			// ToString gives "True" or "False", the form bool.Parse reads back in LoadSavedValues.
			RegSettings.User.SaveSetting("WorkRep", "ShowEmptyCodes", showEmptyCodes.ToString());
			RegSettings.User.SaveSetting("WorkRep", "ShowCodeNames", showCodeNames.ToString());
			RegSettings.User.SaveSetting("WorkRep", "DateType", dateType);
			RegSettings.User.SaveSetting("WorkRep", "SortByTableNr", sortByTableNr.ToString());
		}
		#endregion Public Methods

		#region Private Fields

		private string companyName;
		private string departmentName;
		private string reportVersion1;
		private string reportVersion2;
		private string creatorPosition;
		private string creatorFullName;
		private string logoPath;
		private bool showEmptyCodes;
		private bool showCodeNames;
		private string dateType;
		private bool sortByTableNr;

		#endregion Private Fields
	
	}
}
