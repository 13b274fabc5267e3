namespace JALLEVIO.BRARALIX.Common.Data {
	using System;
	using System.Collections;
	using System.ComponentModel;
	using System.Data;
	using System.Xml;
	
	/// <summary>
	/// Represents a typed in-memory cache of data. It stores the budget types in Performo
	/// (i.e. salary, bonus, result, etc. and custom types.
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class BudgetTypes : DataTable {
		#region public constants (column names) -----------------------------
		public const string TABLE_NAME = "BUDGET_TYPES";
		public const string TYPE_ID_FIELD = "TYPE_ID";
		public const string NAME_FIELD = "NAME";
		public const string INT_NAME_FIELD = "INT_NAME";
		public const string IS_PREDEFINED_FIELD = "IS_PREDEFINED";
		public const string SHOW_IN_PLANS = "SHOW_IN_PLANS";
		#endregion

		#region public constructor
		public BudgetTypes() {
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
			Columns.Add(IS_PREDEFINED_FIELD, typeof(bool));
			Columns.Add(SHOW_IN_PLANS, typeof (bool));
		}
		#endregion

		#region public functions
		// Returns a hash table containing all new rows in budget types
		public Hashtable GetNewRowTable() {
			Hashtable newRows = new Hashtable();	
			DataRow[] changedRows = Select(null, null, DataViewRowState.Added);
			foreach (DataRow row in changedRows) {
				int typeID = (int) row[TYPE_ID_FIELD];
				newRows.Add(typeID, row);
			}

			return newRows;
		}

		public static bool IsPredefined(int budgetTypeID) {
			// Checks the ID against the enum values, which include 0 and negatives such as -1 to
			// -3, so those IDs count as predefined even with no row.
			return Enum.IsDefined(typeof(PredefinedBudgetTypes), budgetTypeID);
		}

		public static bool IsPredefined(DataRow budgetTypeRow) {
			// A null or missing flag counts as not predefined.
			return DataHelper.ToBool(budgetTypeRow[IS_PREDEFINED_FIELD], false);
		}

		public string GetIntTypeName(int typeID) {
			DataRow row = Rows.Find(typeID);
			if (row != null) {
				// The cast throws if INT_NAME is DBNull; it is only filled for rows that went
				// through LoadFromXml or were set elsewhere.
				return (string) row [INT_NAME_FIELD];
			}
			else {
				return null;
			}
		}

		public static bool ShouldShowInPlans(DataRow budgetTypeRow) {
			// Missing flag means the type is hidden in plans.
			return DataHelper.ToBool(budgetTypeRow[SHOW_IN_PLANS], false);
		}

		#endregion

		#region public methods (XML)
		/// <summary>
		/// Writes information in xmlWriter
		/// </summary>
		/// <param name="xmlWriter">Receiver of information</param>
		public void EncodeAsXml(Translations translations, ref XmlWriter xmlWriter) {
			foreach (DataRow row in Rows) {
				// Predefined types are left out of the export so an import never recreates them as
				// custom types.
				if (row.RowState != DataRowState.Deleted && ! IsPredefined(row)) {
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
			DataHelper.WriteXmlBool(row, SHOW_IN_PLANS, ref xmlWriter);

			int typeID = (int) row[TYPE_ID_FIELD];

			// write translations 
			DataRow[] translationRows = translations.GetTypeRows(TranslationTypes.BUDGET, typeID.ToString());
			foreach (DataRow translationRow in translationRows) {
				Translations.EncodeAsXml(translationRow, ref xmlWriter);
			}
			
			xmlWriter.WriteEndElement();
		}
		#endregion

		#region public methods (XML)
		/// <summary>
		/// Reads budget type information from specified node and adds it
		/// as a new row, together with its translations.
		/// </summary>
		/// <param name="node">A budget type node</param>
		public void LoadFromXml(XmlNode node, ref Translations translations) {
			DataRow row = NewRow();

			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlBool(node, SHOW_IN_PLANS, ref row);

			// The ID comes from NewRow's auto-increment value, so translations link to the local
			// ID, not the one in the file.
			string typeID = ((int)row[TYPE_ID_FIELD]).ToString();

			Rows.Add(row);

			// read in translations from XML document
			foreach (XmlNode translationNode in node.ChildNodes) {
				translations.LoadFromXml(translationNode, TranslationTypes.BUDGET, typeID);
			}

			string cultCode = CommonFunctions.GetRunningCultureCountryCode();
			string translatedName;
			string insteadOfEngName;
			translations.FindTranslation(TranslationTypes.BUDGET, 
				cultCode, typeID, out translatedName, out insteadOfEngName);
			// Falls back to the untranslated name when the running culture has no translation.
			row[INT_NAME_FIELD] = translatedName != null ? translatedName : row[NAME_FIELD];
		}
		#endregion
	}
}
