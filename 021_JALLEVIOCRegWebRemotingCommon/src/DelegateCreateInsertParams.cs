/*
 * Signature for a parameterless callback that returns an array of SqlParameter objects.
 */
using System.Data.SqlClient;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public delegate SqlParameter[] DelegateCreateInsertParams();
}
