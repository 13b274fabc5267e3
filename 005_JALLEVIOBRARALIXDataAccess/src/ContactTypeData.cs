/*
 * Reads and writes contact type rows through one shared SqlDataAdapter whose select, insert,
 * update and delete commands call stored procedures. Each command is built on first use and then
 * reused. On reuse, DataAccessHelper cleans its parameters, and every call rebinds it to the
 * current connection and transaction. Reads fill a new ContactTypes table. UpdateContactTypes sets
 * the adapter's three write commands and passes the adapter and table to DataHelper.UpdateSafely.
 * DeleteContactTypes runs the delete procedure directly on the instance's own connection.
 */
namespace JALLEVIO.BRARALIX.DataAccess
{
	using System.Data;
	using System.Data.SqlClient;
	
	using JALLEVIO.BRARALIX.Common.Data;
	using JALLEVIO.BRARALIX.Common;

	public class ContactTypeData 
	{
		public const string TYPE_ID_PARAM = "@TYPE_ID";
		public const string NAME_PARAM = "@NAME";
		public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";
		public const string VALID_REGEX_PARAM = "@VALID_REGEX";
		
		/// <summary>
		/// One connection per instance serves reads, updates without a transaction and direct
		/// deletes, so an instance should not be used from several threads at once.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;

		//------------ Constructors ------------
		public ContactTypeData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the source table name "Table", which Fill gives the first result set, onto
			// CONTACT_TYPES.
			dataAdapter.TableMappings.Add("Table", "CONTACT_TYPES");
		}
		//--------------------------------------
		
		// Initiate a new select command, or clean an existing one
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetContactTypes]");
				selectCommand.CommandType = CommandType.StoredProcedure;

				// The first GetContactTypes overload sets only the country code, so this parameter
				// keeps whatever value CleanCommandParameters leaves.
				selectCommand.Parameters.Add(TYPE_ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(COUNTRY_CODE_PARAM, System.Data.SqlDbType.NChar, 2);
			}
			else
				DataAccessHelper.CleanCommandParameters(selectCommand);
			selectCommand.Connection = conn;
			return selectCommand;
		}   

		// Initiate a new insert command, or clean an existing one
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertContactTypes]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				// As an output parameter with a source column, the id the procedure returns is
				// written back into each inserted row's TYPE_ID.
				insertCommand.Parameters.Add(TYPE_ID_PARAM, SqlDbType.Int, 4, "TYPE_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				insertCommand.Parameters.Add(VALID_REGEX_PARAM, SqlDbType.NVarChar, 512, "VALID_REGEX");
			}
			else
				DataAccessHelper.CleanCommandParameters(insertCommand);
				
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		// Initiate a new update command, or clean an existing one
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateContactTypes]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				// Original version means the row is found by the id it was loaded with, even if
				// TYPE_ID was edited afterwards.
				updateCommand.Parameters.Add(TYPE_ID_PARAM, SqlDbType.Int, 4, "TYPE_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				updateCommand.Parameters.Add(VALID_REGEX_PARAM, SqlDbType.NVarChar, 512, "VALID_REGEX");
			}
			else
				DataAccessHelper.CleanCommandParameters(updateCommand);
				
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}

		// Initiate a new delete command, or clean an existing one
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteContactTypes]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				// DeleteContactTypes also uses this command and assigns the parameter value itself
				// instead of taking it from a row.
				deleteCommand.Parameters.Add(TYPE_ID_PARAM, SqlDbType.Int, 4, "TYPE_ID");
			}
			else
				DataAccessHelper.CleanCommandParameters(deleteCommand);
				
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		

		// Method to GetContactTypes
		public ContactTypes GetContactTypes(string countryCode)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Fill opens a closed connection and closes it again afterwards, so no explicit Open
			// is needed here.
			dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value = countryCode;
			
			// Attempt to retrieve from data
			ContactTypes table = new ContactTypes();
			dataAdapter.Fill(table);
			
			return table;
		}

		// Method to GetContactTypes
		public ContactTypes GetContactTypes(int type_id, string countryCode)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[TYPE_ID_PARAM].Value = type_id;
			dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value = countryCode;

			// Attempt to retrieve from data
			ContactTypes table = new ContactTypes();
			dataAdapter.Fill(table);
			
			return table;
		}

		// Method to Update
		public void UpdateContactTypes(ContactTypes contacttypes)
		{
			UpdateContactTypes(contacttypes, null); //no transaction
		}

		// Method to update with a transaction
		public void UpdateContactTypes(ContactTypes contacttypes, SqlTransaction trans)
		{
			SqlConnection connection;

			// Under a transaction, the commands must use the transaction's own connection, because
			// a command whose transaction belongs to another connection fails.
			if (trans == null)//no transaction
				connection = conn; 
			else //extract connection from transaction
				connection = trans.Connection;

			dataAdapter.InsertCommand = getInsertCommand(connection, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(connection, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(connection, trans);
		
			DataHelper.UpdateSafely(dataAdapter, contacttypes);
		}
		// Method to delete a row
		public void DeleteContactTypes(int type_id)
		{
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[TYPE_ID_PARAM].Value = type_id;
		
			try
			{
				// ExecuteNonQuery needs an open connection, unlike Fill. The finally block closes
				// it even if the procedure throws.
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
