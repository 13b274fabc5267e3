/*
 * Holds the computed lines of an export result, each row tying a result (RESULT_ID) to an account
 * with its minutes, interval text, hourly pay and pay sum. Rows are added from raw values or
 * copied from another row, removed per result, and looked up by result id together with an account
 * description, account id or export account id. Text placed in Select filters first goes through
 * escapeFilterValue, so quotes in a description stay inside the filter literal.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Collections;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [DesignerCategory("Code")]
    public class ExportResultDetails: DataTable
    {
        #region Constants

        public const string TABLE_NAME = "EXPORT_RESULT_DETAILS";

        public const string RESULT_DETAIL_ID_FIELD = "RESULT_DETAIL_ID";
        public const string RESULT_ID_FIELD = "RESULT_ID";
        public const string ACCOUNT_DESC_FIELD = "ACCOUNT_DESC";
        public const string ACCOUNT_TYPE_ID_FIELD = "ACCOUNT_TYPE_ID";
        public const string ACCOUNT_ID_FIELD = "ACCOUNT_ID";
        public const string EXPORT_ACCOUNT_ID_FIELD = "EXPORT_ACCOUNT_ID";
        public const string MINUTES_FIELD = "MINUTES";
        public const string INTERVAL_FIELD = "INTERVAL";
        public const string PAY_PER_HOUR_FIELD = "PAY_PER_HOUR";
        public const string PAY_SUM_FIELD = "PAY_SUM";
        public const string IS_HOLIDAY_OVERRIDE_FIELD = "IS_HOLIDAY_OVERRIDE";

        #endregion

        public ExportResultDetails()
        {
            this.buildTable();
        }

        private void buildTable()
        {
            this.TableName = TABLE_NAME;

            // RESULT_DETAIL_ID is the only column that rejects null and is assigned by
            // auto-increment from 1.
            DataColumn column = this.Columns.Add(RESULT_DETAIL_ID_FIELD, typeof(Int32));
            column.AllowDBNull = false;
            column.AutoIncrement = true;
            column.AutoIncrementSeed = 1;
            this.PrimaryKey = new DataColumn[] { column };

            this.Columns.Add(RESULT_ID_FIELD, typeof(Int32));
            this.Columns.Add(ACCOUNT_DESC_FIELD, typeof(String));
            this.Columns.Add(ACCOUNT_TYPE_ID_FIELD, typeof(Int32));
            this.Columns.Add(ACCOUNT_ID_FIELD, typeof(Int32));
            this.Columns.Add(EXPORT_ACCOUNT_ID_FIELD, typeof(String));
            this.Columns.Add(MINUTES_FIELD, typeof(Int32));
            this.Columns.Add(INTERVAL_FIELD, typeof(String));
            this.Columns.Add(PAY_PER_HOUR_FIELD, typeof(Double));
            this.Columns.Add(PAY_SUM_FIELD, typeof(Double));
            this.Columns.Add(IS_HOLIDAY_OVERRIDE_FIELD, typeof(Boolean));
        }

        /// <summary>
        /// Hands the table, the Hashtable and the RESULT_ID column name to DataHelper.ReplaceIDs.
        /// </summary>
        public void UpdateResultIDs(Hashtable newRowTable)
        {
            DataHelper.ReplaceIDs(this, newRowTable, RESULT_ID_FIELD);
        }

        /// <summary>
        /// Rows.Remove takes rows out of the table at once instead of marking them Deleted, so no
        /// pending deletion remains for a later database update.
        /// </summary>
        public void RemoveRows(int resultID)
        {
            DataRow[] rows = this.Select(String.Format("{0} = {1}", RESULT_ID_FIELD, resultID));
            foreach (DataRow row in rows)
            {
                this.Rows.Remove(row);
            }
        }

        /// <summary>
        /// MINUTES stores the whole minutes of periodLength, cut rather than rounded, so 90 min 50
        /// s gives 90. Tariff and paySum are rounded to four decimals with Math.Round's default
        /// round-half-to-even, e.g. 1.23456 becomes 1.2346.
        /// </summary>
        public DataRow AddNewRow(int resultID, String accountDesc, Object accountTypeID, Object accountID, Object exportAccountID, TimeSpan periodLength, String periodString, Double tariff, Double paySum)
        {
            DataRow newRow = this.NewRow();
            newRow[RESULT_ID_FIELD] = resultID;
            newRow[ACCOUNT_DESC_FIELD] = accountDesc;
            newRow[ACCOUNT_TYPE_ID_FIELD] = accountTypeID;
            newRow[ACCOUNT_ID_FIELD] = accountID;
            newRow[EXPORT_ACCOUNT_ID_FIELD] = exportAccountID;
            newRow[MINUTES_FIELD] = (Int32)periodLength.TotalMinutes;
            newRow[INTERVAL_FIELD] = periodString;
            newRow[PAY_PER_HOUR_FIELD] = Math.Round(tariff, 4);
            newRow[PAY_SUM_FIELD] = Math.Round(paySum, 4);
            this.Rows.Add(newRow);
            return newRow;
        }

        /// <summary>
        /// Copies the nine columns from RESULT_ID to PAY_SUM, so the copy belongs to the same
        /// result unless the caller changes it; it gets a new RESULT_DETAIL_ID.
        /// </summary>
        public DataRow AddRowCopy(DataRow exportResultDetailsRow)
        {
            DataRow newRow = this.NewRow();
            newRow[RESULT_ID_FIELD] = exportResultDetailsRow[RESULT_ID_FIELD];
            newRow[ACCOUNT_DESC_FIELD] = exportResultDetailsRow[ACCOUNT_DESC_FIELD];
            newRow[ACCOUNT_TYPE_ID_FIELD] = exportResultDetailsRow[ACCOUNT_TYPE_ID_FIELD];
            newRow[ACCOUNT_ID_FIELD] = exportResultDetailsRow[ACCOUNT_ID_FIELD];
            newRow[EXPORT_ACCOUNT_ID_FIELD] = exportResultDetailsRow[EXPORT_ACCOUNT_ID_FIELD];
            newRow[MINUTES_FIELD] = exportResultDetailsRow[MINUTES_FIELD];
            newRow[INTERVAL_FIELD] = exportResultDetailsRow[INTERVAL_FIELD];
            newRow[PAY_PER_HOUR_FIELD] = exportResultDetailsRow[PAY_PER_HOUR_FIELD];
            newRow[PAY_SUM_FIELD] = exportResultDetailsRow[PAY_SUM_FIELD];
            this.Rows.Add(newRow);
            return newRow;
        }

        public DataRow[] FindRows(int exportResultID)
        {
            return this.Select(String.Format("{0} = {1}", RESULT_ID_FIELD, exportResultID));
        }

        /// <summary>
        /// Returns the first row of the result whose description matches exactly, or null when
        /// there is none.
        /// </summary>
        public DataRow FindRow(int exportResultID, String accountDesc)
        {
            DataRow[] rows = this.Select(String.Format("{0} = {1} AND {2} = '{3}'", RESULT_ID_FIELD, exportResultID, ACCOUNT_DESC_FIELD, escapeFilterValue(accountDesc)));
            if (rows.Length > 0)
            {
                return rows[0];
            }
            else
            {
                return null;
            }
        }
        /// <summary>
        /// Chooses the filter by what is given. A non-null exportAccountID alone decides the match.
        /// Otherwise an accountID other than -1 is matched together with the description. Otherwise
        /// only the description is matched.
        /// </summary>
        private DataRow[] FindRows(int exportResultID, int accountID, String exportAccountID, String accountDesc)
        {
            String filter;
            if (exportAccountID != null)
            {
                filter = String.Format("{0} = {1} AND {2} = '{3}'", RESULT_ID_FIELD, exportResultID, EXPORT_ACCOUNT_ID_FIELD, escapeFilterValue(exportAccountID));
            }
            else if (accountID != -1)
            {
                filter = String.Format("{0} = {1} AND {2} = {3} AND {4} = '{5}'", RESULT_ID_FIELD, exportResultID, ACCOUNT_ID_FIELD, accountID, ACCOUNT_DESC_FIELD, escapeFilterValue(accountDesc));
            }
            else
            {
                filter = String.Format("{0} = {1} AND {2} = '{3}'", RESULT_ID_FIELD, exportResultID, ACCOUNT_DESC_FIELD, escapeFilterValue(accountDesc));
            }
            return this.Select(filter);
        }
        /// <summary>
        /// Runs that lookup for the RESULT_ID of each given row and joins the matches in the order
        /// of resultRows. Each row must hold an Int32 RESULT_ID because it is cast directly. Empty
        /// input gives an empty array.
        /// </summary>
        public DataRow[] FindRows(DataRow[] resultRows, int accountID, String exportAccountID, String accountDesc)
        {
            IList<DataRow> detailRowsList = new List<DataRow>();
            
            int exportResultID;
            DataRow[] rows;
            foreach (DataRow resultRow in resultRows)
            {
                exportResultID = (Int32)resultRow[RESULT_ID_FIELD];
                rows = this.FindRows(exportResultID, accountID, exportAccountID, accountDesc);

                foreach (DataRow row in rows)
                {
                    detailRowsList.Add(row);
                }
            }

            DataRow[] detailRows = new DataRow[detailRowsList.Count];
            detailRowsList.CopyTo(detailRows, 0);
            return detailRows;
        }

        /// <summary>
        /// Doubles single quotes for DataTable filter literals, so "O'Neil" becomes "O''Neil". A
        /// null stays null, and String.Format writes it as nothing, so the filter then compares
        /// with ''.
        /// </summary>
        private static String escapeFilterValue(String value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
