/*
 * Keeps rule sets in an in-memory table and writes each set as an XML item that nests its
 * editions. Each edition is in turn written with the rule definitions it takes from RuleDefs.
 * Loading reverses this: a new set row is added, and each child node is passed to
 * RuleSetEditions.LoadFromXml with the new SET_ID.
 */
using System.Collections;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Typed class.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class RuleSets :	DataTable
	{
		public const string TABLE_NAME = "RULE_SETS";
		public const string SET_ID_FIELD = "SET_ID";
		public const string NAME_FIELD = "NAME";
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE";
		public const string DESCRIPTION_FIELD = "DESCRIPTION";

		public RuleSets()
		{
			buildTable();
		}

		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn col;
			col = Columns.Add(SET_ID_FIELD, typeof(int));
			col.AllowDBNull = false;
			col.AutoIncrement = true;
			col.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] { col };
			Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
			Columns.Add(COUNTRY_CODE_FIELD, typeof(string));
			Columns.Add(DESCRIPTION_FIELD, typeof(string));
		}

		public Hashtable GetNewRowTable()
		{
			Hashtable rowTable = new Hashtable();
			// Only rows in the Added state are collected, keyed by their SET_ID. That key is the
			// primary key, so Hashtable.Add sees no duplicates.
			DataRow[] rows = Select(null, null, DataViewRowState.Added);

			int setID;
			foreach(DataRow row in rows)
			{
				setID = (int)row[SET_ID_FIELD];
				rowTable.Add(setID, row);
			}

			return rowTable;
		}

		public static void EncodeAsXml(DataRow row, RuleSetEditions editions, RuleDefs ruleDefs,
			ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, COUNTRY_CODE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);

			// Editions are written inside the set's element, so they must be finished before
			// WriteEndElement closes it.
			int setID = (int)row[SET_ID_FIELD];
			DataRow[] editionRows = editions.GetSetRows(setID);
			foreach(DataRow editionRow in editionRows)
			{
				RuleSetEditions.EncodeAsXml(editionRow, ruleDefs, ref xmlWriter);
			}

			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Loads from an XML node into a new row with sub rows
		/// </summary>
		public void LoadFromXml(XmlNode node, ref RuleSetEditions ruleSetEditions,
			ref RuleDefs ruleDefs)
		{
			DataRow newRow = NewRow();
			DataHelper.ReadXmlString(node, NAME_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, COUNTRY_CODE_FIELD, ref newRow);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref newRow);

			// NewRow has already assigned the auto-increment SET_ID, so it can be read before
			// Rows.Add and passed to the child editions.
			int setID = (int)newRow[SET_ID_FIELD];
			Rows.Add(newRow);

			// Add children editions
			foreach(XmlNode n in node.ChildNodes)
			{
				ruleSetEditions.LoadFromXml(n, setID, ref ruleDefs);
			}			
		}
	}
}
