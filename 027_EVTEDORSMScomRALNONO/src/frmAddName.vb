''' <summary>
''' Asks for the name of a new or renamed group; OK returns DialogResult.OK with the name in txtName.
''' </summary>
Public Class frmAddName
    Inherits System.Windows.Forms.Form

    Friend txtName As New TextBox
    Private btnOK As New Button
    Private btnCancel As New Button
    Private lblName As New Label

    Public Sub New()
        Me.Text = "Group name"
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(300, 90)
        lblName.SetBounds(10, 12, 280, 16)
        lblName.Text = "Group name"
        ' Group names are stored as nvarchar(50).
        txtName.SetBounds(10, 30, 280, 20)
        txtName.MaxLength = 50
        btnOK.SetBounds(134, 58, 75, 23)
        btnOK.Text = "OK"
        btnOK.DialogResult = Windows.Forms.DialogResult.OK
        btnCancel.SetBounds(215, 58, 75, 23)
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Controls.AddRange(New Control() {lblName, txtName, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

End Class
