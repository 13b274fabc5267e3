using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Absence alarms table.
	/// Keeps track of which absence alarms that has been handled, by who and when.
	/// </summary>
	[DesignerCategory("Code")]
	public class AbsenceAlarms : DataTable
	{
		#region Constants
		// Table name
		public const string TABLE_NAME		= "ABSENCE_ALARMS";
		// Column names
		public const string ID_FIELD 			= "ID";
		/// <summary>
		/// A row links one absence to one alarm def. Together they are meant to identify the row,
		/// but the table itself does not enforce this as a key.
		/// </summary>
		public const string ABSENCE_ID_FIELD 	= "ABSENCE_ID";
		public const string DEF_ID_FIELD		=	"DEF_ID";
		/// <summary>
		/// A non-null HANDLED_BY is what marks an alarm as handled. A row whose HANDLED_BY is null
		/// counts as not handled.
		/// </summary>
		public const string HANDLED_BY_FIELD	= "HANDLED_BY";
		public const string HANDLED_DATE_FIELD	= "HANDLED_DATE";
		public const string NOTE_FIELD			= "NOTE";
		#endregion	// Constants

		#region Constructor
		/// <summary>
		/// Create a new instance.
		/// </summary>
		public AbsenceAlarms()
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
			DataColumn idCol = Columns.Add(ID_FIELD, typeof(int));
			idCol.AllowDBNull = false;
			idCol.AutoIncrement = true;
			idCol.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { idCol };
			DataColumn absenceCol=Columns.Add(ABSENCE_ID_FIELD, typeof(int));
			absenceCol.AllowDBNull = false;
			DataColumn alarmDefCol=Columns.Add(DEF_ID_FIELD, typeof(int));
			DataColumn handledByCol=Columns.Add(HANDLED_BY_FIELD, typeof(string));
			DataColumn handledDateCol=Columns.Add(HANDLED_DATE_FIELD, typeof(DateTime));
			DataColumn noteCol=Columns.Add(NOTE_FIELD, typeof(string));
		}

		/// <summary>
		/// Mark the given alarms as handled by adding or updating rows in the table.
		/// </summary>
		public void AddUpdateRowsAsHandled(Hashtable selectedAlarmDefs, string noteText)
		{
			// Loop all alarm defs
			IDictionaryEnumerator en=selectedAlarmDefs.GetEnumerator();
			while(en.MoveNext())
			{
				// Each entry maps an alarm def ID to the list of absence rows that it applies to.
				// Casting the value to List<DataRow> fails for any other collection type.
				int alarmDefID=(int) en.Key;
				IList<DataRow> absenceRows=(List<DataRow>) en.Value;

				// Loop all absences
				foreach(DataRow absenceRow in absenceRows)
				{
					int absenceID=(int) absenceRow[ID_FIELD];

					// Find existing row or add row
					DataRow absenceAlarmRow=FindAddRow(absenceID, alarmDefID);

					// Update fields
					absenceAlarmRow[HANDLED_BY_FIELD]=Configuration.UserName;
					// An alarm that was handled before is overwritten with the current user, time
					// and note.
					absenceAlarmRow[HANDLED_DATE_FIELD]=DateTime.Now;
					// An empty or null note is stored as a database null, not as an empty string.
					absenceAlarmRow[NOTE_FIELD]=DataHelper.ToData((noteText!=null && noteText.Length>0), noteText);
				}
			}
		}


		/// <summary>
		/// Find a row by absence and alarm def ID. Returns true and a reference to the row, if the row is found.
		/// </summary>
		public bool FindRow(int absenceID, int alarmDefID, out DataRow row)
		{
			// If several rows match, only the first one is used.
			DataRow[] rows=Select(string.Format("{0} = {1} AND {2} = {3}",
				ABSENCE_ID_FIELD, absenceID, DEF_ID_FIELD, alarmDefID));
			if (rows!=null && rows.Length>0)
			{
				row=rows[0];
				return true;
			}
			else
			{
				row=null;
				return false;
			}
		}

		/// <summary>
		/// Find a row by absence and alarm def ID. If the row is not found, a new
		/// row is created.
		/// </summary>
		public DataRow FindAddRow(int absenceID, int alarmDefID)
		{
			DataRow row;
			if (FindRow(absenceID, alarmDefID, out row))
				return row;
			else
			{
				// A new row has only its keys set. It is not handled until HANDLED_BY is filled.
				row=NewRow();
				row[ABSENCE_ID_FIELD]=absenceID;
				row[DEF_ID_FIELD]=alarmDefID;
				Rows.Add(row);
				return row;
			}
		}


		/// <summary>
		/// Returns true if the given alarm is handled.
		/// </summary>
		public bool IsHandled(int absenceID, int alarmDefID, out DataRow absenceAlarmRow)
		{
			// This returns false when no row exists, and also when a row exists but HANDLED_BY is
			// null. The row is returned in both cases where one is found.
			return (FindRow(absenceID, alarmDefID, out absenceAlarmRow) && IsHandled(absenceAlarmRow));
		}



		public bool IsHandled(DataRow absenceAlarmRow)
		{
			// A null row counts as not handled.
			return (absenceAlarmRow!=null && absenceAlarmRow[HANDLED_BY_FIELD]!=DBNull.Value);
		}
		#endregion	// Methods
	}
}
