/*
 * Links terminals to departments, one row per pair, under a two-column primary key. The overloads
 * that take a terminal row read its "ID" column and forward to the integer versions.
 */
using System;
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data {
    [DesignerCategory("Code")]
    public class TerminalDeps : DataTable {
        public const string TABLE_NAME = "TERMINAL_DEPS";
        public const string TERMINAL_ID_FIELD = "TERMINAL_ID"; // PK
        public const string DEP_ID_FIELD = "DEP_ID"; // PK

        public TerminalDeps() {
            buildTable();
        }

        private void buildTable() {
            TableName = TABLE_NAME;
            DataColumn terminalIdColumn = Columns.Add(TERMINAL_ID_FIELD, typeof(Int32));
            terminalIdColumn.AllowDBNull = false;
            DataColumn depIdColumn = Columns.Add(DEP_ID_FIELD, typeof(Int32));
            depIdColumn.AllowDBNull = false;
            // The composite key makes a repeated terminal-department pair a constraint violation
            // when added.
            PrimaryKey = new DataColumn[] { terminalIdColumn, depIdColumn };
        }

        // Atrenkama pagal TERMINAL_ID lauką
        public DataRow[] GetTerminalRows(DataRow terminalRow) {
            // The terminal row must have an integer "ID" column, or the cast throws.
            return GetTerminalRows((int)terminalRow["ID"]);
        }


        // Atrenkama pagal TERMINAL_ID lauką
        public DataRow[] GetTerminalRows(int terminalID) {
            return Select(string.Format("{0} = {1}", TERMINAL_ID_FIELD, terminalID));
        } // GetTerminalRows

        public DataRow AddNewTerminalRow(DataRow terminalRow, int departmentID) {
            return AddNewTerminalRow((int)terminalRow["ID"], departmentID);
        } // AddNewTerminalRow

        public DataRow AddNewTerminalRow(int terminalID, int departmentID) {
            // Values are positional, matching the column order set in buildTable: terminal first,
            // then department.
            DataRow newRow = Rows.Add(new object[] { terminalID, departmentID });
            return newRow;
        } // AddNewTerminalRow
    }
}
