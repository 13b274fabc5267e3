/*
 * Reads and writes planned shift roles per department and date through stored procedures, filling
 * and saving a ShiftRolePlan data set. Each instance holds one connection from the configured
 * connection string and one adapter mapped to SHIFT_ROLE_PLAN. The four procedure commands are
 * built on first request, cached and rebound to the current connection and transaction each time.
 * Reads take a department and a date range through the adapter's Fill. Saves pass the adapter to
 * DataHelper.UpdateSafely, and DeleteShiftRolePlan runs the delete procedure directly.
 */
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.BRARALIX.DataAccess
{
   public class ShiftRolePlanData
   {
      /// <summary>
      /// ID is the row key, which the insert procedure returns. DATE is a row column, while
      /// START_DATE and END_DATE exist only as select filters.
      /// </summary>
      public const string ID_PARAM = "@ID";
      public const string DEP_ID_PARAM = "@DEP_ID";
      public const string DATE_PARAM = "@DATE";
      public const string ROLE_ID_PARAM = "@ROLE_ID";
      public const string PLANNED_PARAM = "@PLANNED";
      public const string START_DATE_PARAM = "@START_DATE";
      public const string END_DATE_PARAM = "@END_DATE";
      private SqlCommand selectCommand = null;
      private SqlCommand insertCommand = null;
      private SqlCommand updateCommand = null;
      private SqlCommand deleteCommand = null;
      private SqlDataAdapter dataAdapter = null;
      /// <summary>
      /// Used by every call that gets no transaction. Only DeleteShiftRolePlan opens it explicitly,
      /// and it closes it in a finally block.
      /// </summary>
      private SqlConnection conn = new SqlConnection(Configuration.ConnectionString);
      public ShiftRolePlanData()
      {
         dataAdapter = new SqlDataAdapter();
         // Fill names its first result set "Table", so this mapping loads the rows into the
         // SHIFT_ROLE_PLAN table of the target data set.
         dataAdapter.TableMappings.Add("Table", "SHIFT_ROLE_PLAN");
      }
      private SqlCommand getSelectCommand(SqlConnection conn)
      {
         // The first call builds the command with its three filter parameters. Every later call
         // passes the cached one to DataAccessHelper.CleanCommandParameters instead.
         if (selectCommand == null)
         {
            selectCommand = new SqlCommand("[GetShiftRolePlan]");
            selectCommand.CommandType = CommandType.StoredProcedure;
            selectCommand.Parameters.Add(ShiftRolePlanData.DEP_ID_PARAM, SqlDbType.Int, 4);
            selectCommand.Parameters.Add(ShiftRolePlanData.START_DATE_PARAM, SqlDbType.DateTime, 8);
            selectCommand.Parameters.Add(ShiftRolePlanData.END_DATE_PARAM, SqlDbType.DateTime, 8);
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
            insertCommand = new SqlCommand("[InsertShiftRolePlan]");
            insertCommand.CommandType = CommandType.StoredProcedure;
            // This is an output parameter: after each inserted row, the adapter writes the id
            // returned by the procedure back into that row's ID column.
            insertCommand.Parameters.Add(ShiftRolePlanData.ID_PARAM, SqlDbType.Int, 4, "ID").Direction = ParameterDirection.Output;
            insertCommand.Parameters.Add(ShiftRolePlanData.DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
            insertCommand.Parameters.Add(ShiftRolePlanData.DATE_PARAM, SqlDbType.DateTime, 8, "DATE");
            insertCommand.Parameters.Add(ShiftRolePlanData.ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
            // PLANNED is sent as text of up to 150 characters. The update command declares the
            // same list, so a column change must be made in both places.
            insertCommand.Parameters.Add(ShiftRolePlanData.PLANNED_PARAM, SqlDbType.NVarChar, 150, "PLANNED");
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
            updateCommand = new SqlCommand("[UpdateShiftRolePlan]");
            updateCommand.CommandType = CommandType.StoredProcedure;
            // The Original version locates the row by the ID it was loaded with, so an edited ID
            // does not redirect the update.
            updateCommand.Parameters.Add(ShiftRolePlanData.ID_PARAM, SqlDbType.Int, 4, "ID").SourceVersion = DataRowVersion.Original;
            updateCommand.Parameters.Add(ShiftRolePlanData.DEP_ID_PARAM, SqlDbType.Int, 4, "DEP_ID");
            updateCommand.Parameters.Add(ShiftRolePlanData.DATE_PARAM, SqlDbType.DateTime, 8, "DATE");
            updateCommand.Parameters.Add(ShiftRolePlanData.ROLE_ID_PARAM, SqlDbType.Int, 4, "ROLE_ID");
            updateCommand.Parameters.Add(ShiftRolePlanData.PLANNED_PARAM, SqlDbType.NVarChar, 150, "PLANNED");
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
            deleteCommand = new SqlCommand("[DeleteShiftRolePlan]");
            deleteCommand.CommandType = CommandType.StoredProcedure;
            deleteCommand.Parameters.Add(ShiftRolePlanData.ID_PARAM, SqlDbType.Int, 4, "ID");
         }
         else
            DataAccessHelper.CleanCommandParameters(deleteCommand);
         deleteCommand.Connection = conn;
         deleteCommand.Transaction = trans;
         return deleteCommand;
      }
      /// <summary>
      /// This is the only read, and it sets all three filter parameters on every call. Whether the
      /// date bounds are inclusive is decided by the procedure.
      /// </summary>
      public ShiftRolePlan GetShiftRolePlan(int depID, System.DateTime startDate, System.DateTime endDate)
      {
         dataAdapter.SelectCommand = getSelectCommand(conn);
         dataAdapter.SelectCommand.Parameters[DEP_ID_PARAM].Value = depID;
         dataAdapter.SelectCommand.Parameters[START_DATE_PARAM].Value = startDate;
         dataAdapter.SelectCommand.Parameters[END_DATE_PARAM].Value = endDate;
         ShiftRolePlan s = new ShiftRolePlan();
         dataAdapter.Fill(s);
         return s;
      }
      public void UpdateShiftRolePlan(ShiftRolePlan shiftroleplan)
      {
         UpdateShiftRolePlan(shiftroleplan, null);
      }
      public void UpdateShiftRolePlan(ShiftRolePlan shiftroleplan, SqlTransaction trans)
      {
         // With a transaction, all three commands use its connection and enlist in it. Otherwise
         // they use this instance's connection.
         SqlConnection c = trans == null ? conn : trans.Connection;
         dataAdapter.InsertCommand = getInsertCommand(c, trans);
         dataAdapter.UpdateCommand = getUpdateCommand(c, trans);
         dataAdapter.DeleteCommand = getDeleteCommand(c, trans);
         DataHelper.UpdateSafely(dataAdapter, shiftroleplan);
      }
      public void DeleteShiftRolePlan(int id)
      {
         // Passing null clears any transaction that an earlier transactional save left on the
         // cached delete command.
         SqlCommand c = getDeleteCommand(conn, null);
         c.Parameters[ID_PARAM].Value = id;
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
