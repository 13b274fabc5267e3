/*
 * Loads and saves the per-country experience catalogue and per-employee experience records through
 * two data-access objects held as fields. Saving the catalogue first notes which rows changed,
 * were deleted or were added, keyed by ID, then writes them in the caller's transaction and reuses
 * that record to update translation IDs and the memory log.
 */
using System.Collections;
using JALLEVIO.BRARALIX.DataAccess;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for ExperienceSystem.
	/// </summary>
	public class ExperienceSystem
	{
		public ExperienceSystem()
		{
		}

		private ExperienceData data = new ExperienceData();
		private EmployeeExperienceData employeeExperienceData = new EmployeeExperienceData();

		public Experience GetExperience(string countryCode) 
		{
			return data.GetExperience(countryCode);
		}

		public void UpdateExperience(Experience experience, ref Translations translations, SqlTransaction transaction) 
		{
			// zmenene radky
			Hashtable changedRows, deletedRows, addedRows;
			// The row tables are gathered before the write, so the translation and log steps below
			// work from this snapshot taken ahead of the database update.
			DataHelper.GetChangedRowTables(experience, "ID", out changedRows, out deletedRows, out addedRows);

			data.UpdateExperience(experience, transaction);

			translations.UpdateValueIDs(TranslationTypes.EXPERIENCE, changedRows, "ID");

			LogSystem.AddAsChangesToMemLog("Experience", changedRows, deletedRows, addedRows);
		}

		public EmployeeExperience GetEmployeeExperience(int employeeID) 
		{
			EmployeeExperience employeeExperience = employeeExperienceData.GetEmployeeExperience(employeeID);
			employeeExperience.EmployeeID = employeeID;
			return employeeExperience;
		}

		public void UpdateEmployeeExperience(EmployeeExperience employeeExperience) 
		{
			employeeExperienceData.UpdateEmployeeExperience(employeeExperience);
		}
	}
}
