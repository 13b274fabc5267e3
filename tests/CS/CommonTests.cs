/*
 * Covers time string parsing and arithmetic, registration and pay-rule reading, translated texts,
 * and the controls, XML import and export and report definitions built on them. Controls run on a
 * real shown form: OnShownForm hosts one control and pumps messages before the checks. Click
 * presses a named button and pumps again so that its handlers have run. XML round trips write rows
 * with the tables' EncodeAsXml into a DATA element, reload the text as an XmlDocument, and read it
 * back with LoadFromXml into fresh tables. The Common collection keeps these tests from running in
 * parallel with each other, which matters where one of them changes static configuration.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using JALLEVIO.BRARALIX.Common;
using JALLEVIO.BRARALIX.Common.Controls;
using JALLEVIO.BRARALIX.Common.Data;
using JALLEVIO.BRARALIX.Common.Reports;
using Microsoft.Reporting.WinForms;
using Xunit;

namespace JALLEVIO.Tests
{
    /// <summary>Part 025 (BRARALIX Common): time strings, texts, controls and report definitions.</summary>
    [Collection("Common")]
    public class CommonTests
    {
        // ---- time strings ----

        [Fact]
        public void TimeStringsParseBuildMergeCutAndSplitNights()
        {
            // The format is HHMM-HHMM:MMM, with the break in minutes. So 8 h, 16 h and 30 minutes
            // give 0800-1600:030, and splitting it returns the same three spans.
            string built = CommonFunctions.BuildTimeString(TimeSpan.FromHours(8), TimeSpan.FromHours(16), TimeSpan.FromMinutes(30));
            Assert.Equal("0800-1600:030", built);
            CommonFunctions.SplitValidTimeString(built, out string mark, out TimeSpan start, out TimeSpan end, out TimeSpan brk);
            Assert.Equal(new[] { TimeSpan.FromHours(8), TimeSpan.FromHours(16), TimeSpan.FromMinutes(30) }, new[] { start, end, brk });

            // Short input is normalised with zero-padded hours and a :000 break; hour 26 is
            // rejected.
            Assert.True(CommonFunctions.ValidateTimeString("8-16", out string valid));
            Assert.Equal("0800-1600:000", valid);
            Assert.False(CommonFunctions.ValidateTimeString("8-26", out valid));

            // Joining with true merges the overlapping 0800-1200 and 1100-1600 into one 8 h entry.
            // Cutting 1200-1300 out of 0800-1600 leaves two entries.
            TimeStringCol joined = new TimeStringCol("0800-1200").Join(new TimeStringCol("1100-1600"), true);
            Assert.Equal("0800-1600", joined.ToString());
            Assert.Equal(TimeSpan.FromHours(8), joined.Length);
            Assert.Equal("0800-1200, 1300-1600", new TimeStringCol("0800-1600").CutTimeStrings(new List<string> { "1200-1300" }).ToString());

            // A shift across midnight splits at 2400 into an evening part and a next-day part
            // starting at 0000.
            Assert.True(TimeStringCol.SplitNightShifts("2200-0600", out string day1, out string day2));
            Assert.Equal("2200-2400", day1);
            Assert.Equal("0000-0600", day2);
        }

        [Fact]
        public void ShiftRoleMarksPrefixTimeStrings()
        {
            // Marks are static configuration, so the old value is restored in finally for the
            // tests that follow.
            IDictionary<string, string> saved = Configuration.ShiftRoleTimeStringMarks;
            try
            {
                Configuration.ShiftRoleTimeStringMarks = new Dictionary<string, string> { { "N", "Nurse" } };
                // With N registered, the leading N is split off as the mark and the rest parses as
                // usual.
                CommonFunctions.SplitValidTimeString("N0800-1600", out string mark, out TimeSpan start, out TimeSpan end, out TimeSpan brk);
                Assert.Equal("N", mark);
                Assert.Equal(TimeSpan.FromHours(16), end);
                // A null time string is an empty one, also when marks are set.
                CommonFunctions.SplitValidTimeString(null, out mark, out start, out end, out brk);
                Assert.Null(mark);
            }
            finally
            {
                Configuration.ShiftRoleTimeStringMarks = saved;
            }
        }

        [Fact]
        public void BreaksGoIntoAnEntryLongerThanTheBreaks()
        {
            // 0800-1000 encloses the 2 h break span but is not longer than it, so 1200-1800 takes it.
            TimeStringCol col = new TimeStringCol("0800-1000, 1200-1800");
            col.InsertBreaks(new TimeStringCol("0800-1000"));
            Assert.Equal(TimeSpan.Zero, col.TimeStrings[0].BreakTime);
            Assert.Equal(TimeSpan.FromHours(2), col.TimeStrings[1].BreakTime);
        }

        // ---- registrations and pay rules ----

        [Fact]
        public void StrayBreakInAfterAnOutStartsTheNextWorkPeriod()
        {
            DateTime day = new DateTime(2024, 6, 3);
            Registrations regs = new Registrations();
            // The punches are In at 8, Out at 12, a BreakIn at 13 with no break open, and Out at
            // 17.
            regs.AddNewRow(1, 1, day.AddHours(8), RegCodes.In);
            regs.AddNewRow(1, 1, day.AddHours(12), RegCodes.Out);
            regs.AddNewRow(1, 1, day.AddHours(13), RegCodes.BreakIn);
            regs.AddNewRow(1, 1, day.AddHours(17), RegCodes.Out);
            // A punch stored without its registration time is read too.
            regs.Rows[0][Registrations.REG_TIME_FIELD] = DBNull.Value;
            // The BreakIn opens a second period, so there are two entries, and the wrong flag
            // reports the irregular punch.
            Assert.Equal("0800-1200, 1300-1700", regs.GetRegisteredValue(1, 1, day, null, out bool wrong));
            Assert.True(wrong);
        }

        [Fact]
        public void TimeBankTariffHoldsPastItsLastStartHour()
        {
            RuleDefs defs = new RuleDefs();
            DataRow row = defs.NewRow();
            row[RuleDefs.EDITION_ID_FIELD] = 1;
            row[RuleDefs.TYPE_FIELD] = "OT";
            // The base tariff is 50%, and 100% applies to hours past 18.
            row[RuleDefs.PARAMETERS_FIELD] = "50%,100%(>18)";
            row[RuleDefs.TIMEBANK_TARIFF_FIELD] = "25%";
            // The evening band of the pay tariffs keeps the time-bank tariff that starts at hour 0.
            PayPeriod period = new PayPeriod("1800-2000", row, 18);
            // The 1800-2000 band uses the 100% part, read as 1.0, while the 25% time-bank tariff
            // reads as 0.25.
            Assert.Equal(1.0, period.Tariff);
            Assert.Equal(0.25, period.TimeBankTariff);
        }

        // ---- configuration and texts ----

        [Fact]
        public void TextsTranslateOrFallBackToTheKey()
        {
            // Known keys give their text, and an unknown key comes back unchanged.
            Assert.Equal("Overtime", CommonFunctions.Translate("OT"));
            Assert.Equal("NoSuchKey", CommonFunctions.Translate("NoSuchKey"));
            // Period codes translate too, here with the minimum date. WeekNr is a format text
            // filled with the number.
            Assert.Equal("On saturdays", CommonFunctions.Translate(PeriodCodes.Saturday, DateTime.MinValue));
            Assert.Equal("Week 5", Resources.GetStringFormat("WeekNr", 5));
        }

        // ---- controls ----

        private static void OnShownForm(Control control, Action action)
        {
            // The control needs a shown parent form to get a handle. DoEvents lets the show and
            // layout messages run before the checks, and disposing the form also disposes the
            // control.
            using (Form form = new Form())
            {
                form.Controls.Add(control);
                form.Show();
                Application.DoEvents();
                action();
                form.Close();
            }
        }

        private static void Click(Control parent, string name)
        {
            ((Button)parent.Controls[name]).PerformClick();
            Application.DoEvents();
        }

        [Fact]
        public void PeriodControlStepsByWeekMonthAndYear()
        {
            PeriodControl pc = new PeriodControl();
            int after = 0;
            // Only changes made by the buttons count: the six date assignments below add nothing,
            // and the three clicks give 3.
            pc.AfterDatesChange += sender => after++;
            OnShownForm(pc, () =>
            {
                pc.MaxPeriodLengthInMonths = 12;
                pc.StartDate = new DateTime(2008, 11, 3);
                pc.EndDate = new DateTime(2008, 11, 9);
                // A Monday-to-Sunday week steps forward by seven days.
                Click(pc, "btnNextDate");
                Assert.Equal(new DateTime(2008, 11, 10), pc.StartDate);
                Assert.Equal(new DateTime(2008, 11, 16), pc.EndDate);

                pc.StartDate = new DateTime(2008, 11, 1);
                pc.EndDate = new DateTime(2008, 11, 30);
                // A whole month steps to the whole previous month, even though October has 31 days
                // and November 30.
                Click(pc, "btnPrevDate");
                Assert.Equal(new DateTime(2008, 10, 1), pc.StartDate);
                Assert.Equal(new DateTime(2008, 10, 31), pc.EndDate);

                pc.StartDate = new DateTime(2008, 1, 1);
                pc.EndDate = new DateTime(2008, 12, 31);
                // A whole year steps forward by one year.
                Click(pc, "btnNextDate");
                Assert.Equal(new DateTime(2009, 1, 1), pc.StartDate);
                Assert.Equal(new DateTime(2009, 12, 31), pc.EndDate);
            });
            Assert.Equal(3, after);
        }

        [Fact]
        public void PeriodControlStepIsVetoedByBeforeDatesChange()
        {
            PeriodControl pc = new PeriodControl();
            // Every change is cancelled, so a click leaves the dates as they were.
            pc.BeforeDatesChange += (object sender, out bool cancel) => cancel = true;
            OnShownForm(pc, () =>
            {
                pc.StartDate = new DateTime(2008, 11, 3);
                pc.EndDate = new DateTime(2008, 11, 9);
                Click(pc, "btnNextDate");
                Assert.Equal(new DateTime(2008, 11, 3), pc.StartDate);
            });
        }

        private class Picker : ExtendedDateTimePicker
        {
            /// <summary>
            /// Makes the protected OnDropDown callable, as if the calendar had been opened.
            /// </summary>
            public void DropDown() { OnDropDown(EventArgs.Empty); }
        }

        [Fact]
        public void DatePickerShowsWeekNumbersAndDropsDown()
        {
            Picker picker = new Picker();
            picker.ShowWeekNumbers = true;
            OnShownForm(picker, () =>
            {
                picker.Value = new DateTime(2024, 3, 4);
                picker.DropDown();
                // Opening the calendar keeps the week number setting and the chosen value.
                Assert.True(picker.ShowWeekNumbers);
                Assert.Equal(new DateTime(2024, 3, 4), picker.Value);
            });
        }

        [Fact]
        public void SelectedSetIsSavedToXmlAndImported()
        {
            RuleSets sets = new RuleSets();
            // Both sets get null ids. The first is unchecked below, so only Night is chosen.
            sets.Rows.Add(null, "Standard", "LT", null);
            sets.Rows.Add(null, "Night", "LT", null);

            ImportExportSelectForm select = new ImportExportSelectForm();
            select.ShowTableData(sets, RuleSets.NAME_FIELD);
            ListView list = (ListView)select.Controls["lstNodes"];
            // Rule sets are listed under the Overtime rules group header.
            Assert.Equal("Overtime rules", list.Groups[0].Header);
            list.Items[0].Checked = false;
            select.Show();
            Click(select, "btnOK");
            Assert.Equal(new[] { "Night" }, select.SelectedItemTexts);

            StringWriter text = new StringWriter();
            // The writer is flushed before the StringWriter is read, because buffered XML would
            // otherwise be absent from the text.
            XmlWriter writer = XmlWriter.Create(text);
            writer.WriteStartElement("DATA");
            foreach (DataRow row in select.SelectedItems)
                RuleSets.EncodeAsXml(row, new RuleSetEditions(), new RuleDefs(), ref writer);
            writer.WriteEndElement();
            writer.Flush();
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(text.ToString());

            ImportExportSelectForm import = new ImportExportSelectForm();
            import.ShowXmlData(doc);
            import.Show();
            // OK returns the selected XML nodes, which LoadFromXml then reads into fresh tables.
            Click(import, "btnOK");
            RuleSets loaded = new RuleSets();
            RuleSetEditions editions = new RuleSetEditions();
            RuleDefs defs = new RuleDefs();
            foreach (XmlNode node in import.SelectedItems)
                loaded.LoadFromXml(node, ref editions, ref defs);
            Assert.Equal("Night", loaded.Rows[0][RuleSets.NAME_FIELD]);
        }

        [Fact]
        public void ShiftRoleKeepsItsSkillAndPositionThroughXmlAfterADeletion()
        {
            TestDb.OnNorwegianDesktop();
            Skills skills = new Skills();
            skills.Rows.Add(null, "Till", null);
            skills.Rows.Add(null, "Forklift", null);
            Positions positions = new Positions();
            positions.Rows.Add(null, "Cook", null, null);
            positions.Rows.Add(null, "Driver", null, null);
            // After the first rows are deleted, the role's skill and position links below point at
            // id 2. The final asserts resolve that id to Forklift and Driver.
            skills.Rows[0].Delete();
            positions.Rows[0].Delete();
            ShiftRoles roles = new ShiftRoles();
            roles.Rows.Add(null, "Yard", null, 0, null);
            ShiftRoleSkills roleSkills = new ShiftRoleSkills();
            roleSkills.Rows.Add(roles.Rows[0][ShiftRoles.ROLE_ID_FIELD], 2, (byte)1);
            ShiftRolePositions rolePositions = new ShiftRolePositions();
            rolePositions.Rows.Add(roles.Rows[0][ShiftRoles.ROLE_ID_FIELD], 2);
            Translations translations = new Translations();

            StringWriter text = new StringWriter();
            XmlWriter writer = XmlWriter.Create(text);
            writer.WriteStartElement("DATA");
            // Skills, positions and then the role are written in this order, which the ChildNodes
            // indexes used when loading depend on.
            skills.EncodeAsXml(translations, ref writer);
            positions.EncodeAsXml(translations, ref writer);
            ShiftRoles.EncodeAsXml(roles.Rows[0], rolePositions, roleSkills, ref writer);
            writer.WriteEndElement();
            writer.Flush();
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(text.ToString());

            Skills loadedSkills = new Skills();
            Positions loadedPositions = new Positions();
            ShiftRolePositions loadedRolePositions = new ShiftRolePositions();
            ShiftRoleSkills loadedRoleSkills = new ShiftRoleSkills();
            loadedSkills.LoadFromXml(doc.DocumentElement.ChildNodes[0], ref translations);
            loadedPositions.LoadFromXml(doc.DocumentElement.ChildNodes[1], ref translations);
            // The role is read together with the loaded skills and positions, so its links resolve
            // against them.
            new ShiftRoles().LoadFromXml(doc.DocumentElement.ChildNodes[2], loadedPositions, loadedSkills, ref loadedRolePositions, ref loadedRoleSkills);
            Assert.Equal("Forklift", loadedSkills.Rows.Find(loadedRoleSkills.Rows[0][ShiftRoleSkills.SKILL_ID_FIELD])[Skills.NAME_FIELD]);
            Assert.Equal("Driver", loadedPositions.Rows.Find(loadedRolePositions.Rows[0][ShiftRolePositions.POSITION_ID_FIELD])[Positions.NAME_FIELD]);
        }

        [Fact]
        public void SelectFormRequiresAtLeastOneItem()
        {
            ImportExportSelectForm select = new ImportExportSelectForm();
            select.Show();
            // With no items, OK does nothing: there is no selection, and the form stays open.
            Click(select, "btnOK");
            Assert.Null(select.SelectedItems);
            Assert.True(select.Visible);
            select.Close();
        }

        // ---- holidays ----

        [Fact]
        public void HolidayTextsAreRefreshedAfterAnEditionIsCopiedOver()
        {
            Holidays holidays = new Holidays();
            foreach (int edition in new[] { 1, 2 })
                holidays.Rows.Add(null, edition, "NO", "Grunnlovsdag", "Constitution Day", null, null, null, "F", null, (byte)5, (byte)17, (byte)1);
            holidays.AcceptChanges();
            // The rows of edition 2 are deleted, not removed, until the changes are saved.
            holidays.CopyEdition(1, 2);
            holidays.UpdateIntTexts("NO");
            // Edition 2 returns one row, so deleted rows are left out. Its text is the country
            // code, " : " and the local name.
            Assert.Equal("NO : Grunnlovsdag", holidays.GetEditionRows(2).Single()[Holidays.INT_FULL_NAME_FIELD]);
        }

        // ---- reports ----

        [Fact]
        public void ReportIsBuiltWithItsDataSourcesAndParameters()
        {
            ReportDefinition def = new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.AbsenceSumReport.rdlc");
            def.DisplayName = "Absences";
            def.AddDataSource("reportData_ABSENCE_SUM", new AbsenceReasons());
            def.AddParameter("Report_Caption", "Absences 2024");
            def.AddParameter("PageText", "Page");
            // The report carries the display name and exactly one data source, the one that was
            // added.
            LocalReport report = def.ToLocalReport();
            Assert.Equal("Absences", report.DisplayName);
            Assert.Equal("reportData_ABSENCE_SUM", Assert.Single(report.DataSources).Name);

            // A parameter the rdlc does not declare makes the build throw ArgumentException. An
            // embedded resource that does not exist gives InvalidOperationException.
            def.AddParameter("NotDeclared", "x");
            Assert.Throws<ArgumentException>(() => def.ToLocalReport());
            Assert.Throws<InvalidOperationException>(() => new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports.Missing.rdlc").ToLocalReport());
        }

        [Theory]
        [InlineData("RegistrationReport", "IsSalaryReport")]
        [InlineData("CostReport", "CurrencySign")]
        [InlineData("WorkPlan", "SaturdayText")]
        [InlineData("WorkReport", "Creator_FullName")]
        [InlineData("WeekSumReport", "ArticlesText")]
        [InlineData("ExportStatReport", "Paid_Col")]
        [InlineData("ExportStatDetailReport", "OnlyTotals")]
        [InlineData("ContactList", "Field8Caption")]
        public void EveryReportDefinitionLoads(string name, string parameter)
        {
            // Each report is built from its embedded rdlc with one parameter it takes plus
            // Language, and it must load.
            ReportDefinition def = new ReportDefinition(true, true, "JALLEVIO.BRARALIX.Common.Reports." + name + ".rdlc");
            def.AddParameter(parameter, "1");
            def.AddParameter("Language", "en");
            Assert.NotNull(def.ToLocalReport());
        }
    }
}
