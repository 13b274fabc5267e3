/*
 * Reads and writes department rows, virtual-group employee links and department access grants in
 * SQL Server through stored procedures, plus one inline count query. Each stored procedure has a
 * private getter that builds its SqlCommand once and caches it in a field. On later calls the
 * getter passes the cached command through DataAccessHelper.CleanCommandParameters and then binds
 * the connection, and the transaction where one is taken, for that call. Read methods attach a
 * command to the single shared SqlDataAdapter and fill a fresh Departments or
 * VirtualGroupEmployees set. Batch writes attach insert, update or delete commands to that same
 * adapter and hand it to DataHelper.UpdateSafely. Single-row methods set parameter values
 * themselves and open and close the connection around one execution.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{

	/// <summary>
	/// Handler shape that carries the sender and the DataRow that was updated.
	/// </summary>
	public delegate void RowUpdatedEvent(object sender, DataRow updatedRow);


	/// <summary>
	/// One instance owns one connection built from Configuration.ConnectionString, one adapter and
	/// the cached commands, and every instance method reuses them, so calls on the same instance
	/// share connection and adapter state.
	/// </summary>
	public class DepartmentData
	{
		#region Public Constants
		/// <summary>
		/// Parameter names shared by the commands below; every Parameters[...] lookup in this class
		/// goes through these constants, so a name must match both where it is added and where it
		/// is read.
		/// </summary>
		public const string DEP_ID_PARAM = "@DEP_ID";
		public const string NAME_PARAM = "@NAME";
		public const string FULL_NAME_PARAM = "@FULL_NAME";
		public const string PARENT_DEP_ID_PARAM = "@PARENT_DEP_ID";
		public const string DEP_TYPE_PARAM = "@DEP_TYPE";
		public const string END_DATE_PARAM = "@END_DATE";
		public const string DEP_EXPORT_ID_PARAM = "@DEP_EXPORT_ID";
		public const string MUNICIPALITY_ID_PARAM = "@MUNICIPALITY_ID";
		public const string SHOW_ALL_PARAM = "@Show_All";
		public const string EMPLOYEE_ID_PARAM = "@EMPLOYEE_ID";
		public const string LOGIN_ID_PARAM = "@LOGIN_ID";
		public const string APP_ID_PARAM = "@APP_ID";
		#endregion
		#region Private Member variables
		/// <summary>
		/// Each command field starts null and is filled by its matching get... method on first use,
		/// then reused for the life of the instance.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand selectCommandVG;
		private SqlCommand insertCommandVG;
		private SqlCommand deleteCommandVG;
		private SqlCommand selectDepSearchTextCommand;
		private SqlCommand selectInternalCommand;
		private SqlCommand selectAccessibleDepsCommand;
		private SqlCommand renameCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand giveAccessCommand;
		/// <summary>
		/// Single adapter used by every Fill and batch update; each public method overwrites the
		/// Select, Insert, Update or Delete command it needs before using it.
		/// </summary>
		private SqlDataAdapter dataAdapter;
		/// <summary>
		/// Created closed; methods open it only around one execution, and Fill opens and closes it
		/// itself when it finds it closed.
		/// </summary>
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		#endregion

		public DepartmentData()
		{
			dataAdapter = new SqlDataAdapter();
			// Fill and Update use the source table name "Table" by default, so this mapping sends
			// results and changes to and from the DEPARTMENTS table.
			dataAdapter.TableMappings.Add("Table", "DEPARTMENTS");
		}

		#region Private methods
		/// <summary>
		/// Builds [GetDepartments] with its one bit parameter on first call; later calls keep the
		/// cached command and its parameters, clean them and rebind the connection.
		/// </summary>
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetDepartments]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(DepartmentData.SHOW_ALL_PARAM, SqlDbType.Bit, 1);		
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			// Rebound on every call because the cached command outlives any single connection
			// argument.
			selectCommand.Connection = conn;

			return selectCommand;
		}

		private SqlCommand getInternalSelectCommand(SqlConnection conn)
		{
			if (selectInternalCommand == null) 
			{
				selectInternalCommand = new SqlCommand("[GetInternalDepartments]");
				selectInternalCommand.CommandType = CommandType.StoredProcedure;
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectInternalCommand);
			}
			selectInternalCommand.Connection = conn;

			return selectInternalCommand;
		}

		private SqlCommand getVGSelectCommand(SqlConnection conn)
		{
			if (selectCommandVG == null) 
			{
				selectCommandVG = new SqlCommand("[GetVirtualGroupEmployees]");
				selectCommandVG.CommandType = CommandType.StoredProcedure;
				selectCommandVG.Parameters.Add(DepartmentData.DEP_ID_PARAM, SqlDbType.Int, 4);		
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommandVG);
			}
			selectCommandVG.Connection = conn;

			return selectCommandVG;
		}

		/// <summary>
		/// Both parameters are mapped to source columns, so during an adapter update the values
		/// come from each added row rather than being set by hand.
		/// </summary>
		private SqlCommand getVGInsertCommand(SqlConnection conn)
		{
			if (insertCommandVG == null) 
			{
				insertCommandVG = new SqlCommand("[InsertVirtualGroupEmployees]");
				insertCommandVG.CommandType = CommandType.StoredProcedure;
				insertCommandVG.Parameters.Add(DepartmentData.DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				insertCommandVG.Parameters.Add(DepartmentData.EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommandVG);
			}
			insertCommandVG.Connection = conn;

			return insertCommandVG;
		}

		/// <summary>
		/// Uses the same column mapping as the insert command; the adapter runs this one for rows
		/// in the deleted state.
		/// </summary>
		private SqlCommand getVGDeleteCommand(SqlConnection conn)
		{
			if (deleteCommandVG == null) 
			{
				deleteCommandVG = new SqlCommand("[DeleteVirtualGroupEmployees]");
				deleteCommandVG.CommandType = CommandType.StoredProcedure;
				deleteCommandVG.Parameters.Add(DepartmentData.DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
				deleteCommandVG.Parameters.Add(DepartmentData.EMPLOYEE_ID_PARAM, SqlDbType.Int, 4, "EMPLOYEE_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommandVG);
			}
			deleteCommandVG.Connection = conn;

			return deleteCommandVG;
		}

		private SqlCommand getSelectDepSearchTextCommand(SqlConnection sqlConnection, SqlTransaction trans)
		{
			if (selectDepSearchTextCommand == null) 
			{
				selectDepSearchTextCommand = new SqlCommand("[GetDepSearchTexts]");
				selectDepSearchTextCommand.CommandType = CommandType.StoredProcedure;
				selectDepSearchTextCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectDepSearchTextCommand);
			}
			selectDepSearchTextCommand.Connection = conn;
			// Unlike the adapter-driven commands, this getter also takes a transaction; the only
			// caller in this class passes null.
			selectDepSearchTextCommand.Transaction = trans;

			return selectDepSearchTextCommand;
		}

		private SqlCommand getSelectAccessibleDepsCommand(SqlConnection conn)
		{
			if (selectAccessibleDepsCommand == null) 
			{
				selectAccessibleDepsCommand = new SqlCommand("[Sec_GetUserAccessDepartments]");
				selectAccessibleDepsCommand.CommandType = CommandType.StoredProcedure;
				selectAccessibleDepsCommand.Parameters.Add(APP_ID_PARAM, SqlDbType.NVarChar, 20);
				selectAccessibleDepsCommand.Parameters.Add(LOGIN_ID_PARAM, SqlDbType.NVarChar, 50);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectAccessibleDepsCommand);
			}
			selectAccessibleDepsCommand.Connection = conn;

			return selectAccessibleDepsCommand;
		}

		private SqlCommand getRenameCommand(SqlConnection sqlConnection, SqlTransaction trans)
		{
			if (renameCommand == null) 
			{
				renameCommand = new SqlCommand("[RenameDepartment]");
				renameCommand.CommandType = CommandType.StoredProcedure;
				renameCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
				// The declared sizes are 50 characters for NAME, 100 for FULL_NAME and 20 for the
				// export ID.
				renameCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50);
				renameCommand.Parameters.Add(FULL_NAME_PARAM, SqlDbType.NVarChar, 100);
				renameCommand.Parameters.Add(DEP_EXPORT_ID_PARAM, SqlDbType.NVarChar, 20);
				renameCommand.Parameters.Add(MUNICIPALITY_ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(renameCommand);
			}
			renameCommand.Connection = conn;
			renameCommand.Transaction = trans;

			return renameCommand;
		}

		private SqlCommand getGiveAccessCommand(SqlConnection sqlConnection, SqlTransaction trans)
		{
			if (giveAccessCommand == null) 
			{
				giveAccessCommand = new SqlCommand("[Sec_UpdateUserDepartments]");
				giveAccessCommand.CommandType = CommandType.StoredProcedure;
				giveAccessCommand.Parameters.Add(LOGIN_ID_PARAM, SqlDbType.NVarChar, 50);
				giveAccessCommand.Parameters.Add(APP_ID_PARAM, SqlDbType.NVarChar, 10);
				giveAccessCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(giveAccessCommand);
			}
			giveAccessCommand.Connection = conn;
			giveAccessCommand.Transaction = trans;

			return giveAccessCommand;
		}

		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertDepartments]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// DEP_ID is an output parameter mapped to the DEP_ID column, so when the adapter
				// inserts a row, the key returned by the procedure is written back into that row.
				insertCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
				insertCommand.Parameters.Add(FULL_NAME_PARAM, SqlDbType.NVarChar, 100, "FULL_NAME"); 
				insertCommand.Parameters.Add(PARENT_DEP_ID_PARAM, SqlDbType.Int, 4, "PARENT_DEP_ID");
                insertCommand.Parameters.Add(DEP_TYPE_PARAM, SqlDbType.NVarChar, 1, "DEP_TYPE");
                insertCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
                insertCommand.Parameters.Add(DEP_EXPORT_ID_PARAM, SqlDbType.NVarChar, 20, "DEP_EXPORT_ID");
				insertCommand.Parameters.Add(MUNICIPALITY_ID_PARAM, SqlDbType.Int, 4, "MUNICIPALITY_ID");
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
				updateCommand = new SqlCommand("[UpdateDepartments]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Original version sends the key the row was loaded with, so the matching record
				// is the one updated even if DEP_ID was changed in the row.
				updateCommand.Parameters.Add(DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
                updateCommand.Parameters.Add(FULL_NAME_PARAM, SqlDbType.NVarChar, 100, "FULL_NAME");
                updateCommand.Parameters.Add(PARENT_DEP_ID_PARAM, SqlDbType.Int, 4, "PARENT_DEP_ID");
                updateCommand.Parameters.Add(DEP_TYPE_PARAM, SqlDbType.NVarChar, 1, "DEP_TYPE");
                updateCommand.Parameters.Add(END_DATE_PARAM, SqlDbType.DateTime, 8, "END_DATE");
                updateCommand.Parameters.Add(DEP_EXPORT_ID_PARAM, SqlDbType.NVarChar, 20, "DEP_EXPORT_ID");
				updateCommand.Parameters.Add(MUNICIPALITY_ID_PARAM, SqlDbType.Int, 4, "MUNICIPALITY_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection = conn;
			updateCommand.Transaction = trans;

			return updateCommand;
		}
		#endregion
		
		#region Methods used externally
		public Departments GetDepartments()
		{	
			dataAdapter.SelectCommand = getSelectCommand(conn);
			// This method always passes true for the show-all flag.
			dataAdapter.SelectCommand.Parameters[DepartmentData.SHOW_ALL_PARAM].Value = true;
			Departments departments = new Departments();
			// Fill opens the closed shared connection itself and closes it again when done.
			dataAdapter.Fill(departments);

			return departments;
		}


		public Departments GetInternalDepartments()
		{	
			dataAdapter.SelectCommand = getInternalSelectCommand(conn);
			Departments departments = new Departments();
			dataAdapter.Fill(departments);

			return departments;
		}

		public VirtualGroupEmployees GetVirtualGroupEmployees()
		{
			dataAdapter.SelectCommand = getVGSelectCommand(conn);
			VirtualGroupEmployees employees = new VirtualGroupEmployees();
			dataAdapter.Fill(employees);

			return employees;
		}
		
		public void UpdateVirtualGroupEmployees(VirtualGroupEmployees vgEmployees)
		{
			dataAdapter.InsertCommand = getVGInsertCommand(conn);
			dataAdapter.DeleteCommand = getVGDeleteCommand(conn);
			// Only insert and delete commands are attached for this save.
			DataHelper.UpdateSafely(dataAdapter, vgEmployees);
		}

		public void RenameDepartment(DataRow departmentRow)
		{
			// Direct casts mean a DBNull DEP_ID or NAME throws InvalidCastException; the other
			// columns go through DataHelper, with -1 passed to ToInt as the fallback municipality.
			this.RenameDepartment((int)departmentRow["DEP_ID"],
				(string)departmentRow["NAME"],
				DataHelper.ToString(departmentRow["FULL_NAME"]),
				DataHelper.ToString(departmentRow["DEP_EXPORT_ID"]),
				DataHelper.ToInt(departmentRow["MUNICIPALITY_ID"], -1));
		}

		public void RenameDepartment(int depID, string departmentName, string departmentFullName, string departmentExportID, int municipalityID)
		{
			SqlCommand renameCommand = getRenameCommand(conn, null);
			renameCommand.Parameters[DEP_ID_PARAM].Value = depID;
			renameCommand.Parameters[NAME_PARAM].Value = departmentName;
			// The (object) cast lets both branches of the conditional share a type; a null name
			// becomes DBNull.Value so the procedure receives SQL NULL.
			renameCommand.Parameters[FULL_NAME_PARAM].Value = departmentFullName == null ? DBNull.Value : (object) departmentFullName;
			renameCommand.Parameters[DEP_EXPORT_ID_PARAM].Value = departmentExportID == null ? DBNull.Value : (object) departmentExportID;
            // -1 means no municipality: for example, 12 is sent as 12, while -1 is sent as SQL
            // NULL.
            renameCommand.Parameters[MUNICIPALITY_ID_PARAM].Value = municipalityID != -1 ? municipalityID : (object) DBNull.Value;

			try
			{
				// Open and Close bracket a single execution, and the finally block closes the
				// connection even when the procedure throws.
				conn.Open();
				renameCommand.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}

		public void UpdateDepartments(Departments departments)
		{
			this.UpdateDepartments(departments, null);
		}

		public void UpdateDepartments(Departments departments, SqlTransaction trans)
		{
			// With a transaction, its connection, which must already be open for the transaction
			// to exist, is used so both commands enlist in it; otherwise the instance connection
			// is used.
			SqlConnection sqlConn = trans == null?conn:trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(sqlConn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(sqlConn, trans);
			DataHelper.UpdateSafely(dataAdapter, departments);
		}

		/// <summary>
		/// CountDepartments
		/// </summary>
		/// <returns></returns>
		public static int CountDepartments(string connectionString)
		{
			// Static and independent of any instance: it uses its own connection from the given
			// string and counts rows whose DEP_TYPE is 'D' and whose END_DATE is NULL.
			SqlConnection conn = new SqlConnection(connectionString);
			SqlCommand cmd = new SqlCommand("SELECT Count(*) FROM DEPARTMENTS WHERE DEP_TYPE  = 'D' AND END_DATE IS NULL", conn);
		
			try
			{
				conn.Open();
				// SQL Server returns COUNT(*) as an int boxed in object, so the direct cast to int
				// succeeds.
				return (int)cmd.ExecuteScalar();
			}
			finally 
			{
				conn.Close();
			}
		}


		public string GetDepSearchText(int depID)
		{	
			SqlCommand selectCommand = getSelectDepSearchTextCommand(conn, null);

			selectCommand.Parameters[DepartmentData.DEP_ID_PARAM].Value = depID;

			try
			{
				conn.Open();
				// SingleRow asks the provider for at most one row; only the second column (index
				// 1) of that row is returned, and GetString requires it to be non-NULL.
				SqlDataReader reader = selectCommand.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.Read())
				{
					string retVal = reader.GetString(1);
					reader.Close();
					reader.Dispose();
					return retVal;
				}
				// A department with no matching row yields null, not an empty string.
				return null;
			}
			finally
			{
				conn.Close();
			}
		}

		public void UpdateDepartment(bool newDepartment, ref DataRow departmentRow)
        {
			this.UpdateDepartment(newDepartment, ref departmentRow, null);
		}
		
		
		/// <summary>
		/// With a transaction, the caller owns the open connection, so it is neither opened nor
		/// closed here; without one, the instance connection is opened and closed around the single
		/// call.
		/// </summary>
		public void UpdateDepartment(bool newDepartment, ref DataRow departmentRow, SqlTransaction trans)
		{
			SqlConnection sqlConn = trans == null?conn:trans.Connection;
			// Reuses the same cached insert or update command as UpdateDepartments, but fills its
			// parameters by hand from the row instead of through the adapter.
			SqlCommand command = newDepartment?getInsertCommand(sqlConn, trans):getUpdateCommand(sqlConn, trans);
			// For an insert, DEP_ID is an output parameter and is left for the procedure to fill.
			if (!newDepartment)
			{
				command.Parameters[DEP_ID_PARAM].Value = departmentRow["DEP_ID"];
			}
			// Row values, including DBNull, are passed to the parameters unchanged.
			command.Parameters[NAME_PARAM].Value	            = departmentRow["NAME"];
			command.Parameters[FULL_NAME_PARAM].Value		    = departmentRow["FULL_NAME"];
			command.Parameters[PARENT_DEP_ID_PARAM].Value	    = departmentRow["PARENT_DEP_ID"];
			command.Parameters[DEP_TYPE_PARAM].Value		    = departmentRow["DEP_TYPE"];
			command.Parameters[END_DATE_PARAM].Value		    = departmentRow["END_DATE"];
			command.Parameters[DEP_EXPORT_ID_PARAM].Value		= departmentRow["DEP_EXPORT_ID"];
			command.Parameters[MUNICIPALITY_ID_PARAM].Value		= departmentRow["MUNICIPALITY_ID"];

			try
			{
				if (trans == null)
				{
					sqlConn.Open();
				}
				command.ExecuteNonQuery();
				if (newDepartment)
				{
					// Copies the key returned by the insert procedure into the row so the caller
					// sees the new DEP_ID.
					departmentRow["DEP_ID"] = command.Parameters[DEP_ID_PARAM].Value;
				}
			}
			finally 
			{
				if (trans == null)
				{
					sqlConn.Close();
				}
			}
		}

		public void GiveAccessToDepartment(string loginID, string appID, int depID)
		{
			// Sends one grant through [Sec_UpdateUserDepartments] on the instance connection,
			// outside any transaction.
			SqlCommand cmd = getGiveAccessCommand(conn, null);
			cmd.Parameters[LOGIN_ID_PARAM].Value = loginID;
			cmd.Parameters[APP_ID_PARAM].Value = appID;
			cmd.Parameters[DEP_ID_PARAM].Value = depID;

			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally
			{
				conn.Close();
			}
		}

		public Departments GetAccessibleDepartments(string loginID, string appID)
		{
			dataAdapter.SelectCommand = getSelectAccessibleDepsCommand(conn);
			dataAdapter.SelectCommand.Parameters[LOGIN_ID_PARAM].Value = loginID;
			dataAdapter.SelectCommand.Parameters[APP_ID_PARAM].Value = appID;
			Departments departments = new Departments();
			// Ignore drops result columns that the Departments schema lacks instead of adding
			// them; the setting stays on the shared adapter, so later Fill calls on this instance
			// also ignore unknown columns.
			dataAdapter.MissingSchemaAction = MissingSchemaAction.Ignore;
			dataAdapter.Fill(departments);

			return departments;
		}
		#endregion
	}
}
