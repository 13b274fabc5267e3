/*
 * Loads and saves payment rule rows through stored procedures, using one SqlDataAdapter whose
 * commands are created lazily and cached per instance. A read sets the adapter's select command,
 * optionally filtered by @ID, and fills a new PaymentRules. A save binds the insert, update and
 * delete commands to the instance connection, or to a transaction's connection, before
 * DataHelper.UpdateSafely applies the changes. DeletePaymentRules removes one rule by id with a
 * direct command call, bypassing the adapter. Every call on an instance shares the adapter, the
 * cached commands and the connection.
 */
namespace JALLEVIO.BRARALIX.DataAccess {
	using System;
	using JALLEVIO.BRARALIX.Common.Data;
	using System.Data;
	using System.Data.SqlClient;

	public class PaymentRuleData {
		public const string ID_PARAM = "@ID";
		public const string NAME_PARAM = "@NAME";
		public const string HOURLY_PAY_PARAM = "@HOURLY_PAY";
		public const string MONTHLY_PAY_PARAM = "@MONTHLY_PAY";
		public const string HOURS_PER_MONTH_PARAM = "@HOURS_PER_MONTH";
		public const string VACATION_PAY_PARAM = "@VACATION_PAY";
		public const string HOURLY_SERVICE_INCREMENT_PARAM = "@HOURLY_SERVICE_INCREMENT";
		public const string IS_HOURLY_PAY_PARAM = "@IS_HOURLY_PAY";
		public const string IS_FIXED_PAY_PARAM = "@IS_FIXED_PAY";
		public const string PAY_DIFF_TIMEBANK_PARAM = "@PAY_DIFF_TIMEBANK";
		public const string PAY_BONUS_PARAM = "@PAY_BONUS";

		public PaymentRuleData() {
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table "Table" to PAYMENT_RULES, so filled rows
			// land in the table of that name.
			dataAdapter.TableMappings.Add("Table", "PAYMENT_RULES");
		}

		#region DataAccessCommand Helper Functions

