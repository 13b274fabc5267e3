/*
 * Loads, saves and deletes DEP_INSTALL_LICENSES rows through stored procedures, and lists the
 * distinct license types stored there. Each instance holds one adapter, one connection and select,
 * insert, update and delete commands. The commands are built on first use, reused after that, and
 * passed through DataAccessHelper.CleanCommandParameters on each reuse. Reads fill a new
 * DepInstallLicenses table, either unfiltered or for one department. UpdateDepInstallLicenses
 * binds all three write commands to one connection and transaction before handing the table to
 * DataHelper.UpdateSafely. FindDistinctLicenseTypes runs plain SQL on the same connection and
 * returns a Hashtable keyed by the lower-cased, trimmed type text.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class DepInstallLicenseData
	{
		public const string LICENSE_ID_PARAM = "@LICENSE_ID";
		public const string INSTALL_ID_PARAM = "@INSTALL_ID";
		public const string LICENSE_KEY_PARAM = "@LICENSE_KEY";
		public const string TYPE_PARAM = "@TYPE";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string NOTE_PARAM = "@NOTE";
		public const string DEP_ID_PARAM = "@DEP_ID";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand; 

		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Shared by reads, DeleteDepInstallLicenses, FindDistinctLicenseTypes and saves without a
		/// transaction.
		/// </summary>
		private SqlConnection conn = new SqlConnection( Configuration.ConnectionString );

		public DepInstallLicenseData()
		{
			// Outer datatable will be named "Table"
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name "Table" to DEP_INSTALL_LICENSES.
			dataAdapter.TableMappings.Add("Table", "DEP_INSTALL_LICENSES");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if( selectCommand == null )
			{
				selectCommand = new SqlCommand( "[GetDepInstallLicenses]" );
				selectCommand.CommandType = CommandType.StoredProcedure;
				// The department filter; only GetDepInstallLicenses(int) sets it, and the
				// parameterless overload leaves it unset here.
				selectCommand.Parameters.Add( DEP_ID_PARAM, SqlDbType.Int, 4 ); // Nullable in the database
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
				insertCommand = new SqlCommand( "[InsertDepInstallLicenses]" );
				insertCommand.CommandType = CommandType.StoredProcedure;
				// The new LICENSE_ID comes back as an output value and is written into the row's
				// LICENSE_ID column when the adapter runs the insert.
				insertCommand.Parameters.Add( LICENSE_ID_PARAM, SqlDbType.Int, 4, "LICENSE_ID" ).Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add( INSTALL_ID_PARAM, SqlDbType.Int, 4, "INSTALL_ID" );
				insertCommand.Parameters.Add( LICENSE_KEY_PARAM, SqlDbType.NVarChar, 100, "LICENSE_KEY" ); // Nullable in the database
				insertCommand.Parameters.Add( TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE" ); // Nullable in the database
				// Both dates are sent as DateTime, and a row holding DBNull in START_DATE or
				// END_DATE sends NULL.
				insertCommand.Parameters.Add( START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE" ); // Nullable in the database
				insertCommand.Parameters.Add( END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE" ); // Nullable in the database
				insertCommand.Parameters.Add( NOTE_PARAM, SqlDbType.NVarChar, 250, "NOTE" ); // Nullable in the database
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
				updateCommand = new SqlCommand( "[UpdateDepInstallLicenses]" );
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Uses the original version of LICENSE_ID, so the update targets the record the
				// row was loaded as, even if the key was changed in memory.
				updateCommand.Parameters.Add( LICENSE_ID_PARAM, SqlDbType.Int, 4, "LICENSE_ID" ).SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add( INSTALL_ID_PARAM, SqlDbType.Int, 4, "INSTALL_ID" );
				updateCommand.Parameters.Add( LICENSE_KEY_PARAM, SqlDbType.NVarChar, 100, "LICENSE_KEY" ); // Nullable in the database
				updateCommand.Parameters.Add( TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE" ); // Nullable in the database
				updateCommand.Parameters.Add( START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE" ); // Nullable in the database
				updateCommand.Parameters.Add( END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE" ); // Nullable in the database
				updateCommand.Parameters.Add( NOTE_PARAM, SqlDbType.NVarChar, 250, "NOTE" ); // Nullable in the database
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
				deleteCommand = new SqlCommand( "[DeleteDepInstallLicenses]" );
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Deletes by LICENSE_ID alone. The same command serves both deletes done by the
				// adapter and DeleteDepInstallLicenses.
				deleteCommand.Parameters.Add( LICENSE_ID_PARAM, SqlDbType.Int, 4, "LICENSE_ID" );
			}
			else
				DataAccessHelper.CleanCommandParameters( deleteCommand );

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}

		public DepInstallLicenses GetDepInstallLicenses()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			DepInstallLicenses dt = new DepInstallLicenses();
			dataAdapter.Fill( dt );

			return dt;
		}

		public DepInstallLicenses GetDepInstallLicenses(int departmentID)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Example: GetDepInstallLicenses(5) sets @DEP_ID to 5 and fills a fresh table with the
			// procedure's rows for that department.
			dataAdapter.SelectCommand.Parameters[ DEP_ID_PARAM ].Value = departmentID;

			DepInstallLicenses dt = new DepInstallLicenses();
			dataAdapter.Fill( dt );

			return dt;
		}

		public void UpdateDepInstallLicenses( DepInstallLicenses depinstalllicenses )
		{
			UpdateDepInstallLicenses( depinstalllicenses, null );
		}

		public void UpdateDepInstallLicenses( DepInstallLicenses depinstalllicenses, SqlTransaction trans )
		{
			// Uses the transaction's connection when there is one, because a command's transaction
			// must belong to the command's connection; otherwise the instance's connection is
			// used.
			SqlConnection sqlConn = (trans == null) ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand( sqlConn, trans );
			dataAdapter.UpdateCommand = getUpdateCommand( sqlConn, trans );
			dataAdapter.DeleteCommand = getDeleteCommand( sqlConn, trans );

			DataHelper.UpdateSafely( dataAdapter, depinstalllicenses );
		}

		public void DeleteDepInstallLicenses( int license_id )
		{
			SqlCommand cmd = getDeleteCommand(conn, null);

			cmd.Parameters[ LICENSE_ID_PARAM ].Value = license_id;

			try
			{
				// ExecuteNonQuery needs an open connection, and the finally block closes it
				// whether or not the procedure throws.
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}

		public System.Collections.Hashtable FindDistinctLicenseTypes()
		{
			// The format call yields SELECT DISTINCT(TYPE) FROM DEP_INSTALL_LICENSES WHERE NOT
			// TYPE IS NULL. The column and table names are constants, not caller input. Excluding
			// NULL means GetString(0) below never meets a DBNull.
			SqlCommand cmd = new SqlCommand( String.Format("SELECT DISTINCT({0}) FROM {1} WHERE NOT {0} IS NULL", "TYPE", "DEP_INSTALL_LICENSES" ), conn );

			// Stays empty when the table holds no non-null types.
			Hashtable hash = new Hashtable();

			try
			{				
				conn.Open();
				SqlDataReader dr = cmd.ExecuteReader();
				while(dr.Read())
				{
					// Column 0 is TYPE, the only column selected.
					String s = dr.GetString( 0 );
					// The key is the lower-cased, trimmed type and the value keeps the stored
					// spelling. Two types differing only by case or outer spaces, for example
					// "Site" and "site ", give the same key, and only the first one read is
					// kept.
					String key = s.ToLower().Trim();
					if( !hash.ContainsKey( key ) )
						hash.Add( key, s );
				}
			}
			finally
			{
				// Closed in finally whether reading succeeds or throws.
				conn.Close();
			}
			
			// Callers look up a type by its lower-cased, trimmed text and get back one stored
			// spelling of it.
			return hash;
		}
	}
}
