/*
 * Client contract that splits a request DataSet into update containers, requests an update per
 * container, and fetches clockings.
 */
using System.Data;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public interface iSyncClient
    {

        iDBUpdateContainer[] CMSRequestToContainerArray(System.Data.DataSet dsCMSRequest);
        bool RequestUpdate(string LicNum, iDBUpdateContainer Container);
        System.Data.DataTable RequestClockings(string LicNum);
    }
}
