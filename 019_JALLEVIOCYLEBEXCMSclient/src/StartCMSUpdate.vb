' Drives the CMS update window. It sets the UI culture from a user settings XML file and shows a
' progress dialog on its own thread. It then stores the connection and selection parameters in the
' shared application settings, runs four loading steps and shows the update form modally. Callers
' run ShowPrg, then GetParameters, then frmShow, because frmShow uses the progress form and update
' form those two create. The progress text array is shared by reference with the progress form, so
' SetPrgText changes what later steps display.
Imports System.Threading
Imports JALLEVIO.CYLEBEX.SQLClient

Public Class StartCMSUpdate
    Private m_progressText() As String
    Dim m_sNotification As String
    Private frmShowProgressBar As frmPrgBar
    Private ThrdProgressBar As Thread
    Private m_CMSUpdateFrm As frmUpdateCMS
    ''' <summary>
    ''' Shared, so the folder set by a constructor or by SetSelectedLanguage is reused by the
    ''' parameterless overload and by GetParameters.
    ''' </summary>
    Private Shared m_filePath As String

    Public Sub New(ByVal filePath As String)
        m_filePath = filePath
    End Sub

    Public Sub New()
        ' An empty path makes the current working directory the settings folder.
        SetSelectedLanguage("")
    End Sub

    Public Shared Sub SetSelectedLanguage()
        SetSelectedLanguage(m_filePath)
    End Sub

    ''' <summary>
    ''' Resolves the settings folder, creates it if absent, loads the user settings file and sets
    ''' the thread's UI culture from the first setting. With showPrgForm, a small progress form is
    ''' shown and then closed in the Finally block.
    ''' </summary>
    Public Shared Sub SetSelectedLanguage(ByVal filePath As String, Optional ByVal showPrgForm As Boolean = False)
        Dim prgForm As frmPrgBar = Nothing
        Try
            If showPrgForm Then
                Dim progressText(0) As String
                progressText(0) = My.Resources.Messages.prgText1_0_0
                prgForm = New frmPrgBar(My.Resources.Messages.prgNotif1_0, progressText)

                prgForm.Show()

                System.Windows.Forms.Application.DoEvents()
            End If

            ' An empty path becomes the current directory with a trailing backslash.
            If filePath = "" Then
                filePath = System.IO.Directory.GetCurrentDirectory() & "\"
            End If
            ' Check if the folder exists
            Dim sXMLPath As String = filePath.Substring(0, filePath.Length - 1)
            Try
                ' The path minus its last character is checked, so "C:\cms\" gives "C:\cms".
                If Not System.IO.Directory.Exists(sXMLPath) Then
                    System.IO.Directory.CreateDirectory(sXMLPath)
                End If
            Catch ex As Exception
                Throw ex
            End Try
            m_filePath = filePath
            ' The file name is appended directly, so filePath must end with a separator.
            CMSclientCommon.UserConfigFile = filePath & "ComObjectsUserSettings.xml"
            ' If the file is ok, load it and read the language settings
            CMSclientCommon.userSettings = Settings.LoadConfigs(CMSclientCommon.UserConfigFile, CMSclientCommon.userSettingsCaptions)
            ' Index 0 holds the language as a culture name such as "en-US"; an invalid name shows
            ' a message box and leaves the culture unchanged.
            If Not IsNothing(CMSclientCommon.userSettings(0)) Then  'Language
                Try
                    Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(CStr(CMSclientCommon.userSettings(0)))
                Catch ex As Exception
                    MsgBox("Error: " & ex.Message, MsgBoxStyle.Information, ".Net / Send data / SetUICulture")
                End Try
            Else
                Try
                    ' With no stored language, the UI culture follows the thread's formatting
                    ' culture; any failure here is ignored.
                    Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(prgForm) Then
                prgForm.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored culture name, or an empty string when none is stored. It reads settings
    ''' loaded by SetSelectedLanguage, so that must run first.
    ''' </summary>
    Public Shared Function GetSelectedLanguage() As String
        Dim sLanguage As String = ""

        If Not IsNothing(CMSclientCommon.userSettings(0)) Then  'Language
            Try
                sLanguage = CMSclientCommon.userSettings(0)
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Information, "MCA / SetUICulture")
            End Try
        End If

        Return sLanguage

    End Function

    Public Function frmShow() As String
        Try
            Dim errorString As String = Nothing
            ' Four loading steps run in order. Before steps 1 to 3 the thread waits 500 ms and the
            ' bar advances once, so a four-text bar reaches value 3 and shows the fourth text
            ' while BeforeLoadingForm runs.
            For i As Byte = 0 To 3
                If i > 0 Then
                    Thread.Sleep(500)
                    frmShowProgressBar.PerformStep()
                End If

                Select Case i
                    Case 0
                        errorString = m_CMSUpdateFrm.StartLoading()
                    Case 1
                        errorString = m_CMSUpdateFrm.LoadTablesList()
                    Case 2
                        errorString = m_CMSUpdateFrm.LoadTerminalsList()
                    Case 3
                        errorString = m_CMSUpdateFrm.BeforeLoadingForm()
                End Select
                ' In Visual Basic a Nothing string equals String.Empty, so only a non-empty
                ' message counts as failure. The first failure stops the bar, is shown, and is
                ' returned without running the later steps.
                If errorString <> String.Empty Then
                    StopProgressBar()
                    CMessageBox.Show(errorString, MsgBoxSourceFile.GetString("captFrmShow"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return errorString
                End If
            Next
            StopProgressBar()

            ' Blocks until the update form closes; the reference is then cleared so ReleaseLog and
            ' frmClose do nothing afterwards.
            m_CMSUpdateFrm.ShowDialog()

            ' Release Log
            m_CMSUpdateFrm.CloseLogFile()
            m_CMSUpdateFrm = Nothing
        Catch ex As Exception
            StopProgressBar()
            Return ex.Message
        End Try
        Return ""
    End Function

    Public Sub ReleaseLog()
        If Not IsNothing(m_CMSUpdateFrm) Then
            m_CMSUpdateFrm.CloseLogFile()
            m_CMSUpdateFrm = Nothing
        End If
    End Sub

    Public Sub frmClose()
        Try
            If Not IsNothing(m_CMSUpdateFrm) Then
                m_CMSUpdateFrm.CloseLogFile()
                m_CMSUpdateFrm = Nothing
            End If
        Catch ex As Exception
            CMessageBox.Show(MsgBoxSourceFile.GetString("txtFrmClose") & vbNewLine & vbNewLine & ex.Message, MsgBoxSourceFile.GetString("captFrmClose"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills four texts to match frmShow's four steps, since the array length becomes the bar's
    ''' maximum, then starts the progress thread.
    ''' </summary>
    Public Sub ShowPrg()
        Try
            ' Bypass the cross-threading calls error
            ' See for more details: http://www.csharp-home.com
            Control.CheckForIllegalCrossThreadCalls = False

            ' Loading bar settings
            ReDim m_progressText(3)
            m_sNotification = My.Resources.Messages.prgNotif1_0
            m_progressText(0) = My.Resources.Messages.prgText1_0_0
            m_progressText(1) = My.Resources.Messages.prgText1_0_0
            m_progressText(2) = My.Resources.Messages.prgText1_0_0
            m_progressText(3) = My.Resources.Messages.prgText1_0_0
            StartProgressBar()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Must run after ShowPrg because it writes to the progress form. The notification appears at
    ''' the next PerformStep, and the new texts show because the form holds this same array.
    ''' </summary>
    Public Sub SetPrgText()
        frmShowProgressBar.SetNotificationText = My.Resources.Messages.prgNotif1
        m_progressText(0) = My.Resources.Messages.prgText1_0
        m_progressText(1) = My.Resources.Messages.prgText1_1
        m_progressText(2) = My.Resources.Messages.prgText1_2
        m_progressText(3) = My.Resources.Messages.prgText1_3
    End Sub

    Public Function GetParameters(ByVal connectionString As String, ByVal departmentList As String, ByVal sTerminalsIDs As String, ByVal UserID As Integer) As String
        Try
            ' Bypass the cross-threading calls error
            ' See for more details: http://www.csharp-home.com
            Control.CheckForIllegalCrossThreadCalls = False
            ' ------------------------------------------------------------------------ 
            ' Load parameters
            ' ------------------------------------------------------------------------
            Application.DoEvents()

            ' Creates the update form that frmShow later loads and shows, using the shared
            ' settings folder.
            m_CMSUpdateFrm = New frmUpdateCMS(m_filePath)

            ' Load application settings
            frmUpdateCMS.m_AppSettings = Procedures.CommonProcedures.LoadApplicationSettings("XML files\configs.xml")

            ' Get and set the parameters
            frmUpdateCMS.m_AppSettings.ConnectionString = connectionString
            frmUpdateCMS.m_AppSettings.sDepartmentsIds = departmentList
            frmUpdateCMS.m_AppSettings.sTerminalsIds = sTerminalsIDs
            frmUpdateCMS.m_AppSettings.iUserID = UserID
            ' A configured status interval of zero or less falls back to 20.
            If frmUpdateCMS.m_AppSettings.iStatusInterval <= 0 Then
                frmUpdateCMS.m_AppSettings.iStatusInterval = 20
            End If
            ' An empty department list means all departments, read with the connection string set
            ' above.
            If frmUpdateCMS.m_AppSettings.sDepartmentsIds = "" Then
                frmUpdateCMS.m_AppSettings.sDepartmentsIds = GetAllDepartments()
            End If
        Catch ex As Exception
            StopProgressBar()
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Joins every department Id with commas: rows 3 and 7 give "3,7,", trimmed to "3,7". With no
    ''' rows the trim throws, an error box is shown and an empty string is returned.
    ''' </summary>
    Private Function GetAllDepartments() As String
        Dim DTable As New DataTable
        Dim sSQLQuery As String
        Dim sDepartments As String

        sSQLQuery = "SELECT AVD_NR As ""Id"" FROM AVDELING"
        Call POKdb.ExecuteQuery(sSQLQuery, DTable, Enums_Structures.CustomDataTypes.TableNames.Departments.ToString, frmUpdateCMS.m_AppSettings.ConnectionString)

        sDepartments = ""
        Try
            For Each DRow As DataRow In DTable.Rows
                sDepartments &= DRow("Id") & ","
            Next
            sDepartments = sDepartments.Substring(0, sDepartments.Length - 1)
        Catch ex As Exception
            StopProgressBar()
            CMessageBox.Show(MsgBoxSourceFile.GetString("txtGetAllDepartmentsError"), MsgBoxSourceFile.GetString("captGetAllDepartmentsError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return sDepartments
    End Function

#Region "ProgressBar"
    ''' <summary>
    ''' Starts the progress form on a background thread, which does not keep the process alive. It
    ''' then polls every 250 ms until that thread has assigned frmShowProgressBar, so callers can
    ''' use the form once this returns.
    ''' </summary>
    Public Sub StartProgressBar()
        ' Start the progress bar in a separate thread
        ThrdProgressBar = New Thread(AddressOf ShowProgressBar)
        ThrdProgressBar.Name = " Progress Bar Thread "
        ThrdProgressBar.IsBackground = True
        ThrdProgressBar.Start()
        ' Wait until the form progress bar is initialized
        Do Until Not IsNothing(frmShowProgressBar)
            Thread.Sleep(250)
        Loop
    End Sub
    Public Sub StopProgressBar()
        If Not IsNothing(frmShowProgressBar) Then
            frmShowProgressBar.ClosePrgBar()
        End If
    End Sub
    ''' <summary>
    ''' ShowDialog runs its own message loop on the progress thread, keeping the form responsive
    ''' while the caller works.
    ''' </summary>
    Private Sub ShowProgressBar()
        frmShowProgressBar = New frmPrgBar(m_sNotification, m_progressText)
        frmShowProgressBar.ShowDialog()
    End Sub
#End Region

End Class
