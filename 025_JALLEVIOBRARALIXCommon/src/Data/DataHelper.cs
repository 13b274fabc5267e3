using System;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using System.Collections;
using System.Collections.Generic;

namespace JALLEVIO.BRARALIX.Common.Data
{
	/// <summary>
	/// Helper methods for converting, merging and serializing table data.
	/// </summary>
	public class DataHelper
	{
		#region Static image methods

		/// <summary>
		/// The image is always stored as JPEG, whatever format it was loaded in. A null image gives
		/// back the caller's nullValue, for example DBNull.Value for a database field.
		/// </summary>
		public static object ImageToBytes(Image image, object nullValue)
		{
			if (image != null)
			{
				// The returned array is a copy of the stream's contents, so the stream is not
				// needed afterwards.
				MemoryStream memoryStream = new MemoryStream();
				image.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Jpeg);
				return memoryStream.ToArray();
			}
			else
				return nullValue;
		}

		/// <summary>
		/// Both null and DBNull give null. Any other value must be a byte[], or the cast throws.
		/// </summary>
		public static Image ImageFromBytes(object imageByteArr)
		{
			if ((imageByteArr != null) && (imageByteArr != System.DBNull.Value))
			{
				// The stream is kept open here. A GDI+ image read from a stream needs that stream
				// for as long as the image is alive.
				MemoryStream memoryStream = new MemoryStream((byte[]) imageByteArr);
				return Image.FromStream(memoryStream);
			}
			else
				return null;
		}

		#endregion

		#region Static data methods

		/// <summary>
		/// Converts a field value to a string, with handling of nulls.
		/// </summary>
		public static string ToString(object value)
		{
			// Only DBNull is mapped to null. A plain null value throws on the ToString call.
			if (value is System.DBNull)
				return null;
			else
				return value.ToString();
		}

		/// <summary>
		/// Converts a field value to a string, with handling of nulls.
		/// </summary>
		public static string ToString(object value, object nullValue)
		{
			// nullValue is converted with ToString, so a non-string default such as 0 comes back
			// as "0".
			if (value is System.DBNull)
			{
				if (nullValue != null)
					return nullValue.ToString();
				else
					return null;
			}
			else
				return value.ToString();
		}

		/// <summary>
		/// Converts a field value to an int, with handling of nulls.
		/// </summary>
		public static int ToInt(object value, int nullValue)
		{
			// This is an unboxing cast, so the stored type must be exactly int. A boxed long or
			// short throws InvalidCastException.
			if (value is System.DBNull)
				return nullValue;
			else
				return (int) value;
		}

		/// <summary>
		/// Converts a field value to an decimal, with handling of nulls.
		/// </summary>
		public static decimal ToDecimal(object value, decimal nullValue)
		{
			// The boxed value must be exactly decimal. A double or int stored in the field throws.
			if (value is System.DBNull)
				return nullValue;
			else
				return (decimal) value;
		}

		/// <summary>
		/// Converts a field value to an double, with handling of nulls.
		/// </summary>
		public static double ToDouble(object value, double nullValue)
		{
			// The boxed value must be exactly double. A float or decimal stored in the field
			// throws.
			if (value is System.DBNull)
				return nullValue;
			else
				return (double) value;
		}

		/// <summary>
		/// Converts a field value to an byte, with handling of nulls.
		/// </summary>
		public static byte ToByte(object value, byte nullValue)
		{
			// The boxed value must be exactly byte, or the unboxing cast throws.
			if (value is System.DBNull)
				return nullValue;
			else
				return (byte) value;
		}

		/// <summary>
		/// Converts a field value to an short, with handling of nulls.
		/// </summary>
		public static short ToShort(object value, short nullValue)
		{
			// The boxed value must be exactly short, or the unboxing cast throws.
			if (value is System.DBNull)
				return nullValue;
			else
				return (short) value;
		}

		/// <summary>
		/// Converts a field value to a DateTime.
		/// </summary>
		public static DateTime ToDateTime(object value)
		{
			// DBNull maps to DateTime.MinValue, which callers can test for as "no date".
			return ToDateTime(value, DateTime.MinValue);
		}

