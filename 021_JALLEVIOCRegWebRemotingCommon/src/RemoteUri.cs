/*
 * Builds the address of the remote WebClock.rem object from a channel, a host and either a port or
 * a virtual directory, using one shared template. The port overload checks the port with
 * Data.IpIntIsValid and returns an empty string when the check fails. The virtual directory
 * overload checks nothing.
 */
using JALLEVIO.Common.Max;

namespace JALLEVIO.CRegWeb.Remoting.Common
{
    public class RemoteUri
    {
        const string TEMPLATE_URI = "{0}://{1}{2}/{3}";// "protocol://host:port/object" or "protocol://host/virtual_dir/object"
        const string OBJECT_NAME = "WebClock.rem";
        const string PROTOCOL_HTTP = "http";
        const string PROTOCOL_TCP = "tcp";

        public enum AvailableChannels
        {
            http = 0, tcp = 1
        }

        public RemoteUri() : base()
        {
        }

        public static string AssembleUri( RemoteUri.AvailableChannels Channel, string sHost, int iServerPort )
        {
            string sPortString;
            string sURIString;
            string sProtocolString;

            if (!Data.IpIntIsValid( iServerPort ))
            {
                return string.Empty;
            }

            sProtocolString = GetProtocolString( Channel );
            sPortString = ":" + Microsoft.VisualBasic.CompilerServices.Conversions.ToString( iServerPort );

            sURIString = string.Format( TEMPLATE_URI, sProtocolString, sHost, sPortString, OBJECT_NAME );
            return sURIString;
        }

        public static string AssembleUri( RemoteUri.AvailableChannels Channel, string sHost, string sVirtDir )
        {
            string sURIString;
            string sProtocolString;
            string sHostString;

            sProtocolString = GetProtocolString( Channel );
            sHostString = sHost + "/" + sVirtDir;

            sURIString = string.Format( TEMPLATE_URI, sProtocolString, sHostString, string.Empty, OBJECT_NAME );
            return sURIString;
        }

        static string GetProtocolString( RemoteUri.AvailableChannels Channel )
        {
            switch (Channel)
            {
                case RemoteUri.AvailableChannels.http:
                    return PROTOCOL_HTTP;
                case RemoteUri.AvailableChannels.tcp:
                    return PROTOCOL_TCP;
            }
            // Reached only by an enum value other than http or tcp; the empty protocol then yields
            // a URI that starts with ://.
            return string.Empty;
        }
    }
}
