/*
 * Reads and saves department install rows through stored procedures, and lists install names with
 * one direct query. Each instance owns one connection and one data adapter and builds each of its
 * four commands on first use, then reuses it. On reuse a getter clears the command's parameter
 * values; every getter binds the command to the connection it is given, so a value from an earlier
 * call does not carry over and a command can switch between the instance's connection and a
 * transaction's connection. Reads fill a new DepInstalls through the adapter. Saves set the
 * adapter's insert, update and delete commands first and then hand the adapter to
 * DataHelper.UpdateSafely.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess 
{
	public class DepInstallData 
	{
		//Parameters
		public const string INSTALL_ID_PARAM = "@INSTALL_ID";
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string NAME_PARAM = "@NAME";
		public const string NOTE_PARAM = "@NOTE";

		/// <summary>
		/// Shared by every call on this instance; the methods that open it close it in finally
		/// blocks, and an adapter fill opens and closes it on its own when it is closed.
		/// </summary>
		private SqlConnection conn = new SqlConnection (Configuration.ConnectionString);

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		private SqlDataAdapter dataAdapter;

		public DepInstallData() 
		{
			dataAdapter = new SqlDataAdapter();
			// When a DataSet is filled, the adapter names the first result "Table"; this mapping
			// stores those rows under DEP_INSTALLS instead.
			dataAdapter.TableMappings.Add("Table", "DEP_INSTALLS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetDepInstalls]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
			} 
			else 
			{
				// A reused command still holds the values from its last run, so they are cleared
				// before the caller sets new ones.
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}

			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertDepInstalls]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				
				// As an output parameter mapped to INSTALL_ID, the key the procedure returns is
				// copied back into the inserted row.
				insertCommand.Parameters.Add(INSTALL_ID_PARAM, SqlDbType.Int, 4,  "INSTALL_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4,  "DEP_ID");
				// Size caps the text sent: a NAME over 100 characters or a NOTE over 1500 is cut
				// at that length.
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				insertCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 1500, "NOTE");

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
				updateCommand = new SqlCommand("[UpdateDepInstalls]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original version makes the procedure find the row by the key it had when
				// loaded, even if INSTALL_ID was changed in memory.
				updateCommand.Parameters.Add(INSTALL_ID_PARAM, SqlDbType.Int, 4,  "INSTALL_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4,  "DEP_ID");
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				updateCommand.Parameters.Add(NOTE_PARAM, SqlDbType.NVarChar, 1500, "NOTE");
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
				deleteCommand = new SqlCommand("[DeleteDepInstalls]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(INSTALL_ID_PARAM, SqlDbType.Int, 4,  "INSTALL_ID");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
	
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}

		public DepInstalls GetDepInstalls() 
		{
			// DEP_ID is left without a value here, so which rows come back is decided by how
			// GetDepInstalls treats a missing department.
			dataAdapter.SelectCommand = this.getSelectCommand(conn);

			DepInstalls depinstalls = new DepInstalls();

			dataAdapter.Fill(depinstalls);
			return depinstalls;

		}		

		public DepInstalls GetDepInstalls(int departmentID) 
		{
			dataAdapter.SelectCommand = this.getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = departmentID;

			DepInstalls depinstalls = new DepInstalls();

			dataAdapter.Fill(depinstalls);
			return depinstalls;

		}		

		public void UpdateDepInstalls(DepInstalls depinstalls) 
		{
			this.UpdateDepInstalls(depinstalls, null);
		}

		public void UpdateDepInstalls(DepInstalls depinstalls, SqlTransaction trans) 
		{
			// Inside a transaction the commands must use the transaction's connection; without one
			// they use this instance's connection.
			SqlConnection tmpconn = trans == null ? conn : trans.Connection;

			dataAdapter.InsertCommand = this.getInsertCommand(tmpconn, trans);
			dataAdapter.UpdateCommand = this.getUpdateCommand(tmpconn, trans);
			dataAdapter.DeleteCommand = this.getDeleteCommand(tmpconn, trans);

			DataHelper.UpdateSafely(dataAdapter, depinstalls);
		}
	
		public void DeleteDepInstalls(int installID) 
		{
			SqlCommand cmd = this.getDeleteCommand(conn, null);

			cmd.Parameters[INSTALL_ID_PARAM].Value = installID;

			try 
			{
				// Closing in finally leaves the shared connection closed after the call, even when
				// the delete throws.
				conn.Open();
				cmd.ExecuteNonQuery();
			} 
			catch 
			{
				throw;
			} 
			finally 
			{
				conn.Close();
			}
		}

		public Hashtable FindDistinctInstallNames() 
		{
			// Create Instance of Connection and Command Object
			SqlCommand cmd = new SqlCommand(string.Format("SELECT DISTINCT({0}) FROM {1} WHERE NOT {0} IS NULL", "NAME", "DEP_INSTALLS"), this.conn);

			// If two names differ only in case or surrounding blanks, such as "Pump" and "pump ",
			// they share one key, and only the first spelling read is kept.
			Hashtable installNames = new Hashtable();

			try 
			{
				conn.Open();
				// Execute the command
				SqlDataReader reader = cmd.ExecuteReader();
				while(reader.Read()) 
				{
					// The WHERE clause keeps null names out, so GetString never meets a DBNull
					// here.
					string name = reader.GetString(0);
					if (!installNames.ContainsKey(name.ToLower().Trim()))
						installNames.Add(name.ToLower().Trim(), name);
				}
			} 
			catch 
			{
				throw;
			} 
			finally 
			{
				conn.Close();
			}

			return installNames;
		}
	}
}
