/*
 * Signature for a callback that takes one DataTable and returns a DataTable.
 */
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public delegate System.Data.DataTable DelegateConvertClockings(System.Data.DataTable dt);
}
