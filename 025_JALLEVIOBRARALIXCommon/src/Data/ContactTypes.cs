namespace JALLEVIO.BRARALIX.Common.Data {
	using System.Collections;
	using System.ComponentModel;
	using System.Data;
	using System.Xml;

	/// <summary>
	/// Represents a typed in-memory cache of data. It stores the contact types in Performo
	/// (i.e. phone, cell phone, e-post work, e-mail private, etc. That's used as a filter in the
	/// Employee register in the Contact tab.
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class ContactTypes : DataTable {
		#region public constants (column names) -----------------------------
		public const string TABLE_NAME = "CONTACT_TYPES";
		public const string TYPE_ID_FIELD = "TYPE_ID";
		public const string NAME_FIELD = "NAME";
		public const string INT_NAME_FIELD = "INT_NAME";
		public const string VALID_REGEX_FIELD = "VALID_REGEX";
		#endregion

		#region public constructor
		public ContactTypes() {
			buildTable();
		}
		#endregion

		#region private methods
		private void buildTable() {
			this.TableName = TABLE_NAME;

			// define columns
			DataColumn typeIDColumn = Columns.Add(TYPE_ID_FIELD, typeof(int)); 
			typeIDColumn.AllowDBNull = false;
			typeIDColumn.AutoIncrement = true;
			typeIDColumn.AutoIncrementSeed = 1;

			DataColumn[] columns = new DataColumn[1];
			columns[0] = typeIDColumn;
			PrimaryKey = columns;

			DataColumn nameColumn = Columns.Add(NAME_FIELD, typeof(string)); 
			nameColumn.AllowDBNull = false;

			Columns.Add(INT_NAME_FIELD, typeof(string)); 
			Columns.Add(VALID_REGEX_FIELD, typeof(string));
		}
		#endregion

		#region public functions
		/// <summary>
		/// Builds a hash table containing all new rows in contact types
		/// </summary>
		/// <returns>A hash table containing all new rows in contact types</returns>
		public Hashtable GetNewRowTable() {
			Hashtable newRows = new Hashtable();	
			// Only rows still in Added state are collected, keyed by their temporary
			// auto-increment ID, so the caller can map them to saved IDs.
			DataRow[] changedRows = Select(null, null, DataViewRowState.Added);
			foreach (DataRow row in changedRows) {
				int typeID = (int) row[TYPE_ID_FIELD];
				// Hashtable.Add throws on a repeated key; the primary key keeps type IDs unique.
				newRows.Add(typeID, row);
			}

			return newRows;
		}
		#endregion

		#region public methods (XML)
		/// <summary>
		/// Writes information in xmlWriter
		/// </summary>
		/// <param name="xmlWriter">Receiver of information</param>
		public void EncodeAsXml(Translations translations, ref XmlWriter xmlWriter) {
			// Deleted rows are skipped because their field values can no longer be read.
			foreach (DataRow row in Rows) {
				if (row.RowState != DataRowState.Deleted) {
					EncodeAsXml(row, translations, ref xmlWriter);
				}
			}
		}

		/// <summary>
		/// Writes information in xmlWriter
		/// </summary>
		/// <param name="row">Information row</param>
		/// <param name="xmlWriter">Receiver of information</param>
		public static void EncodeAsXml(DataRow row, Translations translations, ref XmlWriter xmlWriter) {
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, VALID_REGEX_FIELD, ref xmlWriter);

			// Translations are stored against the type ID as a string, so the same ToString form
			// must be used on load.
			int typeID = (int) row[TYPE_ID_FIELD];

			// write translations 
			DataRow[] translationRows = translations.GetTypeRows(TranslationTypes.CONTACT, typeID.ToString());
			foreach (DataRow translationRow in translationRows) {
				Translations.EncodeAsXml(translationRow, ref xmlWriter);
			}
			
			xmlWriter.WriteEndElement();
		}
		#endregion

		#region public methods (XML)
		/// <summary>
		/// Reads contact type information from specified node and adds it
		/// as a new row, together with its translations.
		/// </summary>
		/// <param name="node">A contact type node</param>
		public void LoadFromXml(XmlNode node, ref Translations translations) {
			DataRow row = NewRow();

			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, VALID_REGEX_FIELD, ref row);

			// The ID is read before Rows.Add; it is already set because NewRow assigns the next
			// auto-increment value.
			string typeID = ((int)row[TYPE_ID_FIELD]).ToString();

			Rows.Add(row);

			// read in translations from XML document
			foreach (XmlNode translationNode in node.ChildNodes) {
				translations.LoadFromXml(translationNode, TranslationTypes.CONTACT, typeID);
			}

			// update translated name
			string cultCode = CommonFunctions.GetRunningCultureCountryCode();
			string translatedName;
			string insteadOfEngName;
			translations.FindTranslation(TranslationTypes.CONTACT, 
				cultCode, typeID, out translatedName, out insteadOfEngName);
			// With no translation for the running culture the plain name is shown instead, so
			// INT_NAME is never left empty after load.
			row[INT_NAME_FIELD] = translatedName != null ? translatedName : row[NAME_FIELD];
		}
		#endregion
	}
}
