' Runs a parameterised insert or update against SQL Server and reports success only when exactly
' one row is affected. SQL_INSERT_UPDATE_USE_PARAMS checks the three parallel arrays with
' ParametersValid, opens its own connection, and turns each name, value and type triple into an
' SqlParameter through FillSqlParameter before executing. The connection is closed in a Finally
' block. Failures are written to Trace and become a False result instead of an exception.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Partial Public Class POKclient

    ''' <summary>
    ''' Callers pass parameter names without the "@" prefix, because FillSqlParameter adds it. Index
    ''' i of the three arrays must describe the same parameter.
    ''' </summary>
    Private Shared Function SQL_INSERT_UPDATE_USE_PARAMS(ByVal conString As String, ByVal query As String, ByVal paramNames() As String, ByVal paramValues() As Object, ByVal paramTypes() As String) As Boolean


        ' Input checks run before any connection is created, so bad input never touches the
        ' database.
        If ParametersValid(paramNames, paramValues, paramTypes) = False Then Return False
        If String.IsNullOrEmpty(query) Then Return False
        If String.IsNullOrEmpty(conString) Then Return False

        Dim DBcomm As New SqlCommand
        Dim DBconnection As New SqlConnection(conString)
        DBcomm.Connection = DBconnection
        DBcomm.CommandText = query

        Try
            DBconnection.Open()
        Catch ex As Exception
            ' The exception is swallowed and only a resource text is traced, so callers see just
            ' False.
            Trace.WriteLine(My.Resources.debugText.queryConnectionNotOpened)
            Return False
        End Try

        Dim foundRows As Integer = 0

        Try
            DBcomm.Parameters.Clear()
            For i As Integer = 0 To paramNames.Length - 1
                Dim newParam As SqlParameter = FillSqlParameter(paramTypes(i), paramNames(i), paramValues(i))
                ' A type string that no Case matches, or a value that fails conversion, yields
                ' Nothing here. Returning inside the Try still runs the Finally, so the connection
                ' is closed.
                If IsNothing(newParam) Then Return False
                DBcomm.Parameters.Add(newParam)
            Next
            ' If execution throws, foundRows keeps its initial 0, so the method returns False.
            foundRows = DBcomm.ExecuteNonQuery

            ' Zero or several affected rows both count as failure. For example, an update that
            ' matches 2 rows is still applied, but the method returns False.
            If foundRows <> 1 Then
                Trace.WriteLine(My.Resources.debugText.updateFailed)
            End If

        Catch ex As Exception
            Trace.WriteLine(My.Resources.debugText.updateFailed)
        Finally
            Try
                DBconnection.Close()
                DBconnection.Dispose() : DBconnection = Nothing
            Catch ex As Exception
                Trace.WriteLine(My.Resources.debugText.queryConnectionNotClosed)
            End Try
        End Try


        ' True only for exactly one affected row, matching the check above.
        If foundRows = 1 Then Return True Else Return False


    End Function

    Private Shared Function ParametersValid(ByVal paramNames() As String, ByVal paramValues() As Object, ByVal paramTypes() As String) As Boolean
        ' A Nothing array, arrays of unequal length, or empty arrays each return False. A
        ' parameterless query can therefore never run through this path.
        If IsNothing(paramNames) Or IsNothing(paramValues) Or IsNothing(paramTypes) Then
            Trace.WriteLine("ExecuteQueryWithParam/Array is empty.")
            Return False
        End If
        If (paramNames.Length = paramValues.Length And paramValues.Length = paramTypes.Length) = False Then
            Trace.WriteLine("ExecuteQueryWithParam/Arrays length different.")
            Return False
        End If
        If paramNames.Length = 0 Then
            Trace.WriteLine("ExecuteQueryWithParam/Array is empty.")
            Return False
        End If
        Return True
    End Function

    Private Shared Function FillSqlParameter(ByVal paramType As String, ByVal paramName As String, ByVal paramValue As Object) As SqlParameter

        Dim sqlparam As SqlParameter = Nothing

        Try

            ' Both the framework name and the VB keyword are accepted for most types. The unsigned
            ' and SByte types match only their "System." names, and matching is case-sensitive.
            Select Case paramType
                Case "System.Byte", "Byte" : sqlparam = New SqlParameter("@" + paramName, CByte(paramValue))
                Case "System.Int16", "Short" : sqlparam = New SqlParameter("@" + paramName, CShort(paramValue))
                Case "System.Int32", "Integer" : sqlparam = New SqlParameter("@" + paramName, CInt(paramValue))
                Case "System.Int64", "Long" : sqlparam = New SqlParameter("@" + paramName, CLng(paramValue))
                Case "System.SByte" : sqlparam = New SqlParameter("@" + paramName, CSByte(paramValue))
                Case "System.UInt16" : sqlparam = New SqlParameter("@" + paramName, CUShort(paramValue))
                Case "System.UInt32" : sqlparam = New SqlParameter("@" + paramName, CUInt(paramValue))
                Case "System.UInt64" : sqlparam = New SqlParameter("@" + paramName, CULng(paramValue))
                Case "System.Single", "Single" : sqlparam = New SqlParameter("@" + paramName, CSng(paramValue))
                Case "System.Double", "Double" : sqlparam = New SqlParameter("@" + paramName, CDbl(paramValue))
                Case "System.Decimal", "Decimal" : sqlparam = New SqlParameter("@" + paramName, CDec(paramValue))
                ' Booleans are sent as a Byte 1 or 0 rather than as a Boolean value.
                Case "System.Boolean", "Boolean" : If CBool(paramValue) = True Then sqlparam = New SqlParameter("@" + paramName, CByte(1)) Else sqlparam = New SqlParameter("@" + paramName, CByte(0))
                Case "System.Char", "Char" : sqlparam = New SqlParameter("@" + paramName, CChar(paramValue))
                Case "System.String", "String" : sqlparam = New SqlParameter("@" + paramName, CStr(paramValue))
                Case "System.DateTime", "DateTime" : sqlparam = New SqlParameter("@" + paramName, CDate(paramValue))
            End Select

        Catch ex As Exception
            Trace.WriteLine(My.Resources.debugText.queryWithParamConvertError + paramValue.ToString + "/" + paramType)
        End Try

        Return sqlparam

    End Function


End Class
