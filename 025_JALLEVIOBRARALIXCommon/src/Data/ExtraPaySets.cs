/*
 * Stores named extra-pay sets in a DataTable keyed by an auto-incrementing SET_ID, and moves them
 * to and from XML together with their editions. The editions live in ExtraPaySetEditions and refer
 * back to a set by its ID. GetNewRowTable maps the IDs of rows added since the last accept to the
 * row objects.
 */
using System.Collections;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[System.ComponentModel.DesignerCategory("Code")]
	public class ExtraPaySets : DataTable
	{
        public const string TABLE_NAME = "EXTRA_PAY_SETS";
        public const string SET_ID_FIELD = "SET_ID";
        public const string NAME_FIELD = "NAME";
        public const string DESCRIPTION_FIELD = "DESCRIPTION";

        public ExtraPaySets()
        {
            buildTable();
        }

        private void buildTable()
        {
            TableName = TABLE_NAME;

            DataColumn idColumn = Columns.Add(SET_ID_FIELD, typeof(int));
            idColumn.AllowDBNull = false;
            idColumn.AutoIncrement = true;
            idColumn.AutoIncrementSeed = 1;
            PrimaryKey = new DataColumn[] { idColumn };

            Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
            Columns.Add(DESCRIPTION_FIELD, typeof(string));
        }

        public Hashtable GetNewRowTable()
        {
            Hashtable newRowTable = new Hashtable();

            // Obtain added rows
            DataRow[] newRows = this.Select(null, null, DataViewRowState.Added);

            foreach (DataRow newRow in newRows)
            {
                int newRowID = (int)newRow[SET_ID_FIELD];

                newRowTable.Add(newRowID, newRow);
            }

            return newRowTable;
        }

        public static void EncodeAsXml(DataRow row, ExtraPaySetEditions editions, ExtraPayDefs extraPayDefs, ref XmlWriter xmlWriter)
        {
            // Writes NAME and DESCRIPTION, then one nested element per edition of this set. SET_ID
            // itself is not written, so the link to the editions exists only through the nesting.
            xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

            // description
            DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
            DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

            // editions
            int extraPaySetID = (int)row[SET_ID_FIELD];

            DataRow[] setRows = editions.GetSetRows(extraPaySetID);
            foreach (DataRow setRow in setRows)
            {
                ExtraPaySetEditions.EncodeAsXml(setRow, extraPayDefs, ref xmlWriter);
            }

            xmlWriter.WriteEndElement();
        }

        public void LoadFromXml(XmlNode node, ref ExtraPaySetEditions extraPaySetEditions, ref ExtraPayDefs extraPayDefs)
        {
            // NewRow already assigns the next auto-increment SET_ID. That is why the ID can be
            // read before the row is added and handed to the editions as their set.
            DataRow row = this.NewRow();

            // description
            DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
            DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);

            // editions
            int extraPaySetID = (int)row[SET_ID_FIELD];

            // Added before the editions are loaded; a NAME left null makes this throw, because the
            // column rejects nulls. Every child node, including the NAME and DESCRIPTION elements,
            // is then offered to the editions loader.
            this.Rows.Add(row);
            
            foreach (XmlNode xmlNode in node.ChildNodes)
            {
                extraPaySetEditions.LoadFromXml(xmlNode, extraPaySetID, ref extraPayDefs);
            }
        }
    }
}
