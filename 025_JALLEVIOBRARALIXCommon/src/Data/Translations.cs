/*
 * Stores translated names as a DataTable keyed by type, value ID and language code; at most the
 * first matching row is used per lookup. FindTranslation looks up a row, turning a country code
 * into a TranslationLanguages value when it names one. UpdateTranslation adds, changes or deletes
 * that row from the given names. Other methods remove all languages for a value, renumber
 * VALUE_IDs after IDs change, and export or import the language code and names, with the caller
 * supplying type and value ID.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class Translations
		: DataTable
	{
		public const string TABLE_NAME = "TRANSLATIONS"; // Translations
		// fields :
		public const string ID_FIELD = "ID"; // ID
		public const string TYPE_FIELD = "TYPE"; // Type
		public const string VALUE_ID_FIELD = "VALUE_ID"; // ValueID
		public const string COUNTRY_CODE_FIELD = "COUNTRY_CODE"; // CountryCode
		/// <summary>
		/// HE_NAME is the required form, while SHE_NAME holds a second form only when it differs
		/// from HE_NAME.
		/// </summary>
		public const string HE_NAME_FIELD = "HE_NAME"; // HeName
		public const string SHE_NAME_FIELD = "SHE_NAME"; // SheName

		public Translations()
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

			DataColumn idField = Columns.Add(
				ID_FIELD, typeof(int));
			// ID is an auto-incrementing primary key; lookups use TYPE, VALUE_ID and COUNTRY_CODE
			// instead.
			idField.AllowDBNull = false;
			idField.AutoIncrement = true;
			idField.AutoIncrementSeed = 1;

			PrimaryKey = new DataColumn[] { idField };

			Columns.Add(TYPE_FIELD, typeof(string)
				).AllowDBNull = false;

			Columns.Add(VALUE_ID_FIELD, typeof(string)
				).AllowDBNull = false;

			Columns.Add(COUNTRY_CODE_FIELD, typeof(string)
				).AllowDBNull = false;

			Columns.Add(HE_NAME_FIELD, typeof(string)
				).AllowDBNull = false;

			Columns.Add(SHE_NAME_FIELD, typeof(string));
		}
		//---------------------------------------------------------------------------
		#endregion buildTable

		#region IsTranslated
		//---------------------------------------------------------------------------
		public bool FindTranslation(TranslationTypes translationType, string countryCode, string valueID, out string translatedName, out string translatedSheName)
		{
			// Enum.IsDefined with a string matches a member name exactly, so the code must spell a
			// TranslationLanguages name, case included.
			if (Enum.IsDefined(typeof(TranslationLanguages), countryCode))
			{
				TranslationLanguages translationLanguage = (TranslationLanguages)Enum.Parse(
					typeof(TranslationLanguages), countryCode);
				return FindTranslation(translationType, translationLanguage, valueID, out translatedName, out translatedSheName);
			}
			else
			{
				translatedName = null;
				translatedSheName = null;
				return false;
			}
		}

		//---------------------------------------------------------------------------
		public bool FindTranslation(TranslationTypes translationType, TranslationLanguages translationLanguage, string valueID, out DataRow translationRow)
		{
			// The language is stored by its enum name. Select leaves out deleted rows, and when
			// there are duplicates the first row found wins.
			DataRow[] rows = Select(string.Format("{0} = '{1}' AND {2} = '{3}' AND {4} = '{5}'",
				TYPE_FIELD, translationType.ToString(),
				VALUE_ID_FIELD, valueID,
				COUNTRY_CODE_FIELD, translationLanguage.ToString()));
			if (rows.Length > 0)
			{
				translationRow = rows[0];
				return true;
			}
			else
			{
				translationRow = null;
				return false;
			}
		}

		//---------------------------------------------------------------------------
		public bool FindTranslation(TranslationTypes translationType, TranslationLanguages translationLanguage, string valueID, out string translatedName, out string translatedSheName)
		{
			DataRow translationRow;
			if (FindTranslation(translationType, translationLanguage, valueID, out translationRow))
			{
				translatedName = DataHelper.ToString(translationRow[HE_NAME_FIELD]);
				// A missing SHE_NAME comes back through DataHelper.ToString, so callers get
				// whatever that helper gives for DBNull.
				translatedSheName = DataHelper.ToString(translationRow[SHE_NAME_FIELD]);
				return true;
			}
			else
			{
				translatedName = null;
				translatedSheName = null;
				return false;
			}
		}
		//---------------------------------------------------------------------------
		#endregion IsTranslated

		#region UpdateTranslation
		//---------------------------------------------------------------------------
		public void UpdateTranslation(TranslationTypes translationType, TranslationLanguages translationLanguage, string valueID, string translatedName, string translatedSheName)
		{
			DataRow translationRow;
			// With names ("A", "A"), HE_NAME is stored as "A" and SHE_NAME as DBNull; with ("A",
			// "B") both are stored.
			object heName = (translatedName == null) ? (object)DBNull.Value : translatedName;
			object sheName = ((translatedSheName == null) || (translatedName == translatedSheName)) ? (object)DBNull.Value : translatedSheName;
			if (FindTranslation(translationType, translationLanguage, valueID, out translationRow))
			{
				// Passing two nulls removes an existing translation; with no existing row the call
				// does nothing.
				if (translatedName == null && translatedSheName == null)
				{
					// delete the translation
					translationRow.Delete();
				}
				else
				{
					// Values are written only when they differ, so an update that changes nothing
					// does not assign to the row.
					if (!object.Equals(translationRow[HE_NAME_FIELD], heName))
					{
						translationRow[HE_NAME_FIELD] = heName;
					}
					if (!object.Equals(translationRow[SHE_NAME_FIELD], sheName))
					{
						translationRow[SHE_NAME_FIELD] = sheName;
					}
				}
			}
			else
			{
				if ((translatedName != null) || (translatedSheName != null))
				{
					translationRow = NewRow();
					// A new row gets its key fields from the arguments, with the language stored
					// by its enum name.
					translationRow[TYPE_FIELD] = translationType.ToString();
					translationRow[VALUE_ID_FIELD] = valueID;
					translationRow[COUNTRY_CODE_FIELD] = translationLanguage.ToString();
					translationRow[HE_NAME_FIELD] = heName;
					translationRow[SHE_NAME_FIELD] = sheName;
					Rows.Add(translationRow);
				}
			}
		}
		//---------------------------------------------------------------------------
		#endregion UpdateTranslation

		#region DeleteTranslations
		//---------------------------------------------------------------------------
		public void DeleteTranslations(TranslationTypes translationType, string valueID)
		{
			// This matches every language for the given type and value.
			DataRow[] rows = Select(string.Format("{0} = '{1}' AND {2} = '{3}'",
				TYPE_FIELD, translationType.ToString(),
				VALUE_ID_FIELD, valueID));
			foreach (DataRow row in rows)
			{
				row.Delete();
			}
		}
		//---------------------------------------------------------------------------
		#endregion DeleteTranslations

		#region UpdateValueIDs
		//---------------------------------------------------------------------------
		public void UpdateValueIDs(TranslationTypes translationType, System.Collections.Hashtable newRowTable, string idFieldName)
		{
			// A null or empty map leaves the table unchanged.
			if (newRowTable != null && newRowTable.Count > 0)
			{
				DataRow[] rows = Select(string.Format("{0} = '{1}'",
					TYPE_FIELD, translationType.ToString()));

				foreach (DataRow row in rows)
				{
					if (row.RowState != DataRowState.Deleted)
					{
						// VALUE_ID is text, but for renumbered types it must hold an integer,
						// since int.Parse throws on anything else.
						int oldValueID = int.Parse((string)row[VALUE_ID_FIELD]);
						if (newRowTable.ContainsKey(oldValueID))
						{
							// The map is keyed by the old integer ID and holds rows, and the new
							// ID is read from the named column of that row. For example, key 5
							// mapping to a row whose ID is now 12 turns VALUE_ID "5" into "12".
							DataRow newRow = (DataRow)newRowTable[oldValueID];
							int newValueID = (int)newRow[idFieldName];
							if (oldValueID != newValueID)
							{
								row[VALUE_ID_FIELD] = newValueID;
							}
						}
					}
				}
			}
		}
		//---------------------------------------------------------------------------
		#endregion UpdateValueIDs

		#region Selectors
		//---------------------------------------------------------------------------
		public DataRow[] GetTypeRows(TranslationTypes type, string valueID)
		{
			return Select(string.Format("{0} = '{1}' AND {2} = '{3}'", TYPE_FIELD, type.ToString(), VALUE_ID_FIELD, valueID));
		}
		//---------------------------------------------------------------------------
		#endregion Selectors

		#region Export Import
		//---------------------------------------------------------------------------
		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
		{
			// Only the language code and names are written; TYPE and VALUE_ID are given again by
			// the caller of LoadFromXml.
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, COUNTRY_CODE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, HE_NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, SHE_NAME_FIELD, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}

		//---------------------------------------------------------------------------
		public void LoadFromXml(XmlNode node, TranslationTypes translationTypes, string valueID)
		{
			DataRow row = NewRow();
			DataHelper.ReadXmlString(node, COUNTRY_CODE_FIELD, ref row);
			DataHelper.ReadXmlString(node, HE_NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, SHE_NAME_FIELD, ref row);
			// Type and value ID are set after reading, so the XML cannot override them.
			row[TYPE_FIELD] = translationTypes.ToString();
			row[VALUE_ID_FIELD] = valueID;
			Rows.Add(row);
		}
		//---------------------------------------------------------------------------
		#endregion Export Import
	}
}
