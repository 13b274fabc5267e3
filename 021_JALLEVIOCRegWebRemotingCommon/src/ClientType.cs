/*
 * Names two client kinds as integer codes, 0 and 1, and rejects any value outside that range.
 */
namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public class ClientType
    {
        public const int Client_BRARALIX = 0;
        public const int Client_SystemX = 1;

        public static bool IsValid( int iValue )
        {
            if (0 > iValue || iValue > 1)
            {
                return false;
            }
            return true;
        }
    }
}
