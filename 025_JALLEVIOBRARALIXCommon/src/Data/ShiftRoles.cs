using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Shift role table.
	/// Defition of shift roles, e.g. shift manager.
	/// </summary>
	[DesignerCategory("Code")]
	public class ShiftRoles : DataTable
	{
		#region Constants
		// Table name
		public const string TABLE_NAME		= "SHIFT_ROLES";
		// Column names
		public const string ROLE_ID_FIELD	 		=  "ROLE_ID";
		/// <summary>
		/// NAME is required, and it is the value that the time-string marks map to.
		/// </summary>
		public const string NAME_FIELD		 		=  "NAME";
		public const string DESCRIPTION_FIELD		=  "DESCRIPTION";
		/// <summary>
		/// EXPERIENCE_YEARS may be null, and it is read as 0 when ranking roles.
		/// </summary>
		public const string EXPERIENCE_YEARS_FIELD	=  "EXPERIENCE_YEARS";
		/// <summary>
		/// TIMESTRING_MARK is optional. Roles without a mark are left out of the mark dictionary.
		/// </summary>
		public const string TIMESTRING_MARK_FIELD	=  "TIMESTRING_MARK";
		#endregion	// Constants

		#region Constructor
		/// <summary>
		/// Create a new instance.
		/// </summary>
		public ShiftRoles()
		{
			buildTable();
		}
		#endregion	// Constructor

		#region Methods
		/// <summary>
		/// Creates the columns, with ROLE_ID as an auto-numbered primary key starting at 1.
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
			Columns.Add(DESCRIPTION_FIELD, typeof(string));
			Columns.Add(EXPERIENCE_YEARS_FIELD, typeof(int));
			Columns.Add(TIMESTRING_MARK_FIELD, typeof(string));
		}
		#endregion	//Methods


		#region Merge functionality
		/// <summary>
		/// Return a hash-table with new rows.
		/// Key = (int) Original ID, Value = (DataRow) New row.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable=new Hashtable();
			DataRow[] newRows = Select(null, null, DataViewRowState.Added);
			foreach(DataRow newRow in newRows)
			{
				int originalID=(int) newRow[ROLE_ID_FIELD];
				newRowTable.Add(originalID, newRow);
			}
			
			return newRowTable;
		}

		#endregion		// Merge functionality

		#region Querying methods
		/// <summary>
		/// Builds a key that sorts more important roles first. More experience years give a smaller
		/// prefix: 5 years gives 100000-5 = "099995", while 0 years gives "100000". The skill part
		/// then decides between roles with equal years.
		/// </summary>
		public string GetShiftRoleImportanceKey(int roleID, ShiftRoleSkills shiftRoleSkills)
		{
			DataRow shiftRoleRow=Rows.Find(roleID);
			int experienceYears=DataHelper.ToInt(shiftRoleRow[EXPERIENCE_YEARS_FIELD], 0);
			// The six-digit zero padding makes a string comparison agree with a numeric one, as
			// long as the years stay between 0 and 100000.
			string yearsKey=(100000-experienceYears).ToString("000000");
			string skillKey=shiftRoleSkills.GetShiftRoleImportanceKey(roleID);
			return $"{yearsKey}_{skillKey}";
		}
		#endregion		// Querying methods

		#region Xml encoding
		public static void EncodeAsXml(DataRow row, ShiftRolePositions positions,
			ShiftRoleSkills skills, ref XmlWriter xmlWriter)
		{
			// Open row element
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));

			// Encode row fields
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, DESCRIPTION_FIELD, ref xmlWriter);
			DataHelper.WriteXmlInt(row, EXPERIENCE_YEARS_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, TIMESTRING_MARK_FIELD, ref xmlWriter);

			// Get ID of this shift role
			int roleID=(int) row[ROLE_ID_FIELD];

			// Encode all shift role position rows that uses this shift role
			DataRow[] positionRows=positions.GetShiftRolePositionRows(roleID);
			// The SHIFT_ROLE_POSITIONS wrapper is only written when there are positions, so the
			// loader must accept its absence.
			if (positionRows.Length>0)
				xmlWriter.WriteStartElement("SHIFT_ROLE_POSITIONS");
			foreach(DataRow positionRow in positionRows)
				ShiftRolePositions.EncodeAsXml(positionRow, ref xmlWriter);
			if (positionRows.Length>0)
				xmlWriter.WriteEndElement();

			// Encode all shift role skill rows, that uses this shift role
			DataRow[] skillRows=skills.GetShiftRoleSkillRows(roleID);
			if (skillRows.Length>0)
				xmlWriter.WriteStartElement("SHIFT_ROLE_SKILLS");
			foreach(DataRow skillRow in skillRows)
				ShiftRoleSkills.EncodeAsXml(skillRow, ref xmlWriter);
			if (skillRows.Length>0)
				xmlWriter.WriteEndElement();

			// Close row element
			xmlWriter.WriteEndElement();
		}


		/// <summary>
		/// Load from xml node.
		/// </summary>
		public void LoadFromXml(XmlNode node, Positions positions, Skills skills,
			ref ShiftRolePositions shiftRolePositions, ref ShiftRoleSkills shiftRoleSkills)
		{
			// Parse values
			DataRow row=this.NewRow();
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, DESCRIPTION_FIELD, ref row);
			DataHelper.ReadXmlInt(node, EXPERIENCE_YEARS_FIELD, ref row);
			DataHelper.ReadXmlString(node, TIMESTRING_MARK_FIELD, ref row);

			// The role ID is taken from NewRow before the row is added, so child rows can refer to
			// it while they are loaded.
			int roleID=(int) row[ROLE_ID_FIELD];

			// Load in child elements
			foreach(XmlNode childNode in node.ChildNodes)
			{	
				// Load in shift role positions
				if (childNode.Name=="SHIFT_ROLE_POSITIONS")
				{
					// Each child of the wrapper element is one position entry for this role.
					foreach(XmlNode nameNode in childNode.ChildNodes)
						shiftRolePositions.LoadFromXml(nameNode, positions, roleID);
				}
				// Load in shift role skills
				else if (childNode.Name=="SHIFT_ROLE_SKILLS")
				{
					foreach(XmlNode nameNode in childNode.ChildNodes)
						shiftRoleSkills.LoadFromXml(nameNode, skills, roleID);
				}
			}

			// Add row
			Rows.Add(row);
		}
		#endregion	// Xml encoding


		#region Find in text
		/// <summary>
		/// Get a dictionary 'mark' to 'shift role name' to be used for detecting shift roles in evaluation strings.
		/// </summary>
		public IDictionary<string, string> GetTimeStringMarkDictionary()
		{
			IDictionary<string, string> TimeStringMarkTable = new Dictionary<string, string>();
			
			foreach( DataRow row in Rows)
			{
				if( row.RowState != DataRowState.Deleted && row[TIMESTRING_MARK_FIELD] != DBNull.Value )
				{
					string mark = (string)row[TIMESTRING_MARK_FIELD];
					string role = (string)row[NAME_FIELD];
					// Dictionary.Add throws if two roles share the same mark, so marks must be
					// unique among the roles that have one.
					TimeStringMarkTable.Add( mark, role );
				}
			}
			
			return TimeStringMarkTable;
		}
		#endregion //Find in text

	}
}
