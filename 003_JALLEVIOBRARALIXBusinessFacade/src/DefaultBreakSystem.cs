using System;
using System.Data.SqlClient;
using System.Collections;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	///  business level class that handles the manipulations for DefaultBreak
	/// </summary>
	public class DefaultBreakSystem
	{
		/// <summary>
		/// Data access objects are shared by every call made on this facade instance.
		/// </summary>
		private DefaultBreakSetData defaultBreakSetData = new DefaultBreakSetData();
		private DefaultBreakSetEditionData defaultBreakSetEditionData = new DefaultBreakSetEditionData();
		private DefaultBreakDefData defaultBreakDefData = new DefaultBreakDefData();

		/// <summary>
		/// Gets the DefaultBreakSets of the Database.
		/// </summary>
		/// <returns>DefaultBreakSets containing all the default break sets of the Database</returns>
		public DefaultBreakSets GetDefaultBreakSets()
		{
			return defaultBreakSetData.GetDefaultBreakSets();
		}

		/// <summary>
		/// Gets the DefaultBreakSetEditions of the Database.
		/// </summary>
		/// <returns>DefaultBreakSetEditions containing all the default break set editions of the Database</returns>
		public DefaultBreakSetEditions GetDefaultBreakSetEditions()
		{
			return defaultBreakSetEditionData.GetDefaultBreakSetEditions();
		}


		/// <summary>
		/// Gets the DefaultBreakDefs of the Database.
		/// </summary>		
		/// <returns>DefaultBreakDefs containing all the default break definitions in the Database</returns>
		public DefaultBreakDefs GetDefaultBreakDefs()
		{
			return defaultBreakDefData.GetDefaultBreakDefs();
		}


		/// <summary>
		/// Updates the DefaultBreakSets table.
		/// Actually it updates the changes made in the DefaultBreakSets, the DefaultBreakSetEditions and 
		/// the DefaultBreakDefs tables.
		/// Deleted rows in the DefaultBreakSets table cause the deletion of default break editions and defaults breaks
		///	for the specified set that are stored in the other tables.
		/// Deleted rows in the DefaultBreakSetEditions table cause the deletion of default breaks
		///	for the specified edition that are stored in the other table.
		/// SQL transactions are used so either all the updatess completes successfully or nothing happens.
		/// </summary>
		/// <param name="defaultBreakSets">Default Break sets table to update.</param>
		/// <param name="defaultBreakSetEditions">Default Break set editions table to update.</param>
		/// <param name="defaultBreakDefs">Default Break definition table to update.</param>
		public void UpdateDefaultBreak(
			DefaultBreakSets defaultBreakSets, DefaultBreakSetEditions defaultBreakSetEditions, DefaultBreakDefs defaultBreakDefs)
		{
			// Every save below takes this transaction so that sets, editions and break definitions
			// commit or roll back together.
			SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
			connection.Open();
			SqlTransaction transaction = connection.BeginTransaction();

			try 
			{
				Hashtable inserted_sets_rows, updated_sets_rows, deleted_sets_rows;
				// Changed-row tables are read before saving, because the save resets row states
				// and the insert map is needed after it.
				DataHelper.GetChangedRowTables(
					defaultBreakSets, DefaultBreakSets.SET_ID_FIELD, out inserted_sets_rows, out updated_sets_rows, out deleted_sets_rows);
				Hashtable inserted_editions_rows, updated_editions_rows, deleted_editions_rows;
				DataHelper.GetChangedRowTables(
					defaultBreakSetEditions, DefaultBreakSetEditions.EDITION_ID_FIELD, out inserted_editions_rows, out updated_editions_rows, out deleted_editions_rows);
				
				// Delete/edit rows from child table
				DataHelper.UpdateChangedRowsFromSubTable(
					defaultBreakSetEditions, defaultBreakDefs, DefaultBreakSetEditions.EDITION_ID_FIELD, inserted_editions_rows, ref updated_editions_rows, deleted_editions_rows);

				// Delete/edit rows from child table
				DataHelper.UpdateChangedRowsFromSubTable(
					defaultBreakSets, defaultBreakSetEditions, DefaultBreakSets.SET_ID_FIELD, inserted_sets_rows, ref updated_sets_rows, deleted_sets_rows);
	
				// Update set rows
				
				defaultBreakSetData.UpdateDefaultBreakSets(defaultBreakSets, transaction);

				// Update default break set editions
				defaultBreakSetEditions.UpdateDefaultBreakSetIDs(inserted_sets_rows);
				// Edition rows get their set IDs from inserted_sets_rows before being saved, so
				// new editions point at the keys just assigned to new sets.
				defaultBreakSetEditionData.UpdateDefaultBreakSetEditions(defaultBreakSetEditions, transaction);

				// Update default break definitions
				defaultBreakDefs.UpdateDefaultBreakSetEditionIDs(inserted_editions_rows);
				// Break definitions are written last because they depend on edition IDs that are
				// set only after the editions are saved.
				defaultBreakDefData.UpdateDefaultBreakDefs(defaultBreakDefs, transaction);

				// Only set-level changes are logged; edition and definition changes are not.
				transaction.Commit();
				LogSystem.AddAsChangesToMemLog("Default breaks", 
					inserted_sets_rows, updated_sets_rows, deleted_sets_rows);
			}
			catch (Exception ex) 
			{
				transaction.Rollback();
				// "throw ex" resets the exception stack trace to this line.
				throw ex;				
			}
			finally
			{	
				connection.Close();
			}
		}

	}
}
