/*
 * Builds report definitions for registration, salary, cost, absence sum, work plan, work, week
 * sum, export statistics and contact list reports. Most public Build methods follow one path:
 * create a ReportDefinition for an embedded RDLC resource, set a caption, hand the incoming plan,
 * registration and absence data to a private builder that reshapes it into a report table, then
 * register that table as a data source and localized captions as parameters. The builders read day
 * cells from plan rows by column name, using the date in yyyy-MM-dd form, and walk from StartDate
 * to EndDate one day at a time. The class has no fields: helpers pass running state through ref
 * and out parameters and local Hashtables. Money values are converted according to the shared
 * Options.ConvertToCurrency setting.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Collections;
using System.IO;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.BusinessRules;
using JALLEVIO.BRARALIX.Common.Reports;
using static JALLEVIO.BRARALIX.Common.Configuration;
using System.Globalization;

namespace JALLEVIO.BRARALIX.BusinessFacade
{
    /// <summary>
    /// Has no fields, so every Build call works only on its arguments plus the static Options,
    /// Resources, CommonFunctions and StatusSender members. Public methods return a filled
    /// ReportDefinition; the private methods only shape DataTables for them.
    /// </summary>
    public class ReportSystem
    {
	// ***** Registration report ***** //

        public ReportDefinition BuildRegReport(DepType depType, DepartmentRecord selDepartment, RegDayPlan regDayPlan, AbsenceReasons absenceReasons, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions, RegReportUIParams parameters, IssueFilterSettings issueFilter)
        {
            // The registration and salary reports share one RDLC layout and one data builder.
            // Passing true for withTimeBank below makes each employee's sum row also carry a time
            // bank balance; BuildSalReport passes false.
            ReportDefinition reportDef = new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.RegistrationReport.rdlc");

            // With no day plan loaded, the caption uses the Empty form without dates: "<Empty> -
            // <department> <report name>". Otherwise it reads "<department> <report name> (<start>
            // - <end>)" with culture short dates. selDepartment is read in both cases, so it must
            // not be null.
            string displayName = regDayPlan != null ?
                getDisplayName(selDepartment.DepartmentName, Resources.GetString("RegReport"), regDayPlan.StartDate, regDayPlan.EndDate) :
                getDisplayNameEmpty(selDepartment.DepartmentName, Resources.GetString("RegReport"));

            reportDef.DisplayName = displayName;

            // The returned table holds day rows and one sum row per employee. The layout receives
            // it under the data source name below, and that name has to match the dataset name
            // declared inside the RDLC.
            RegReportRegs regReportData = buildRegReportData(
                depType,
                regDayPlan,
                absenceReasons,
                ruleSetEditions,
                ruleDefs,
                flexRuleSetEditions,
                parameters,
                issueFilter,
                true);

            // Data source and parameter names are looked up by name in the report layout, so
            // renaming one here without changing the RDLC leaves that field or caption unbound.
            reportDef.AddDataSource("reportData_REG_REP_REGS", regReportData);
            reportDef.AddParameter("Report_Caption", displayName);
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("Employee", Resources.GetString("Employee"));
            reportDef.AddParameter("Department", Resources.GetString("Department"));
            reportDef.AddParameter("Sum", Resources.GetString("Sum"));
            reportDef.AddParameter("Date_Col", Resources.GetString("Date"));
            reportDef.AddParameter("Planned_Col", Resources.GetString("Planned"));
            reportDef.AddParameter("Worked_Col", Resources.GetString("RegTime"));
            reportDef.AddParameter("Balance_Col", CommonFunctions.Translate("TB"));
            reportDef.AddParameter("Issues_Col", Resources.GetString("RegIssues"));
            reportDef.AddParameter("Salaries_Col", Resources.GetString("SalaryAccounts"));
            reportDef.AddParameter("Logo_Path", parameters.LogoPath);
            reportDef.AddParameter("PaidTime_Col", Resources.GetString("PaidTime"));
            // Language is the culture country code of the machine and is passed alongside the
            // already localized caption strings.
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            return reportDef;
        }

        public ReportDefinition BuildSalReport(DepType depType, DepartmentRecord selDepartment, RegDayPlan regDayPlan, AbsenceReasons absenceReasons, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions, RegReportUIParams parameters, IssueFilterSettings issueFilter)
        {
            // Mirrors BuildRegReport, with the same layout, caption and captions. The differences
            // are withTimeBank false, so sum rows skip the time bank calculation and its status
            // messages, and the IsSalaryReport parameter added below.
            ReportDefinition reportDef = new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.RegistrationReport.rdlc");

            string displayName = regDayPlan != null ?
                getDisplayName(selDepartment.DepartmentName, Resources.GetString("RegReport"), regDayPlan.StartDate, regDayPlan.EndDate) :
                getDisplayNameEmpty(selDepartment.DepartmentName, Resources.GetString("RegReport"));

            reportDef.DisplayName = displayName;

            RegReportRegs regReportData = buildRegReportData(
                depType,
                regDayPlan,
                absenceReasons,
                ruleSetEditions,
                ruleDefs,
                flexRuleSetEditions,
                parameters,
                issueFilter,
                false);

            reportDef.AddDataSource("reportData_REG_REP_REGS", regReportData);
            reportDef.AddParameter("Report_Caption", displayName);
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("Employee", Resources.GetString("Employee"));
            reportDef.AddParameter("Department", Resources.GetString("Department"));
            reportDef.AddParameter("Sum", Resources.GetString("Sum"));
            reportDef.AddParameter("Date_Col", Resources.GetString("Date"));
            reportDef.AddParameter("Planned_Col", Resources.GetString("Planned"));
            reportDef.AddParameter("Worked_Col", Resources.GetString("RegTime"));
            reportDef.AddParameter("Balance_Col", CommonFunctions.Translate("TB"));
            reportDef.AddParameter("Issues_Col", Resources.GetString("RegIssues"));
            reportDef.AddParameter("Salaries_Col", Resources.GetString("SalaryAccounts"));
            reportDef.AddParameter("Logo_Path", parameters.LogoPath);
            reportDef.AddParameter("PaidTime_Col", Resources.GetString("PaidTime"));
            // true.ToString() yields the string "True"; report parameters here are passed as
            // strings, and the layout can test this one to switch to salary mode.
            reportDef.AddParameter("IsSalaryReport", true.ToString());
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            return reportDef;
        }

        // ***** Cost report ***** //

        public ReportDefinition BuildCostReport(DepType depType, DepartmentRecord selDepartment, RegDayPlan regDayPlan, AbsenceReasons absenceReasons, SalaryAccounts salaryAccounts, Countries countries, CostReportUIParams parameters)
        {
            // The cost report gets a DataView sorted on the Sorting column rather than a raw
            // table, built by buildCostReportData from the same RegDayPlan as the registration
            // report.
            ReportDefinition reportDef = new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.CostReport.rdlc");

            string displayName = regDayPlan != null ?
                getDisplayName(selDepartment.DepartmentName, Resources.GetString("CostReport"), regDayPlan.StartDate, regDayPlan.EndDate) :
                getDisplayNameEmpty(selDepartment.DepartmentName, Resources.GetString("CostReport"));

            reportDef.DisplayName = displayName;

            // Unlike the registration builder, this builder reads the plan rows in table order;
            // any ordering the report shows comes from the view's sort and the layout.
            DataView costReportData = buildCostReportData(
                depType,
                regDayPlan,
                absenceReasons,
                salaryAccounts,
                countries,
                parameters
                );

            reportDef.AddDataSource("reportData_COST_REP_DATA", costReportData);
            reportDef.AddParameter("Report_Caption", displayName);
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("Employee", Resources.GetString("Employee"));
            reportDef.AddParameter("Department", Resources.GetString("Department"));
            reportDef.AddParameter("TotalSum", Resources.GetString("TotalCost"));
            reportDef.AddParameter("TotalSalarySum", Resources.GetString("TotalSalaryCost"));
            reportDef.AddParameter("TotalExtraPaySum", Resources.GetString("TotalExtraPayCost"));
            reportDef.AddParameter("Logo_Path", parameters.LogoPath);
            // GroupBy is passed through unchanged from the UI parameters, so the layout chooses
            // its grouping from that value.
            reportDef.AddParameter("GroupBy", parameters.GroupBy);
            reportDef.AddParameter("SalaryNr", Resources.GetString("SalaryNr"));
            reportDef.AddParameter("GrandTotal", Resources.GetString("GrandTotal"));
            reportDef.AddParameter("SalaryType_Col", Resources.GetString("SalaryType"));
            reportDef.AddParameter("Agreed_Col", Resources.GetString("AgreedTime"));
            reportDef.AddParameter("Planned_Col", Resources.GetString("PlannedTime"));
            reportDef.AddParameter("Registered_Col", Resources.GetString("RegTime"));
            reportDef.AddParameter("Paid_Col", Resources.GetString("PaidTime"));
            reportDef.AddParameter("Salary_Col", Resources.GetString("Salary"));
            reportDef.AddParameter("Timebank_Col", Resources.GetString("Timebank"));
            reportDef.AddParameter("ExportAccount_Col", Resources.GetString("ExportAccount"));
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            // CurrencySign is added only when a conversion currency is configured. Without
            // conversion this method adds no CurrencySign parameter at all.
            if (Options.ConvertToCurrency != null)
            {
                DataRow countryRow;
                string convertedCountryCode = null;

                // Search country by currency.
                //
                if (Options.ConvertToCurrency != "EUR" && countries.FindByCurrency(Options.ConvertToCurrency, out countryRow))
                {
                    // A configured currency other than EUR that FindByCurrency matches takes its
                    // symbol from the matched country's COUNTRY_CODE.
                    convertedCountryCode = (string)countryRow["COUNTRY_CODE"];
                }
                else
                {
                    // EUR, and any currency FindByCurrency does not match, takes its symbol
                    // through the country code FR.
                    convertedCountryCode = "FR";
                }

                if (convertedCountryCode != null)
                {
                    reportDef.AddParameter("CurrencySign", CommonFunctions.GetCurrencySymbol(convertedCountryCode));
                }
            }

            return reportDef;
        }

        // ***** Absence Sum report ***** //

        public ReportDefinition BuildAbsenceSumReport(string selectionName, AbsenceReasons absenceReasonSum, AbsenceSumReportUIParams parameters)
        {
            // No private builder is involved: the AbsenceReasons table is bound directly as the
            // data source. The dated caption reads AbsenceFromDate and AbsenceToDate only when
            // that table is not null.
            ReportDefinition reportDef = new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.AbsenceSumReport.rdlc");

            string displayName = absenceReasonSum != null ?
                getDisplayName(selectionName, Resources.GetString("AbsenceSumReport"), parameters.AbsenceFromDate, parameters.AbsenceToDate) :
                getDisplayNameEmpty(selectionName, Resources.GetString("AbsenceSumReport"));

            reportDef.DisplayName = displayName;

            // The same object that decided the caption form is bound here, so a null
            // absenceReasonSum is also passed to AddDataSource.
            reportDef.AddDataSource("reportData_ABSENCE_SUM", absenceReasonSum);
            reportDef.AddParameter("Report_Caption", displayName);
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("Name_Col", Resources.GetString("Name"));
            reportDef.AddParameter("Code_Col", Resources.GetString("Code"));
            reportDef.AddParameter("DayCount_Col", Resources.GetString("DayCount"));
            reportDef.AddParameter("HourCount_Col", Resources.GetString("HoursDesc"));
            reportDef.AddParameter("AbsenceCount_Col", Resources.GetString("AbsenceCount"));
            reportDef.AddParameter("TotalSum", Resources.GetString("TotalCost"));
            reportDef.AddParameter("Logo_Path", parameters.LogoPath);
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            return reportDef;
        }

        /// <summary>
        /// Flattens the day plan into cost rows for each employee row and each day. A day gets one
        /// row per pay period, one fallback Normal row when no Normal period exists, and either one
        /// row per extra pay item or one empty extra-pay placeholder. Every row first copies the
        /// employee's columns from the plan row through RegReportRegs.CopyData, so the layout can
        /// group the rows per employee.
        /// </summary>
        private DataView buildCostReportData(DepType depType, RegDayPlan regDayPlan, AbsenceReasons absenceReasons, SalaryAccounts salaryAccounts, Countries countries, CostReportUIParams parameters)
        {
            // Stays empty when regDayPlan is null; the caller still receives a sorted view over
            // this empty table.
            CostReportData table = new CostReportData();
            if (regDayPlan != null)
            {
                foreach (DataRow empRow in ((DataTable)regDayPlan).Rows)
                {
                    // These casts assume the columns are never DBNull; a row with a missing
                    // DEP_ID, EMPLOYEE_ID or COUNTRY_CODE throws InvalidCastException.
                    int depID = (int)empRow["DEP_ID"];
                    int employeeID = (int)empRow["EMPLOYEE_ID"];
                    string countryCode = (string)empRow["COUNTRY_CODE"];

                    // Check if department row should be added regarding selected department
                    //
                    if (!parameters.ShowAllDepartments)
                    {
                        // The filter works per plan row, because each row carries its own DEP_ID.
                        // Only rows of the selected department survive unless ShowAllDepartments
                        // is set.
                        if (parameters.SelectedDepartment.DepartmentID != depID)
                        {
                            continue;
                        }
                    }

                    // The period is inclusive at both ends; a 7 day plan does 7 column lookups per
                    // employee row. Each date column is expected to hold a RegDaySpec, and casting
                    // any other cell value, DBNull included, throws.
                    for (DateTime date = regDayPlan.StartDate; date <= regDayPlan.EndDate; date = date.AddDays(1))
                    {
                        string dateStr = date.ToString("yyyy-MM-dd");
                        RegDaySpec regDaySpec = (RegDaySpec)empRow[dateStr];

                        bool isNormalTimeRowAdded = false;
                        TimeSpan totalNormalTimeLength = TimeSpan.Zero;
                        TimeSpan totalPlannedTimeLength = TimeSpan.Zero;
                        TimeSpan totalWorkTimeLength = TimeSpan.Zero;
                        TimeSpan totalPaidTimeLength = TimeSpan.Zero;

                        foreach (PayPeriod payPeriod in regDaySpec.PayPeriods)
                        {
                            // The period length is read once and reused for the Registered column,
                            // the timebank-free paid time and the running totals below.
                            TimeSpan payPeriodLength = payPeriod.GetPeriodLength();

                            DataRow costRow = ((DataTable)table).NewRow();
                            // CopyData fills the employee and department columns, so every cost
                            // row can stand alone in grouping without a join back to the plan.
                            RegReportRegs.CopyData(empRow, ref costRow);
                            costRow["SalaryType"] = payPeriod.GetLocalizedName();


                            // Manual periods of type UT get neither Registered nor Salary. For
                            // every other period: a Normal period takes the whole day's
                            // RegisteredTime; Absence and other Manual periods take their own
                            // length; a SHIFT period takes its own length only when
                            // Options.FullNormalTime is off. With FullNormalTime on, SHIFT rows
                            // leave Registered empty but still get Salary.
                            if (payPeriod.Type != PayPeriodTypes.Manual || payPeriod.ManualType != ManualPayPeriodTypes.UT) // all needed cost values are already included in other balance rows
                            {
                                // Build specific regtime hours
                                //
                                if (payPeriod.Type == PayPeriodTypes.Normal)
                                {
                                    costRow["Registered"] = regDaySpec.RegisteredTime.TotalHours;
                                }
                                else if (payPeriod.Type == PayPeriodTypes.Absence ||
                                     payPeriod.Type == PayPeriodTypes.Manual || // normal pay includes all time
                                     (!Options.FullNormalTime && payPeriod.Type == PayPeriodTypes.SHIFT)) //add only over norm evening and night time
                                {

                                    costRow["Registered"] = payPeriodLength.TotalHours;

                                    // Normal time is calculated from normal time pay periods (not regtime) 
                                    //
                                    if (payPeriod.Type != PayPeriodTypes.Normal)
                                    {
                                        totalNormalTimeLength += payPeriodLength;
                                    }

                                }


                                // The salary is converted from the employee's country currency
                                // into Options.ConvertToCurrency, using the countries table for
                                // the conversion.
                                costRow["Salary"] = CommonFunctions.ConvertMoney(countryCode, payPeriod.CalculatedSalary, Options.ConvertToCurrency, countries);
                            }

                            // Sorting is the only sort key of the returned view, so the period's
                            // sorted key decides where its rows land among all rows of all
                            // employees.
                            costRow["Sorting"] = payPeriod.GetSortedKey();
                            costRow["IsExtraPay"] = false;

                            if (payPeriod.Type == PayPeriodTypes.SHIFT)
                            {
                                totalWorkTimeLength += payPeriodLength;
                            }

                            string salaryAccount = null;
                            // An absence period can span several absence rows with different
                            // reasons, so their export accounts are collected. They are joined
                            // with ", " and repeats are dropped through the Hashtable: reasons
                            // mapping to accounts A, B, A give "A, B".
                            if (payPeriod.Type == PayPeriodTypes.Absence)
                            {
                                StringBuilder accountsBld = new StringBuilder();
                                Hashtable accountIds = new Hashtable();

                                foreach (DataRow absenceRow in payPeriod.DataList)
                                {
                                    string shortName, absenceGrp;
                                    // The period's IntName is split into a short name and an
                                    // absence group; only the group takes part in the account
                                    // lookup below.
                                    SalaryAccounts.SplitAccountDescString(payPeriod.IntName, out shortName, out absenceGrp);

                                    int reasonID = (int)absenceRow["REASON_ID"];
                                    // The reason's name, looked up by REASON_ID, is passed as the
                                    // reason code to FindAbsenceAccount together with the raw id.
                                    string reasonCode = absenceReasons.GetAbsenceReasonName(reasonID);

                                    // The lookup also depends on whether the day is a holiday and
                                    // on the date itself, so one reason can map to different
                                    // accounts on different days.
                                    DataRow salAccRow = salaryAccounts.FindAbsenceAccount(absenceGrp, reasonCode, reasonID, regDaySpec.IsHoliday, date);
                                    // Reasons with no account row, or with a DBNull
                                    // EXPORT_ACCOUNT_ID, add nothing to the list.
                                    if (salAccRow != null && salAccRow["EXPORT_ACCOUNT_ID"] != DBNull.Value)
                                    {
                                        string importAccountId = DataHelper.ToString(salAccRow["EXPORT_ACCOUNT_ID"]);

                                        if (!accountIds.ContainsKey(importAccountId))
                                        {
                                            if (accountsBld.Length > 0)
                                            {
                                                accountsBld.Append(", ");
                                            }
                                            accountsBld.Append(DataHelper.ToString(salAccRow["EXPORT_ACCOUNT_ID"]));

                                            accountIds.Add(importAccountId, null);

                                        }
                                    }
                                }

                                // If no reason produced an account, salaryAccount stays null, and
                                // ExportAccount is set to DBNull below.
                                salaryAccount = accountsBld.Length > 0 ? accountsBld.ToString() : null;
                            }
                            else
                            {
                                // A non-absence period has a single account, looked up by the
                                // period's IntName, the holiday flag and the date.
                                DataRow salAccRow = salaryAccounts.FindAccount(payPeriod.IntName, -1, regDaySpec.IsHoliday, date);
                                if (salAccRow != null)
                                {
                                    salaryAccount =  DataHelper.ToString(salAccRow["EXPORT_ACCOUNT_ID"]);
                                }
                            }

                            costRow["ExportAccount"] = salaryAccount != null ? (object)salaryAccount : DBNull.Value;
                            // SalaryTypeGroup joins type and account, e.g. "Overtime 5100", so one
                            // salary type exported to two accounts forms two groups. Without an
                            // account, the group is the type name alone.
                            costRow["SalaryTypeGroup"] = salaryAccount != null ? string.Format("{0} {1}", costRow["SalaryType"], salaryAccount) : costRow["SalaryType"];

                            // Only on first breakdown row!
                            //
                            if (payPeriod.Type == PayPeriodTypes.Normal)
                            {
                                // Agreed, planned and timebank day figures go only on the Normal
                                // period's row, so summing those columns over a day's rows counts
                                // them once. isNormalTimeRowAdded then suppresses the fallback row
                                // further down.
                                costRow["Agreed"] = regDaySpec.AgreedTime.TotalHours;
                                costRow["Planned"] = regDaySpec.PlannedTime.TotalHours;
                                // A zero NormalTBHours value becomes DBNull, so the cell is blank
                                // instead of showing 0.
                                costRow["Timebank"] = regDaySpec.NormalTBHours != 0 ? regDaySpec.NormalTBHours : DBNull.Value;

                                totalPlannedTimeLength += payPeriodLength;

                                isNormalTimeRowAdded = true;
                            }
                            // Set timebank value on first breakdown row only!
                            //
                            else if (payPeriod.Type != PayPeriodTypes.Absence && payPeriod.Type != PayPeriodTypes.ProjectsHour)
                            {
                                // Other periods, except Absence and ProjectsHour, carry their own
                                // timebank hours, but only when the day uses the timebank. Zero
                                // becomes DBNull.
                                double timeBankHours = regDaySpec.ShouldUseTimebank ? payPeriod.CalculateTimeBankHours() : 0;
                                costRow["Timebank"] = (timeBankHours != 0) ? timeBankHours : DBNull.Value;
                            }

                            // A period counts as paid only when its calculated salary is nonzero:
                            // a 2.5 hour period with salary 0 adds 0 paid hours. ProjectsHour rows
                            // leave Paid empty altogether.
                            TimeSpan paidTimeLength = payPeriod.CalculatedSalary != 0 ? payPeriodLength : TimeSpan.Zero;
                            if (payPeriod.Type != PayPeriodTypes.ProjectsHour)
                            {
                                costRow["Paid"] = paidTimeLength.TotalHours;
                            }

                            if (payPeriod.Type != PayPeriodTypes.Normal) //reg time is intentionaly not calculated.. because it does not create "Paid Time" row
                            {
                                totalPaidTimeLength += paidTimeLength;
                            }

                            ((DataTable)table).Rows.Add(costRow);
                        }


                        // Add special row for normal time if there were no pay periods added.
                        // (Non-working day or flexed-work had no normal work with flexed time)
                        //
                        if (!isNormalTimeRowAdded)
                        {
                            // A day without a Normal period, such as a non-working day, still
                            // needs agreed and planned time in the cost data, so a synthetic
                            // Normal row is added. It has Sorting 0 and no Salary. Its Timebank is
                            // the day's BalanceTime in hours, not NormalTBHours.
                            DataRow costRow = ((DataTable)table).NewRow();
                            RegReportRegs.CopyData(empRow, ref costRow);
                            // The type name comes from the resource keyed by the enum name
                            // "Normal", and the same string serves as the IntName in the account
                            // lookup below.
                            costRow["SalaryType"] = Resources.GetString(PayPeriodTypes.Normal.ToString());

                            costRow["Sorting"] = 0;
                            costRow["IsExtraPay"] = false;

                            string salaryAccount = null;
                            DataRow salAccRow = salaryAccounts.FindAccount(PayPeriodTypes.Normal.ToString(), -1, regDaySpec.IsHoliday, date);
                            if (salAccRow != null)
                            {
                                salaryAccount = DataHelper.ToString(salAccRow["EXPORT_ACCOUNT_ID"]);
                            }
                            costRow["ExportAccount"] = salaryAccount != null ? (object)salaryAccount : DBNull.Value;
                            costRow["SalaryTypeGroup"] = salaryAccount != null ? string.Format("{0} {1}", costRow["SalaryType"], salaryAccount) : costRow["SalaryType"];

                            costRow["Agreed"] = regDaySpec.AgreedTime.TotalHours;
                            costRow["Planned"] = regDaySpec.PlannedTime.TotalHours;
                            costRow["Timebank"] = regDaySpec.BalanceTime.TotalHours;

                            ((DataTable)table).Rows.Add(costRow);
                        }


                        // Add extra pay consecutively
                        //
                        if (regDaySpec.ExtraPayReportItems.Count > 0)
                        {
                            // Each extra pay item becomes its own row, with IsExtraPay true, its
                            // own converted Salary and its own sort key.
                            foreach (ExtraPayReportItem extraPayItem in regDaySpec.ExtraPayReportItems)
                            {
                                DataRow costRow = ((DataTable)table).NewRow();
                                RegReportRegs.CopyData(empRow, ref costRow);
                                costRow["SalaryType"] = extraPayItem.Name;

                                costRow["Salary"] = CommonFunctions.ConvertMoney(countryCode, extraPayItem.Salary, Options.ConvertToCurrency, countries);
                                costRow["Sorting"] = extraPayItem.SortKey;
                                costRow["IsExtraPay"] = true;

                                string salaryAccount = null;
                                // ExportAccount is assigned only when an account row is found.
                                // Unlike the pay period rows, a missing account leaves the column
                                // at its default instead of DBNull.
                                DataRow salAccRow = salaryAccounts.FindAccount(extraPayItem.IntName, -1, regDaySpec.IsHoliday, date);
                                if (salAccRow != null)
                                {
                                    costRow["ExportAccount"] = salAccRow["EXPORT_ACCOUNT_ID"];
                                    salaryAccount = DataHelper.ToString(salAccRow["EXPORT_ACCOUNT_ID"]);
                                }
                                costRow["SalaryTypeGroup"] = salaryAccount != null ? string.Format("{0} {1}", costRow["SalaryType"], salaryAccount) : costRow["SalaryType"];

                                ((DataTable)table).Rows.Add(costRow);
                            }
                        }
                            // Add row also if theres no salary for this day (need to add a extra pay row anyway because of aggregated total values)
                        else
                        {

                            // The placeholder carries only the copied employee columns, Salary 0
                            // and IsExtraPay true, so a day without extra pay still gives
                            // extra-pay aggregates a row for that employee and day.
                            DataRow costRow = ((DataTable)table).NewRow();
                            RegReportRegs.CopyData(empRow, ref costRow);
                            costRow["Salary"] = 0;
                            costRow["IsExtraPay"] = true;

                            ((DataTable)table).Rows.Add(costRow);
                        }

                    }
                }
            }

            // The view, not the table, is returned, ordered only by Sorting. Fallback Normal rows
            // have key 0; rows with equal keys have no further order applied here.
            DataView costView = new DataView(table);
            costView.Sort = "Sorting";
            
            return costView;
        }


        /// <summary>
        /// Builds the registration report table: one detail row per listed day and, for employees
        /// with listed days, one sum row. When withTimeBank is set, the sum row also holds the time
        /// bank total, and progress is reported through StatusSender during that calculation.
        /// </summary>
        private static RegReportRegs buildRegReportData(DepType depType, RegDayPlan regDayPlan, AbsenceReasons absenceReasons, RuleSetEditions ruleSetEditions, RuleDefs ruleDefs, FlexRuleSetEditions flexRuleSetEditions, RegReportUIParams parameters, IssueFilterSettings issueFilter, bool withTimeBank)
        {
            RegReportRegs newTable = new RegReportRegs();

            // One TimeBankSystem instance serves every employee of the run; it is only used when
            // withTimeBank is set.
            TimeBankSystem timeBankSystem = new TimeBankSystem();

            if (regDayPlan != null)
            {
                // Virtual groups sort by employee only. The others sort by department first,
                // so each employee's block follows department order.
                if (depType == DepType.Virtual)
                {
                    ((DataTable)regDayPlan).DefaultView.Sort = string.Format("{0}, {1}",
                        "EMPLOYEE_NAME", "EMPLOYEE_ID");
                }
                else
                {
                    ((DataTable)regDayPlan).DefaultView.Sort = string.Format("{0}, {1}, {2}",
                        "DEP_SORT", "EMPLOYEE_NAME", "EMPLOYEE_ID");
                }

                // count is the 1-based position in the sorted view, and empCount is the whole view
                // size including rows the department filter skips later. Progress is therefore
                // measured over all rows, e.g. 3 of 10.
                int count = 0;
                int empCount = ((DataTable)regDayPlan).DefaultView.Count;
                foreach (DataRowView empView in ((DataTable)regDayPlan).DefaultView)
                {
                    count++;

                    // The loop goes through DefaultView so the sort set above decides the order of
                    // employee blocks in the output.
                    DataRow empRow = empView.Row;

                    int employeeID = (int)empRow["EMPLOYEE_ID"];

                    // Check if department rows should be added anyway or if selected department mode is on
                    // 
                    if (!parameters.ShowAllDepartments)
                    {
                        // Same per-row department filter as in the cost report; skipped rows still
                        // advance count.
                        if (parameters.SelectedDepartment.DepartmentID != (int)empRow["DEP_ID"])
                        {
                            continue;
                        }
                    }

                    // The sums cover only the days actually listed for this employee; they are
                    // reset for every plan row.
                    TimeSpan plannedSum = TimeSpan.Zero;
                    TimeSpan actualSum = TimeSpan.Zero;
                    TimeSpan paidSum = TimeSpan.Zero;
                    TimeSpan balanceSum = TimeSpan.Zero;

                    // count2 counts the listed days; an employee with none gets no sum row.
                    int count2 = 0;
                    for (DateTime date = regDayPlan.StartDate; date <= regDayPlan.EndDate; date = date.AddDays(1))
                    {
                        string str = date.ToString("yyyy-MM-dd");
                        // The day cell must hold a RegDaySpec; other values make the cast throw.
                        RegDaySpec regDaySpec = (RegDaySpec)empRow[str];

                        // Datarow is not added if this rule failed
                        //
                        if (parameters.ShowAllRegistrationDates || regDaySpec.Issues.Count > 0)
                        {


                            // A day is listed when ShowAllRegistrationDates is on or the day has
                            // issues. The sums below include only listed days, so with the filter
                            // on, an employee's sum row totals only their days with issues.
                            DataRow newTableRow = ((DataTable)newTable).NewRow();
                            RegReportRegs.CopyData(empRow, ref newTableRow);
                            // Date text is the culture short date followed by the weekday name;
                            // WeekDay keeps the numeric day for the layout.
                            newTableRow["Date"] = string.Format("{0} {1}", date.ToShortDateString(), CommonFunctions.GetWeekDayName(date.DayOfWeek, false));
                            newTableRow["WeekDay"] = CommonFunctions.GetDayOfWeekInt(date);

                            // Plan shows the planned time together with the no-break plan text,
                            // both built by CommonFunctions.
                            newTableRow["Plan"] = CommonFunctions.BuildTimePeriodString(regDaySpec.PlannedTime, regDaySpec.PlannedNoBreakPlan);
                            // Do not show zero time as balance.
                            //
                            if (regDaySpec.BalanceTime != TimeSpan.Zero || regDaySpec.PlannedTime != TimeSpan.Zero || regDaySpec.WorkedTime != TimeSpan.Zero)
                            {
                                // Balance is written as an absolute hours:minutes string and the
                                // sign goes to BalanceSign. Days with zero balance, plan and
                                // worked time leave both cells empty.
                                newTableRow["Balance"] = CommonFunctions.BuildHoursMinsString(regDaySpec.BalanceTime.Duration());
                                newTableRow["BalanceSign"] = regDaySpec.BalanceSign;
                            }

                            // Holiday marker and filtered issues are joined into one multi-line
                            // cell.
                            newTableRow["Issues"] = buildIssuesString(regDaySpec.Issues, regDaySpec.IsHoliday, issueFilter);

                            string salaryTypesString;
                            string salaryTimesString;
                            string workedTimeString;
                            TimeSpan workedTimeLength;
                            // The three strings align line by line with the day's pay periods.
                            // workedTimeLength is the registered length those lines add up to, not
                            // regDaySpec.WorkedTime.
                            buildSalStrings(regDaySpec.PayPeriods, regDaySpec.RegisteredTime, regDaySpec.Registered,
                                out salaryTypesString, out salaryTimesString, out workedTimeString, out workedTimeLength);
                            newTableRow["SalaryTypes"] = salaryTypesString;
                            newTableRow["SalaryTimes"] = salaryTimesString;
                            newTableRow["Worked"] = workedTimeString;
                            newTableRow["IsApproved"] = regDaySpec.IsApproved;
                            newTableRow["ApprovedBy"] = regDaySpec.ApprovedBy;

                            // balanceSum keeps the sign while day rows show Duration(): days of
                            // -1:30 and +0:45 give -0:45, shown as "-" with 0:45 on the sum row.
                            balanceSum += regDaySpec.BalanceTime;
                            plannedSum += regDaySpec.PlannedTime;
                            // actualSum adds the pay-period-based registered length from
                            // buildSalStrings, so the Worked sum follows the same inclusion rules
                            // as the day lines.
                            actualSum += workedTimeLength;
                            paidSum += regDaySpec.PaidTime;

                            ((DataTable)newTable).Rows.Add(newTableRow);

                            // Count days
                            count2++;
                        }

                    }

                    // Output details
                    //
                    if (count2 > 0)
                    {
                        // The sum row reuses the detail columns: Plan, Worked and SalaryTimes hold
                        // the sums, and IsSum marks the row for the layout.
                        DataRow newTableRow = ((DataTable)newTable).NewRow();
                        RegReportRegs.CopyData(empRow, ref newTableRow);
                        newTableRow["IsSum"] = true;

                        newTableRow["Plan"] = CommonFunctions.BuildHoursMinsString(plannedSum);
                        newTableRow["Worked"] = CommonFunctions.BuildHoursMinsString(actualSum);
                        newTableRow["SalaryTimes"] = CommonFunctions.BuildHoursMinsString(paidSum);
                        // The sign is empty for an exact zero, so a zero balance shows as unsigned
                        // 0:00.
                        newTableRow["BalanceSign"] = balanceSum == TimeSpan.Zero ? string.Empty : balanceSum < TimeSpan.Zero ? "-" : "+";
                        newTableRow["Balance"] = CommonFunctions.BuildHoursMinsString(balanceSum.Duration());

                        if (withTimeBank)
                        {
                            // Calculate employees timebank balance.
                            //
                            DateTime start = regDayPlan.StartDate;
                            // end is the day before the report period starts. The time bank
                            // balance therefore covers history up to that day, and the period's
                            // own balanceSum is added on top: a balance of 10:00 plus a period sum
                            // of -2:30 gives 7:30.
                            DateTime end = start.AddDays(-1);

                            string employeeName = (string)empRow["EMPLOYEE_NAME"];
                            // The status shows which employee's time bank is being calculated, and
                            // progress uses the view position and size counted above.
                            StatusSender.UpdateStatus(Resources.GetStringFormat("CalculatingEmplTimeBank", employeeName));
                            StatusSender.UpdateProgress(empCount, count);

                            // From employment day!
                            TimeBankRec timeBankBalance;
                            // With TBFromEmploymentDate off, the balance is calculated from
                            // parameters.TBFromDate; otherwise the overload without a start date
                            // is called.
                            if (!parameters.TBFromEmploymentDate)
                            {
                                timeBankBalance = timeBankSystem.CalculateTimeBank(employeeID, absenceReasons, ruleSetEditions, ruleDefs, flexRuleSetEditions, parameters.TBFromDate, end);
                            }
                            else
                            {
                                timeBankBalance = timeBankSystem.CalculateTimeBank(employeeID, absenceReasons, ruleSetEditions, ruleDefs, flexRuleSetEditions, end);
                            }

                            // timeBankSum is the balance before the period plus the listed days'
                            // balance; with the date filter on, the days that were not listed are
                            // left out of this total.
                            TimeSpan timeBankSum = timeBankBalance.TimeValue + balanceSum;

                            // The sum row reuses the Issues and SalaryTypes columns: one holds a
                            // caption with the start date of the period the balance actually
                            // covered, the other the signed total.
                            newTableRow["Issues"] = Resources.GetStringFormat("TotalSumFrom", timeBankBalance.Period.StartDate.ToShortDateString());
                            newTableRow["SalaryTypes"] = CommonFunctions.BuildHoursMinsString(timeBankSum, true, true);
                        }

                        ((DataTable)newTable).Rows.Add(newTableRow);
                    }
                }
            }

            // Status and progress are cleared on every normal return, including when regDayPlan is
            // null or withTimeBank is false and nothing was reported.
            StatusSender.ClearStatus();
            StatusSender.ClearProgress();

            return newTable;
        }

        /// <summary>
        /// Produces three newline-separated texts, aligned line by line over the pay periods that
        /// are not ProjectsHour: localized type names, paid time and registered time. Each such
        /// period appends exactly one line to every builder, empty where there is no value, so line
        /// n of all three describes the same period. The out TimeSpan sums the registered lengths
        /// that got a line.
        /// </summary>
        private static void buildSalStrings(IList<PayPeriod> payPeriods, TimeSpan regTimeLength, string regTimeString,
                                            out string salTypesString, out string salPaidTimesString, out string salRegTimesString, out TimeSpan salRegTimeLength)
        {
            StringBuilder typesBld = new StringBuilder();
            StringBuilder paidBld = new StringBuilder();
            StringBuilder regBld = new StringBuilder();
            salRegTimeLength = TimeSpan.Zero;

            foreach (PayPeriod period in payPeriods)
            {
                // ProjectsHour periods add no line to any of the three texts, which keeps the
                // columns aligned.
                if (period.Type != PayPeriodTypes.ProjectsHour)
                {

                    typesBld.AppendLine(period.GetLocalizedName());

                    // Only a positive salary shows paid time here; zero or negative salaries give
                    // an empty line. The cost report instead treats any nonzero salary as paid.
                    if (period.CalculatedSalary > 0)
                    {
                        paidBld.AppendLine(period.GetTimePeriodString());
                    }
                    else
                    {
                        paidBld.AppendLine();
                    }

                    // Specific Reg Time from balancing
                    //
                    if (period.Type == PayPeriodTypes.Normal)
                    {
                        // A Normal period shows the day's whole registered time and string, and
                        // adds the whole regTimeLength to the sum once per Normal period.
                        regBld.AppendLine(CommonFunctions.BuildTimePeriodString(regTimeLength, regTimeString));

                        salRegTimeLength += regTimeLength;
                    }
                    // Hours are shown only if full normal time is set. Otherwise over-normal hours are shown only.
                    //
                    else if (period.Type == PayPeriodTypes.Absence || period.Type == PayPeriodTypes.Manual ||
                             !Options.FullNormalTime &&
                             period.Type == PayPeriodTypes.SHIFT) //add only over norm evening and night time
                    {
                        // Same inclusion rule as the cost report's Registered column: with
                        // FullNormalTime on, a SHIFT period gets an empty line here and its length
                        // is not added.
                        regBld.AppendLine(period.GetTimePeriodString());

                        salRegTimeLength += period.GetPeriodLength();
                    }
                    else
                    {
                        regBld.AppendLine();
                    }
                }
            }

            // Every text ends with a newline when at least one period was written, and is empty
            // when none was.
            salTypesString = typesBld.ToString();
            salPaidTimesString = paidBld.ToString();
            salRegTimesString = regBld.ToString();
        }

        /// <summary>
        /// Returns a string typed as object. A holiday line comes first when isHoliday is set, then
        /// one line per issue that IsFilteredOut does not reject; with neither, the result is the
        /// empty string.
        /// </summary>
        private static object buildIssuesString(IList<TimeIssue> issues, bool isHoliday, IssueFilterSettings issueFilter)
        {
            StringBuilder issuesBld = new StringBuilder();

            if (isHoliday)
            {
                issuesBld.AppendLine(Resources.GetString("Holiday"));
            }

            // Show only filtered issues.
            //
            foreach (TimeIssue issue in issues)
            {
                if (!issue.IsFilteredOut(issueFilter))
                {
                    issuesBld.AppendLine(issue.ToString());
                }
            }

            return issuesBld.ToString();
        }

        // ***** Work plan report ***** //

        public ReportDefinition BuildPlanReport(Plan plan, Departments departments, Hashtable holidayCells, Absences absences, AbsenceReasons absenceReasons, PlanReportUIParams parameters, DatePeriod period)
        {
            // The work plan report shows weekly chunks of planned times per employee, with absence
            // and holiday names in the day cells.
            ReportDefinition reportDef = 
                new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.WorkPlan.rdlc");

            string displayName;
            // With no plan, the caption uses the Empty form and period is not read;
            // buildPlanReportData returns an empty table for a null plan as well.
            if (plan == null)
            {
                DepartmentRecord dep = parameters.SelectedDepartment;
                displayName = getDisplayNameEmpty(dep.DepartmentName, Resources.GetString("Workplan"));
            }
            else
            {
                displayName = getDisplayName(parameters.SelectedDepartment.DepartmentName, Resources.GetString("Workplan"), period.StartDate, period.EndDate);
            }

            reportDef.DisplayName = displayName;

            // The builder fills rows only for a non-null plan; the data source is registered even
            // when empty.
            PlanReport reportData = buildPlanReportData(plan, departments, holidayCells, absences, absenceReasons, parameters, period);

            reportDef.AddDataSource("WorkPlanDS_WeekPlan", reportData);
            reportDef.AddParameter("Department", parameters.SelectedDepartment.DepartmentName);
            // ShowAllDepartments is passed as the string "True" or "False" so the layout can hide
            // the department column.
            reportDef.AddParameter("DepartmentVisible", parameters.ShowAllDepartments.ToString());
            reportDef.AddParameter("DisplayName", displayName);
            reportDef.AddParameter("WorkPlanForWeek", Resources.GetString("WorkPlanForWeek"));
            reportDef.AddParameter("EmployeeText", Resources.GetString("Employee"));
            reportDef.AddParameter("DepartmentText", Resources.GetString("Department"));
            reportDef.AddParameter("WeekText", Resources.GetString("Week"));
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            // Adds seven parameters, SundayText through SaturdayText. The keys use the English
            // enum names, Sunday being 0 and Saturday 6; only the values are localized.
            for (DayOfWeek i = DayOfWeek.Sunday; i <= DayOfWeek.Saturday; i++)
            {
                string dayOfWeekString = i.ToString();
                string dayOfWeekValue = CommonFunctions.GetWeekDayName(i, true);

                reportDef.AddParameter(dayOfWeekString + "Text", dayOfWeekValue);
            }

            return reportDef;
        }

        /// <summary>
        /// "&lt;department&gt; &lt;report&gt; (&lt;start&gt; - &lt;end&gt;)", with short dates in
        /// the current culture.
        /// </summary>
        private static string getDisplayName(string departmentName, string reportName, DateTime startDate, DateTime endDate)
        {
            return string.Format("{0} {1} ({2} - {3})", departmentName, reportName, startDate.ToShortDateString(), endDate.ToShortDateString());
        }

        /// <summary>
        /// Variant without a department, used by the export statistics reports: "&lt;report&gt;
        /// (&lt;start&gt; - &lt;end&gt;)".
        /// </summary>
        private static string getDisplayName(string reportName, DateTime startDate, DateTime endDate)
        {
            return string.Format("{0} ({1} - {2})", reportName, startDate.ToShortDateString(), endDate.ToShortDateString()); 
        }

        /// <summary>
        /// Variant without dates, used by the contact list report: "&lt;department&gt;
        /// &lt;report&gt;".
        /// </summary>
        private static string getDisplayName(string departmentName, string reportName)
        {
            return string.Format("{0} {1}", departmentName, reportName);
        }

        private static string getDisplayNameEmpty(string departmentName, string reportName)
        {
            // Caption for empty data: the localized Empty word, a dash, then department and report
            // name.
            return string.Format("{0} - {1} {2}", Resources.GetString("Empty"), departmentName, reportName);
        }

        /// <summary>
        /// Splits the period into chunks that end on a Sunday or on the period's last day, and for
        /// each chunk lets addWeekToData append one row per selected plan row.
        /// </summary>
        private PlanReport buildPlanReportData(Plan plan, Departments departments, Hashtable holidayCells, Absences absences, AbsenceReasons absenceReasons, PlanReportUIParams parameters, DatePeriod period)
        {
            // Create data table
            PlanReport table = new PlanReport();

            if (plan != null)
            {
                // Build days array
                DataRowView[] planRows;
                if (parameters.ShowAllDepartments)
                {
                    // All rows are taken in the plan's current DefaultView order.
                    planRows = new DataRowView[((DataTable)plan).DefaultView.Count];
                    ((DataTable)plan).DefaultView.CopyTo(planRows, 0);
                }
                else
                {
                    ((DataTable)plan).DefaultView.Sort = "DEP_ID";
                    // FindRows searches on the view's sort key, so the Sort above is required
                    // first. The change stays on the plan's shared DefaultView for any later user
                    // of that view.
                    planRows = ((DataTable)plan).DefaultView.FindRows(parameters.SelectedDepartment.DepartmentID);
                }


                DateTime firstDate, lastDate;
                firstDate = period.StartDate;
                lastDate = period.EndDate;

                // Split on weeks
                //
                DateTime weekStartDate = firstDate;

                // A Wednesday to following Tuesday period yields two chunks: Wednesday to Sunday,
                // then Monday to Tuesday closed by lastDate. A one-day period yields a single
                // chunk.
                for (DateTime date = firstDate; date <= lastDate; date = date.AddDays(1))
                {
                    if (date.DayOfWeek == DayOfWeek.Sunday || date == lastDate)
                    {

                        addWeekToData(table, weekStartDate, date, planRows, departments, holidayCells, absences, absenceReasons);

                        // Increase week start date no condition to count because end date may be different than next start date (if days are missing)
                        weekStartDate = date.AddDays(1);
                    }
                }
            }

            return table;
        }

        /// <summary>
        /// Adds one report row per plan row for one chunk. Each row holds the week number, the
        /// chunk's start and end dates, their weekday numbers, and for each day a text cell and a
        /// flag cell chosen by GetWeekDayFieldName.
        /// </summary>
        private void addWeekToData(PlanReport reportData, DateTime weekStartDate, DateTime weekEndDate, DataRowView[] planRows, Departments departments, Hashtable holidayCells, Absences absences, AbsenceReasons absenceReasons)
        {
            // The week number comes from the chunk's first day only.
            int week = CommonFunctions.GetWeekNr(weekStartDate);
            string startDateString = weekStartDate.ToShortDateString();
            string endDateString = weekEndDate.ToShortDateString();
            int startOnDay = CommonFunctions.GetDayOfWeekInt(weekStartDate);
            int endOnDay = CommonFunctions.GetDayOfWeekInt(weekEndDate);

            // Go through weekly rows.
            //
            foreach (DataRowView viewRow in planRows)
            {
                DataRow planRow = viewRow.Row;

                DataRow reportRow = ((DataTable)reportData).NewRow();
                reportRow["WeekNr"] = week;
                reportRow["StartDate"] = startDateString;
                reportRow["EndDate"] = endDateString;
                reportRow["StartOn"] = startOnDay;
                reportRow["EndOn"] = endOnDay;

                reportRow["EmployeeName"] = planRow["EMPLOYEE_NAME"];
                // The department's full name is looked up by DEP_ID, so a plan row whose DEP_ID is
                // DBNull makes the cast throw.
                reportRow["DepartmentName"] = departments.GetDepartmentFullName((int)planRow["DEP_ID"]);

                int employeeID = (int)planRow["EMPLOYEE_ID"];
                string countryCode = DataHelper.ToString(planRow["COUNTRY_CODE"]);

                // Go through a weeks day rows
                //
                for (DateTime date = weekStartDate; date <= weekEndDate; date = date.AddDays(1))
                {
                    DayOfWeek day = date.DayOfWeek;
                    string dateString = date.ToString("yyyy-MM-dd");
                    string periodField;
                    // GetWeekDayFieldName returns the text column for the weekday and gives the
                    // flag column through periodField.
                    string colStr = PlanReport.GetWeekDayFieldName(day, out periodField);

                    IList<string> planStrings = new List<string>();
                    object planString = planRow[dateString];
                    // Zero time is not added
                    if (!CommonFunctions.IsZeroTimeString(planString))
                    {
                        // The raw cell is kept only when it is not a zero-time string, so a zero
                        // plan contributes no time text.
                        planStrings.Add((string) planString);
                    }

                    string colExtraString = null;
                    DataRow[] absenceRows;
                    // An absence takes precedence: holidays are checked only for days without one.
                    // A holiday then drops the planned strings completely, so only its name is
                    // shown.
                    if (absences.IsAbsenceCell(employeeID, date, out absenceRows))
                    {
                        // getAbsenceName gets planStrings by ref so absences can trim or clear the
                        // planned time before the cell is built.
                        colExtraString = getAbsenceName(absenceRows, absenceReasons, date, ref planStrings);
                    }
                    else
                    {
                        DataRow holidaysRow;
                        if (isInHolidayCells(holidayCells, countryCode, dateString, out holidaysRow))
                        {
                            colExtraString = HolidaysInPeriod.GetLocalizedFullName(holidaysRow);
                            planStrings = null;
                        }
                    }

                    if (planStrings != null && planStrings.Count > 0)
                    {
                        // Planned text is followed by a space and the absence name; with no name
                        // there is a trailing space. Flag 1 marks a cell with planned time.
                        reportRow[colStr] = CommonFunctions.BuildMessage(planStrings) + " " + colExtraString;
                        reportRow[periodField] = 1;
                    }
                    else
                    {
                        // Without planned time the cell holds only the absence or holiday name, or
                        // null, and the flag is 0.
                        reportRow[colStr] = colExtraString;
                        reportRow[periodField] = 0;
                    }
                }

                ((DataTable)reportData).Rows.Add(reportRow);
            }
        }

        /// <summary>
        /// Joins each absence row's reason name with ", " and adjusts the planned strings through
        /// ref. A part-of-day absence passes them to Absences.CountAbsenceTime. A full-day absence
        /// that is neither rest-of-day nor a work reason clears them, so the cell shows no planned
        /// time.
        /// </summary>
        private string getAbsenceName(DataRow[] absenceRows, AbsenceReasons absenceReasons, DateTime date, ref IList<string> plannedTimeStrings)
        {
            StringBuilder strBuilder = new StringBuilder();

            foreach (DataRow absenceRow in absenceRows)
            {
                DataRow absenceReasonRow;
                string reasonCode = getAbsenceReasonCode(absenceRow, absenceReasons, out absenceReasonRow);
                bool isPartOfDay = Absences.IsPartOfDay(absenceRow);
                bool isRestOfDay = Absences.IsRestOfDay(absenceRow);
                bool isWorkRow = AbsenceReasons.IsWorkRow(absenceReasonRow);
                
                if (isPartOfDay)
                {
                    string timeString = Absences.GetTimeString(absenceRow, date);
                    Absences.CountAbsenceTime(timeString, isWorkRow, ref plannedTimeStrings);
                }
                else if (!isRestOfDay && !isWorkRow) 
                {
                    // Remove planned strings
                    plannedTimeStrings.Clear();   
                }

                if (strBuilder.Length > 0)
                {
                    strBuilder.Append(", ");
                }
                // The name is cast directly, so a DBNull INT_NAME throws.
                strBuilder.Append((string)absenceReasonRow["INT_NAME"]);
            }

            return strBuilder.ToString();
        }

        /// <summary>
        /// Rows.Find needs a primary key on the AbsenceReasons table. An unknown REASON_ID yields a
        /// null row, and reading INT_CODE then throws NullReferenceException.
        /// </summary>
        private static string getAbsenceReasonCode(DataRow absenceRow, AbsenceReasons absenceReasons, out DataRow absenceReasonRow)
        {
            int reasonId = (int)absenceRow["REASON_ID"];
            absenceReasonRow = ((DataTable)absenceReasons).Rows.Find(reasonId);
            return (string)absenceReasonRow["INT_CODE"];
        }

        private static bool isInHolidayCells(Hashtable holidayCells, string countryCode, string dateField, out DataRow holidayRow)
        {
            // Holiday cells are keyed as "<country code>_<yyyy-MM-dd>", e.g. "XX_" followed by the
            // date, the same date form used for the plan columns.
            string key = string.Format("{0}_{1}", countryCode, dateField);

            if (holidayCells.Contains(key))
            {
                holidayRow = (DataRow)holidayCells[key];
                return true;
            }

            holidayRow = null;
            return false;
        }

        // ***** Work report ***** //

        public ReportDefinition BuildWorkReport(WorkReportUIParams parameters, Plan plan, Plan agreedPlan, Absences absences, AbsenceReasons absenceReasons, Hashtable holidayCells, DepartmentRecord department, DatePeriod period)
        {
            // Passes the same plan as both regPlan and plan. The long overload then sees no
            // registrations (hasRegistrations false) and the data builder takes the
            // Absences.GetAbsenceScope branch.
            return BuildWorkReport(parameters, plan, plan, agreedPlan, absences, absenceReasons, holidayCells, department, period);  
        }

        public ReportDefinition BuildWorkReport(WorkReportUIParams parameters, Plan regPlan, Plan plan, Plan agreedPlan, Absences absences, AbsenceReasons absenceReasons, Hashtable holidayCells, DepartmentRecord department, DatePeriod period)
        {
            // The caption depends on the period's shape: full month, full week, single day, or any
            // other range.
            ReportDefinition reportDef = new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.WorkReport.rdlc");
            
            if (plan != null)
            {
                DateTime firstDate = period.StartDate;

                string yearString = firstDate.Year.ToString();
                // This is a reference comparison: only separate Plan instances count as
                // registration data and select the registration caption.
                bool hasRegistrations = regPlan != plan;
                string captionResName = hasRegistrations ? "WorkReportRegCaption" : "WorkReportCaption";
                if (period.IsFullMonth())
                {
                    // Full month: the genitive month name and the word for months, both
                    // upper-cased, are fed into the caption with the year of the start date.
                    string monthString = string.Format("{0} {1}", CommonFunctions.GetGenitiveMonthName(period.StartDate.Month, false).ToUpper(), Resources.GetString("Months").ToUpper()); 
                    reportDef.DisplayName = Resources.GetStringFormat(captionResName, yearString, monthString);
                }
                else if (period.IsFullWeek())
                {
                    // The WeeksNr resource is used when it exists; when its lookup returns null,
                    // WeekNr is used instead.
                    string weekResName = Resources.GetString("WeeksNr") != null ? "WeeksNr" : "WeekNr";
                    int week = CommonFunctions.GetWeekNr(period.StartDate);
                    string weeksString = Resources.GetStringFormat(weekResName, week).ToUpper();
                    reportDef.DisplayName = Resources.GetStringFormat(captionResName, yearString, weeksString);
                }
                else if (period.StartDate == period.EndDate)
                {
                    // Single date
                    reportDef.DisplayName = Resources.GetStringFormat(captionResName, yearString,
                        string.Format("({0})", period.StartDate.ToString("M", CultureInfo.CurrentUICulture))).ToUpper();
                }
                else
                {
                    // Either whole year, custom date period or just some weeks days.
                    //
                    reportDef.DisplayName = Resources.GetStringFormat(captionResName, yearString,
                        string.Format("({0} - {1})", period.StartDate.ToString("M", CultureInfo.CurrentUICulture), 
                                                     period.EndDate.ToString("M", CultureInfo.CurrentUICulture))).ToUpper();
                }
            }
            else
            {
                // With no plan the caption is just the Empty word; the builder below still returns
                // three empty tables.
                reportDef.DisplayName = Resources.GetString("Empty");
            }

            WorkReportAbsences absenceMatrix;
            WorkReportAbsenceNames absenceNames;
            // Three tables come back: the work matrix, absence totals per code, and absence code
            // names.
            WorkReportHours matrix = buildWorkReportData(regPlan, plan, agreedPlan, absences, absenceReasons, holidayCells, department, parameters, period,
                out absenceMatrix, out absenceNames);
            
            reportDef.AddDataSource("WORK_MATRIX", matrix);
            reportDef.AddDataSource("ABSENCE_MATRIX", absenceMatrix);
            reportDef.AddDataSource("ABSENCE_NAMES", absenceNames);

            reportDef.AddParameter("ReportCaption_Text", reportDef.DisplayName);

            reportDef.AddParameter("NR_Text", Resources.GetString("NR"));
            reportDef.AddParameter("ID_Text", Resources.GetString("TableNr"));
            reportDef.AddParameter("FullName_Text", Resources.GetString("FullName"));
            // PositionLong is used when present; a null lookup falls back to the Position
            // resource.
            string positionCode = Resources.GetString("PositionLong");
            if (positionCode == null)
            {
                positionCode = Resources.GetString("Position");
            }
            reportDef.AddParameter("Position_Text", positionCode);
            reportDef.AddParameter("AgreedHours_Text", Resources.GetString("AgreedHours"));

            reportDef.AddParameter("AbsenceCaption_Text", Resources.GetString("AbsenceCaption"));

            reportDef.AddParameter("Sum_Text", Resources.GetString("Sum"));
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));

            // Signatures
            //
            reportDef.AddParameter("Company_Name_Caption", Resources.GetString("WRCompanyNameCaption"));
            reportDef.AddParameter("Department_Name_Caption", Resources.GetString("WRDepartmentNameCaption"));
            reportDef.AddParameter("Employer_Position_Caption", Resources.GetString("WREmployerPositionCaption"));
            reportDef.AddParameter("Stamp_Place_Caption", Resources.GetString("WRStampPlaceCaption"));
            reportDef.AddParameter("Creator_Position_Caption", Resources.GetString("WRCreatorPositionCaption"));
            reportDef.AddParameter("Other_Signatures_Caption", Resources.GetString("WROtherSignaturesCaption"));
            reportDef.AddParameter("FullName_Caption", Resources.GetString("WRFullNameCaption"));
            reportDef.AddParameter("Signature_Caption", Resources.GetString("WRSignatureCaption"));
            reportDef.AddParameter("Date_Text_Caption", Resources.GetString("WRDateTextCaption"));

            // Absence pivot table info
            //
            int itemsPerCol = (int)Math.Ceiling(absenceNames.Rows.Count / 4M);
            // The absence names count divided by four, rounded up: 9 names give 3, 4 give 1, 0
            // give 0. The 4M literal makes it decimal division, so the remainder is not lost
            // before rounding.
            reportDef.AddParameter("Items_Per_Col", itemsPerCol.ToString());

            DateTime lastWorkDay;
            // With DateType LAST_WORKDAY and a plan, the date line shows the period's last work
            // day; otherwise it shows today.
            if (parameters.DateType == "LAST_WORKDAY" && plan != null)
            {
                lastWorkDay = CommonFunctions.GetLastWorkDay(period.StartDate, period.EndDate);
            }
            else
            {
                lastWorkDay = DateTime.Today;
            }


            reportDef.AddParameter("Date_Text", lastWorkDay.ToShortDateString());

            reportDef.AddParameter("Company_Name", parameters.CompanyName);
            reportDef.AddParameter("Department_Name", parameters.DepartmentName);
            reportDef.AddParameter("ReportVersion1_Text", parameters.ReportVersion1);
            reportDef.AddParameter("ReportVersion2_Text", parameters.ReportVersion2);
            reportDef.AddParameter("Creator_Position", parameters.CreatorPosition);
            reportDef.AddParameter("Creator_FullName", parameters.CreatorFullName);
            reportDef.AddParameter("Logo_Path", parameters.LogoPath);
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            return reportDef;
        }

        /// <summary>
        /// Builds the work matrix for one month window. Each employee, in regPlanSum order, gets
        /// one day cell row per date plus extra rows for further absence codes, then total rows. A
        /// department-wide block follows under employee number 0. The absence totals and names
        /// tables are filled last. ROW_NR positions the line (1 for the main line, 2 upward for
        /// extra codes) and COL_NR the column (day of month for day cells, the WorkRepRowType value
        /// for totals).
        /// </summary>
        private WorkReportHours buildWorkReportData(Plan regPlan, Plan plan, Plan agreedPlan, Absences absences, AbsenceReasons absenceReasons, Hashtable holidayCells, DepartmentRecord department, WorkReportUIParams parameters, DatePeriod period, out WorkReportAbsences workReportAbsences, out WorkReportAbsenceNames workReportAbsenceNames)
        {
            WorkReportHours workReportHours = new WorkReportHours();
            workReportAbsences = new WorkReportAbsences();
            workReportAbsenceNames = new WorkReportAbsenceNames();
            if (regPlan != null)
            {
                DateTime firstDateOfMonth = period.StartDate;
                DateTime firstDate = period.StartDate;
                // lastDate is the earlier of the last day of the start date's month and the period
                // end, so a period spanning two months is cut at the first month's end.
                DateTime lastDate = CommonFunctions.DateTimeMin(CommonFunctions.GetLastMonthDayDate(firstDateOfMonth), period.EndDate);

                int empCount = 0;
                IList<int> addedRowIDs = new List<int>();
                // showEmptyCodes and row1TakenByCode track whether every employee shares one
                // country code; that code later decides which zero absence codes are listed.
                bool showEmptyCodes = true;
                string row1TakenByCode = null;
                Hashtable absenceRowNrs = new Hashtable();
                Hashtable totalAbsenceCounters = new Hashtable();

                WorkPlanSystem workPlanSystem = new WorkPlanSystem();
                // All three summaries cover the same window, and the loop below reads day values
                // from each by date column.
                PlanSum regPlanSum = workPlanSystem.SummarizeOnEmployee(regPlan, firstDateOfMonth, lastDate);
                PlanSum planSum = workPlanSystem.SummarizeOnEmployee(plan, firstDateOfMonth, lastDate);
                PlanSum agreedPlanSum = workPlanSystem.SummarizeOnEmployee(agreedPlan, firstDateOfMonth, lastDate);

                // Sort by tableNr with computable casting!
                //
                if (parameters.SortByTableNr)
                {
                    ((DataTable)regPlanSum).DefaultView.Sort = string.Format("{0}, {1}, {2}, {3}",
                        "TABLE_NR", "DEP_SORT", "EMPLOYEE_NAME", "EMPLOYEE_ID");

                }
                else
                {
                    ((DataTable)regPlanSum).DefaultView.Sort = string.Format("{0}, {1}, {2}",
                        "DEP_SORT", "EMPLOYEE_NAME", "EMPLOYEE_ID");
                }

                // These totals cover all employees and feed the summary block after the loop.
                double totalCountSum = 0;
                double totalHoursSum = 0;
                double totalAgreedHoursSum = 0;
                double totalHolydaysHoursSum = 0;
                double totalWeekendHoursSum = 0;
                double totalAbsenceCountSum = 0;
                double totalAbsenceHoursSum = 0;
                // Worked hours are collected per date across all employees for the summary block's
                // day cells.
                Dictionary<DateTime, double> monthWorkHours = new Dictionary<DateTime, double>();

                foreach (DataRowView rowView in ((DataTable)regPlanSum).DefaultView)
                {
                    DataRow empRow = rowView.Row;

                    // empCount is the 1-based employee number written as EMPLOYEE_NR; the summary
                    // block uses 0.
                    empCount++;
                    int employeeID = (int)empRow["EMPLOYEE_ID"];
                    string countryCode = DataHelper.ToString(empRow["COUNTRY_CODE"]);

                    // Pick the common country code of all employees or leave it
                    //
                    if (parameters.ShowEmptyCodes)
                    {
                        // Once two employees with different country codes are seen, showEmptyCodes
                        // turns false for the rest of the run and the common code is dropped:
                        // codes A, A, B end with no common code.
                        if (showEmptyCodes)
                        {
                            if (row1TakenByCode == null)
                            {
                                row1TakenByCode = countryCode;
                            }
                            else if (countryCode != row1TakenByCode)
                            {
                                row1TakenByCode = null;
                                showEmptyCodes = false;
                            }
                        }
                    }

                    int days = 0;
                    double hours = 0;
                    double holydayHours = 0;
                    double weekendHours = 0;
                    double agreedHours = 0;
                    double workerDoubleCount = 0;
                    double absenceCountSum = 0;
                    double absenceHoursSum = 0;

                    // The employee record supplies table number, name and position for every row
                    // written for this employee.
                    EmployeeRecord employee = PlanSum.FillEmployeeData(empRow, new EmployeeRecord());

                    DataRow planRow = planSum.Rows.Find(employeeID);
                    DataRow agreedPlanRow = agreedPlanSum.Rows.Find(employeeID);

                    // Row numbering restarts per employee: row 1 is the main line, so extra codes
                    // start at 2.
                    addedRowIDs.Clear();
                    absenceRowNrs.Clear();
                    string empRow1TakenByCode = null;
                    int nextFreeRowNr = 2;

                    for (DateTime date = firstDate; date <= lastDate; date = date.AddDays(1))
                    {
                        string dateString = date.ToString("yyyy-MM-dd");

                        IList<string> regPlanStrings = agreedPlan.GetPlannedTimeStrings(employeeID, date);
                        IList<string> planStrings = plan.GetPlannedTimeStrings(employeeID, date);
                        IList<string> agreedPlanStrings = regPlan.GetPlannedTimeStrings(employeeID, date);

                        // Day values are doubles read by date column. planRow and agreedPlanRow
                        // are found by EMPLOYEE_ID, so an employee missing from either summary
                        // makes Rows.Find return null and this indexing throw.
                        double worked = (double)empRow[dateString];
                        double planHours = (double)planRow[dateString];
                        double agreedHoursInDay = (double)agreedPlanRow[dateString];
                        // Only days with positive agreed hours add to agreedHours, which is later
                        // written on every row of the employee.
                        if (agreedHoursInDay > 0)
                        {
                            workerDoubleCount++;
                            agreedHours += agreedHoursInDay;
                        }

                        DataRow holidaysRow;
                        DataRow[] absenceRows;

                        // Absence default way is that every day is counted as 1 = Absence rows are days
                        // 1 - day
                        // 1 - total day, actual worked hours is added separately..
                        // 1 - hours worked (only if 0)

                        object code = DBNull.Value;
                        // Defaults: the main cell holds DBNull on row 1, so a day with nothing to
                        // show still gets an empty cell.
                        int rowNr = 1;
                        IList<object> moreCodes = new List<object>();
                        IList<int> moreRowNrs = new List<int>();
                        // Stays true when there is no visible absence, which lets the work and
                        // rest-day logic below run.
                        bool allIsCodes = true;


                        // The holiday check happens before the absence check because the absence
                        // scope calculation also needs it.
                        bool isInHolidayCell = isInHolidayCells(holidayCells, countryCode, dateString, out holidaysRow);
                        if (absences.IsAbsenceCell(employeeID, date, out absenceRows))
                        {
                            Hashtable reportedCodes = new Hashtable();
                            bool absenceWorks = false;

                            TimeStringCol agreedTimes = TimeStringCol.FromTimeStringList(regPlanStrings);
                            TimeStringCol times = TimeStringCol.FromTimeStringList(planStrings);
                            TimeStringCol reportTimes = TimeStringCol.FromTimeStringList(agreedPlanStrings);

                            TimeStringCol scopeTimes;
                            // Selected version is registration plan..
                            if (regPlan == plan)
                            {
                                // The same instance for regPlan and plan, as in the short
                                // BuildWorkReport overload, selects GetAbsenceScope. Separate
                                // instances select GetRegAbsenceScope, which also receives
                                // reportTimes.
                                scopeTimes = Absences.GetAbsenceScope(absenceRows, absenceReasons, 
                                    date, times, agreedTimes, isInHolidayCell, holidaysRow);
                            }
                            // Selected version is registration data..
                            else
                            {
                                scopeTimes = Absences.GetRegAbsenceScope(absenceRows, absenceReasons, 
                                    date, reportTimes, times, agreedTimes, isInHolidayCell, holidaysRow);
                            }

                            // Hours used in entire day have to be cut off..
                            reportTimes = reportTimes.CutTimeStrings(scopeTimes);
                            // The cut list replaces agreedPlanStrings, and worked is recounted
                            // from it after the reason loop, so hours inside the absence scope
                            // stop counting as worked.
                            agreedPlanStrings = reportTimes.ToTimeStringList(true);

                            // ..used hours have to be disregarded and have to be cut off..
                            TimeStringCol joinedTimes = scopeTimes.Join(reportTimes);
                            // The scope joined with the remaining times is the list that
                            // part-of-day absences are counted against.
                            IList<string> hoursPlanStrings = joinedTimes.ToTimeStringList(false);

                            foreach (DataRow absenceRow in absenceRows)
                            {
                                DataRow absenceReasonRow;
                                string reasonCode = getAbsenceReasonCode(absenceRow, absenceReasons, out absenceReasonRow);
                                string reasonName = (string)absenceReasonRow["INT_NAME"];
                                bool isPartOfDay = Absences.IsPartOfDay(absenceRow);
                                bool isRestOfDay = Absences.IsRestOfDay(absenceRow);
                                bool isWorkRow = AbsenceReasons.IsWorkRow(absenceReasonRow);
                                // Reasons marked hidden in reports add no counters or cells.
                                bool shouldHide = AbsenceReasons.ShouldHideInReports(absenceReasonRow);

                                // Mark that work has to be shown anyways
                                //
                                if (shouldHide)
                                {
                                    // A hidden reason only sets allIsCodes back to true.
                                    allIsCodes = true;
                                }
                                else
                                {
                                    // Some reason could be hidden.. and others not?
                                    // Then we want to show days track anyway
                                    //
                                    bool isNotCode = isWorkRow || isPartOfDay || isRestOfDay;
    
                                    // daysAdd and hoursAdd are what this reason contributes to its
                                    // code's counter and to the department totals.
                                    double daysAdd;
                                    double hoursAdd;
                                    if (isPartOfDay)
                                    {
                                        // Part-of-day: days count once per reason code per day,
                                        // tracked in reportedCodes, and hours are the counted
                                        // absence time. Two rows with the same code of 2 and 1
                                        // hours give 1 day and 3 hours.
                                        string absenceString = Absences.GetTimeString(absenceRow, date);
                                        TimeSpan absenceTime = Absences.CountAbsenceTime(absenceString, isWorkRow, ref hoursPlanStrings);

                                        // Add days rule
                                        //
                                        if (!reportedCodes.ContainsKey(reasonCode))
                                        {
                                            daysAdd = 1;

                                            reportedCodes.Add(reasonCode, null);
                                        }
                                        else
                                        {
                                            daysAdd = 0;
                                        }

                                        // Add hours rule
                                        //
                                        hoursAdd = absenceTime.TotalHours;
                                    }
                                    else if (isRestOfDay)
                                    {
                                        // Save worked time (can't calculate, because weekends are
                                        // not substracted from real work hours, so all break times are calculated as working
                                        //
                                        hoursAdd = scopeTimes.Length.TotalHours;
                                        // Rest-of-day: hours are the scope length, and the day
                                        // counts only if that length is positive.
                                        daysAdd = hoursAdd > 0 ? 1 : 0;
                                    }
                                    // Full day row here
                                    else
                                    {
                                        // Full day: the day counts only when the plan has hours
                                        // that day, so a full-day absence on an unplanned day adds
                                        // hours but 0 days.
                                        daysAdd = planHours > 0 ? 1 : 0; // clear day row!
                                        hoursAdd = scopeTimes.Length.TotalHours;

                                        // When the joined time extends past the absence scope,
                                        // there is work next to the absence, so the code moves to
                                        // an extra row instead of the main cell.
                                        if (joinedTimes.Length > scopeTimes.Length)
                                        {
                                            isNotCode = true;
                                        }
                                    }

                                    // Returns the code's row within this employee's block and adds
                                    // daysAdd and hoursAdd to the code's counter.
                                    int thisReasonRowNr = figureOutReportRowNr(reasonCode, reasonName, isNotCode, daysAdd, hoursAdd, ref empRow1TakenByCode, ref absenceRowNrs, ref nextFreeRowNr);


                                    // Put totals to absence totals..
                                    //
                                    if (!absenceWorks)
                                    {
                                        // Only the first visible reason of a day adds its days to
                                        // the department absence day total, so two reasons on one
                                        // day count as at most one day there. Hours of every
                                        // reason are added.
                                        totalAbsenceCountSum += daysAdd;
                                        absenceWorks = true;
                                    }
                                    totalAbsenceHoursSum += hoursAdd;


                                    // Reason must be in work row too
                                    //
                                    if (isNotCode)
                                    {
                                        // More row
                                        //
                                        moreCodes.Add(reasonCode);
                                        // Extra-row codes are written after the main cell, each on
                                        // its own row number.
                                        moreRowNrs.Add(thisReasonRowNr);
                                    }
                                    else
                                    {
                                        // Row 1
                                        code = reasonCode;
                                        // A pure code takes the main cell; with several on one
                                        // day, the last one processed wins it.
                                        rowNr = thisReasonRowNr;
                                    }

                                    // allIsCodes stays true only while every visible reason
                                    // processed so far is a not-code reason.
                                    allIsCodes &= isNotCode;
                                }
                            }
                            // Worked hours are recounted from the plan times left after the
                            // absence cut.
                            worked = TimeStringCol.CountHours(agreedPlanStrings);
                        }

                        // If all absences are codes or theres no absence, append work.
                        // If theres mixture of codes and work codes, show work.
                        //
                        if (allIsCodes || worked == 0)
                        {

                            // NormalWeekendRestDayCode && HolyDayRestCode should be bypassed if there exists absence codes!
                            //

                            if (isInHolidayCell)
                            {
                                // A holiday without work shows the HolidayCode resource in the
                                // main cell, replacing any absence code set above; worked holiday
                                // hours are tallied separately.
                                if (worked == 0)
                                {
                                    // Increase break days
                                    //
                                    code = Resources.GetString("HolidayCode");
                                    rowNr = 1;
                                }
                                else
                                {
                                    // Holyday worked hours
                                    holydayHours += worked;
                                }
                            }
                            else if (date.DayOfWeek == DayOfWeek.Saturday || date.DayOfWeek == DayOfWeek.Sunday)
                            {
                                // Weekend
                                //
                                if (worked == 0)
                                {
                                    // Increase break days
                                    //
                                    code = Resources.GetString("RestDayCode");
                                    // A weekend day without work shows RestDayCode on row 1.
                                    // Holidays are tested first, so a holiday on a weekend shows
                                    // HolidayCode.
                                    rowNr = 1;

                                }
                                else
                                {
                                    // Weekend worked hours
                                    //
                                    weekendHours += worked;
                                }
                            }


                            if (worked > 0)
                            {
                                // Worked hours, rounded to 2 decimals and formatted in the current
                                // culture, replace any code in the main cell: 7.5 hours show "7.5"
                                // or "7,5".
                                code = Math.Round(worked, 2).ToString();
                                rowNr = 1;

                                // Save count and date for total day count
                                //
                                days++;
                                // Worked days and hours are counted only in this branch, so days
                                // whose main cell holds an absence code add nothing here.
                                hours += worked;

                                // Monthly row also has to be added!
                                //
                                if (monthWorkHours.ContainsKey(date))
                                {
                                    // The same date can be hit by several employees; their hours
                                    // are added into one summary cell.
                                    monthWorkHours[date] += worked;
                                }
                                else
                                {
                                    monthWorkHours.Add(date, worked);
                                }
                            }
                        }


                        // Add row
                        //
                        int rowId = addWorkRepRow(workReportHours, WorkRepRowType.Days, rowNr, empCount, employee, 0, date.Day, code);
                        // Day rows are written with 0 agreed hours and their IDs are kept, so
                        // updateAgreedHours can set the month total on them once it is known.
                        addedRowIDs.Add(rowId);

                        // Add more rows
                        //
                        for (int i = 0; i < moreCodes.Count; i++)
                        {
                            // More row
                            //
                            rowId = addWorkRepRow(workReportHours, WorkRepRowType.Days, (int)moreRowNrs[i], empCount, employee, 0, date.Day, moreCodes[i]);
                            // Extra-row IDs are kept too, so they also get the agreed hours.
                            addedRowIDs.Add(rowId);
                        }
                    }

                    // Total agreed Hours
                    agreedHours = Math.Round(agreedHours, 2);

                    // Rounded to 2 decimals before the totals are written and before they are
                    // added to the department sums.
                    hours = Math.Round(hours, 2);
                    weekendHours = Math.Round(weekendHours, 2);
                    holydayHours = Math.Round(holydayHours, 2);

                    // Writes the rounded agreed total onto every day row and extra row added for
                    // this employee.
                    updateAgreedHours(workReportHours, addedRowIDs, agreedHours);

                    // Worked days
                    addWorkRepRow(workReportHours, WorkRepRowType.TotalDays, 1, empCount, employee, agreedHours, days);

                    // Total rows use the enum value as COL_NR, which places them after the day
                    // columns.
                    addWorkRepRow(workReportHours, WorkRepRowType.TotalHours, 1, empCount, employee, agreedHours, hours);

                    // Break hours
                    if (weekendHours > 0)
                    {
                        // Weekend and holiday worked rows are only added when positive.
                        addWorkRepRow(workReportHours, WorkRepRowType.RestHoursWorked, 1, empCount, employee, agreedHours, weekendHours);
                    }

                    // Holiday hours
                    if (holydayHours > 0)
                    {
                        addWorkRepRow(workReportHours, WorkRepRowType.HolyHoursWorked, 1, empCount, employee, agreedHours, holydayHours);
                    }

                    // Absence code matrix
                    foreach (string code in absenceRowNrs.Keys)
                    {
                        // Each code this employee used gets three rows on the code's row number:
                        // the code itself, its days and its hours.
                        AbsenceCounter counter = (AbsenceCounter)absenceRowNrs[code];

                        // Rounded in place, so the value added to the department totals below is
                        // the rounded one.
                        counter.Hours = Math.Round(counter.Hours, 2);

                        addWorkRepRow(workReportHours, WorkRepRowType.AbsenceCode, counter.RowNr, empCount, employee, agreedHours, code);
                        addWorkRepRow(workReportHours, WorkRepRowType.AbsenceDays, counter.RowNr, empCount, employee, agreedHours, counter.Days);
                        addWorkRepRow(workReportHours, WorkRepRowType.AbsenceHours, counter.RowNr, empCount, employee, agreedHours, counter.Hours);

                        // Add to total absences
                        if (totalAbsenceCounters.Contains(code))
                        {
                            ((AbsenceCounter)totalAbsenceCounters[code]).AddToCounter(counter);
                        }
                        else
                        {
                            // The employee's counter object itself becomes the first total for its
                            // code, and later employees add into it. Its rows above are already
                            // written, so those later additions do not change them.
                            totalAbsenceCounters.Add(code, counter);
                        }
                    }

                    // Total counters
                    totalCountSum += days;
                    // Department totals are built from the rounded per-employee values.
                    totalHoursSum += hours;
                    totalAgreedHoursSum += agreedHours;
                    totalWeekendHoursSum += weekendHours;
                    totalHolydaysHoursSum += holydayHours;
                    totalAbsenceCountSum += absenceCountSum;
                    totalAbsenceHoursSum += absenceHoursSum;

                }

                // **** Calculate sumary row ****

                EmployeeRecord emptyRec = new EmployeeRecord(-1, "");
                // The summary block uses employee number 0 and TableNr -1, which becomes its
                // EMPLOYEE_ID, keeping it apart from real employees numbered from 1.
                emptyRec.TableNr = -1;

                totalHoursSum = Math.Round(totalHoursSum, 2);
                totalAgreedHoursSum = Math.Round(totalAgreedHoursSum, 2);

                totalWeekendHoursSum = Math.Round(totalWeekendHoursSum, 2);
                totalHolydaysHoursSum = Math.Round(totalHolydaysHoursSum, 2);
                totalAbsenceHoursSum = Math.Round(totalAbsenceHoursSum, 2);

                // Monthly row, without using days in the command..
                //
                for (DateTime date = firstDate; date <= lastDate; date = date.AddDays(1))
                {
                    // Summary day cells are written only for dates on which someone worked.
                    if (monthWorkHours.ContainsKey(date))
                    {
                        addWorkRepRow(workReportHours, WorkRepRowType.Days, 1, 0, emptyRec, totalAgreedHoursSum, date.Day, Math.Round(monthWorkHours[date], 2));
                    }
                }

                // Summary rows carry the department agreed total as their agreed hours.
                addWorkRepRow(workReportHours, WorkRepRowType.TotalDays, 1, 0, emptyRec, totalAgreedHoursSum, totalCountSum);
                addWorkRepRow(workReportHours, WorkRepRowType.TotalHours, 1, 0, emptyRec, totalAgreedHoursSum, totalHoursSum);
                if (totalHolydaysHoursSum > 0)
                {
                    addWorkRepRow(workReportHours, WorkRepRowType.HolyHoursWorked, 1, 0, emptyRec, totalAgreedHoursSum, totalHolydaysHoursSum);
                }
                if (totalWeekendHoursSum > 0)
                {
                    addWorkRepRow(workReportHours, WorkRepRowType.RestHoursWorked, 1, 0, emptyRec, totalAgreedHoursSum, totalWeekendHoursSum);
                }
                // Absence summary rows appear only when positive.
                if (totalAbsenceCountSum > 0)
                {
                    addWorkRepRow(workReportHours, WorkRepRowType.AbsenceDays, 1, 0, emptyRec, totalAgreedHoursSum, totalAbsenceCountSum);
                }
                if (totalAbsenceHoursSum > 0)
                {
                    addWorkRepRow(workReportHours, WorkRepRowType.AbsenceHours, 1, 0, emptyRec, totalAgreedHoursSum, totalAbsenceHoursSum);
                }

                if (parameters.ShowEmptyCodes)
                {
                    if (showEmptyCodes)
                    {
                        // When every employee shares one country code, zero counters for all
                        // visible reasons of that country are added, so the totals list also shows
                        // unused codes.
                        addZeroHourAbsences(row1TakenByCode, absenceReasons, ref totalAbsenceCounters);
                    }
                }

                // Worker totals code sorting 
                //
                string[] absenceKeys = new string[totalAbsenceCounters.Keys.Count];
                // Keys are copied out of the Hashtable and sorted so the absence totals list in
                // code order; Array.Sort on strings uses the current culture's comparison.
                totalAbsenceCounters.Keys.CopyTo(absenceKeys, 0);
                Array.Sort(absenceKeys);

                foreach (string code in absenceKeys)
                {
                    AbsenceCounter counter = (AbsenceCounter)totalAbsenceCounters[code];
                    counter.Hours = Math.Round(counter.Hours, 2);

                    // Each code yields a days row and an hours row in the absence table.
                    addWorkRepAbsenceRows(workReportAbsences, code, counter.Days, counter.Hours);
                    // Code names are listed only when ShowCodeNames is set; the totals table gets
                    // every code either way.
                    if (parameters.ShowCodeNames)
                    {
                        addWorkRepAbsenceNameRow(workReportAbsenceNames, code, counter.ReasonName);
                    }
                }

            }

            return workReportHours;
        }

        // Adds zero hour absences code breakdowns of common codes
        //
        private void addZeroHourAbsences(string commonCountryCode, AbsenceReasons absenceReasons, ref Hashtable totalAbsenceCounters)
        {
            // Only fills gaps: codes already counted keep their counters. Each visible reason of
            // the common country that is still missing gets a zero counter carrying its name and
            // RowNr 0.
            foreach (DataRow reasonRow in ((DataTable)absenceReasons).Rows)
            {
                bool shouldHide = AbsenceReasons.ShouldHideInReports(reasonRow);
                if (!shouldHide)
                {

                    string reasonCountryCode = DataHelper.ToString(reasonRow["COUNTRY_CODE"]);

                    // must be in common country code
                    if (reasonCountryCode == commonCountryCode)
                    {
                        string code = (string)reasonRow["INT_CODE"];
                        string reasonName = (string)reasonRow["INT_NAME"];

                        if (!totalAbsenceCounters.Contains(code))
                        {
                            totalAbsenceCounters.Add(code, new AbsenceCounter(code, reasonName, 0, 0));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gives each absence code a row within one employee's block and adds the days and hours to
        /// its counter. A code seen before keeps its row. A new pure code takes row 1 if no code
        /// holds it yet; any other new code takes nextFreeRowNr and advances it. Pure A, not-code
        /// B, then pure C get rows 1, 2 and 3.
        /// </summary>
        private int figureOutReportRowNr(string code, string reasonName, bool isNotCode, double days, double hours, ref string row1TakenByCode, ref Hashtable absenceRowNrs, ref int nextFreeRowNr)
        {
            if (absenceRowNrs.Contains(code))
            {
                AbsenceCounter counter = (AbsenceCounter)absenceRowNrs[code];
                counter.AddToCounter(days, hours);
                return counter.RowNr;
            }

            int newRowNr = 0;
            if (!isNotCode && row1TakenByCode == null)
            {
                newRowNr = 1;
                row1TakenByCode = code;
            }
            else
            {
                newRowNr = nextFreeRowNr++;
            }

            AbsenceCounter newCounter = new AbsenceCounter(code, reasonName, newRowNr, days, hours);
            absenceRowNrs.Add(code, newCounter);

            return newRowNr;
        }

        /// <summary>
        /// Rows.Find looks rows up by the table's primary key, the ID returned by addWorkRepRow.
        /// </summary>
        private void updateAgreedHours(WorkReportHours workReportHours, IList<int> addedRowIDs, double agreedHours)
        {
            foreach (int rowId in addedRowIDs)
            {
                DataRow foundRow = ((DataTable)workReportHours).Rows.Find(rowId);
                foundRow["AGREED_HOURS"] = agreedHours;
            }
        }

        private int addWorkRepRow(WorkReportHours workReportHours, WorkRepRowType rowType, int rowNr,
                                    int employeeNr, EmployeeRecord employee, double agreedHours, object reportValue)
        {
            // Overload for total rows: the enum's numeric value becomes COL_NR.
            return addWorkRepRow(workReportHours, rowType, rowNr, employeeNr, employee, agreedHours, (int)rowType, reportValue);
        }

        private int addWorkRepRow(WorkReportHours workReportHours, WorkRepRowType rowType, int rowNr, 
                                    int employeeNr, EmployeeRecord employee, double agreedHours, int colNr, object reportValue)
        {
            DataRow row = ((DataTable)workReportHours).NewRow();

            row["EMPLOYEE_NR"] = employeeNr;
            // EMPLOYEE_ID receives the employee's table number, not a database id; the summary
            // block writes -1.
            row["EMPLOYEE_ID"] = employee.TableNr;
            row["FULL_NAME"] = employee.EmployeeName;
            row["POSITION"] = employee.Position;
            row["AGREED_HOURS"] = agreedHours;

            row["COL_NR"] = colNr;
            row["DATA"] = reportValue;
            row["ROW_NR"] = rowNr;
            // The description and text columns both come from the row type, so the caller passes
            // no captions.
            row["COL_DESC"] = getRowTypeDesc(rowType);
            row["COL_TEXT"] = getRowTypeText(rowType);

            ((DataTable)workReportHours).Rows.Add(row);

            // ID is read back from the added row and later serves as the key for Rows.Find.
            return (int)row["ID"];
        }

        /// <summary>
        /// Writes two rows per code, days then hours. A value of zero or less becomes DBNull so the
        /// cell is blank, and positive values are stored as culture-formatted strings.
        /// </summary>
        private void addWorkRepAbsenceRows(WorkReportAbsences workReportAbsences, string code,
                                            double days, double hours)
        {
            DataRow absenceRow = ((DataTable)workReportAbsences).NewRow();
            absenceRow["ABSENCE_CODE"] = code;
            absenceRow["TYPE"] = Resources.GetString("DaysDesc");
            absenceRow["VALUE"] = days > 0 ? (object)days.ToString() : (object)DBNull.Value;
            ((DataTable)workReportAbsences).Rows.Add(absenceRow);

            absenceRow = ((DataTable)workReportAbsences).NewRow();
            absenceRow["ABSENCE_CODE"] = code;
            absenceRow["TYPE"] = Resources.GetString("HoursDesc");
            absenceRow["VALUE"] = hours > 0 ? (object)hours.ToString() : (object)DBNull.Value;
            ((DataTable)workReportAbsences).Rows.Add(absenceRow);

        }

        /// <summary>
        /// One code-to-name pair per row, for the legend of absence codes.
        /// </summary>
        private void addWorkRepAbsenceNameRow(WorkReportAbsenceNames workReportAbsenceNames, string code, string reasonName)
        {
            DataRow absenceRow = ((DataTable)workReportAbsenceNames).NewRow();
            absenceRow["ABSENCE_CODE"] = code;
            absenceRow["ABSENCE_NAME"] = reasonName;
            ((DataTable)workReportAbsenceNames).Rows.Add(absenceRow);
        }

        /// <summary>
        /// Day cells have no text; other rows use the resource named after the enum member, e.g.
        /// "TotalHours".
        /// </summary>
        private object getRowTypeText(WorkRepRowType rowType)
        {
            if (rowType == WorkRepRowType.Days)
            {
                return DBNull.Value;
            }

            return Resources.GetString(rowType.ToString());
        }

        /// <summary>
        /// Relies on the enum order: values below AbsenceCode, such as TotalHours, get the hours
        /// worked description, and AbsenceCode and above get the absences description.
        /// </summary>
        private string getRowTypeDesc(WorkRepRowType rowType)
        {
            if (rowType == WorkRepRowType.Days)
            {
                return Resources.GetString("DaysDesc");
            }
            else if (rowType < WorkRepRowType.AbsenceCode)
            {
                return Resources.GetString("HoursWorkedDesc");
            }
            else
            {
                return Resources.GetString("AbsencesDesc");
            }
        }

        #region Other functions
        // ***** Other functions ***** //

        public ReportDefinition BuildWeekSumReport(Plan plan, Departments departments, Hashtable holidayCells, Absences absences,
            AbsenceReasons absenceReasons, CalcSalaries calculatedDaySalaries, Budget budget, BudgetRealSale budgetRealSale, 
            PlanReportUIParams parameters, DatePeriod period, Countries countries, bool regReport)
        {
            // regReport switches the caption and labels between planned and registered wording;
            // the data comes from precalculated day salaries.
            ReportDefinition reportDef = 
                new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.WeekSumReport.rdlc");
            string reportCaption = regReport ? "WeekSumRegReport" : "WeekSumReport";

            string displayName;
            if (plan == null)
            {
                DepartmentRecord dep = parameters.SelectedDepartment;
                displayName = getDisplayNameEmpty(dep.DepartmentName, Resources.GetString(reportCaption));
            }
            else
            {
                displayName = getDisplayName(parameters.SelectedDepartment.DepartmentName, Resources.GetString(reportCaption), period.StartDate, period.EndDate);
            }

            reportDef.DisplayName = displayName;

            // Builds per-employee week rows plus summary, cost and budget rows for each weekly
            // chunk.
            WeekSumReport reportData = buildWeekSumReportData(plan, departments, holidayCells, absences,
                absenceReasons, calculatedDaySalaries, budget, budgetRealSale, parameters, period, countries, regReport);

            // Uses the same data source name as the work plan report.
            reportDef.AddDataSource("WorkPlanDS_WeekPlan", reportData);
            reportDef.AddParameter("Department", parameters.SelectedDepartment.DepartmentName);
            reportDef.AddParameter("DepartmentVisible", parameters.ShowAllDepartments.ToString());
            reportDef.AddParameter("DisplayName", displayName);
            reportDef.AddParameter("WeekNrSumReport", Resources.GetString(regReport ? "WeekNrSumRegReport" : "WeekNrSumReport"));
            reportDef.AddParameter("EmployeeText", Resources.GetString("Employee"));
            reportDef.AddParameter("DepartmentText", Resources.GetString("Department"));
            reportDef.AddParameter("WeekText", Resources.GetString("Week"));
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("WorkHoursText", Resources.GetString("WorkedTime"));
            reportDef.AddParameter("PayHoursText", Resources.GetString("PaidTime"));
            reportDef.AddParameter("SalaryText", Resources.GetString("WorkCost"));
            reportDef.AddParameter("TotalSum", Resources.GetString("TotalCost"));
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            reportDef.AddParameter("CostText", Resources.GetString("WorkCost"));
            // Percentage caption built as "<work cost> %".
            reportDef.AddParameter("SalaryPctText", string.Format("{0} %", Resources.GetString("WorkCost")));
            reportDef.AddParameter("SalesText", Resources.GetString("Turnover"));
            reportDef.AddParameter("ArticlesText", Resources.GetString("Articles"));

            // Same seven weekday caption parameters as the work plan report.
            for (DayOfWeek i = DayOfWeek.Sunday; i <= DayOfWeek.Saturday; i++)
            {
                string dayOfWeekString = i.ToString();
                string dayOfWeekValue = CommonFunctions.GetWeekDayName(i, true);

                reportDef.AddParameter(dayOfWeekString + "Text", dayOfWeekValue);
            }

            return reportDef;
        }

        /// <summary>
        /// Same weekly chunking as buildPlanReportData, but over one joined row per employee, with
        /// salary and budget rows added per chunk.
        /// </summary>
        private WeekSumReport buildWeekSumReportData(Plan plan, Departments departments, Hashtable holidayCells, 
            Absences absences, AbsenceReasons absenceReasons, CalcSalaries calculatedDaySalaries, Budget budget, 
            BudgetRealSale budgetRealSale, PlanReportUIParams parameters, DatePeriod period, Countries countries, bool regReport)
        {
            // Create data table
            WeekSumReport table = new WeekSumReport();

            if (plan != null)
            {
                // Get joined employee rows
                //
                IList<DataRow> planEmplJoinedRows = getJoinedEmployeeRows(plan, !parameters.ShowAllDepartments, parameters.SelectedDepartment.DepartmentID);


                DateTime firstDate, lastDate;
                firstDate = period.StartDate;
                lastDate = period.EndDate;

                DateTime weekStartDate = firstDate;

                // Chunks end on a Sunday or on the last date; a Wednesday start gives a short
                // first chunk ending on Sunday.
                for (DateTime date = firstDate; date <= lastDate; date = date.AddDays(1))
                {
                    if (date.DayOfWeek == DayOfWeek.Sunday || date == lastDate)
                    {
                        addWeekToData(table, weekStartDate, date, planEmplJoinedRows, departments, holidayCells, 
                            absences, absenceReasons, calculatedDaySalaries, budget, budgetRealSale, 
                            !parameters.ShowAllDepartments, parameters.SelectedDepartment.DepartmentID, countries, regReport);

                        // Increase week start date
                        weekStartDate = date.AddDays(1);
                    }
                }
            }

            return table;
        }

        /// <summary>
        /// Returns one row per employee, in DefaultView order. Unfiltered, an employee's first
        /// appearance adds the row from plan.GetJoinedEmployeeRow. Filtered, only rows of the
        /// chosen department are taken, and an employee first met in another department stays
        /// unmarked, so a later matching row is still added.
        /// </summary>
        private IList<DataRow> getJoinedEmployeeRows(Plan plan, bool filterDepartment, int filterDepartmentID)
        {
            Hashtable foundEmployeeIDs = new Hashtable();
            IList<DataRow> employeeRows = new List<DataRow>();

            foreach (DataRowView viewRow in ((DataTable)plan).DefaultView)
            {
                DataRow planRow = viewRow.Row;

                int employeeID = (int)planRow["EMPLOYEE_ID"];
                int departmentID = (int)planRow["DEP_ID"];

                if (!foundEmployeeIDs.ContainsKey(employeeID))
                {
                    if (!filterDepartment)
                    {
                        // If not filtered by department, then use the first found department employee for info.
                        //
                        DataRow joinedRow = plan.GetJoinedEmployeeRow(employeeID);
                        employeeRows.Add(joinedRow);

                        foundEmployeeIDs.Add(employeeID, null);
                    }
                    else if (departmentID == filterDepartmentID)
                    {
                        // Else use row from the selected department.
                        //
                        employeeRows.Add(planRow);

                        foundEmployeeIDs.Add(employeeID, null);
                    }
                }
            }

            return employeeRows;
        }

        /// <summary>
        /// Adds one chunk: an Hours row per employee, then Summary and Cost rows, and Budget rows.
        /// Per-day totals are kept in arrays indexed by (int)DayOfWeek, Sunday being 0, and reused
        /// by the budget section.
        /// </summary>
        private void addWeekToData(WeekSumReport reportData, DateTime weekStartDate, DateTime weekEndDate,
            IList<DataRow> planEmplRows, Departments departments, Hashtable holidayCells, Absences absences,
            AbsenceReasons absenceReasons, CalcSalaries calculatedDaySalaries, Budget budget,
            BudgetRealSale budgetRealSale, bool filterDepartment, int filterDepartmentID, Countries countries, bool regReport)
        {
            int week = CommonFunctions.GetWeekNr(weekStartDate);
            string startDateString = weekStartDate.ToShortDateString();
            string endDateString = weekEndDate.ToShortDateString();
            int startOnDay = CommonFunctions.GetDayOfWeekInt(weekStartDate);
            int endOnDay = CommonFunctions.GetDayOfWeekInt(weekEndDate);
            TimeSpan[] agreedTotalTimesByDays = new TimeSpan[7];
            TimeSpan agreedTotalTime = TimeSpan.Zero;
            TimeSpan totalActualPaidTime = TimeSpan.Zero;
            double[] agreedTotalWagesByDays = new double[7];
            // The week wage is kept as decimal so the budget percentages below are computed in
            // decimal arithmetic.
            decimal agreedTotalWage = 0;

            // Go through weekly rows.
            //
            foreach (DataRow empPlanRow in planEmplRows)
            {
                // The row is already in the table when it is returned, so the cell assignments
                // below update it in place.
                DataRow reportRow = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Hours", (string)empPlanRow["EMPLOYEE_NAME"]);

                int employeeID = (int)empPlanRow["EMPLOYEE_ID"];
                string employeeCountryCode = DataHelper.ToString(empPlanRow["COUNTRY_CODE"]);

                TimeSpan totalAgreedHoursWorked = TimeSpan.Zero;
                TimeSpan totalActualPaidTimeEmployee = TimeSpan.Zero;
                double totalAgreedConvertedWage = 0;

                // Go through a weeks days
                //
                for (DateTime date = weekStartDate; date <= weekEndDate; date = date.AddDays(1))
                {
                    DayOfWeek day = date.DayOfWeek;
                    string dateString = date.ToString("yyyy-MM-dd");
                    string colStr = WeekSumReport.GetWeekDayFieldName(day);

                    IList<string> planStrings = new List<string>();
                    object planString = empPlanRow[dateString];
                    // Zero time is not added
                    if (!CommonFunctions.IsZeroTimeString(planString))
                    {
                        planStrings.Add((string)planString);
                    }

                    // Add absence name strings with the end of plannedStrings
                    //
                    string colExtraString = null;
                    DataRow[] absenceRows;
                    // Same absence-before-holiday precedence as the work plan report; here only
                    // the name text is used in the cell.
                    if (absences.IsAbsenceCell(employeeID, date, out absenceRows))
                    {
                        colExtraString = getAbsenceName(absenceRows, absenceReasons, date, ref planStrings);
                    }
                    else
                    {
                        DataRow holidaysRow;
                        if (isInHolidayCells(holidayCells, employeeCountryCode, dateString, out holidaysRow))
                        {
                            colExtraString = HolidaysInPeriod.GetLocalizedFullName(holidaysRow);
                            planStrings = null;
                        }
                    }

                    // Wage and time sums
                    //
                    CalcSalaryItem reportItem;
                    // Unfiltered, the day item sums all of the employee's departments; filtered,
                    // only the selected department's item is used.
                    if (!filterDepartment)
                    {
                        reportItem = calculatedDaySalaries.GetItemSum(employeeID, date);
                    }
                    else
                    {
                        reportItem = calculatedDaySalaries.GetItem(employeeID, filterDepartmentID, date);
                    }

                    TimeSpan workedLength = TimeSpan.Zero;
                    if (reportItem.WorkedTS != null && reportItem.WorkedTS.Length > TimeSpan.Zero)
                    {
                        // The cell shows the first start to the last end of the worked spans,
                        // followed by the absence or holiday text; workedLength is the summed span
                        // length, not end minus start.
                        workedLength = reportItem.WorkedTS.Length;
                        string showTimes = string.Format(
                            "{0}-{1}", CommonFunctions.BuildHoursMinsString(reportItem.WorkedTS.MinStartTime), CommonFunctions.BuildHoursMinsString(reportItem.WorkedTS.MaxEndTime));

                        reportRow[colStr] = showTimes + " " + colExtraString;

                    }
                    else
                    {
                        reportRow[colStr] = colExtraString;
                    }

                    // The day wage is converted from the employee's currency so it can be summed
                    // across countries.
                    double convertedCalcWage = CommonFunctions.ConvertMoney(employeeCountryCode, reportItem.Salary, Options.ConvertToCurrency, countries);

                    totalAgreedHoursWorked += workedLength;

                    // These per-weekday totals feed the Summary row and the Cost and budget day
                    // cells.
                    agreedTotalTimesByDays[(int)day] += workedLength;

                    totalAgreedConvertedWage += convertedCalcWage;

                    agreedTotalWagesByDays[(int)day] += convertedCalcWage;

                    totalActualPaidTimeEmployee += reportItem.PayTime;
                }

                // Set sum rows
                if (totalAgreedHoursWorked > TimeSpan.Zero)
                {
                    // Employee totals are written only when positive, so zero totals leave blank
                    // cells; the chunk totals add only these positive values.
                    agreedTotalTime += totalAgreedHoursWorked;
                    reportRow["WorkHours"] = CommonFunctions.BuildHoursMinsString(totalAgreedHoursWorked);
                }
                if (totalActualPaidTimeEmployee > TimeSpan.Zero)
                {
                    totalActualPaidTime += totalActualPaidTimeEmployee;
                    reportRow["PayHours"] = CommonFunctions.BuildHoursMinsString(totalActualPaidTimeEmployee);
                }
                if (totalAgreedConvertedWage > 0)
                {
                    agreedTotalWage += (decimal)totalAgreedConvertedWage;
                    reportRow["Salary"] = CommonFunctions.FormatAsConvertedMoney(Options.ConvertToCurrency, countries, totalAgreedConvertedWage);
                }
            }

            // The Summary row holds the chunk totals for worked time, paid time and wage, plus
            // worked time per day.
            DataRow reportRowSum = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Summary", Resources.GetString("TotalCost")+":");

            reportRowSum["WorkHours"] = CommonFunctions.BuildHoursMinsString(agreedTotalTime);
            reportRowSum["PayHours"] = CommonFunctions.BuildHoursMinsString(totalActualPaidTime);
            reportRowSum["Salary"] = CommonFunctions.FormatAsConvertedMoney(Options.ConvertToCurrency, countries, (double)agreedTotalWage);

            // A day cell is set only when that weekday's total is nonzero.
            for (int i = 0; i < 7; i++)
            {
                TimeSpan length = agreedTotalTimesByDays[i];
                if (length != TimeSpan.Zero)
                {
                    string rowColStr = WeekSumReport.GetWeekDayFieldName((DayOfWeek)i);
                    reportRowSum[rowColStr] = CommonFunctions.BuildHoursMinsString(length);
                }
            }

            // Wage row
            //
            DataRow reportRowCost = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Cost", Resources.GetString("WorkCost")+":");
            // The Cost row gets only the week total here. Its day cells are filled inside the
            // budget loop, so with no budget they stay empty.
            DataRow reportRowBudgetCost = null;
            DataRow reportRowProcentSplit = null;
            reportRowCost["Salary"] = CommonFunctions.FormatAsConvertedMoney(Options.ConvertToCurrency, countries, (double)agreedTotalWage);

            // Budget
            //
            DataRow reportRowBudget = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Budget", Resources.GetString("Budget")+":");

            // Wages of the days that have a budget
            decimal restBudgetSalary = 0;

            // The Budget row is added for every chunk, but gets values only when budget data is
            // found.
            if (budget != null)
            {
                decimal totalBudgetSales = 0;
                decimal totalRealSales = 0;
                decimal totalBudgetSalary = 0;
                bool isBudgetRowAdded = false;

                for (DateTime date = weekStartDate; date <= weekEndDate; date = date.AddDays(1))
                {
                    DayOfWeek day = date.DayOfWeek;

                    decimal budgetSales;
                    // Each day adds any budget sales, real sales (registration report only) and
                    // budget salary found; any hit marks the budget summary rows as needed.
                    if (budget.FindDateValue(date, 1, Options.ConvertToCurrency, countries, out budgetSales))
                    {
                        totalBudgetSales += budgetSales;
                        isBudgetRowAdded = true;
                    }

                    decimal realSales = 0;
                    // Without regReport, realSales stays 0, so all calculations fall back to
                    // budget sales.
                    if (regReport && budgetRealSale.FindDateValue(date, Options.ConvertToCurrency, countries, out realSales))
                    {
                        totalRealSales += realSales;
                        isBudgetRowAdded = true;
                    }

                    decimal budgetSalary;
                    if (budget.FindDateValue(date, 2, Options.ConvertToCurrency, countries, out budgetSalary))
                    {
                        totalBudgetSalary += budgetSalary;
                        isBudgetRowAdded = true;
                    }

                    // The day's budget percentage is budget salary / budget sales × 100; the
                    // budget cost cell applies it to real sales when recorded, else shows the
                    // budget salary. Budget sales 2000 and salary 500 give 25%, and real sales
                    // 2400 give 600.00.
                    decimal budgetProcent = budgetSales != 0 ? budgetSalary * 100 / budgetSales : 0;
                    decimal budgetColValue = realSales > 0 ? realSales * budgetProcent / 100 : budgetSalary;
                    double workedDayAmount = agreedTotalWagesByDays[(int)day];

                    // restBudgetSalary sums wages only on days with some budget or sales figure,
                    // so it can be compared with the sales of those days.
                    if (budgetSales > 0 || realSales > 0 || budgetSalary > 0)
                    {
                        restBudgetSalary += (decimal)workedDayAmount;
                    }

                    // Days without wage get no Cost, percentage or budget cost cell.
                    if (workedDayAmount != 0)
                    {
                        string colNameStrEmp = WeekSumReport.GetWeekDayFieldName(day);

                        reportRowCost[colNameStrEmp] = CommonFunctions.FormatAsConvertedMoney(Options.ConvertToCurrency, countries, workedDayAmount);

                        // Cost procent is calculated from real sales if recorded, otherwise from budgeted sales
                        //
                        if (realSales > 0 || budgetSales > 0)
                        {
                            // Cost percentage is the day wage / sales × 100, preferring real
                            // sales: a wage of 540 on real sales of 2400 gives 22.50%.
                            double costProcent = (double)((decimal)workedDayAmount * 100 / (realSales > 0 ? realSales : budgetSales));

                            // The percentage and budget cost rows are created lazily on the first
                            // qualifying day, so weeks without one lack those rows.
                            if (reportRowProcentSplit == null)
                            {
                                reportRowProcentSplit = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Cost", Resources.GetString("ProcentSplit") + ":");
                            }
                            reportRowProcentSplit[colNameStrEmp] = costProcent.ToString("0.00") + "%";

                            if (reportRowBudgetCost == null)
                            {
                                reportRowBudgetCost = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Cost", Resources.GetString("Budget") + ":");
                            }
                            reportRowBudgetCost[colNameStrEmp] = budgetColValue.ToString("0.00");
                        }
                    }
                }

                // Sum rows
                //
                decimal totalBudgetProcent = totalBudgetSales != 0 ? totalBudgetSalary * 100 / totalBudgetSales : 0;
                // Totals follow the daily rules: budget sales 10000 and budget salary 2500 give
                // 25%; real sales 12000 with wages of 2800 give 23.33% actual, a budget amount of
                // 3000, a difference of 200 and 1.67 points.
                decimal totalActualProcent = totalRealSales > 0 ? restBudgetSalary * 100 / totalRealSales : (totalBudgetSales != 0 ? restBudgetSalary * 100 / totalBudgetSales : 0);
                decimal totalBudgetAmount = totalRealSales > 0 ? totalRealSales * totalBudgetProcent / 100 : totalBudgetSalary;
                decimal difBudgetSalary = totalBudgetAmount - restBudgetSalary;
                decimal difBudgetProcent = totalBudgetProcent - totalActualProcent;

                // The budget, actual and difference values are written only when some budget or
                // sales value was found this week.
                if (isBudgetRowAdded)
                {
                    if (reportRowProcentSplit != null)
                    {
                        reportRowProcentSplit["Salary"] = totalActualProcent.ToString("0.00") + "%";
                    }
                    if (reportRowBudgetCost != null)
                    {
                        reportRowBudgetCost["Salary"] = totalBudgetAmount.ToString("0.00");
                    }

                    // The actual row's label says registered or planned time depending on the
                    // report kind.
                    DataRow reportRowActualBudget = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Budget", Resources.GetString(regReport ? "RegTime" : "Planned") + ":");
                    DataRow reportRowDifBudget = addWeekSumDataRow(ref reportData, week, startDateString, endDateString, startOnDay, endOnDay, "Budget", Resources.GetString("Difference") + ":");

                    // Budget values
                    //
                    reportRowBudget["Salary"] = totalBudgetAmount.ToString("0.00");
                    reportRowBudget["SalaryPct"] = totalBudgetProcent.ToString("0.00") + "%";
                    // Sales cells appear only when positive; the difference needs both totals.
                    if (totalBudgetSales > 0)
                    {
                        reportRowBudget["Sales"] = totalBudgetSales.ToString("0.00");
                    }

                    // Actual values
                    //
                    reportRowActualBudget["Salary"] = restBudgetSalary.ToString("0.00");
                    reportRowActualBudget["SalaryPct"] = totalActualProcent.ToString("0.00") + "%";
                    if (totalRealSales > 0)
                    {
                        reportRowActualBudget["Sales"] = totalRealSales.ToString("0.00");
                    }

                    // Difference values
                    //
                    reportRowDifBudget["Salary"] = difBudgetSalary.ToString("0.00");
                    reportRowDifBudget["SalaryPct"] = difBudgetProcent.ToString("0.00") + "%";
                    // Sales difference is real minus budget, so selling above budget gives a
                    // positive value.
                    if (totalBudgetSales > 0 && totalRealSales > 0)
                    {
                        reportRowDifBudget["Sales"] = (totalRealSales - totalBudgetSales).ToString("0.00");
                    }
                }
            }
        }

        /// <summary>
        /// The row is added to the table before it is returned; callers set further columns on the
        /// returned row afterwards.
        /// </summary>
        private DataRow addWeekSumDataRow(ref WeekSumReport reportData, int weekNr, string startDateString, string endDateString, int startOnDay, int endOnDay, string rowTypeString, string nameFieldString)
        {
            DataRow row = ((DataTable)reportData).NewRow();

            row["WeekNr"] = weekNr;
            row["StartDate"] = startDateString;
            row["EndDate"] = endDateString;
            row["StartOn"] = startOnDay;
            row["EndOn"] = endOnDay;
            row["RowType"] = rowTypeString;
            row["Name"] = nameFieldString;

            ((DataTable)reportData).Rows.Add(row);

            return row;
        }

        // Statistical report summary part
        //
        public ReportDefinition BuildExportStatSumReport(DateTime startDate, DateTime endDate, ExportResultSum exportSum, Countries countries)
        {
            // The summary part of the statistics report has one row per department run, with money
            // in a single currency chosen by the builder.
            ReportDefinition reportDef =
                new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.ExportStatReport.rdlc");

            string displayName = getDisplayName(Resources.GetString("StatisticalSumReport"), startDate, endDate);

            reportDef.DisplayName = displayName;

            string convertToCurrency;
            // The builder reports which currency it used, so the symbol parameter below matches
            // the sums.
            DataView reportSum = buildExportStatSumReportData(exportSum, countries, out convertToCurrency);

            reportDef.AddDataSource("reportData_EXPORT_SUM", reportSum);
            reportDef.AddParameter("Report_Caption", displayName);
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("Department", Resources.GetString("Department"));
            reportDef.AddParameter("TotalSum", Resources.GetString("TotalCost"));
            reportDef.AddParameter("Agreed_Col", Resources.GetString("AgreedTime"));
            reportDef.AddParameter("Planned_Col", Resources.GetString("PlannedTime"));
            reportDef.AddParameter("Registered_Col", Resources.GetString("RegTime"));
            reportDef.AddParameter("Paid_Col", Resources.GetString("PaidTime"));
            reportDef.AddParameter("Salary_Col", Resources.GetString("Salary"));
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            NumberFormatInfo numberFormat;
            // The currency symbol comes from the number format for the chosen currency.
            CommonFunctions.GetCurrencyMoneyFormat(convertToCurrency, countries, out numberFormat);

            reportDef.AddParameter("CurrencySign", numberFormat.CurrencySymbol);
            return reportDef;
        }

        /// <summary>
        /// Collapses consecutive rows with the same DEP_ID into one row per run, so the input must
        /// be ordered by department: a department appearing in two separate runs yields two rows.
        /// </summary>
        private DataView buildExportStatSumReportData(ExportResultSum exportSum, Countries countries, out string convertToCurrency)
        {
            convertToCurrency = Options.ConvertToCurrency;
            if (convertToCurrency == null)
            {
                bool sameCurrency = true;
                string lastCurrency = null;

                if (((DataTable)exportSum).Rows.Count > 0)
                {
                    string countryCode = (string)((DataTable)exportSum).Rows[0]["COUNTRY_CODE"];
                    lastCurrency = countries.GetCountryCurrencyCode(countryCode);

                    // Check if any different countrycode is found..
                    DataRow[] notSameCountryRows = ((DataTable)exportSum).Select(string.Format("{0} <> '{1}'", 
                        "COUNTRY_CODE", countryCode));
                    sameCurrency = notSameCountryRows.Length > 0;
                }

                if (sameCurrency)
                {
                    // If departments are in different currencies, then show sums in default currency.
                    //
                    convertToCurrency = "EUR";
                }
                else
                {
                    // Otherwise show in the currency of the departments.
                    //
                    convertToCurrency = lastCurrency;
                }
            }

            // Create data table
            //
            ExportResultSum table = new ExportResultSum();

            // -1 means no department yet, so nothing is flushed before the first row.
            int lastDepID = -1;
            string lastDepName = null;

            decimal agreedHours = 0;
            decimal plannedHours = 0;
            decimal registeredHours = 0;
            decimal paidHours = 0;
            decimal paySum = 0;

            foreach (DataRow detailsRow in ((DataTable)exportSum).Rows)
            {
                int depID = (int)detailsRow["DEP_ID"];

                // A department change flushes the previous run's sums and resets them.
                if (depID != lastDepID && lastDepID != -1)
                {
                    DataRow row = ((DataTable)table).NewRow();

                    row["DEP_ID"] = lastDepID;
                    row["DEP_NAME"] = lastDepName;
                    row["AGREED_HOURS"] = agreedHours;
                    row["PLANNED_HOURS"] = plannedHours;
                    row["REGISTERED_HOURS"] = registeredHours;
                    row["PAID_HOURS"] = paidHours;
                    row["PAY_SUM"] = paySum;

                    ((DataTable)table).Rows.Add(row);

                    agreedHours = 0;
                    plannedHours = 0;
                    registeredHours = 0;
                    paidHours = 0;
                    paySum = 0;
                }

                lastDepID = depID;
                lastDepName = (string)detailsRow["DEP_NAME"];
                agreedHours += DataHelper.ToDecimal(detailsRow["AGREED_HOURS"], 0);
                plannedHours += DataHelper.ToDecimal(detailsRow["PLANNED_HOURS"], 0);
                registeredHours += DataHelper.ToDecimal(detailsRow["REGISTERED_HOURS"], 0);
                paidHours += DataHelper.ToDecimal(detailsRow["PAID_HOURS"], 0);

                string countryCode = (string)detailsRow["COUNTRY_CODE"];
                // PAY_SUM is cast straight to decimal, converted through double and added back as
                // decimal.
                decimal paySumRow = (decimal)detailsRow["PAY_SUM"];
                paySumRow = (decimal)CommonFunctions.ConvertMoney(countryCode, (double)paySumRow, convertToCurrency, countries);

                paySum += paySumRow;
            }

            // Flushes the last run; an empty input adds no rows.
            if (lastDepID != -1)
            {
                DataRow row = ((DataTable)table).NewRow();

                row["DEP_ID"] = lastDepID;
                row["DEP_NAME"] = lastDepName;
                row["AGREED_HOURS"] = agreedHours;
                row["PLANNED_HOURS"] = plannedHours;
                row["REGISTERED_HOURS"] = registeredHours;
                row["PAID_HOURS"] = paidHours;
                row["PAY_SUM"] = paySum;

                ((DataTable)table).Rows.Add(row);
            }

            // The caller gets the default view of the new table, in insertion order.
            return ((DataTable)table).DefaultView;
        }

        // Statistical report detail part
        //
        public ReportDefinition BuildExportStatDetailSumReport(DateTime startDate, DateTime endDate, bool onlyTotals, DataView exportDetailSum, Countries countries)
        {
            // The detail part has one row per department and salary account run; onlyTotals lets
            // the layout hide the detail rows.
            ReportDefinition reportDef =
                new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.ExportStatDetailReport.rdlc");

            string displayName = getDisplayName(Resources.GetString("StatisticalDetailReport"), startDate, endDate);

            reportDef.DisplayName = displayName;

            string convertToCurrency;
            // As in the summary part, the builder picks the currency and reports it.
            DataView detailSum = buildExportStatDetailSumReportData(exportDetailSum, countries, out convertToCurrency);

            reportDef.AddDataSource("reportData_EXPORT_SUM_DETAILS", detailSum);
            reportDef.AddParameter("Report_Caption", displayName);
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));
            reportDef.AddParameter("Department", Resources.GetString("Department"));
            reportDef.AddParameter("SalaryType_Col", Resources.GetString("SalaryType"));
            reportDef.AddParameter("TotalSum", Resources.GetString("TotalCost"));
            reportDef.AddParameter("Hours_Col", Resources.GetString("HoursDesc"));
            reportDef.AddParameter("AveragePayPerHour_Col", Resources.GetString("Average"));
            reportDef.AddParameter("Salary_Col", Resources.GetString("Salary"));
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());

            NumberFormatInfo numberFormat;
            CommonFunctions.GetCurrencyMoneyFormat(convertToCurrency, countries, out numberFormat);

            reportDef.AddParameter("CurrencySign", numberFormat.CurrencySymbol);
            // Passed as "True" or "False".
            reportDef.AddParameter("OnlyTotals", onlyTotals.ToString());
            return reportDef;
        }

        /// <summary>
        /// Groups consecutive rows of the view by DEP_ID and ACCOUNT_DESC, so the view must be
        /// sorted on both; totals hours and converted pay, and averages the per-row hourly pay.
        /// </summary>
        private DataView buildExportStatDetailSumReportData(DataView exportDetailSum, Countries countries, out string convertToCurrency)
        {
            convertToCurrency = Options.ConvertToCurrency;
            if (convertToCurrency == null)
            {
                bool sameCurrency = false;
                string lastCurrency = null;
                if (exportDetailSum.Count > 0)
                {
                    string countryCode = (string)exportDetailSum[0]["COUNTRY_CODE"];
                    lastCurrency = countries.GetCountryCurrencyCode(countryCode);

                    foreach (DataRowView viewRow in exportDetailSum)
                    {
                        if ((string)viewRow["COUNTRY_CODE"] != countryCode)
                        {
                            sameCurrency = true;
                            break;
                        }
                    }
                }
                else
                {
                    sameCurrency = true;
                }

                if (sameCurrency)
                {
                    // If departments are in different currencies, then show sums in default currency.
                    //
                    convertToCurrency = "EUR";
                }
                else
                {
                    // Otherwise show in the currency of the departments.
                    //
                    convertToCurrency = lastCurrency;
                }
            }


            // Create data table
            //
            ExportResultStatDetailSum table = new ExportResultStatDetailSum();

            int lastDepID = -1;
            string lastDepName = null;
            string lastAccountDesc = null;
            string lastAccountDescTr = null;
            double hours = 0;
            double averagePayPerHour = 0;
            double averageCount = 0;
            double paySum = 0;

            foreach (DataRowView viewRow in exportDetailSum)
            {
                int depID = (int)viewRow["DEP_ID"];
                string accountDesc = (string)viewRow["ACCOUNT_DESC"];

                // A change of either department or account flushes the previous group.
                if (depID != lastDepID && lastDepID != -1 ||
                    accountDesc != lastAccountDesc && lastAccountDesc != null)
                {
                    DataRow row = ((DataTable)table).NewRow();

                    row["DEP_ID"] = lastDepID;
                    row["DEP_NAME"] = lastDepName;
                    row["ACCOUNT_DESC"] = lastAccountDesc;
                    row["ACCOUNT_DESC_TRANSLATED"] = lastAccountDescTr;
                    row["HOURS"] = hours;
                    // An average of per-row averages, not weighted by hours: rows at 20 and 30
                    // with 10 and 1 hours give 25. Each flushed group has at least one row, so
                    // averageCount is at least 1.
                    row["AVG_PAY_PER_HOUR"] = averagePayPerHour / averageCount;
                    row["PAY_SUM"] = paySum;

                    ((DataTable)table).Rows.Add(row);

                    hours = 0;
                    averagePayPerHour = 0;
                    averageCount = 0;
                    paySum = 0;
                }

                lastDepID = depID;
                lastDepName = (string)viewRow["DEP_NAME"];
                lastAccountDesc = accountDesc;
                lastAccountDescTr = (string)viewRow["ACCOUNT_DESC_TRANSLATED"];

                // HOURS and AVG_PAY_PER_HOUR are cast directly to double, so DBNull values throw.
                hours += (double)viewRow["HOURS"];

                string countryCode = (string)viewRow["COUNTRY_CODE"];
                double convertedAvgPayPerHour = (double)viewRow["AVG_PAY_PER_HOUR"];
                // Each row's average pay is converted in its own country's currency before being
                // averaged.
                convertedAvgPayPerHour = CommonFunctions.ConvertMoney(countryCode, convertedAvgPayPerHour, convertToCurrency, countries);

                averagePayPerHour += convertedAvgPayPerHour;
                averageCount++;

                double convertedPay = (double)viewRow["PAY_SUM"];
                convertedPay = CommonFunctions.ConvertMoney(countryCode, convertedPay, convertToCurrency, countries);

                paySum += convertedPay;
            }

            // Flushes the last group; an empty view adds no rows.
            if (lastDepID != -1)
            {
                DataRow row = ((DataTable)table).NewRow();

                row["DEP_ID"] = lastDepID;
                row["DEP_NAME"] = lastDepName;
                row["ACCOUNT_DESC"] = lastAccountDesc;
                row["ACCOUNT_DESC_TRANSLATED"] = lastAccountDescTr;
                row["HOURS"] = hours;
                row["AVG_PAY_PER_HOUR"] = averagePayPerHour / averageCount;
                row["PAY_SUM"] = paySum;

                ((DataTable)table).Rows.Add(row);
            }

            return ((DataTable)table).DefaultView;
        }

        public ReportDefinition BuildContactListReport(string selectionName, DataTable contactList, ContactListReportUIParams parameters)
        {
            // The layout XML is loaded and rewritten on every call, so column widths and data
            // fields follow the current field selection.
            Stream reportResource = prepareContactListReport(parameters, "JALLEVIO.BRARALIX.Common.Reports.ContactList.rdlc");
            ReportDefinition reportDef =
                new ReportDefinition(true, reportResource);

            // A null contact list selects the Empty caption.
            string displayName = contactList != null ?
                getDisplayName(selectionName, Resources.GetString("ContactListReport")) :
                getDisplayNameEmpty(selectionName, Resources.GetString("ContactListReport"));

            reportDef.DisplayName = displayName;

            DataView contactListView = new DataView(contactList);
            // The view's sort string comes from the selected sort fields.
            contactListView.Sort = parameters.GetSortString();

            reportDef.AddDataSource("ContactDS_Contacts", contactListView);
            reportDef.AddParameter("DisplayName", displayName);
            reportDef.AddParameter("Language", CommonFunctions.GetPCCultureCountryCode());
            reportDef.AddParameter("PageText", Resources.GetString("Page"));
            reportDef.AddParameter("PageOfText", Resources.GetString("PageOf"));

            // Field captions and names
            //
            reportDef.AddParameter("FieldCount", parameters.SelectedFields.Count.ToString());

            Hashtable fieldNames = parameters.GetSelectedFieldsAsTable();
            string[] contactFields = Enum.GetNames(typeof(ContactListFields));
            // Exactly MaxFields caption parameters are added; slots past the selection get the
            // placeholder "Field", so the parameter set has the same size whatever is selected.
            for (int i = 0; i < ContactListReportUIParams.MaxFields; i++)
            {
                string fieldCaptionKey = string.Format("Field{0}Caption", i);
                if (i < parameters.SelectedFields.Count)
                {
                    // Selected field names are translated for their captions.
                    string contactField = parameters.SelectedFields[i];

                    // Translate
                    reportDef.AddParameter(fieldCaptionKey, CommonFunctions.Translate(contactField));
                }
                else
                {
                    reportDef.AddParameter(fieldCaptionKey, "Field");
                }
            }

            return reportDef;
        }

        /// <summary>
        /// Loads the RDLC from the assembly that defines ReportDefinition, rewrites column widths
        /// and data field names, and returns the result as a new UTF-8 MemoryStream that
        /// ReportDefinition reads.
        /// </summary>
        private Stream prepareContactListReport(ContactListReportUIParams parameters, string reportResourceName)
        {
            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            // With XmlResolver null, loading does not fetch external resources such as DTDs.
            xmlDoc.XmlResolver = null;

			System.Reflection.Assembly asm = System.Reflection.Assembly.GetAssembly(typeof(ReportDefinition));
            // A missing resource name gives a null stream, and Load then throws.
            Stream stream = asm.GetManifestResourceStream(reportResourceName);
            xmlDoc.Load(stream);

            // Widths are applied to table columns in order, and selected fields are placed first
            // in the field list.
            changeReportTableColumnWidths(parameters.GetSelectedFieldColumnWidths(), ref xmlDoc);
            changeReportTableDataFieldNames(parameters.GetAllFieldsSelectedFirst(), ref xmlDoc);


            // OuterXml is encoded as UTF-8 bytes and the stream starts at position 0.
            byte[] byteArray = Encoding.UTF8.GetBytes(xmlDoc.OuterXml);
            return new MemoryStream(byteArray);
        }

        /// <summary>
        /// Walks the Field elements in document order. Only those whose DataField starts with
        /// "Field" are rewritten, each taking the next name; the others are skipped without using a
        /// name. Stops once names run out or MaxFields are used.
        /// </summary>
        private void changeReportTableDataFieldNames(IList<string> fields, ref System.Xml.XmlDocument xmlDoc)
        {
            int i = 0;
            foreach (System.Xml.XmlNode xmlTableRow in xmlDoc.GetElementsByTagName("Field"))
            {
                if (i < fields.Count && i < ContactListReportUIParams.MaxFields)
                {
                    if (xmlTableRow["DataField"].InnerText.StartsWith("Field"))
                    {
                        xmlTableRow["DataField"].InnerText = fields[i++];
                    }
                }
                else
                {
                    break;
                }
            }
        }

        /// <summary>
        /// The nth TableColumn gets the nth width; columns past the array keep the width from the
        /// layout.
        /// </summary>
        private void changeReportTableColumnWidths(string[] widths, ref System.Xml.XmlDocument xmlDoc)
        {
            int i = 0;
            foreach (System.Xml.XmlNode xmlTableRow in xmlDoc.GetElementsByTagName("TableColumn"))
            {
                if (i < widths.Length)
                {
                    xmlTableRow["Width"].InnerText = widths[i++];
                }
                else
                {
                    break;
                }
            }
        }

        #endregion

        /// <summary>
        /// Tallies days and hours for one absence code, together with the row that code occupies in
        /// one employee's block. RowNr is 0 for counters made with the shorter constructor, such as
        /// zero counters from addZeroHourAbsences.
        /// </summary>
        private class AbsenceCounter
        {
            private string reasonCode;
            private string reasonName;
            private int rowNr;
            private double days;
            private double hours;

            public string ReasonCode
            {
                get { return reasonCode; }
                set { reasonCode = value; }
            }

            public string ReasonName
            {
                get { return reasonName; }
                set { reasonName = value; }
            }

            public int RowNr
            {
                get { return rowNr; }
                set { rowNr = value; }
            }

            public double Days
            {
                get { return days; }
                set { days = value; }
            }

            public double Hours
            {
                get { return hours; }
                set { hours = value; }
            }

            public AbsenceCounter(string reasonCode, string reasonName, double days, double hours)
            {
                this.reasonCode = reasonCode;
                this.reasonName = reasonName;
                this.days = days;
                this.hours = hours;
                rowNr = 0;
            }

            public AbsenceCounter(string reasonCode, string reasonName, int rowNr, double days, double hours)
                : this(reasonCode, reasonName, days, hours)
            {
                this.rowNr = rowNr;
            }

            /// <summary>
            /// Adds to the running days and hours; the code, name and row are unchanged.
            /// </summary>
            public void AddToCounter(double days, double hours)
            {
                this.days += days;
                this.hours += hours;
            }

            public void AddToCounter(AbsenceCounter counter)
            {
                // Merges another counter's days and hours into this one, as done when building the
                // department totals.
                AddToCounter(counter.Days, counter.Hours);
            }
        }

        /// <summary>
        /// The numeric values become COL_NR for rows that are not day cells. Day cells use the day
        /// of month, at most 31, so these values from 32 upward place the total columns after every
        /// day; getRowTypeDesc also relies on their order.
        /// </summary>
        private enum WorkRepRowType
        {
            Days = 1,
            TotalDays = 32,
            TotalHours = 33,
            OTHours = 35,
            RestHoursWorked = 39,
            HolyHoursWorked = 40,
            AbsenceCode = 41,
            AbsenceDays = 42,
            AbsenceHours = 43,
        }

    }
}
