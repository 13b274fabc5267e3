/*
 * Exercises the department, budget, reference-list, settings and audit-log classes against one
 * seeded database, checking each save by reading it back through the same classes or with direct
 * SQL. Static setup creates the database handle and seeds the countries, a position and
 * translations once per process. The constructor runs before every test and points the
 * parameterless facade classes at that database through the global connection string. Two helpers
 * build expected data: one turns a table into a sorted list of keys, the other builds a one-row
 * translation table in the shape the Update methods take by reference.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using JALLEVIO.BRARALIX.BusinessFacade;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.DataAccess;
using JALLEVIO.BRARALIX.TerminalFacade;
using JALLEVIO.BRARALIX.TerminalFacade.Data;
using Xunit;

/// <summary>
/// Departments, budgets, reference lists, settings and security through 002, 003 and 005 on their own
/// database, loaded from db/ and reached through the SQL Server stand-in (stubs/SqlServer/start.sh
/// must have run).
/// </summary>
public class OrgDataTests
{
    /// <summary>
    /// Static initializers run in the order written, so Db and ConnStr exist before Load needs
    /// them; moving Loaded above them would make Exec reach a null Db.
    /// </summary>
    static readonly TestDb Db = new TestDb("jallevio_org");
    static readonly string ConnStr = Db.ConnStr;
    /// <summary>
    /// Evaluating this field runs the seed inserts exactly once, when the class is first touched,
    /// not once per test.
    /// </summary>
    static readonly bool Loaded = Load();

    /// <summary>
    /// Adds a second currency with its rate to EUR, a position and two translations; every later
    /// test relies on these rows.
    /// </summary>
    static bool Load()
    {
        Exec("INSERT INTO COUNTRIES (COUNTRY_CODE, NAME, CURRENCY_NAME, RATE_TO_EUR) VALUES ('NO', 'Norway', 'NOK', 10), ('SE', 'Sweden', 'SEK', 11)");
        Exec("INSERT INTO POSITIONS (ID, NAME) VALUES (5, 'Chef')");
        Exec("INSERT INTO TRANSLATIONS (TYPE, VALUE_ID, COUNTRY_CODE, HE_NAME) VALUES ('COUNTRY', 'SE', 'NO', 'Sverige'), ('BUDGET', '1', 'NO', 'Omsetning')");
        return true;
    }

    static object Exec(string sql) => Db.Exec(sql);

    public OrgDataTests()
    {
        // Reading Loaded forces the static seeding to finish before any test body runs.
        Assert.True(Loaded);
        // Fixed so that untranslated names such as the predefined budget type come back in English
        // whatever the machine culture is.
        Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");
        // The facade classes built without a connection string read it from here, so this must be
        // set before each test creates them.
        Configuration.ConnectionString = ConnStr;
    }

    /// <summary>
    /// Skips deleted rows because reading a column of a deleted DataRow throws, then sorts so
    /// assertions do not depend on the row order the query returns.
    /// </summary>
    static int[] Ids(DataTable table, string column)
    {
        return table.Rows.Cast<DataRow>().Where(r => r.RowState != DataRowState.Deleted).Select(r => (int)r[column]).OrderBy(i => i).ToArray();
    }

    /// <summary>
    /// Columns are, in order: key (left null), type, value ID as text, country, masculine name and
    /// feminine name. For a row not yet saved, valueID is its in-memory key; the Update methods
    /// take these translations by ref so they can swap in the key the database assigns.
    /// </summary>
    static Translations Translation(TranslationTypes type, object valueID, string he, string she)
    {
        Translations translations = new Translations();
        translations.Rows.Add(null, type.ToString(), valueID.ToString(), "NO", he, she);
        return translations;
    }

    [Fact]
    public void TerminalListsActiveDepartmentsAllOrByID()
    {
        TerminalInterface terminal = new TerminalInterface(ConnStr);
        int[] all = Ids(terminal.GetDepartments(), TermDepartments.ID_FIELD);
        Assert.Contains(11, all);
        Assert.Contains(21, all);
        Assert.DoesNotContain(30, all);   // ended
        Assert.DoesNotContain(1, all);    // the company
        // Asking by ID still applies the active filter: 30 is ended and 1 is the company, so only
        // 11 comes back.
        Assert.Equal(new[] { 11 }, Ids(terminal.GetDepartments(new List<int> { 11, 30, 1 }), TermDepartments.ID_FIELD));
    }

    [Fact]
    public void TerminalSavesBudgetInEuroAndReadsItBackSummedUnderTheParent()
    {
        DateTime day = new DateTime(2024, 3, 4);
        TerminalInterface terminal = new TerminalInterface(ConnStr);
        CostBudget budget = new CostBudget();
        budget.Rows.Add(day, 1000m, 900m, 250m);
        // Amounts arrive in NOK and are stored in EUR at the country rate: 1000 NOK / 10 = 100 EUR
        // for the turnover type.
        terminal.SaveCostBudget(11, budget, "NOK");
        Assert.Equal(100m, Convert.ToDecimal(Exec("SELECT VALUE FROM BUDGET WHERE DEP_ID = 11 AND TYPE_ID = 1 AND CURRENCY_NAME = 'EUR'")));

        CostTypedBudget typed = new CostTypedBudget();
        typed.Rows.Add(day, 2, 500m);
        // Type 2 is booked on department 12, a sibling of 11, so the read for parent 10 has to add
        // the two departments together.
        terminal.SaveCostTypedBudget(12, typed, "NOK");

        // Reading department 10 sums its children and converts back to NOK: turnover 1000 and real
        // turnover 900 from 11, work cost 250 from 11 plus 500 from 12 gives 750, and the average
        // work-cost percentage is 750 / 1000 = 75.
        CostBudget read = terminal.GetCostBudget(10, day, day, "NOK");
        Assert.Equal(1000m, read.Rows[0][CostBudget.TURNOVER_FIELD]);
        Assert.Equal(900m, read.Rows[0][CostBudget.REAL_TURNOVER_FIELD]);
        Assert.Equal(750m, read.Rows[0][CostBudget.WORK_COST_FIELD]);
        Assert.Equal(75m, read.WorkCostPctAvg);

        // The same stored amount read in SEK: 900 NOK / 10 = 90 EUR, then 90 × 11 = 990 SEK. The
        // row key is the day plus the real-sale type, -1.
        CostTypedBudget realSales = terminal.GetCostTypedBudget(10, day, day, (int)PredefinedBudgetTypes.RealSale, "SEK");
        Assert.Equal(990m, realSales.Rows.Find(new object[] { day, -1 })[CostTypedBudget.VALUE_FIELD]);
        // With no type filter, three rows come back, matching the three amounts saved for the day.
        Assert.Equal(3, terminal.GetCostTypedBudget(10, day, day, "NOK").Rows.Count);
    }

    [Fact]
    public void TerminalListsBudgetTypesTranslatedAndCurrencies()
    {
        TerminalInterface terminal = new TerminalInterface(ConnStr);
        CostBudgetTypes types = terminal.GetBudgetTypes("NO");
        // The first three rows are the turnover type, the predefined real-sale type and type 2, in
        // that order.
        Assert.Equal(new[] { 1, -1, 2 }, types.Rows.Cast<DataRow>().Take(3).Select(r => (int)r[CostBudgetTypes.TYPE_ID_FIELD]));
        // Translated from the seed row for country NO, while the predefined type keeps its English
        // name under the en-US culture.
        Assert.Equal("Omsetning", types.Rows[0][CostBudgetTypes.TRANSLATED_NAME_FIELD]);
        Assert.Equal("Real sales", types.Rows[1][CostBudgetTypes.NAME_FIELD]);
        Assert.DoesNotContain(types.Rows.Cast<DataRow>(), r => (int)r[CostBudgetTypes.TYPE_ID_FIELD] == 3);   // predefined Bonus

        // EUR is listed with the seeded country currencies and the list comes back sorted.
        Assert.Equal(new[] { "EUR", "NOK", "SEK" }, terminal.GetCurrencies());
    }

    [Fact]
    public void DepartmentListsAndSearchText()
    {
        DepartmentSystem system = new DepartmentSystem();
        // A virtual group (type 'V') with one member, added only for this test.
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, DEP_TYPE) VALUES (50, 'Night crew', 'V')");
        Exec("INSERT INTO DEP_VG_EMPL (DEP_ID, EMPLOYEE_ID) VALUES (50, 1001)");

        Departments all = system.GetDepartments();
        // Unlike the terminal list, this list keeps ended departments (30) and virtual groups
        // (50).
        Assert.Contains(30, Ids(all, "DEP_ID"));
        Assert.Contains(50, Ids(all, "DEP_ID"));
        Assert.DoesNotContain(50, Ids(system.GetInternalDepartments(), "DEP_ID"));
        // The membership table is keyed on department plus employee, and each row carries the
        // employee's full name.
        DataRow member = system.GetVirtualGroupEmployees().Rows.Find(new object[] { 50, 1001 });
        Assert.Equal("Kari Hansen", member["FULL_NAME"]);

        DataRow packing = all.Rows.Find(12);
        // Rebuilds the SEARCH column in the passed row itself, which is why the row goes by ref.
        system.RefreshDepSearchText(ref packing);
        Assert.Contains("Packing", (string)packing["SEARCH"]);
    }

    [Fact]
    public void DepartmentMaintenanceSavesRenamesAndKeepsVirtualGroups()
    {
        DepartmentSystem system = new DepartmentSystem();
        Departments departments = new Departments();
        // The row is created by the table but not added to it, so UpdateDepartment gets a detached
        // row and writes the new key back into it.
        DataRow row = departments.NewRow();
        row["NAME"] = "Warehouse";
        row["PARENT_DEP_ID"] = 10;
        row["DEP_TYPE"] = 'D';
        system.UpdateDepartment(ref row);
        int id = (int)row["DEP_ID"];
        // Must lie above the seeded department keys, which end at 30.
        Assert.True(id > 30);

        row["END_DATE"] = new DateTime(2024, 1, 31);
        departments.Rows.Add(row);
        // AcceptChanges clears the row's pending state, so the FULL_NAME change leaves it Modified
        // and the second call updates the row saved above.
        row.AcceptChanges();
        row["FULL_NAME"] = "Central warehouse";
        system.UpdateDepartment(ref row);
        system.RenameDepartment(id, "Store", "Central store", "E7", 301);
        // Proves the rename set name, full name, export ID and municipality, while the end date
        // and parent from the earlier saves survived.
        Assert.Equal("Store|Central store|E7|301|2024-01-31|10", Exec($"SELECT CONCAT_WS('|', NAME, FULL_NAME, DEP_EXPORT_ID, MUNICIPALITY_ID, DATE(END_DATE), PARENT_DEP_ID) FROM DEPARTMENTS WHERE DEP_ID = {id}"));
        // The rename is mirrored into AVDELING under the same number, marked active.
        Assert.Equal($"{id}|Store|1", Exec($"SELECT CONCAT_WS('|', AVD_NR, TEKST, AKTIV) FROM AVDELING WHERE AVD_NR = {id}"));

        VirtualGroupEmployees members = new VirtualGroupEmployees();
        members.Rows.Add(20, 1001);
        system.UpdateVirtualGroupEmployees(members);
        // Deleting one row and adding another in the same table means the second update must both
        // remove the deleted membership and insert the new one.
        members.Rows[0].Delete();
        members.Rows.Add(21, 1001);
        system.UpdateVirtualGroupEmployees(members);
        // Only 21 remains, so the deleted membership was removed and not left behind or
        // duplicated.
        Assert.Equal("21", Exec("SELECT GROUP_CONCAT(DEP_ID) FROM DEP_VG_EMPL WHERE EMPLOYEE_ID = 1001 AND DEP_ID IN (20, 21)"));
    }

    [Fact]
    public void DepartmentRolesAreSavedTranslatedAndAssigned()
    {
        DepartmentSystem system = new DepartmentSystem();
        DepRoles roles = system.GetDepRoles("NO");
        DataRow role = roles.NewRow();
        role["NAME"] = "Manager";
        roles.Rows.Add(role);
        // Before saving, ROLE_ID holds the key the DataTable generated in memory, and the
        // translation is tied to that key.
        Translations translations = Translation(TranslationTypes.DEP_ROLE, role["ROLE_ID"], "Leder", null);
        // A role inserted directly takes a database key first, so the key the new role gets on
        // save need not equal the key it had in memory.
        Exec("INSERT INTO DEP_ROLES (NAME) VALUES ('Taken')");
        system.UpdateDepRoles(roles, ref translations, null);
        // Translations are written separately after the roles, once UpdateDepRoles has rewritten
        // their VALUE_ID to the saved key.
        new TranslationData().UpdateTranslations(translations);

        int roleID = (int)role["ROLE_ID"];
        // Finding "Leder" under the saved key shows the translation followed the key change.
        Assert.Equal("Leder", system.GetDepRoles("NO").Rows.Find(roleID)["INT_NAME"]);

        // The role definitions for department 20 start without the new role, so after saving it is
        // the only one listed.
        DepRoleDefs defs = system.GetDepRoleDefs(20);
        defs.AddNewRow(20, roleID);
        system.UpdateDepRoleDefs(defs);
        Assert.Equal(new[] { roleID }, Ids(system.GetDepRoleDefs(20), "ROLE_ID"));

        // Saved inside the caller's transaction, a role goes when the caller rolls back.
        roles.Rows.Add(null, "Deputy");
        using (SqlConnection connection = new SqlConnection(ConnStr))
        {
            connection.Open();
            SqlTransaction transaction = connection.BeginTransaction();
            system.UpdateDepRoles(roles, ref translations, transaction);
            transaction.Rollback();
        }
        Assert.Equal(0L, Convert.ToInt64(Exec("SELECT COUNT(*) FROM DEP_ROLES WHERE NAME = 'Deputy'")));
    }

    [Fact]
    public void LoginSeesTheDepartmentsGivenAndTheirChildren()
    {
        DepartmentSystem system = new DepartmentSystem();
        system.GiveAccessToDepartment("anne", "BRARALIX", 20);
        // Access to 20 also grants its child 21; the access is bound to the application name, so
        // another name sees nothing.
        Assert.Equal(new[] { 20, 21 }, Ids(system.GetAccessibleDepartments("anne", "BRARALIX", system.GetDepartments()), "DEP_ID"));
        Assert.Empty(system.GetAccessibleDepartments("anne", "OTHER", system.GetDepartments()).Rows);
        // Given the child as well, the login still sees each department once.
        system.GiveAccessToDepartment("anne", "BRARALIX", 21);
        Assert.Equal(new[] { 20, 21 }, Ids(system.GetAccessibleDepartments("anne", "BRARALIX", system.GetDepartments()), "DEP_ID"));
    }

    [Fact]
    public void CountsActiveDepartments()
    {
        // 10, 11, 12, 20 and 21; not the company, the ended store nor a virtual group.
        Assert.Equal(5, DepartmentSystem.CountDepartments(ConnStr));
    }

    [Fact]
    public void BudgetSystemReplacesAPeriodAndSavesTypes()
    {
        BudgetSystem system = new BudgetSystem();
        DateTime day = new DateTime(2024, 5, 6);
        Budget budget = new Budget();
        budget.AddNewRow(21, day, 1, 300m, "NOK");
        BudgetRealSale sales = new BudgetRealSale();
        sales.AddNewRow(21, day, 280m, "NOK");
        // Saving a period first removes what the department already has in that date range, then
        // inserts the given budget and real sales.
        system.SaveNewBudget(21, day, day, budget, sales);
        budget = new Budget();
        budget.AddNewRow(21, day, 2, 90m, "NOK");
        // The second save brings type 2 and no real sales, so type 1 and the earlier real sale
        // must be gone afterwards.
        system.SaveNewBudget(21, day, day, budget, new BudgetRealSale());

        Assert.Equal(new[] { 2 }, Ids(system.GetBudget(21, day, day), "TYPE_ID"));
        // The range runs to the next day and is still empty, so the earlier real sale was deleted
        // rather than left on a neighbouring date.
        Assert.Empty(system.GetBudgetRealSale(21, day, day.AddDays(1)).Rows);

        BudgetTypes types = system.GetBudgetTypes("NO");
        DataRow type = types.NewRow();
        type["NAME"] = "Articles";
        types.Rows.Add(type);
        Translations translations = Translation(TranslationTypes.BUDGET, type["TYPE_ID"], "Artikler", null);
        system.UpdateBudgetTypes(types, ref translations, null);
        new TranslationData().UpdateTranslations(translations);
        Assert.Equal("Artikler", system.GetBudgetTypes("NO").Rows.Find((int)type["TYPE_ID"])["INT_NAME"]);
    }

    [Fact]
    public void PositionsSkillsAndExperienceAreSavedWithTranslations()
    {
        PositionSystem positionSystem = new PositionSystem();
        Positions positions = new Positions();
        DataRow position = positions.NewRow();
        position["NAME"] = "Cook";
        positions.Rows.Add(position);
        Translations translations = Translation(TranslationTypes.POSITION, position["ID"], "Kokk", "Kokka");
        positionSystem.UpdatePositions(positions, ref translations, null);
        // After the save, the translation points to the position's database key and no longer to
        // its in-memory one.
        Assert.Equal(position["ID"].ToString(), translations.Rows[0]["VALUE_ID"]);
        new TranslationData().UpdateTranslations(translations);
        DataRow read = positionSystem.GetPositions("NO").Rows.Find((int)position["ID"]);
        // Positions carry a masculine and a feminine translated name.
        Assert.Equal(new object[] { "Cook", "Kokk", "Kokka" }, new[] { read["NAME"], read["INT_NAME_HE"], read["INT_NAME_SHE"] });

        SkillSystem skillSystem = new SkillSystem();
        Skills skills = skillSystem.GetSkills("NO");
        DataRow skill = skills.NewRow();
        skill["NAME"] = "Forklift";
        skills.Rows.Add(skill);
        translations = Translation(TranslationTypes.SKILL, skill["ID"], "Truck", null);
        skillSystem.UpdateSkills(skills, ref translations, null);
        new TranslationData().UpdateTranslations(translations);
        skill["NAME"] = "Forklift B";
        // The translations were already written, so the second save only renames the skill, and
        // its translation stays in place.
        skillSystem.UpdateSkills(skills, ref translations, null);
        DataRow readSkill = skillSystem.GetSkills("NO").Rows.Find((int)skill["ID"]);
        Assert.Equal(new object[] { "Forklift B", "Truck" }, new[] { readSkill["NAME"], readSkill["INT_NAME"] });

        ExperienceSystem experienceSystem = new ExperienceSystem();
        Experience experience = experienceSystem.GetExperience("NO");
        // Rows[0] is this row only while the experience list starts out empty.
        experience.Rows.Add(null, "Retail");
        translations = new Translations();
        // An empty translation set is accepted; the later deletion is saved through the same call.
        experienceSystem.UpdateExperience(experience, ref translations, null);
        experience.Rows[0].Delete();
        experienceSystem.UpdateExperience(experience, ref translations, null);
        Assert.Empty(experienceSystem.GetExperience("NO").Rows);
    }

    [Fact]
    public void TranslationsCountriesAndMunicipalitiesLookups()
    {
        Assert.Contains(new TranslationData().GetTranslations().Rows.Cast<DataRow>(), r => (string)r["HE_NAME"] == "Sverige");
        Countries countries = new CountrySystem().GetCountries("NO");
        Assert.Equal("Sverige", countries.Rows.Find("SE")["INT_NAME"]);
        // The rate comes back as a double, so it is compared with 10.0 and not with a decimal.
        Assert.Equal(10.0, countries.Rows.Find("NO")["RATE_TO_EUR"]);

        MunicipalityData data = new MunicipalityData();
        Municipalities municipalities = data.GetMunicipalities();
        // Changes a value on an existing municipality row so the update path runs, not an insert.
        municipalities.Rows.Find(4601)["COST_PERCENTAGE"] = 14.1m;
        data.UpdateMunicipalities(municipalities);
        Assert.Equal(14.1m, data.GetMunicipalities().Rows.Find(4601)["COST_PERCENTAGE"]);
    }

    [Fact]
    public void AppDataReadsVersionSettingsAndUsers()
    {
        AppData data = new AppData();
        Assert.Equal(new Version(1, 23, 3), data.GetDBVersion());

        // Each pay kind gets a different manner, so a mix-up between the three would fail the
        // comparison below.
        data.UpdateSalaryExportSettings(new SalaryExportSettings(SalaryExportManners.Nothing, SalaryExportManners.OnlyDifferences, SalaryExportManners.FullTime));
        SalaryExportSettings salary = data.GetSalaryExportSettings();
        Assert.Equal(new[] { SalaryExportManners.Nothing, SalaryExportManners.OnlyDifferences, SalaryExportManners.FullTime }, new[] { salary.HourlyPayManner, salary.AgreedPayManner, salary.FixedPayManner });

        IssueFilterSettings filter = IssueFilterSettings.GetDefault();
        // Inverting the default guarantees the saved value differs from it, whatever that default
        // is; EarlyArrival is left unchanged to show untouched fields come back as they were.
        filter.CheckBreaks = !filter.CheckBreaks;
        filter.LateDeparture = 17;
        data.UpdateIssueFilterSettings(filter);
        IssueFilterSettings readFilter = data.GetIssueFilterSettings();
        Assert.Equal(new object[] { filter.CheckBreaks, 17, filter.EarlyArrival }, new object[] { readFilter.CheckBreaks, readFilter.LateDeparture, readFilter.EarlyArrival });

        BackupSettings backup = new BackupSettings { AutoBackupEnabled = true, BackupPath = "/var/backups", BackupLastRun = new DateTime(2024, 2, 1, 3, 0, 0) };
        data.UpdateBackupSettings(backup);
        BackupSettings read = data.GetBackupSettings(false);
        // A successful run that was never set reads back as DateTime.MinValue, and Today follows
        // the current date.
        Assert.Equal(new object[] { true, "/var/backups", backup.BackupLastRun, DateTime.MinValue, DateTime.Today }, new object[] { read.AutoBackupEnabled, read.BackupPath, read.BackupLastRun, read.BackupLastSuccessfulRun, read.Today.Date });

        // Two logins belong to the group named BRARALIX and one of them also to the second group,
        // so the count for BRARALIX is 2.
        Exec("INSERT INTO SEC_ACCGROUPS VALUES (1, 'BRARALIX'), (2, 'OTHER'); INSERT INTO SEC_LOGINS_ACCGROUPS VALUES ('anne', 1), ('jon', 1), ('jon', 2)");
        Assert.Equal(2, AppData.CountUsers("BRARALIX", ConnStr));
    }

    [Fact]
    public void AuditLogIsWrittenToTheSecurityTrace()
    {
        // The entry is held in memory and goes to the database only when SaveMemLog runs.
        LogSystem.AddToMemLog("Department", 4711, LogActionType.Updated, "Departments", (object)11);
        LogSystem.SaveMemLog();
        // LogSystem writes to the database of its first caller in the process (a static SecLogData).
        object secLogData = typeof(LogSystem).GetField("secLogData", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        SqlConnection target = (SqlConnection)typeof(SecLogData).GetField("conn", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(secLogData);
        // Keeps the server and credentials from ConnStr but switches the catalog to the one the
        // log connection uses.
        using (SqlConnection c = new SqlConnection(new SqlConnectionStringBuilder(ConnStr) { InitialCatalog = target.Database }.ConnectionString))
        {
            c.Open();
            SqlCommand trace = new SqlCommand("SELECT CONCAT_WS('|', Type, Description) FROM SEC_LOGS WHERE Module = 'department: 4711'", c);
            // The type and table name are written in lower case, and the key values are appended
            // after a colon.
            Assert.Equal("updated|departments: 11", trace.ExecuteScalar());
        }
    }
}