		/// <summary>
		/// Converts a field value to an DateTime.
		/// </summary>
		public static DateTime ToDateTime(object value, DateTime nullValue)
		{
			// The boxed value must be a DateTime. Date strings are not parsed here.
			if (value is System.DBNull)
				return nullValue;
			else
				return (DateTime) value;
		}

		/// <summary>
		/// Converts a field value to a bool.
		/// </summary>
		public static bool ToBool(object value, bool defaultValue)
		{
			// The boxed value must be a bool. Strings such as "true" or bit integers stored as int
			// throw.
			if (value is System.DBNull)
				return defaultValue;
			else
				return (bool) value;
		}

		/// <summary>
		/// Converts a field value to a TimeSpan.
		/// </summary>
		public static TimeSpan ToTime(object value, TimeSpan defaultValue)
		{
			// The value goes through its string form, so both TimeSpan and text like "08:30:00"
			// are accepted. Text that does not parse throws FormatException.
			if (value is System.DBNull)
				return defaultValue;
			else
				return TimeSpan.Parse(value.ToString());
		}

		/// <summary>
		/// Converts a field value to an enum value
		/// </summary>
		public static object ToEnum(object value, Type enumType, object defaultValue)
		{
			// Matches are tried in order: a single character by its char code, then a numeric
			// string, then an exact name, then a name ignoring case. The first hit wins.
			if (value is System.DBNull)
				return defaultValue;
			else
			{
				// Find enum value based on value's string representation.
				string valueString = value.ToString();
				// Check for simple char value.
				if ((valueString.Length == 1) && Enum.IsDefined(enumType, (int) valueString[0]))
					return (int) (char) valueString[0];
				// A numeric string is returned as a boxed int, not as a value of enumType.
				int intValue;
				if (int.TryParse(valueString, out intValue) && Enum.IsDefined(enumType, intValue))
					return intValue;
				else
				{
					// This is an exact, case-sensitive name match. It comes before the
					// case-insensitive scan because it is cheaper.
					if (Enum.IsDefined(enumType, valueString))
						return Enum.Parse(enumType, valueString);
					else
					{
						// Check enum names, case insensitive.
						foreach (string enumName in Enum.GetNames(enumType))
						{
							// A case-insensitive match returns the enum's own casing, so "monday"
							// parses as the defined name.
							if (enumName.Equals(valueString, StringComparison.InvariantCultureIgnoreCase))
								return Enum.Parse(enumType, enumName);
						}
					}
					// Any value that matches no rule returns defaultValue rather than throwing.
					return defaultValue;
				}
			}
		}

		/// <summary>
		/// Checks if a DataTable's content have been changed.
		/// </summary>
		public static bool TableChanged(DataTable table)
		{
			// Added, modified and deleted rows all count as changes, since deleted rows stay in
			// Rows until changes are accepted.
			foreach (DataRow row in table.Rows)
			{
				if (row.RowState != DataRowState.Unchanged)
					return true;
			}
			return false;
		}

		/// <summary>
		/// Checks if some DataRowViews in an array have been changed.
		/// </summary>
		public static bool RowsChanged(DataRowView[] rowViews)
		{
			// An empty array returns false.
			foreach (DataRowView rowView in rowViews)
			{
				if (rowView.Row.RowState != DataRowState.Unchanged)
					return true;
			}
			return false;
		}

		/// <summary>
		/// Merges two DataTables into a destination DataTable. Pass null
		/// for the destination table in order to generate a new one.
		/// 
		/// Merging will update the destination table with the contents of the
		/// source table. Existing rows in the destination table are always overwritten
		/// to let the source table win the merge. Exceptions are thrown if the merge
		/// process may end up in a conflict on an primary key.
		/// The mergning will retain orginal rows, and propigate added and updated rows.
		/// Rows deleted in the source table will not be updated in the destination table.
		/// The destination table will be returned after the merge.
		/// </summary>
		/// <param name="asNewRows">Add source table contents as new rows.</param>
		public static DataTable MergeTables(DataTable destTable, DataTable sourceTable, bool asNewRows)
		{
			// This overload throws on key conflicts that cannot be resolved.
			return MergeTables(destTable, sourceTable, asNewRows, false);
		}

