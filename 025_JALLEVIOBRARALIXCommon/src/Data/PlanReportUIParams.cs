/*
 * Holds the plan report's UI choices and moves two of them, ShowAllDepartments and LogoPath, to
 * and from per-user settings under the "PlanRep" key; SelectedDepartment is never saved or loaded
 * here.
 */
using System;

namespace JALLEVIO.BRARALIX.Common.Data
{
	public class PlanReportUIParams
	{
		private bool showAllDepartments;
		private DepartmentRecord selectedDepartment;
		private string logoPath;

		/// <summary>
		/// With false, the fields keep their language defaults (false, null, null) and nothing is
		/// read from the settings.
		/// </summary>
		public PlanReportUIParams(bool loadValues)
		{
			if (loadValues)
			{
				this.LoadDefaultValues();
				this.LoadSavedValues();
			}
		}

		#region public members

		public bool ShowAllDepartments
		{
			get{return showAllDepartments;}
			set{showAllDepartments=value;}
		}

		public DepartmentRecord SelectedDepartment
		{
			get{return selectedDepartment;}
			set{selectedDepartment=value;}
		}

		public string LogoPath
		{
			get{return logoPath;}
			set{logoPath=value;}
		}

		
		public void LoadDefaultValues()
		{
			this.showAllDepartments=true;					
			this.logoPath=String.Empty;
		}


		public void LoadSavedValues()
		{
			// The current field values are passed as the third argument, so LoadDefaultValues has
			// to run first; Boolean.Parse throws on any stored text other than "True" or "False".
			this.showAllDepartments=Boolean.Parse((string)RegSettings.User.LoadSetting(
						"PlanRep", "ShowAllDepartments", this.showAllDepartments.ToString()));
			
			this.logoPath=(string)RegSettings.User.LoadSetting(
					"PlanRep", "LogoPath", this.logoPath);

		}//LoadSavedValues

		public void SaveCurrentValues()
		{
			RegSettings.User.SaveSetting("PlanRep", "ShowAllDepartments", this.showAllDepartments.ToString());
			RegSettings.User.SaveSetting("PlanRep", "LogoPath", this.logoPath);
		}
		#endregion

	}
}
