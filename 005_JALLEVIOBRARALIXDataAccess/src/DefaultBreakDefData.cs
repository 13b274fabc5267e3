namespace JALLEVIO.BRARALIX.DataAccess
{
	using System.Data;
	using System.Data.SqlClient;
	using JALLEVIO.BRARALIX.Common;
	using JALLEVIO.BRARALIX.Common.Data;

	/// <summary>
	/// Data access layer used for accessing DefaultBreakDef table. It
	/// has methods for selecting, inserting, updating and deleting
	/// records from this table.
	/// </summary>
	public class DefaultBreakDefData
	{
		/// <summary>
		/// Constant for the DEF_ID parameter in SQL SP.
		/// </summary>
		public const string DEF_ID_PARAM = "@DEF_ID";
		
		/// <summary>
		/// Constant for the EDITION_ID parameter in SQL SP.
		/// </summary>
		public const string EDITION_ID_PARAM = "@EDITION_ID";
		
		/// <summary>
		/// Constant for the BREAK_PLAN parameter in SQL SP.
		/// </summary>
		public const string BREAK_PLAN_PARAM = "@BREAK_PLAN";

		#region Instance Variables

		/// <summary>
		/// Commands are cached per instance and reused, so their parameter definitions are created
		/// only once.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		private SqlDataAdapter dataAdapter;
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		#endregion Instance variables

		#region Constructors

		/// <summary>
		/// Constructor. Initializes the dataAdapter object.
		/// </summary>
		public DefaultBreakDefData()
		{
			// Create data adapter for this table.
			this.dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default result name onto DEFAULT_BREAK_DEFS so Fill populates
			// that table in the typed set.
			dataAdapter.TableMappings.Add("Table", "DEFAULT_BREAK_DEFS");
		}

		#endregion Constructors

		#region Query methods

		// Get select stored procedure
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			// Created lazily on first call; subsequent calls reuse the command and clear parameter
			// values left by the previous call.
			if (this.selectCommand == null)
			{
				this.selectCommand = new SqlCommand("[GetDefaultBreakDefs]");
				this.selectCommand.CommandType = CommandType.StoredProcedure;
				SqlParameter defIdParam = this.selectCommand.Parameters.Add(DEF_ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				// Without clearing, a DEF_ID from an earlier filtered call would carry into the
				// unfiltered overload and narrow its result.
				DataAccessHelper.CleanCommandParameters(this.selectCommand);
			}

			this.selectCommand.Connection = conn;
			return this.selectCommand;
		} // getSelectCommand()

		// Retrieve all records from the database table
		public DefaultBreakDefs GetDefaultBreakDefs()
		{
			// No DEF_ID value is set here, so the procedure receives the cleared parameter and is
			// expected to return all records.
			this.dataAdapter.SelectCommand = this.getSelectCommand(this.conn);
			DefaultBreakDefs defaultbreakdefs = new DefaultBreakDefs();
			this.dataAdapter.Fill(defaultbreakdefs);
			return defaultbreakdefs;
		} // GetDefaultBreakDefs()

		// Retrieve a specific record from database table based on ID
		public DefaultBreakDefs GetDefaultBreakDefs(int def_id)
		{
			this.dataAdapter.SelectCommand = this.getSelectCommand(this.conn);
			// Same command as the unfiltered call; only this value makes it return a single
			// definition.
			this.dataAdapter.SelectCommand.Parameters[DefaultBreakDefData.DEF_ID_PARAM].Value = def_id;
			DefaultBreakDefs defaultbreakdefs = new DefaultBreakDefs();
			this.dataAdapter.Fill(defaultbreakdefs);
			return defaultbreakdefs;
		} // GetDefaultBreakDefs()

		#endregion Query methods

		#region Update methods

		// Get insert stored procedure
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.insertCommand == null)
			{
				this.insertCommand = new SqlCommand("[InsertDefaultBreakDefs]");
				this.insertCommand.CommandType = CommandType.StoredProcedure;
				// DEF_ID is returned by the procedure as an output value and copied back into the
				// new row's key column.
				SqlParameter def_idParam = this.insertCommand.Parameters.Add(DEF_ID_PARAM, SqlDbType.Int, 4, "DEF_ID");
				def_idParam.Direction = ParameterDirection.Output;
				SqlParameter edition_idParam = this.insertCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
				// Break plan is limited to 150 characters by the parameter size; longer text is
				// truncated when sent.
				SqlParameter break_planParam = this.insertCommand.Parameters.Add(BREAK_PLAN_PARAM, SqlDbType.NVarChar, 150, "BREAK_PLAN");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.insertCommand);
			}

			this.insertCommand.Connection = conn;
			// A null transaction means the command runs on its own; a non-null one must belong to
			// the given connection.
			this.insertCommand.Transaction = trans;
			return this.insertCommand;
		} // getInsertCommand()

		// Get update stored procedure
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (this.updateCommand == null)
			{
				this.updateCommand = new SqlCommand("[UpdateDefaultBreakDefs]");
				this.updateCommand.CommandType = CommandType.StoredProcedure;
				SqlParameter originalDef_idParam = this.updateCommand.Parameters.Add(DEF_ID_PARAM, SqlDbType.Int, 4, "DEF_ID");
				// The original key is sent so the update targets the record as loaded, not any
				// edited key value.
				originalDef_idParam.SourceVersion = DataRowVersion.Original;
				SqlParameter edition_idParam = this.updateCommand.Parameters.Add(EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
				SqlParameter break_planParam = this.updateCommand.Parameters.Add(BREAK_PLAN_PARAM, SqlDbType.NVarChar, 150, "BREAK_PLAN");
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
				this.deleteCommand = new SqlCommand("[DeleteDefaultBreakDefs]");
				this.deleteCommand.CommandType = CommandType.StoredProcedure;
				// Delete reads DEF_ID from the current row version; for rows marked deleted the
				// adapter supplies the original values.
				SqlParameter def_idParam = this.deleteCommand.Parameters.Add(DEF_ID_PARAM, SqlDbType.Int, 4, "DEF_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(this.deleteCommand);
			}

			this.deleteCommand.Connection = conn;
			this.deleteCommand.Transaction = trans;
			return this.deleteCommand;
		} // getDeleteCommand()

		// Update records in the database
		public void UpdateDefaultBreakDefs(JALLEVIO.BRARALIX.Common.Data.DefaultBreakDefs defaultbreakdefs)
		{
			this.UpdateDefaultBreakDefs(defaultbreakdefs, null);
		} // UpdateDefaultBreakDefs()

		// Update records in the database using a transaction. This method requires the calling 
		// method to pass the tranasaction to be used when accessing SQL Command methods.
		public void UpdateDefaultBreakDefs(JALLEVIO.BRARALIX.Common.Data.DefaultBreakDefs defaultbreakdefs, SqlTransaction trans)
		{
			/* If trans is null, uses the connection object to get the connection, otherwise gets the connection from the transaction. */
			SqlConnection connection = (trans == null) ? this.conn : trans.Connection;
			
			// Insert, update and delete commands all use the same connection and transaction so
			// the whole change set commits or rolls back together.
			this.dataAdapter.InsertCommand = this.getInsertCommand(connection, trans);
			this.dataAdapter.UpdateCommand = this.getUpdateCommand(connection, trans);
			this.dataAdapter.DeleteCommand = this.getDeleteCommand(connection, trans);

			DataHelper.UpdateSafely(this.dataAdapter, defaultbreakdefs);
		} // UpdateDefaultBreakDefs()

		/// <summary>
		/// Delete the specific DefaultBreakDefs from the database
		/// </summary>
		/// <param name="def_id">The def_id to be deleted.</param>
		public void DeleteDefaultBreakDefs(int def_id)
		{
			// Direct delete always uses the instance connection without a transaction, independent
			// of any caller transaction.
			SqlCommand cmd = this.getDeleteCommand(this.conn, null);
			cmd.Parameters[DefaultBreakDefData.DEF_ID_PARAM].Value = def_id;

			try
			{
				// Connection is opened only for this call and closed in finally even if execution
				// throws.
				this.conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				this.conn.Close();
			}
		} // DeleteDefaultBreakDefs()

		#endregion Update methods
	}
}