		public static DataTable MergeTables(DataTable destTable, DataTable sourceTable, bool asNewRows, bool ignoreErrors)
		{
			// With no destination, the source table itself is returned, not a copy, and a later
			// change to it affects both. With a null source, the destination is returned
			// untouched.
			if (destTable == null)
				destTable = sourceTable; // Will shortcut also null sourceTable
			else if (sourceTable != null)
				MergeTableRows(destTable, sourceTable, sourceTable.Rows.GetEnumerator(), asNewRows, ignoreErrors);
			return destTable;
		}

		/// <summary>
		/// Callers can pass an enumerator over a subset of rows, so only those rows are merged. The
		/// column schema still comes from sourceTable.
		/// </summary>
		public static DataTable MergeTableRows(DataTable destTable, DataTable sourceTable, IEnumerator sourceRowEnumerator, bool asNewRows, bool ignoreErrors)
		{
			// Always generate a destination table if not passed-in.
			if (destTable == null)
				destTable = sourceTable.Clone();
			// Do we have something to merge to destination table?
			if (sourceTable != null)
			{
				// Always merge rows as new to the destination table?
				if (asNewRows)
				{
					// In this mode, primary keys are never compared, so every source row becomes a
					// new destination row.
					while (sourceRowEnumerator.MoveNext())
					{
						DataRow sourceRow = (DataRow) sourceRowEnumerator.Current;
						// Add all values as new row to destination table.
						DataRow newDestRow = destTable.NewRow();
						// Columns are matched by name, and source columns the destination lacks
						// are ignored. Auto-increment columns are skipped so that the destination
						// assigns its own keys.
						foreach (DataColumn destCol in destTable.Columns)
						{
							// Only update non-autoincrement columns, and copy only when the source table contains the column as well.
							if (!destCol.AutoIncrement && sourceTable.Columns.Contains(destCol.ColumnName))
								newDestRow[destCol] = sourceRow[destCol.ColumnName];
						}
						// Add new row to destination table.
						destTable.Rows.Add(newDestRow);
					}
				}
				else
				{
					// Merge rows should update rows in destination row set
					while (sourceRowEnumerator.MoveNext())
					{
						// This branch needs sourceTable.PrimaryKey to line up with destTable's
						// key, because Find uses the source key values against the destination
						// key.
						DataRow sourceRow = (DataRow) sourceRowEnumerator.Current;
						// Can exist existing row in destination table already with the same primary key values?
						// Find row in destination set using primary key values in souce row.
						object[] primaryKeyVals = getPrimaryKeyValue(sourceTable, sourceRow);
						// Find throws if destTable has no primary key.
						DataRow existingDestRow = destTable.Rows.Find(primaryKeyVals);

						// Is there a conflicting row in destination table?
						if (existingDestRow != null)
						{
							// A clash is resolved only by rekeying a row in Added state, because
							// rows already in the database must keep their keys. Two unchanged or
							// modified rows with the same key are a real conflict.
							bool keyConflict = false;
							// Existing conflicted dest row in destination set.
							if (sourceRow.RowState == DataRowState.Added)
								// Set key values on newly added rows since these are typically not committed for the database yet.
								// The destination rows may still have conflicts with others added row, but this will just overwrite the generated key,
								// so primary keys can be conflicting after merge is finished.
								// The destination still has the option (we are generting new key values in the destination table),
								// while we cannot do the same for unchanged rows (in use in the database)...
								generateNewKey(destTable, sourceRow);
							else if (existingDestRow.RowState == DataRowState.Added)
								// Fix already added dest row...
								generateNewKey(destTable, existingDestRow);
							else
								keyConflict = true;

							// Not possible to import row becuase of primary key conflict?
							if (!keyConflict)
								destTable.ImportRow(sourceRow);
							else if (!ignoreErrors)
								throw new ApplicationException("Impossible to merge datatables (key violation cannot be solved)!");
						}
						else
							destTable.ImportRow(sourceRow);
					}
				}
			}
			// The returned table is the one passed in, or a clone of the source if none was given.
			return destTable;
		}

