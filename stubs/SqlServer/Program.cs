// Stand-in for SQL Server: serves TDS 7.4 on 127.0.0.1:1433 and hands every request to MariaDB
// (README.md, "Stand-ins"). Arguments: the PEM certificate and key that start.sh makes for CN=localhost.
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;

var cert = X509Certificate2.CreateFromPemFile(args[0], args[1]);
var listener = new TcpListener(IPAddress.Loopback, 1433);
listener.Start();
Console.Error.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => new SqlServerStandIn.Session(client, cert).Run()) { IsBackground = true }.Start();
}
