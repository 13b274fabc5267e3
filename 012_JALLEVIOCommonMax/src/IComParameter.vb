' Declares a single lookup that turns a host name into an IP endpoint.
Imports System.Net
Public Interface IComParameter
    Function HostNameToEndPoint(ByVal Host As String) As IPEndPoint
End Interface
