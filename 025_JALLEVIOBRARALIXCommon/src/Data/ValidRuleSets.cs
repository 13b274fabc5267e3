/*
 * Holds rule sets as a DataTable with an auto-increment SET_ID. A set's XML element nests the XML
 * of its editions, which ValidRuleSetEditions writes and reads along with the rule definitions.
 * GetNewRowTable maps the IDs of rows added since the last accept to those rows.
 */
using System.Data;
using System.Xml;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class ValidRuleSets
		: DataTable
	{
		public const string TABLE_NAME = "VALID_RULE_SETS"; // ValidRuleSets
		// fields :
		public const string SET_ID_FIELD = "SET_ID"; // SetID
		public const string NAME_FIELD = "NAME"; // Name
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE"; // TranslationLanguages
		public const string DESCRIPTION_FIELD = "DESCRIPTION"; // Description

		public ValidRuleSets()
		{
			buildTable();
		}

		#region buildTable
		//---------------------------------------------------------------------------
		private void buildTable()
		{
			//---- Table properties ----

			TableName = TABLE_NAME;

			//---- Table fields ----

			DataColumn idColumn = Columns.Add(
				SET_ID_FIELD, typeof(int));
			idColumn.AllowDBNull = false;
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1;

			PrimaryKey = new DataColumn[] { idColumn };

			Columns.Add(NAME_FIELD, typeof(string)
				).AllowDBNull = false;
			Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
			Columns.Add(DESCRIPTION_FIELD, typeof(string));
		}
		//---------------------------------------------------------------------------
		#endregion buildTable

		#region GetNewRowTable
		//---------------------------------------------------------------------------
		public System.Collections.Hashtable GetNewRowTable()
		{
			System.Collections.Hashtable hash = new System.Collections.Hashtable();
			// Only rows in the Added state are taken, keyed by their SET_ID at this moment.
			DataRow[] rows = Select(null, null, DataViewRowState.Added);
			foreach (DataRow row in rows)
			{
				int id = (int)row[SET_ID_FIELD];
				// The values are the rows themselves, so a later read of their ID sees any new
				// value. This is the shape Translations.UpdateValueIDs expects.
				hash.Add(id, row);
			}
			return hash;
		}
		//---------------------------------------------------------------------------
		#endregion GetNewRowTable

		#region Export Import
		//---------------------------------------------------------------------------
		public static void EncodeAsXml(DataRow row, ValidRuleSetEditions editions, ValidRuleDefs ruleDefs, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

			int setID = (int)row[SET_ID_FIELD];
			DataRow[] editionRows = editions.GetSetRows(setID);
			foreach (DataRow editionRow in editionRows)
			{
				// Each edition of this set is written inside the set's element, so the nesting
				// carries the parent link.
				ValidRuleSetEditions.EncodeAsXml(editionRow, ruleDefs, ref xmlWriter);
			}

			xmlWriter.WriteEndElement();
		}

		//---------------------------------------------------------------------------
		public void LoadFromXml(XmlNode node, ref ValidRuleSetEditions editions, ref ValidRuleDefs ruleDefs)
		{
			DataRow row = NewRow();
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);
			// NewRow has already assigned the auto-increment SET_ID, so it can be read before the
			// row is added and passed to the child editions.
			int setID = (int)row[SET_ID_FIELD];
			Rows.Add(row);

			foreach (XmlNode childNode in node.ChildNodes)
			{
				// Every child node is handed to the editions table with this set's new ID.
				editions.LoadFromXml(childNode, setID, ref ruleDefs);
			}
		}
		//---------------------------------------------------------------------------
		#endregion Export Import
	}
}
