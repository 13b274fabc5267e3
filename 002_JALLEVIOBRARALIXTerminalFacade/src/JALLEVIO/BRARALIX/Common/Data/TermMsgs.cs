/*
 * Copies message rows into a table keyed by RecordID. MsgText, StartDate, EndDate and Receiver
 * become Text, DateTimeStart, DateTimeEnd and ReceiverID, while RecordID and Type keep their
 * names.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
    [DesignerCategory("Code")]
    public class TermMsgs : DataTable
    {
        #region Constants
        public const string TABLE_NAME = "TermMsgs";
        public const string RECORDID_FIELD = "RecordID";
        public const string TEXT_FIELD = "Text";
        public const string DATETIMESTART_FIELD = "DateTimeStart";
        public const string DATETIMEEND_FIELD = "DateTimeEnd";
        public const string TYPE_FIELD = "Type";
        public const string RECEIVERID_FIELD = "ReceiverID";
        #endregion

        #region Constructors
        public TermMsgs() {
            buildTable();
        }

        public TermMsgs(IList<DataRow> terminalMsgRows) : this() {
            foreach (DataRow row in terminalMsgRows)
            {
                addNewRow(row);
            }
        }
        #endregion

        #region Private methods
        private void buildTable()
        {
            this.TableName = TABLE_NAME;
            DataColumn recordIDColumn = this.Columns.Add(RECORDID_FIELD, typeof(int));
            recordIDColumn.AllowDBNull = false;
            // RecordID is the primary key, so two source rows with the same RecordID make the
            // constructor throw a ConstraintException. Text and Type must be non-null, while
            // start, end and receiver accept DBNull.
            this.PrimaryKey = new DataColumn[] { recordIDColumn };

            this.Columns.Add(TEXT_FIELD, typeof(string))
                .AllowDBNull = false;
            this.Columns.Add(DATETIMESTART_FIELD, typeof(DateTime));
            this.Columns.Add(DATETIMEEND_FIELD, typeof(DateTime));
            this.Columns.Add(TYPE_FIELD, typeof(int)).AllowDBNull = false;
            this.Columns.Add(RECEIVERID_FIELD, typeof(int));
        }

        /// <summary>
        /// Source values are assigned unchanged. A value that cannot be converted to the column's
        /// type makes the assignment throw before the row is added.
        /// </summary>
        private DataRow addNewRow(DataRow terminalMsgRow) {
            DataRow row = NewRow();
            row[RECORDID_FIELD] = terminalMsgRow[RECORDID_FIELD];
            row[TEXT_FIELD] = terminalMsgRow["MsgText"];
            row[DATETIMESTART_FIELD]  = terminalMsgRow["StartDate"];
            row[DATETIMEEND_FIELD]  = terminalMsgRow["EndDate"];
            row[TYPE_FIELD]  = terminalMsgRow[TYPE_FIELD];
            row[RECEIVERID_FIELD]  = terminalMsgRow["Receiver"];
            this.Rows.Add(row);
            return row;
        }
        #endregion
    }
}
