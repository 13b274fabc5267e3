' Clears the department tree and adds one root node tagged 0; WinForms.AddDepNodes then adds the
' table's rows beneath it while a wait cursor shows.
Imports JALLEVIO.Common.Max

Public Class frmTree

    Public Sub BuildTree(ByVal dtDepartments As DataTable, ByVal RootNodeName As String)

        Me.Cursor = Cursors.WaitCursor

        Me.tvDepartments.Nodes.Clear()
        Me.tvDepartments.Nodes.Add(RootNodeName)
        Me.tvDepartments.Nodes(0).Tag = CInt(0)
        WinForms.AddDepNodes(tvDepartments.Nodes(0), dtDepartments)

        Me.Cursor = Cursors.Default

    End Sub

End Class
