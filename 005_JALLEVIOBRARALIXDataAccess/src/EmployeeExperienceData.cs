/*
 * Reads and writes one employee's experience rows through four stored procedures, using a single
 * SqlDataAdapter and one connection per instance. Each command is built on first use and then
 * kept. On later uses its parameters go through DataAccessHelper.CleanCommandParameters, and its
 * connection and transaction are set again every time. GetEmployeeExperience fills a new
 * EmployeeExperience table for one employee id. UpdateEmployeeExperience puts the insert, update
 * and delete commands on the adapter and passes the changed table to DataHelper.UpdateSafely.
 * DeleteEmployeeExperience runs the delete procedure directly for one id.
 */
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class EmployeeExperienceData

	{
		public const string ID_PARAM = "@ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string EXPERIENCE_ID_PARAM = "@EXPERIENCE_ID";
		public const string NAME_PARAM = "@NAME";
		public const string PLACE_PARAM = "@PLACE";
		public const string PERIOD_PARAM = "@PERIOD";
		public const string DESC_PARAM = "@DESC";

		/// <summary>
		/// Cached commands stay null until their builder first runs, and from then on the same
		/// objects are reused for the life of the instance.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		/// <summary>
		/// Shared by the select and update paths, so each public method sets the commands it needs
		/// on it before use.
		/// </summary>
		private SqlDataAdapter dataAdapter;

		/// <summary>
		/// Used whenever no transaction is given; each instance creates its own from the configured
		/// connection string.
		/// </summary>
		private SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);

		public EmployeeExperienceData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to EMPLOYEE_EXPERIENCE.
			dataAdapter.TableMappings.Add("Table", "EMPLOYEE_EXPERIENCE");
		}

		#region Private Command Builders
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// The first call builds the command with its one input parameter; later calls reuse
			// it, so the caller must find the parameter by name and set its value.
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetEmployeeExperience]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
			}
			else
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
				insertCommand = new SqlCommand("[InsertEmployeeExperience]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// The output ID parameter is bound to the ID column, so the key the procedure
				// returns can be copied back into the inserted row.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(EXPERIENCE_ID_PARAM, SqlDbType.Int, 4, "EXPERIENCE_ID");
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				insertCommand.Parameters.Add(PLACE_PARAM, SqlDbType.NVarChar, 50, "PLACE");
				insertCommand.Parameters.Add(PERIOD_PARAM, SqlDbType.NVarChar, 50, "PERIOD");
				insertCommand.Parameters.Add(DESC_PARAM, SqlDbType.NVarChar, 100, "DESC");
			}
			else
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
				updateCommand = new SqlCommand("[UpdateEmployeeExperience]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original row version keeps the update aimed at the stored key even if the ID
				// column was edited in the table.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				updateCommand.Parameters.Add(EXPERIENCE_ID_PARAM, SqlDbType.Int, 4, "EXPERIENCE_ID");
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				updateCommand.Parameters.Add(PLACE_PARAM, SqlDbType.NVarChar, 50, "PLACE");
				updateCommand.Parameters.Add(PERIOD_PARAM, SqlDbType.NVarChar, 50, "PERIOD");
				updateCommand.Parameters.Add(DESC_PARAM, SqlDbType.NVarChar, 100, "DESC");
			}
			else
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
				deleteCommand = new SqlCommand("[DeleteEmployeeExperience]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		#endregion

		#region public
		public EmployeeExperience GetEmployeeExperience(int employeeId)
		{
			// Fill opens the connection if it is closed and closes it again when done.
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeId;
			
			EmployeeExperience table = new EmployeeExperience();
			dataAdapter.Fill(table);
			return table;
		}


		public void UpdateEmployeeExperience(EmployeeExperience employeeExp)
		{
			UpdateEmployeeExperience(employeeExp, null);
		}

		public void UpdateEmployeeExperience(EmployeeExperience employeeExp, SqlTransaction trans)
		{
			// With a transaction, that transaction's connection is used so all three commands run
			// inside it; with null, the instance connection is used and Transaction is set to
			// null.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);

			DataHelper.UpdateSafely(dataAdapter, employeeExp);
		}
		#endregion

		public void DeleteEmployeeExperience(int id)
		{
			// This is the same cached command the adapter uses for deleted rows; passing null
			// clears any transaction left from an earlier update.
			SqlCommand deleteCmd = getDeleteCommand(conn, null);
			deleteCmd.Parameters[ID_PARAM].Value = id;

			try
			{
				conn.Open();
				deleteCmd.ExecuteNonQuery();
			}
			finally
			{
				// Closed in finally, so a failed procedure still leaves the connection closed and
				// able to open on the next call.
				conn.Close();
			}
		}


	}
}