		/// <summary>
		/// NewRow fills auto-increment columns with the next value and advances the counter. The
		/// temporary row is never added, so it only reserves the number. Key columns that are not
		/// auto-increment get their default value, which is often DBNull.
		/// </summary>
		private static void generateNewKey(DataTable table, DataRow row)
		{
			// Generate new key by creating an empty row in the same table...
			DataRow nextKeyRow = table.NewRow();
			// Copy generated key to existing row.
			foreach (DataColumn col in table.PrimaryKey)
				row[col.ColumnName] = nextKeyRow[col.ColumnName];
		}

		/// <summary>
		/// Values are listed in PrimaryKey order, as DataRowCollection.Find expects. A table with
		/// no key gives an empty array.
		/// </summary>
		private static object[] getPrimaryKeyValue(DataTable table, DataRow row)
		{
			ArrayList keyVals = new ArrayList();
			foreach (DataColumn col in table.PrimaryKey)
				keyVals.Add(row[col]);
			return keyVals.ToArray();
		}

		/// <summary>
		/// Converts a sorted and filtered DataView to a standalone DataTable.
		/// </summary>
		public static void ViewToTable(DataView dataView, DataTable outputTable)
		{
			// ToTable takes the view's sort, filter and row state. The rows are then appended as
			// new rows, so auto-increment keys in outputTable are assigned fresh.
			DataTable outputViewTable = dataView.ToTable();
			MergeTables(outputTable, outputViewTable, true);
		}

		/// <summary>
		/// Converts an TextBox value to a DBNull value.
		/// </summary>
		public static object ToData(TextBox textBox)
		{
			// Empty text becomes DBNull, so a cleared box stores NULL and not an empty string.
			return ToData(textBox.TextLength > 0, textBox.Text);
		}

		/// <summary>
		/// Converts a value and a condition to DBNull value if condition is false.
		/// </summary>
		public static object ToData(bool condition, object data)
		{
			if (!condition)
				return DBNull.Value;
			else
				return data;
		}

		#endregion

		#region Static table update/merge help methods

		/// <summary>
		/// Updates a DataTable safely by temporarily disabling the primary key...
		/// </summary>
		public static void UpdateSafely(SqlDataAdapter dataAdapter, DataTable tableToUpdate)
		{
			// This operation is allowed to fail with a DBConcurrencyException from the data adapter.
			// The raised problem must be handled later and a new update attempt can be made.
			DataColumn[] primaryKey = tableToUpdate.PrimaryKey;
			// Removing the key drops its uniqueness constraint. While the adapter writes back
			// database-generated IDs, two rows can briefly share a key without raising
			// ConstraintException.
			tableToUpdate.PrimaryKey = null;
			try
			{
				dataAdapter.Update(tableToUpdate);
			}
			finally
			{
				// The key is restored even if Update throws, for example with
				// DBConcurrencyException. Restoring it throws again if duplicate keys are still
				// present.
				tableToUpdate.PrimaryKey = primaryKey;
			}
		}

		/// <summary>
		/// Helper method to update rows as added by set state to added.
		/// </summary>
		public static void MarkAllRowsAsAdded(DataTable table)
		{
			// SetAdded only works on Unchanged rows. A Modified row in the table makes it throw
			// InvalidOperationException, and the Added check keeps new rows from being touched.
			foreach (DataRow row in table.Rows)
			{
				if (row.RowState != DataRowState.Added)
					row.SetAdded();
			}
		}

