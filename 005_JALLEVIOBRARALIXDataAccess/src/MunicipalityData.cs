/*
 * Loads and saves municipality rows through stored procedures, using one SqlDataAdapter and cached
 * SqlCommands held by the instance. GetMunicipalities fills a new Municipalities with every row
 * the select procedure returns. UpdateMunicipalities wires the insert, update and delete commands
 * to the adapter and hands it to DataHelper.UpdateSafely, on either this.conn or a caller's
 * transaction. DeleteMunicipalities runs the delete command directly on its own connection.
 */
using JALLEVIO.BRARALIX.Common.Data;
using System;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Data access class for municipalities table
	/// </summary>
	public class MunicipalityData
	{
		public const string MUNICIPAL_ID_PARAM = "@MUNICIPAL_ID";
		public const string MUNICIPAL_NAME_PARAM = "@MUNICIPAL_NAME";
		public const string COST_PERCENTAGE_PARAM = "@COST_PERCENTAGE";


		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// This connection is shared by the reads, by UpdateMunicipalities without a transaction,
		/// and by DeleteMunicipalities, which is the only method that opens it itself.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

		public MunicipalityData()
		{
			dataAdapter = new SqlDataAdapter();
			// The adapter's default "Table" result set is mapped to the MUNICIPALITIES table for
			// Fill and Update.
			dataAdapter.TableMappings.Add("Table", "MUNICIPALITIES");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetMunicipalities]");
				// The select takes no parameters, so every call reads the whole result of the
				// procedure.
				selectCommand.CommandType = CommandType.StoredProcedure;
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertMunicipalities]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// MUNICIPAL_ID is an output parameter bound to its column, so when the adapter
				// runs this command, the value the procedure returns is written back into the
				// inserted row.
				insertCommand.Parameters.Add(MUNICIPAL_ID_PARAM, SqlDbType.Int, 2, "MUNICIPAL_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(MUNICIPAL_NAME_PARAM, SqlDbType.NVarChar, 30, "MUNICIPAL_NAME");
				insertCommand.Parameters.Add(COST_PERCENTAGE_PARAM, SqlDbType.Decimal, 9, "COST_PERCENTAGE");
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateMunicipalities]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The key is read from the row's Original version, so a row whose MUNICIPAL_ID was
				// edited still updates the stored row it was loaded from.
				updateCommand.Parameters.Add(MUNICIPAL_ID_PARAM, SqlDbType.Int, 2, "MUNICIPAL_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(MUNICIPAL_NAME_PARAM, SqlDbType.NVarChar, 30, "MUNICIPAL_NAME");
				updateCommand.Parameters.Add(COST_PERCENTAGE_PARAM, SqlDbType.Decimal, 9, "COST_PERCENTAGE");
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteMunicipalities]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// This parameter is bound to MUNICIPAL_ID for deletes run by the adapter, and is
				// set by hand from a short in DeleteMunicipalities.
				deleteCommand.Parameters.Add(MUNICIPAL_ID_PARAM, SqlDbType.SmallInt, 2, "MUNICIPAL_ID");
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		/// <summary>
		/// Method that executes the GetMunicipalities stored procedure.
		/// </summary>
		public Municipalities GetMunicipalities()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			Municipalities municipalities = new Municipalities();
			dataAdapter.Fill(municipalities);
			return municipalities;
		}

		/// <summary>
		/// Method that saves any changes or inserts made to the appropriate table.
		/// </summary>
		public void UpdateMunicipalities(Municipalities municipalities)
		{
			UpdateMunicipalities(municipalities, null);
		}

		/// <summary>
		/// Method that saves any changes or inserts made to the appropriate table.
		/// </summary>
		public void UpdateMunicipalities(Municipalities municipalities, SqlTransaction trans)
		{
			// With no transaction, the commands run on this.conn; with one, they run on the
			// transaction's connection and inside it.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
			// Saving goes through DataHelper.UpdateSafely instead of calling dataAdapter.Update
			// directly.
			Common.Data.DataHelper.UpdateSafely(dataAdapter, municipalities);
		}

		// <summary>
		/// Method that deletes a Municipality
		/// </summary>
		public void DeleteMunicipalities(short municipal_id)
		{
			// No transaction is passed, so this delete commits on its own, apart from any
			// transaction used by UpdateMunicipalities.
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[MUNICIPAL_ID_PARAM].Value = municipal_id;
			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				// The connection is closed in finally, so a failing delete still releases it.
				conn.Close();
			}
		}
	}
}
