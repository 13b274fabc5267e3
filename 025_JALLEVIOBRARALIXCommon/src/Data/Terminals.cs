/*
 * Holds terminal rows in an in-memory table and keeps each row's list of replication terminals
 * consistent as rows change; that list is either "*" or comma-separated terminal IDs. The static
 * helpers turn that text into a Hashtable of IDs and back, and the instance methods walk all rows
 * to rewrite or drop one ID in other rows' lists. New rows get table-made IDs; GetNewRowTable
 * records them before they change, and ReplaceRepTerminals then maps each old ID to the row's
 * current one. TerminalRecord pairs an ID with a name.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Collections.Generic;

using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Summary description for Terminals.
	/// </summary>
	[System.ComponentModel.DesignerCategory("Code")]
	public class Terminals : DataTable
	{
		#region Constants

		public const string TABLE_NAME = "TERMINALS";
		public const string ID_FIELD = "ID";
		public const string NAME_FIELD = "NAME";
		public const string NOTE_FIELD = "NOTE";
		public const string ADDRESS_FIELD = "ADDRESS";
		public const string TYPE_FIELD = "TYPE";
		public const string REP_TERMINALS_FIELD = "REP_TERMINALS";
		public const string WEB_LICENSE_KEY_FIELD = "WEB_LICENSE_KEY";

		#endregion Constants

		#region Constructors

		public Terminals() : base()
		{
			buildTable();
		}

		#endregion Constructors

		#region Methods

		private void buildTable()
		{
			TableName = TABLE_NAME;

			// IDs auto-increment from 1, so rows added here get IDs made by the table; these are
			// what GetNewRowTable later records as the old IDs.
			DataColumn column = Columns.Add(ID_FIELD, typeof(int));
			column.AllowDBNull = false;
			column.AutoIncrement = true;
			column.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[] {column};

			column = Columns.Add(NAME_FIELD, typeof(string));
			column.AllowDBNull = false;

			column = Columns.Add(NOTE_FIELD, typeof(string));
			column = Columns.Add(ADDRESS_FIELD, typeof(string));		
            
			column = Columns.Add(TYPE_FIELD, typeof(byte));
			column.AllowDBNull = false;

			column = Columns.Add(REP_TERMINALS_FIELD, typeof(string));

			column = Columns.Add(WEB_LICENSE_KEY_FIELD, typeof(string));
		}

		public static TerminalTypes GetTerminalType(DataRow terminalRow)
		{
			TerminalTypes terminalType = 
				(TerminalTypes) DataHelper.ToEnum(terminalRow[TYPE_FIELD],
					typeof(TerminalTypes), TerminalTypes.CRegTerminal);

			return terminalType;
		}
		
		public static bool IsTerminalRow(DataRow terminalRow)
		{
			TerminalTypes tt = GetTerminalType(terminalRow);
			return (tt == TerminalTypes.CRegTerminal) || (tt == TerminalTypes.WebTerminal);
		}
	
		public static bool IsCMSRow(DataRow terminalRow)
		{
			return (GetTerminalType(terminalRow) == TerminalTypes.CMS);				
		}

		public DataRow AddNewCMSRow(Object address)
		{
			DataRow terminalRow = this.NewRow();

			// NAME and TYPE do not allow nulls, so both are set before Rows.Add, which would fail
			// otherwise.
			terminalRow[NAME_FIELD] = "CMS";
			terminalRow[TYPE_FIELD] = int.Parse('9'.ToString());
			terminalRow[ADDRESS_FIELD] = address;

			this.Rows.Add(terminalRow);

			return terminalRow;
		}


		public static string GetFullTerminalName(DataRow terminalRow)
		{
			string name = DataHelper.ToString(terminalRow[NAME_FIELD]);
			string address = DataHelper.ToString(terminalRow[Terminals.ADDRESS_FIELD]);
			// For example, name Front and address A1 give "Front (A1)".
			return string.Format("{0} ({1})", name, address);

		}	
		
		/// <summary>
		/// IDs are stored as keys with null values, so the table acts as a set. Pieces that do not
		/// parse, such as an empty piece or "*", are skipped, and int.TryParse accepts surrounding
		/// spaces, so "1, 3" gives 1 and 3. A repeated ID such as "1,1" makes Hashtable.Add throw.
		/// </summary>
		public static Hashtable GetRepTerminalIDTable(string terminalReps)
		{
			Hashtable terminalIDLookup = new Hashtable();
			
			if (terminalReps != null)
			{
				string[] ids = terminalReps.Split(',');
				int terminalID;

				foreach (string strID in ids)
				{
					if (int.TryParse(strID, out terminalID))
					{
						terminalIDLookup.Add(terminalID, null);
					}
				}
			}
			return terminalIDLookup;
		}

		/// <summary>
		/// Keys are written in Hashtable enumeration order, not the order they were read, so keys 3
		/// and 20 may come out as "20,3"; an empty table stores DBNull rather than an empty string.
		/// </summary>
		public static void UpdateRepTerminals(DataRow terminalRow, 	Hashtable repTerminalTable)
		{
			if (repTerminalTable.Count > 0)
			{
				IDictionaryEnumerator terminalIDs = repTerminalTable.GetEnumerator();
				System.Text.StringBuilder terminalIDBuilder = new System.Text.StringBuilder();

				while (terminalIDs.MoveNext())
				{
					int terminalID = (int) terminalIDs.Key;
					if (terminalIDBuilder.Length > 0)
						terminalIDBuilder.Append(",");
					terminalIDBuilder.Append(terminalID);
				}
				terminalRow[Terminals.REP_TERMINALS_FIELD] = terminalIDBuilder.ToString();
			}
			else
			{
				terminalRow[Terminals.REP_TERMINALS_FIELD] = System.DBNull.Value;
			}
		}

		/// <summary>
		/// Takes only rows in the Added state and keys each by its ID at the time of the call, so
		/// it must run before those IDs change for ReplaceRepTerminals to find the old values.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable newRowTable = new Hashtable();
			DataRow[] terminalRows = this.Select(null, null, DataViewRowState.Added);

			int terminalID;

			foreach (DataRow terminalRow in terminalRows)
			{
				terminalID = (int) terminalRow[Terminals.ID_FIELD];
				newRowTable.Add(terminalID, terminalRow);
			}

			return newRowTable;
		}

		/// <summary>
		/// Skips exceptRow, deleted rows, whose current values cannot be read, and CMS rows; a list
		/// of "*" or null holds no IDs and is left as is. The new ID goes in through Hashtable.Add,
		/// which throws if the list already holds newTerminalID.
		/// </summary>
		private bool replaceRepTerminal(int oldTerminalID, int newTerminalID, 
			DataRow exceptRow)
		{
			bool madeChange = false;
			
			foreach (DataRow terminalRow in this.Rows)
			{
				if ((terminalRow != exceptRow) &&
					(terminalRow.RowState != DataRowState.Deleted) &&
					(! Terminals.IsCMSRow(terminalRow)))
				{
					string strRepTerminalIDs = DataHelper.ToString(
						terminalRow[Terminals.REP_TERMINALS_FIELD]);
					
					// Skip if this terminal exports to all terminals or it has no
					// rep terminals defined
					if ((strRepTerminalIDs != null) && 
						(strRepTerminalIDs != "*"))
					{
						Hashtable repTerminalIDs = Terminals.GetRepTerminalIDTable(
							strRepTerminalIDs);

						if (repTerminalIDs.ContainsKey(oldTerminalID))
						{
							repTerminalIDs.Remove(oldTerminalID);
							repTerminalIDs.Add(newTerminalID, null);
							Terminals.UpdateRepTerminals(terminalRow, repTerminalIDs);
							madeChange = true;
						}
					} 
				}
			}
			return madeChange;
		}
		
		/// <summary>
		/// For each recorded row whose current ID differs from its key, for example key 2 and
		/// current ID 15, every reference to 2 becomes 15; the |= keeps the result true once any
		/// row changed.
		/// </summary>
		public bool ReplaceRepTerminals(Hashtable newRowTable)
		{
			bool madeChange = false;

			if ((newRowTable != null) && (newRowTable.Count > 0))
			{
				IDictionaryEnumerator terminalIDs = newRowTable.GetEnumerator();

				while (terminalIDs.MoveNext())
				{
					int oldTerminalID = (int) terminalIDs.Key;
					DataRow terminalRow = (DataRow) terminalIDs.Value;
					int newTerminalID = (int) terminalRow[Terminals.ID_FIELD];

					if (oldTerminalID != newTerminalID)
					{
						madeChange |= replaceRepTerminal(oldTerminalID, newTerminalID, terminalRow);
					}
				}
			}
			return madeChange;
		}
	
		/// <summary>
		/// Unlike the replace path, this also visits CMS rows and the row that owns terminalID; a
		/// list left with no IDs becomes DBNull.
		/// </summary>
		public void RemoveFromTerminalReps(int terminalID)
		{
			foreach (DataRow terminalRow in this.Rows)
			{
				if (terminalRow.RowState != DataRowState.Deleted)
				{
					removeFromTerminalReps(terminalID, terminalRow);
				}
			}
		}

		private void removeFromTerminalReps(int terminalID, DataRow terminalRow)
		{
			string strRepTerminalIDs = DataHelper.ToString(
				terminalRow[Terminals.REP_TERMINALS_FIELD]);
					
			if ((strRepTerminalIDs != null) && 
				(strRepTerminalIDs != "*"))
			{
				Hashtable repTerminalIDs = Terminals.GetRepTerminalIDTable(
					strRepTerminalIDs);

				if (repTerminalIDs.ContainsKey(terminalID))
				{
					repTerminalIDs.Remove(terminalID);
					Terminals.UpdateRepTerminals(terminalRow, repTerminalIDs);
				}
			} 
		}

		/// <summary>
		/// For "*", expands to the current IDs of all other non-deleted, non-CMS rows; otherwise
		/// the parsed List keeps repeats and input order, unlike GetRepTerminalIDTable. A null
		/// field gives an empty list.
		/// </summary>
		public IList<int> GetTerminalRepIDList(DataRow terminalRow)
		{
			// Terminal.REP_TERMINALS_FIELD is of format, *, or comma separated terminalIDs(1,3,20,4) 
			string repTerminalIDs = DataHelper.ToString(
				terminalRow[Terminals.REP_TERMINALS_FIELD]);

			IList<int> repTerminalIDList = new List<int>();

			if (repTerminalIDs != null)
			{
				if (repTerminalIDs == "*")
				{
					// Add all terminals except for this one
					foreach (DataRow otherTerminalRow in this.Rows)
					{
						// Skip if this terminal and also skip if this is the CMS, since
						// the '*' should only include terminals
						if ((otherTerminalRow != terminalRow) &&
							(otherTerminalRow.RowState != DataRowState.Deleted) &&
							(! Terminals.IsCMSRow(otherTerminalRow)))
						{
							int terminalID = (int) otherTerminalRow[Terminals.ID_FIELD];
							repTerminalIDList.Add(terminalID);
						}
					}
				} 
				else
				{
					string[] ids = repTerminalIDs.Split(',');

					int terminalID;
					foreach (string strID in ids)
					{
						if (int.TryParse(strID, out terminalID))
						{
							repTerminalIDList.Add(terminalID);
						}
					}
				}
			}
			return repTerminalIDList;
		}
		
		#endregion Methods
	}

	public struct TerminalRecord
	{
		private int terminalID;
		private string terminalName;

		public string TerminalName
		{
			get
			{
				return terminalName;
			}
			set
			{
				terminalName = value;
			}
		}

		public int TerminalID
		{
			get
			{
				return terminalID;
			}
			set
			{
				terminalID = value;
			}
		}

		public TerminalRecord(int terminalID, string terminalName)
		{
			this.terminalID = terminalID;
			this.terminalName = terminalName;
		}

		/// <summary>
		/// Returns just the name, so the record's text form leaves out the ID.
		/// </summary>
		public override string ToString()
		{
			return terminalName;
		}    
	}
}
