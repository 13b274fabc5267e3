Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Http

Public Class Remoting
    ''' <summary>
    ''' Registers an HTTP channel on Port. With SearchFreePort a port that is taken makes it try
    ''' the next one; Port returns the port used. Errors come back in the ByRef arguments.
    ''' </summary>
    Public Shared Function InitHttpChannel(ByVal Protocol As String, ByRef Port As Int32, ByVal TimeoutSeconds As Int32, _
                                           ByRef ErrorCode As Int32, ByRef ErrorMessage As String, ByRef ErrorLocation As String, _
                                           ByVal SearchFreePort As Boolean) As Boolean
        Do
            Try
                Dim Props As New Hashtable
                Props("name") = Protocol & Port.ToString
                Props("port") = Port
                Props("timeout") = TimeoutSeconds * 1000
                ChannelServices.RegisterChannel(New HttpChannel(Props, Nothing, Nothing), False)
                ErrorCode = 0
                Return True
            Catch ex As Exception
                If SearchFreePort AndAlso Data.IpIntIsValid(Port + 1) AndAlso TypeOf ex Is Net.Sockets.SocketException Then
                    Port += 1
                Else
                    ErrorCode = 1
                    ErrorMessage = ex.Message
                    ErrorLocation = Reflection.GetCallingMethodName()
                    Return False
                End If
            End Try
        Loop
    End Function

    Public Shared Sub UnregisterChannels()
        For Each Channel As IChannel In ChannelServices.RegisteredChannels
            Try
                ChannelServices.UnregisterChannel(Channel)
            Catch ex As Exception
            End Try
        Next
    End Sub
End Class
