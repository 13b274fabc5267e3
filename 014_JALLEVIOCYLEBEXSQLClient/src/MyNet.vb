''' <summary>
''' Network name helpers used by POKdb.
''' </summary>
Public Class MyNet
    ''' <summary>
    ''' Finds the host name of an IP address by a reverse DNS lookup
    ''' </summary>
    ''' <param name="ipAddress">The IP address as text</param>
    ''' <returns>The host name, or Nothing when the address has none</returns>
    Public Shared Function ConvertIPToDomainName(ByVal ipAddress As String) As String
        Try
            Dim hostName As String = Net.Dns.GetHostEntry(Net.IPAddress.Parse(ipAddress)).HostName
            If hostName = ipAddress Then Return Nothing
            Return hostName
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
