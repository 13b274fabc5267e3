/*
 * Reads and writes rule set edition rows, each with an edition id, set id, date range and
 * description, through stored procedures. The select, insert, update and delete commands are
 * created on first use, cached, and on reuse cleaned by DataAccessHelper before being bound to a
 * connection. Reads fill a ValidRuleSetEditions dataset through the shared SqlDataAdapter. Saves
 * give that adapter all three row commands and pass it to DataHelper.UpdateSafely, either on the
 * instance connection or inside a caller's transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
namespace JALLEVIO.BRARALIX.DataAccess
{
	public class ValidRuleSetEditionData
	{
		public const string EDITION_ID_PARAM="@EDITION_ID";
		public const string SET_ID_PARAM="@SET_ID";
		public const string START_DATE_PARAM="@START_DATE";
		public const string END_DATE_PARAM="@END_DATE";
		public const string DESCRIPTION_PARAM="@DESCRIPTION";
		/// <summary>
		/// The instance connection, used when no transaction is given. Fill manages it for the
		/// reads, and DeleteRuleSetEditions opens and closes it itself.
		/// </summary>
		SqlConnection conn=new SqlConnection(Configuration.ConnectionString);
		SqlCommand selectCommand;
		SqlCommand  insertCommand;
		SqlCommand  updateCommand;
		SqlCommand  deleteCommand;
		SqlDataAdapter dataAdapter;
		
		public ValidRuleSetEditionData()
		{
			dataAdapter = new SqlDataAdapter();
			// Makes Fill load the first result set into the dataset's VALID_RULE_SET_EDITIONS
			// table.
			dataAdapter.TableMappings.Add("Table","VALID_RULE_SET_EDITIONS");
		}
      
		private SqlCommand getSelectCommand(SqlConnection conn)
		{
			if (selectCommand==null)
			{
				selectCommand = new SqlCommand("[GetValidRuleSetEditions]");
				selectCommand.CommandType=CommandType.StoredProcedure;
				// The single select parameter has no source column. GetRuleSetEditions() leaves it
				// as the cached command holds it, and the int overload sets it.
				selectCommand.Parameters.Add(EDITION_ID_PARAM,SqlDbType.Int,4);
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(selectCommand);
			}
			selectCommand.Connection=conn;
			return selectCommand;
		}
		private SqlCommand getInsertCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (insertCommand==null)
			{
				insertCommand = new SqlCommand("[InsertValidRuleSetEditions]");
				insertCommand.CommandType=CommandType.StoredProcedure;
				// An output bound to EDITION_ID, so the id produced by the insert procedure can
				// flow back into the new row.
				insertCommand.Parameters.Add(EDITION_ID_PARAM,SqlDbType.Int,4,"EDITION_ID").Direction=ParameterDirection.Output;
				insertCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4,"SET_ID");
				insertCommand.Parameters.Add(START_DATE_PARAM,SqlDbType.DateTime,8,"START_DATE");
				insertCommand.Parameters.Add(END_DATE_PARAM,SqlDbType.DateTime,8,"END_DATE");
				// The description is limited to 100 characters, the same as in the update command.
				insertCommand.Parameters.Add(DESCRIPTION_PARAM,SqlDbType.NVarChar,100,"DESCRIPTION");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(insertCommand);
			}
			insertCommand.Connection=conn;
			insertCommand.Transaction=trans;
			return insertCommand;
		}
		private SqlCommand getUpdateCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (updateCommand==null)
			{
				updateCommand = new SqlCommand("[UpdateValidRuleSetEditions]");
				updateCommand.CommandType=CommandType.StoredProcedure;
				// Uses the id as it was loaded, so the procedure finds the stored row even if
				// EDITION_ID changed in memory.
				updateCommand.Parameters.Add(EDITION_ID_PARAM,SqlDbType.Int,4,"EDITION_ID").SourceVersion=DataRowVersion.Original;
				updateCommand.Parameters.Add(SET_ID_PARAM,SqlDbType.Int,4,"SET_ID");
				updateCommand.Parameters.Add(START_DATE_PARAM,SqlDbType.DateTime,8,"START_DATE");
				updateCommand.Parameters.Add(END_DATE_PARAM,SqlDbType.DateTime,8,"END_DATE");
				updateCommand.Parameters.Add(DESCRIPTION_PARAM,SqlDbType.NVarChar,100,"DESCRIPTION");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(updateCommand);
			}
			updateCommand.Connection=conn;
			updateCommand.Transaction=trans;
			return updateCommand;
		}
		private SqlCommand getDeleteCommand(SqlConnection conn,SqlTransaction trans)
		{
			if (deleteCommand==null)
			{
				deleteCommand = new SqlCommand("[DeleteValidRuleSetEditions]");
				deleteCommand.CommandType=CommandType.StoredProcedure;
				// The delete needs only the edition id, taken from the row's EDITION_ID column or
				// set by hand in DeleteRuleSetEditions.
				deleteCommand.Parameters.Add(EDITION_ID_PARAM,SqlDbType.Int,4,"EDITION_ID");
			}
			else
			{
				DataAccessHelper.CleanCommandParameters(deleteCommand);
			}

			deleteCommand.Connection=conn;
			deleteCommand.Transaction=trans;
			return deleteCommand;

		}
		public ValidRuleSetEditions GetRuleSetEditions()
		{
			// Fill runs with the cached command's parameter value unchanged.
			dataAdapter.SelectCommand	=	getSelectCommand(conn);
			ValidRuleSetEditions ruleseteditions=new ValidRuleSetEditions();
			dataAdapter.Fill(ruleseteditions);
			return ruleseteditions;
		}
		
		public ValidRuleSetEditions GetRuleSetEditions(int edition_id)
		{
			dataAdapter.SelectCommand	=	getSelectCommand(conn);
			// The requested edition id is set before Fill.
			dataAdapter.SelectCommand.Parameters[EDITION_ID_PARAM].Value=edition_id;
			ValidRuleSetEditions ruleseteditions=new ValidRuleSetEditions();
			dataAdapter.Fill(ruleseteditions);
			return ruleseteditions;
		}
		public void UpdateRuleSetEditions(ValidRuleSetEditions ruleseteditions)
		{
			UpdateRuleSetEditions(ruleseteditions,null);
		}
		public void UpdateRuleSetEditions(ValidRuleSetEditions ruleseteditions,SqlTransaction trans)
		{
			// A given transaction decides the connection, so every row change runs inside it;
			// otherwise the instance connection is used.
			SqlConnection conn=trans==null? this.conn : trans.Connection;
			dataAdapter.InsertCommand	=	getInsertCommand(conn,trans);
			dataAdapter.UpdateCommand	=	getUpdateCommand(conn,trans);
			dataAdapter.DeleteCommand	=	getDeleteCommand(conn,trans);
			
			// The three commands set on the adapter just above are what UpdateSafely works with
			// for this dataset.
			DataHelper.UpdateSafely(dataAdapter,ruleseteditions);
			
		
			}
		public void DeleteRuleSetEditions(int edition_id)
		{
			SqlCommand cmd=getDeleteCommand(conn,null);
			// The id is set by hand because this delete runs outside the adapter, with no DataRow
			// to read from.
			cmd.Parameters[EDITION_ID_PARAM].Value=edition_id;
			try
			{
				conn.Open();
				cmd.ExecuteNonQuery();
			}
			finally

			{
				// Closing in finally keeps the instance connection closed after failures, so later
				// direct calls can open it again.
				conn.Close();
	
			}

		}
	}
}
