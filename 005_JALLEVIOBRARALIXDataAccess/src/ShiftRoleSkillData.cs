/*
 * Maintains the link rows between shift roles and skills through stored procedures; each row is
 * keyed by a role ID and a skill ID and carries a grade. One SqlDataAdapter and four commands,
 * built on first use and cached in fields, serve all calls. Each getter rebinds its command to the
 * given connection and transaction. Reads fill a new ShiftRoleSkills object, UpdateShiftRoleSkills
 * pushes pending row changes through the adapter, and DeleteShiftRoleSkills removes one role and
 * skill pair directly.
 */
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ShiftRoleSkillData
	{
		
		public const string ROLE_ID_PARAM = "@ROLE_ID" ;
		
		/// <summary>
		/// Carries the skill ID the row had when it was loaded, so an update can move a role's
		/// entry from one skill to another.
		/// </summary>
		public const string SKILL_ID_ORIGINAL_PARAM = "@SKILL_ID_ORIGINAL" ;
		public const string SKILL_ID_PARAM = "@SKILL_ID" ;
		public const string GRADE_PARAM = "@GRADE" ;

		SqlCommand selectCommand;
		SqlCommand insertCommand;
		SqlCommand updateCommand;
		SqlCommand deleteCommand;
		SqlDataAdapter dataAdapter;
		/// <summary>
		/// Instance connection, used whenever no transaction is given.
		/// </summary>
		SqlConnection conn = new SqlConnection(Configuration.ConnectionString);

		public ShiftRoleSkillData() 
		{
			dataAdapter = new SqlDataAdapter();
			dataAdapter.TableMappings.Add("Table", "SHIFT_ROLE_SKILLS");
			
		}
		private SqlCommand getSelectCommand(SqlConnection conn) 
		{
			if (selectCommand == null) 
			{
				selectCommand = new SqlCommand("[GetShiftRoleSkills]");
				selectCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				selectCommand.Parameters.Add(ROLE_ID_PARAM,SqlDbType.Int,4);
				// The two-argument read sets both filters together; the parameterless read leaves
				// both as the getter returns them.
				selectCommand.Parameters.Add(SKILL_ID_PARAM,SqlDbType.Int,4);
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection = conn;
			return selectCommand;
		}
		/// <summary>
		/// Create Insert Comand
		/// </summary>
		private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (insertCommand == null) 
			{
				insertCommand = new SqlCommand("[InsertShiftRoleSkills]");
				insertCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				insertCommand.Parameters.Add(ROLE_ID_PARAM,SqlDbType.Int,4,"ROLE_ID");
				insertCommand.Parameters.Add(SKILL_ID_PARAM,SqlDbType.Int,4,"SKILL_ID");
				// GRADE is a TinyInt, so only values from 0 to 255 can be stored.
				insertCommand.Parameters.Add(GRADE_PARAM,SqlDbType.TinyInt,3,"GRADE");
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}

			insertCommand.Connection = conn;
			insertCommand.Transaction = trans;
			return insertCommand;
		}
		/// <summary>
		/// Create Update Command
		/// </summary>
		private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans) 
		{
			if (updateCommand == null) 
			{
				updateCommand = new SqlCommand("[UpdateShiftRoleSkills]");
				updateCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				updateCommand.Parameters.Add(ROLE_ID_PARAM,SqlDbType.Int,4,"ROLE_ID");
				updateCommand.Parameters.Add(SKILL_ID_ORIGINAL_PARAM,SqlDbType.Int,4,"SKILL_ID").SourceVersion = DataRowVersion.Original;
				updateCommand.Parameters.Add(SKILL_ID_PARAM,SqlDbType.Int,4,"SKILL_ID");
				updateCommand.Parameters.Add(GRADE_PARAM,SqlDbType.TinyInt,3,"GRADE");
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
		/// Create Delete Command
		/// </summary>
		private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans) 
		{
			
			if (deleteCommand == null) 
			{
				deleteCommand = new SqlCommand("[DeleteShiftRoleSkills]");
				deleteCommand.CommandType = CommandType.StoredProcedure;
				// Add Parameters to Command
				deleteCommand.Parameters.Add(ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
				deleteCommand.Parameters.Add(SKILL_ID_PARAM, SqlDbType.Int, 4, "SKILL_ID");
			}
			else 
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection = conn;
			deleteCommand.Transaction = trans;
			return deleteCommand;
		}
		public ShiftRoleSkills GetShiftRoleSkills() 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			ShiftRoleSkills data = new ShiftRoleSkills();
			dataAdapter.Fill(data);
			return data;
		}
		public ShiftRoleSkills GetShiftRoleSkills(int role_id, int skill_id) 
		{
			dataAdapter.SelectCommand = getSelectCommand(conn);
			dataAdapter.SelectCommand.Parameters[ROLE_ID_PARAM].Value = role_id;
			dataAdapter.SelectCommand.Parameters[SKILL_ID_PARAM].Value = skill_id;
			ShiftRoleSkills data = new ShiftRoleSkills();
			dataAdapter.Fill(data);
			return data;
		}
		public void UpdateShiftRoleSkills(ShiftRoleSkills shiftroleskills) 
		{
			UpdateShiftRoleSkills(shiftroleskills, null);
		}
		/// <summary>
		/// With a transaction, all three commands run on its connection and join it; with null,
		/// they use the instance connection and no transaction.
		/// </summary>
		public void UpdateShiftRoleSkills(ShiftRoleSkills shiftroleskills, SqlTransaction trans) 
		{
			SqlConnection conn = trans == null ? this.conn : trans.Connection;
			dataAdapter.InsertCommand = getInsertCommand(conn, trans);
			dataAdapter.UpdateCommand = getUpdateCommand(conn, trans);
			dataAdapter.DeleteCommand = getDeleteCommand(conn, trans);
			DataHelper.UpdateSafely(dataAdapter, shiftroleskills);
		}
		/// <summary>
		/// Opens the instance connection just for this delete and closes it in finally, outside any
		/// transaction.
		/// </summary>
		public void DeleteShiftRoleSkills(int role_id, int skill_id) 
		{
			
			SqlCommand deleteCommand = getDeleteCommand(conn, null);
			deleteCommand.Parameters[ROLE_ID_PARAM].Value = role_id;
			deleteCommand.Parameters[SKILL_ID_PARAM].Value = skill_id;
			try 
			{
				conn.Open();
				
				deleteCommand.ExecuteNonQuery();
			} 
			finally 
			{
				conn.Close();
			}
		}

	}
}
