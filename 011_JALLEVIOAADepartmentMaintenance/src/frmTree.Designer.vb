<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTree
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTree))
        Me.tvDepartments = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'tvDepartments
        '
        Me.tvDepartments.AccessibleDescription = Nothing
        Me.tvDepartments.AccessibleName = Nothing
        resources.ApplyResources(Me.tvDepartments, "tvDepartments")
        Me.tvDepartments.BackgroundImage = Nothing
        Me.tvDepartments.Font = Nothing
        Me.tvDepartments.Name = "tvDepartments"
        '
        'frmTree
        '
        Me.AccessibleDescription = Nothing
        Me.AccessibleName = Nothing
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = Nothing
        Me.Controls.Add(Me.tvDepartments)
        Me.Font = Nothing
        Me.Icon = Nothing
        Me.Name = "frmTree"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tvDepartments As System.Windows.Forms.TreeView
End Class
