' Prepares DataTables for compact XML serialization and restores them afterwards. PrepareTable
' keeps each column's original name in its Caption and the table name in an extended property,
' then shortens both to a first letter; GetColumnNamesBack reverses this from those same stores.
' ReplaceDateColumns turns DateTime columns into formatted strings and records their names in
' another extended property, which RestoreDateColumns reads to convert them back. For that reason,
' restoring must find the same column names that were recorded.
Imports System.Data

Public Class SerializationXml
	Private Const PROPERTY_NAME As String = "Table name"

	Private Const DATE_COLUMNS As String = "Date columns"

	''' <summary>
	''' Columns mapped as attributes are written as XML attributes. Example: columns "Amount" and
	''' "Age" become "A0" and "A1", because "A0" is already taken when Age is renamed, and a table
	''' named "Orders" becomes "O". A second call without GetColumnNamesBack in between throws,
	''' because the property key is added again.
	''' </summary>
	Public Shared Sub PrepareTable(ByVal dt As DataTable)
		Dim Col As DataColumn
		For Each Col In dt.Columns
			Col.Caption = Col.ColumnName
			Col.ColumnMapping = MappingType.Attribute
			Dim NewName As String = TruncateColName(Col.ColumnName, dt.Columns)
			Col.ColumnName = NewName
		Next

		If String.IsNullOrEmpty(dt.TableName) Then dt.TableName = "Empty"

		dt.ExtendedProperties.Add(PROPERTY_NAME, dt.TableName)
		dt.TableName = dt.TableName.Chars(0)
	End Sub

	''' <summary>
	''' Relies on Caption still holding the original names set by PrepareTable; the table name is
	''' restored only when the property is present.
	''' </summary>
	Public Shared Sub GetColumnNamesBack(ByVal dt As DataTable)
		Dim Col As DataColumn
		For Each Col In dt.Columns
			Col.ColumnName = Col.Caption
		Next

		If Not dt.ExtendedProperties.ContainsKey(PROPERTY_NAME) Then Exit Sub
		dt.TableName = CStr(dt.ExtendedProperties(PROPERTY_NAME))
		dt.ExtendedProperties.Remove(PROPERTY_NAME)
	End Sub

	''' <summary>
	''' Tries counters upward from 0 until the name is unused in the collection, and the collection
	''' includes the column being renamed.
	''' </summary>
	Private Shared Function TruncateColName(ByVal CurrentName As String, ByVal Columns As DataColumnCollection) As String
		Dim Template As String = CurrentName.Chars(0) & "{0}"

		Dim Counter As Integer = 0
		Dim NewName As String = String.Format(Template, Counter)
		While Columns.Contains(NewName)
			Counter += 1
			NewName = String.Format(Template, Counter)
		End While

		Return NewName
	End Function

	Public Shared Sub ReplaceDateColumns(ByVal dt As DataTable)
		If Data.IsTableEmpty(dt) Then Exit Sub
		Dim col As DataColumn
		Dim list As New List(Of String)
		For Each col In dt.Columns
			If col.DataType.Equals(GetType(DateTime)) Then list.Add(col.ColumnName)
		Next

		If list.Count = 0 Then Exit Sub
		For Each s As String In list
			ReplaceDateColumn(dt, s)
		Next

		dt.ExtendedProperties(DATE_COLUMNS) = Data.CollectionToCommaSepString(list)
	End Sub

	''' <summary>
	''' Swaps in a string column. The original is renamed to its name plus "1", so no column by that
	''' name may already exist. A new column with the old name and caption is appended, the values
	''' are copied, and the renamed column is dropped, so the column moves to the last position.
	''' Values that DBResultToDateTime maps to MinValue become empty strings.
	''' </summary>
	Private Shared Sub ReplaceDateColumn(ByVal dt As DataTable, ByVal ColumnName As String)
		Dim NewColName As String = ColumnName & "1"


		Dim col As DataColumn = dt.Columns.Item(ColumnName)
		Dim iOldOrdinal As Integer = col.Ordinal
		col.ColumnName = NewColName
		dt.Columns.Add(ColumnName, GetType(String))
		Dim iNewOrdinal As Integer = dt.Columns(ColumnName).Ordinal

		dt.Columns(iNewOrdinal).Caption = dt.Columns(iOldOrdinal).Caption

		Dim dtfi As New Globalization.DateTimeFormatInfo
		' The universal sortable pattern is culture-invariant; the value is only formatted, with
		' no time zone conversion.
		Dim TargetFormat As String = dtfi.UniversalSortableDateTimePattern

		Dim row As DataRow
		Dim DateValue As DateTime
		Dim Str As String
		For Each row In dt.Rows
			DateValue = Data.DBResultToDateTime(row.Item(iOldOrdinal), DateTime.MinValue)
			If DateValue = DateTime.MinValue Then
				Str = String.Empty
			Else
				Str = DateValue.ToString(TargetFormat)
			End If
			row.Item(iNewOrdinal) = Str
		Next
		dt.Columns.Remove(NewColName)
	End Sub

	''' <summary>
	''' Reverses ReplaceDateColumn: strings that are empty or don't parse exactly with the same
	''' pattern become DBNull, and the column again moves to the end.
	''' </summary>
	Private Shared Sub RestoreDateColumn(ByVal dt As DataTable, ByVal ColumnName As String)
		Dim NewColName As String = ColumnName & "1"


		Dim col As DataColumn = dt.Columns.Item(ColumnName)
		Dim iOldOrdinal As Integer = col.Ordinal
		col.ColumnName = NewColName
		dt.Columns.Add(ColumnName, GetType(DateTime))
		Dim iNewOrdinal As Integer = dt.Columns(ColumnName).Ordinal

		dt.Columns(iNewOrdinal).Caption = dt.Columns(iOldOrdinal).Caption

		Dim dtfi As New Globalization.DateTimeFormatInfo
		Dim TargetFormat As String = dtfi.UniversalSortableDateTimePattern

		Dim row As DataRow
		Dim DateValue As DateTime
		Dim Str As String
		For Each row In dt.Rows
			Str = Data.DBResultToString(row.Item(iOldOrdinal))
			If String.IsNullOrEmpty(Str) Then
				DateValue = DateTime.MinValue
			Else
				Try
					DateValue = DateTime.ParseExact(Str, TargetFormat, System.Globalization.CultureInfo.InvariantCulture)
				Catch
					DateValue = DateTime.MinValue
				End Try
			End If
			If DateValue = DateTime.MinValue Then
				row.Item(iNewOrdinal) = DBNull.Value
			Else
				row.Item(iNewOrdinal) = DateValue
			End If
		Next
		dt.Columns.Remove(NewColName)
	End Sub

	''' <summary>
	''' Column names are split on commas and trimmed; the property is removed afterwards, so a
	''' second call does nothing.
	''' </summary>
	Public Shared Sub RestoreDateColumns(ByVal dt As DataTable)
		If Data.IsTableEmpty(dt) Then Exit Sub
		If Not dt.ExtendedProperties.ContainsKey(DATE_COLUMNS) Then Exit Sub

		Dim Temp As String = Data.DBResultToString(dt.ExtendedProperties(DATE_COLUMNS))
		If String.IsNullOrEmpty(Temp) Then Exit Sub

		Dim Delim As Char = ","
		Dim ColNames() As String = Temp.Split(Delim)
		For Each s As String In ColNames
			RestoreDateColumn(dt, s.Trim)
		Next
		dt.ExtendedProperties.Remove(DATE_COLUMNS)
	End Sub
End Class
