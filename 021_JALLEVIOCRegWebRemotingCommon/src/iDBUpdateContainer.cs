/*
 * Read-only view of a table number, its DataTable and a company ID.
 */
using System.Data;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public interface iDBUpdateContainer
    {
        int DataType { get;}
        System.Data.DataTable TableToUpdate { get;}
        string CompanyID { get;}
    }
}
