/*
 * Keeps time registrations as rows of employee, department, code and timestamp, and turns them
 * into per-day time strings. GetRegRows selects one employee's rows in one department for a
 * calendar day, and GetRegRecords wraps them as RegRecord values. GetRegisteredValue passes a
 * day's records, together with those of the day before and after, to RegRecord.BuildRegTimeString.
 * UpdateChanges replaces a day's rows, and FindChangedEmployeeIDs collects the employees touched
 * by pending changes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class Registrations : DataTable
	{
		// TABLE
		public const string TABLE_NAME = "REGISTRATIONS";

		// COLUMNS
		public const string REG_ID_FIELD = "REG_ID";
		public const string EMPLOYEE_ID_FIELD = "EMPLOYEE_ID";
		public const string DEP_ID_FIELD = "DEP_ID";
		public const string CODE_FIELD = "CODE";
		public const string TIME_FIELD = "TIME";
		public const string REG_TIME_FIELD = "REG_TIME";
		public const string FROM_WEB_FIELD = "FROM_WEB";
		public const string REG_BY_FIELD = "REG_BY";


		public Registrations()
		{
			buildTable();
		}

		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			DataColumn idColumn = this.Columns.Add(REG_ID_FIELD, typeof(Int32));
			idColumn.AllowDBNull = false;
			idColumn.AutoIncrement = true;
			idColumn.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { idColumn };

			this.Columns.Add(EMPLOYEE_ID_FIELD, typeof(Int32)).AllowDBNull = false;
			this.Columns.Add(DEP_ID_FIELD, typeof(Int32));
			this.Columns.Add(CODE_FIELD, typeof(string)).AllowDBNull = false;
			this.Columns.Add(TIME_FIELD, typeof(DateTime)).AllowDBNull = false;
			this.Columns.Add(REG_TIME_FIELD, typeof(DateTime));
			this.Columns.Add(FROM_WEB_FIELD, typeof(bool));
			this.Columns.Add(REG_BY_FIELD, typeof(string));
		}


		public DataRow[] GetRegRows(int employeeID, int depID, DateTime date)
		{
			// Selects the half-open range from midnight of date up to the next midnight. For a
			// date at 14:30, the filter keeps TIME values on that day from 00:00 onward and drops
			// the next day's 00:00.
			string filter = string.Format(
				"{0} = {1} AND {2} = {3} AND {4} >= '{5}' AND {4} < '{6}'",
				EMPLOYEE_ID_FIELD, employeeID,
				DEP_ID_FIELD, depID,
				TIME_FIELD, date.Date.ToString("yyyy-MM-dd"),
				date.AddDays(1).Date.ToString("yyyy-MM-dd"));

			return this.Select(filter);
		}


		public IList<RegRecord> GetRegRecords(int employeeID, int depID, DateTime date)
		{
            IList<RegRecord> registered = new List<RegRecord>();

            DataRow[] regRows = this.GetRegRows(employeeID, depID, date);
			foreach (DataRow row in regRows)
				registered.Add(new RegRecord(row));

			return registered;
		}


		/// <summary>
		/// With no rows for the day, this returns null and sets wrongRegistrations to false.
		/// Otherwise the neighbouring days' records let BuildRegTimeString settle a day that starts
		/// with an OUT or ends with an IN.
		/// </summary>
		public string GetRegisteredValue(int employeeID, int depID, DateTime date, string planString, out bool wrongRegistrations)
		{
            IList<RegRecord> regs = this.GetRegRecords(employeeID, depID, date);
			if (regs.Count > 0)
			{
				string timeString;
				IList<RegRecord> regsYesterday = this.GetRegRecords(employeeID, depID, date.AddDays(-1));
				IList<RegRecord> regsTomorrow = this.GetRegRecords(employeeID, depID, date.AddDays(1));
				wrongRegistrations = !RegRecord.BuildRegTimeString(regs, regsYesterday, regsTomorrow, planString, out timeString);
				return timeString;
			}
			else
			{
				wrongRegistrations = false;
				return null;
			}
		}


		public void UpdateChanges(int employeeID, int departmentID, DateTime date, IList<RegRecord> regRecords)
		{
			// delete all registrations for the employee on the specified date
			DataRow[] regRows = this.GetRegRows(employeeID, departmentID, date);
			// Delete removes rows still in the Added state at once and marks the others Deleted,
			// so FindChangedEmployeeIDs still sees them until changes are accepted.
			foreach (DataRow row in regRows)
				row.Delete();

			// create new registrations for the employee on the specified date
			foreach (RegRecord regRecord in regRecords)
				addRegRecordRow(employeeID, departmentID, date, regRecord);
		}


		private void addRegRecordRow(int employeeID, int departmentID, DateTime date, RegRecord regRecord)
		{
			DataRow regRow = this.NewRow();
			regRow[EMPLOYEE_ID_FIELD] = employeeID;
			regRow[DEP_ID_FIELD] = departmentID;
			// Only the record's time of day is kept, placed on the given date: a record at 08:15
			// for a date at 14:30 is stored as that date at 08:15.
			regRow[TIME_FIELD] = date.Date.Add(regRecord.Time);
			regRow[REG_TIME_FIELD] = regRecord.RegTime;
			// The code is stored as the enum name, which RegRecord's row constructor converts
			// back.
			regRow[CODE_FIELD] = regRecord.Code.ToString();
			// FROM_WEB stays DBNull unless the record is flagged as coming from the web.
			if (regRecord.FromWeb)
				regRow[FROM_WEB_FIELD] = true;
			regRow[REG_BY_FIELD] = regRecord.RegisteredBy;
			this.Rows.Add(regRow);
		}


		public void AddNewRow(int employeeID, int departmentID, DateTime time, RegCodes regCode)
		{
			AddNewRow(employeeID, departmentID, time, regCode, false);
		}


		public void AddNewRow(int employeeID, int departmentID, DateTime time, RegCodes regCode, bool fromWeb)
		{
			DataRow regRow = this.NewRow();
			regRow[EMPLOYEE_ID_FIELD] = employeeID;
			regRow[DEP_ID_FIELD] = departmentID;
			regRow[TIME_FIELD] = time;
			regRow[REG_TIME_FIELD] = time;
			regRow[CODE_FIELD] = regCode.ToString();
			if (fromWeb)
				regRow[FROM_WEB_FIELD] = fromWeb;
			this.Rows.Add(regRow);
		}


		/// <summary>
		/// Finds the IDs of the employees that have been affected by changes in registrations.
		/// </summary>
		/// <param name="employeeIDs">A dictionary of employee IDs as keys.</param>
		public void FindChangedEmployeeIDs(ref IDictionary<int, Object> employeeIDs)
		{
			DataTable changes = this.GetChanges();
			// GetChanges returns null when nothing is pending, which leaves the dictionary
			// untouched.
			if (changes != null)
			{
				int id;
				foreach (DataRow row in changes.Rows)
				{
					// A deleted row's current version cannot be read, so its employee ID is taken
					// from the Original version.
					if (row.RowState == DataRowState.Deleted)
						id = (int)row[EMPLOYEE_ID_FIELD, DataRowVersion.Original];
					else
						id = (int)row[EMPLOYEE_ID_FIELD];

					// The dictionary serves as a set: each employee ID is added once with a null
					// value, and IDs already present are left alone.
					if (!employeeIDs.ContainsKey(id))
						employeeIDs.Add(id, null);
				}
			}
		}
	}
}
