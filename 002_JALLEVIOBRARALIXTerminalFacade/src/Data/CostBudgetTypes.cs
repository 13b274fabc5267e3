/*
 * Holds cost budget types keyed by TypeID, with a required Name and an optional translated name.
 * Rows come either from explicit values or from a source row with TYPE_ID, NAME and INT_NAME
 * columns. Both ways end in the three-argument AddNewRow.
 */
using System.Data;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.TerminalFacade.Data
{
    [DesignerCategory("Code")]
    public class CostBudgetTypes : DataTable
    {
        public const string TABLE_NAME = "CostBudgetTypes";
        public const string TYPE_ID_FIELD = "TypeID";
        public const string NAME_FIELD = "Name";
        public const string TRANSLATED_NAME_FIELD =	"NameTrans";

        public CostBudgetTypes() {
            buildTable();
        }


        #region Private methods
        private void buildTable() {
            this.TableName = CostBudgetTypes.TABLE_NAME;
            DataColumn idColumn = this.Columns.Add(TYPE_ID_FIELD, typeof(int));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            this.PrimaryKey = new DataColumn[]{idColumn};

            this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
            this.Columns.Add(TRANSLATED_NAME_FIELD, typeof(string));

        }

        #endregion

        #region Internal methods
        internal void AddNewRow(int typeID, string name)
        {
            AddNewRow(
                typeID, name, null);
        }

        /// <summary>
        /// A null translatedName leaves NameTrans as DBNull. The given typeID is stored as is, and
        /// a TypeID already present makes Rows.Add throw a ConstraintException.
        /// </summary>
        internal void AddNewRow(int typeID, string name, string translatedName)
        {
            DataRow row = NewRow();

            row[TYPE_ID_FIELD] = typeID; 
            row[NAME_FIELD] = name;
            if (translatedName != null)
            {
                row[TRANSLATED_NAME_FIELD] = translatedName;
            }

            this.Rows.Add(row);
        }

        /// <summary>
        /// TYPE_ID and NAME are cast directly, so they must hold an int and a string. INT_NAME is
        /// read through DataHelper.ToString.
        /// </summary>
        internal void AddNewRow(DataRow budgetTypeRow)
        {
            int typeID = (int) budgetTypeRow["TYPE_ID"];
            string name = (string) budgetTypeRow["NAME"];
            string translatedName = Common.Data.DataHelper.ToString(budgetTypeRow["INT_NAME"]);

            AddNewRow(typeID, name, translatedName);
        }
        #endregion
    }
}
