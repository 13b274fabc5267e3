/*
 * Builds employee data for callers by passing requests to the employee, address, experience,
 * children and single-period data-access objects. Read methods for the employee table first call
 * UpdateIntTexts with the running culture's country code, then AcceptChanges, so callers get rows
 * with no pending changes. Employee images are cached in a static Hashtable shared by every
 * instance. Department plan lists can be cached through MemCash. The contact-list table is kept in
 * a field and reused: each call clears and refills it, so an earlier return value changes with the
 * next call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Text;

using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;

using JALLEVIO.BRARALIX.DataAccess;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Systemklass för hantering av Employee 
	/// </summary>
	public class EmployeeSystem
	{
        /// <summary>
        /// Each EmployeeSystem instance creates its own data-access objects; none of them are
        /// shared across instances.
        /// </summary>
        private EmployeeData data = new EmployeeData();
        private AddressData addressData = new AddressData();
		private EmployeeExperienceData expData = new EmployeeExperienceData();
		private EmployeeChildrenData childrenData = new EmployeeChildrenData();
		private EmployeeSinglePeriodData singlePeriodData = new EmployeeSinglePeriodData();

		/// <summary>
		/// Built on the first GetEmployeeListContactListData call, then reused; later calls clear
		/// its rows instead of creating a new table.
		/// </summary>
		private DataTable contactListData;


        public Employees GetEmployees()
        {
            Employees employees = data.GetEmployees();
			// Texts are updated before AcceptChanges, so those edits are committed and the rows
			// end in the Unchanged state.
			employees.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
            employees.AcceptChanges();
            return employees;
        }

        public IList<EmployeeRecord> GetEmployeeRecs(IList<int> employeeIDs)
        {
            IList<EmployeeRecord> employees = data.GetEmployeesRecs(employeeIDs);
            return employees;
        }

		public bool CheckEmployeeExists(int employeeID)
		{
			return data.CheckEmployeeExists(employeeID);
		}
		
		public bool CheckEmployeeWithCardIDExists(string cardID)
		{
			return data.CheckEmployeeWithCardIDExists(cardID);
		}
		
		public bool CheckEmployeeWithSalaryNrExists(string salaryNr)
		{
			return data.CheckEmployeeWithSalaryNrExists(salaryNr);
		}


        public Employees GetEmployees(int employeeID)
        {
            Employees employee = data.GetEmployees(employeeID);
			employee.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
            employee.AcceptChanges();
            return employee;
        }

        public Employees GetDepartmentEmployees(int departmentID)
        {
            Employees employees = data.GetDepartmentEmployees(departmentID);
			employees.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
            employees.AcceptChanges();
            return employees;
        }

		/// <summary>
		/// useCash and saveToCash work independently: a lookup never stores anything, and storing
		/// happens only when saveToCash is true, even after a cache miss that useCash allowed. For
		/// example, department 5 with checkRegPlan true produces the key "5|&lt;start
		/// ticks&gt;|&lt;end ticks&gt;|True".
		/// </summary>
		public Employees GetDepartmentPlanEmployees(int departmentID, DateTime startDate, DateTime endDate, bool checkRegPlan, bool useCash, bool saveToCash)
		{
			object o;
			// The list is cached under the department ID with startDate, endDate and checkRegPlan,
			// so a call with other dates or another plan check reads its own list.
			string cashKey = departmentID + "|" + startDate.Ticks + "|" + endDate.Ticks + "|" + checkRegPlan;
			if(useCash && MemCash.Fetch("DepartmentPlanEmployees", cashKey, out o))
			{
				return (Employees)o;
			}

			Employees employees = data.GetDepartmentPlanEmployees(departmentID, startDate, endDate, checkRegPlan);
			employees.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
			employees.AcceptChanges();
			if(saveToCash)
			{
				MemCash.Cash("DepartmentPlanEmployees", cashKey, employees);
			}
			return employees;
		}
		
        /// <summary>
        /// Static, so all EmployeeSystem instances share it. It is keyed by employee ID, and no
        /// shown code removes entries.
        /// </summary>
        private static Hashtable cashedImages = new Hashtable();

        /// <summary>
        /// When cashed is false, the image is always reloaded and the cache entry is overwritten. A
        /// null image from the data layer is stored too, so a later cached call returns null
        /// without reloading.
        /// </summary>
        public Image GetEmployeeImage(int employeeID, bool cashed)
        {
            if (!cashed || ! cashedImages.Contains(employeeID))
            {
                Image img = data.GetEmployeeImage(employeeID);
                cashImage(employeeID, img);
                return img;
            }
            else
            {
                return (Image)cashedImages[employeeID];
            }
        }

        public EmployeeChildren GetEmployeeChildren(int employeeID)
        {
			EmployeeChildren employeeChildren = childrenData.GetEmployeeChildren(employeeID);
			// The requested ID is set on the collection even when no child rows were found.
			employeeChildren.EmployeeID = employeeID;
            return employeeChildren;
        }

		public EmployeeSinglePeriods GetEmployeeSinglePeriods(int employeeID)
		{
			// As with children, the owner ID is set on the collection even when it is empty.
			EmployeeSinglePeriods employeeSinglePeriods = singlePeriodData.GetEmployeeSinglePeriods(employeeID);
			employeeSinglePeriods.EmployeeID = employeeID;
			return employeeSinglePeriods;
		}

		public Employees GetInternalEmployees()
		{
			Employees employees = data.GetInternalEmployees();
			employees.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
			employees.AcceptChanges();
			return employees;
		}

        public void DeleteEmployees(int employeeID)
        {
			data.DeleteEmployees(employeeID);
        }
		
		/// <summary>
		/// The rows are written first. If data.UpdateEmployees throws, the texts are not updated
		/// and the rows keep their pending state.
		/// </summary>
		public void UpdateEmployees(Employees employees)
		{
			data.UpdateEmployees(employees);
			employees.UpdateIntTexts(CommonFunctions.GetRunningCultureCountryCode());
			employees.AcceptChanges();
		}

        public void UpdateEmployeeImage(int employeeID, Image employeeImage)
        {
            data.UpdateEmployeeImage(employeeID, employeeImage);
            // The cache entry is replaced after the write, so HasCashedImage and cached reads see
            // the new image.
            cashImage(employeeID, employeeImage);
        }


        /// <summary>
        /// Inserts the image under the ID, or replaces the existing entry.
        /// </summary>
        private void cashImage(int employeeID, Image employeeImage)
        {
            if (!cashedImages.Contains(employeeID))
            {
                cashedImages.Add(employeeID, employeeImage);
            }
            else
            {
                cashedImages[employeeID] = employeeImage;
            }   
        }

		public Addresses GetEmployeeAddresses(int employeeID)
		{
			Addresses addresses = addressData.GetEmployeeAddresses(employeeID);
			// The requested ID is set on the address collection whatever the data layer returned.
			addresses.EmployeeID = employeeID;
			return addresses;
		}

		public void UpdateEmployeeAddresses(Addresses addresses)
		{
			addressData.UpdateAddresses(addresses);
		}

        public void UpdateEmployeeChildren(EmployeeChildren children)
        {
			childrenData.UpdateEmployeeChildren(children);
        }

		public void UpdateEmployeeSinglePeriods(EmployeeSinglePeriods singlePeriods)
		{
			 singlePeriodData.UpdateEmployeeSinglePeriods(singlePeriods);
		}

        public string GetEmployeeMemo(int employeeID)
        {
            return data.GetEmployeeMemo(employeeID);
        }

        public void UpdateEmployeeMemo(int employeeID, string memo)
        {
            data.UpdateEmployeeMemo(employeeID, memo);
        }

        /// <summary>
        /// Applies the three hashtables in the order delete, add, change; their keys are employee
        /// IDs, and Rows.Find needs the table's primary key. Deleted IDs not in the table are
        /// skipped. Because deletes run first, an ID that appears in both employeesDeleted and
        /// employeesAdded ends up present. ImportRow copies each supplied row into the table,
        /// including its row state.
        /// </summary>
        public void RefreshEmployees(ref Employees employees, 
			Hashtable employeesAdded, Hashtable employeesChanged, Hashtable employeesDeleted)
        {
            // remove
            foreach (int key in employeesDeleted.Keys)
            {
                DataRow employee = employees.Rows.Find(key);
                if (employee != null)
                {
                    employees.Rows.Remove(employee);
                }
            }

            // add
            foreach (int key in employeesAdded.Keys)
            {
                DataRow employee = (DataRow)employeesAdded[key];
                employees.ImportRow(employee);
            }

            // change
            foreach (int key in employeesChanged.Keys)
            {
                // A changed row is swapped in by removing the current row with that key and
                // importing the supplied one.
                DataRow chEmployee = (DataRow)employeesChanged[key];
                DataRow employee = employees.Rows.Find(key);
                employees.Rows.Remove(employee);
                employees.ImportRow(chEmployee);                
            }
        }


		public bool HasCashedImage(int employeeID)
		{
			return cashedImages.Contains(employeeID);
		}

		/// <summary>
		/// The birth date goes through DataHelper.ToDateTime with DateTime.MinValue as the default.
		/// If the result equals MinValue, the method returns DBNull.Value instead of an age;
		/// otherwise it returns the boxed result of CalculateAge.
		/// </summary>
		public object GetEmployeeAge(int employeeID)
		{
            DateTime birthDate = DataHelper.ToDateTime(data.GetEmployeeBirthDate(employeeID), DateTime.MinValue);
            if (birthDate != DateTime.MinValue)
            {
                return CommonFunctions.CalculateAge(birthDate);
            }
            return DBNull.Value;
		}
	

		/// <summary>
		/// Static and independent of instance fields; it works only from the given connection
		/// string.
		/// </summary>
		public static int CountEmployees(string connectionString)
		{
			return EmployeeData.CountEmployees(connectionString);
		}


        public object GetEmployeeRegion(int employeeID)
        {
            return data.GetEmployeeRegion(employeeID);
        }

        public int GetEmployeeFreeCardID()
        {
            return data.GetEmployeeFreeCardID();
        }

        internal object GetEmployeeBirthDate(int employeeID)
        {
            return data.GetEmployeeBirthDate(employeeID);
        }

        internal object GetEmployeeGiro(int employeeID)
        {
            return data.GetEmployeeGiro(employeeID);
        }
		
		/// <summary>
		/// Each row's FULL_NAME is cast to string, and names are returned in the row order of the
		/// table the data layer returned.
		/// </summary>
		public IList<string> FindCountryEmployeeNames(string countryCode)
		{
			DataTable values = data.FindCountryEmployeeNames(countryCode);
			IList<string> names = new List<string>();
			foreach(DataRow row in values.Rows)
			{
				string v = (string)row["FULL_NAME"];
				names.Add(v);
			}
			return names;
		}
		
		public IList<string> FindCountryAddressEmployeeNames(string countryCode)
		{
			DataTable values = data.FindCountryAddressEmployeeNames(countryCode);
			IList<string> names = new List<string>();
			foreach(DataRow row in values.Rows)
			{
				string v = (string)row["FULL_NAME"];
				names.Add(v);
			}
			return names;
		}

        public string GetEmployeeSearchText(int employeeID)
        {
            return data.GetEmployeeSearchText(employeeID);
        }

        /// <summary>
        /// Reloads the search text for the row's EMPLOYEE_ID and writes it into SEARCH. This makes
        /// an Unchanged row Modified.
        /// </summary>
        public void RefreshEmployeeSearchText(ref DataRow employee)
        {
            int employeeID = (int)employee["EMPLOYEE_ID"];
            employee["SEARCH"] = GetEmployeeSearchText(employeeID);
        }
		
		/// <summary>
		/// Fills the shared contact-list table with one row per employee in myViewEmployees.
		/// Contacts and salaries are loaded in one call each, and only when fields ask for them.
		/// groupOnDepartment chooses whether the department columns hold the employee's own
		/// department or the given department. Entries in fields that are not ContactListFields
		/// names are skipped, so those columns stay empty.
		/// </summary>
		public DataTable GetEmployeeListContactListData(IList<DataRow> myViewEmployees, IList<string> fields, 
			Departments departments, bool groupOnDepartment, DepartmentRecord department, ContactTypes contactTypes, Positions positions)
		{
			if(this.contactListData == null)
			{
				contactListData = buildContactListTable();
			}
			else
			{
				contactListData.Rows.Clear();
			}
			
			// An empty employee list returns the cleared table with no rows.
			if(myViewEmployees.Count > 0)
			{
				Contacts contacts = null;
				// contacts stays null unless a contact field is requested; the Email and Phone
				// branches of getContactListValue read it.
				if (ContactListReportUIParams.IncludesContactField(fields))
				{
					ContactSystem contactSystem = new ContactSystem();
					string employeeIDs = getEmployeeIDString(myViewEmployees);
					contacts = contactSystem.GetEmployeeContacts(employeeIDs);
				}
				
				Salaries salaries = null;
				if(ContactListReportUIParams.IncludesSalaryField(fields))
				{
					SalarySystem salSys = new SalarySystem();
					string employeeIDs = getEmployeeIDString(myViewEmployees);
					salaries = salSys.GetSalariesMultipleEmpl(employeeIDs);
				}
				
				foreach(DataRow employee in myViewEmployees)
				{
					// EMPLOYEE_ID is the primary key, so an employee listed twice makes Rows.Add
					// throw a ConstraintException.
					DataRow row = contactListData.NewRow();
					row["EMPLOYEE_ID"] = employee["EMPLOYEE_ID"];
					row["END_DATE"] = employee["END_DATE"];
					
					int employeeID = (int)employee["EMPLOYEE_ID"];
					int departmentID = (int)employee["DEP_ID"];
					// The full department name is looked up even when grouping is off, because the
					// Department field uses it.
					string departmentNameFull = departments.GetDepartmentFullName(departmentID);
					
					if(groupOnDepartment)
					{
						row["DEP_ID"] = departmentID;
						row["DEP_NAME"] = departmentNameFull;
					}
					else
					{
						row["DEP_ID"] = department.DepartmentID;
						row["DEP_NAME"] = department.DepartmentName;
					}
					
					// The salary row that applies today, or null when salaries were not loaded.
					DataRow salaryRow = salaries != null ? salaries.FindRowForDate(employeeID, DateTime.Today) : null;
					
					for(int i = 0; i < fields.Count; i++)
					{
						string fieldName = fields[i];
						// Enum.IsDefined with a string matches names case-sensitively, so a name
						// with different casing is skipped.
						if(Enum.IsDefined(typeof(ContactListFields), fieldName))
						{
							row[fieldName] = this.getContactListValue(employee, (ContactListFields)Enum.Parse(typeof(ContactListFields), fieldName), 
								departmentNameFull, contactTypes, contacts, positions, salaryRow);
						}
					}
					
					contactListData.Rows.Add(row);
				}
			}
			
			return contactListData;
		}
		
		/// <summary>
		/// Creates EMPLOYEE_ID as the primary key, then END_DATE, DEP_ID and DEP_NAME, then one
		/// column per ContactListFields name. CardID is int; BirthDate, Employment_Date and
		/// Employment_EndDate are DateTime; HourlySal, MonthlySal and HoursPerMonth are decimal;
		/// all other names are string.
		/// </summary>
		private DataTable buildContactListTable()
		{
			DataTable result = new DataTable();
			
			DataColumn employeeIDColumn = result.Columns.Add("EMPLOYEE_ID", typeof(int));
			result.PrimaryKey = new DataColumn[]{employeeIDColumn};
			
			result.Columns.Add("END_DATE", typeof(DateTime));
			result.Columns.Add("DEP_ID", typeof(int));
			result.Columns.Add("DEP_NAME", typeof(string));
			
			string[] colNames = Enum.GetNames(typeof(ContactListFields));
			foreach(string c in colNames)
			{
				Type type;
				if(c == ContactListFields.CardID.ToString())
				{
					type = typeof(int);
				}
				else if(c == ContactListFields.BirthDate.ToString() || c == ContactListFields.Employment_Date.ToString() || c == ContactListFields.Employment_EndDate.ToString())
				{
					type = typeof(DateTime);
				}
				else if(c == ContactListFields.HourlySal.ToString()	|| c == ContactListFields.MonthlySal.ToString() || c == ContactListFields.HoursPerMonth.ToString())
				{
					type = typeof(decimal);
				}
				else
				{
					type = typeof(string);
				}
				result.Columns.Add(c, type);
			}
			
			return result;
		}
		
		/// <summary>
		/// Joins the IDs with commas in list order. For example, IDs 3, 7 and 12 give "3,7,12", and
		/// an empty list gives an empty string.
		/// </summary>
		private string getEmployeeIDString(IList<DataRow> employeeRows)
		{
			StringBuilder b = new StringBuilder();
			foreach (DataRow drEmployee in employeeRows)
			{
				int employeeID = (int)drEmployee["EMPLOYEE_ID"];
				if(b.Length > 0)
				{
					b.Append(",");
				}
				b.Append(employeeID);
			}
			
			return b.ToString();
		}
		
		/// <summary>
		/// Maps one field of one employee row to its cell value. Missing source data gives
		/// DBNull.Value, and a field with no branch gives null.
		/// </summary>
		private object getContactListValue(DataRow employee, ContactListFields field, string departmentName, ContactTypes contactTypes, Contacts contacts, Positions positions, 
			DataRow salaryRow)
		{
			if(field == ContactListFields.FirstName)
			{
				return employee["FIRST_NAME"];
			}
			else if(field == ContactListFields.LastName)
			{
				return employee["LAST_NAME"];
			}
			else if(field == ContactListFields.CardID)
			{
				if(employee["CARD_ID"] == DBNull.Value)
				{
					return DBNull.Value;
				}
				else
				{
					// CARD_ID is stored as a string and parsed to an int for the int column;
					// Int32.Parse throws a FormatException on text that is not numeric.
					return Int32.Parse((string)employee["CARD_ID"]);
				}
			}
			else if(field == ContactListFields.Employment_Date)
			{
				return employee["START_DATE"];
			}
			else if(field == ContactListFields.Employment_EndDate)
			{
				return employee["END_DATE"];
			}
			else if(field == ContactListFields.AgeNextBirthday)
			{
				if(employee["BIRTH_DATE"] != DBNull.Value)
				{
					DateTime birthDate = (DateTime)employee["BIRTH_DATE"];
					// countYears returns the age the employee reaches at the next birthday on or
					// after today, not the current age.
					int age = countYears(birthDate, DateTime.Today);
					// The "m" format is the current culture's month-and-day pattern, so the text
					// shows the age together with the birthday.
					return Resources.GetStringFormat("YearsAtDate", age, birthDate.ToString("m"));
				}
				else
				{
					return DBNull.Value;
				}
			}
			else if(field == ContactListFields.YearsWorkedNextYear)
			{
				if(employee["START_DATE"] != DBNull.Value)
				{
					DateTime startDate = (DateTime)employee["START_DATE"];
					// An END_DATE value is used when present; otherwise today is used.
					DateTime toDate = DataHelper.ToDateTime(employee["END_DATE"], DateTime.Today);
					
					int age = countYears(startDate, toDate);
					return Resources.GetStringFormat("YearsAtDate", age, startDate.ToString("m"));
				}
				else
				{
					return DBNull.Value;
				}
			}
			else if(field == ContactListFields.BirthDate)
			{
				return employee["BIRTH_DATE"];
			}
			else if(field == ContactListFields.SalaryNr)
			{
				return employee["SALARY_NR"];
			}
			else if(field == ContactListFields.Department)
			{
				return departmentName;
			}
			else if(field == ContactListFields.Email)
			{
				// The contact type is chosen by the fixed name "Mail"; Phone below uses "Phone".
				return contacts.GetEmployeeContactInfo((int)employee["EMPLOYEE_ID"], contactTypes, "Mail");
			}
			else if(field == ContactListFields.Phone)
			{
				return contacts.GetEmployeeContactInfo((int)employee["EMPLOYEE_ID"], contactTypes, "Phone");
			}
			else if(field == ContactListFields.Position)
			{
				int positionType;
				// The position type returned through the out parameter is discarded.
				return Employees.GetEmployeePosition(employee, positions, out positionType);
			}
			else if(field == ContactListFields.HourlySal)
			{
				if(salaryRow != null)
				{
					// A missing pay value becomes 0 and is returned as "0.00"; the text is written
					// into the decimal column.
					decimal v = DataHelper.ToDecimal(salaryRow["HOURLY_PAY"], (decimal)0);
					return v.ToString("0.00");
				}
				else
				{
					return DBNull.Value;
				}
			}
			else if(field == ContactListFields.MonthlySal)
			{
				if(salaryRow != null)
				{
					decimal v = DataHelper.ToDecimal(salaryRow["MONTHLY_PAY"], (decimal)0);
					return v.ToString("0.00");
				}
				else
				{
					return DBNull.Value;
				}
			}
			else if(field == ContactListFields.HoursPerMonth)
			{
				if(salaryRow != null)
				{
					decimal v = DataHelper.ToDecimal(salaryRow["HOURS_PER_MONTH"], (decimal)0);
					// Unlike the pay fields, hours use the default decimal ToString with no fixed
					// decimals.
					return v.ToString();
				}
				else
				{
					return DBNull.Value;
				}
			}
			else if(field == ContactListFields.SalaryType)
			{
				if(salaryRow != null)
				{
					return Salaries.GetSalaryTypeText(salaryRow);
				}
				else
				{
					return DBNull.Value;
				}
			}
			
			else
			{
				return null;
			}
		}
		
		/// <summary>
		/// Moves fromDate's month and day into toDate's year and adds a year if that date is still
		/// before toDate, then returns the difference in years. For a start in year Y, a toDate
		/// before the anniversary in year X gives X−Y, a toDate after it gives X−Y+1, and the
		/// anniversary day itself gives X−Y.
		/// </summary>
		private int countYears(DateTime fromDate, DateTime toDate)
		{
			// The day is clamped to the month's length in toDate's year, so a 29 February start
			// becomes 28 February in non-leap years instead of throwing.
			int day = Math.Min(fromDate.Day, DateTime.DaysInMonth(toDate.Year, fromDate.Month));
			DateTime t = new DateTime(toDate.Year, fromDate.Month, day);
			if(t < toDate)
			{
				t = t.AddYears(1);
			}
			return t.Year - fromDate.Year;
		}		
	}
}
