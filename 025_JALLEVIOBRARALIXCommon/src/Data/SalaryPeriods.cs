/*
 * Stores salary periods grouped into sets by SET_ID, each with a name and an inclusive date range,
 * and derives display texts from them in culture-formatted and fixed yyyy-MM-dd variants. It works
 * together with SalaryPeriodTypes: deleting a set also deletes each period's typed ranges, and
 * lock information is built by walking those ranges in date order. Newly added rows can be
 * collected by their temporary IDs, set IDs can be remapped through DataHelper, and rows can be
 * written to or read from XML.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlTypes;
using System.ComponentModel;
using System.Xml;


namespace JALLEVIO.BRARALIX.Common.Data
{
	[DesignerCategory("Code")]
	public class SalaryPeriods : DataTable
	{
		public const string TABLE_NAME = "SALARY_PERIODS";

		public const string PERIOD_ID_FIELD = "PERIOD_ID";
		public const string SET_ID_FIELD = "SET_ID";
		public const string NAME_FIELD = "NAME";
		public const string FULL_NAME_FIELD = "FULL_NAME";
		public const string FULL_NAME_INT_FIELD = "FULL_NAME_INT";
		public const string START_DATE_FIELD = "START_DATE";
		public const string END_DATE_FIELD = "END_DATE";
		#region	constructor
		public SalaryPeriods()
		{
			buildTable();
		}
		#endregion


		#region	private methods
		/// <summary>
		/// builds table structure.
		/// </summary>
		private void buildTable()
		{
			this.TableName = TABLE_NAME;

			// PERIOD_ID auto-increments from 1, so newly added rows get temporary local IDs that
			// GetNewRowTable later reports.
			DataColumn col = this.Columns.Add(PERIOD_ID_FIELD, typeof(int));
			col.AllowDBNull = false;
			col.AutoIncrement = true;
			col.AutoIncrementSeed = 1;
			this.PrimaryKey = new DataColumn[] { col };
			this.Columns.Add(SET_ID_FIELD, typeof(int)).AllowDBNull = false;	
			this.Columns.Add(NAME_FIELD, typeof(string)).AllowDBNull = false;	
			this.Columns.Add(START_DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
			this.Columns.Add(END_DATE_FIELD, typeof(DateTime)).AllowDBNull = false;
			// FULL_NAME and FULL_NAME_INT allow nulls because UpdateFullName fills them after the
			// rows exist.
			this.Columns.Add(FULL_NAME_FIELD, typeof(string));
			this.Columns.Add(FULL_NAME_INT_FIELD, typeof(string));
		}
		#endregion


		#region	methods
		public static string GetDescription(DataRow salaryPeriod)
		{
			return GetDescription((string)salaryPeriod[NAME_FIELD], (DateTime)salaryPeriod[START_DATE_FIELD], (DateTime)salaryPeriod[END_DATE_FIELD]);
		}
		public static string GetDescriptionInt(DataRow salaryPeriod)
		{
			return GetDescriptionInt((string)salaryPeriod[NAME_FIELD], (DateTime)salaryPeriod[START_DATE_FIELD], (DateTime)salaryPeriod[END_DATE_FIELD]);
		}
		public static string GetDescription(string name, DateTime startDate, DateTime endDate)
		{
			// Produces "<end year> <name> (<start> ... <end>)", so a period that crosses a year
			// boundary is named after the year it ends in.
			return string.Format("{0} ({1})", GetPeriodName(name, endDate), GetPeriodText(startDate, endDate));
		}
		public static string GetDescriptionInt(string name, DateTime startDate, DateTime endDate)
		{
			return string.Format("{0} ({1})", GetPeriodName(name, endDate), GetPeriodTextInt(startDate, endDate));
		}
		public static string GetPeriodName(DataRow salaryPeriod)
		{
			return GetPeriodName((string)salaryPeriod[NAME_FIELD], (DateTime)salaryPeriod[END_DATE_FIELD]);
		}
		public static string GetPeriodName(string name, DateTime endDate)
		{
			return string.Format("{0} {1}", endDate.Year, name);
		}
		public static string GetPeriodText(DataRow salaryPeriod)
		{
			return GetPeriodText((DateTime)salaryPeriod[START_DATE_FIELD], (DateTime)salaryPeriod[END_DATE_FIELD]);
		}
		public static string GetPeriodText(DateTime startDate, DateTime endDate)
		{
			return string.Format("{0} ... {1}", startDate.ToShortDateString(), endDate.ToShortDateString());
		}

		public static string GetPeriodTextInt(DateTime startDate, DateTime endDate)
		{
			// Uses a fixed year-month-day pattern instead of the current culture's short date, so
			// FULL_NAME_INT reads the same on every machine.
			return string.Format("{0} ... {1}", startDate.ToString("yyyy-MM-dd"), endDate.ToString("yyyy-MM-dd")); 
		}

		public static string GetShortDesc(string name, DateTime endDate)
		{
			// Pairs the name with the month of the end date, using CommonFunctions.GetMonthName
			// with its second argument set to true.
			return string.Format("{0} - {1}", name, CommonFunctions.GetMonthName(endDate.Month, true));
		}
		public static string GetShortDesc(DataRow salaryPeriod)
		{
			return GetShortDesc((string)salaryPeriod[NAME_FIELD], (DateTime)salaryPeriod[END_DATE_FIELD]);
		}

		/// <summary>
		/// Maps the PERIOD_ID of each row added since the last AcceptChanges to that row. It must
		/// run before UpdateFullName or any other AcceptChanges, because afterwards no rows are in
		/// the Added state and the table comes back empty.
		/// </summary>
		public Hashtable GetNewRowTable()
		{
			Hashtable salaryPeriodTable = new Hashtable();
			// A null filter and null sort with DataViewRowState.Added select only the newly added
			// rows; the unique primary key keeps Hashtable.Add from meeting a duplicate.
			DataRow[] rows = this.Select(null, null, DataViewRowState.Added);
			foreach (DataRow row in rows)
			{
				int periodID = (int)row[PERIOD_ID_FIELD];
				salaryPeriodTable.Add(periodID, row);
			}

			return salaryPeriodTable;
		}

		public static bool Overlaps(DataRow salaryPeriodRow, DatePeriod period)
		{
			DateTime startDate = (DateTime)salaryPeriodRow[START_DATE_FIELD];
			DateTime endDate = (DateTime)salaryPeriodRow[END_DATE_FIELD];
			// Inclusive bounds: a period ending on the same day another starts counts as
			// overlapping.
			return (startDate <= period.EndDate) && (endDate >= period.StartDate);
		}

		/// <summary>
		/// Recomputes both full-name columns for every row, including rows whose names are already
		/// set.
		/// </summary>
		public void UpdateFullName()
		{
			foreach (DataRow salPeriodRow in this.Rows)
			{
				salPeriodRow[FULL_NAME_FIELD] = GetDescription(salPeriodRow);
				salPeriodRow[FULL_NAME_INT_FIELD] = GetDescriptionInt(salPeriodRow);
			}
			// Commits all pending changes, not only the name updates, so afterwards added,
			// modified and deleted rows all lose their pending state.
			this.AcceptChanges();
		}

		/// <summary>
		/// The view applies the filter and sort live, so later changes to the table show up in it
		/// without rebuilding.
		/// </summary>
		public DataView GetSortedView(int setID)
		{
			return (new DataView(this)
			{
				RowFilter = string.Format("{0} = {1}", SET_ID_FIELD, setID),
				Sort = START_DATE_FIELD
			});
		}
		public DataView GetSortedView()
		{
			return (new DataView(this)
			{
				Sort = START_DATE_FIELD
			});
		}
		public void UpdateSalaryPeriodSetIDs(Hashtable newSalaryPeriodSetTable)
		{
			DataHelper.ReplaceIDs(this, newSalaryPeriodSetTable, SET_ID_FIELD);
		}

		/// <summary>
		/// Deletes every period of the set, and for each one also its typed ranges in periodTypes.
		/// </summary>
		public	void DeleteSet(int setID, SalaryPeriodTypes periodTypes)
		{
			DataRow[] salPeriods = this.Select(string.Format("{0} = {1}", SET_ID_FIELD, setID));
			foreach (DataRow salPeriod in salPeriods)
			{
				// The ID is read before Delete because a deleted or detached row no longer gives
				// access to its current values.
				int periodID = (int)salPeriod[PERIOD_ID_FIELD];
				salPeriod.Delete();
				periodTypes.DeletePeriod(periodID);
			}
		}

		public static DatePeriod GetDatePeriod(DataRow periodRow)
		{
			return new DatePeriod((DateTime)periodRow[START_DATE_FIELD], (DateTime)periodRow[END_DATE_FIELD]);
		}

		/// <summary>
		/// Returns LockPlan as soon as any range of the period has type Plan; otherwise, including
		/// when the period has no ranges, it returns LockAll.
		/// </summary>
		public static LockTypes GetLockType(int periodID, SalaryPeriodTypes salaryPeriodTypes)
		{
			DataRow[] typeRows = salaryPeriodTypes.GetPeriodRows(periodID);
			bool planLock = false;
			foreach (DataRow typeRow in typeRows)
			{
				SalaryPeriodTypeDefs typeDef = SalaryPeriodTypes.GetTypeDef(typeRow);
				if (typeDef == SalaryPeriodTypeDefs.Plan)
				{
					planLock = true;
					break;
				}
			}

			if (planLock)
			{
				return LockTypes.LockPlan;
			}
			else
			{
				return LockTypes.LockAll;
			}
		}

		/// <summary>
		/// Splits the period into consecutive lock records covering it from start to end. Plan
		/// ranges give LockPlan, and other ranges and uncovered gaps give LockAll. Neighbouring
		/// records with the same lock type are merged. For example, with a period from day 1 to day
		/// 31 and Plan ranges from day 5 to day 10 and from day 11 to day 15, the result is 1–4
		/// LockAll, 5–15 LockPlan and 16–31 LockAll.
		/// </summary>
		public static IList<LockedPeriodRecord> GetLockPeriodTypes(DataRow periodRow, SalaryPeriodTypes salaryPeriodTypes)
		{
			IList<LockedPeriodRecord> lockedPeriods = new List<LockedPeriodRecord>();

			int periodID = (int)periodRow[PERIOD_ID_FIELD];
			DateTime startDate = (DateTime)periodRow[START_DATE_FIELD];
			DateTime endDate = (DateTime)periodRow[END_DATE_FIELD];
			DataRow[] typeRows = salaryPeriodTypes.GetPeriodRows(periodID);
			LockedPeriodRecord lastLockedPeriod = null;
			// Starting one day before the period means a range that begins on the period's first
			// day leaves no leading gap.
			DateTime prevEndDate = startDate.AddDays(-1);
			foreach (DataRow typeRow in typeRows)
			{
				DateTime typeStartDate = (DateTime)typeRow[SalaryPeriodTypes.START_DATE_FIELD];
				DateTime typeEndDate = (DateTime)typeRow[SalaryPeriodTypes.END_DATE_FIELD];
				SalaryPeriodTypeDefs typeDef = SalaryPeriodTypes.GetTypeDef(typeRow);
				// The ranges come sorted by start date, so a start later than the day after the
				// previous end marks a gap that is filled as LockAll.
				if (typeStartDate > prevEndDate.AddDays(1))
				{
					addLockPeriodRecord(prevEndDate.AddDays(1), typeStartDate.AddDays(-1), LockTypes.LockAll, ref lastLockedPeriod, ref lockedPeriods);
				}
				if (typeDef == SalaryPeriodTypeDefs.Plan)
				{
					addLockPeriodRecord(typeStartDate, typeEndDate, LockTypes.LockPlan, ref lastLockedPeriod, ref lockedPeriods);
				}
				else
				{
					addLockPeriodRecord(typeStartDate, typeEndDate, LockTypes.LockAll, ref lastLockedPeriod, ref lockedPeriods);
				}
				prevEndDate = typeEndDate;
			}

			// Covers any tail after the last range, or the whole period as LockAll when it has no
			// ranges.
			if (prevEndDate < endDate)
			{
				addLockPeriodRecord(prevEndDate.AddDays(1), endDate, LockTypes.LockAll, ref lastLockedPeriod, ref lockedPeriods);
			}

			return lockedPeriods;
		}

		/// <summary>
		/// lockedPeriodRecord holds the most recently added record. When the new lock type matches
		/// it, that record's end date is moved forward instead of adding a record, so a sequence of
		/// same-type pieces becomes one record.
		/// </summary>
		private static void addLockPeriodRecord(DateTime startDate, DateTime endDate, LockTypes lockType, ref LockedPeriodRecord lockedPeriodRecord,
			ref IList<LockedPeriodRecord> lockPeriods)
		{
			if ((lockedPeriodRecord != null) && (lockedPeriodRecord.LockType == lockType))
			{
				lockedPeriodRecord.EndDate = endDate;
			}
			else
			{
				lockedPeriodRecord = new LockedPeriodRecord(startDate, endDate, lockType);
				lockPeriods.Add(lockedPeriodRecord);
			}
		}

		public DataRow[] GetSetRows(int periodSetID)
		{
			return this.Select(string.Format("{0} = {1}", SET_ID_FIELD, periodSetID));
		}


		#region	ImportExport methods
		/// <summary>
		/// exports salary period data to xml document.
		/// </summary>
		/// <param name="row"></param>
		/// <param name="xmlWriter"></param>
		public static void EncodeAsXml(DataRow row, ref XmlWriter xmlWriter)
		{
			// Only the name, dates and full names are written; PERIOD_ID and SET_ID are left out
			// because LoadFromXml takes the set ID from the caller and lets PERIOD_ID
			// auto-increment.
			xmlWriter.WriteStartElement(DataHelper.GetItemName(TABLE_NAME));
			DataHelper.WriteXmlString(row, NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, START_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlDate(row, END_DATE_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FULL_NAME_FIELD, ref xmlWriter);
			DataHelper.WriteXmlString(row, FULL_NAME_INT_FIELD, ref xmlWriter);
			xmlWriter.WriteEndElement();
		}
		/// <summary>
		/// loads salary period data from xml node to this salary period data table.
		/// </summary>
		/// <param name="node"></param>
		/// <param name="periodSetID"></param>
		public void LoadFromXml(XmlNode node, int periodSetID)
		{
			// Each call adds exactly one new row, in the Added state, to the set given by
			// periodSetID.
			DataRow row = this.NewRow();
			row[SET_ID_FIELD] = periodSetID;
			DataHelper.ReadXmlString(node, NAME_FIELD, ref row);
			DataHelper.ReadXmlDate(node, START_DATE_FIELD, ref row);
			DataHelper.ReadXmlDate(node, END_DATE_FIELD, ref row);
			DataHelper.ReadXmlString(node, FULL_NAME_FIELD, ref row);
			DataHelper.ReadXmlString(node, FULL_NAME_INT_FIELD, ref row);
			this.Rows.Add(row);
		}
		#endregion
	#endregion
	}
}
