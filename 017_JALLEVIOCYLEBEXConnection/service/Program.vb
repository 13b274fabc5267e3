' The start of the CMS service, which the tree does not hold: it fills the CMS settings from the file
' the CMS client reads (XML files\configs.xml, or the file given as the first argument) and listens on
' 127.0.0.1 at their ListenerPort; each message goes to CMSclient.ReceivedObjectAnalyzer.
Imports System.Net
Imports JALLEVIO.CYLEBEX.Connection
Imports JALLEVIO.CYLEBEX.Enums_Structures
Imports JALLEVIO.CYLEBEX.Procedures

Public Module Program
    Sub Main(ByVal args() As String)
        Trace.Listeners.Add(New ConsoleTraceListener())
        Start(If(args.Length > 0, args(0), CustomConstants.POKclientConfigFile))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal configFile As String) As Listener
        CustomDataTypes.defaultAppSettings = CommonProcedures.LoadApplicationSettings(configFile)
        Dim cmsListener As New Listener(IPAddress.Loopback, CustomDataTypes.defaultAppSettings.ListenerPort)
        cmsListener.Start()
        Trace.WriteLine("CMS service listening on 127.0.0.1:" & cmsListener.GetListenerPort().ToString)
        Return cmsListener
    End Function
End Module
