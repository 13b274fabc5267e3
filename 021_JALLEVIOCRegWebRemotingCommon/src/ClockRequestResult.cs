/*
 * Outcomes of a clock request; Finished and Started are aliases of Success and Retrieving.
 */
namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public enum ClockRequestResult : int
    {
        Retrieving,
        NoData,
        Offline,
        Failed,
        Success,
        Finished = Success,
        Started = Retrieving
    }
}
