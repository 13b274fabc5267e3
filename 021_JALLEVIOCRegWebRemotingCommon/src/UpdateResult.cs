/*
 * Update outcomes; Skipped is an alias with the same value as NoData.
 */
namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public enum UpdateResult : int
    {
        Success,
        Failed,
        NoData,
        Offline,
        Skipped = NoData
    }
}
