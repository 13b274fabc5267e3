' WinForms helpers. AddDepNodes builds a department tree from a flat table linked by FATHER.
' GetSelectedIDString joins one column's values from a grid's selected rows into a comma list.
' FillCbWithWeeks binds a combo box to a WeekIntervals table. UncheckMenuItems clears the check
' marks under one menu.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Public Class WinForms

    ''' <summary>
    ''' Reads the parent ID from TargetNode.Tag and adds children whose FATHER matches, sorted by
    ''' NAME. It then recurses into each child, which has its ID as Tag. The FATHER links must not
    ''' form a cycle, or the recursion never ends. Inactive departments are shown in upper case.
    ''' </summary>
    Public Shared Sub AddDepNodes(ByVal TargetNode As TreeNode, ByVal dtDeps As DataTable)

        Dim iFather As Integer = TargetNode.Tag
        Dim DepRow As DataRow
        Dim DepRows() As DataRow
        Dim Newnode As TreeNode
        Dim iId As Integer
        Dim sName As String
        Dim strFilter As String = "FATHER = " & iFather.ToString
        Dim strSort As String = "NAME"

        DepRows = dtDeps.Select(strFilter, strSort)

        For Each DepRow In DepRows

            sName = DepRow("NAME")
            iId = DepRow("ID")

            If Not CBool(DepRow("ACTIVE")) Then sName = sName.ToUpper()

            Newnode = New TreeNode(sName)
            Newnode.Tag = iId
            TargetNode.Nodes.Add(Newnode)

            AddDepNodes(Newnode, dtDeps)

        Next

    End Sub

    ''' <summary>
    ''' Returns the column's values in SelectedRows order, separated by ", ", for example "3, 7,
    ''' 12". It returns an empty string when nothing is selected.
    ''' </summary>
    Public Shared Function GetSelectedIDString(ByVal dgv As DataGridView, ByVal ColName As String) As String

        If dgv.SelectedRows.Count = 0 Then Return ""

        Dim i As Integer
        Dim iColIndex As Integer
        Dim iID As String
        Dim sID As String = ""

        iColIndex = dgv.Columns(ColName).Index

        For i = 0 To dgv.SelectedRows.Count - 1
            iID = dgv.SelectedRows(i).Cells(iColIndex).Value
            If sID.Length > 0 Then sID &= ", "
            sID &= iID
        Next

        Return sID

    End Function
    Public Shared Sub FillCbWithWeeks(ByVal cb As ComboBox, ByVal iYear As Integer, ByVal sDateFormat As String, ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear)

        Dim dt As New WeekIntervals

        dt.FillData(iYear, sDateFormat, DayOfWeekFirst, WeekOfYearFirst)

        ' These member names match the WeekIntervals.FIELD_WEEKDATES and FIELD_WEEK constants, so
        ' the label is shown and the week number is the value.
        cb.DisplayMember = "DATE_RANGE"
        cb.ValueMember = "WEEK"
        cb.DataSource = dt

    End Sub
    Public Shared Sub FillCbWithWeeks(ByVal cb As ComboBox, ByVal iYear As Integer, ByVal sDateFormat As String, ByVal iWeekStart As Integer, ByVal iWeekEnd As Integer, ByVal DayOfWeekFirst As FirstDayOfWeek, ByVal WeekOfYearFirst As FirstWeekOfYear)

        Dim dt As New WeekIntervals

        dt.FillData(iYear, sDateFormat, iWeekStart, iWeekEnd, DayOfWeekFirst, WeekOfYearFirst)

        cb.DisplayMember = "DATE_RANGE"
        cb.ValueMember = "WEEK"
        cb.DataSource = dt

    End Sub
    Public Shared Sub UncheckMenuItems(ByVal ParentItem As ToolStripMenuItem)

        Dim Items As ToolStripItemCollection = ParentItem.DropDownItems
        Dim Item As ToolStripItem

        ' The type must match exactly, so separators and any subclass of ToolStripMenuItem are
        ' left unchanged.
        For Each Item In Items
            If Not Item.GetType.Equals(GetType(ToolStripMenuItem)) Then
                Continue For
            End If
            CType(Item, ToolStripMenuItem).Checked = False
        Next

    End Sub

End Class
