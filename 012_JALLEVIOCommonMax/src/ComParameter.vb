Imports System.Net

Public Class ComParameter
    Implements IComParameter

    ''' <summary>
    ''' "host" or "host:port" (port 0 when none); Nothing when the host does not resolve or the
    ''' port is no number.
    ''' </summary>
    Public Function HostNameToEndPoint(ByVal Host As String) As IPEndPoint Implements IComParameter.HostNameToEndPoint
        Dim Port As Integer = 0
        Dim iColon As Integer = Host.LastIndexOf(":"c)
        If iColon >= 0 Then
            If Not Integer.TryParse(Host.Substring(iColon + 1), Port) Then Return Nothing
            Host = Host.Substring(0, iColon)
        End If
        Try
            Dim Addresses As IPAddress() = Dns.GetHostAddresses(Host)
            For Each Address As IPAddress In Addresses
                If Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then Return New IPEndPoint(Address, Port)
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
End Class
