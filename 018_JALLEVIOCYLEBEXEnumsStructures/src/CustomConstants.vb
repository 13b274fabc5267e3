''' <summary>
''' Holds compile-time constants shared across the programs: buffer and client limits, timeouts,
''' default ports, fixed file names and the command words exchanged as text. Because they are Const,
''' each value is embedded into referencing code at build time, so callers must be rebuilt after a
''' change.
''' </summary>
Public Class CustomConstants
    'XMLs
    Public Const MaxBufferSize As Integer = 4095
    Public Const MaxClientCount As Integer = 100
    Public Const tempXMLtoFILE As String = "SendingTable.xml"
    Public Const tempReceivedFile As String = "ReceivedTable"
    Public Const timeOut As Byte = 30  'sikkert 10
    Public Const connectionTimeOut As Byte = 60  'sikkert 10
    Public Const CMSclientGetStatusInterval As Byte = 20

    'setting from BRARALIX
    Public Const settingsTableName As String = "TerminalSettings"
    'MUST CHANGE THESE PARAMETRES in BRARALIX's configs.xml
    Public Const defaultListenerPort As Integer = 1237
    ''' <summary>
    ''' Same 1237 as defaultListenerPort and as the ListenerPort default returned by
    ''' AppSettings.GetDefaultValue(1).
    ''' </summary>
    Public Const defaultClientPort As Integer = 1237
    'static file names for BRARALIX client
    Public Const TempXMLFile As String = "tempSQLresult.xml"
    Public Const POKclientQueryFile As String = "XML files\query_list.xml"
    Public Const POKclientConfigFile As String = "XML files\configs.xml"
    Public Const dataTablesFileName As String = "notSavedClockings.tmp"
    Public Const tempLogFileName As String = "CMSlog.tmp"

    'static file names for CMS
    Public Const CMSconfigFilePath As String = "\CMS_files\JALLEVIO.CMS.config.xml"
    Public Const CMSqueryFile As String = "\CMS_files\query.xml"
    Public Const textEmpty As String = "empty"
    'static file names for CMS Admin
    Public Const CMSadminConfigs As String = "\settings.xml"
    Public Const CMSadminTables As String = "\TermTblList.tmp"

    'Constants
    Public Const NoSyncData As String = "NoSyncData"
    Public Const CMSconnTimeOutText As String = "connection is timed out"
    Public Const CMSsettingsSET As String = "settingsSET"
    Public Const CMSsettingsGET As String = "settingsGET"
    Public Const CMSclientGetSendStatus As String = "sendingReportGET"
    Public Const corruptedPackageDeleted As String = "deleted"
End Class
