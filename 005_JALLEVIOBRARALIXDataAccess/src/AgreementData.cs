using JALLEVIO.BRARALIX.Common.Data;
using System;
using System.Data;
using System.Data.SqlClient;


namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// Data access class for Agreements table
	/// </summary>
	public class AgreementData
	{
		public const string ID_PARAM = "@ID";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string EMPLOYEE_IDS_PARAM = "@EMPLOYEE_IDS";
		public const string NAME_PARAM = "@NAME";
		public const string START_DATE_PARAM = "@START_DATE";
		public const string IS_EMPLOYMENT_DATE_PARAM = "@IS_EMPLOYMENT_DATE";
		public const string END_DATE_PARAM = "@END_DATE";

		private SqlCommand selectCommand;
		private SqlCommand selectMultipleCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;
		private SqlDataAdapter dataAdapter;
		private SqlConnection conn = new SqlConnection(Common.Configuration.ConnectionString);

		public AgreementData()
		{
			dataAdapter = new SqlDataAdapter();
			// Rows are filled into the "AGREEMENTS" table of the typed Agreements set.
			dataAdapter.TableMappings.Add("Table", "AGREEMENTS");
		}

		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetAgreements]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
				// Both filters are optional; each overload sets at most one and the other stays
				// cleared.
				selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}

		private SqlCommand getMultipleEmplSelectCommand(SqlConnection conn)
		{
			if (selectMultipleCommand == null)
			{
				selectMultipleCommand = new SqlCommand("[GetAgreementsMultipleEmpl]");
				selectMultipleCommand.CommandType = CommandType.StoredProcedure;
				// The id list is sent as one string up to 4000 characters; its format is whatever
				// GetAgreementsMultipleEmpl parses.
				selectMultipleCommand.Parameters.Add(EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar, 4000);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectMultipleCommand);
			}
			selectMultipleCommand.Connection = conn;
			return selectMultipleCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertAgreements]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// The generated ID is returned into the inserted row so later updates and deletes
				// in the same set can find it.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				insertCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				insertCommand.Parameters.Add(IS_EMPLOYMENT_DATE_PARAM, SqlDbType.Bit, 1, "IS_EMPLOYMENT_DATE");
				insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
			}
			else // This way we can reuse SqlCommands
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
				updateCommand = new SqlCommand("[UpdateAgreements]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The original ID version keys the update, so editing ID in memory does not
				// redirect the update to another row.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				updateCommand.Parameters.Add(START_DATE_PARAM, SqlDbType.DateTime, 8, "START_DATE");
				updateCommand.Parameters.Add(IS_EMPLOYMENT_DATE_PARAM, SqlDbType.Bit, 1, "IS_EMPLOYMENT_DATE");
				updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
			}
			else // This way we can reuse SqlCommands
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
				deleteCommand = new SqlCommand("[DeleteAgreements]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Unlike the other parameters this one has a source column, so the adapter takes
				// the ID of each deleted row.
				deleteCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID");
			}
			else // This way we can reuse SqlCommands
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}
			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		/// <summary>
		/// Method that executes the GetAgreements stored procedure.
		/// This method returns all agreements, without any other joined
		/// information
		/// </summary>
		public Agreements GetAgreements()
		{
			// Fill opens and closes the connection itself, so each read stands alone outside any
			// transaction.
			dataAdapter.SelectCommand = getSelectCommand(conn);
			Agreements agreements = new Agreements();
			dataAdapter.Fill(agreements);
			return agreements;
		}

		/// <summary>
		/// Method that executes the GetAgreements stored procedure.
		/// This method returns the agreement with the id given.
		/// </summary>
		public Agreements GetAgreements(int id)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Filtering by ID alone; EMPLOYEE_ID remains cleared from the previous call.
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;
			Agreements agreements = new Agreements();
			dataAdapter.Fill(agreements);
			return agreements;
		}

		/// <summary>
		/// Method that executes the GetAgreementsMultipleEmpl stored procedure.
		/// This method returns the agreements for the employees given by employeeIDs.
		/// </summary>
		public Agreements GetAgreements(string employeeIDs)
		{
			dataAdapter.SelectCommand = getMultipleEmplSelectCommand(conn);
			Agreements agreements = new Agreements();
			DataAccessHelper.FillByIDList(dataAdapter, EMPLOYEE_IDS_PARAM, employeeIDs, agreements);
			return agreements;
		}

		/// <summary>
		/// Method that executes the GetAgreements stored procedure.
		/// This method returns the agreements for the employee.
		/// </summary>
		public Agreements GetEmployeeAgreements(int employeeID)
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// Uses the same procedure as GetAgreements(int) but fills only the employee filter.
			dataAdapter.SelectCommand.Parameters[EMPLOYEE_ID_PARAM].Value = employeeID;
			Agreements agreements = new Agreements();
			dataAdapter.Fill(agreements);
			return agreements;
		}

		/// <summary>
		/// Method that saves any changes or inserts made to the appropriate table.
		/// </summary>
		public void UpdateAgreements(Agreements agreements)
		{
			UpdateAgreements(agreements, null);
		}

		/// <summary>
		/// Method that saves any changes or inserts made to the appropriate table.
		/// </summary>
		public void UpdateAgreements(Agreements agreements, SqlTransaction trans)
		{
			// A transaction's own connection must be used, or the commands would fail to enlist.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
			// Unlike the other classes this calls Update directly rather than
			// DataHelper.UpdateSafely, so any behaviour that helper adds does not apply here.
			dataAdapter.Update(agreements);
		}

		// <summary>
		/// Method that deletes an Agreement 
		/// </summary>
		public void DeleteAgreements(int id)
		{
			// Runs outside any transaction on the class's own connection.
			SqlCommand cmd = getDeleteCommand(conn, null);
			cmd.Parameters[ID_PARAM].Value = id;
			try
			{
				// The connection is opened here and always closed in the finally block, even if
				// the delete throws.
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
