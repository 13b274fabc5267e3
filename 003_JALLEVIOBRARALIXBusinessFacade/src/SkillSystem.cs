/*
 * Reads skills per country code and saves skill changes inside the caller's transaction, updating
 * translation IDs for inserted rows and logging the changes. Per-employee skills go through the
 * data layer, optionally via an in-memory cache keyed by "EmployeeSkills" and employee ID.
 */
using System.Collections;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	public class SkillSystem
	{
		SkillData data = new SkillData();
		EmployeeSkillData employeeSkillData = new EmployeeSkillData();

		public Skills GetSkills(string countryCode)
		{
			return data.GetSkills(countryCode);
		}

		public void UpdateSkills(Skills skills, ref Translations translations, SqlTransaction transaction)
		{
			Hashtable insertedRows, modifiedRows, deletedRows;
			DataHelper.GetChangedRowTables(skills, "ID", out insertedRows, out modifiedRows, out deletedRows);

			data.UpdateSkills(skills, transaction);
			translations.UpdateValueIDs(TranslationTypes.SKILL, insertedRows, "ID");

			LogSystem.AddAsChangesToMemLog("Skills", insertedRows, modifiedRows, deletedRows);
		}

		public EmployeeSkills GetEmployeeSkills(int employeeID, bool useCash)
		{
			// With useCash a cached object is returned as stored; on a miss the loaded skills get
			// the employee ID and are cached. Without it the cache is neither read nor written.
			if (useCash)
			{
				object res;
				if (MemCash.Fetch("EmployeeSkills", employeeID, out res))
					return (EmployeeSkills)res;
			}

			EmployeeSkills employeeSkills = employeeSkillData.GetEmployeeSkills(employeeID);
			employeeSkills.EmployeeID = employeeID;
			if (useCash)
			{
				MemCash.Cash("EmployeeSkills", employeeID, employeeSkills);
			}
			return employeeSkills;
		}

		public void UpdateEmployeeSkills(EmployeeSkills employeeSkills, bool updateCash)
		{
			// With updateCash false this method leaves any cached entry unchanged, so cached reads
			// keep returning it.
			employeeSkillData.UpdateEmployeeSkills(employeeSkills);
			if (updateCash)
			{
				MemCash.Cash("EmployeeSkills", employeeSkills.EmployeeID, employeeSkills);
			}
		}
	}
}