		private SqlCommand getSelectCommand(SqlConnection conn) {
			if (selectCommand == null) {
				selectCommand = new SqlCommand("[GetPaymentRules]");
				selectCommand.CommandType=CommandType.StoredProcedure;

				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int,4);

			} else {
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection=conn;
			return selectCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
			if (insertCommand == null) {
				insertCommand = new SqlCommand("[InsertPaymentRules]");
				insertCommand.CommandType=CommandType.StoredProcedure;

				// Declared as an output parameter. A command's UpdatedRowSource defaults to Both,
				// so after each insert the value the procedure returns in @ID is written back into
				// the row's ID column, giving a new rule its database key.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4,"ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				// Pay amounts are sent as Decimal, hours and vacation pay as Real (single
				// precision), and the four IS_/PAY_ flags as Bit.
				insertCommand.Parameters.Add(HOURLY_PAY_PARAM, SqlDbType.Decimal, 9, "HOURLY_PAY");
				insertCommand.Parameters.Add(MONTHLY_PAY_PARAM, SqlDbType.Decimal, 9, "MONTHLY_PAY");
				insertCommand.Parameters.Add(HOURS_PER_MONTH_PARAM, SqlDbType.Real, 4, "HOURS_PER_MONTH");
				insertCommand.Parameters.Add(VACATION_PAY_PARAM, SqlDbType.Real, 4, "VACATION_PAY");
				insertCommand.Parameters.Add(HOURLY_SERVICE_INCREMENT_PARAM, SqlDbType.Decimal, 9, "HOURLY_SERVICE_INCREMENT");
				insertCommand.Parameters.Add(IS_HOURLY_PAY_PARAM, SqlDbType.Bit, 1, "IS_HOURLY_PAY");
				insertCommand.Parameters.Add(IS_FIXED_PAY_PARAM, SqlDbType.Bit, 1, "IS_FIXED_PAY");
				insertCommand.Parameters.Add(PAY_DIFF_TIMEBANK_PARAM, SqlDbType.Bit, 1, "PAY_DIFF_TIMEBANK");
				insertCommand.Parameters.Add(PAY_BONUS_PARAM, SqlDbType.Bit, 1, "PAY_BONUS");
			} else {
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}

		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) {
			if (updateCommand == null) {
				updateCommand = new SqlCommand("[UpdatePaymentRules]");
				updateCommand.CommandType = CommandType.StoredProcedure;

				// Only ID reads the Original version, so the stored row is found by the key it was
				// loaded with. Every other column is sent with its current value.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				updateCommand.Parameters.Add(HOURLY_PAY_PARAM, SqlDbType.Decimal, 9, "HOURLY_PAY");
				updateCommand.Parameters.Add(MONTHLY_PAY_PARAM, SqlDbType.Decimal, 9, "MONTHLY_PAY");
				updateCommand.Parameters.Add(HOURS_PER_MONTH_PARAM, SqlDbType.Real, 4, "HOURS_PER_MONTH");
				updateCommand.Parameters.Add(VACATION_PAY_PARAM, SqlDbType.Real, 4, "VACATION_PAY");
				updateCommand.Parameters.Add(HOURLY_SERVICE_INCREMENT_PARAM, SqlDbType.Decimal, 9, "HOURLY_SERVICE_INCREMENT");
				updateCommand.Parameters.Add(IS_HOURLY_PAY_PARAM, SqlDbType.Bit, 1, "IS_HOURLY_PAY");
				updateCommand.Parameters.Add(IS_FIXED_PAY_PARAM, SqlDbType.Bit, 1, "IS_FIXED_PAY");
				updateCommand.Parameters.Add(PAY_DIFF_TIMEBANK_PARAM, SqlDbType.Bit, 1, "PAY_DIFF_TIMEBANK");
				updateCommand.Parameters.Add(PAY_BONUS_PARAM, SqlDbType.Bit, 1, "PAY_BONUS");
			} else {
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
		}

		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) {
			if (deleteCommand == null) {
				deleteCommand = new SqlCommand("[DeletePaymentRules]");
				deleteCommand.CommandType = CommandType.StoredProcedure;

				deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
			}else {
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}

		#endregion


		public PaymentRules GetPaymentRules() {
			dataAdapter.SelectCommand = getSelectCommand(conn);

			PaymentRules paymentrules = new PaymentRules();
			dataAdapter.Fill(paymentrules);
			return paymentrules;
		}

		public PaymentRules GetPaymentRules(int id) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;

			PaymentRules paymentrules = new PaymentRules();
			dataAdapter.Fill(paymentrules);
			return paymentrules;
		}

		public void UpdatePaymentRules(PaymentRules paymentrules) {
			UpdatePaymentRules(paymentrules,null);
		}

		/// <summary>
		/// A non-null transaction supplies the connection, so all three write commands run inside
		/// it. A null transaction falls back to the instance connection.
		/// </summary>
		public void UpdatePaymentRules(PaymentRules paymentrules,SqlTransaction trans) {
			SqlConnection currentConn = trans == null ? conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(currentConn,trans);
			dataAdapter.UpdateCommand = getUpdateCommand(currentConn,trans);
			dataAdapter.DeleteCommand = getDeleteCommand(currentConn,trans);
			DataHelper.UpdateSafely(dataAdapter,paymentrules);
		}

		/// <summary>
		/// Runs the delete procedure on the instance connection with no transaction. The connection
		/// is opened here because ExecuteNonQuery requires it and is closed in finally whether or
		/// not the call throws.
		/// </summary>
		public void DeletePaymentRules(int id) { //Paradigm free. Use with care!!
			SqlCommand deleteCmd = getDeleteCommand(conn,null);
			deleteCmd.Parameters[ID_PARAM].Value	= id;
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

		/// <summary>
		/// Shared by every Get and Update call. Each call reassigns the command it needs before
		/// using it, so calls on one instance must not overlap.
		/// </summary>
		SqlDataAdapter dataAdapter;

		/// <summary>
		/// Created once from the configured connection string and used by every call made without a
		/// transaction.
		/// </summary>
		SqlConnection conn = new SqlConnection(JALLEVIO.BRARALIX.Common.Configuration.ConnectionString);
	}
}
