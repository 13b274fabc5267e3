/*
 * Reads and writes EMPLOYEE_CONTACTS rows through stored procedures: lookups by contact ID, by one
 * employee ID or by a list of employee IDs, plus batch saves and single deletes. Each instance
 * owns one adapter, one connection and five commands that are built on first use and reused across
 * calls, with DataAccessHelper.CleanCommandParameters run on each reuse. Every read fills a new
 * Contacts table. UpdateContacts puts the insert, update and delete commands on the adapter, all
 * bound to the same connection and transaction, and passes the table to DataHelper.UpdateSafely.
 * DeleteContacts runs the delete procedure for one ID outside any transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ContactData
	{
		public const string ID_PARAM = "@ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string EMPLOYEE_IDS_PARAM = "@EMPLOYEE_IDS";
		public const string TYPE_ID_PARAM = "@TYPE_ID";
		public const string TYPE_PARAM = "@TYPE";
		public const string VALUE_PARAM = "@VALUE";
		public const string NOTE_PARAM = "@NOTE";
		public const string IS_DEFAULT_PARAM = "@IS_DEFAULT";

		private SqlCommand selectCommand;
		private SqlCommand selectMultipleCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand; 

		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// The one connection used by all reads, by DeleteContacts, and by saves that have no
		/// transaction.
		/// </summary>
		private SqlConnection conn = new SqlConnection( Configuration.ConnectionString );

		public ContactData()
		{
			// Outer datatable will be named "Table"
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to EMPLOYEE_CONTACTS.
			dataAdapter.TableMappings.Add("Table", "EMPLOYEE_CONTACTS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if( selectCommand == null )
			{
				selectCommand = new SqlCommand( "[GetContacts]" );
				selectCommand.CommandType = CommandType.StoredProcedure;
				// The one select procedure serves all single lookups: GetContacts(int) sets only
				// this parameter, GetEmployeeContacts(int) sets only @EMPLOYEE_ID, and
				// GetContacts() sets neither.
				selectCommand.Parameters.Add( ID_PARAM, SqlDbType.Int, 4 ); // Nullable in the database
				selectCommand.Parameters.Add( EMPLOYEE_ID_PARAM, SqlDbType.Int, 4 ); // Nullable in the database
			}
			else
				DataAccessHelper.CleanCommandParameters( selectCommand );

			selectCommand.Connection = conn;

			return selectCommand;
		}

		private SqlCommand getMultipleEmplSelectCommand(SqlConnection sqlConnection)
		{
			if(this.selectMultipleCommand == null)
			{
				this.selectMultipleCommand = new SqlCommand("[GetContactsMultipleEmpl]");
				this.selectMultipleCommand.CommandType = CommandType.StoredProcedure;
				// Holds the whole employee ID list as one string of up to 4000 characters; this
				// method sets no value, and DataAccessHelper.FillByIDList receives this
				// parameter's name.
				this.selectMultipleCommand.Parameters.Add( EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar, 4000 );
			}
			else
				DataAccessHelper.CleanCommandParameters( this.selectMultipleCommand );

			// Binds the instance's connection field, the same one the other reads use.
			this.selectMultipleCommand.Connection = conn;

			return this.selectMultipleCommand;
		}



		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if( insertCommand == null )
			{
				insertCommand = new SqlCommand( "[InsertContacts]" );
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output parameter: when the adapter runs the insert, the ID the procedure returns
				// is written back into the row's ID column, so the row holds its database key
				// afterwards.
				insertCommand.Parameters.Add( ID_PARAM, SqlDbType.Int, 4, "ID" ).Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add( EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID" );
				insertCommand.Parameters.Add( TYPE_ID_PARAM, SqlDbType.Int, 4, "TYPE_ID" );
				insertCommand.Parameters.Add( TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE" ); // Nullable in the database
				insertCommand.Parameters.Add( VALUE_PARAM, SqlDbType.NVarChar, 50, "VALUE" ); // Nullable in the database
				insertCommand.Parameters.Add( NOTE_PARAM, SqlDbType.NVarChar, 128, "NOTE" ); // Nullable in the database
				// A DBNull in the row's IS_DEFAULT column is sent to the procedure as NULL.
				insertCommand.Parameters.Add( IS_DEFAULT_PARAM, SqlDbType.Bit, 1, "IS_DEFAULT" ); // Nullable in the database
			}
			else
				DataAccessHelper.CleanCommandParameters( insertCommand );

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if( updateCommand == null )
			{
				updateCommand = new SqlCommand( "[UpdateContacts]" );
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Takes the row's original ID, so a row whose ID was edited in memory still
				// updates the record it was loaded from.
				updateCommand.Parameters.Add( ID_PARAM, SqlDbType.Int, 4, "ID" ).SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add( EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID" );
				updateCommand.Parameters.Add( TYPE_ID_PARAM, SqlDbType.Int, 4, "TYPE_ID" );
				updateCommand.Parameters.Add( TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE" ); // Nullable in the database
				updateCommand.Parameters.Add( VALUE_PARAM, SqlDbType.NVarChar, 50, "VALUE" ); // Nullable in the database
				updateCommand.Parameters.Add( NOTE_PARAM, SqlDbType.NVarChar, 128, "NOTE" ); // Nullable in the database
				updateCommand.Parameters.Add( IS_DEFAULT_PARAM, SqlDbType.Bit, 1, "IS_DEFAULT" ); // Nullable in the database
			}
			else
				DataAccessHelper.CleanCommandParameters( updateCommand );

			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;

			return updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if( deleteCommand == null )
			{
				deleteCommand = new SqlCommand( "[DeleteContacts]" );
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Only the ID is needed to delete. The adapter takes it from each deleted row,
				// while DeleteContacts sets it by hand.
				deleteCommand.Parameters.Add( ID_PARAM, SqlDbType.Int, 4, "ID" );
			}
			else
				DataAccessHelper.CleanCommandParameters( deleteCommand );

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		public Contacts GetContacts()
		{
			dataAdapter.SelectCommand = this.getSelectCommand(this.conn);

			Contacts dt = new Contacts();
			dataAdapter.Fill( dt );

			return dt;
		}

		public Contacts GetContacts( int id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[ ID_PARAM ].Value = id;

			Contacts dt = new Contacts();
			dataAdapter.Fill( dt );

			return dt;
		}

		public Contacts GetEmployeeContacts(int employeeID)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Example: GetEmployeeContacts(42) runs GetContacts with @EMPLOYEE_ID set to 42 and
			// sets no @ID value here.
			dataAdapter.SelectCommand.Parameters[ EMPLOYEE_ID_PARAM ].Value = employeeID;

			Contacts dt = new Contacts();
			dataAdapter.Fill( dt );

			return dt;
		}

		public Contacts GetEmployeeContacts(string employeeIDs)
		{
			dataAdapter.SelectCommand = getMultipleEmplSelectCommand( conn );

			Contacts dt = new Contacts();
			// FillByIDList receives the adapter, the parameter name, the raw ID string and the
			// target table, and it fills dt. The string must be in whatever form that helper and
			// GetContactsMultipleEmpl accept.
			DataAccessHelper.FillByIDList( dataAdapter, EMPLOYEE_IDS_PARAM, employeeIDs, dt );

			return dt;
		}

		public void UpdateContacts( Contacts contacts )
		{
			UpdateContacts( contacts, null );
		}

		public void UpdateContacts( Contacts contacts, SqlTransaction trans )
		{
			// Uses the transaction's connection when there is one, because SqlClient requires a
			// command's transaction to belong to that command's connection.
			SqlConnection sqlConn = (trans == null) ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand( sqlConn, trans );
			dataAdapter.UpdateCommand = getUpdateCommand( sqlConn, trans );
			dataAdapter.DeleteCommand = getDeleteCommand( sqlConn, trans );

			// All three commands are set before this call, since the adapter chooses insert,
			// update or delete for each row by its RowState.
			DataHelper.UpdateSafely( dataAdapter, contacts );
		}

		public void DeleteContacts( int id )
		{
			SqlCommand cmd = getDeleteCommand(conn, null);

			cmd.Parameters[ ID_PARAM ].Value = id;

			try
			{
				// Opened here because ExecuteNonQuery needs an open connection, and the finally
				// block closes it even if the procedure fails.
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
