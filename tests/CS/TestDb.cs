using System.Data.SqlClient;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Threading;

/// <summary>
/// A test class's own database: loaded from db/ (db/load.sh) when it is made, and reached through the SQL
/// Server stand-in (stubs/SqlServer/start.sh must have run).
/// </summary>
public class TestDb
{
    /// <summary>The repository: the first folder above the test assembly that holds db/.</summary>
    public static readonly string Root = FindRoot();
    public readonly string ConnStr;

    public TestDb(string name)
    {
        ConnStr = "Data Source=localhost,1433;Initial Catalog=" + name + ";User ID=sa;Password=jallevio";
        Process.Start(new ProcessStartInfo("bash", "db/load.sh " + name) { WorkingDirectory = Root, UseShellExecute = false }).WaitForExit();
    }

    static string FindRoot()
    {
        string dir = Path.GetDirectoryName(typeof(TestDb).Assembly.Location);
        while (!Directory.Exists(Path.Combine(dir, "db"))) dir = Path.GetDirectoryName(dir);
        return dir;
    }

    public object Exec(string sql)
    {
        using (SqlConnection c = new SqlConnection(ConnStr))
        {
            c.Open();
            return new SqlCommand(sql, c).ExecuteScalar();
        }
    }

    /// <summary>The code takes the country of its texts from the UI culture's name, as on a Norwegian desktop.</summary>
    public static void OnNorwegianDesktop()
    {
        Thread.CurrentThread.CurrentUICulture = new CultureInfo("nb-NO");
    }
}
