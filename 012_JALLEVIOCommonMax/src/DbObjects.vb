' Checks whether a user table exists over a SqlConnection by running a query chosen by server
' version from the assembly's resources. UserTableExists gets the version from Sql.GetSqlVersion.
' GetCheckObjectQuery loads the resource named TableExists_ plus the version's numeric value and
' inserts the parameter name "@Table" into it. The table name is bound as an NVarChar parameter
' rather than placed in the text.
Option Strict On
Option Explicit On

Imports System.Text
Imports JALLEVIO.Common

Imports Microsoft.VisualBasic

Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Resources
Public Class DbObjects

    Private Const PARAM_TABLENAME As String = "@Table"

    ''' <summary>
    ''' Returns True when the scalar result is above 0. bStatus tells whether a result was obtained;
    ''' it is False for an unknown version, a result Data.IsNotNull rejects, or any exception, and
    ''' the return is then also False.
    ''' </summary>
    Public Shared Function UserTableExists(ByVal sTableName As String, ByVal Connection As SqlConnection, ByRef bStatus As Boolean) As Boolean
        Dim iDBResulttemp As Integer
        Dim DBResult As Object


        Dim ServerVersion As SqlVersions = Sql.GetSqlVersion(Connection)

        If ServerVersion = SqlVersions.SqlUnknown Then
            bStatus = False
            Return False
        End If

        Dim paramTableName As SqlParameter() = New SqlParameter(0) {}
        Dim sCommand As String = GetCheckObjectQuery(ServerVersion, PARAM_TABLENAME)
        paramTableName(0) = New SqlParameter(PARAM_TABLENAME, SqlDbType.NVarChar)
        paramTableName(0).Value = sTableName


        Try

            DBResult = Sql.ExecuteScalar(sCommand, paramTableName, Connection)

            If Data.IsNotNull(DBResult) Then

                iDBResulttemp = Data.DBResultToInt(DBResult)

                bStatus = True
                Return iDBResulttemp > 0
            Else
                bStatus = False
                Return False
            End If


        Catch ex As Exception
            bStatus = False
            Return False
        End Try
    End Function

    Private Shared Function GetCheckObjectQuery(ByVal ServerVersion As SqlVersions, ByVal sTableNameParam As String) As String
        Dim resMan As ResourceManager = New ResourceManager("JALLEVIO.Common.Max.BRARALIX_SQL", Assembly.GetExecutingAssembly)
        Dim resName As String
        Dim resormateQuery As String

        Select Case ServerVersion
            Case SqlVersions.SqlUnknown
                Return String.Empty

        End Select

        resName = String.Format("TableExists_{0}", CStr(CInt(ServerVersion)))
        resormateQuery = String.Format(resMan.GetString(resName), sTableNameParam)

        Return resormateQuery

    End Function
End Class
