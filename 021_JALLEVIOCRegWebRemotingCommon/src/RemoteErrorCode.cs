namespace JALLEVIO.CRegWeb.Remoting.Common
{
    /// <summary>
    /// Stored as a byte to keep it small when sent remotely.
    /// </summary>
    public enum RemoteErrorCode : byte
    {
        NO_ERROR = 0,
        EXCEPTION,
        ERROR_PREVENTION
    }
}
