using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Xml;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Represents the sets of rules used when a flexible time rule is evaluated. 
	/// This is where the global rule definitions is, while FlexRuleSetEditions table 
	/// is where the editions of any rule is defined.
	/// For an overview of the flex rule tables: 
	/// FlexRuleSets 
	/// +-- one set when rules are different between different periods
	///     FlexRuleSetEditions 
	///     +-- editions for set 1
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	///     +-- editions for set 2
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	///     +-- editions for set 3
	///         Chart
	/// +-- must have set when rules are same for all periods
	///     FlexRuleSetEditions 
	///     +-- editions for all periods, ex:
	///         Chart
	///         Chart
	///         Chart
	///         Chart
	/// </summary>
	[DesignerCategory("Code")]
	public class FlexRuleSets : DataTable
	{
		public const string TABLE_NAME = "FLEX_RULE_SETS";
		public const string SET_ID_FIELD = "SET_ID";
		public const string NAME_FIELD = "NAME";
		public const string DESCRIPTION_FIELD = "DESCRIPTION";

		public FlexRuleSets()
		{
			buildTable();
		}

		/*
		 * Method that creates the table object
		 */
		private void buildTable()
		{
			// First create the FlexRuleSets table.
			this.TableName = TABLE_NAME;

			// Create the ID column
			DataColumn idColumn = this.Columns.Add(SET_ID_FIELD, typeof(int));
			// Don't allow NULL values in this column
			idColumn.AllowDBNull = false;
			// Starting value
			idColumn.AutoIncrement = true;
			// Increment for each new value
			idColumn.AutoIncrementSeed = 1;
			// New rows get ids from the auto-increment seed; GetNewRowTable maps these local ids
			// to rows so editions can be re-pointed once stored ids are known.
			this.PrimaryKey = new DataColumn[] { idColumn };

			// Name column
			DataColumn name = this.Columns.Add(NAME_FIELD, typeof(string));
			// Don't allow NULL values in this column
			name.AllowDBNull = false;

			// Description column
			DataColumn descriptionColumn = this.Columns.Add(DESCRIPTION_FIELD, typeof(string));
		}

		/// <summary>
		/// Only rows in Added state are collected, keyed by their local SET_ID; duplicates cannot
		/// occur because SET_ID is the primary key.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable _newRowTable = new Hashtable();
			DataRow[] rows = this.Select(null, null, DataViewRowState.Added);
			foreach(DataRow row in rows)
			{
				int id = (int)row[SET_ID_FIELD];
				_newRowTable.Add(id, row);
			}
			return _newRowTable;
		}

		#region XML Methods

		public static void EncodeAsXml(DataRow row, FlexRuleSetEditions editions, ref XmlWriter xmlWriter)
		{
			// This method encodes a FlexRuleSet as Xml. Its name on the PunchList.xml file will be 
			// FLEX_RULE_SET, with all editions connected to that set as child nodes.

			xmlWriter.WriteStartElement(DataHelper.GetItemName(FlexRuleSets.TABLE_NAME));
			
			// Write set fields.
			DataHelper.WriteXmlString(row, FlexRuleSets.NAME_FIELD, ref xmlWriter);
			// Editions are written as child elements after the set's own fields, in start-date
			// order.
			DataHelper.WriteXmlString(row, FlexRuleSets.DESCRIPTION_FIELD, ref xmlWriter);

			int setId = (int)row[FlexRuleSets.SET_ID_FIELD];
			// Get all editions associated with this set.
			DataRow[] rows = editions.GetSetRows(setId);	// Gets all rows ordered by start date.
			foreach(DataRow r in rows)
			{
				FlexRuleSetEditions.EncodeAsXml(r, ref xmlWriter);
			}	
			
			xmlWriter.WriteEndElement();
		}

		/// <summary>
		/// Load this time data into the table.  This should be
		/// a <see cref="XmlNode"/> like this:
		/// <FLEX_RULE_SET name="asdf" description="asdf">
		///		<FLEX_RULE_SET_EDITION 
		///			... >
		///		</FLEX_RULE_SET_EDITION>
		/// </FLEX_RULE_SET>
		/// </summary>
		/// <param name="node">The time data from XML</param>
		public void LoadFromXml(XmlNode node, ref FlexRuleSetEditions flexRuleSetEditions)
		{
			DataRow	row = this.NewRow();
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);

			// The auto-increment id is read before Rows.Add so each child edition can reference
			// this set; the editions are loaded only after the set row is added.
			int id = (int)row[SET_ID_FIELD];

			Rows.Add(row);

			// Every child node is passed on as an edition, with no element-name check.
			foreach(XmlNode x in node.ChildNodes)
			{
				flexRuleSetEditions.LoadFromXml(x, id);
			}
		}

		#endregion
	}
}
