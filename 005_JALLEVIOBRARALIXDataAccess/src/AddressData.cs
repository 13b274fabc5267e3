/*
 * Reads and writes employee address rows through four stored procedures, using one SqlDataAdapter
 * whose select, insert, update and delete commands are built on first use and cached in fields.
 * Each public call fetches the command it needs from a getter. The getter attaches the connection,
 * and for writes the transaction, on every call, so one cached command can run on either the
 * instance's connection or a caller's transaction. Reads fill a new Addresses object,
 * UpdateAddresses pushes a changed Addresses back through the adapter, and DeleteAddresses runs
 * the delete command directly. All calls on one instance share the adapter and the cached
 * commands.
 */
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class AddressData
	{
		/// <summary>
		/// Parameter names shared by the four commands; because the commands call stored procedures
		/// by name, these must match the procedures' parameter names.
		/// </summary>
		public const string ID_PARAM = "@ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string STREET_PARAM = "@STREET";
		public const string CITY_PARAM = "@CITY";
		public const string ZIP_PARAM = "@ZIP";
		public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";
		public const string NOTE_PARAM = "@NOTE";

		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;
		SqlDataAdapter dataAdapter;
		/// <summary>
		/// Owned by this instance and used whenever no transaction is given; Fill opens and closes
		/// it itself, and DeleteAddresses opens it and closes it in finally.
		/// </summary>
		SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public AddressData() 
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default result name "Table" to EMPLOYEE_ADDRESSES, so Fill and
			// Update work against that table of the Addresses object.
			dataAdapter.TableMappings.Add("Table", "EMPLOYEE_ADDRESSES");
		}
		/// <summary>
		/// Builds the select command once and caches it; later calls pass the cached command to
		/// DataAccessHelper.CleanCommandParameters and then rebind it to the given connection. Its
		/// parameters have no source column because callers set them by hand rather than from rows.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetAddresses]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				selectCommand.Parameters.Add(ID_PARAM,SqlDbType.Int,4);
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM,SqlDbType.Int,4);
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
				insertCommand = new SqlCommand("[InsertAddresses]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				insertCommand.Parameters.Add(ID_PARAM,SqlDbType.Int,4,"ID").Direction= ParameterDirection.Output;
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM,SqlDbType.Int,4,"EMPLOYEE_ID");
				insertCommand.Parameters.Add(STREET_PARAM,SqlDbType.NVarChar,48,"STREET");
				insertCommand.Parameters.Add(CITY_PARAM,SqlDbType.NVarChar,48,"CITY");
				insertCommand.Parameters.Add(ZIP_PARAM,SqlDbType.NVarChar,24,"ZIP");
				insertCommand.Parameters.Add(COUNTRY_CODE_PARAM,SqlDbType.NVarChar,2,"COUNTRY_CODE");
				insertCommand.Parameters.Add(NOTE_PARAM,SqlDbType.NVarChar,128,"NOTE");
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
				updateCommand = new SqlCommand("[UpdateAddresses]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				updateCommand.Parameters.Add(ID_PARAM,SqlDbType.Int,4,"ID").SourceVersion= DataRowVersion.Original;
				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM,SqlDbType.Int,4,"EMPLOYEE_ID");
				updateCommand.Parameters.Add(STREET_PARAM,SqlDbType.NVarChar,48,"STREET");
				updateCommand.Parameters.Add(CITY_PARAM,SqlDbType.NVarChar,48,"CITY");
				updateCommand.Parameters.Add(ZIP_PARAM,SqlDbType.NVarChar,24,"ZIP");
				updateCommand.Parameters.Add(COUNTRY_CODE_PARAM,SqlDbType.NVarChar,2,"COUNTRY_CODE");
				updateCommand.Parameters.Add(NOTE_PARAM,SqlDbType.NVarChar,128,"NOTE");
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
				deleteCommand = new SqlCommand("[DeleteAddresses]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4 , "ID");
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		/// <summary>
		/// Sets neither parameter after getSelectCommand, so ID and EMPLOYEE_ID are sent as the
		/// getter leaves them on the cached command.
		/// </summary>
		public Addresses GetAddresses() 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			Addresses data = new Addresses();
			dataAdapter.Fill(data);
			return data;
		}
		public Addresses GetAddresses(int id) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Only ID is set here; EMPLOYEE_ID stays as the getter returns it, and
			// GetEmployeeAddresses below does the reverse.
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;
			Addresses data = new Addresses();
			dataAdapter.Fill(data);
			return data;
		}

		public Addresses GetEmployeeAddresses(int employeeId) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeId;
			Addresses data = new Addresses();
			dataAdapter.Fill(data);
			return data;
		}
		
		public void UpdateAddresses(Addresses addresses) 
		{
			UpdateAddresses(addresses, null);
		}
		/// <summary>
		/// With a transaction, every command is bound to that transaction's connection, so the
		/// whole save commits or rolls back with the caller's work. With null, the instance
		/// connection is used and no transaction is set.
		/// </summary>
		public void UpdateAddresses(Addresses addresses, SqlTransaction trans) 
		{
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
			DataHelper.UpdateSafely(dataAdapter, addresses);
		}
		/// <summary>
		/// Runs the delete procedure directly, outside any transaction, and closes the instance
		/// connection in finally even when the command throws.
		/// </summary>
		public void DeleteAddresses(int id) 
		{
			
			SqlCommand deleteCommand = getDeleteCommand(conn, null);
			deleteCommand.Parameters[ID_PARAM].Value = id;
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
