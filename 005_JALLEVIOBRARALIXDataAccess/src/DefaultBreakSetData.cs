/*
 * Loads and saves default break set rows, each with an ID, a name and a description, through
 * stored procedures. It uses one SqlDataAdapter and commands that are built on first use, cached
 * in fields, and rebound to a connection and optional transaction on every call. Reads fill a new
 * DefaultBreakSets object, either with no SET_ID set or with one given SET_ID.
 * UpdateDefaultBreakSets sends the object's pending changes through the adapter, and
 * DeleteDefaultBreakSets deletes one set directly by ID.
 */
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class DefaultBreakSetData
	{
		
		public const string SET_ID_PARAM = "@SET_ID" ;
		
		public const string NAME_PARAM = "@NAME" ;
		public const string DESCRIPTION_PARAM = "@DESCRIPTION" ;

		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;
		SqlDataAdapter dataAdapter;
		SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public DefaultBreakSetData() 
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default result name "Table" to DEFAULT_BREAK_SETS, so Fill and
			// Update use that table of the DefaultBreakSets object.
			dataAdapter.TableMappings.Add("Table", "DEFAULT_BREAK_SETS");
			
		}
		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetDefaultBreakSets]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				selectCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4);
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}
		/// <summary>
		/// Create Insert Comand
		/// </summary>
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertDefaultBreakSets]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				insertCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4,"SET_ID").Direction= ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,100,"NAME");
				insertCommand.Parameters.Add(DESCRIPTION_PARAM,SqlDbType.NVarChar,100,"DESCRIPTION");
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}
		/// <summary>
		/// Create Update Command
		/// </summary>
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (updateCommand == null) 
			{
				updateCommand = new SqlCommand("[UpdateDefaultBreakSets]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				updateCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4,"SET_ID").SourceVersion= DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM,SqlDbType.NVarChar,100,"NAME");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM,SqlDbType.NVarChar,100,"DESCRIPTION");
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}

			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}
		/// <summary>
		/// Create Delete Command
		/// </summary>
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) 
		{
			
			if (deleteCommand == null) 
			{
				deleteCommand = new SqlCommand("[DeleteDefaultBreakSets]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				deleteCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4 , "SET_ID");
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		public DefaultBreakSets GetDefaultBreakSets() 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			DefaultBreakSets data = new DefaultBreakSets();
			dataAdapter.Fill(data);
			return data;
		}
		/// <summary>
		/// Sets only SET_ID; the overload without an argument leaves it as the getter returns it.
		/// </summary>
		public DefaultBreakSets GetDefaultBreakSets(int set_id) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[SET_ID_PARAM].Value = set_id;
			DefaultBreakSets data = new DefaultBreakSets();
			dataAdapter.Fill(data);
			return data;
		}
		public void UpdateDefaultBreakSets(DefaultBreakSets defaultbreaksets) 
		{
			UpdateDefaultBreakSets(defaultbreaksets, null);
		}
		/// <summary>
		/// A null transaction means the instance connection with no transaction; otherwise all
		/// three commands join the caller's transaction on its connection.
		/// </summary>
		public void UpdateDefaultBreakSets(DefaultBreakSets defaultbreaksets, SqlTransaction trans) 
		{
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
			DataHelper.UpdateSafely(dataAdapter, defaultbreaksets);
		}
		/// <summary>
		/// Runs outside any transaction on the instance connection, which is closed in finally even
		/// if the delete throws.
		/// </summary>
		public void DeleteDefaultBreakSets(int set_id) 
		{
			
			SqlCommand deleteCommand = getDeleteCommand(conn, null);
			deleteCommand.Parameters[SET_ID_PARAM].Value = set_id;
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

	}
}