		/// <summary>
		/// Replaces the IDs in a table by a lookup on the newRow table.
		/// The lookup is made using the subtable original id values, looking up a new value to
		/// assign to the field in the updated table.
		/// The new row table maps the new row (value) stored under the old row's id value (key).
		/// Both id fields are assumed to have the same idFieldName.
		/// 
		/// Example: The current source table contains idFieldName field values 1-2-3-4-5, while
		/// the updated table (from another source) contains the same field values 1-2-3-5(rowID 4 deleted)
		/// + 6-7 (new added rows) and where row 6 first added some rows.
		/// 1) The new row table contains the entries: (1, 1) (2, 2) (3, 3) (6, 5) (7, 7) => oldId = newId.
		/// 2) The source table is updated by the replace method with row: (1, 1) (2, 2) (3, 3) (5, 6) (7, 7) 
		/// REM: Source tables added rows (like 6,7) are marked as updated (to be setup as 1, 6, 7 ids).
		/// 
		/// The idFieldName fields are assumed to have the same field name.
		/// </summary>
		public static void ReplaceIDs(DataTable table, Hashtable newRowTable, string idFieldName)
		{
			// This overload is for when the lookup rows store the new ID under the same column
			// name as this table.
			ReplaceIDs(table, newRowTable, idFieldName, idFieldName);
		}

		/// <summary>
		/// Replaces the IDs in a table by a lookup on the newRow table.
		/// The lookup is made using the subtable original id values, looking up a new value to
		/// assign to the field in the updated table.
		/// The new row table maps the new row (value) stored under the old row's id value (key).
		/// 
		/// Example: The current source table contains idFieldName field values 1-2-3-4-5, while
		/// the updated table (from another source) contains the same field values 1-2-3-5(rowID 4 deleted)
		/// + 6-7 (new added rows) and where row 6 first added some rows.
		/// 1) The new row table contains the entries: (1, 1) (2, 2) (3, 3) (6, 5) (7, 7) => oldId = newId.
		/// 2) The source table is updated by the replace method with row: (1, 1) (2, 2) (3, 3) (5, 6) (7, 7) 
		/// REM: Source tables added rows (like 6,7) are marked as updated (to be setup as 1, 6, 7 ids).
		/// </summary>
		public static void ReplaceIDs(DataTable table, Hashtable newRowTable, string idFieldName, string newRowTableIDFieldName)
		{
			// A null or empty map leaves the table untouched.
			if ((newRowTable != null) && (newRowTable.Count > 0))
			{
				foreach (DataRow row in table.Rows)
				{
					// Skip deleted rows
					if (row.RowState != DataRowState.Deleted)
					{
						// The ID column must hold a non-null int, or the cast throws.
						int rowOrgID = (int) row[idFieldName];
						// The Hashtable keys must be boxed ints for ContainsKey to match. Boxed
						// long keys never match.
						if (newRowTable.ContainsKey(rowOrgID))
						{
							// For example, a map entry of 6 to a row whose ID is now 42 turns 6
							// into 42 here.
							DataRow newRow = (DataRow) newRowTable[rowOrgID];
							int newRowID = (int) newRow[newRowTableIDFieldName];
							// Must compare to exclude unchanged row...
							if (rowOrgID != newRowID)
								row[idFieldName] = newRowID;
						}
					}
				}
			}
		}

		/// <summary>
		/// Replaces the IDs in a table by a lookup on the newRow table.
		/// The lookup is made using the subtable original id values, looking up a new value to
		/// assign to the field in the updated table.
		/// The new row table maps the new row (value) stored under the old row's id value (key).
		/// 
		/// Example: The current source table contains idFieldName field values 1-2-3-4-5, while
		/// the updated table (from another source) contains the same field values 1-2-3-5(rowID 4 deleted)
		/// + 6-7 (new added rows) and where row 6 first added some rows.
		/// 1) The new row table contains the entries: (1, 1) (2, 2) (3, 3) (6, 5) (7, 7) => oldId = newId.
		/// 2) The source table is updated by the replace method with row: (1, 1) (2, 2) (3, 3) (5, 6) (7, 7) 
		/// REM: Source tables added rows (like 6,7) are marked as updated (to be setup as 1, 6, 7 ids).
		/// REM: This version is safe because the table primary key constraint is disabled before updating...
		/// </summary>
		public static void ReplaceIDsSafely(DataTable table, Hashtable newRowTable, string idFieldName)
		{
			// The key constraint is only dropped when there is something to replace.
			if ((newRowTable != null) && (newRowTable.Count > 0))
			{
				DataColumn[] primaryKey = table.PrimaryKey;
				// Renumbering in place can briefly create duplicates. For example, with IDs 5 and
				// 6 and a map of 5 to 6 and 6 to 7, the first row becomes 6 while the second is
				// still 6.
				table.PrimaryKey = null;
				try
				{
					ReplaceIDs(table, newRowTable, idFieldName);
				}
				finally
				{
					// The key is restored even if ReplaceIDs throws. Restoring it fails if
					// duplicate IDs remain.
					table.PrimaryKey = primaryKey;
				}
			}
		}

