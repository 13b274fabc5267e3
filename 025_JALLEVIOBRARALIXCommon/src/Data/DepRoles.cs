using System.ComponentModel;
using System.Data;
using System.Xml;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Dep roles. Each row represents a different kind of dep role.
	/// </summary>
	[DesignerCategory("Code")]
	public class DepRoles : DataTable
	{
		#region Constants
		// Table name
		public const string TABLE_NAME		= "DEP_ROLES";
		// Column names
		public const string ROLE_ID_FIELD	 		=  "ROLE_ID";
		public const string NAME_FIELD		 		=  "NAME";
		/// <summary>
		/// INT_NAME holds the name in the running culture. It is filled on load from a translation,
		/// or else from NAME.
		/// </summary>
		public const string INT_NAME_FIELD			=  "INT_NAME";
		#endregion	// Constants

		#region Constructor
		/// <summary>
		/// Create a new instance.
		/// </summary>
		public DepRoles()
		{
			buildTable();
		}
		#endregion	// Constructor

		#region Methods
		/// <summary>
		/// Build this table.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;
			DataColumn idCol = Columns.Add(ROLE_ID_FIELD, typeof(int));
			idCol.AllowDBNull = false;
			idCol.AutoIncrement = true;
			idCol.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { idCol };
			DataColumn nameCol=Columns.Add(NAME_FIELD, typeof(string));
			nameCol.AllowDBNull = false;
			DataColumn intNameCol=Columns.Add(INT_NAME_FIELD, typeof(string));
		}

		/// <summary>
		/// Given a dep role import def, find the actual dep role to use. Returns null
		/// if no row is found.
		/// </summary>
		public DataRow FindDefRole(DataRow depRoleDef)
		{
			// Only the ROLE_ID of the import def is used to look up the row in this table by
			// primary key.
			int defRoleID=(int) depRoleDef[ROLE_ID_FIELD];
			return Rows.Find(defRoleID);
		}

		#endregion		// Methods

		#region Xml encoding
		/// <summary>
		/// Encode all rows of this dep roles table that are not deleted as xml.
		/// </summary>
		public void EncodeAsXml(Translations translations, ref XmlWriter xmlWriter)
		{
			// Encode rows
			foreach(DataRow row in Rows)
				if (row.RowState!=DataRowState.Deleted)
					EncodeAsXml(row, translations, ref xmlWriter);
		}
		/// <summary>
		/// The translations are written inside the role element. They are keyed by type DEP_ROLE
		/// and the role ID as a string.
		/// </summary>
		public static void EncodeAsXml(DataRow row, Translations translations, ref XmlWriter xmlWriter)
		{
			// Open row element
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			// Encode row fields
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);

			// Encode translations for this type of dep role
			int depRoleID=(int) row[ROLE_ID_FIELD];
			// Translations use string keys, so the ID is converted to a string to match how they
			// were stored.
			DataRow[] translationRows=translations.GetTypeRows(TranslationTypes.DEP_ROLE, depRoleID.ToString());
			foreach(DataRow translationRow in translationRows)
				Translations.EncodeAsXml(translationRow, ref xmlWriter);

			// Close row element
			xmlWriter.WriteEndElement();
		}


		/// <summary>
		/// Load from xml node.
		/// </summary>
		public void LoadFromXml(XmlNode node, ref Translations translations)
		{
			// Parse row values
			DataRow row=this.NewRow();
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			// The ID comes from NewRow, so the imported translations are re-keyed to this new role
			// ID, not to any ID in the file.
			string depRoleID=((int) row[ROLE_ID_FIELD]).ToString();

			// Add row
			Rows.Add(row);

			// Load in translations
			foreach(XmlNode childNode in node.ChildNodes)
				translations.LoadFromXml(childNode, TranslationTypes.DEP_ROLE, depRoleID);

			// Update the internal name
			string cultureCountryCode=CommonFunctions.GetRunningCultureCountryCode();
			// This lookup has to run after the translations above have been loaded, or it would
			// find nothing for the new ID.
			string name, description;
			translations.FindTranslation(TranslationTypes.DEP_ROLE, cultureCountryCode, depRoleID,
				out name, out description);
			// If there is no translation for the running culture's country code, the plain NAME is
			// used.
			row[INT_NAME_FIELD]=(name!=null) ? name : row[NAME_FIELD];
		}
		#endregion		// Xml encoding
	}
}
