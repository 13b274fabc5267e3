// Stand-in for the CRegWeb web-clock server (README.md, "Stand-ins"): serves 021's iCRegWebDBRemoteObject
// as the well-known object WebClock.rem on an HTTP remoting channel bound to 127.0.0.1.
// Arguments: the port and the folder that holds the server's data, one subfolder per licence key:
// each table sent with UpdateTable is stored there as <table name>.xml (it replaces the one before), and
// Clockings.xml holds the web clock's clockings in 002's Clockings layout (IsSynchronized marks those
// already handed over).
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using JALLEVIO.CRegWeb.Remoting.Common;

namespace CRegWebStandIn
{
    public class WebClockServer : MarshalByRefObject, iCRegWebDBRemoteObject
    {
        internal static string DataFolder;
        static readonly object StoreLock = new object();

        static void Main(string[] args)
        {
            DataFolder = Path.GetFullPath(args[1]);
            var props = new Hashtable { ["port"] = int.Parse(args[0]), ["bindTo"] = "127.0.0.1", ["machineName"] = "127.0.0.1" };
            ChannelServices.RegisterChannel(new HttpChannel(props, null, null), false);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(WebClockServer), "WebClock.rem", WellKnownObjectMode.Singleton);
            Console.Error.WriteLine("CRegWeb stand-in on http://127.0.0.1:{0}/WebClock.rem, data in {1}", args[0], DataFolder);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }

        public override object InitializeLifetimeService() => null;

        public int Sum(int x, int y) => x + y;

        public void UpdateTable(int iTableType, string sLicNum, DataTable dtData, ref int iErrorStatus, ref string sErrorDescription, ref string sErrorLocation)
        {
            if (!DBTableType.ValueIsValid(iTableType) || dtData == null)
            {
                Fail(2, "Wrong table type or no table", nameof(UpdateTable), ref iErrorStatus, ref sErrorDescription, ref sErrorLocation);
                return;
            }
            Run(() =>
            {
                var table = dtData.Copy();
                table.TableName = SharedFunctions.CreateTableNameArray()[iTableType];
                table.WriteXml(TablePath(sLicNum, table.TableName), XmlWriteMode.WriteSchema);
            }, ref iErrorStatus, ref sErrorDescription, ref sErrorLocation);
        }

        public DataTable GetClockings(string LicNum, int Client, ref int iErrorStatus, ref string sErrorDescription, ref string sErrorLocation)
        {
            DataTable result = null;
            Run(() =>
            {
                var held = ReadClockings(LicNum);
                result = held.Clone();
                foreach (DataRow row in held.Select("IsSynchronized = false", "Id")) result.ImportRow(row);
            }, ref iErrorStatus, ref sErrorDescription, ref sErrorLocation);
            return result;
        }

        public bool MarkClockingsAsSynchronized(string LicNum, string ClockingString, ref int iErrorCode, ref string sErrorString, ref string sErrorLocation)
        {
            bool allFound = false;
            Run(() =>
            {
                var held = ReadClockings(LicNum);
                var ids = ClockingString.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => int.Parse(s.Trim())).ToList();
                var rows = held.Select().Where(r => ids.Contains((int)r["Id"])).ToList();
                foreach (var row in rows) row["IsSynchronized"] = true;
                held.WriteXml(TablePath(LicNum, DB_Consts_Creg.TABLENAME_CLOCKINGS), XmlWriteMode.WriteSchema);
                allFound = rows.Count == ids.Count;
            }, ref iErrorCode, ref sErrorString, ref sErrorLocation);
            return allFound;
        }

        static DataTable ReadClockings(string licNum)
        {
            var path = TablePath(licNum, DB_Consts_Creg.TABLENAME_CLOCKINGS);
            var table = new DataTable(DB_Consts_Creg.TABLENAME_CLOCKINGS);
            if (File.Exists(path))
            {
                table.ReadXml(path);
                return table;
            }
            table.Columns.Add("Id", typeof(int));
            table.Columns.Add("EmployeeId", typeof(int));
            table.Columns.Add("DepartmentId", typeof(int));
            table.Columns.Add("Type", typeof(int));
            table.Columns.Add("Date", typeof(string));
            table.Columns.Add("IsSynchronized", typeof(bool));
            table.Columns.Add("TimeClocked", typeof(decimal));
            table.Columns.Add("IsForeign", typeof(bool));
            table.Columns.Add("ClockingCode", typeof(int));
            return table;
        }

        static string TablePath(string licNum, string tableName)
        {
            if (string.IsNullOrEmpty(licNum)) throw new ArgumentException("No licence key");
            var folder = Path.Combine(DataFolder, licNum);
            Directory.CreateDirectory(folder);
            return Path.Combine(folder, tableName + ".xml");
        }

        // The server's error convention: 0 no error, 1 exception, 2 handled error; message and location.
        static void Run(Action work, ref int code, ref string message, ref string location)
        {
            code = 0; message = string.Empty; location = string.Empty;
            try
            {
                lock (StoreLock) work();
            }
            catch (Exception ex)
            {
                Fail(1, ex.Message, ex.TargetSite?.Name ?? string.Empty, ref code, ref message, ref location);
            }
        }

        static void Fail(int code, string message, string location, ref int codeOut, ref string messageOut, ref string locationOut)
        {
            codeOut = code; messageOut = message; locationOut = location;
        }
    }
}