		/// <summary>
		/// Gets three tables with DataRows grouped by the current stete in the tabels.
		/// The three tables are addedRows, updatedRows and deletedRows.
		/// </summary>
		public static void GetChangedRowTables(DataTable table, string idColumnName, out Hashtable addedRows, out Hashtable updatedRows, out Hashtable deletedRows)
		{
			// Each output stays null, not empty, when no row has that state, so callers must check
			// for null.
			addedRows = null;
			updatedRows = null;
			deletedRows = null;
			foreach (DataRow row in table.Rows)
			{
				if (row.RowState == DataRowState.Added)
				{
					if (addedRows == null)
						addedRows = new Hashtable();
					// Hashtable.Add throws ArgumentException if two rows in the same state share
					// an ID.
					addedRows.Add(row[idColumnName], row);
				}
				else if (row.RowState == DataRowState.Modified)
				{
					if (updatedRows == null)
						updatedRows = new Hashtable();
					updatedRows.Add(row[idColumnName], row);
				}
				else if (row.RowState == DataRowState.Deleted)
				{
					if (deletedRows == null)
						deletedRows = new Hashtable();
					// The current value of a deleted row cannot be read, so its key is taken from
					// the original version.
					deletedRows.Add(row[idColumnName, DataRowVersion.Original], row);
				}
			}
		}

		/// <summary>
		/// Gets a table with the added, updated and deleted DataRows of a table.
		/// </summary>
		public static void GetChangedRowTable(DataTable table, string idColumnName, out Hashtable changedRows)
		{
			// changedRows stays null when the table has no pending changes.
			changedRows = null;
			foreach (DataRow row in table.Rows)
			{
				if (row.RowState == DataRowState.Added || row.RowState == DataRowState.Modified)
				{
					if (changedRows == null)
						changedRows = new Hashtable();
					// A repeated ID keeps only the first row, so duplicates are skipped instead of
					// throwing as they do in GetChangedRowTables.
					object rowID = row[idColumnName];
					if (!changedRows.ContainsKey(rowID))
						changedRows.Add(row[idColumnName], row);
				}
				else if (row.RowState == DataRowState.Deleted)
				{
					if (changedRows == null)
						changedRows = new Hashtable();
					object rowID = row[idColumnName, DataRowVersion.Original];
					if (!changedRows.ContainsKey(rowID))
						changedRows.Add(rowID, row);
				}
			}
		}

