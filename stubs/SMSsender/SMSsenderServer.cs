// Stand-in for the remote SMS sender (README.md, "Stand-ins"): sends nothing to any phone. It serves 006's
// iIISobject and 001's iSMSLicenseCheck on an HTTP remoting channel bound to 127.0.0.1.
// Arguments: the sender URL as stored in the SMS settings (e.g. http://127.0.0.1:8095/SMSsender.rem; its port
// and path are served) and the file that records each message it is given, one tab-separated line:
// time, manager id, manager phone, employee id, name, phone, parts, sent (1/0), text.
// A receiver with no phone number ("N/A" or empty) is not sent to. Every licence key is refused.
using System;
using System.Collections;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Tcp;
using EVTEDOR.SMScom.Common;
using EVTEDOR.SMScom.iSMSsender;
using JALLEVIO.ActivationForms;

namespace SMSsenderStandIn
{
    public class SMSsenderServer : MarshalByRefObject, iIISobject, iSMSLicenseCheck
    {
        internal static string SentFile;
        static readonly object StoreLock = new object();

        static void Main(string[] args)
        {
            var url = new Uri(args[0]);
            SentFile = Path.GetFullPath(args[1]);
            var props = new Hashtable { ["port"] = url.Port, ["bindTo"] = "127.0.0.1", ["machineName"] = "127.0.0.1" };
            ChannelServices.RegisterChannel(url.Scheme == "tcp" ? (IChannel)new TcpChannel(props, null, null) : new HttpChannel(props, null, null), false);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(SMSsenderServer), url.AbsolutePath.TrimStart('/'), WellKnownObjectMode.Singleton);
            Console.Error.WriteLine("SMS sender stand-in on {0}, messages recorded in {1}", url, SentFile);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }

        public override object InitializeLifetimeService() => null;

        public string TestObject() => "OK";

        public string GetSMSsenderVersion() => "stand-in " + typeof(SMSsenderServer).Assembly.GetName().Version;

        public void SendSMSAtOnce(int ManagerID, int SessionID, string ManagerPhone, string Text, int Parts,
                                  ref Objects.EmployeeInfo Employee, ref string ErrorText, string License)
        {
            string phone = Employee.GetPhoneNumber;
            Employee.IsSMSsent = !string.IsNullOrWhiteSpace(phone) && phone != "N/A";
            Employee.SendingError = (byte)(Employee.IsSMSsent ? 0 : 1);
            if (Employee.IsSMSsent) Employee.SMSsentTime = DateTime.Now;
            string line = string.Join("\t", DateTime.Now.ToString("s"), ManagerID, ManagerPhone, Employee.GetEmployeeID,
                                      Employee.GetName, phone, Parts, Employee.IsSMSsent ? 1 : 0,
                                      Text.Replace("\\", "\\\\").Replace("\r", "\\r").Replace("\n", "\\n").Replace("\t", "\\t"));
            lock (StoreLock) File.AppendAllText(SentFile, line + Environment.NewLine);
        }

        public bool CheckSMSLicense(string BRARALIXLicense, string SMSLicense) => false;
    }
}
