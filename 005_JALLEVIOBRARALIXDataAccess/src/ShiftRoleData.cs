/*
 * Reads and writes shift roles through SQL Server stored procedures. Each command is built once
 * and cached, passed through DataAccessHelper.CleanCommandParameters when reused, and rebound to a
 * connection on each call. Reads fill a new ShiftRoles set through the shared adapter, either
 * without a filter or with one role ID. Batch saves attach insert, update and delete commands to
 * that adapter and pass it to DataHelper.UpdateSafely. A single role can also be deleted directly
 * by its ID.
 */
using System.Data;
using System.Data.SqlClient;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ShiftRoleData
	{
		#region Constants


		public const string ROLE_ID_PARAM = "@ROLE_ID";
		public const string NAME_PARAM = "@NAME";
		public const string DESCRIPTION_PARAM = "@DESCRIPTION";
		public const string EXPERIENCE_YEARS_PARAM = "@EXPERIENCE_YEARS";
		public const string TIMESTRING_MARK_PARAM = "@TIMESTRING_MARK";
		#endregion
		#region Private Member variables
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		#endregion

		public ShiftRoleData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the default "Table" source name to SHIFT_ROLES for both Fill and Update.
			dataAdapter.TableMappings.Add("Table", "SHIFT_ROLES");
		}

		#region Private methods
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetShiftRoles]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// The ROLE_ID input is given a value only by GetShiftRoles(int); the parameterless
				// overload does not assign it.
				selectCommand.Parameters.Add(ShiftRoleData.ROLE_ID_PARAM, SqlDbType.Int, 4);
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
				insertCommand = new SqlCommand("[InsertShiftRoles]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// ROLE_ID is an output parameter mapped to its column, so adapter inserts copy the
				// new key into each added row.
				insertCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 512, "DESCRIPTION");
				insertCommand.Parameters.Add(EXPERIENCE_YEARS_PARAM, SqlDbType.Int, 4, "EXPERIENCE_YEARS");
				// TIMESTRING_MARK is one fixed-length character, and DESCRIPTION is declared at up
				// to 512 characters.
				insertCommand.Parameters.Add(TIMESTRING_MARK_PARAM, SqlDbType.NChar, 1, "TIMESTRING_MARK");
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
				updateCommand = new SqlCommand("[UpdateShiftRoles]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Original version keys the update on the ROLE_ID the row was loaded with, even if
				// that column was edited since.
				updateCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 512, "DESCRIPTION");
				updateCommand.Parameters.Add(EXPERIENCE_YEARS_PARAM, SqlDbType.Int, 4, "EXPERIENCE_YEARS");
				updateCommand.Parameters.Add(TIMESTRING_MARK_PARAM, SqlDbType.NChar, 1, "TIMESTRING_MARK");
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
				deleteCommand = new SqlCommand("[DeleteShiftRoles]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Shared by adapter deletes, where ROLE_ID comes from the row, and by
				// DeleteShiftRoles, which sets ROLE_ID directly.
				deleteCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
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
		
		#region Methods used externally
		public ShiftRoles GetShiftRoles()
		{	
			dataAdapter.SelectCommand = getSelectCommand(conn);
			ShiftRoles shiftroles = new ShiftRoles();
			// Fill opens the closed connection itself and closes it again afterwards.
			dataAdapter.Fill(shiftroles);

			return shiftroles;
		}

		public ShiftRoles GetShiftRoles(int role_id)
		{	
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Filters the read to one role; the other overload runs the same cached command
			// without assigning this value.
			dataAdapter.SelectCommand.Parameters[ShiftRoleData.ROLE_ID_PARAM].Value = role_id;
			ShiftRoles shiftroles = new ShiftRoles();
			dataAdapter.Fill(shiftroles);

			return shiftroles;
		}

		public void UpdateShiftRoles(ShiftRoles shiftroles)
		{
			this.UpdateShiftRoles(shiftroles, null);
		}

		public void UpdateShiftRoles(ShiftRoles shiftroles, SqlTransaction trans)
		{
			// A given transaction supplies the connection, so all three commands enlist in it;
			// otherwise the instance connection is used.
			SqlConnection sqlConn = trans == null?conn:trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(sqlConn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(sqlConn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(sqlConn, trans);
			DataHelper.UpdateSafely(dataAdapter, shiftroles);
		}
		
		public void DeleteShiftRoles(int role_id)
		{
			// With a null transaction, this delete runs by itself outside any caller's
			// transaction, and the finally block closes the connection even if the procedure
			// throws.
			SqlCommand deleteCommand = getDeleteCommand(conn, null);	
			deleteCommand.Parameters[ROLE_ID_PARAM].Value = role_id;
			
			try
			{
				conn.Open();
				deleteCommand.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}

		#endregion
	}
}