		/// <summary>
		/// Sets the new state of the table's rows using the provided addedRows table list,
		/// the updatedRows table list and the deletedRows table list.
		/// </summary>
		public static void UpdateChangedRowsFromSubTable(DataTable table, DataTable subTable, string idColumnName, Hashtable addedRows, ref Hashtable updatedRows, Hashtable deletedRows)
		{
			foreach (DataRow subTableRow in subTable.Rows)
			{
				// Only subtable rows with a pending change are considered. Unchanged child rows
				// never mark a parent.
				if (subTableRow.RowState == DataRowState.Added || subTableRow.RowState == DataRowState.Modified || subTableRow.RowState == DataRowState.Deleted)
				{
					// Deleted rows only expose the original version, so their ID is read from
					// there.
					object rowID = subTableRow.RowState == DataRowState.Deleted ? 
						subTableRow[idColumnName, DataRowVersion.Original] : 
						subTableRow[idColumnName];
					// A parent that is already added, updated or deleted keeps that state. Only
					// parents with no change of their own are added to updatedRows.
					if (addedRows == null || !addedRows.ContainsKey(rowID))
					{
						if (updatedRows == null || !updatedRows.ContainsKey(rowID))
						{
							// A parent that is added to updatedRows is found again by this check,
							// so several changed child rows still cause a single Add.
							if (deletedRows == null || !deletedRows.ContainsKey(rowID))
							{
								// Get corresponding row in input table (exists already...)
								DataRow tableRow = table.Rows.Find(rowID);
								// Since the subTableRow is not found in the input row set the table row is marked as updated.
								if (updatedRows == null)
									updatedRows = new Hashtable();
								// Find needs a primary key on table. If no parent row matches,
								// null is stored under that ID.
								updatedRows.Add(rowID, tableRow);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Gets comma-separated ids.
		/// </summary>
		public static string GetCommaSepString(IList<int> idList)
		{
			// A null list gives null and an empty list gives an empty string. For example, [3, 7,
			// 12] gives "3,7,12".
			if (idList != null)
			{
				StringBuilder commaSepString = new StringBuilder();
				foreach (int id in idList)
				{
					if (commaSepString.Length > 0)
						commaSepString.AppendFormat(",{0}", id.ToString());
					else
						commaSepString.Append(id.ToString());
				}
				return commaSepString.ToString();
			}
			else
				return null;
		}

		#endregion

		#region Static Xml methods

		/// <summary>
		/// A missing attribute leaves the column at its current value, which is usually DBNull or a
		/// default. The date must be exactly yyyy-MM-dd, or ParseExact throws.
		/// </summary>
		public static void ReadXmlDate(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = DateTime.ParseExact(node.Attributes[fieldName].Value, "yyyy-MM-dd", System.Globalization.DateTimeFormatInfo.InvariantInfo);
		}

		/// <summary>
		/// An attribute that is present but empty is stored as an empty string, not DBNull.
		/// </summary>
		public static void ReadXmlString(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = node.Attributes[fieldName].Value;
		}
		
		/// <summary>
		/// bool.Parse accepts "True" and "False" in any casing, which is the form WriteXmlBool
		/// produces.
		/// </summary>
		public static void ReadXmlBool(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = bool.Parse(node.Attributes[fieldName].Value);
		}
		
		/// <summary>
		/// Invariant culture keeps the number format matching what the WriteXml methods produce,
		/// whatever the machine's locale.
		/// </summary>
		public static void ReadXmlInt(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = int.Parse(node.Attributes[fieldName].Value, System.Globalization.NumberFormatInfo.InvariantInfo);
		}

		public static void ReadXmlShort(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = short.Parse(node.Attributes[fieldName].Value, System.Globalization.NumberFormatInfo.InvariantInfo);
		}

		public static void ReadXmlDouble(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = double.Parse(node.Attributes[fieldName].Value, System.Globalization.NumberFormatInfo.InvariantInfo);
		}

		public static void ReadXmlByte(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = byte.Parse(node.Attributes[fieldName].Value, System.Globalization.NumberFormatInfo.InvariantInfo);
		}

		public static void ReadXmlDecimal(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
				row[fieldName] = decimal.Parse(node.Attributes[fieldName].Value, System.Globalization.NumberFormatInfo.InvariantInfo);
		}

		/// <summary>
		/// The value is read as decimal bytes separated by commas, for example "255,0,17". Empty
		/// entries are dropped, so an empty attribute gives a zero-length array.
		/// </summary>
		public static void ReadXmlByteArr(XmlNode node, string fieldName, ref DataRow row)
		{
			if (node.Attributes[fieldName] != null)
			{
				string byteArrStr = node.Attributes[fieldName].Value;
				string[] byteParts = byteArrStr.Split(new char[]{','}, StringSplitOptions.RemoveEmptyEntries);
				byte[] value = new byte[byteParts.Length];
				for (int index = 0; index < byteParts.Length; index++)
				{
					value[index] = byte.Parse(byteParts[index], System.Globalization.NumberFormatInfo.InvariantInfo);
				}
				row[fieldName] = value;
			}
		}

		/// <summary>
		/// A DBNull value writes no attribute at all, so reading the XML back leaves that column
		/// untouched.
		/// </summary>
		public static void WriteXmlString(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, (string) row[fieldName]);
		}

		/// <summary>
		/// The time of day is dropped, which matches the yyyy-MM-dd format that ReadXmlDate
		/// expects.
		/// </summary>
		public static void WriteXmlDate(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, ((DateTime) row[fieldName]).ToString("yyyy-MM-dd", System.Globalization.DateTimeFormatInfo.InvariantInfo));
		}

		public static void WriteXmlBool(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			// bool.ToString writes "True" or "False", which bool.Parse reads back.
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, ((bool) row[fieldName]).ToString());
		}

		public static void WriteXmlInt(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, ((int) row[fieldName]).ToString(System.Globalization.NumberFormatInfo.InvariantInfo));
		}

		public static void WriteXmlShort(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, ((short) row[fieldName]).ToString(System.Globalization.NumberFormatInfo.InvariantInfo));
		}

		public static void WriteXmlDouble(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, ((double) row[fieldName]).ToString(System.Globalization.NumberFormatInfo.InvariantInfo));
		}

