using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;


namespace JALLEVIO.BRARALIX.DataAccess
{
	/// <summary>
	/// A set of methods for manipulating SKILL
	/// </summary>
	public class SkillData
	{

		/// <summary>
		/// The parameter name used when passing ID to the database.
		/// </summary>
		public const string ID_PARAM = "@ID";

		/// <summary>
		/// The parameter name used when passing Name to the database.
		/// </summary>
		public const string NAME_PARAM = "@NAME";

		/// <summary>
		/// The parameter name used when passing CountryCodeto the database.
		/// </summary>
		public const string COUNTRY_CODE_PARAM = "@COUNTRY_CODE";

		#region Declaration 

		/// <summary>
		/// Commands are cached per instance and share one adapter, so calls on one SkillData must
		/// not overlap.
		/// </summary>
		private SqlCommand selectCommand;
		private SqlCommand insertCommand;
		private SqlCommand updateCommand;
		private SqlCommand deleteCommand;

		// Internal variables for public properties
		private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
		private SqlDataAdapter dataAdapter;
		#endregion // Declaration 

		#region Constructors
		/// <summary>
		/// Creates a new instance of <see cref="SkillData"/> class.
		/// Creates the <see cref="SqlDataAdapter"/> object and sets its table mappings.
		/// </summary>
		public SkillData()
		{
			dataAdapter = new SqlDataAdapter();
			// Maps the adapter's default source table name to SKILLS.
			dataAdapter.TableMappings.Add("Table", "SKILLS");//getting the real table name
		}
		#endregion // Constructors

		#region Command Retrieval Methods

		private SqlCommand getSelectCommand( SqlConnection conn )
		{
			if(selectCommand == null)
			{
				selectCommand = new SqlCommand("[GetSkills]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				selectCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4);
				// The country code is a fixed two-character NChar. GetSkills(string) sets only
				// this parameter, so ID stays unset there.
				selectCommand.Parameters.Add(COUNTRY_CODE_PARAM, SqlDbType.NChar, 2);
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
			if(insertCommand == null)
			{
				insertCommand = new SqlCommand("[InsertSkills]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Output parameter. The adapter copies the new ID back into each inserted row.
				insertCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
				insertCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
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
			if(updateCommand == null)
			{
				updateCommand = new SqlCommand("[UpdateSkills]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// The row is located by the ID it had when loaded, even if that value was later
				// changed in the row.
				updateCommand.Parameters.Add(ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(NAME_PARAM, SqlDbType.NVarChar, 50, "NAME");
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
			if(deleteCommand == null)
			{
				deleteCommand = new SqlCommand("[DeleteSkills]");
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

		#endregion // Command Retrieval Methods

		#region Select methods

		/// <summary>
		/// Selects all rows of a certain country code in the SKILLS table
		/// </summary>
		/// <returns>Skills DataTable</returns>
		public Skills GetSkills(string countryCode) 
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value = countryCode;
			Skills skills = new Skills();
			dataAdapter.Fill(skills);
			return skills;
		}

		/// <summary>
		/// Selects one row of a certain country code in the SKILLS table using provided id
		/// </summary>
		/// <param name="id"></param>
		/// <returns>Skills DataTable</returns>
		public Skills GetSkills(int id, string countryCode)
		{
			dataAdapter.SelectCommand = getSelectCommand( conn );
			dataAdapter.SelectCommand.Parameters[ID_PARAM].Value = id;
			dataAdapter.SelectCommand.Parameters[COUNTRY_CODE_PARAM].Value = countryCode;
			Skills skills = new Skills();
			dataAdapter.Fill(skills);
			return skills;
		}

		#endregion // Select methods
		#region Save methods

		/// <summary>
		/// Saves inserted, updated and deleted rows in the SKILL table.
		/// </summary>
		/// <param name="skills">Skill data to be saved</param>
		public void UpdateSkills(Skills skills) 
		{
			UpdateSkills(skills, null);
		}

		/// <summary>
		/// Saves inserted, updated and deleted rows of the SKILL table.
		/// Uses the provided transaction.
		/// </summary>
		/// <param name="skills">Skill data to be saved</param>
		public void UpdateSkills(Skills skills, SqlTransaction trans) 
		{
			// With a transaction, all three commands run on its connection and are committed or
			// rolled back together. Otherwise the instance's own connection is used.
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand( conn, trans );
			dataAdapter.UpdateCommand = getUpdateCommand( conn, trans );
			dataAdapter.DeleteCommand = getDeleteCommand( conn, trans );
			DataHelper.UpdateSafely(dataAdapter, skills);
		}

		#endregion // Save methods

		#region Delete methods
		/// <summary>
		/// Deletes a single skill from SKILLS table.
		/// </summary>
		/// <param name="id">Primary key value</param>
		public void DeleteSkills(int id)
		{
			// Runs on the instance's own connection without a transaction. The connection is
			// closed in finally, even if the delete fails.
			SqlCommand cmd = getDeleteCommand( conn, null );
			cmd.Parameters[ID_PARAM].Value = id;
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
		#endregion // Delete methods
	}
}
