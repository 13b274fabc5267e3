/*
 * Holds messages for terminals, each with a type and a receiver ID. FilterRows picks the messages
 * that apply to given sets of employees, departments and terminals. A start and end date are kept
 * on the table instance, set through the constructor, and are not used by the filtering.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections;

namespace JALLEVIO.BRARALIX.Common.Data {
    [DesignerCategory("Code")]
    public class TerminalMsgs : DataTable {
        public const string TABLE_NAME = "Msgs";

        public const string RECORDID_FIELD = "RecordID";
        public const string MSGTEXT_FIELD = "MsgText";
        public const string STARTDATE_FIELD = "StartDate";
        public const string ENDDATE_FIELD = "EndDate";
        public const string TYPE_FIELD = "Type";
        public const string RECEIVER_FIELD = "Receiver";

        private DateTime startDate;
        private DateTime endDate;

        public DateTime StartDate {
            get {
                return startDate;
            }
            set {
                startDate = value;
            }
        }
        public DateTime EndDate {
            get {
                return endDate;
            }
            set {
                endDate = value;
            }
        }

        public TerminalMsgs() {
            buildTable();
        }

        public TerminalMsgs(DateTime startDate, DateTime endDate)
            : this() {
            this.startDate = startDate;
            this.endDate = endDate;
        }

        private void buildTable() {
            TableName = TABLE_NAME;

            // RecordID is a primary key without auto-increment, so each row must bring its own
            // unique value.
            DataColumn recordIdColumn = Columns.Add(RECORDID_FIELD, typeof(Int32)); // PK
            recordIdColumn.AllowDBNull = false;
            PrimaryKey = new DataColumn[] { recordIdColumn };
            DataColumn msgTextColumn = Columns.Add(MSGTEXT_FIELD, typeof(string));
            msgTextColumn.AllowDBNull = false;
            DataColumn startDateColumn = Columns.Add(STARTDATE_FIELD, typeof(DateTime));
            DataColumn endDateColumn = Columns.Add(ENDDATE_FIELD, typeof(DateTime));
            // Type is stored as Int16 and read back as TerminalMsgTypes through DataHelper.ToEnum.
            DataColumn typeColumn = Columns.Add(TYPE_FIELD, typeof(Int16));
            typeColumn.AllowDBNull = false;
            DataColumn receiverColumn = Columns.Add(RECEIVER_FIELD, typeof(int));
        }

        // Filtruojamos pranešimų lentelės eilutės pagal darbuotojo, departamento
        // ir terminalo numerius
        public IList<DataRow> FilterRows(Hashtable employeeIdTable, Hashtable departmentIdTable, Hashtable terminalIdTable) {

            // Matching rows are returned in table order.
            IList<DataRow> result = new List<DataRow>();

            // Einame per visas lentelės eilutes ir atrenkame tas, kurios atitinka pagal
            // taisyklę paskirtus kriterijus.
            foreach (DataRow row in Rows) {
                // A type that cannot be converted becomes Unknown, which matches no branch below,
                // so that row is left out.
                TerminalMsgTypes type = (TerminalMsgTypes)DataHelper.ToEnum(row[TYPE_FIELD], typeof(TerminalMsgTypes),
                    TerminalMsgTypes.Unknown);
                // An empty receiver reads as 0.
                int receiverID = DataHelper.ToInt(row[RECEIVER_FIELD], 0);
                // The three "Def" types are kept whatever their receiver is.
                if (type == TerminalMsgTypes.EmployeeDef || type == TerminalMsgTypes.DepartmentDef ||
                    type == TerminalMsgTypes.TerminalDef) {
                    result.Add(row);
                }
                else if (type == TerminalMsgTypes.Employee || type == TerminalMsgTypes.EmployeeTimed) {
                    // A null table means no employee filter. Otherwise the key must equal a boxed
                    // int. For example, keys 5 and 7 keep a message for receiver 7 and drop one
                    // for receiver 9, while long or string keys never match.
                    if (employeeIdTable == null || employeeIdTable.ContainsKey(receiverID)) {
                        result.Add(row);
                    }
                }
                else if (type == TerminalMsgTypes.Department || type == TerminalMsgTypes.DepartmentTimed) {
                    // Department messages follow the same rule as employee messages, checked
                    // against the department table.
                    if (departmentIdTable == null || departmentIdTable.ContainsKey(receiverID)) {
                        result.Add(row);
                    }
                }
                else if (type == TerminalMsgTypes.Terminal || type == TerminalMsgTypes.TerminalTimed) {
                    // Terminal messages follow the same rule, checked against the terminal table.
                    if (terminalIdTable == null || terminalIdTable.ContainsKey(receiverID)) {
                        result.Add(row);
                    }
                }
            }
            return result;
        }
    }
}
