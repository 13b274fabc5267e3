/*
 * A value-type snapshot of one employee, built either from a row of the Employees table or from
 * explicit values. The DataRow constructor reads the columns that GetNeededEmployeeFieldList names
 * and uses FULL_NAME only when the row carries it. When a Positions table is given, it resolves a
 * gender-specific position name through Employees.GetEmployeePosition. Missing optional values
 * become -1 for ids and DateTime.MaxValue for the end date, which lets IsFormer treat an
 * open-ended employment as current.
 */
using System;
using System.Data;

namespace JALLEVIO.BRARALIX.Common.Data
{
	public struct EmployeeRecord
	{
		int employeeID;
		int tableNr;
		string cardID;
		string salaryNr;
		string employeeName;
		int departmentID;
		int positionID;
		string position;
		string countryCode;
		DateTime birthDate;
		DateTime startDate;
		DateTime endDate;
		int municipalityID;
		int salaryPeriodSetID;
		int validRuleSetID;

		public string EmployeeName
		{
			get { return employeeName; }
			set { employeeName = value; }
		}
		public int EmployeeID
		{
			get { return employeeID; }
			set { employeeID = value; }
		}

		public int TableNr
		{
			get { return tableNr; }
			set {tableNr = value; }
		}

		public string CardID
		{
			get { return cardID; }
			set { cardID = value; }
		}
		public string SalaryNr
		{
			get { return salaryNr; }
			set { salaryNr = value; }
		}
		public int DepartmentID
		{
			get { return departmentID; }
			set { departmentID = value; }
		}
		public int PositionID
		{
			get { return positionID; }
			set { positionID = value; }
		}
		public string Position
		{
			get { return position; }
			set { position = value; }
		}
		public string CountryCode
		{
			get { return countryCode; }
			set { countryCode = value; }
		}
		public DateTime BirthDate
		{
			get { return birthDate; }
			set { birthDate = value; }
		}
		public DateTime StartDate
		{
			get { return startDate; }
			set { startDate = value; }
		}
		/// <summary>
		/// A default-initialised struct holds MinValue here; the getter turns that into MaxValue
		/// and stores it, so an unset end date reads as open-ended.
		/// </summary>
		public DateTime EndDate
		{
			get
			{
				if (endDate == DateTime.MinValue)
				{
					endDate = DateTime.MaxValue;
				}
				return endDate;
			}
			set { endDate = value; }
		}
		public int MunicipalityID
		{
			get { return municipalityID; }
			set { municipalityID = value; }
		}

		public int SalaryPeriodSetID
		{
			get { return salaryPeriodSetID; }
			set { salaryPeriodSetID = value; }
		}

		public int ValidRuleSetID
		{
			get { return validRuleSetID; }
			set { validRuleSetID = value; }
		}

		/// <summary>
		/// Lists the columns the DataRow constructor reads; GENDER is only needed by the position
		/// lookup. FULL_NAME is not listed, since the constructor falls back to FIRST_NAME and
		/// LAST_NAME.
		/// </summary>
		public static string[] GetNeededEmployeeFieldList()
		{
			return new string[]
			{
				Employees.EMPLOYEE_ID_FIELD,
				Employees.TABLE_NR_FIELD,
				Employees.CARD_ID_FIELD,
				Employees.SALARY_NR_FIELD,
				Employees.DEP_ID_FIELD,
				Employees.FIRST_NAME_FIELD,
				Employees.LAST_NAME_FIELD,
				Employees.COUNTRY_CODE_FIELD,
				Employees.POSITION_ID_FIELD,
				Employees.GENDER_FIELD,
				Employees.BIRTH_DATE_FIELD,
				Employees.START_DATE_FIELD,
				Employees.END_DATE_FIELD,
				Employees.MUNICIPALITY_ID_FIELD,
				Employees.SALARY_PERIOD_SET_ID_FIELD,
				Employees.VALID_RULE_SET_ID_FIELD
			};
		}

		/// <summary>
		/// EndDate defaults to DateTime.MaxValue
		/// </summary>
		/// <param name="employeeRow"></param>
		public EmployeeRecord(DataRow employeeRow)
			: this(employeeRow, null)
		{
		}

