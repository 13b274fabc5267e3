/*
 * Reads and saves salary periods in SQL Server through stored procedures, loading them into a
 * SalaryPeriods set. Each instance keeps one SqlDataAdapter, one SqlConnection and four commands
 * that are built on first use and reused. The read methods set the adapter's select command and
 * call Fill. UpdateSalaryPeriods assigns the insert, update and delete commands and hands the set
 * to DataHelper.UpdateSafely. Saves can run inside a caller's transaction, in which case its
 * connection is used.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class SalaryPeriodData
	{
		public const string PERIOD_ID_PARAM = "@PERIOD_ID";
		public const string SET_ID_PARAM = "@SET_ID";
		public const string NAME_PARAM = "@NAME";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string END_DATE_PARAM = "@END_DATE";

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Not opened here. Fill opens and closes it as needed, and DeleteSalaryPeriods opens and
		/// closes it explicitly.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public SalaryPeriodData()
		{
			dataAdapter = new SqlDataAdapter();
			
			// Sends the first result set to the SALARY_PERIODS table of the filled set.
			dataAdapter.TableMappings.Add("Table", "SALARY_PERIODS");
		}

		#region Command builders
		/// <summary>
		/// Built once with a single PERIOD_ID parameter. Later calls pass the cached command to
		/// DataAccessHelper.CleanCommandParameters and rebind it to the given connection.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetSalaryPeriods]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				
					selectCommand.Parameters.Add(PERIOD_ID_PARAM, SqlDbType.Int, 4);
				
			} 
			else DataAccessHelper.CleanCommandParameters(selectCommand);
			
			selectCommand.Connection = conn;
			return selectCommand;
		}
			
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertSalaryPeriods]");
				insertCommand.CommandType = CommandType.StoredProcedure;

				insertCommand.Parameters.Add(PERIOD_ID_PARAM, SqlDbType.Int, 4, "PERIOD_ID");

				// As an output parameter with a source column, the key the procedure returns is
				// written back into the inserted row's PERIOD_ID.
				insertCommand.Parameters[PERIOD_ID_PARAM].Direction = ParameterDirection.Output;

					insertCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
				
					insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				
					insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				
					insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				
			}
			else DataAccessHelper.CleanCommandParameters(insertCommand);
						
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;

			return insertCommand;
		}
			
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateSalaryPeriods]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				updateCommand.Parameters.Add(PERIOD_ID_PARAM, SqlDbType.Int, 4, "PERIOD_ID");
				
				// The update targets the row by its key as loaded, even if PERIOD_ID was edited in
				// memory.
				updateCommand.Parameters[PERIOD_ID_PARAM].SourceVersion = DataRowVersion.Original;

					updateCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
				
					updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				
					updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				
					updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
				
			}
			else DataAccessHelper.CleanCommandParameters(updateCommand);
						
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;

			return updateCommand;
		}
		
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteSalaryPeriods]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				// Bound to the PERIOD_ID column for adapter deletes. DeleteSalaryPeriods also sets
				// it directly.
				deleteCommand.Parameters.Add(PERIOD_ID_PARAM, SqlDbType.Int, 4, "PERIOD_ID");
				
			} 
			else DataAccessHelper.CleanCommandParameters(deleteCommand);

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;

			return deleteCommand;
		}


		#endregion
		
		#region Methods for data access
		
		/// <summary>
		/// Gives PERIOD_ID no value, unlike the overload below.
		/// </summary>
		public SalaryPeriods GetSalaryPeriods()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			
			SalaryPeriods salaryperiods = new SalaryPeriods();
			dataAdapter.Fill(salaryperiods);

			return salaryperiods;
		}
		
		/// <summary>
		/// Same command as the overload above, with PERIOD_ID set to the requested period.
		/// </summary>
		public SalaryPeriods GetSalaryPeriods(Int32 period_id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[PERIOD_ID_PARAM].Value = period_id;
			
			SalaryPeriods salaryperiods = new SalaryPeriods();
			dataAdapter.Fill(salaryperiods);

			return salaryperiods;
		}

		
		public void UpdateSalaryPeriods(SalaryPeriods salaryperiods)
		{
			UpdateSalaryPeriods(salaryperiods, null);
		}
		
		/// <summary>
		/// With a transaction, all three commands run on its connection and in that transaction.
		/// Without one, they use the instance's connection.
		/// </summary>
		public void UpdateSalaryPeriods(SalaryPeriods salaryperiods, SqlTransaction trans)
		{
			SqlConnection targetConnection = (trans == null) ? conn : trans.Connection;
			
			dataAdapter.InsertCommand = getInsertCommand(targetConnection, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(targetConnection, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(targetConnection, trans);
			
			// update the modified data
			DataHelper.UpdateSafely(dataAdapter, salaryperiods);
		}

		
		/// <summary>
		/// Runs on the instance's connection with no transaction. The finally block closes the
		/// connection even if the procedure fails.
		/// </summary>
		public void DeleteSalaryPeriods(Int32 period_id)
		{
			SqlCommand deleteCommand = getDeleteCommand(conn, null);
			deleteCommand.Parameters[PERIOD_ID_PARAM].Value = period_id;
		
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
