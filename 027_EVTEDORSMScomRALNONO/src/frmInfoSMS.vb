' Dialog for entering SMS text, rechecked on load and on each edit so the status label, OK button
' and error marker match it; callers read the result through SMSText.
Imports EVTEDOR.SMScom.BRARALIX.DBActions
Public Class frmInfoSMS

    Public ReadOnly Property SMSText() As String
        Get
            Return txtText.Text
        End Get
    End Property

    Private Sub frmInfoSMS_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ShowTextStatus()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub txtText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtText.TextChanged
        ShowTextStatus()
    End Sub

    Private Sub ShowTextStatus()
        Dim is_Valid As Boolean = True
        lblStatus.Text = clsSMStext.UpdateStatus(txtText.Text, is_Valid)
        ' OK follows is_Valid after UpdateStatus; since it starts True, the button stays enabled
        ' unless that call clears it.
        btnOK.Enabled = is_Valid
        ' Empty invalid text disables OK without showing an error marker.
        If Not is_Valid And (txtText.Text.Length > 0) Then
            errSMS.SetError(txtText, String.Format(My.Resources.Messages.infoSMSlimitError, 10.ToString()))
        Else
            errSMS.SetError(txtText, "")
        End If
    End Sub

End Class
