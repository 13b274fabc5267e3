''' <summary>
''' Dialog for choosing the starting week, the number of weeks and a remoting URL for SMS sending.
''' Radio button and numeric edits go into pending fields as they change, and only the Save button
''' copies them into the fields that the read-only properties return, so closing the dialog any
''' other way keeps the earlier values. The caller sets RemObjURL and ScheduleSMS_ShowName before
''' showing the dialog and reads the results after it closes.
''' </summary>
Public Class frmSMSsendingSettings

#Region " Properites "
    Private returnStartWithNextWeek As Boolean = True
    Public ReadOnly Property GetIsStartingNextWeek() As Boolean
        Get
            Return returnStartWithNextWeek
        End Get
    End Property
    Private returnWeekCount As Integer = 1
    Public ReadOnly Property GetWeekRange() As Integer
        Get
            Return returnWeekCount
        End Get
    End Property
    Private returnRemObjURL As String = ""
    Public Property RemObjURL() As String
        Get
            Return returnRemObjURL
        End Get
        Set(ByVal Value As String)
            returnRemObjURL = Value
        End Set
    End Property
    Private primary_ScheduleSMS_ShowName As Boolean = False
    Public Property ScheduleSMS_ShowName() As Boolean
        Get
            ' Reads the checkbox directly, so unlike the other settings it reflects edits even
            ' without Save.
            Return chkShowName.Checked
        End Get
        Set(ByVal Value As Boolean)
            ' Keeps the caller's value so IsChanged_ScheduleSMS_ShowName can compare it with the
            ' checkbox.
            primary_ScheduleSMS_ShowName = Value
            chkShowName.Checked = Value
        End Set
    End Property
    Public ReadOnly Property IsChanged_ScheduleSMS_ShowName() As Object
        Get
            Return primary_ScheduleSMS_ShowName <> chkShowName.Checked
        End Get
    End Property

#End Region

#Region " 'Form' subs "
    Private Sub frmSMSsendingSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Forces next week as the default on every load, matching the pending field's initial
        ' True.
        Me.rBtnNexWeek.Checked = True
        ' The URL is copied in only at load, so RemObjURL must be set before the form is shown.
        Me.txtRemotingURL.Text = Me.returnRemObjURL
    End Sub
    Private Sub rBtnSratingWeek_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rBtnNexWeek.CheckedChanged, rBtnCurrentWeek.CheckedChanged
        startWithNextWeek = rBtnNexWeek.Checked
    End Sub
    Private Sub numWeekRange_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numWeekRange.ValueChanged
        ' Example: a value of 3 gives weekCount 3, which GetWeekRange returns only after Save.
        weekCount = Convert.ToInt32(numWeekRange.Value)
    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        returnStartWithNextWeek = startWithNextWeek
        returnWeekCount = weekCount
        returnRemObjURL = Me.txtRemotingURL.Text
        Me.Close()
    End Sub
#End Region

    ''' <summary>
    ''' Pending values edited by the controls; btnSave_Click copies them to the returned fields.
    ''' </summary>
    Private startWithNextWeek As Boolean = True
    Private weekCount As Integer = 1

End Class
