using System;
using JALLEVIO.BRARALIX.DataAccess;
using JALLEVIO.BRARALIX.Common.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Data;
using JALLEVIO.BRARALIX.Common;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
	/// <summary>
	/// Summary description for DepartmentSystem.
	/// </summary>
	public class DepartmentSystem
	{
		public DepartmentSystem()
		{
		}

		private DepartmentData data = new DepartmentData();
		private DepInstallData installData = new DepInstallData();
		private DepInstallLicenseData installLicenseData = new DepInstallLicenseData();
		private DepInstallDetailData installDetailData = new DepInstallDetailData();
		private DepInstallLogData installLogData = new DepInstallLogData();
		private DepInstallInvoiceData installInvoiceData = new DepInstallInvoiceData();
		private DepRoleData roleData = new DepRoleData();
		private DepRoleDefData roleDefData = new DepRoleDefData();
 
		public Departments GetDepartments() 
		{
			return data.GetDepartments();
		}

		public Departments GetInternalDepartments() 
		{
			return data.GetInternalDepartments();
		}

		public VirtualGroupEmployees GetVirtualGroupEmployees() 
		{
			return data.GetVirtualGroupEmployees();
		}

		public void UpdateDepartment(ref DataRow departmentRow)
		{
			// Runs without a transaction.
			UpdateDepartment(ref departmentRow, null);
		}

		public void UpdateDepartment(ref DataRow departmentRow, SqlTransaction trans) 
		{			
			// A detached row counts as an insert, as does an added one.
			bool isInsert = departmentRow.RowState == DataRowState.Detached || 
											departmentRow.RowState == DataRowState.Added;

			// The row is passed by ref, so the data layer may replace it; DEP_ID is read from the
			// row after the call, so the log gets the ID from the save.
			data.UpdateDepartment(isInsert, ref departmentRow, trans);

			// vlozi se rovnou do mem logu
			LogSystem.AddToMemLog("Department", isInsert ? LogActionType.Added : LogActionType.Updated, 
				"Departments", (int) departmentRow["DEP_ID"]);
		}

		public void RenameDepartment(DataRow departmentRow)
		{
			// predpoda se ze je nutno upravit jen nazev, plny nazev a id u exportu
			data.RenameDepartment(departmentRow);

			// vlozi se rovnou do mem logu
			LogSystem.AddToMemLog("Department", LogActionType.Updated, "Departments", 
				(int) departmentRow["DEP_ID"]);
		}

		public void RenameDepartment(int depID, string departmentName, string departmentFullName, string departmentExportID, int municipalityID)
		{
			// predpoda se ze je nutno upravit jen nazev, plny nazev a id u exportu
			data.RenameDepartment(depID, departmentName, departmentFullName, departmentExportID, municipalityID);

			// vlozi se rovnou do mem logu
			LogSystem.AddToMemLog("Department", LogActionType.Updated, "Departments", depID); 
		}


		/// <summary>
		/// Static and given an explicit connection string, so it can be called without an instance
		/// or the configured connection.
		/// </summary>
		public static int CountDepartments(string connectionString) 
		{
			return DepartmentData.CountDepartments(connectionString);
		}

		// ---------------------- Department License management

		public DepInstalls GetDepInstalls(int departmentID) 
		{
			return installData.GetDepInstalls(departmentID);
		}

		// bezparametricka verze pouziva transakci
		public void UpdateDepInstalls(DepInstalls depInstalls, DepInstallLicenses depInstallLicenses, 
			DepInstallDetails depInstallDetails, DepInstallLog depInstallLog, DepInstallInvoices depInstallInvoices)
		{
			SqlConnection connection = new SqlConnection(Configuration.ConnectionString);
			connection.Open();
			SqlTransaction transaction = connection.BeginTransaction();
			try 
			{
				// This overload always logs; callers passing their own transaction choose via
				// logChanges.
				UpdateDepInstalls(depInstalls, depInstallLicenses, depInstallDetails, depInstallLog, depInstallInvoices, 
					true, transaction);
				transaction.Commit();
			} 
			catch (Exception ex) 
			{
				transaction.Rollback();
				throw ex;
			} 
			finally 
			{
				connection.Close();
			}
		}

		public void UpdateDepInstalls(DepInstalls depInstalls, DepInstallLicenses depInstallLicenses, 
			DepInstallDetails depInstallDetails, DepInstallLog depInstallLog, DepInstallInvoices depInstallInvoices, 
			bool logChanges, SqlTransaction transaction) 
		{
			// zmenene radky
			Hashtable changedRows1, deletedRows1, addedRows1;
			// Captured once and shared by all four child remaps. deletedRows1 goes by ref, so each
			// remap sees what the previous one left.
			DataHelper.GetChangedRowTables(depInstalls, "INSTALL_ID", out changedRows1, out deletedRows1, out addedRows1);

			// premapovat zmenene nebo smazane radky v DepInstalls a vsechny DepInstallLicence 
			DataHelper.UpdateChangedRowsFromSubTable(depInstalls, depInstallLicenses, "INSTALL_ID", 
				changedRows1, ref deletedRows1, addedRows1);

			// premapovat zmenene nebo smazane radky v DepInstalls a DepInstallDetail
			DataHelper.UpdateChangedRowsFromSubTable(depInstalls, depInstallDetails, "INSTALL_ID", 
				changedRows1, ref deletedRows1, addedRows1);

			// premapovat zmenene nebo smazane radky v DepInstalls a DepInstallLog
			DataHelper.UpdateChangedRowsFromSubTable(depInstalls, depInstallLog, "INSTALL_ID", 
				changedRows1, ref deletedRows1, addedRows1);

			// premapovat zmenene nebo smazane radky v DepInstalls a DepInstallInvoices
			DataHelper.UpdateChangedRowsFromSubTable(depInstalls, depInstallInvoices, "INSTALL_ID", 
				changedRows1, ref deletedRows1, addedRows1);

			// Installs are saved first; each child table then takes the new install IDs from
			// changedRows1 before its own save.
			installData.UpdateDepInstalls(depInstalls, transaction);

			// doplnit ID do DepInstallLicences
			depInstallLicenses.UpdateDepInstallIDs(changedRows1);

			installLicenseData.UpdateDepInstallLicenses(depInstallLicenses, transaction);

			// doplnit ID do DepInstallDetail
			depInstallDetails.UpdateDepInstallIDs(changedRows1);

			installDetailData.UpdateDepInstallDetails(depInstallDetails, transaction);

			// doplnit ID do DepInstallLog
			depInstallLog.UpdateDepInstallIDs(changedRows1);

			installLogData.UpdateDepInstallLog(depInstallLog, transaction);

			// doplnit ID do DepInstallInvoices
			depInstallInvoices.UpdateDepInstallIDs(changedRows1);

			installInvoiceData.UpdateDepInstallInvoices(depInstallInvoices, transaction);

			// log zmen
			if (logChanges)
				LogSystem.AddAsChangesToMemLog("Installations", changedRows1, deletedRows1, addedRows1);
		}
 
		public DepInstallLicenses GetDepInstallLicenses(int departmentID) 
		{
			return installLicenseData.GetDepInstallLicenses(departmentID);
		}
 
		public DepInstallDetails GetDepInstallDetails(int departmentID) 
		{
			return installDetailData.GetDepInstallDetails(departmentID);
		}
 
		public DepInstallLog GetDepInstallLog(int departmentID) 
		{
			return installLogData.GetDepInstallLog(departmentID);
		}
 
		public DepInstallInvoices GetDepInstallInvoices(int departmentID) 
		{
			return installInvoiceData.GetDepInstallInvoices(departmentID);
		}

		// update dep. roles
		public void UpdateDepRoles(DepRoles depRoles, ref Translations translations, SqlTransaction transaction) 
		{
			// zmenene radky
			Hashtable changedRows, deletedRows, addedRows;
			DataHelper.GetChangedRowTables(depRoles, "ROLE_ID", out changedRows, out deletedRows, out addedRows);

			roleData.UpdateDepRoles(depRoles, transaction);

			// Translations are re-keyed after the save, so they follow new role IDs.
			translations.UpdateValueIDs(TranslationTypes.DEP_ROLE, changedRows, "ROLE_ID");

			// log zmen
			LogSystem.AddAsChangesToMemLog("Dep roles", changedRows, deletedRows, addedRows);
		}

		public void UpdateDepRoleDefs(DepRoleDefs depRoleDefs)
		{
			// This overload logs nothing and runs without a transaction.
			UpdateDepRoleDefs(depRoleDefs, false, null);
		}

		public void UpdateDepRoleDefs(DepRoleDefs depRoleDefs, bool logChanges, SqlTransaction trans)
		{
			roleDefData.UpdateDepRoleDefs(depRoleDefs, trans);

			// log zmen
			if (logChanges)
				LogSystem.AddToMemLog("Dep role defs", LogActionType.Changed, "Departments", depRoleDefs.DepartmentID);
		}
 
		public DepRoles GetDepRoles(string countryCode) 
		{
			return roleData.GetDepRoles(countryCode);
		}
 
		public DepRoleDefs GetDepRoleDefs(int departmentID) 
		{
			DepRoleDefs depRoleDefs = roleDefData.GetDepRoleDefs(departmentID);
			// The department ID is set on the result; UpdateDepRoleDefs uses it as the log key.
			depRoleDefs.DepartmentID = departmentID;
			return depRoleDefs;
		}

		public Hashtable FindDistinctLicenseTypes() 
		{
			return installLicenseData.FindDistinctLicenseTypes();
		}
    
		public Hashtable FindDistinctDetailNames() 
		{
			return installDetailData.FindDistinctDetailNames();
		}
    
		public Hashtable FindDistinctInstallNames() 
		{
			return installData.FindDistinctInstallNames();
		}
    
		public Hashtable FindDistinctInvoiceStatuses() 
		{
			return installInvoiceData.FindDistinctInvoiceStatuses();
		}

		// ziska textovy zaznam pro fulltext vyhledavani pro dane oddeleni
		public string GetDepSearchText(int depID) 
		{
			return data.GetDepSearchText(depID);
		}

		// aktualizuje search text podle daneho id, row my nemusi byt updatovany
		public void RefreshDepSearchText(ref DataRow department) 
		{
			// Only DEP_ID is read; the search text comes from the database, so the row itself need
			// not be saved first.
			int depID = (int) department["DEP_ID"];
			department["SEARCH"] = GetDepSearchText(depID);
		}

		public void UpdateVirtualGroupEmployees(VirtualGroupEmployees vgEmployees) 
		{
			data.UpdateVirtualGroupEmployees(vgEmployees);
		}

		// priradi dany depID pro danou aplikaci 
		public void GiveAccessToDepartment(string loginID, string appID, int depID)
		{
			data.GiveAccessToDepartment(loginID, appID, depID);
		}

		 
		// vrati jen ty stranky, kam ma pristup
		public Departments GetAccessibleDepartments(string loginID, string appID, Departments departments) 
		{
			// The data layer returns the departments this login may reach for the app; departments
			// is the full list used to add their children.
			Departments parentDepartments = data.GetAccessibleDepartments(loginID, appID);

			return mergeWithChildDepartments(parentDepartments, departments);                    
		}

		// protoze uzivatel ma pristup jen k nejaky urovni zanoreni, zmerguju dane oddeleni s odpovidajicimi detskymi
		private Departments mergeWithChildDepartments(Departments parentDepartments, Departments departments) 
		{
			// takto je nutno vytvaret tabulky, jinak nektere fieldy nenabudou spravneho datoveho typu
			Departments returnDepartments = new Departments();

			// For each accessible parent, the parent row comes first, then its children from the
			// full list; output order follows parent order.
			foreach (DataRow parentDepRow in parentDepartments.Rows) 
			{
				int parentDepID = (int) parentDepRow["DEP_ID"];
				
				// vlozi jako prvni rodice
				if (returnDepartments.Rows.Find(parentDepID) == null)
					returnDepartments.Rows.Add(parentDepRow.ItemArray); 

				foreach (DataRow depRow in departments.Rows) 
				{
					int depID = (int) depRow["DEP_ID"];

					// Find on DEP_ID skips rows already added under an earlier parent, so
					// overlapping parents give no duplicate children. This relies on Departments
					// having DEP_ID as its primary key.
					if (departments.IsParentDep(parentDepID, depID) && returnDepartments.Rows.Find(depID) == null) 
					{
						returnDepartments.Rows.Add(depRow.ItemArray);
					}
				}
			}
			return returnDepartments;
		}
	}
}
