/*
 * Holds application-wide settings in static fields that the static constructor fills once from the
 * appSettings section. Each boolean flag falls back to a fixed default when its key is missing or
 * does not parse. The user name, full user name, connection string and shift role mark map can be
 * replaced at run time through setters, and every caller reads the same shared values. Options are
 * created on first access.
 */
using System.Windows.Forms;
using System.Configuration;
using System.Collections;
using System.Collections.Generic;
using JALLEVIO.BRARALIX.Common.Data;

namespace JALLEVIO.BRARALIX.Common
{
	public class Configuration
	{
    private const string CONNECTIONSTRING = "DB.ConnectionString";
    private const string DOLOGIN = "DoLogin";
    private const string DOLOG = "DoLog";
    private const string DOVERSIONCHECK = "DoVersionCheck";
    private const string ALLOW_EMPL_DELETE = "AllowEmplDelete";
    private const string USERNAME = "UserName";
    
    private static string userName = null;
    private static string fullUserName = null;
    private static string connectionString;
    private static bool doLogin;
    private static bool doLog;
    private static bool doVersionCheck;
    private static bool allowEmplDelete;

    /// <summary>
    /// One shared dictionary, empty at start; the setter swaps in a new instance for every caller.
    /// </summary>
    private static IDictionary<string, string> shiftRoleTimeStringMarks = new Dictionary<string, string>();
    
    private static AppOptions appOptions;
    
    static Configuration()
    {
      readSettings();
    }

    private static void readSettings()
    {
      System.Collections.Specialized.NameValueCollection settings = System.Configuration.ConfigurationManager.AppSettings;
      connectionString = settings[CONNECTIONSTRING];
      doLogin = true;
      // TryParse accepts only "true" or "false" in any letter case, so a missing key or text like
      // "yes" leaves doLog true.
      if (!bool.TryParse(settings[DOLOG], out doLog))
      {
        doLog = true;
      }
      if (!bool.TryParse(settings[DOVERSIONCHECK], out doVersionCheck))
      {
        doVersionCheck = true;
      }
      // Deleting employees stays off unless the setting parses to true.
      if (!bool.TryParse(settings[ALLOW_EMPL_DELETE], out allowEmplDelete))
      {
        allowEmplDelete = false;
      }
      // A missing key leaves this null, which makes UserName fall back to the Windows user name.
      userName = settings[USERNAME];
    }

    public static string ConnectionString
    {
      get{return connectionString;}
      set{connectionString = value;}
    }

    public static bool DoLogin
    {
      get{return doLogin;}
    }

    public static bool DoLog
    {
      get {return doLog;}
    }

    public static bool DoVersionCheck
    {
      get {return doVersionCheck;}
    }

    public static bool AllowEmplDelete
    {
      get {return allowEmplDelete;}
    }

    public static string UserName
    {
      get
      {
        // Only null triggers the fallback, so an empty configured or assigned name is returned as
        // it is.
        return (userName == null ? CommonFunctions.GetWindowsUserName() : userName);
      }
      set {userName = value;}
    }

    public static string FullUserName
    {
      get {return fullUserName;}
      set {fullUserName = value;}
    }

    public static AppOptions Options
    {
      get {
        // The instance is built once with true and then reused by every later call.
        if (appOptions == null) appOptions = new AppOptions(true);
        return appOptions;
      }
    }

    public static IDictionary<string, string> ShiftRoleTimeStringMarks
    {
      get { return shiftRoleTimeStringMarks; }
      set { shiftRoleTimeStringMarks = value; }
    }
  }
}
