Imports System.IO

Namespace Global.JALLEVIO.CRegWeb.Remoting

    ''' <summary>
    ''' AddLogEntry writes the SessionStart text only for SessionStarted, and the SessionEnd text
    ''' for any other value.
    ''' </summary>
    Public Enum LogEntryType
        SessionStarted
        SessionFinished
    End Enum

    ''' <summary>
    ''' Session log of the sync client: one text file per session in the CRegWeb folder of the
    ''' user's application data, one line per entry (time, kind, message, location).
    ''' </summary>
    Public Class SyncLogging

        ''' <summary>
        ''' The path is rebuilt on every access from the roaming application data folder and is
        ''' never cached.
        ''' </summary>
        Private Shared ReadOnly Property LogFolder() As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CRegWeb")
            End Get
        End Property

        ''' <summary>
        ''' Creates the folder first, because WriteEntry does not, and Directory.CreateDirectory
        ''' does nothing when the folder already exists. The name comes from the local time to the
        ''' millisecond, in the form Sync_yyyyMMdd_HHmmss_fff.log. Two calls in the same millisecond
        ''' get the same name, so both sessions append to one file.
        ''' </summary>
        Public Shared Function CreateLogName() As String
            Directory.CreateDirectory(LogFolder)
            Return Path.Combine(LogFolder, "Sync_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & ".log")
        End Function

        ''' <summary>
        ''' Writes a Progress line whose message is a resource text. There is no location field.
        ''' </summary>
        Public Shared Sub AddLogEntry(ByVal EntryType As LogEntryType, ByVal LogName As String)
            If EntryType = LogEntryType.SessionStarted Then
                WriteEntry(LogName, "Progress", Global.JALLEVIO.CRegWeb.Remoting.SyncClient.My.Resources.Log_Progress.SessionStart, String.Empty)
            Else
                WriteEntry(LogName, "Progress", Global.JALLEVIO.CRegWeb.Remoting.SyncClient.My.Resources.Log_Progress.SessionEnd, String.Empty)
            End If
        End Sub

        Public Shared Sub AddLogEntry_Progress(ByVal LogName As String, ByVal Message As String)
            WriteEntry(LogName, "Progress", Message, String.Empty)
        End Sub

        Public Shared Sub AddLogEntry_ClientException(ByVal LogName As String, ByVal Message As String, ByVal Location As String)
            WriteEntry(LogName, "ClientException", Message, Location)
        End Sub

        Public Shared Sub AddLogEntry_ClientError(ByVal LogName As String, ByVal Message As String, ByVal Location As String)
            WriteEntry(LogName, "ClientError", Message, Location)
        End Sub

        Public Shared Sub AddLogEntry_HostException(ByVal LogName As String, ByVal Message As String, ByVal Location As String)
            WriteEntry(LogName, "HostException", Message, Location)
        End Sub

        Public Shared Sub AddLogEntry_HostError(ByVal LogName As String, ByVal Message As String, ByVal Location As String)
            WriteEntry(LogName, "HostError", Message, Location)
        End Sub

        ''' <summary>
        ''' Builds a tab-separated line of time, kind and message. Location is appended only when it
        ''' is neither Nothing nor empty, so progress lines have three fields and error lines have
        ''' four.
        ''' </summary>
        Private Shared Sub WriteEntry(ByVal LogName As String, ByVal Kind As String, ByVal Message As String, ByVal Location As String)
            Dim sLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & vbTab & Kind & vbTab & Message
            If Not String.IsNullOrEmpty(Location) Then sLine &= vbTab & Location
            ' Each CR is dropped and each LF becomes " | ". For example, "a" & vbCrLf & "b" first
            ' becomes "a" & vbLf & "b" and then "a | b", so a multi-line exception text stays on
            ' one log line.
            sLine = sLine.Replace(vbCr, "").Replace(vbLf, " | ")
            ' Locking on the type object makes appends from all threads of this process take
            ' turns, so lines to any log file do not interleave.
            SyncLock GetType(SyncLogging)
                File.AppendAllText(LogName, sLine & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
