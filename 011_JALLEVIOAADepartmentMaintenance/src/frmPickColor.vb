' Shows a grid of colors bound to a table the caller supplies, and reports which color the user
' picked. Init must run before the properties or SelectColor. Column 0 holds a color code that is
' painted as the cell's background and copied to the sample box whenever the selection changes.
' Clicking OK closes the dialog with DialogResult OK.
Imports JALLEVIO.Common.Max

Public Class frmPickColor

    Public Sub Init(ByVal dtColors As DataTable)

        dgvColors.DataSource = dtColors

    End Sub

    Public ReadOnly Property DepartmentColor() As Integer

        Get

            ' With no selected row, -1 means that no color was chosen.
            If dgvColors.SelectedRows.Count = 0 Then

                Return -1

            End If

            Return CInt(dgvColors.SelectedRows(0).Cells(0).Value)

        End Get

    End Property

    Public ReadOnly Property ColorName() As String

        Get

            ' An empty string means no selection, matching the -1 from DepartmentColor.
            If dgvColors.SelectedRows.Count = 0 Then

                Return ""

            End If

            Return CStr(dgvColors.SelectedRows(0).Cells(1).Value)

        End Get

    End Property

    Public Sub SelectColor(ByVal ColorCode As Integer)

        Dim RowToColorCode As Integer = -1

        ' The selection is cleared first so that, when no row matches, the grid ends up with
        ' nothing selected.
        dgvColors.ClearSelection()

        For i As Integer = 0 To dgvColors.RowCount - 1

            If CInt(dgvColors.Rows(i).Cells(1).Value) = ColorCode Then
                RowToColorCode = i
                Exit For
            End If

        Next

        If RowToColorCode <> -1 Then

            dgvColors.Rows(RowToColorCode).Selected = True

        End If

    End Sub

    Private Sub dgvColors_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgvColors.CellFormatting

        ' Only column 0 is painted; the other columns keep their default style.
        If e.ColumnIndex > 0 Then
            Exit Sub
        End If

        Dim braralixColorValue As Integer = CInt(dgvColors.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)

        ' The stored code is converted to an ARGB integer, which Color.FromArgb turns into a .NET
        ' color.
        Dim netColorValue As Color = Color.FromArgb(BRARALIX.BRARALIXColorToNetColor(braralixColorValue))

        e.CellStyle.BackColor = netColorValue

    End Sub

    Private Sub dgvColors_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvColors.SelectionChanged

        ' With nothing selected, the sample box falls back to the system control color.
        If dgvColors.SelectedRows.Count = 0 Then
            txtColorSample.BackColor = SystemColors.Control
            Exit Sub
        End If

        Dim braralixColorValue As Integer = CInt(dgvColors.SelectedRows(0).Cells(0).Value)

        Dim netColorValue As Integer = BRARALIX.BRARALIXColorToNetColor(braralixColorValue)

        txtColorSample.BackColor = Color.FromArgb(netColorValue)

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
