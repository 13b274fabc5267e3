namespace JALLEVIO.BRARALIX.Common.Data {
	using System;
	using System.Collections;
	using System.ComponentModel;
	using System.Data;
	using System.Xml;

	/// <summary>
	/// Represents a typed in-memory cache of data. 
	/// </summary>
	[DesignerCategoryAttribute("Code")]
	public class ShiftRoleSkills : DataTable {
		#region public constants (column names) -----------------------------
		public const string TABLE_NAME = "SHIFT_ROLE_SKILLS";
		public const string ROLE_ID_FIELD = "ROLE_ID";
		public const string SKILL_ID_FIELD = "SKILL_ID";
		public const string GRADE_FIELD = "GRADE";
		#endregion

		#region public constructors
		public ShiftRoleSkills() {
			buildTable();
		}
		#endregion

		#region private methods
		private void buildTable() {
			this.TableName = TABLE_NAME;

			// define columns
			DataColumn roleIDColumn = Columns.Add(ROLE_ID_FIELD, 
				typeof(int));
			roleIDColumn.AllowDBNull = false;
			 
			DataColumn skillIDColumn = Columns.Add(SKILL_ID_FIELD, 
				typeof(int));
			skillIDColumn.AllowDBNull = false;

			// Role and skill together form the key, so a role holds each skill at most once.
			DataColumn[] columns = new DataColumn[2];
			columns[0] = roleIDColumn;
			columns[1] = skillIDColumn;
			PrimaryKey = columns;

			Columns.Add(GRADE_FIELD, typeof(byte)); 
		}
		#endregion
		
		#region methods that update IDs -------------------------------------
		public void UpdateShiftRoleIDs(Hashtable newShiftRoles) {
			DataHelper.ReplaceIDsSafely((DataTable) this, newShiftRoles, 
				ROLE_ID_FIELD);
		}
		#endregion

		#region public functions
		/// <summary>
		/// The key sorts ascending with the most important role first: a role with 3 skills and
		/// grade sum 12 gives "09997_09988", which sorts before a role with 2 skills ("09998_...").
		/// Grade sums over 10000 go negative and break the fixed width.
		/// </summary>
		internal string GetShiftRoleImportanceKey(int roleID) {
			DataRow[] roleSkills = Select(string.Format(
				"{0} = {1}", ROLE_ID_FIELD, roleID));
			
			// higher count is higher importance
			//
			int count = roleSkills.Length;

			// higher grade sum is higher importance
			//
			int gradeSum = 0;
			foreach (DataRow roleSkill in roleSkills) {
				// A null or missing grade counts as 0, so an ungraded skill adds to the count but
				// not to the sum.
				byte grade = DataHelper.ToByte(roleSkill[GRADE_FIELD], (byte) 0);
				gradeSum += grade;
			}
			return string.Format("{0:00000}_{1:00000}", 10000 - count, 10000 - 
				gradeSum);
		}

		public DataRow[] GetShiftRoleSkillRows(int roleID) {
			return Select(string.Format("{0} = {1}", ROLE_ID_FIELD, roleID));
		}
		#endregion

		#region public static methods (XML)
		/// <summary>
		/// Writes information in xmlWriter
		/// </summary>
		/// <param name="row">Information row</param>
		/// <param name="xmlWriter">Receiver of information</param>
		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter) {
			// Only the skill ID is written; the role ID is supplied again on load by the enclosing
			// role, so a skill item carries no role of its own.
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlInt(row, SKILL_ID_FIELD, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}
		#endregion

		#region public methods (XML)
		/// <summary>
		/// Reads shift role skill information from specified node and adds it
		/// as a new row.
		/// </summary>
		/// <param name="node">A shift role skill node</param>
		/// <param name="skills">Used to check skill ID existence</param>
		/// <param name="roleID">Shift role ID</param>
		public void LoadFromXml(XmlNode node, Skills skills, int roleID) {
			DataRow row = NewRow();

			row[ROLE_ID_FIELD] = roleID; 

			DataHelper.ReadXmlInt(node, SKILL_ID_FIELD, ref row);

			int skillID = (int) row[SKILL_ID_FIELD];

			// Rows.Find relies on Skills having a single-column primary key of skill ID; an
			// unknown skill stops the import before the row is added.
			if (skills.Rows.Find(skillID) == null) {
				throw new ApplicationException(string.Format("Missing skill {0} in the database", skillID));
			}

			// Adding the same role and skill twice violates the composite primary key and throws.
			Rows.Add(row);
		}
		#endregion

		/// <summary>
		/// Deletes all rows with a certain role ID. Typically used when a shift
		/// role is deleted.
		/// </summary>
		/// <param name="roleID">The ID that should be deleted</param>
		public void DeleteRoleRows(int roleID) {
			DataRow[] rows = GetShiftRoleSkillRows(roleID);
			// Delete marks added rows as removed at once and others as Deleted, so callers must
			// still accept changes or save to drop them.
			foreach (DataRow row in rows) {
				row.Delete();
			}
		}
	}
}
