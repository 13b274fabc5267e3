namespace JALLEVIO.BRARALIX.DataAccess
{
	using System.Data;
	using System.Data.SqlClient;
	using JALLEVIO.BRARALIX.Common;
	using JALLEVIO.BRARALIX.Common.Data;

	/// <summary>
	/// Data access layer used for accessing Agreement_details table. It
	/// has methods for selecting, inserting, updating and deleting
	/// records from this table.
	/// </summary>
	public class AgreementDetailData
	{
		/// <summary>
		/// Constant used to reference the EMPLOYEE_ID field in the parameter.
		/// </summary>
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";

		/// <summary>
		/// Constant used to reference the EMPLOYEE_IDS field in the parameter.
		/// </summary>
		public const string EMPLOYEE_IDS_PARAM = "@EMPLOYEE_IDS";
		
		/// <summary>
		/// Constant used to reference the AGREEMENT_ID field in the database.
		/// </summary>
		public const string AGREEMENT_ID_PARAM = "@AGREEMENT_ID";

		/// <summary>
		/// Constant used to reference the ORIGINAL_WEEK_NR field in the database.
		/// </summary>
		public const string ORIGINAL_WEEK_NR_PARAM = "@ORIGINAL_WEEK_NR";

		/// <summary>
		/// Constant used to reference the ORIGINAL_DEP_ID field in the database.
		/// </summary>
		public const string ORIGINAL_DEP_ID_PARAM = "@ORIGINAL_DEP_ID";
		
		/// <summary>
		/// Constant used to reference the WEEK_NR field in the database.
		/// </summary>
		public const string WEEK_NR_PARAM = "@WEEK_NR";
		
		/// <summary>
		/// Constant used to reference the DEP_ID field in the database.
		/// </summary>
		public const string DEP_ID_PARAM = "@DEP_ID";
		
		/// <summary>
		/// Constant used to reference the MONDAY field in the database.
		/// </summary>
		public const string MONDAY_PARAM = "@MONDAY";

		/// <summary>
		/// Constant used to reference the TUESDAY field in the database.
		/// </summary>
		public const string TUESDAY_PARAM = "@TUESDAY";

		/// <summary>
		/// Constant used to reference the WEDNESDAY field in the database.
		/// </summary>
		public const string WEDNESDAY_PARAM = "@WEDNESDAY";

		/// <summary>
		/// Constant used to reference the THURSDAY field in the database.
		/// </summary>
		public const string THURSDAY_PARAM = "@THURSDAY";

		/// <summary>
		/// Constant used to reference the FRIDAY field in the database.
		/// </summary>
		public const string FRIDAY_PARAM = "@FRIDAY";

		/// <summary>
		/// Constant used to reference the SATURDAY field in the database.
		/// </summary>
		public const string SATURDAY_PARAM = "@SATURDAY";

		/// <summary>
		/// Constant used to reference the SUNDAY field in the database.
		/// </summary>
		public const string SUNDAY_PARAM = "@SUNDAY";

		#region Instance Variables

		/// <summary>
		/// Five cached commands share one adapter; whichever select was used last stays attached as
		/// its SelectCommand.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand selectMultipleCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// One connection per instance; instances are not meant to run operations concurrently
		/// because commands and the adapter are shared.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		#endregion Instance variables

		#region Constructors

		/// <summary>
		/// Constructor. Initializes the dataAdapter object.
		/// </summary>
		public AgreementDetailData()
		{
			// Create data adapter for this table.
			this.dataAdapter = new SqlDataAdapter();
			// Maps the default "Table" result to AGREEMENT_DETAILS in the typed set.
			dataAdapter.TableMappings.Add("Table", "AGREEMENT_DETAILS");
		}	//AgreementDetailData()

		#endregion Constructors

		#region Query methods

		// Get select stored procedure
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// Command and its four filter parameters are created on first use and reused
			// afterwards.
			if (this.selectCommand == null)
			{
				this.selectCommand = new SqlCommand("[GetAgreementDetails]");
				this.selectCommand.CommandType = CommandType.StoredProcedure;
				// A row is identified by agreement, week number and department; the employee
				// parameter is a separate filter set by its own method.
				SqlParameter employeeIdParam = this.selectCommand.Parameters.Add(EMPLOYEE_ID_PARAM, SqlDbType.Int, 4);
				SqlParameter agreementIdParam = this.selectCommand.Parameters.Add(AGREEMENT_ID_PARAM, SqlDbType.Int, 4);
				// Week number is sent as TinyInt, so it must fit in the range 0 to 255.
				SqlParameter weekNrParam = this.selectCommand.Parameters.Add(WEEK_NR_PARAM, SqlDbType.TinyInt, 3);
				SqlParameter depIdParam = this.selectCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);

			}
			else
			{
				// Clearing is essential here because one command serves several filter
				// combinations; leftover values would add unintended filters.
				DataAccessHelper.CleanCommandParameters(this.selectCommand);
			}

			this.selectCommand.Connection = conn;
			return this.selectCommand;
		} // getSelectCommand()

		/// <summary>
		/// A select command for selecting agreement details for multiple employees.
		/// </summary>
		/// <param name="conn">The connection to be used with the command.</param>
		/// <returns>Command that takes in multiple user ids in string separated by comma continuance.</returns>
		private SqlCommand getMultipleEmplSelectCommand(SqlConnection conn)
		{
			// A separate cached command so the multi-employee lookup does not disturb the
			// single-filter command's parameters.
			if (this.selectMultipleCommand == null)
			{
				this.selectMultipleCommand = new SqlCommand("[GetAgreementDetailsMultipleEmpl]");
				this.selectMultipleCommand.CommandType = CommandType.StoredProcedure;
				// Employee ids are passed as a single comma-separated string of at most 4000
				// characters, for example "12,45,78"; longer lists are sent in parts.
				SqlParameter employeeIdParam = this.selectMultipleCommand.Parameters.Add(EMPLOYEE_IDS_PARAM, SqlDbType.NVarChar, 4000);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.selectMultipleCommand);
			}

			this.selectMultipleCommand.Connection = conn;
			return this.selectMultipleCommand;
		} // getMultipleEmplSelectCommand()

		// Retrieve a specifc record from the database table
		public AgreementDetails GetAgreementDetails(int agreement_id, byte week_nr, int dep_id)
		{
			// Only agreement, week and department are set; the employee filter stays cleared from
			// the previous call.
			this.dataAdapter.SelectCommand = this.getSelectCommand(this.conn);
			this.dataAdapter.SelectCommand.Parameters[AgreementDetailData.AGREEMENT_ID_PARAM].Value = agreement_id;
			this.dataAdapter.SelectCommand.Parameters[AgreementDetailData.WEEK_NR_PARAM].Value = week_nr;
			this.dataAdapter.SelectCommand.Parameters[AgreementDetailData.DEP_ID_PARAM].Value = dep_id;
			AgreementDetails agreementdetails = new AgreementDetails();
			this.dataAdapter.Fill(agreementdetails);
			return agreementdetails;
		} // GetAgreementDetails()

		/// <summary>
		/// Loads details for several employees in one call using a comma-separated id list.
		/// </summary>
		public AgreementDetails GetAgreementDetails(string employeeIDs)
		{
			this.dataAdapter.SelectCommand = this.getMultipleEmplSelectCommand(this.conn);
			// Splitting and parsing happen in the stored procedure; a list longer than the
			// parameter is sent in parts.
			AgreementDetails agreementdetails = new AgreementDetails();
			DataAccessHelper.FillByIDList(this.dataAdapter, AgreementDetailData.EMPLOYEE_IDS_PARAM, employeeIDs, agreementdetails);
			return agreementdetails;
		} //GetAgreementDetails

		/// <summary>
		/// Loads all agreement details for one employee through the shared select command with only
		/// the employee filter set.
		/// </summary>
		public AgreementDetails GetEmployeeAgreementDetails(int employeeID)
		{
			this.dataAdapter.SelectCommand = this.getSelectCommand(this.conn);
			this.dataAdapter.SelectCommand.Parameters[AgreementDetailData.EMPLOYEE_ID_PARAM].Value = employeeID;
			AgreementDetails agreementdetails = new AgreementDetails();
			this.dataAdapter.Fill(agreementdetails);
			return agreementdetails;
		}

		// Retrieve all records from the database table
		public AgreementDetails GetAgreementDetails()
		{
			// No filter values are set, so every filter parameter is cleared and the procedure is
			// expected to return all rows.
			this.dataAdapter.SelectCommand = this.getSelectCommand(this.conn);
			AgreementDetails agreementdetails = new AgreementDetails();
			this.dataAdapter.Fill(agreementdetails);
			return agreementdetails;
		} // GetAgreementDetails()

		#endregion Query methods

		#region Update methods

		// Get insert stored procedure
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.insertCommand == null)
			{
				this.insertCommand = new SqlCommand("[InsertAgreementDetails]");
				this.insertCommand.CommandType = CommandType.StoredProcedure;
				// Insert has no output parameters; the key is formed by agreement, week and
				// department values supplied by the row.
				SqlParameter agreement_idParam = this.insertCommand.Parameters.Add(AGREEMENT_ID_PARAM, SqlDbType.Int, 4, "AGREEMENT_ID");
				SqlParameter week_nrParam = this.insertCommand.Parameters.Add(WEEK_NR_PARAM, SqlDbType.TinyInt, 3, "WEEK_NR");
				SqlParameter dep_idParam = this.insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				SqlParameter mondayParam = this.insertCommand.Parameters.Add(MONDAY_PARAM, SqlDbType.NVarChar, 150, "MONDAY");
				SqlParameter tuesdayParam = this.insertCommand.Parameters.Add(TUESDAY_PARAM, SqlDbType.NVarChar, 150, "TUESDAY");
				SqlParameter wednesdayParam = this.insertCommand.Parameters.Add(WEDNESDAY_PARAM, SqlDbType.NVarChar, 150, "WEDNESDAY");
				SqlParameter thursdayParam = this.insertCommand.Parameters.Add(THURSDAY_PARAM, SqlDbType.NVarChar, 150, "THURSDAY");
				SqlParameter fridayParam = this.insertCommand.Parameters.Add(FRIDAY_PARAM, SqlDbType.NVarChar, 150, "FRIDAY");
				SqlParameter saturdayParam = this.insertCommand.Parameters.Add(SATURDAY_PARAM, SqlDbType.NVarChar, 150, "SATURDAY");
				SqlParameter sundayParam = this.insertCommand.Parameters.Add(SUNDAY_PARAM, SqlDbType.NVarChar, 150, "SUNDAY");

			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.insertCommand);
			}

			this.insertCommand.Connection = conn;
			// Transaction may be null, in which case the insert runs without a transaction on the
			// given connection.
			this.insertCommand.Transaction = trans;
			return this.insertCommand;
		} // getInsertCommand()

		// Get update stored procedure
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.updateCommand == null)
			{
				this.updateCommand = new SqlCommand("[UpdateAgreementDetails]");
				this.updateCommand.CommandType = CommandType.StoredProcedure;
				// The agreement id parameter takes the original value only; the agreement itself
				// cannot be moved by an update.
				SqlParameter originalAgreement_idParam = this.updateCommand.Parameters.Add(AGREEMENT_ID_PARAM, SqlDbType.Int, 4, "AGREEMENT_ID");
				originalAgreement_idParam.SourceVersion = DataRowVersion.Original;
				// Original week and department values locate the existing row, while the current
				// values below let the key be changed.
				SqlParameter agreement_idParam = this.updateCommand.Parameters.Add(ORIGINAL_WEEK_NR_PARAM, SqlDbType.TinyInt, 3, "WEEK_NR");
				agreement_idParam.SourceVersion = DataRowVersion.Original;
				SqlParameter originalDep_idParam = this.updateCommand.Parameters.Add(ORIGINAL_DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				originalDep_idParam.SourceVersion = DataRowVersion.Original;
				// Current week number and department are sent separately so a row can be moved to
				// another week or department.
				SqlParameter week_nrParam = this.updateCommand.Parameters.Add(WEEK_NR_PARAM, SqlDbType.TinyInt, 3, "WEEK_NR");
				SqlParameter dep_idParam = this.updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				SqlParameter mondayParam = this.updateCommand.Parameters.Add(MONDAY_PARAM, SqlDbType.NVarChar, 150, "MONDAY");
				SqlParameter tuesdayParam = this.updateCommand.Parameters.Add(TUESDAY_PARAM, SqlDbType.NVarChar, 150, "TUESDAY");
				SqlParameter wednesdayParam = this.updateCommand.Parameters.Add(WEDNESDAY_PARAM, SqlDbType.NVarChar, 150, "WEDNESDAY");
				SqlParameter thursdayParam = this.updateCommand.Parameters.Add(THURSDAY_PARAM, SqlDbType.NVarChar, 150, "THURSDAY");
				SqlParameter fridayParam = this.updateCommand.Parameters.Add(FRIDAY_PARAM, SqlDbType.NVarChar, 150, "FRIDAY");
				SqlParameter saturdayParam = this.updateCommand.Parameters.Add(SATURDAY_PARAM, SqlDbType.NVarChar, 150, "SATURDAY");
				SqlParameter sundayParam = this.updateCommand.Parameters.Add(SUNDAY_PARAM, SqlDbType.NVarChar, 150, "SUNDAY");
				
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.updateCommand);
			}

			this.updateCommand.Connection = conn;
			this.updateCommand.Transaction = trans;
			return this.updateCommand;
		} // getUpdateCommand()

		// Get delete stored procedure
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.deleteCommand == null)
			{
				this.deleteCommand = new SqlCommand("[DeleteAgreementDetails]");
				this.deleteCommand.CommandType = CommandType.StoredProcedure;
				// Delete uses original key values so rows changed and then deleted in memory still
				// match the stored record.
				SqlParameter originalAgreement_idParam = this.deleteCommand.Parameters.Add(AGREEMENT_ID_PARAM, SqlDbType.Int, 4, "AGREEMENT_ID");
				originalAgreement_idParam.SourceVersion = DataRowVersion.Original;
				SqlParameter agreement_idParam = this.deleteCommand.Parameters.Add(WEEK_NR_PARAM, SqlDbType.TinyInt, 3, "WEEK_NR");
				agreement_idParam.SourceVersion = DataRowVersion.Original;
				SqlParameter originalDep_idParam = this.deleteCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				originalDep_idParam.SourceVersion = DataRowVersion.Original;
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.deleteCommand);
			}

			this.deleteCommand.Connection = conn;
			this.deleteCommand.Transaction = trans;
			return this.deleteCommand;
		} // getDeleteCommand

		// Update records in the database
		public void UpdateAgreementDetails(JALLEVIO.BRARALIX.Common.Data.AgreementDetails agreementdetails)
		{
			this.UpdateAgreementDetails(agreementdetails, null);
		} // UpdateAgreementDetails()

		// Update records in the database using a transaction. This method requires the calling 
		// method to pass the tranasaction to be used when accessing SQL Command methods.
		public void UpdateAgreementDetails(JALLEVIO.BRARALIX.Common.Data.AgreementDetails agreementdetails, SqlTransaction trans)
		{
			/* If trans is null, uses the connection object to get the connection, otherwise gets the connection from the transaction. */
			SqlConnection connection = (trans == null) ? this.conn : trans.Connection;
			
			// Shared connection and transaction keep inserts, updates and deletes in one unit when
			// a transaction is passed.
			this.dataAdapter.InsertCommand = this.getInsertCommand(connection, trans);
			this.dataAdapter.UpdateCommand = this.getUpdateCommand(connection, trans);
			this.dataAdapter.DeleteCommand = this.getDeleteCommand(connection, trans);

			// Unlike the other data classes this calls the adapter directly, so errors from Update
			// reach the caller as thrown.
			this.dataAdapter.Update(agreementdetails);
		} // UpdateAgreementDetails()

		/// <summary>
		/// Deletes a single row by its three-part key, always outside any caller transaction.
		/// </summary>
		public void DeleteAgreementDetails(int agreement_id, byte week_nr, int dep_id)
		{
			SqlCommand cmd = this.getDeleteCommand(this.conn, null);
			cmd.Parameters[AgreementDetailData.AGREEMENT_ID_PARAM].Value = agreement_id;
			cmd.Parameters[AgreementDetailData.WEEK_NR_PARAM].Value = week_nr;
			cmd.Parameters[AgreementDetailData.DEP_ID_PARAM].Value = dep_id;

			try
			{
				// Connection is opened for the delete only and closed in finally whatever happens.
				this.conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				this.conn.Close();
			}
		} // DeleteAgreementDetails()

		#endregion Update methods
	}
}
