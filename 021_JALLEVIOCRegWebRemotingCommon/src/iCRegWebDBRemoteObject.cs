/*
 * Remote database contract for marking clockings as synchronized, fetching clockings, updating a
 * table by type number, and Sum. Error code, description and location come back through ref
 * arguments.
 */
using System.Data;
using System.Data.SqlClient;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public interface iCRegWebDBRemoteObject
    {
        bool MarkClockingsAsSynchronized(string LicNum, string ClockingString, ref int iErrorCode, ref string sErrorString, ref string sErrorLocation);
        DataTable GetClockings(string LicNum, int Client, ref int iErrorStatus, ref string sErrorDescription, ref string sErrorLocation);
        void UpdateTable(int iTableType, string sLicNum, DataTable dtData, ref int iErrorStatus, ref string sErrorDescription, ref string sErrorLocation);
        int Sum(int x, int y);
    }
}
