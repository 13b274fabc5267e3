' Adds one C1TrueDBGrid column per row of a grid-settings table and styles each new column in the
' grid's first split, so the table row order becomes the column order.
Imports JALLEVIO.Common.Max
Imports C1.Win.C1TrueDBGrid
Public Class C1Extensions

#Region " C1TrueDBGrid "

    Public Shared Sub ApplyTdbGridSettings(ByVal tdbg As C1TrueDBGrid, ByVal dtColSettings As BraralixGridSettings)
        Dim i As Integer
        Dim myCols As ColumnSettings

        For i = 0 To dtColSettings.Rows.Count - 1

            myCols = ColumnSettings.Read(i, dtColSettings)

            Dim colTDBG As C1.Win.C1TrueDBGrid.C1DataColumn

            ' Every column is created with type Object, and only boolean fields switch to checkbox
            ' presentation.
            colTDBG = New C1.Win.C1TrueDBGrid.C1DataColumn(myCols.Heading, myCols.DataColumn, GetType(Object))
            If myCols.FieldType = BraralixDataType.Braralix_Boolean Then
                colTDBG.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.CheckBox
            End If
            tdbg.Columns.Add(colTDBG)
            ' The display column is found by the loop counter, so it matches the newly added
            ' column only when the grid had no columns beforehand.
            tdbg.Splits(0).DisplayColumns(i).Visible = myCols.Visible
            tdbg.Splits(0).DisplayColumns(i).Width = myCols.Width

            With tdbg.Splits(0).DisplayColumns(i).Style
                ' Left maps to Near and Right to Far; any other value keeps the style's existing
                ' alignment.
                Select Case myCols.HAlignment
                    Case Windows.Forms.HorizontalAlignment.Left
                        .HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Near
                    Case Windows.Forms.HorizontalAlignment.Right
                        .HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Far
                    Case Windows.Forms.HorizontalAlignment.Center
                        .HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
                End Select
            End With

            With tdbg.Splits(0).DisplayColumns(i).HeadingStyle
                ' This builds a bold copy of the current heading font, and the new style replaces
                ' rather than adds to flags such as italic.
                .Font = New Drawing.Font(.Font, Drawing.FontStyle.Bold)
                .HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
            End With

        Next
    End Sub

#End Region

End Class
