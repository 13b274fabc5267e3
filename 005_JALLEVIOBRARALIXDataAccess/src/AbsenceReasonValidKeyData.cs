/*
 * Reads, saves and deletes rows of the ABSENCE_REASON_VALID_KEYS table through stored procedures,
 * each row pairing a reason ID with a valid reason ID. Each instance creates one SqlDataAdapter
 * and one connection. Its three SqlCommand objects are built on first use and reused after that,
 * and each reuse first passes the command through DataAccessHelper.CleanCommandParameters. Reads
 * fill a new AbsenceReasonValidKeys table. UpdateAbsenceReasonValidKeys hands the changed table,
 * with the insert and delete commands set on the adapter, to DataHelper.UpdateSafely, and
 * DeleteAbsenceReasonValidKeys runs the delete procedure directly for one pair.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class AbsenceReasonValidKeyData
	{
		public const string REASON_ID_PARAM = "@REASON_ID";
		public const string VALID_REASON_ID_PARAM = "@VALID_REASON_ID";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand deleteCommand; 

		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Shared by every method of this instance, except that a save under a transaction uses the
		/// transaction's own connection instead.
		/// </summary>
		private SqlConnection conn = new SqlConnection( Configuration.ConnectionString );

		public AbsenceReasonValidKeyData()
		{
			// Outer datatable will be named "Table"
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to ABSENCE_REASON_VALID_KEYS.
			dataAdapter.TableMappings.Add("Table", "ABSENCE_REASON_VALID_KEYS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if( selectCommand == null )
			{
				selectCommand = new SqlCommand( "[GetAbsenceReasonValidKeys]" );
				selectCommand.CommandType = CommandType.StoredProcedure;
				// Created without a value; only the overload taking a reason ID sets one here.
				selectCommand.Parameters.Add( REASON_ID_PARAM, SqlDbType.Int, 4 ); // Nullable in the database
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
				insertCommand = new SqlCommand( "[InsertAbsenceReasonValidKeys]" );
				insertCommand.CommandType = CommandType.StoredProcedure;
				// The fourth argument names the DataRow column the adapter reads this value from
				// for each inserted row.
				insertCommand.Parameters.Add( REASON_ID_PARAM, SqlDbType.Int, 4, "REASON_ID" );
				insertCommand.Parameters.Add( VALID_REASON_ID_PARAM, SqlDbType.Int, 4, "VALID_REASON_ID" );
			}
			else
				DataAccessHelper.CleanCommandParameters( insertCommand );

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if( deleteCommand == null )
			{
				deleteCommand = new SqlCommand( "[DeleteAbsenceReasonValidKeys]" );
				deleteCommand.CommandType = CommandType.StoredProcedure;
				deleteCommand.Parameters.Add( REASON_ID_PARAM, SqlDbType.Int, 4, "REASON_ID" );
				// Both IDs are passed, so a delete targets one pair rather than every row sharing
				// either ID.
				deleteCommand.Parameters.Add( VALID_REASON_ID_PARAM, SqlDbType.Int, 4, "VALID_REASON_ID" );
			}
			else
				DataAccessHelper.CleanCommandParameters( deleteCommand );

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		public AbsenceReasonValidKeys GetAbsenceReasonValidKeys()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			AbsenceReasonValidKeys dt = new AbsenceReasonValidKeys();
			dataAdapter.Fill( dt );

			return dt;
		}

		public AbsenceReasonValidKeys GetAbsenceReasonValidKeys( int reason_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[ REASON_ID_PARAM ].Value = reason_id;

			AbsenceReasonValidKeys dt = new AbsenceReasonValidKeys();
			dataAdapter.Fill( dt );

			return dt;
		}

		public void UpdateAbsenceReasonValidKeys( AbsenceReasonValidKeys absencereasonvalid )
		{
			UpdateAbsenceReasonValidKeys( absencereasonvalid, null );
		}

		public void UpdateAbsenceReasonValidKeys( AbsenceReasonValidKeys absencereasonvalid, SqlTransaction trans )
		{
			// With a transaction, its connection is used, because a command's transaction must
			// belong to the command's own connection; without one, the instance's connection is
			// used.
			SqlConnection sqlConn = (trans == null) ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand( sqlConn, trans );
			dataAdapter.DeleteCommand = getDeleteCommand( sqlConn, trans );

			DataHelper.UpdateSafely( dataAdapter, absencereasonvalid );
		}

		public void DeleteAbsenceReasonValidKeys( int reason_id, int valid_reason_id )
		{
			SqlCommand cmd = getDeleteCommand(conn, null);

			cmd.Parameters[ REASON_ID_PARAM ].Value = reason_id;
			cmd.Parameters[ VALID_REASON_ID_PARAM ].Value = valid_reason_id;

			try
			{
				// ExecuteNonQuery needs an open connection, and the finally block closes it even
				// when the procedure throws, so the shared connection is not left open for the
				// next call.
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
