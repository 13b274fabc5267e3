using System.Reflection;
using JALLEVIO.BRARALIX.Common;

[assembly: AssemblyCompany("DrariTra, Italy")]
[assembly: AssemblyProduct("BRARALIX")]
[assembly: AssemblyInformationalVersion("1")]
[assembly: AssemblyDBVersion("1.23.3")]
[assembly: AssemblyTraceLevel(2)]
[assembly: AssemblyVersion("1.0.*")]
[assembly: AssemblyDefaultAlias("Common.dll")]
[assembly: AssemblyDescription(".NET assembly, part of BRARALIX application, containing global constants, structures and global functions")]
[assembly: AssemblyTitle("BRARALIX Common assembly")]
[assembly: AssemblyCopyright("Designed by DrariTra which is subsidiary of Northwind Holding for CE")]
