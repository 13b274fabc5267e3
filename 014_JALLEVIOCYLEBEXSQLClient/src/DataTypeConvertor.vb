Namespace Global.JALLEVIO.CYLEBEX.DataSetManagement
    Public Class DataTypeConvertor
        ''' <summary>
        ''' Builds a table with the first table's columns and one row per table of the DataSet,
        ''' taken from that table's first row. An empty DataSet gives a table with no columns, named
        ''' tableName.
        ''' </summary>
        Public Shared Function DataSetToDataTable(ByVal ds As Data.DataSet, ByVal tableName As String) As Data.DataTable
            Dim dt As New Data.DataTable
            If ds.Tables.Count = 0 Then
                dt.TableName = tableName
                Return dt
            End If

            'Copy columns
            dt = ds.Tables(0).Clone
            dt.TableName = tableName

            'Copy rows (one per table in dataset)
            For rowIndex As Int32 = 0 To ds.Tables.Count - 1
                ' ItemArray values are placed by position. Every table therefore needs at least
                ' one row and columns in the same order as the first table.
                dt.Rows.Add(ds.Tables(rowIndex).Rows(0).ItemArray)
            Next
            Return dt
        End Function
    End Class
End Namespace
