/*
 * Moves salary period set rows between a SALARY_PERIOD_SETS table in a SalaryPeriodSets dataset
 * and SQL Server stored procedures. One SqlDataAdapter and four stored-procedure commands are kept
 * per instance. Each command is built on first use and cached; on later calls it is passed to
 * DataAccessHelper.CleanCommandParameters instead. Every call rebinds the command's connection
 * and, for writes, its transaction. Reads fill a new SalaryPeriodSets through the adapter. Saves
 * attach the insert, update and delete commands to the adapter and pass it with the data to
 * DataHelper.UpdateSafely. Deleting by id runs the delete command directly on the instance's own
 * connection.
 */
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class SalaryPeriodSetData
	{
		public const string SET_ID_PARAM = "@SET_ID";
		public const string NAME_PARAM = "@NAME";
		public const string DESCRIPTION_PARAM = "@DESCRIPTION";
		public const string EXPORT_FILE_ID_PARAM = "@EXPORT_FILE_ID";
		public const string FILE_NAME_FORMAT_PARAM = "@FILE_NAME_FORMAT";
		public const string LOCK_FILE_PARAM = "@LOCK_FILE";
		public const string LOCK_FILE_NAME_PARAM = "@LOCK_FILE_NAME";
		public const string EXPORT_XML_WITH_SCHEMA_PARAM = "@EXPORT_XML_WITH_SCHEMA";
		public const string SEND_EMAIL_PARAM = "@SEND_EMAIL";
		public const string EMAIL_ADDRESS_PARAM = "@EMAIL_ADDRESS";
		/// <summary>
		/// Built once per instance from Configuration.ConnectionString. It is used for every read,
		/// for saves without a transaction, and for DeleteSalaryPeriodSets.
		/// </summary>
		SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;
		SqlDataAdapter dataAdapter;

		public SalaryPeriodSetData(){
			dataAdapter = new SqlDataAdapter();
			// Fill names its first result "Table", so this mapping makes the rows land in the
			// dataset's SALARY_PERIOD_SETS table.
			dataAdapter.TableMappings.Add("Table", "SALARY_PERIOD_SETS");
			}

		SqlCommand getSelectCommand(SqlConnection conn) {
			if(selectCommand==null) {
				selectCommand = new SqlCommand("[GetSalaryPeriodSets]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// This parameter has no source column because it is not filled from a row; only
				// the filtered GetSalaryPeriodSets overload sets its value.
				selectCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4);
				}
			else {
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
			}
		
		SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) {
			if(insertCommand==null) {
				insertCommand = new SqlCommand("[InsertSalaryPeriodSets]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// As an output parameter, the SET_ID produced by the procedure is returned so the
				// adapter can write it back into the inserted row.
				insertCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				insertCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
				insertCommand.Parameters.Add(EXPORT_FILE_ID_PARAM, SqlDbType.Int, 4, "EXPORT_FILE_ID");
				insertCommand.Parameters.Add(FILE_NAME_FORMAT_PARAM, SqlDbType.NVarChar, 512, "FILE_NAME_FORMAT");
				insertCommand.Parameters.Add(LOCK_FILE_PARAM, SqlDbType.Bit, 1, "LOCK_FILE");
				insertCommand.Parameters.Add(LOCK_FILE_NAME_PARAM, SqlDbType.Bit, 1, "LOCK_FILE_NAME");
				insertCommand.Parameters.Add(EXPORT_XML_WITH_SCHEMA_PARAM, SqlDbType.Bit, 1, "EXPORT_XML_WITH_SCHEMA");
				insertCommand.Parameters.Add(SEND_EMAIL_PARAM, SqlDbType.Bit, 1, "SEND_EMAIL");
				insertCommand.Parameters.Add(EMAIL_ADDRESS_PARAM, SqlDbType.NVarChar, 30, "EMAIL_ADDRESS");
				}
			else {
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
			}

		SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) {
			if(updateCommand==null) {
				updateCommand = new SqlCommand("[UpdateSalaryPeriodSets]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original version identifies the row by the id it was loaded with, even if
				// SET_ID was edited in the dataset afterwards.
				updateCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 100, "NAME");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
				updateCommand.Parameters.Add(EXPORT_FILE_ID_PARAM, SqlDbType.Int, 4, "EXPORT_FILE_ID");
				updateCommand.Parameters.Add(FILE_NAME_FORMAT_PARAM, SqlDbType.NVarChar, 512, "FILE_NAME_FORMAT");
				updateCommand.Parameters.Add(LOCK_FILE_PARAM, SqlDbType.Bit, 1, "LOCK_FILE");
				updateCommand.Parameters.Add(LOCK_FILE_NAME_PARAM, SqlDbType.Bit, 1, "LOCK_FILE_NAME");
				updateCommand.Parameters.Add(EXPORT_XML_WITH_SCHEMA_PARAM, SqlDbType.Bit, 1, "EXPORT_XML_WITH_SCHEMA");
				updateCommand.Parameters.Add(SEND_EMAIL_PARAM, SqlDbType.Bit, 1, "SEND_EMAIL");
				updateCommand.Parameters.Add(EMAIL_ADDRESS_PARAM, SqlDbType.NVarChar, 30, "EMAIL_ADDRESS");
				}
			else {
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;
			return updateCommand;
			}

		SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) {
			if(deleteCommand==null) {
				deleteCommand = new SqlCommand("[DeleteSalaryPeriodSets]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// The same cached command also serves DeleteSalaryPeriodSets(int), which sets this
				// value directly rather than from a row.
				deleteCommand.Parameters.Add(SET_ID_PARAM, SqlDbType.Int, 4, "SET_ID");
				}
			else {
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
			}
		
		
		/// <summary>
		/// Calls the select procedure without setting the SET_ID value, unlike the overload below.
		/// </summary>
		public SalaryPeriodSets GetSalaryPeriodSets() {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			SalaryPeriodSets _salaryperiodsets = new SalaryPeriodSets();
			dataAdapter.Fill(_salaryperiodsets);
			return _salaryperiodsets;
			}
		

		/// <summary>
		/// Reuses the cached select command; the id goes into SET_ID and the procedure decides
		/// which rows come back.
		/// </summary>
		public SalaryPeriodSets GetSalaryPeriodSets(int set_id) {
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[SET_ID_PARAM].Value = set_id;
			SalaryPeriodSets _salaryperiodsets = new SalaryPeriodSets();
			dataAdapter.Fill(_salaryperiodsets);
			return _salaryperiodsets;
			}
		

		/// <summary>
		/// Saves with no transaction, so the commands run on this instance's connection.
		/// </summary>
		public void UpdateSalaryPeriodSets(SalaryPeriodSets salaryperiodsets) {
			UpdateSalaryPeriodSets(salaryperiodsets, null);
			}
		

		public void UpdateSalaryPeriodSets(SalaryPeriodSets salaryperiodsets, SqlTransaction trans) {
			// With a transaction, every command runs on that transaction's connection so all
			// changes join it. Without one, the instance's connection is used.
			SqlConnection conn = (trans==null)?this.conn:trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
			DataHelper.UpdateSafely(dataAdapter, salaryperiodsets);
			}

		public void DeleteSalaryPeriodSets(int set_id) {
			// Runs outside any transaction. The finally block closes the shared connection even
			// when the procedure throws.
			SqlCommand cmd = getDeleteCommand(this.conn, null);
			cmd.Parameters[SET_ID_PARAM].Value = set_id;
			try {
				conn.Open();
				cmd.ExecuteNonQuery();
				}
			finally {
				conn.Close();
				}
			}
	}
}
