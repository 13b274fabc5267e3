/*
 * Checks RemoteUri.AssembleUri: host and port for http, a virtual directory for tcp, and an empty
 * string for port 65536.
 */
using JALLEVIO.CRegWeb.Remoting.Common;
using Xunit;

public class RemotingCommonTests
{
    [Fact]
    public void AssembleUriByPortOrVirtualDirectory()
    {
        Assert.Equal("http://127.0.0.1:9080/WebClock.rem", RemoteUri.AssembleUri(RemoteUri.AvailableChannels.http, "127.0.0.1", 9080));
        Assert.Equal("tcp://localhost/creg/WebClock.rem", RemoteUri.AssembleUri(RemoteUri.AvailableChannels.tcp, "localhost", "creg"));
        Assert.Equal(string.Empty, RemoteUri.AssembleUri(RemoteUri.AvailableChannels.http, "127.0.0.1", 65536));
    }
}
