/*
 * Reads and writes rule definition rows through stored procedures, filling and saving a RuleDefs
 * data set. Each instance keeps one connection from the configured connection string and one
 * adapter mapped to RULE_DEFS. The select, insert, update and delete commands are built on first
 * request, cached and rebound to the current connection and transaction each time. Reads go
 * through the adapter's Fill, and saves pass the adapter to DataHelper.UpdateSafely.
 * DeleteRuleDefs runs the delete procedure directly on the shared connection.
 */
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
   public class RuleDefData
   {
      public const string RULE_DEF_ID_PARAM = "@RULE_DEF_ID";
      public const string EDITION_ID_PARAM = "@EDITION_ID";
      public const string TYPE_PARAM = "@TYPE";
      public const string AREA_PARAM = "@AREA";
      public const string SPECIAL_DAY_DATE_PARAM = "@SPECIAL_DAY_DATE";
      public const string PARAMETERS_PARAM = "@PARAMETERS";
      public const string TIMEBANK_TARIFF_PARAM = "@TIMEBANK_TARIFF";
      public const string DESCRIPTION_PARAM = "@DESCRIPTION";
      private SqlCommand selectCommand = null;
      private SqlCommand insertCommand = null;
      private SqlCommand updateCommand = null;
      private SqlCommand deleteCommand = null;
      private SqlDataAdapter dataAdapter = null;
      /// <summary>
      /// Used by every call that gets no transaction. Only DeleteRuleDefs opens it explicitly, and
      /// it closes it in a finally block.
      /// </summary>
      private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
      public RuleDefData()
      {
         dataAdapter = new SqlDataAdapter();
         // Fill names its first result set "Table", so this mapping places the rows in the
         // RULE_DEFS table of the data set passed to Fill.
         dataAdapter.TableMappings.Add("Table", "RULE_DEFS");
      }
      private SqlCommand getSelectCommand(SqlConnection conn)
      {
         // The first call builds the command. Every later call passes the cached one to
         // DataAccessHelper.CleanCommandParameters instead of rebuilding it.
         if (selectCommand == null)
         {
            selectCommand = new SqlCommand("[GetRuleDefs]");
            selectCommand.CommandType = CommandType.StoredProcedure;
            // The select procedure is filtered by a rule definition id, not a department id.
            // GetRuleDefs(int) sets it, and GetRuleDefs() leaves it unset.
            selectCommand.Parameters.Add(RuleDefData.RULE_DEF_ID_PARAM, SqlDbType.Int, 4);
         }
         else
            DataAccessHelper.CleanCommandParameters(selectCommand);
         selectCommand.Connection = conn;
         return selectCommand;
      }
      private SqlCommand getInsertCommand(SqlConnection conn, SqlTransaction trans)
      {
         if (insertCommand == null)
         {
            insertCommand = new SqlCommand("[InsertRuleDefs]");
            insertCommand.CommandType = CommandType.StoredProcedure;
            // This is an output parameter: after each inserted row, the adapter copies the id
            // returned by the procedure into that row's RULE_DEF_ID column.
            insertCommand.Parameters.Add(RuleDefData.RULE_DEF_ID_PARAM, SqlDbType.Int, 4, "RULE_DEF_ID").Direction = ParameterDirection.Output;
            insertCommand.Parameters.Add(RuleDefData.EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
            insertCommand.Parameters.Add(RuleDefData.TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE");
            insertCommand.Parameters.Add(RuleDefData.AREA_PARAM, SqlDbType.NVarChar, 50, "AREA");
            // SPECIAL_DAY_DATE is the only date column. PARAMETERS and TIMEBANK_TARIFF are sent as
            // text of up to 50 characters and DESCRIPTION of up to 100. The update command mirrors
            // this list, so both must change together.
            insertCommand.Parameters.Add(RuleDefData.SPECIAL_DAY_DATE_PARAM, SqlDbType.DateTime, 8, "SPECIAL_DAY_DATE");
            insertCommand.Parameters.Add(RuleDefData.PARAMETERS_PARAM, SqlDbType.NVarChar, 50, "PARAMETERS");
            insertCommand.Parameters.Add(RuleDefData.TIMEBANK_TARIFF_PARAM, SqlDbType.NVarChar, 50, "TIMEBANK_TARIFF");
            insertCommand.Parameters.Add(RuleDefData.DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
         }
         else
            DataAccessHelper.CleanCommandParameters(insertCommand);
         insertCommand.Connection = conn;
         insertCommand.Transaction = trans;
         return insertCommand;
      }
      private SqlCommand getUpdateCommand(SqlConnection conn, SqlTransaction trans)
      {
         if (updateCommand == null)
         {
            updateCommand = new SqlCommand("[UpdateRuleDefs]");
            updateCommand.CommandType = CommandType.StoredProcedure;
            // The Original version matches the row by the id it was loaded with, so editing
            // RULE_DEF_ID in the data set does not retarget the update.
            updateCommand.Parameters.Add(RuleDefData.RULE_DEF_ID_PARAM, SqlDbType.Int, 4, "RULE_DEF_ID").SourceVersion = DataRowVersion.Original;
            updateCommand.Parameters.Add(RuleDefData.EDITION_ID_PARAM, SqlDbType.Int, 4, "EDITION_ID");
            updateCommand.Parameters.Add(RuleDefData.TYPE_PARAM, SqlDbType.NVarChar, 50, "TYPE");
            updateCommand.Parameters.Add(RuleDefData.AREA_PARAM, SqlDbType.NVarChar, 50, "AREA");
            updateCommand.Parameters.Add(RuleDefData.SPECIAL_DAY_DATE_PARAM, SqlDbType.DateTime, 8, "SPECIAL_DAY_DATE");
            updateCommand.Parameters.Add(RuleDefData.PARAMETERS_PARAM, SqlDbType.NVarChar, 50, "PARAMETERS");
            updateCommand.Parameters.Add(RuleDefData.TIMEBANK_TARIFF_PARAM, SqlDbType.NVarChar, 50, "TIMEBANK_TARIFF");
            updateCommand.Parameters.Add(RuleDefData.DESCRIPTION_PARAM, SqlDbType.NVarChar, 100, "DESCRIPTION");
         }
         else
            DataAccessHelper.CleanCommandParameters(updateCommand);
         updateCommand.Connection = conn;
         updateCommand.Transaction = trans;
         return updateCommand;
      }
      private SqlCommand getDeleteCommand(SqlConnection conn, SqlTransaction trans)
      {
         if (deleteCommand == null)
         {
            deleteCommand = new SqlCommand("[DeleteRuleDefs]");
            deleteCommand.CommandType = CommandType.StoredProcedure;
            deleteCommand.Parameters.Add(RuleDefData.RULE_DEF_ID_PARAM, SqlDbType.Int, 4, "RULE_DEF_ID");
         }
         else
            DataAccessHelper.CleanCommandParameters(deleteCommand);
         deleteCommand.Connection = conn;
         deleteCommand.Transaction = trans;
         return deleteCommand;
      }
      public RuleDefs GetRuleDefs()
      {
         dataAdapter.SelectCommand = getSelectCommand(conn);
         RuleDefs r = new RuleDefs();
         dataAdapter.Fill(r);
         return r;
      }
      /// <summary>
      /// Fills a fresh RuleDefs with whatever rows the procedure returns for this id. An unknown id
      /// gives an empty table rather than an error from this code.
      /// </summary>
      public RuleDefs GetRuleDefs(int rule_def_id)
      {
         dataAdapter.SelectCommand = getSelectCommand(conn);
         dataAdapter.SelectCommand.Parameters[RULE_DEF_ID_PARAM].Value = rule_def_id;
         RuleDefs r = new RuleDefs();
         dataAdapter.Fill(r);
         return r;
      }
      public void UpdateRuleDefs(RuleDefs ruledefs)
      {
         UpdateRuleDefs(ruledefs, null);
      }
      public void UpdateRuleDefs(RuleDefs ruledefs, SqlTransaction trans)
      {
         // With a transaction, all three commands run on its connection and enlist in it.
         // Otherwise they use this instance's connection.
         SqlConnection c = trans == null ? conn : trans.Connection;
         dataAdapter.InsertCommand = getInsertCommand(c, trans);
         dataAdapter.UpdateCommand = getUpdateCommand(c, trans);
         dataAdapter.DeleteCommand = getDeleteCommand(c, trans);
         DataHelper.UpdateSafely(dataAdapter, ruledefs);
      }
      public void DeleteRuleDefs(int rule_def_id)
      {
         // Passing null clears any transaction that an earlier transactional save left on the
         // cached delete command.
         SqlCommand c = getDeleteCommand(conn, null);
         c.Parameters[RULE_DEF_ID_PARAM].Value = rule_def_id;
         try
         {
            // The finally block closes the connection even when the procedure throws.
            conn.Open();
            c.ExecuteNonQuery();
         }
         finally
         {
            conn.Close();
         }
      }
   }
}