		/// <summary>
		/// EndDate defaults to DateTime.MaxValue
		/// </summary>
		/// <param name="employeeRow"></param>
		/// <param name="positions"></param>
		public EmployeeRecord(DataRow employeeRow, Positions positions)
		{
			// The direct casts here and for DEP_ID, COUNTRY_CODE, START_DATE and the name columns
			// throw on DBNull, so those columns must hold values. The DataHelper calls accept
			// DBNull and use their defaults.
			employeeID = (int)employeeRow[Employees.EMPLOYEE_ID_FIELD];
			tableNr = DataHelper.ToInt(employeeRow[Employees.TABLE_NR_FIELD], 0);
			cardID = DataHelper.ToString(employeeRow[Employees.CARD_ID_FIELD]); // Support for changes in db-type
			salaryNr = DataHelper.ToString(employeeRow[Employees.SALARY_NR_FIELD]); // Support for changes in db-type
			departmentID = (int)employeeRow[Employees.DEP_ID_FIELD];
			// FULL_NAME is used only when the column exists and is filled; otherwise first and
			// last name are joined with a space, e.g. "First" and "Last" give "First Last".
			if (employeeRow.Table != null && employeeRow.Table.Columns.Contains(Employees.FULL_NAME_FIELD)
					&& employeeRow[Employees.FULL_NAME_FIELD] != DBNull.Value)
			{
				employeeName = (string)employeeRow[Employees.FULL_NAME_FIELD];
			}
			else
			{
				employeeName = String.Format("{0} {1}",
					(string)employeeRow[Employees.FIRST_NAME_FIELD], 
					(string)employeeRow[Employees.LAST_NAME_FIELD]);
			}
			countryCode = (string)(employeeRow[Employees.COUNTRY_CODE_FIELD]);
			if (positions != null)
			{
				// When the employee's position id is not found in positions, positionID comes back
				// as -1 and position as null.
				position = Employees.GetEmployeePosition(employeeRow, positions, out positionID);
			}
			else
			{
				positionID = -1;
				position = null;
			}
			birthDate = DataHelper.ToDateTime(employeeRow[Employees.BIRTH_DATE_FIELD]);
			startDate = (DateTime)(employeeRow[Employees.START_DATE_FIELD]);
			endDate = DataHelper.ToDateTime(
				employeeRow[Employees.END_DATE_FIELD],
				DateTime.MaxValue);
			// MUNICIPALITY_ID is a short column, so it is read as short and widened to int; DBNull
			// gives -1.
			municipalityID = DataHelper.ToShort(
				employeeRow[Employees.MUNICIPALITY_ID_FIELD], -1);
			salaryPeriodSetID = DataHelper.ToInt(
				employeeRow[Employees.SALARY_PERIOD_SET_ID_FIELD], -1);
			validRuleSetID = DataHelper.ToInt(
				employeeRow[Employees.VALID_RULE_SET_ID_FIELD], -1);
		}
		
		/// <summary>
		/// Only the id and name are set; departmentID, positionID and both set ids are -1, tableNr
		/// is 0 and the other strings are null.
		/// </summary>
		public EmployeeRecord(int employeeID, string employeeName)
			: this(employeeID, employeeName, null, -1, null, -1, 0, null, null, -1, -1)
		{
		}
		public EmployeeRecord(int employeeID, string employeeName, string countryCode, int positionID, string position)
			: this(employeeID, employeeName, countryCode, positionID, position, -1, 0, null, null, -1, -1)
		{
		}
		
		
		/// <summary>
		/// Explicit values carry no dates. Birth and start dates become MinValue and the end date
		/// MaxValue, so such a record never counts as former, and municipalityID is always -1.
		/// </summary>
		public EmployeeRecord(int employeeID, string employeeName, string countryCode, 
			int positionID, string position, int departmentID, int tableNr,
			string cardID, string salaryNr, int salaryPeriodSetID, int validRuleSetID)
		{
			this.employeeID = employeeID;
			this.tableNr = tableNr;
			this.cardID = cardID;
			this.salaryNr = salaryNr;
			this.departmentID = departmentID;
			this.employeeName = employeeName;
			this.countryCode = countryCode;
			this.positionID = positionID;
			this.position = position;
			this.birthDate = DateTime.MinValue;
			this.startDate = DateTime.MinValue;
			this.endDate = DateTime.MaxValue;
			this.municipalityID = -1;
			this.salaryPeriodSetID = salaryPeriodSetID;
			this.validRuleSetID = validRuleSetID;
		}

		/// <summary>
		/// Only an end date strictly before today counts, so someone whose end date is today is
		/// still current.
		/// </summary>
		public bool IsFormer
		{
			get { return (endDate < DateTime.Today); }
		}

		public override string ToString()
		{
			return employeeName;
		}
	}
}
