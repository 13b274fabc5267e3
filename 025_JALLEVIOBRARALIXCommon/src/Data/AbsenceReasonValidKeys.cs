using System;
using System.Data;
using System.Collections.Generic;

using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Summary description for AbsenceReasonValidKeys.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class AbsenceReasonValidKeys : DataTable
	{
		public const string TABLE_NAME = "ABSENCE_REASON_VALID_KEYS";
		public const string REASON_ID_FIELD = "REASON_ID";
		public const string VALID_REASON_ID_FIELD = "VALID_REASON_ID";
		
		#region Constructors

		public AbsenceReasonValidKeys()
		{
			buildTable();
		}

		#endregion Constructors

		#region Private Methods

		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn column = Columns.Add(REASON_ID_FIELD, typeof(int));
			column.AllowDBNull = false;

			column = Columns.Add(VALID_REASON_ID_FIELD, typeof(int));
			column.AllowDBNull = false;

			// The key spans both columns, so one reason can list many valid reasons but each pair
			// only once; adding the same pair twice throws a constraint exception.
			PrimaryKey = new DataColumn[] {Columns[REASON_ID_FIELD], column};
		}

		#endregion Private Methods

		#region Public Methods

		/// <summary>
		/// Returns the reasons and valid keys for a given absence reason.
		/// </summary>
		/// <param name="reasonID"></param>
		/// <returns>Integer table of primary keys reason IDs valid reason's IDs</returns>
		public DataRow[] GetReasonRows(int reasonID)
		{
			// The filter is built by formatting an int, so no quoting is needed.
			return Select(string.Format("{0} = {1}", REASON_ID_FIELD, reasonID));
		}
		
		public DataRow AddRow(int reasonID, int validReasonID)
		{
			DataRow row = Rows.Add(new object[] {reasonID, validReasonID});
			return row;
		}

		/// <summary>
		/// Does nothing when the pair is not present.
		/// </summary>
		public void DeleteRow(int reasonID, int validReasonID)
		{
			DataRow keyRow = Rows.Find(new object[] {reasonID, validReasonID});
			if (keyRow != null)
			{
				keyRow.Delete();
			}
		}

		public void UpdateReasonIDs(System.Collections.Hashtable newAbsenceReasonTable)
		{
			// The primary key is removed while the IDs are replaced, so that the
			// update does not fail on a primary key constraint. It is restored afterwards.
			DataColumn[] keyCols = this.PrimaryKey;
			
			this.PrimaryKey = null;
			
			// Now we can update the 2 fields
			DataHelper.ReplaceIDs(this, newAbsenceReasonTable, REASON_ID_FIELD, "ID");
			DataHelper.ReplaceIDs(this, newAbsenceReasonTable, VALID_REASON_ID_FIELD, "ID");

			// Now build our own keys again
			PrimaryKey = keyCols;				
		}

		/// <summary>
		/// Removes every row where the reason appears on either side, so the reason is neither
		/// followed nor allowed to follow another.
		/// </summary>
		public void DeleteReasonRows(int reasonID)
		{
			DataRow[] rows = Select(String.Format("{0} = {2} OR {1} = {2}", 
				REASON_ID_FIELD, VALID_REASON_ID_FIELD, reasonID));

			foreach (DataRow row in rows)
			{
				row.Delete();
			}
		}

		public string GetReasonValidKeyString(int reasonID)
		{
			DataRow[] validKeys = this.GetReasonRows(reasonID);

			// The list holds only the valid reason IDs of rows whose REASON_ID matches, so a
			// reason with no rows yields whatever the helper builds from an empty array.
			return CommonFunctions.BuildCommaSepList(validKeys, VALID_REASON_ID_FIELD);
		}
		
		public void LoadFromReasonValidKeyString(int reasonID, 
			string validReasonIDCommaSepString, AbsenceReasons reasons)
		{
			// int.Parse throws on any entry that is not a whole number; IDs missing from reasons
			// are skipped instead of added.
			IList<string> keys = CommonFunctions.ParseCommaSepList(validReasonIDCommaSepString);
			
			int reasonKey;
			foreach (string strKey in keys)
			{
				reasonKey = int.Parse(strKey);
				if (reasons.Rows.Find(reasonKey) != null)
				{
					AddRow(reasonID, reasonKey);
				}
			}
		}
		
		#endregion Public Methods
	}

}
