namespace JALLEVIO.CRegWeb.Remoting.Common
{
    /// <summary>
    /// A trivial call used to check that a remote connection works.
    /// </summary>
    public interface IRemotelyTestible
    {
        int Sum(int x, int y);
    }
}
