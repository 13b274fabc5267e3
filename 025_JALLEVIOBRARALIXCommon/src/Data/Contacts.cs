/*
 * Holds an employee's contact entries (type, value, note, default flag) in a DataTable keyed by an
 * auto-incrementing ID. Once StartAutoValidation has stored a ContactTypes table, row events check
 * each row's value against its type's VALID_REGEX and set RowError on a mismatch.
 * GetEmployeeContactInfo finds contact types by a name fragment in ContactTypes and builds a
 * multi-line contact text from this table.
 */
using System;
using System.Data;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;
using System.ComponentModel;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class Contacts : DataTable
	{
		public const string TABLE_NAME		= "EMPLOYEE_CONTACTS";

		public const string ID_FIELD		= "ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string TYPE_ID_FIELD	= "TYPE_ID";
		public const string TYPE_FIELD		= "TYPE";
		public const string VALUE_FIELD		= "VALUE";
		public const string NOTE_FIELD		= "NOTE";
		public const string IS_DEFAULT_FIELD= "IS_DEFAULT";


		#region Instance variables and properties

		int employeeID;
		/// <summary>
		/// Lookup table used by validateRow; only StartAutoValidation sets it, so validation
		/// depends on that call happening first.
		/// </summary>
		ContactTypes contactTypes;

		public int EmployeeID
		{
			get { return employeeID; }
			set { employeeID = value; }
		}

		#endregion

		
		#region Constructors

		/// <summary>
		/// Chains to the parameterless constructor so the columns exist before the employee ID is
		/// stored.
		/// </summary>
		public Contacts(int employeeID) : this()
		{
			this.employeeID = employeeID;
		}


		public Contacts()
		{
			buildTable();
		}

		#endregion

		
		#region Table


		private void buildTable()
		{
			TableName = TABLE_NAME;

			DataColumn primaryKey = Columns.Add(ID_FIELD, typeof(int));
				primaryKey.AllowDBNull = false;				// Primary keys must not allow NULLs
				primaryKey.AutoIncrement = true;			// The primary key should auto-increment
				primaryKey.AutoIncrementSeed = 1;
			PrimaryKey = new DataColumn[]{primaryKey};
			
			Columns.Add(EMPLOYEE_ID_FIELD, typeof(int)).AllowDBNull = false; 
			Columns.Add(TYPE_ID_FIELD, typeof(int)); 
			Columns.Add(TYPE_FIELD, typeof(string));
			Columns.Add(VALUE_FIELD, typeof(string)).AllowDBNull = false; 
			Columns.Add(NOTE_FIELD, typeof(string)); 
			Columns.Add(IS_DEFAULT_FIELD, typeof(bool));
		}

		#endregion

		#region Autovalidation

		/// <summary>
		/// Use this will if you use the contacts table independently
		/// </summary>
		public void StartAutoValidation(ContactTypes contactTypes)
		{
			this.contactTypes = contactTypes;
			this.TableNewRow += new DataTableNewRowEventHandler(Contacts_TableNewRow);
			this.RowChanged += new DataRowChangeEventHandler(Contacts_RowChanged);
		}


		/// <summary>
		/// Use this will if you use the contacts table independently
		/// </summary>
		public void StopAutoValidation()
		{
			// Unsubscribing with new delegate instances works because delegates compare equal when
			// they share the same target and method.
			this.TableNewRow -= new DataTableNewRowEventHandler(Contacts_TableNewRow);
			this.RowChanged -= new DataRowChangeEventHandler(Contacts_RowChanged);
		}


		private void Contacts_RowChanged(object sender, DataRowChangeEventArgs e)
		{
			validateRow(e.Row, contactTypes);
		}


		private void Contacts_TableNewRow(object sender, DataTableNewRowEventArgs e)
		{
			validateRow(e.Row, contactTypes);
		}


		private void validateRow(DataRow contactRow, ContactTypes contactTypes)
		{
			// Detached and deleted rows are skipped, since the current field values of a deleted
			// row cannot be read.
			if (contactRow.RowState != DataRowState.Detached && contactRow.RowState != DataRowState.Deleted)
			{
				// Cleared first so that a row which now passes loses an error left by an earlier
				// check.
				contactRow.RowError = null;

				if (contactRow[TYPE_ID_FIELD] != DBNull.Value)
				{
					int typeID = (int)contactRow[TYPE_ID_FIELD];
					// Finds the type by the primary key of the ContactTypes table. An unknown
					// type, or a type without VALID_REGEX, leaves the row without an error.
					DataRow typeRow = contactTypes.Rows.Find(typeID);
					if (typeRow != null && typeRow["VALID_REGEX"] != DBNull.Value)
					{
						string validRegEx = (string)typeRow["VALID_REGEX"];
						string contactValue = (string)contactRow[VALUE_FIELD];
						Regex regex = new Regex(validRegEx);
						// IsMatch succeeds when the pattern matches anywhere in the value, so only
						// an anchored pattern (^...$) constrains the whole string.
						if (!regex.IsMatch(contactValue))
						{
							contactRow.RowError = Resources.GetString("WrongContactValue");
						}
					}
				}
			}
		}

		#endregion

		
		#region Data operations

		/// <summary>
		/// Rewrites TYPE_ID values through DataHelper.ReplaceIDs, using the given hashtable of new
		/// contact type rows.
		/// </summary>
		public void UpdateContactTypeIDs(Hashtable newContactTypeRows)
		{
			DataHelper.ReplaceIDs(this, newContactTypeRows, TYPE_ID_FIELD);
		}


		/// <summary>
		/// Finds contact types whose NAME contains typeNamePart, then returns the trimmed values of
		/// the given employee's contacts of those types, one per line. It returns null when no type
		/// name matches and an empty string when types match but the employee has no such contacts.
		/// Example: part "mail" matching types 2 and 5 for employee 7 gives the filter "EMPLOYEE_ID
		/// = 7 AND TYPE_ID IN (2,5)".
		/// </summary>
		public string GetEmployeeContactInfo(int employeeID, ContactTypes types, string typeNamePart)
		{
			// Single quotes are doubled so the fragment stays inside the quoted LIKE literal. A
			// null fragment becomes empty, and '%%' then matches every type name.
			string escapedNamePart = (typeNamePart ?? string.Empty).Replace("'", "''");
			DataRow[] typeRows = types.Select(string.Format("{0} Like '%{1}%'", "NAME", escapedNamePart));

			if (typeRows.Length > 0)
			{
				StringBuilder sb = new StringBuilder();
				foreach(DataRow typeRow in typeRows)
				{
					if (sb.Length > 0)
					{
						sb.Append(",");
					}
					sb.Append(typeRow[TYPE_ID_FIELD]);
				}

				DataRow[] employeeRows;
				employeeRows = this.Select(string.Format("{0} = {1} AND {2} IN ({3})", EMPLOYEE_ID_FIELD, employeeID, TYPE_ID_FIELD, sb));
				{
					StringBuilder sbRes = new StringBuilder();
					foreach(DataRow employeeRow in employeeRows)
					{
						string val = DataHelper.ToString(employeeRow[VALUE_FIELD]);
						// Values that DataHelper.ToString turns into null are left out rather than
						// adding blank lines.
						if (val != null)
						{
							if (sbRes.Length > 0)
							{
								sbRes.Append(Environment.NewLine);
							}
							sbRes.Append(val.Trim());
						}
					}

					return sbRes.ToString();
				}
			}
			
			return null;
		}

		#endregion
	}
}
