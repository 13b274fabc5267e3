/*
 * Reads, saves and deletes EXTRA_PAY_SET_EDITIONS rows through stored procedures. Each edition
 * carries a set ID, a start date, an end date and an optional description. One adapter, one
 * connection and four commands live as long as the instance. The commands are built on first use
 * and reused, with DataAccessHelper.CleanCommandParameters run before each reuse. Reads fill a new
 * ExtraPaySetEditions table, either all rows or one edition by ID. UpdateExtraPaySetEditions puts
 * the insert, update and delete commands on the adapter with a shared connection and transaction
 * and calls DataHelper.UpdateSafely, while DeleteExtraPaySetEditions removes one edition directly.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ExtraPaySetEditionData
	{
		public const string EDITION_ID_PARAM = "@EDITION_ID";
		public const string SET_ID_PARAM = "@SET_ID";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string DESCRIPTION_PARAM = "@DESCRIPTION";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand; 

		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Shared by reads, DeleteExtraPaySetEditions and saves that have no transaction.
		/// </summary>
		private SqlConnection conn = new SqlConnection( Configuration.ConnectionString );

		public ExtraPaySetEditionData()
		{
			// Outer datatable will be named "Table"
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to EXTRA_PAY_SET_EDITIONS.
			dataAdapter.TableMappings.Add("Table", "EXTRA_PAY_SET_EDITIONS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if( selectCommand == null )
			{
				selectCommand = new SqlCommand( "[GetExtraPaySetEditions]" );
				selectCommand.CommandType = CommandType.StoredProcedure;
				// Only GetExtraPaySetEditions(int) sets this parameter; the parameterless overload
				// leaves it unset here.
				selectCommand.Parameters.Add( EDITION_ID_PARAM, SqlDbType.Int, 4 ); // Nullable in the database
			}
			else
				DataAccessHelper.CleanCommandParameters( selectCommand );

			selectCommand.Connection = conn;

			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if( insertCommand == null )
			{
				insertCommand = new SqlCommand( "[InsertExtraPaySetEditions]" );
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output parameter: the new EDITION_ID is written back into the row when the
				// adapter runs the insert.
				insertCommand.Parameters.Add( EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID" ).Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add( SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID" );
				// Unlike DESCRIPTION, neither date is commented as nullable in the database.
				insertCommand.Parameters.Add( START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE" );
				insertCommand.Parameters.Add( END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE" );
				insertCommand.Parameters.Add( DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION" ); // Nullable in the database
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
				updateCommand = new SqlCommand( "[UpdateExtraPaySetEditions]" );
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Uses the row's original EDITION_ID, so an edition whose key was edited in memory
				// still updates the record it was loaded from.
				updateCommand.Parameters.Add( EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID" ).SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add( SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID" );
				updateCommand.Parameters.Add( START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE" );
				updateCommand.Parameters.Add( END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE" );
				updateCommand.Parameters.Add( DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION" ); // Nullable in the database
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
				deleteCommand = new SqlCommand( "[DeleteExtraPaySetEditions]" );
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Deletes by EDITION_ID alone, whether the call comes from the adapter or from
				// DeleteExtraPaySetEditions.
				deleteCommand.Parameters.Add( EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID" );
			}
			else
				DataAccessHelper.CleanCommandParameters( deleteCommand );

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		public ExtraPaySetEditions GetExtraPaySetEditions()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			ExtraPaySetEditions dt = new ExtraPaySetEditions();
			dataAdapter.Fill( dt );

			return dt;
		}

		public ExtraPaySetEditions GetExtraPaySetEditions(int edition_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Example: GetExtraPaySetEditions(3) sets @EDITION_ID to 3 and fills a fresh table
			// with the procedure's rows for that edition.
			dataAdapter.SelectCommand.Parameters[ EDITION_ID_PARAM ].Value = edition_id;

			ExtraPaySetEditions dt = new ExtraPaySetEditions();
			dataAdapter.Fill( dt );

			return dt;
		}

		public void UpdateExtraPaySetEditions( ExtraPaySetEditions extrapayseteditions )
		{
			UpdateExtraPaySetEditions( extrapayseteditions, null );
		}

		public void UpdateExtraPaySetEditions( ExtraPaySetEditions extrapayseteditions, SqlTransaction trans )
		{
			// Uses the transaction's connection when there is one, since a command's transaction
			// must belong to its connection.
			SqlConnection sqlConn = (trans == null) ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand( sqlConn, trans );
			dataAdapter.UpdateCommand = getUpdateCommand( sqlConn, trans );
			dataAdapter.DeleteCommand = getDeleteCommand( sqlConn, trans );

			DataHelper.UpdateSafely( dataAdapter, extrapayseteditions );
		}

		public void DeleteExtraPaySetEditions( int edition_id )
		{
			SqlCommand cmd = getDeleteCommand(conn, null);

			cmd.Parameters[ EDITION_ID_PARAM ].Value = edition_id;

			try
			{
				// Opened for ExecuteNonQuery and closed in finally even if the procedure throws.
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
