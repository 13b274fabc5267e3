/*
 * Integration tests for salary export results, cost and statistic sums, export file formats,
 * department installations and built reports, against a database of their own that is filled once
 * per process. The static fields initialize in order so that LoadDatabase can use Db. It inserts
 * one Norwegian employee with an agreement, an absence and a mobile contact, plus stored export
 * results for departments 41 and 42 and one XML export file format. Each test calls Ready, which
 * checks the load, points the process-wide Configuration at this database and applies the desktop
 * settings; most systems here are built without a connection string. Reports are built inside
 * OnNorwegianDesktop so their language follows the nb-NO culture, and the holiday cache is cleared
 * when each test's instance is disposed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JALLEVIO.BRARALIX.BusinessFacade;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.Common.Reports;
using JALLEVIO.BRARALIX.TerminalFacade;
using JALLEVIO.BRARALIX.TerminalFacade.Data;
using Xunit;

/// <summary>
/// Salary export results, statistics, export file formats, reports and department installations on
/// their own database, loaded from db/ and reached through the SQL Server stand-in. Departments 41 and
/// 42 (NO) have stored results for 4 March 2024: 8 agreed and 7.5 paid hours in 41, 4 and 4 in 42,
/// with statistics of 1500 NOK salary and 180 NOK holiday pay.
/// </summary>
public class ExportDataTests : IDisposable
{
    /// <summary>
    /// Initializers run in written order; Loaded must come after Db because its load calls Exec on
    /// it.
    /// </summary>
    static readonly TestDb Db = new TestDb("jallevio_export");
    static readonly string ConnStr = Db.ConnStr;
    static readonly bool Loaded = LoadDatabase();

    static bool LoadDatabase()
    {
        // Norway is the only country and the default, with NOK as currency; the cost sum asks for
        // NOK and the reports read country NO.
        Exec("INSERT INTO COUNTRIES (COUNTRY_CODE, NAME, CURRENCY_NAME, IS_DEFAULT, RATE_TO_EUR) VALUES ('NO', 'Norway', 'NOK', 1, 10)");
        // Only 41 has a FULL_NAME; the contact list report shows it as the department, Shop Oslo.
        Exec("INSERT INTO DEPARTMENTS (DEP_ID, NAME, FULL_NAME) VALUES (41, 'Shop', 'Shop Oslo'), (42, 'Cafe', NULL), (43, 'Office', NULL)");
        // 4101 is the only employee. The results for 4201 below carry name and department columns
        // of their own, with no employee row behind them.
        Exec("INSERT INTO EMPLOYEES (EMPLOYEE_ID, DEP_ID, LAST_NAME, FIRST_NAME, FULL_NAME, COUNTRY_CODE, START_DATE) VALUES (4101, 41, 'Berg', 'Ola', 'Ola Berg', 'NO', '2020-01-01')");
        // The contact type id is taken from the reference data by its MOBILE internal name instead
        // of being written out; the contact list report expects this number as Phone.
        Exec("INSERT INTO EMPLOYEE_CONTACTS (EMPLOYEE_ID, TYPE_ID, VALUE) SELECT 4101, TYPE_ID, '555 12 345' FROM CONTACT_TYPES WHERE INT_NAME = 'MOBILE'");
        Exec("INSERT INTO ABSENCE_REASONS (ID, NAME, NAME_EN, CODE, CODE_EN, TYPE) VALUES (1, 'Syk', 'Sick', 'S', 'S', 1)");
        // The absence spans 5 and 6 March: two days in one absence, which the absence sum report
        // expects as 2 and 1. 5 March is also the sick Tuesday in ShopRegDayPlan.
        Exec("INSERT INTO ABSENCES (EMPLOYEE_ID, REASON_ID, DATE_FROM, DATE_TO) VALUES (4101, 1, '2024-03-05', '2024-03-06')");
        Exec("INSERT INTO AGREEMENTS (ID, EMPLOYEE_ID, NAME, START_DATE, IS_EMPLOYMENT_DATE) VALUES (1, 4101, 'Full time', '2024-01-01', 0)");
        // Monday 0800-1600 in department 41 from 1 January is what the March work plans show for
        // Ola Berg.
        Exec("INSERT INTO AGREEMENT_DETAILS (AGREEMENT_ID, WEEK_NR, DEP_ID, MONDAY) VALUES (1, 1, 41, '0800-1600')");
        // Minutes become hours in the sums. 480 agreed and 450 paid give 8 and 7.5 for 41; 240 and
        // 240 give 4 and 4 for 42. So 4 March sums to 12 agreed and 11.5 paid hours, with
        // STAT_PAY_SUM of 1200 and 480 per department.
        Exec("INSERT INTO EXPORT_RESULTS (RESULT_ID, EMPLOYEE_ID, EMPLOYEE_NAME, COUNTRY_CODE, DEP_ID, DEP_NAME, SALARY_PERIOD, DATE, AGREED_MINUTES, PLANNED_MINUTES, REGISTERED_MINUTES, PAY_MINUTES, STAT_PAY_SUM, STATS_ONLY) VALUES " +
            "(1, 4101, 'Ola Berg', 'NO', 41, 'Shop', 'March 2024', '2024-03-04', 480, 480, 450, 450, 1200, 0), (2, 4201, 'Eva Dahl', 'NO', 42, 'Cafe', 'March 2024', '2024-03-04', 240, 240, 240, 240, 480, 0)");
        // Normal pay adds up to 1000 + 500 = 1500 and holiday pay to 120 + 60 = 180; the holiday
        // rows have zero minutes.
        Exec("INSERT INTO EXPORT_RESULT_STAT_DETAILS (RESULT_ID, ACCOUNT_DESC, MINUTES, PAY_PER_HOUR, PAY_SUM) VALUES (1, 'Normal', 450, 133.33, 1000), (1, 'Extra_VacationPay', 0, 0, 120), (2, 'Normal', 240, 125, 500), (2, 'Extra_VacationPay', 0, 0, 60)");
        // Only result 1 has an export detail: account 100, 450 minutes (7.5 hours) and 1000. The
        // text and XML file test reads these back.
        Exec("INSERT INTO EXPORT_RESULT_DETAILS (RESULT_ID, ACCOUNT_DESC, EXPORT_ACCOUNT_ID, MINUTES, PAY_SUM) VALUES (1, 'Normal', '100', 450, 1000)");
        // Format 7 nests Employee records in Lines and Account details in Accounts, under a
        // Payroll root.
        Exec("INSERT INTO EXPORT_FILES (FILE_ID, NAME, XML_ROOT_TAG, XML_RECORDS_TAG, XML_RECORD_TAG, XML_DETAILS_TAG, XML_DETAIL_TAG) VALUES (7, 'Payroll XML', 'Payroll', 'Lines', 'Employee', 'Accounts', 'Account')");
        // Each account gets two fields, the export account as Nr and the hours as Hours, in that
        // order.
        Exec("INSERT INTO EXPORT_FILE_DETAILS (FILE_ID, ORDER_INDEX, IS_HEADER, DATA_TYPE, FIELD_NAME, XML_TAG) VALUES (7, 1, 0, 'FIELD', 'EXPORT_ACCOUNT_ID', 'Nr'), (7, 2, 0, 'FIELD', 'HOURS', 'Hours')");
        return true;
    }

    // The holidays read here are cached for the whole process; other databases' tests must not see them.
    public void Dispose()
    {
        // xUnit makes a new class instance for each test and disposes it afterwards, so the
        // clearing happens after every test of this class.
        HolidaySystem.ClearGeneratedPeriodHolidays();
    }

    static object Exec(string sql) => Db.Exec(sql);

    /// <summary>
    /// Configuration.ConnectionString is process-wide, so setting it in every test keeps it on this
    /// database even after other classes have set their own.
    /// </summary>
    static void Ready()
    {
        Assert.True(Loaded);
        Configuration.ConnectionString = ConnStr;
        TestDb.OnNorwegianDesktop();
    }

    /// <summary>Builds a report as on a Norwegian desktop, whose regional setting gives the report's language.</summary>
    static T OnNorwegianDesktop<T>(Func<T> build)
    {
        // Only CurrentCulture is swapped. The finally block restores it even when the build
        // throws, so later work on the thread sees the old culture.
        System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("nb-NO");
        try { return build(); }
        finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
    }

    /// <summary>
    /// nameValues alternates column names and values; an odd count throws on the missing last
    /// value. The row is added before it is returned, so an id the table assigned can be read from
    /// it and used to link child rows.
    /// </summary>
    static DataRow Add(DataTable table, params object[] nameValues)
    {
        DataRow row = table.NewRow();
        for (int i = 0; i < nameValues.Length; i += 2) row[(string)nameValues[i]] = nameValues[i + 1];
        table.Rows.Add(row);
        return row;
    }

    [Fact]
    public void CostPlanSumAddsTheStoredResultsOfTheDepartments()
    {
        Ready();
        TerminalInterface terminal = new TerminalInterface(ConnStr);
        CostPlanSumDetails details;
        // Both departments over all of March; only 4 March has results.
        CostPlanSum sum = terminal.GetCostPlanSum(new List<int> { 41, 42 }, new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), "NOK", out details);
        // The sum table is keyed on the date, so Find returns the 4 March row.
        DataRow day = sum.Rows.Find(new DateTime(2024, 3, 4));
        // 8 + 4 agreed hours, 7.5 + 4 paid hours, 1000 + 500 normal pay and 120 + 60 holiday pay.
        Assert.Equal(new[] { 12m, 11.5m, 1500m, 180m }, new[] { day["AGREED_HOURS"], day["PAID_HOURS"], day["SALARY_SUM"], day["EXTRA_VACATION_PAY_SUM"] }.Select(Convert.ToDecimal));
        Assert.Equal(1500d, details.Rows.Cast<DataRow>().Where(r => (string)r["ACCOUNT_DESC"] == "Normal").Sum(r => (double)r["PAY_SUM"]));
        // The string overload with "41" alone gives one row whose 8 agreed hours are 41's share.
        Assert.Equal(8m, Convert.ToDecimal(terminal.GetCostPlanSum("41", new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), "NOK", out details).Rows.Cast<DataRow>().Single()["AGREED_HOURS"]));
    }

    [Fact]
    public void StatisticsSumPerDepartmentAndTranslateAccounts()
    {
        Ready();
        StatisticSystem system = new StatisticSystem();
        // Departments are passed as comma-separated text. Each department's agreed hours are
        // AGREED_MINUTES / 60, and PAY_SUM matches STAT_PAY_SUM.
        ExportResultSum sum = system.GetExportResultSum(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), "41,42");
        Assert.Equal("41:8:1200 42:4:480", string.Join(" ", sum.Rows.Cast<DataRow>().Select(r => string.Format("{0}:{1:0.#}:{2:0.#}", r["DEP_ID"], r["AGREED_HOURS"], r["PAY_SUM"]))));
        ExportResultStatDetailSum details = system.GetExportResultStatDetailSum(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), "41");
        // For 41, Extra_VacationPay has zero hours, so the format leaves the hours out; Normal's
        // 450 minutes show as 7.5 hours next to its 1000.
        Assert.Equal("Extra_VacationPay:120 Normal:1000:7.5", string.Join(" ", details.Rows.Cast<DataRow>().Select(r => string.Format("{0}:{1:0.#}{2}", r["ACCOUNT_DESC"], r["PAY_SUM"], (double)r["HOURS"] > 0 ? ":" + r["HOURS"] : ""))));
        Assert.All(details.Rows.Cast<DataRow>(), r => Assert.False(r.IsNull("ACCOUNT_DESC_TRANSLATED")));
    }

    [Fact]
    public void ExportResultsAreSavedLockedReplacedAndUnlocked()
    {
        Ready();
        ExportSystem system = new ExportSystem(false);
        DataTable period = new DataTable();
        // The salary period row is built by hand with start, end and internal name, the form
        // UpdateExportResults receives it in.
        period.Columns.Add("START_DATE", typeof(DateTime)); period.Columns.Add("END_DATE", typeof(DateTime)); period.Columns.Add("FULL_NAME_INT", typeof(string));
        DataRow salaryPeriod = period.Rows.Add(new DateTime(2024, 4, 1), new DateTime(2024, 4, 30), "April 2024");
        // The second pass stores the same employee and day with 451 pay minutes; the assertions
        // expect it to replace the first pass, not add to it.
        for (int run = 0; run < 2; run++)
        {
            ExportResults results = new ExportResults();
            ExportResultDetails details = new ExportResultDetails(), statDetails = new ExportResultDetails();
            DataRow result = results.AddNewRow(4301, "Ola Berg", null, "NO", 43, "E43", "Office", "April 2024", new DateTime(2024, 4, 2), false);
            result["PAY_MINUTES"] = 450 + run;
            // Detail and statistic detail rows point at the result through its RESULT_ID, which
            // the result row holds before saving.
            details.AddNewRow((int)result["RESULT_ID"], "Normal", DBNull.Value, 1, "100", TimeSpan.FromMinutes(450), "0800-1530", 200, 1500);
            statDetails.AddNewRow((int)result["RESULT_ID"], "Normal", DBNull.Value, 1, "100", TimeSpan.FromMinutes(450), "0800-1530", 200, 1500);
            system.UpdateExportResults(43, results, details, statDetails, salaryPeriod, false);
        }
        ExportResults stored = system.GetExportResults(4301, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30), false, false);
        // A single row with 451 shows that the second pass replaced the first.
        Assert.Equal(451, (int)stored.Rows.Cast<DataRow>().Single()["PAY_MINUTES"]);
        Assert.Equal(1500d, (double)system.GetExportResultDetails(4301, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30), false).Rows.Cast<DataRow>().Single()["PAY_SUM"]);
        Assert.Single(system.GetExportResultStatDetails(4301, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30), false).Rows);
        Assert.True(system.GetExportedEmployees("April 2024").ContainsKey(4301));
        Assert.True(system.GetExportedEmployeeDates(4301, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30)).ContainsKey(new DateTime(2024, 4, 2)));
        // The employee list is passed as an enumerator over boxed ints; 4101 has no April results,
        // so only 4301 is expected.
        Assert.True(system.GetExportedEmployeeListDates(new ArrayList { 4301, 4101 }.GetEnumerator(), new DateTime(2024, 4, 1), new DateTime(2024, 4, 30)).ContainsKey(4301));
        Assert.True(system.CheckEmployeeDatesExported(4301, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30)));
        // Unlocking clears the exported mark for 4301 in April, but the read with its last flag
        // true still finds the result row.
        system.UnlockEmployeeListExportResults(43, new List<EmployeeRecord> { new EmployeeRecord(4301, "Ola Berg") }, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30));
        Assert.False(system.CheckEmployeeDatesExported(4301, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30)));
        Assert.Single(system.GetExportResults(4301, new DateTime(2024, 4, 1), new DateTime(2024, 4, 30), false, true).Rows);
    }

    [Fact]
    public void ExportFileFormatsAreSavedWithTheirFields()
    {
        Ready();
        ExportFileSystem system = new ExportFileSystem();
        ExportFiles files = system.GetExportFiles();
        ExportFileDetails fields = system.GetExportFileDetails();
        // The new file row's FILE_ID, assigned by the table before saving, is given to the field
        // row so the two stay linked.
        DataRow file = Add(files, "NAME", "Payroll", "RECORD_SEPARATOR", ";", "ADD_COL_NAMES", true);
        Add(fields, "FILE_ID", file["FILE_ID"], "ORDER_INDEX", 1, "DATA_TYPE", "FIELD", "FIELD_NAME", "EMPLOYEE_ID");
        system.UpdateExportFiles(files, fields);
        // The saved file is found by name; Payroll differs from the fixture's Payroll XML, so
        // Single holds.
        int fileID = (int)system.GetExportFiles().Rows.Cast<DataRow>().Single(r => (string)r["NAME"] == "Payroll")["FILE_ID"];
        // The field is found under the stored id, so the link followed the file through the save.
        Assert.Equal("EMPLOYEE_ID", system.GetExportFileDetails().Rows.Cast<DataRow>().Single(r => (int)r["FILE_ID"] == fileID)["FIELD_NAME"]);
    }

    [Fact]
    public void ExportStatisticsReportsGetTheSumsAndTheirParameters()
    {
        Ready();
        StatisticSystem statistics = new StatisticSystem();
        // Same period and departments as the statistics test, and so the same sums.
        ExportResultSum sum = statistics.GetExportResultSum(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), "41,42");
        ExportResultStatDetailSum details = statistics.GetExportResultStatDetailSum(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), "41,42");
        Countries countries = new CountrySystem().GetCountries("NO");
        // Both reports are built under nb-NO, and the Language parameter comes out as NO.
        ReportDefinition report = OnNorwegianDesktop(() => new ReportSystem().BuildExportStatSumReport(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), sum, countries));
        ReportDefinition detailReport = OnNorwegianDesktop(() => new ReportSystem().BuildExportStatDetailSumReport(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), false, new DataView(details), countries));
        DataView data = (DataView)report.DataSources.Single(d => d.Name == "reportData_EXPORT_SUM").Value;
        Assert.Equal("41:8:1200 42:4:480", string.Join(" ", data.Cast<DataRowView>().Select(r => string.Format("{0}:{1:0.#}:{2:0.#}", r["DEP_ID"], r["AGREED_HOURS"], r["PAY_SUM"]))));
        Assert.Contains(report.Parameters, p => p.Name == "Language" && p.Values[0] == "NO");
        Assert.Contains(report.Parameters, p => p.Name == "CurrencySign" && p.Values[0] == "kr");
        DataView detailData = (DataView)detailReport.DataSources.Single(d => d.Name == "reportData_EXPORT_SUM_DETAILS").Value;
        Assert.Equal(1500d, detailData.Cast<DataRowView>().Where(r => (string)r["ACCOUNT_DESC"] == "Normal").Sum(r => (double)r["PAY_SUM"]));
        // OnlyTotals carries the false argument given above, as text.
        Assert.Contains(detailReport.Parameters, p => p.Name == "OnlyTotals" && p.Values[0] == "False");
        // The test fails if building either local report throws.
        report.ToLocalReport();
        detailReport.ToLocalReport();
    }

    [Fact]
    public void DepartmentInstallationsAreSavedWithLicencesDetailsLogAndInvoices()
    {
        Ready();
        DepartmentSystem system = new DepartmentSystem();
        DepInstalls installs = system.GetDepInstalls(41);
        DepInstallLicenses licenses = system.GetDepInstallLicenses(41);
        DepInstallDetails details = system.GetDepInstallDetails(41);
        DepInstallLog log = system.GetDepInstallLog(41);
        DepInstallInvoices invoices = system.GetDepInstallInvoices(41);
        // The install row's INSTALL_ID, assigned in the table, links all four child tables before
        // anything is saved.
        DataRow install = Add(installs, "DEP_ID", 41, "NAME", "Till");
        Add(licenses, "INSTALL_ID", install["INSTALL_ID"], "LICENSE_KEY", "K-1", "TYPE", "Terminal");
        Add(details, "INSTALL_ID", install["INSTALL_ID"], "NAME", "IP", "VALUE", "127.0.0.1");
        Add(log, "INSTALL_ID", install["INSTALL_ID"], "NOTE", "Set up", "USER", "lead", "DATE", new DateTime(2024, 3, 1));
        Add(invoices, "INSTALL_ID", install["INSTALL_ID"], "DATE", new DateTime(2024, 3, 2), "AMOUNT", 990m, "STATUS", "Paid");
        // The same type, name and status typed again with a leading space
        Add(licenses, "INSTALL_ID", install["INSTALL_ID"], "LICENSE_KEY", "K-2", "TYPE", " terminal");
        Add(details, "INSTALL_ID", install["INSTALL_ID"], "NAME", " IP", "VALUE", "10.0.0.1");
        Add(invoices, "INSTALL_ID", install["INSTALL_ID"], "DATE", new DateTime(2024, 4, 2), "AMOUNT", 990m, "STATUS", " paid");
        // One call saves the install together with all its child rows.
        system.UpdateDepInstalls(installs, licenses, details, log, invoices);
        int installID = (int)system.GetDepInstalls(41).Rows.Cast<DataRow>().Single()["INSTALL_ID"];
        // The children are found under the id the install got in the database.
        Assert.Equal(installID, (int)system.GetDepInstallLicenses(41).Rows[0]["INSTALL_ID"]);
        Assert.Equal("127.0.0.1", system.GetDepInstallDetails(41).Rows[0]["VALUE"]);
        Assert.Equal("Set up", system.GetDepInstallLog(41).Rows[0]["NOTE"]);
        Assert.Equal(990m, (decimal)system.GetDepInstallInvoices(41).Rows[0]["AMOUNT"]);
        // Installs are per department; 42 has none.
        Assert.Empty(system.GetDepInstalls(42).Rows);
        // Each lookup is keyed on trimmed lowercase text: 'terminal' for 'Terminal' and '
        // terminal', and likewise for IP and Paid.
        Assert.True(system.FindDistinctLicenseTypes().ContainsKey("terminal"));
        Assert.True(system.FindDistinctDetailNames().ContainsKey("ip"));
        Assert.True(system.FindDistinctInvoiceStatuses().ContainsKey("paid"));
    }

    [Fact]
    public void ExportFileTextIsBuiltAsTextAndXmlAndNamed()
    {
        Ready();
        ExportSystem system = new ExportSystem(false);
        ExportFileSystem files = new ExportFileSystem();
        ExportResults results = system.GetExportResults(4101, new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), false, false);
        ExportResultDetails details = system.GetExportResultDetails(4101, new DateTime(2024, 3, 1), new DateTime(2024, 3, 31), false);
        string display, root;
        bool isXml;
        // File id -1 with no format tables gives the plain text form: name, department, account,
        // hours to two decimals and amount. The 450 minutes show as 7.50.
        string text = system.BuildAsciiFile(-1, null, null, results, details, out display, out isXml, out root);
        Assert.Equal("Ola Berg, Shop:          Normal [7.50 hours] = 1000.00", text);
        // Format 7 is XML; the account detail's Nr and Hours come out indented inside Account.
        string xml = system.BuildAsciiFile(7, files.GetExportFiles(), files.GetExportFileDetails(), results, details, out display, out isXml, out root);
        Assert.True(isXml);
        Assert.Contains("<Account>" + Environment.NewLine + "               <Nr>100</Nr>" + Environment.NewLine + "               <Hours>7.5</Hours>", xml);
        // An account text with an ampersand still gives a well-formed file.
        ExportFileDetails fields = files.GetExportFileDetails();
        // Maps the Nr tag to the account text instead of the account id.
        fields.Rows.Cast<DataRow>().Single(r => "Nr".Equals(r["XML_TAG"]))["FIELD_NAME"] = "ACCOUNT_DESC";
        details.Rows[0]["ACCOUNT_DESC"] = "Evening & night";
        xml = system.BuildAsciiFile(7, files.GetExportFiles(), fields, results, details, out display, out isXml, out root);
        // XDocument.Parse fails on an unescaped ampersand; reading the element back yields the
        // text unescaped.
        Assert.Equal("Evening & night", XDocument.Parse(xml).Descendants("Nr").Single().Value);
        string name;
        // The tokens are replaced: <yyyy> by 2024 and <mm> by 03, both from 31 March, and <d> by
        // the department code E41.
        Assert.True(ExportSystem.BuildAsciiFileName("salary_<yyyy>_<mm>_<d>.txt", new DateTime(2024, 3, 31), "March", "March 2024", "March 2024", "E41", "Shop", out name));
        Assert.Equal("salary_2024_03_E41.txt", name);
    }

    [Fact]
    public void ContactListReportGetsTheSelectedFieldsOfTheEmployees()
    {
        Ready();
        ContactListReportUIParams parameters = new ContactListReportUIParams(false);
        // The defaults set the selected fields, and the report below expects six of them.
        parameters.LoadDefaultValues();
        Departments departments = new DepartmentSystem().GetDepartments();
        // With department record 41, the Department column comes out as the full name, Shop Oslo.
        DataTable contacts = new EmployeeSystem().GetEmployeeListContactListData(new EmployeeSystem().GetEmployees(4101).Rows.Cast<DataRow>().ToList(), parameters.SelectedFields,
            departments, false, new DepartmentRecord(41, "Shop"), new ContactSystem().GetContactTypes("NO"), new PositionSystem().GetPositions("NO"));
        ReportDefinition report = OnNorwegianDesktop(() => new ReportSystem().BuildContactListReport("Shop", contacts, parameters));
        DataRowView row = ((DataView)report.DataSources.Single(d => d.Name == "ContactDS_Contacts").Value).Cast<DataRowView>().Single();
        // Phone is the MOBILE contact inserted by the fixture.
        Assert.Equal("Ola Berg Shop Oslo 555 12 345", string.Join(" ", row["FirstName"], row["LastName"], row["Department"], row["Phone"]));
        Assert.Contains(report.Parameters, p => p.Name == "FieldCount" && p.Values[0] == "6");
        report.ToLocalReport();
    }

    [Fact]
    public void AbsenceSumReportGetsTheEmployeesAbsenceSums()
    {
        Ready();
        // March for 4101 holds the one sick absence of 5 and 6 March.
        AbsenceReasons sum = new AbsenceSystem().GetEmployeeAbsenceReasonSum(4101, new DateTime(2024, 3, 1), new DateTime(2024, 3, 31));
        AbsenceSumReportUIParams parameters = new AbsenceSumReportUIParams(false);
        parameters.LoadDefaultValues();
        ReportDefinition report = OnNorwegianDesktop(() => new ReportSystem().BuildAbsenceSumReport("Ola Berg", sum, parameters));
        // This report's data source is a DataTable, unlike the DataView of the other reports, so
        // the cast differs.
        DataRow reason = ((DataTable)report.DataSources.Single(d => d.Name == "reportData_ABSENCE_SUM").Value).Rows.Cast<DataRow>().Single();
        // Code S, two days, one absence.
        Assert.Equal("S 2 1", string.Join(" ", reason["CODE"], reason["DAY_COUNT"], reason["ABSENCE_COUNT"]));
        Assert.Contains(report.Parameters, p => p.Name == "Logo_Path");
        report.ToLocalReport();
    }

    [Fact]
    public void WorkPlanReportGetsTheDepartmentsWeekPlan()
    {
        Ready();
        Positions positions = new PositionSystem().GetPositions("NO");
        // 4 to 10 March 2024 runs Monday to Sunday in week 10.
        DatePeriod week = new DatePeriod(new DateTime(2024, 3, 4), new DateTime(2024, 3, 10));
        Plan plan = new WorkPlanSystem().GetDepartmentWorkPlan(41, positions, week.StartDate, week.EndDate);
        PlanReportUIParams parameters = new PlanReportUIParams(false);
        parameters.LoadDefaultValues();
        parameters.SelectedDepartment = new DepartmentRecord(41, "Shop");
        ReportDefinition report = OnNorwegianDesktop(() => new ReportSystem().BuildPlanReport(plan, new DepartmentSystem().GetDepartments(), new Hashtable(), new Absences(), new AbsenceReasons(), parameters, week));
        DataTable data = (DataTable)report.DataSources.Single(d => d.Name == "WorkPlanDS_WeekPlan").Value;
        DataRow row = data.Rows.Cast<DataRow>().Single();
        Assert.Equal("10 Ola Berg 0800-1600 1 0", string.Join(" ", row["WeekNr"], row["EmployeeName"], ((string)row["Monday"]).Trim(), row["MondayHours"], row["TuesdayHours"]));
        Assert.Contains(report.Parameters, p => p.Name == "MondayText");
        report.ToLocalReport();
    }

    [Fact]
    public void WorkReportGetsTheMonthsWorkMatrix()
    {
        Ready();
        DatePeriod month = new DatePeriod(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31));
        // The whole of March has four Mondays, the 4th, 11th, 18th and 25th, each 0800-1600.
        Plan plan = new WorkPlanSystem().GetDepartmentWorkPlan(41, new PositionSystem().GetPositions("NO"), month.StartDate, month.EndDate);
        WorkReportUIParams parameters = new WorkReportUIParams(false);
        parameters.LoadDefaultValues();
        ReportDefinition report = OnNorwegianDesktop(() => new ReportSystem().BuildWorkReport(parameters, plan, plan, new Absences(), new AbsenceReasons(), new Hashtable(), new DepartmentRecord(41, "Shop"), month));
        // Cells are picked by employee number and column; with one employee, column 4 holds the 8
        // hours that match 4 March.
        DataTable data = (DataTable)report.DataSources.Single(d => d.Name == "WORK_MATRIX").Value;
        // Four Mondays of eight hours: 4 days and 32 hours in the employee's total columns.
        Assert.Equal("8 4 32", string.Join(" ", new[] { 4, 32, 33 }.Select(col => data.Rows.Cast<DataRow>().Single(r => (int)r["EMPLOYEE_NR"] == 1 && (int)r["COL_NR"] == col)["DATA"])));
        report.ToLocalReport();
    }

    [Fact]
    public void WeekSumReportGetsThePlannedWorkHours()
    {
        Ready();
        DatePeriod week = new DatePeriod(new DateTime(2024, 3, 4), new DateTime(2024, 3, 10));
        Plan plan = new WorkPlanSystem().GetDepartmentWorkPlan(41, new PositionSystem().GetPositions("NO"), week.StartDate, week.EndDate);
        PlanReportUIParams parameters = new PlanReportUIParams(false);
        parameters.LoadDefaultValues();
        parameters.SelectedDepartment = new DepartmentRecord(41, "Shop");
        // The salary calculation of the week, as the client hands it on: 7.5 paid hours and 1200 NOK on Monday.
        CalcSalaries salaries = new CalcSalaries(week.StartDate, week.EndDate);
        // FindAddRow gives the employee's row for department 41; the row is passed by ref to the
        // update that writes Monday's figures.
        DataRow salary = salaries.FindAddRow(4101, 41);
        salaries.UpdateRowItemValues(ref salary, week.StartDate, 1200, TimeSpan.FromHours(7.5), null);
        ReportDefinition report = OnNorwegianDesktop(() => new ReportSystem().BuildWeekSumReport(plan, new DepartmentSystem().GetDepartments(), new Hashtable(), new Absences(), new AbsenceReasons(),
            salaries, new Budget(), new BudgetRealSale(), parameters, week, new CountrySystem().GetCountries("NO"), false));
        DataTable data = (DataTable)report.DataSources.Single(d => d.Name == "WorkPlanDS_WeekPlan").Value;
        DataRow hours = data.Rows.Cast<DataRow>().Single(r => (string)r["RowType"] == "Hours"), summary = data.Rows.Cast<DataRow>().Single(r => (string)r["RowType"] == "Summary");
        // Both the employee's hours row and the summary row show the 7.5 paid hours as 07:30.
        Assert.Equal("Ola Berg 07:30 07:30", string.Join(" ", hours["Name"], hours["PayHours"], summary["PayHours"]));
        // Under nb-NO the amount gets a decimal comma and a group separator, so only its end,
        // 200,00, is compared.
        Assert.EndsWith("200,00", (string)summary["Salary"]);
        report.ToLocalReport();
        // The definition's data set declares the columns of the table 003 hands it.
        XDocument definition = XDocument.Load(typeof(ReportDefinition).Assembly.GetManifestResourceStream(report.Path));
        // Assert.Equal on two sequences compares them in order, so the columns must match the
        // DataField values one for one and in the same order.
        Assert.Equal(data.Columns.Cast<DataColumn>().Select(c => c.ColumnName), definition.Descendants().Single(e => e.Name.LocalName == "DataSet" && (string)e.Attribute("Name") == "WorkPlanDS_WeekPlan")
            .Descendants().Where(e => e.Name.LocalName == "DataField").Select(e => e.Value));
    }

    /// <summary>
    /// The registration day plan of 4-5 March in the Shop, as the client hands it on: Ola Berg's row of the work plan,
    /// Monday registered 08:00-16:30 on an 08:00-16:00 plan (1000 NOK normal time, 100 NOK for the half hour more,
    /// an issue over flex time), Tuesday sick (800 NOK).
    /// </summary>
    static RegDayPlan ShopRegDayPlan()
    {
        // The plan covers Monday 4 and Tuesday 5 March; its single row is Ola Berg's.
        DateTime monday = new DateTime(2024, 3, 4), tuesday = monday.AddDays(1);
        Plan plan = new WorkPlanSystem().GetDepartmentWorkPlan(41, new PositionSystem().GetPositions("NO"), monday, tuesday);
        RegDayPlan regDayPlan = new RegDayPlan(monday, tuesday);
        // FindAddRow creates the employee's row under the department name; each day is then a
        // column named by its ISO date.
        DataRow row = regDayPlan.FindAddRow(plan.Rows.Cast<DataRow>().Single(), "Shop");
        row["2024-03-04"] = new RegDaySpec
        {
            Agreed = "0800-1600", AgreedTime = TimeSpan.FromHours(8), Planned = "0800-1600", PlannedTime = TimeSpan.FromHours(8),
            Registered = "0800-1630", RegisteredTime = TimeSpan.FromHours(8.5), WorkedTime = TimeSpan.FromHours(8.5), PaidTime = TimeSpan.FromHours(8.5), BalanceTime = TimeSpan.FromHours(0.5),
            Issues = new List<TimeIssue> { new TimeIssue("Over flex time", IssueType.FlexTime, true, false) },
            PayPeriods = new List<PayPeriod> { new PayPeriod("0800-1600") { CalculatedSalary = 1000 }, new PayPeriod("1600-1630", PayPeriodTypes.MoreTime, "MoreTime") { CalculatedSalary = 100 } },
            ExtraPayReportItems = new List<ExtraPayReportItem>()
        };
        // The sick period's data list gets Tuesday's stored absence, read from the fixture, so the
        // reports can reach its reason.
        PayPeriod sick = new PayPeriod("0800-1600", PayPeriodTypes.Absence, "Absence 100%") { CalculatedSalary = 800 };
        sick.DataList.Add(new AbsenceSystem().GetEmployeeAbsences(4101, tuesday).Rows[0]);
        // Tuesday has only paid time, with no agreed, planned or registered values.
        row["2024-03-05"] = new RegDaySpec { PaidTime = TimeSpan.FromHours(8), Issues = new List<TimeIssue>(), PayPeriods = new List<PayPeriod> { sick }, ExtraPayReportItems = new List<ExtraPayReportItem>() };
        return regDayPlan;
    }

    [Fact]
    public void RegistrationAndSalaryReportsListTheDaysWithTheirSums()
    {
        Ready();
        RegReportUIParams parameters = new RegReportUIParams(false);
        parameters.LoadDefaultValues();
        // Counting the time bank from 26 February instead of the employment date is what brings in
        // the week before.
        parameters.TBFromEmploymentDate = false;
        parameters.TBFromDate = new DateTime(2024, 2, 26);
        IssueFilterSettings filter = new IssueFilterSettings();
        filter.LoadDefaultValues();
        RuleSetSystem rules = new RuleSetSystem();
        RuleSetEditions editions = rules.GetRuleSetEditions();
        RuleDefs defs = rules.GetRuleDefs();
        FlexRuleSetEditions flex = new FlexRuleSystem().GetFlexRuleSetEditions();
        AbsenceReasons reasons = new AbsenceSystem().GetAbsenceReasons();
        // Each build calls ShopRegDayPlan afresh, so the two reports do not share one plan object.
        ReportDefinition regReport = OnNorwegianDesktop(() => new ReportSystem().BuildRegReport(DepType.Department, new DepartmentRecord(41, "Shop"), ShopRegDayPlan(), reasons, editions, defs, flex, parameters, filter));
        ReportDefinition salReport = OnNorwegianDesktop(() => new ReportSystem().BuildSalReport(DepType.Department, new DepartmentRecord(41, "Shop"), ShopRegDayPlan(), reasons, editions, defs, flex, parameters, filter));
        Func<ReportDefinition, DataRow[]> rows = report => ((DataTable)report.DataSources.Single(d => d.Name == "reportData_REG_REP_REGS").Value).Rows.Cast<DataRow>().ToArray();
        // Rows 0 and 1 are the two days and row 2 the employee's sum, as the assertions read them.
        DataRow[] regRows = rows(regReport), salRows = rows(salReport);
        Assert.Equal("Over flex time", ((string)regRows[0]["Issues"]).Trim());
        // The employee's sums of the two days; the registration report adds the time bank before the period:
        // -8:00 for the unworked Monday of 26 February, plus the half hour more.
        foreach (DataRow sum in new[] { regRows[2], salRows[2] })
            Assert.Equal("True 08:00 16:30 16:30 +00:30", string.Join(" ", sum["IsSum"], sum["Plan"], sum["Worked"], sum["SalaryTimes"], (string)sum["BalanceSign"] + sum["Balance"]));
        // -8:00 + 0:30 gives -07:30, shown in the registration report only; the salary report
        // leaves the column null.
        Assert.Equal("-07:30", regRows[2]["SalaryTypes"]);
        Assert.True(salRows[2].IsNull("SalaryTypes"));
        Assert.Contains(salReport.Parameters, p => p.Name == "IsSalaryReport" && p.Values[0] == "True");
        regReport.ToLocalReport();
        salReport.ToLocalReport();
    }

    [Fact]
    public void CostReportBreaksTheDaysDownBySalaryTypeWithTheirAccounts()
    {
        Ready();
        // The salary accounts are added in this test: normal pay goes to export account 100, and
        // absence pay with pay period name '1' goes to 500.
        Exec("INSERT INTO SALARY_ACCOUNTS (ACCOUNT_TYPE, PAY_PERIOD_TYPE, PAY_PERIOD_NAME, INTERN_ACCOUNT_ID, EXPORT_ACCOUNT_ID) VALUES ('Salary', 'Normal', NULL, 1, '100'), ('Salary', 'Absence', '1', 2, '500')");
        CostReportUIParams parameters = new CostReportUIParams(false);
        parameters.LoadDefaultValues();
        // The salary accounts are read through the data access class directly.
        ReportDefinition report = OnNorwegianDesktop(() => new ReportSystem().BuildCostReport(DepType.Department, new DepartmentRecord(41, "Shop"), ShopRegDayPlan(),
            new AbsenceSystem().GetAbsenceReasons(), new JALLEVIO.BRARALIX.DataAccess.SalaryAccountData().GetSalaryAccounts(), new CountrySystem().GetCountries("NO"), parameters));
        DataRowView[] rows = ((DataView)report.DataSources.Single(d => d.Name == "reportData_COST_REP_DATA").Value).Cast<DataRowView>().ToArray();
        // Monday's normal time (agreed, paid and account on its row) and half hour more, Tuesday's sick pay on the absence account.
        Assert.Equal("100:8:8:1000 ::0.5:100 500::8:800", string.Join(" ", rows.Where(r => !r.Row.IsNull("Paid")).Select(r => string.Format("{0}:{1}:{2}:{3}", r["ExportAccount"], r["Agreed"], r["Paid"], r["Salary"]))));
        // 1000 + 100 + 800 = 1900 across all rows that have a salary.
        Assert.Equal(1900d, rows.Where(r => !r.Row.IsNull("Salary")).Sum(r => (double)r["Salary"]));
        report.ToLocalReport();
    }
}
