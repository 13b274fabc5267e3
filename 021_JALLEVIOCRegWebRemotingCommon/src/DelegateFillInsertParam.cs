/*
 * Callback taking a serial ID, a DataRow and a ref SqlParameter array.
 */
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public delegate void DelegateFillInsertParam(int WebSerialID, System.Data.DataRow TableRow, ref SqlParameter[] QArgs);
}
