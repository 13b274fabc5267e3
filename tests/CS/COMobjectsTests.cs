/*
 * Drives the COM classes SMS, CMS and Password end to end through the forms they open, against the
 * jallevio_com test database. Each test starts an entry point inside Modals, which watches for
 * modal windows from a timer. Modals hands each window to a callback that fills, clicks or closes
 * it, so the blocking call can return. The recorded list of "type: caption" entries is then
 * checked for which windows appeared and in what order. Tests that read the CMS client's XML files
 * first move the process working directory to that client's folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using JALLEVIO.CMS_SMS_COMobjects;
using Xunit;

/// <summary>
/// The COM classes of 022 as the host calls them, with the host's OLE DB string, on the database
/// jallevio_com loaded from db/ and reached through the SQL Server stand-in. No licence row exists.
/// </summary>
public class COMobjectsTests
{
    static readonly TestDb Db = new TestDb("jallevio_com");
    /// <summary>
    /// The host passes an OLE DB string, so the provider prefix goes before the plain connection
    /// string.
    /// </summary>
    static readonly string HostConnStr = "Provider=SQLOLEDB.1;" + Db.ConnStr;

    /// <summary>The CMS client reads "XML files\..." from the host's working directory.</summary>
    static void InCmsClientFolder() => Directory.SetCurrentDirectory(Path.Combine(TestDb.Root, "019_JALLEVIOCYLEBEXCMSclient"));

    /// <summary>
    /// Each test instance checks that the shared database exists before it runs.
    /// </summary>
    public COMobjectsTests() { Assert.NotNull(Db); }

    /// <summary>Runs start while handle acts on every modal window it opens; returns them as "type: caption", in order.</summary>
    static List<string> Modals(Action start, Action<Form> handle)
    {
        var seen = new List<string>();
        var known = new HashSet<Form>();
        // A Windows Forms timer ticks on the UI thread's message loop. That loop keeps running
        // inside the modal loops that start opens, so the callback can reach their forms.
        var poll = new Timer { Interval = 100 };
        poll.Tick += (s, e) =>
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
            {
                // Hidden, modeless and other-thread forms are skipped. A form is recorded once but
                // handled on every tick until it closes, so handle must cope with being called
                // repeatedly.
                if (!f.Modal || !f.Visible || f.InvokeRequired) continue;
                if (known.Add(f)) seen.Add(f.GetType().Name + ": " + f.Text);
                handle(f);
            }
        };
        poll.Start();
        // The timer stops even when start throws, so later tests get no stray ticks.
        try { start(); } finally { poll.Stop(); }
        return seen;
    }

    /// <summary>
    /// Searches all nested controls and takes the first match; no match throws.
    /// </summary>
    static T Find<T>(Form f, string name) where T : Control => (T)f.Controls.Find(name, true)[0];

    [Fact]
    public void PasswordRoundTripAndKnownValue()
    {
        var password = new Password();
        // Encoding must change the text, and decoding must undo it.
        string coded = password.Encryption("secret");
        Assert.NotEqual("secret", coded);
        Assert.Equal("secret", password.Decryption(coded));
        // A fixed encoded value must keep decoding to the same text, so values stored earlier stay
        // readable.
        Assert.Equal("secret", password.Decryption("1WMNYN65KTMZJNSWRIN0YW5MOFV4H744A660SY712IP90M5F6D6B45BUQ3CCHZNNYJGZZVSX"));
    }

    [Fact]
    public void SmsModes1To3StayBehindTheLicenceCheck()
    {
        for (int mode = 1; mode <= 3; mode++)
        {
            // Windows other than frmCheck are closed. On frmCheck, a licence key is typed and Next
            // pressed while the licence panel shows; otherwise Next is pressed whenever Back is
            // visible.
            var shown = Modals(() => new SMS().ShowForm(HostConnStr, 1, mode), f =>
            {
                if (f.Name != "frmCheck") { f.Close(); return; }
                if (Find<Control>(f, "pnlLicensecontrols").Visible)
                {
                    Find<TextBox>(f, "txtLicense").Text = "ABCD-1234";
                    Find<Button>(f, "btnNext").PerformClick();
                }
                else if (Find<Control>(f, "btnBack").Visible) Find<Button>(f, "btnNext").PerformClick();
            });
            // With no licence row, the check comes first, and frmEmployeesPool and frmManageVG
            // never open.
            Assert.StartsWith("frmCheck:", shown[0]);
            Assert.DoesNotContain(shown, s => s.StartsWith("frmEmployeesPool") || s.StartsWith("frmManageVG"));
        }
    }

    [Fact]
    public void SmsMode4OpensTheManagerWindowWithoutTheCheck()
    {
        // Mode 4 goes straight to frmContainer.
        var shown = Modals(() => new SMS().ShowForm(HostConnStr, 1, 4), f => f.Close());
        Assert.Contains(shown, s => s.StartsWith("frmContainer:"));
        Assert.DoesNotContain(shown, s => s.StartsWith("frmCheck"));
    }

    [Fact]
    public void SmsStartFailureIsLoggedAndBoxed()
    {
        string log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CMS", "tempValues", "sms_stackTrace.txt");
        // The old log is removed first, so the assert reads only this run's trace.
        File.Delete(log);
        // This connection string is expected to make startup fail. The expected result is exactly
        // one box whose caption ends with the failure text, plus a stack trace in the log.
        var shown = Modals(() => new SMS().ShowForm("Provider=SQLOLEDB.1;Data Source=localhost,1433;Initial Catalog=jallevio_com", 1, 4), f => f.Close());
        Assert.EndsWith(": Failed to start SMS application", Assert.Single(shown));
        Assert.Contains("Stack trace:", File.ReadAllText(log));
    }

    [Fact]
    public void McaIsCreatedShownAndClosed()
    {
        var cms = new CMS();
        cms.MCA_Create(HostConnStr, "1,2");
        var pages = new List<string>();
        // The tab page names are read once, on the first tick that sees the form.
        var shown = Modals(cms.MCA_Show, f => { if (pages.Count == 0) pages.AddRange(f.Controls.OfType<TabControl>().Single().TabPages.Cast<TabPage>().Select(p => p.Name)); f.Close(); });
        Assert.Equal(new[] { "frmMain: Terminal messages" }, shown);
        Assert.Equal(new[] { "Welcome", "Department", "Personal" }, pages);
        // After MCA_Close, MCA_Show opens just one window with the caption asserted, not frmMain.
        cms.MCA_Create(HostConnStr, "1,2");
        cms.MCA_Close();
        Assert.EndsWith(": .Net / MCA Show", Assert.Single(Modals(cms.MCA_Show, f => f.Close())));
    }

    [Fact]
    public void CmsUpdateShowsTheTerminalsAndTablesThenCloses()
    {
        InCmsClientFolder();
        var cms = new CMS();
        var counts = new List<int>();
        var shown = Modals(() => cms.CMSupdate_Show(HostConnStr, "", "41,42", 1), f =>
        {
            // These are captured on the first tick: terminals 41 and 42 come back checked, and two
            // tables are listed.
            if (counts.Count == 0) counts.AddRange(new[] { Find<CheckedListBox>(f, "chkLstTerminals").CheckedItems.Count, Find<CheckedListBox>(f, "chkLstTables").Items.Count });
            f.Close();
        });
        Assert.Equal(new[] { "frmUpdateCMS" }, shown.Select(s => s.Split(':')[0]));
        Assert.Equal(new[] { 2, 2 }, counts);
        cms.CMSupdate_Close();
    }

    [Fact]
    public void CmsClockingsAreAskedOfTheGivenTerminals()
    {
        InCmsClientFolder();
        var terminals = new List<string>();
        var shown = Modals(() => new CMS().CMSgetClockings(HostConnStr, "41,42", 1), f =>
        {
            if (!(f.GetType().Name == "frmSendData")) { f.Close(); return; }
            var grid = Find<DataGridView>(f, "grdReport");
            // The grid fills after the form opens, so the form stays open on ticks where it has no
            // rows yet.
            if (grid.Rows.Count == 0) return;
            if (terminals.Count == 0) terminals.AddRange(grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["TerminalName"].Value.ToString()));
            f.Close();
        });
        Assert.Equal("frmSendData", shown[0].Split(':')[0]);
        // One row per terminal id is expected, in this order.
        Assert.Equal(new[] { "Entrance", "Canteen" }, terminals);
    }
}
