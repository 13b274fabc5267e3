/*
 * Reads and writes department-role ID pairs through three stored procedures for select, insert and
 * delete. Each instance owns one SqlConnection, one SqlDataAdapter and three SqlCommand objects
 * that are built on first use and then reused. Every public method first rebinds the command it
 * needs to a connection, and for writes to a transaction, before running it. Reads fill a new
 * DepRoleDefs table. UpdateDepRoleDefs sends a changed table back, and the DeleteDepRoleDefs
 * overloads call the delete procedure directly.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// DepRoleDefData data access class.
	/// </summary>
	public class DepRoleDefData
	{
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string ROLE_ID_PARAM = "@ROLE_ID";
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Shared by every call on this instance; the adapter opens and closes it around Fill, and
		/// the delete methods open and close it themselves.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public DepRoleDefData() 
		{
			dataAdapter = new SqlDataAdapter();
			// Relates the adapter's default source table name, Table, to DEP_ROLE_DEFS.
			dataAdapter.TableMappings.Add("Table", "DEP_ROLE_DEFS");
		}


		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null) // Lazy Load.
			{
				selectCommand = new SqlCommand("[GetDepRoleDefs]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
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
			if (insertCommand == null) // Lazy Load.
			{
				insertCommand = new SqlCommand("[InsertDepRoleDefs]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				insertCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			// Reassigned on every fetch, including to null, so a transaction from an earlier
			// update call does not stay on the cached command.
			insertCommand.Transaction = trans;
			return insertCommand;
		}


		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null) // Lazy Load.
			{
				deleteCommand = new SqlCommand("[DeleteDepRoleDefs]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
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


		public DepRoleDefs GetDepRoleDefs()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			DepRoleDefs depRoleTable = new DepRoleDefs();
			dataAdapter.Fill(depRoleTable);
			return depRoleTable;
		}

		public DepRoleDefs GetDepRoleDefs(int dep_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = dep_id;
			DepRoleDefs depRoleTable = new DepRoleDefs();
			dataAdapter.Fill(depRoleTable);
			return depRoleTable;
		}


		public void UpdateDepRoleDefs(DepRoleDefs deproledefs)
        {
            UpdateDepRoleDefs(deproledefs, null);
        }

        public void UpdateDepRoleDefs(DepRoleDefs deproledefs, SqlTransaction trans) 
		{
			// A command enlisted in a transaction must run on that transaction's connection, so
			// the instance connection is used only when there is none.
			SqlConnection xconn = (trans == null)? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(xconn, trans);
			// Only insert and delete commands are bound here; the rows hold just the DEP_ID and
			// ROLE_ID pair.
			dataAdapter.DeleteCommand = getDeleteCommand(xconn, trans);
            DataHelper.UpdateSafely(dataAdapter, deproledefs);
		}


		public void DeleteDepRoleDefs(int dep_id)
		{
			// Passing null clears any transaction that UpdateDepRoleDefs left on the cached delete
			// command. Only DEP_ID is set; ROLE_ID keeps whatever state the cleaning step leaves.
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[DEP_ID_PARAM].Value = dep_id;
			try 
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally 
			{
				// Runs even when the procedure throws, so the shared connection is never left
				// open.
				conn.Close();
			}
		}


		public void DeleteDepRoleDefs(int dep_id, int role_id)
		{
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[DEP_ID_PARAM].Value = dep_id;
			cmd.Parameters[ROLE_ID_PARAM].Value = role_id;
			try 
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally 
			{
				conn.Close();
			}
		}
	}
}
