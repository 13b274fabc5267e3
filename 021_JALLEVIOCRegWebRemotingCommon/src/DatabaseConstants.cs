/*
 * Declares an empty class that defines no constants or members.
 */
using System.Data.Common;
using System.Data.SqlClient;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public class DatabaseConstants
    {
    }
}
