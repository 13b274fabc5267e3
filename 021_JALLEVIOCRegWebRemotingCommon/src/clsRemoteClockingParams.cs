/*
 * Bundles the web clocks, a connection string and a remote URI as public fields.
 */
using JALLEVIO.CYLEBEX.Enums_Structures;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public class clsRemoteClockingParams
    {
        public JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes.TerminalWeb[] WebClocks;
        public string ConnectionString;
        public string RemoteURI;
    }
}
