/*
 * Reads and writes salary rows through stored procedures, using one SqlDataAdapter per instance
 * whose table mapping routes the unnamed result table into SALARIES. Reads go through one of two
 * lazily built select commands and fill a new Salaries object. Writes attach cached insert, update
 * and delete commands, bound to either this instance's connection or a caller's transaction, and
 * hand the adapter and data to DataHelper.UpdateSafely. Columns and parameters share names, so
 * each write parameter takes its value from the row column of the same name. DeleteSalaries
 * bypasses the adapter and runs the delete procedure directly by ID.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class SalaryData
	{
		/// <summary>
		/// These names are the stored-procedure parameter names. They also serve as indexer keys
		/// when the getters below set values, so changing one must be matched in the procedures.
		/// </summary>
		public const String ID_PARAM = "@ID";
		public const String EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const String SALARY_DATE_FROM_PARAM = "@SALARY_DATE_FROM";
		public const String SALARY_DATE_TO_PARAM = "@SALARY_DATE_TO";
		public const String PAYMENT_RULE_ID_PARAM = "@PAYMENT_RULE_ID";
		public const String HOURLY_PAY_PARAM = "@HOURLY_PAY";
		public const String MONTHLY_PAY_PARAM = "@MONTHLY_PAY";
		public const String HOURS_PER_MONTH_PARAM = "@HOURS_PER_MONTH";
		public const String VACATION_PAY_PARAM = "@VACATION_PAY";
		public const String HOURLY_SERVICE_INCREMENT_PARAM = "@HOURLY_SERVICE_INCREMENT";
		public const String IS_HOURLY_PAY_PARAM = "@IS_HOURLY_PAY";
		public const String IS_FIXED_PAY_PARAM = "@IS_FIXED_PAY";
		public const String PAY_DIFF_TIMEBANK_PARAM = "@PAY_DIFF_TIMEBANK";
		public const String PAY_BONUS_PARAM = "@PAY_BONUS";
		public const String RULE_SET_ID_PARAM = "@RULE_SET_ID";
		public const String EXTRA_PAY_SET_ID_PARAM = "@EXTRA_PAY_SET_ID";
		public const String FLEX_RULE_SET_ID_PARAM = "@FLEX_RULE_SET_ID";
		public const String LAST_CHANGED_PARAM = "@LAST_CHANGED";
		public const String USER_ID_PARAM = "@USER_ID";
		public const String EMPLOYEE_IDS_PARAM = "@EMPLOYEE_IDS";

		/// <summary>
		/// Each command is built on first use and then kept for the lifetime of the instance.
		/// </summary>
		private SqlCommand selectCommand = null;
		private SqlCommand selectMultipleEmplCommand = null;
		private SqlCommand insertCommand = null;
		private SqlCommand updateCommand = null;
		private SqlCommand deleteCommand = null;
		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// This is the default connection. When a transaction is supplied, UpdateSalaries uses the
		/// transaction's own connection instead.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public SalaryData()
		{
			dataAdapter = new SqlDataAdapter();
			// Fill names the first result set "Table", and this mapping sends its rows into the
			// SALARIES table of the object being filled.
			dataAdapter.TableMappings.Add("Table", "SALARIES");
		}

		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if(selectCommand==null) 
			{
				selectCommand = new SqlCommand();
				selectCommand.CommandText = "[GetSalaries]";
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;

			return selectCommand;
		}
		/// <summary>
		/// Uses a separate procedure because the employee IDs travel as one NVarChar(4000) string
		/// rather than as an int.
		/// </summary>
		private SqlCommand getSelectMultipleEmplCommand(SqlConnection conn) 
		{
			if(selectMultipleEmplCommand==null) 
			{
				selectMultipleEmplCommand = new SqlCommand();
				selectMultipleEmplCommand.CommandText = "[GetSalariesMultipleEmpl]";
				selectMultipleEmplCommand.CommandType = CommandType.StoredProcedure;
				selectMultipleEmplCommand.Parameters.Add(EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar, 4000);
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectMultipleEmplCommand);
			}
			selectMultipleEmplCommand.Connection = conn;

			return selectMultipleEmplCommand;
		}

		/// <summary>
		/// Builds the insert command once. Its parameters are tied to source columns, so when the
		/// adapter runs it per added row, each value comes from the matching column of that row.
		/// </summary>
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if(insertCommand==null) 
			{
				insertCommand = new SqlCommand();
				insertCommand.CommandText = "[InsertSalaries]";
				insertCommand.CommandType = CommandType.StoredProcedure;
				SqlParameter parameter;
				parameter = insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
				// Because this is an output parameter mapped to "ID", and a command's
				// UpdatedRowSource defaults to Both, the ID produced by the procedure is written
				// back into the inserted row. For example, a new row holding a temporary ID of -1
				// gets the database-assigned ID after the update.
				parameter.Direction = ParameterDirection.Output;
				parameter = insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				parameter = insertCommand.Parameters.Add(SALARY_DATE_FROM_PARAM, SqlDbType.DateTime, 8, "SALARY_DATE_FROM");
				parameter = insertCommand.Parameters.Add(SALARY_DATE_TO_PARAM, SqlDbType.DateTime, 8, "SALARY_DATE_TO");
				parameter = insertCommand.Parameters.Add(PAYMENT_RULE_ID_PARAM, SqlDbType.Int, 4, "PAYMENT_RULE_ID");
				parameter = insertCommand.Parameters.Add(HOURLY_PAY_PARAM, SqlDbType.Decimal, 9, "HOURLY_PAY");
				parameter = insertCommand.Parameters.Add(MONTHLY_PAY_PARAM, SqlDbType.Decimal, 9, "MONTHLY_PAY");
				parameter = insertCommand.Parameters.Add(HOURS_PER_MONTH_PARAM, SqlDbType.Decimal, 9, "HOURS_PER_MONTH");
				parameter = insertCommand.Parameters.Add(VACATION_PAY_PARAM, SqlDbType.Decimal, 9, "VACATION_PAY");
				parameter = insertCommand.Parameters.Add(HOURLY_SERVICE_INCREMENT_PARAM, SqlDbType.Decimal, 9, "HOURLY_SERVICE_INCREMENT");
				parameter = insertCommand.Parameters.Add(IS_HOURLY_PAY_PARAM, SqlDbType.Bit, 1, "IS_HOURLY_PAY");
				parameter = insertCommand.Parameters.Add(IS_FIXED_PAY_PARAM, SqlDbType.Bit, 1, "IS_FIXED_PAY");
				parameter = insertCommand.Parameters.Add(PAY_DIFF_TIMEBANK_PARAM, SqlDbType.Bit, 1, "PAY_DIFF_TIMEBANK");
				parameter = insertCommand.Parameters.Add(PAY_BONUS_PARAM, SqlDbType.Bit, 1, "PAY_BONUS");
				parameter = insertCommand.Parameters.Add(RULE_SET_ID_PARAM, SqlDbType.Int, 4, "RULE_SET_ID");
				parameter = insertCommand.Parameters.Add(EXTRA_PAY_SET_ID_PARAM, SqlDbType.Int, 4, "EXTRA_PAY_SET_ID");
				parameter = insertCommand.Parameters.Add(FLEX_RULE_SET_ID_PARAM, SqlDbType.Int, 4, "FLEX_RULE_SET_ID");
				parameter = insertCommand.Parameters.Add(LAST_CHANGED_PARAM, SqlDbType.DateTime, 8, "LAST_CHANGED");
				parameter = insertCommand.Parameters.Add(USER_ID_PARAM, SqlDbType.NVarChar, 20, "USER_ID");
			} 
			else 
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			// The transaction is reassigned on every call, including to null. Without this, a
			// cached command would still point at a transaction from an earlier call.
			insertCommand.Transaction = trans;

			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if(updateCommand==null) 
			{
				updateCommand = new SqlCommand();
				updateCommand.CommandText = "[UpdateSalaries]";
				updateCommand.CommandType = CommandType.StoredProcedure;
				SqlParameter parameter;
				parameter = updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
				// Reading the Original version sends the key the row was loaded with. If a row
				// loaded as ID 7 is changed to 9 in memory, @ID still carries 7.
				parameter.SourceVersion = DataRowVersion.Original;
				parameter = updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				parameter = updateCommand.Parameters.Add(SALARY_DATE_FROM_PARAM, SqlDbType.DateTime, 8, "SALARY_DATE_FROM");
				parameter = updateCommand.Parameters.Add(SALARY_DATE_TO_PARAM, SqlDbType.DateTime, 8, "SALARY_DATE_TO");
				parameter = updateCommand.Parameters.Add(PAYMENT_RULE_ID_PARAM, SqlDbType.Int, 4, "PAYMENT_RULE_ID");
				parameter = updateCommand.Parameters.Add(HOURLY_PAY_PARAM, SqlDbType.Decimal, 9, "HOURLY_PAY");
				parameter = updateCommand.Parameters.Add(MONTHLY_PAY_PARAM, SqlDbType.Decimal, 9, "MONTHLY_PAY");
				parameter = updateCommand.Parameters.Add(HOURS_PER_MONTH_PARAM, SqlDbType.Decimal, 9, "HOURS_PER_MONTH");
				parameter = updateCommand.Parameters.Add(VACATION_PAY_PARAM, SqlDbType.Decimal, 9, "VACATION_PAY");
				parameter = updateCommand.Parameters.Add(HOURLY_SERVICE_INCREMENT_PARAM, SqlDbType.Decimal, 9, "HOURLY_SERVICE_INCREMENT");
				parameter = updateCommand.Parameters.Add(IS_HOURLY_PAY_PARAM, SqlDbType.Bit, 1, "IS_HOURLY_PAY");
				parameter = updateCommand.Parameters.Add(IS_FIXED_PAY_PARAM, SqlDbType.Bit, 1, "IS_FIXED_PAY");
				parameter = updateCommand.Parameters.Add(PAY_DIFF_TIMEBANK_PARAM, SqlDbType.Bit, 1, "PAY_DIFF_TIMEBANK");
				parameter = updateCommand.Parameters.Add(PAY_BONUS_PARAM, SqlDbType.Bit, 1, "PAY_BONUS");
				parameter = updateCommand.Parameters.Add(RULE_SET_ID_PARAM, SqlDbType.Int, 4, "RULE_SET_ID");
				parameter = updateCommand.Parameters.Add(EXTRA_PAY_SET_ID_PARAM, SqlDbType.Int, 4, "EXTRA_PAY_SET_ID");
				parameter = updateCommand.Parameters.Add(FLEX_RULE_SET_ID_PARAM, SqlDbType.Int, 4, "FLEX_RULE_SET_ID");
				parameter = updateCommand.Parameters.Add(LAST_CHANGED_PARAM, SqlDbType.DateTime, 8, "LAST_CHANGED");
				parameter = updateCommand.Parameters.Add(USER_ID_PARAM, SqlDbType.NVarChar, 20, "USER_ID");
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
		/// The delete command needs only the row key. It serves both the adapter's deleted rows and
		/// the direct DeleteSalaries call.
		/// </summary>
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if(deleteCommand==null) 
			{
				deleteCommand = new SqlCommand();
				deleteCommand.CommandText = "[DeleteSalaries]";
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

		public Salaries GetSalaries()
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			Salaries daten = new Salaries();

			dataAdapter.Fill(daten);

			return daten;
		}

		public Salaries GetSalaries(int id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

			Salaries daten = new Salaries();

			dataAdapter.Fill(daten);

			return daten;
		}

		public Salaries GetEmployeeSalaries(int employeeId)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);

			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeId;

			Salaries daten = new Salaries();

			dataAdapter.Fill(daten);

			return daten;
		}

		public Salaries GetEmployeeSalariesMultipleEmpl(string employeeIDs)
		{
			dataAdapter.SelectCommand = getSelectMultipleEmplCommand(conn);

			Salaries daten = new Salaries();

			// DataAccessHelper.FillByIDList is handed the parameter name, the raw ID string and
			// the target, and it performs the fill.
			DataAccessHelper.FillByIDList(dataAdapter, EMPLOYEE_IDS_PARAM, employeeIDs, daten);

			return daten;
		}

		public void UpdateSalaries(Salaries salaries)
		{
			UpdateSalaries(salaries, null);
		}

		public void UpdateSalaries(Salaries salaries, SqlTransaction trans)
		{
			// With a transaction, all three commands must run on that transaction's connection.
			// Pairing the transaction with this instance's own connection would not match.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);

			// All three commands are attached before this call, because the adapter picks insert,
			// update or delete according to each row's state.
			DataHelper.UpdateSafely(dataAdapter, salaries);
		}

		/// <summary>
		/// Deletes one row at once, with no transaction and without touching any loaded Salaries
		/// data.
		/// </summary>
		public void DeleteSalaries(int id)
		{
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[ID_PARAM].Value = id;

			try 
			{
				// ExecuteNonQuery needs an open connection; unlike Fill, it does not open one
				// itself.
				conn.Open();
				cmd.ExecuteNonQuery();
			} 
			finally 
			{
				// The close sits in finally, so the connection is released even when the procedure
				// throws.
				conn.Close();
			}
		}
	}
}
