' Reads one table's grid column settings from GRID_SETTINGS and turns each row into a
' ColumnSettings object. Fill runs the query with the table name into this DataTable through
' Sql.RefillTable, and Read then converts the row at a given index, so Fill must come first.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Enum BraralixDataType
    Braralix_Boolean = 1
End Enum

''' <summary>
''' The column settings of one table's grids: one row a column, in display order.
''' </summary>
Public Class BraralixGridSettings
    Inherits DataTable

    ''' <summary>
    ''' ORDER BY COLUMN_NO makes row order the display order, so Read's Index 0 is the first column.
    ''' </summary>
    Private Const QUERY As String = "SELECT DATAFIELD, CAPTION, DATATYPE, VISIBLE, WIDTH, ALIGNMENT FROM GRID_SETTINGS WHERE TABLE_NAME = @TableName ORDER BY COLUMN_NO"

    Public Sub Fill(ByVal TableName As String, ByVal Connection As SqlConnection)
        Dim Args As SqlParameter() = {New SqlParameter("@TableName", SqlDbType.NVarChar)}
        Args(0).Value = TableName
        Sql.RefillTable(QUERY, Args, Me, Connection)
    End Sub
End Class

Public Class ColumnSettings
    Public Heading As String
    Public DataColumn As String
    Public FieldType As BraralixDataType
    Public Visible As Boolean
    Public Width As Integer
    Public HAlignment As HorizontalAlignment

    ''' <summary>
    ''' Row Index of the settings; an empty CAPTION gives the DATAFIELD name as heading.
    ''' </summary>
    Public Shared Function Read(ByVal Index As Integer, ByVal Settings As BraralixGridSettings) As ColumnSettings
        ' Index must be below Settings.Rows.Count.
        Dim Row As DataRow = Settings.Rows(Index)
        Dim Result As New ColumnSettings
        Result.DataColumn = Data.DBResultToString(Row("DATAFIELD"))
        Result.Heading = Data.DBResultToString(Row("CAPTION"))
        If Result.Heading.Length = 0 Then Result.Heading = Result.DataColumn
        ' DATATYPE and ALIGNMENT are cast unchecked, so a stored number outside either enum gives
        ' an unnamed value.
        Result.FieldType = CType(Data.DBResultToInt(Row("DATATYPE")), BraralixDataType)
        Result.Visible = Data.DBResultToBoolean(Row("VISIBLE"))
        Result.Width = Data.DBResultToInt(Row("WIDTH"))
        Result.HAlignment = CType(Data.DBResultToInt(Row("ALIGNMENT")), HorizontalAlignment)
        Return Result
    End Function
End Class
