/*
 * Groups the tables, web clocks, connection string, remote URI, week count and time bank date
 * range as public fields, with no validation.
 */
using System;
using System.Data.SqlClient;
using JALLEVIO.CYLEBEX.Enums_Structures;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public class clsRemoteUpdateParams
    {
        public JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes.TableNames[] Tables;
        public JALLEVIO.CYLEBEX.Enums_Structures.CustomDataTypes.TerminalWeb[] WebClocks;
        public string ConnectionString;
        public int WeekCount;
        public string RemoteURI;
        public DateTime TimeBankFrom;
        public DateTime TimeBankTo;
    }
}
