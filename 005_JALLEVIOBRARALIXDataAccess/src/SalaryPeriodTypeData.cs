/*
 * Loads and saves salary period type rows through stored procedures, mapping the unnamed result
 * table into SALARY_PERIOD_TYPES. It uses the same build-once, reuse-later command pattern and the
 * same single adapter as SalaryData. Reads fill a new SalaryPeriodTypes object, optionally
 * filtered by @ID. Writes attach insert, update and delete commands to either this instance's
 * connection or a caller's transaction and pass the data to DataHelper.UpdateSafely.
 * DeleteSalaryPeriodTypes runs the delete procedure directly for a single ID.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class SalaryPeriodTypeData
	{
		public const String ID_PARAM = "@ID";
		public const String PERIOD_ID_PARAM = "@PERIOD_ID";
		public const String TYPE_PARAM = "@TYPE";
		public const String START_DATE_PARAM = "@START_DATE";
		public const String END_DATE_PARAM = "@END_DATE";

		/// <summary>
		/// These commands are cached per instance, so one instance should serve only one caller at
		/// a time.
		/// </summary>
		private SqlCommand selectCommand = null;
		private SqlCommand insertCommand = null;
		private SqlCommand updateCommand = null;
		private SqlCommand deleteCommand = null;
		private SqlDataAdapter dataAdapter;
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public SalaryPeriodTypeData()
		{
			dataAdapter = new SqlDataAdapter();
			// Without this mapping, the first result set would not land in the SALARY_PERIOD_TYPES
			// table that the typed object expects.
			dataAdapter.TableMappings.Add("Table", "SALARY_PERIOD_TYPES");
		}

		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if(selectCommand==null) 
			{
				selectCommand = new SqlCommand();
				selectCommand.CommandText = "[GetSalaryPeriodTypes]";
				selectCommand.CommandType = CommandType.StoredProcedure;
				// The only filter is @ID. The parameterless overload leaves it unset, so the
				// procedure decides what an unfiltered call returns.
				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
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
			if(insertCommand==null) 
			{
				insertCommand = new SqlCommand();
				insertCommand.CommandText = "[InsertSalaryPeriodTypes]";
				insertCommand.CommandType = CommandType.StoredProcedure;
				SqlParameter parameter;
				parameter = insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
				// As an output parameter tied to the "ID" column, @ID sends no value in and
				// carries the new key back into the inserted row.
				parameter.Direction = ParameterDirection.Output;
				parameter = insertCommand.Parameters.Add(PERIOD_ID_PARAM, SqlDbType.Int, 4, "PERIOD_ID");
				// TYPE is sent as NVarChar with a size of 50.
				parameter = insertCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE");
				parameter = insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				parameter = insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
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
			if(updateCommand==null) 
			{
				updateCommand = new SqlCommand();
				updateCommand.CommandText = "[UpdateSalaryPeriodTypes]";
				updateCommand.CommandType = CommandType.StoredProcedure;
				SqlParameter parameter;
				parameter = updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
				// The original key locates the row, so an ID edited in memory does not redirect
				// the update to another row.
				parameter.SourceVersion = DataRowVersion.Original;
				parameter = updateCommand.Parameters.Add(PERIOD_ID_PARAM, SqlDbType.Int, 4, "PERIOD_ID");
				parameter = updateCommand.Parameters.Add(TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE");
				parameter = updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				parameter = updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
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
			if(deleteCommand==null) 
			{
				deleteCommand = new SqlCommand();
				deleteCommand.CommandText = "[DeleteSalaryPeriodTypes]";
				deleteCommand.CommandType = CommandType.StoredProcedure;
				deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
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
		/// Every call returns a new object, so earlier results are never modified.
		/// </summary>
		public SalaryPeriodTypes GetSalaryPeriodTypes()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			SalaryPeriodTypes daten = new SalaryPeriodTypes();

			dataAdapter.Fill(daten);

			return daten;
		}

		public SalaryPeriodTypes GetSalaryPeriodTypes(int id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

			SalaryPeriodTypes daten = new SalaryPeriodTypes();

			dataAdapter.Fill(daten);

			return daten;
		}

		public void UpdateSalaryPeriodTypes(SalaryPeriodTypes salaryperiodtypes)
		{
			UpdateSalaryPeriodTypes(salaryperiodtypes, null);
		}

		public void UpdateSalaryPeriodTypes(SalaryPeriodTypes salaryperiodtypes, SqlTransaction trans)
		{
			// A supplied transaction decides the connection, and a null transaction also clears
			// any transaction left on the cached commands.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);

			// The adapter needs all three commands in place here, because it chooses one per row
			// according to the row's state.
			DataHelper.UpdateSafely(dataAdapter, salaryperiodtypes);
		}

		public void DeleteSalaryPeriodTypes(int id)
		{
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[ID_PARAM].Value = id;

			try 
			{
				// The connection is opened by hand for ExecuteNonQuery and closed in finally, even
				// if the procedure fails.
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
