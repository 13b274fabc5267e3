// Stand-in for the clock terminals (devices) behind the CMS service: a plain TCP peer that speaks the
// wire protocol of 017/020 (one frame per connection, answered "OK") and keeps what it is sent.
//   Terminal.exe <folder> <port> [<port> ...]   one terminal per port on 127.0.0.1, data in <folder>/<port>/
// - DataTable frame 0x74 [len 4 BE][32 hex MD5][XML]: saved as <TableName>.xml, answered "OK"
//   ("MD5" when the hash does not match).
// - CMS request 0x72 [request type][CMS port 2 BE][user id 4][client IPv4 4][client port 2]: answered
//   "OK"; 0x63 (send clockings) uploads clockings.xml (a DataTable written by whoever stands for the
//   employees clocking; an empty one when there is none) to the CMS at its port as frame 0x55
//   [the 10 info bytes][32 hex MD5][XML] and, once the CMS answers "OK", moves it aside to handed_on/
//   (a clocking is handed on once); 0x40 (delete clockings) deletes clockings.xml.
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace JALLEVIO.Stubs.Terminal
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            foreach (var port in args.Skip(1)) Start(Path.Combine(args[0], port), int.Parse(port));
            Thread.Sleep(Timeout.Infinite);
        }

        public static TcpListener Start(string folder, int port)
        {
            Directory.CreateDirectory(folder);
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(() =>
            {
                try { while (true) { var client = listener.AcceptTcpClient(); new Thread(() => Serve(client, folder)) { IsBackground = true }.Start(); } }
                catch (SocketException) { }
                catch (ObjectDisposedException) { }
            }) { IsBackground = true }.Start();
            Console.WriteLine("Terminal listening on 127.0.0.1:" + port + ", data in " + folder);
            return listener;
        }

        static void Serve(TcpClient client, string folder)
        {
            using (client)
            {
                var stream = client.GetStream();
                var frame = ReadFrame(client);
                if (frame.Length == 0) return;
                string reply = "OK";
                byte[] upload = null;
                bool handsOnFile = false;
                IPAddress cms = ((IPEndPoint)client.Client.RemoteEndPoint).Address;
                int cmsPort = 0;
                switch (frame[0])
                {
                    case 0x74:
                        var xml = frame.Skip(37).ToArray();
                        if (Hash(xml) != Encoding.ASCII.GetString(frame, 5, 32)) { reply = "MD5"; break; }
                        var table = new DataTable();
                        table.ReadXml(new MemoryStream(xml));
                        File.WriteAllBytes(Path.Combine(folder, table.TableName + ".xml"), xml);
                        Console.WriteLine(folder + ": table " + table.TableName + ", " + table.Rows.Count + " rows");
                        break;
                    case 0x72:
                        cmsPort = frame[2] << 8 | frame[3];
                        string clockings = Path.Combine(folder, "clockings.xml");
                        Console.WriteLine(folder + ": request 0x" + frame[1].ToString("X2") + ", reply port " + cmsPort);
                        if (frame[1] == 0x40) File.Delete(clockings);
                        else if (frame[1] == 0x63)
                        {
                            // With none held, an empty table: the CMS then confirms no clockings.
                            handsOnFile = File.Exists(clockings);
                            var data = handsOnFile ? File.ReadAllBytes(clockings) : EmptyClockings();
                            upload = new byte[] { 0x55 }.Concat(frame.Skip(4).Take(10)).Concat(Encoding.ASCII.GetBytes(Hash(data))).Concat(data).ToArray();
                        }
                        break;
                    default:
                        reply = "?";
                        break;
                }
                var answer = Encoding.ASCII.GetBytes(reply);
                stream.Write(answer, 0, answer.Length);
                if (upload == null) return;
                using (var cmsClient = new TcpClient())
                {
                    cmsClient.Connect(cms, cmsPort);
                    cmsClient.GetStream().Write(upload, 0, upload.Length);
                    var buffer = new byte[16];
                    int n = cmsClient.GetStream().Read(buffer, 0, buffer.Length);
                    string cmsAnswer = Encoding.ASCII.GetString(buffer, 0, n);
                    Console.WriteLine(folder + ": clockings uploaded, CMS answered " + cmsAnswer);
                    if (cmsAnswer != "OK" || !handsOnFile) return;
                    string handedOn = Directory.CreateDirectory(Path.Combine(folder, "handed_on")).FullName;
                    File.Move(Path.Combine(folder, "clockings.xml"), Path.Combine(handedOn, DateTime.Now.ToString("yyyyMMddHHmmssfff") + ".xml"));
                }
            }
        }

        // A frame ends when no more bytes come for half a second (the senders write it at once).
        static byte[] ReadFrame(TcpClient client)
        {
            var stream = client.GetStream();
            var all = new MemoryStream();
            var buffer = new byte[4096];
            int n = stream.Read(buffer, 0, buffer.Length);
            all.Write(buffer, 0, n);
            for (int idle = 0; n > 0 && idle < 10;)
            {
                if (client.Available == 0) { Thread.Sleep(50); idle++; continue; }
                n = stream.Read(buffer, 0, buffer.Length);
                all.Write(buffer, 0, n);
                idle = 0;
            }
            return all.ToArray();
        }

        static byte[] EmptyClockings()
        {
            var table = new DataTable("Clockings");
            table.Columns.Add("EmployeeId", typeof(int));
            table.Columns.Add("sDate", typeof(string));
            table.Columns.Add("TimeClocked", typeof(decimal));
            table.Columns.Add("ClockingCode", typeof(int));
            table.Columns.Add("Type", typeof(int));
            var xml = new MemoryStream();
            table.WriteXml(xml, XmlWriteMode.WriteSchema);
            return xml.ToArray();
        }

        static string Hash(byte[] data)
        {
            using (var md5 = MD5.Create()) return string.Concat(md5.ComputeHash(data).Select(b => b.ToString("X2")));
        }
    }
}
