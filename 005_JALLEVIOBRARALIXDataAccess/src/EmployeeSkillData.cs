/*
 * Reads and writes employee skill rows through stored procedures, using one SqlDataAdapter and
 * four commands that are built on first use and then cached on the instance. Each Get overload
 * points the adapter at the select command, sets the filter values it takes and fills a new
 * EmployeeSkills. UpdateEmployeeSkills binds the insert, update and delete commands to one
 * connection and an optional transaction, then hands the adapter and data to
 * DataHelper.UpdateSafely. DeleteEmployeeSkills skips the adapter and runs the delete procedure
 * directly for one key pair.
 */
namespace JALLEVIO.BRARALIX.DataAccess {
	using JALLEVIO.BRARALIX.Common.Data;
	using System.Data;
	using System.Data.SqlClient;

	public class EmployeeSkillData {
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string ORIGINAL_EMPLOYEE_ID_PARAM = "@ORIGINAL_EMPLOYEE_ID";
		public const string SKILL_ID_PARAM = "@SKILL_ID";
		public const string ORIGINAL_SKILL_ID_PARAM = "@ORIGINAL_SKILL_ID";
		public const string GRADE_PARAM = "@GRADE";

		public EmployeeSkillData() {
			dataAdapter = new SqlDataAdapter();
			// Renames the adapter's default source table "Table", so rows read by Fill go into the
			// table called EMPLOYEE_SKILLS.
			dataAdapter.TableMappings.Add("Table", "EMPLOYEE_SKILLS");
		}

		#region DataAccessCommand Helper Functions

		/// <summary>
		/// The command is built once. Later calls reuse it after
		/// DataAccessHelper.CleanCommandParameters and only rebind the connection. Its two int
		/// parameters have no SourceColumn because they are filled by hand from method arguments.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn) {
			if (selectCommand == null) {
				selectCommand = new SqlCommand("[GetEmployeeSkills]");
				selectCommand.CommandType=CommandType.StoredProcedure;

				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int,4);
				selectCommand.Parameters.Add(SKILL_ID_PARAM, SqlDbType.Int,4);

			} else {
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection=conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
			if (insertCommand == null) {
				insertCommand = new SqlCommand("[InsertEmployeeSkills]");
				insertCommand.CommandType=CommandType.StoredProcedure;

				// SourceColumn ties each parameter to a row column, so the adapter copies that
				// row's values into the parameters for every added row.
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(SKILL_ID_PARAM, SqlDbType.Int, 4, "SKILL_ID");
				insertCommand.Parameters.Add(GRADE_PARAM, SqlDbType.TinyInt, 3, "GRADE");
			} else {
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) {
			if (updateCommand == null) {
				updateCommand = new SqlCommand("[UpdateEmployeeSkills]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				// The key parameters read the Original row version. If a row's SKILL_ID is changed
				// from 3 to 5, @ORIGINAL_SKILL_ID gets 3 to find the stored row and @SKILL_ID gets
				// 5 as the new value.
				updateCommand.Parameters.Add(ORIGINAL_EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(ORIGINAL_SKILL_ID_PARAM, SqlDbType.Int, 4, "SKILL_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(SKILL_ID_PARAM, SqlDbType.Int, 4, "SKILL_ID");
				updateCommand.Parameters.Add(GRADE_PARAM, SqlDbType.TinyInt, 3, "GRADE");
			} else {
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) {
			if (deleteCommand == null) {
				deleteCommand = new SqlCommand("[DeleteEmployeeSkills]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				deleteCommand.Parameters.Add(SKILL_ID_PARAM, SqlDbType.Int, 4, "SKILL_ID");
			}else {
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}

		#endregion


		/// <summary>
		/// No parameter values are assigned here, so what the procedure receives for both ids
		/// depends on the state getSelectCommand leaves them in.
		/// </summary>
		public EmployeeSkills GetEmployeeSkills() {
			dataAdapter.SelectCommand = getSelectCommand(conn);

			EmployeeSkills employeeskills = new EmployeeSkills();
			// Fill opens the shared connection itself when it is closed and closes it again
			// afterwards.
			dataAdapter.Fill(employeeskills);
			return employeeskills;
		}

		public EmployeeSkills GetEmployeeSkills(int employee_id, int skill_id) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employee_id;
			dataAdapter.SelectCommand.Parameters[SKILL_ID_PARAM].Value = skill_id;

			EmployeeSkills employeeskills = new EmployeeSkills();
			dataAdapter.Fill(employeeskills);
			return employeeskills;
		}

		public EmployeeSkills GetEmployeeSkills(int employee_id) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employee_id;

			EmployeeSkills employeeskills = new EmployeeSkills();
			dataAdapter.Fill(employeeskills);
			return employeeskills;
		}

		public void UpdateEmployeeSkills(EmployeeSkills employeeskills) {
			UpdateEmployeeSkills(employeeskills,null);
		}

		/// <summary>
		/// With a transaction, the commands use the transaction's own connection, because a command
		/// enlisted in a transaction must run on that connection. Without one, they use the
		/// instance connection.
		/// </summary>
		public void UpdateEmployeeSkills(EmployeeSkills employeeskills,SqlTransaction trans) {
			SqlConnection currentConn = trans == null ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(currentConn,trans);
			dataAdapter.UpdateCommand = getUpdateCommand(currentConn,trans);
			dataAdapter.DeleteCommand = getDeleteCommand(currentConn,trans);
			DataHelper.UpdateSafely(dataAdapter,employeeskills);
		}

		/// <summary>
		/// The connection is opened explicitly because ExecuteNonQuery, unlike Fill, needs an open
		/// connection. The finally block closes it even when the procedure throws. Passing a null
		/// transaction keeps this delete outside any caller's transaction.
		/// </summary>
		public void DeleteEmployeeSkills(int employee_id, int skill_id) { //Paradigm free. Use with care!!
			SqlCommand deleteCmd = getDeleteCommand(conn,null);
			deleteCmd.Parameters[EMPLOYEE_ID_PARAM].Value	= employee_id;
			deleteCmd.Parameters[SKILL_ID_PARAM].Value	= skill_id;
			try {
				conn.Open();
				deleteCmd.ExecuteNonQuery();
			}
			finally {
				conn.Close();
			}
		}

		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		SqlDataAdapter dataAdapter;

		/// <summary>
		/// One connection per instance, created from the configured connection string when the
		/// object is constructed.
		/// </summary>
		SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);
	}
}
