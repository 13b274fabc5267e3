/*
 * Defines the in-memory POSITIONS table, whose auto-increment ID is the key that employees'
 * POSITION_ID and the position translations refer to. Positions are written to and read from XML
 * together with their Translations rows. Loading fills the gender-specific names INT_NAME_HE and
 * INT_NAME_SHE for the running culture's country. GetNewRowTable records the IDs of rows in the
 * Added state, so that Employees.UpdatePositionIDs can repoint employees if those rows' IDs later
 * differ.
 */
using System.Data;
using System.Collections;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[System.ComponentModel.DesignerCategory("Code")]
	public class Positions : System.Data.DataTable
	{
		#region Constants
		public const string TABLE_NAME = "POSITIONS";
		public const string ID_FIELD = "ID";
		public const string NAME_FIELD = "NAME";
		public const string INT_NAME_HE_FIELD = "INT_NAME_HE";
		public const string INT_NAME_SHE_FIELD = "INT_NAME_SHE";
		#endregion

		#region Constructors
		public Positions()  : base()
		{
			buildTable();
		}
		#endregion

		#region Private methods
		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			// Rows created with NewRow get IDs 1, 2, 3 and so on.
			DataColumn idColumn = this.Columns.Add(ID_FIELD, typeof(int));
			idColumn.AllowDBNull = false;
			//Set Auto-increment
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1; // Defaults to 0
			this.PrimaryKey = new DataColumn[] {idColumn};

			this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(INT_NAME_HE_FIELD, typeof(string));
			this.Columns.Add(INT_NAME_SHE_FIELD, typeof(string));
		}
		#endregion

		#region Public methods

		/// <summary>
		/// Only rows in the Added state are collected, each keyed by its ID at this moment. The
		/// primary key keeps IDs unique, so Hashtable.Add meets no duplicate. The table is empty
		/// when nothing was added.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable = new Hashtable();

			DataRow[] newRows = this.Select(null, null, DataViewRowState.Added);
			int id;
			foreach (DataRow newRow in newRows)
			{
				id = (int)newRow[ID_FIELD]; // ID_FIELD (=> POSITIONS.ID) is defined to be AutoIncrement
				newRowTable.Add(id, newRow);
			}
			return newRowTable;
		}

		public void EncodeAsXml(Translations translations, ref XmlWriter xmlWriter)
		{
			foreach (DataRow row in this.Rows)
			{
				if (row.RowState != DataRowState.Deleted)
				{
					EncodeAsXml(row, translations, ref xmlWriter);
				}
			}
		}

		/// <summary>
		/// Writes NAME, then ID, then every POSITION translation keyed by this ID, all nested in
		/// one element.
		/// </summary>
		public static void EncodeAsXml(DataRow row, Translations translations, ref XmlWriter xmlWriter)
		{
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, ID_FIELD, ref xmlWriter);

			int id = (int)row[ID_FIELD];   // ID_FIELD (=> POSITIONS.ID) is defined to be AutoIncrement
			DataRow[] translationRows = 
				translations.GetTypeRows(TranslationTypes.POSITION, id.ToString());
			foreach (DataRow translationRow in translationRows)
			{
				Translations.EncodeAsXml(translationRow, ref xmlWriter);
			}
			xmlWriter.WriteEndElement(); 
		}

		public void LoadFromXml(XmlNode node, ref Translations translations)
		{
			DataRow row = this.NewRow();
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlInt(node, ID_FIELD, ref row);

			// The saved ID, which shift role positions refer to, or else the auto-increment ID from
			// NewRow, keys the translations before the row is added.
			string id = ((int)row[ID_FIELD]).ToString(); // NOTE: ID_FIELD (=> POSITIONS.ID) is defined to be AutoIncrement
			// Rows.Add throws if this ID already exists in the table.
			this.Rows.Add(row);

			//Add translations
			foreach (XmlNode childNode in node.ChildNodes)
			{
				translations.LoadFromXml(childNode, TranslationTypes.POSITION, id);
			}

			// Names come from this country's translation. A missing female name takes the male
			// one, and a missing male name takes NAME. With a male translation "X" and no female
			// one, both columns get "X"; with no translation at all, both get NAME.
			string countryCode = CommonFunctions.GetRunningCultureCountryCode();

			string intNameHe;
			string intNameShe;
			translations.FindTranslation(TranslationTypes.POSITION, countryCode, id, out intNameHe, out intNameShe);
			if (intNameShe == null)
			{
				intNameShe = intNameHe;
			}
			row[INT_NAME_HE_FIELD] = (intNameHe != null ? intNameHe : row[NAME_FIELD]);
			row[INT_NAME_SHE_FIELD] = (intNameShe != null ? intNameShe : row[NAME_FIELD]);
		}

		#endregion
	}
}
