using System;
using System.Data.SqlClient;
using System.Collections;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	///  business level class that handles the manipulations for SalaryPeriods
	/// </summary>
	public class SalaryPeriodSystem
	{
		/// <summary>
		/// Data access objects are created once per facade instance and shared by every call made
		/// on it.
		/// </summary>
		private SalaryPeriodSetData setData = new SalaryPeriodSetData();
		private SalaryPeriodData data = new SalaryPeriodData();
		private SalaryPeriodTypeData typeData = new SalaryPeriodTypeData();

		/// <summary>
		/// Gets the SalaryPeriodSets of the Database.
		/// </summary>
		/// <returns>SalaryPeriodSets containing all teh salary period sets of the Database</returns>
		public SalaryPeriodSets GetSalaryPeriodSets()
		{
			return setData.GetSalaryPeriodSets();
		}

		/// <summary>
		/// Gets the SalaryPeriods of the Database.
		/// </summary>
		/// <returns>SalaryPeriods containing all the salary periods of the Database</returns>
		public SalaryPeriods GetSalaryPeriods()
		{
			return data.GetSalaryPeriods();
		}


		/// <summary>
		/// Updates the SalaryPeriodSets and SalaryPeriods tables.
		/// Actually it updates the changes made in the SalaryPeriodSets, the SalaryPeriods table and the SalaryPeriodTypes table.
		/// Deleted rows in the SalaryPeriods table cause the deletion of salary periods data for the specified period tha are stored
		///	in other tables (i.e. SalaryPeriodTypes).
		/// Addition rows in the SalaryPeriods table cause the addition of salary periods data for the specified period in other tables
		///	(i.e. SalaryPeriodTypes).
		/// SQL transactions are used so either all the updatess completes successfully or nothing happens.
		/// </summary>
		/// <param name="salaryPeriodSets">Salary periods sets table to update.</param>
		/// <param name="salaryPeriods">Salary periods table to update.</param>
		/// <param name="salaryPeriodTypes">Salary periods types table to update.</param>
		public void UpdateSalaryPeriods(
			SalaryPeriodSets salaryPeriodSets, SalaryPeriods salaryPeriods, SalaryPeriodTypes salaryPeriodTypes)
		{
			// The connection, its transaction and every data call below must stay on this one
			// connection so the commit covers all three tables.
			SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
			connection.Open();
			SqlTransaction transaction = connection.BeginTransaction();

			try 
			{
				Hashtable inserted_sets_rows, updated_sets_rows, deleted_sets_rows;
				// Changed-row tables are taken before any save, while row states still show what
				// was inserted, updated or deleted.
				DataHelper.GetChangedRowTables(
					salaryPeriodSets, SalaryPeriodSets.SET_ID_FIELD, out inserted_sets_rows, out updated_sets_rows, out deleted_sets_rows);
				Hashtable inserted_periods_rows, updated_periods_rows, deleted_periods_rows;
				DataHelper.GetChangedRowTables(
					salaryPeriods, SalaryPeriods.PERIOD_ID_FIELD, out inserted_periods_rows, out updated_periods_rows, out deleted_periods_rows);
				
				// Delete/edit rows from child table
				DataHelper.UpdateChangedRowsFromSubTable(
					salaryPeriods, salaryPeriodTypes, SalaryPeriods.PERIOD_ID_FIELD, inserted_periods_rows, ref updated_periods_rows, deleted_periods_rows);

				// Delete/edit rows from child table
				DataHelper.UpdateChangedRowsFromSubTable(
					salaryPeriodSets, salaryPeriods, SalaryPeriodSets.SET_ID_FIELD, inserted_sets_rows, ref updated_sets_rows, deleted_sets_rows);
	
				// Update set rows
				Hashtable inserted_rows_table = salaryPeriodSets.GetNewRowTable();
				
				// This call runs in the same transaction, so set changes are rolled back on failure.
				setData.UpdateSalaryPeriodSets(salaryPeriodSets, transaction);

				// Update salary periods
				salaryPeriods.UpdateSalaryPeriodSetIDs(inserted_rows_table);
				// New period rows are collected before the save so their temporary IDs can be
				// mapped to the IDs the save assigns.
				Hashtable inserted_periods_rows_table = salaryPeriods.GetNewRowTable();
				data.UpdateSalaryPeriods(salaryPeriods, transaction);

				// Update salary period types
				salaryPeriodTypes.UpdateSalaryPeriodIDs(inserted_periods_rows_table);
				typeData.UpdateSalaryPeriodTypes(salaryPeriodTypes, transaction);

				// The log is written only after commit, so a rolled back save leaves no log entry.
				transaction.Commit();
				LogSystem.AddAsChangesToMemLog("Salary periods", 
					inserted_sets_rows, updated_sets_rows, deleted_sets_rows);
			}
			catch (Exception ex) 
			{
				transaction.Rollback();
				// Rethrowing with "throw ex" resets the stack trace to this line.
				throw ex;				
			}
			finally
			{	
				// Close runs on success and failure alike; a rolled back transaction is discarded
				// with the connection.
				connection.Close();
			}
		}


		public SalaryPeriodTypes GetSalaryPeriodTypes()
		{
			return typeData.GetSalaryPeriodTypes();
		}

	}
}