		public static void WriteXmlByte(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, ((byte) row[fieldName]).ToString(System.Globalization.NumberFormatInfo.InvariantInfo));
		}

		public static void WriteXmlDecimal(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
				xmlWriter.WriteAttributeString(fieldName, ((decimal) row[fieldName]).ToString(System.Globalization.NumberFormatInfo.InvariantInfo));
		}

		/// <summary>
		/// The bytes are written as comma-separated decimals so that ReadXmlByteArr can split and
		/// parse them, for example {255, 0, 17} becomes "255,0,17".
		/// </summary>
		public static void WriteXmlByteArr(DataRow row, string fieldName, ref XmlWriter xmlWriter)
		{
			if (row[fieldName] != DBNull.Value)
			{
				StringBuilder byteArrStr = new StringBuilder();
				byte[] value = (byte[]) row[fieldName];
				foreach (byte singlByteValue in value)
				{
					if (byteArrStr.Length > 0)
						byteArrStr.Append(",");
					byteArrStr.Append(singlByteValue.ToString(System.Globalization.NumberFormatInfo.InvariantInfo));
				}
				xmlWriter.WriteAttributeString(fieldName, byteArrStr.ToString());
			}
		}

		/// <summary>
		/// For example, RULE_SET_EDITIONS gives the element name RULE_SET_EDITIONS_ITEM.
		/// </summary>
		public static string GetItemName(string tableName)
		{
			return string.Format("{0}_ITEM", tableName);
		}

		private static char[] forbiddenXMLTagChars = null;

		public static bool IsValidXMLTag(string xmlTagText)
		{
			bool validXMLTag = true;
			// The set of characters is built once, on first use, and then reused.
			if (forbiddenXMLTagChars == null)
				forbiddenXMLTagChars = new char[] {'!', '"', '#', '$', '%', '&', '\'', '(', ')', '*', '+', ',', '/', ';', '<', '=', '>', '?', '@', '[', '\\', ']', '^', '`', '{', '|', '}', '~', ' '};
			// This is a partial check. Characters outside this list, and names starting with
			// "xml", are not rejected.
			if (xmlTagText.IndexOfAny(forbiddenXMLTagChars) >= 0)
				validXMLTag = false;
			else if (xmlTagText.StartsWith("-") || xmlTagText.StartsWith("."))
				validXMLTag = false;
			else
			{
				// Only a leading digit is rejected. The first character is parsed alone, so "1abc"
				// fails. An empty string throws on Substring.
				int intTest;
				// Disallow tags starting with an integer...
				if (int.TryParse(xmlTagText.Substring(0, 1), out intTest))
					validXMLTag = false;
			}
			return validXMLTag;
		}

		#endregion

	}
}
