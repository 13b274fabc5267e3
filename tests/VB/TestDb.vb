Imports System.Data.SqlClient

''' <summary>
''' A test class's database, reached through the SQL Server stand-in (stubs/SqlServer/start.sh must have run):
''' its own, loaded from db/ (db/load.sh) when made, or with load False the one start.sh loaded.
''' </summary>
Public Class TestDb
    ''' <summary>The test assembly's folder, where the stand-ins are built to.</summary>
    Public Shared ReadOnly Bin As String = IO.Path.GetDirectoryName(GetType(TestDb).Assembly.Location)
    ''' <summary>The repository: the first folder above the test assembly that holds db/.</summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly ConnStr As String

    Public Sub New(ByVal name As String, Optional ByVal load As Boolean = True)
        ConnStr = "Data Source=localhost,1433;Initial Catalog=" & name & ";User ID=sa;Password=jallevio"
        If load Then Process.Start(New ProcessStartInfo("bash", "db/load.sh " & name) With {.WorkingDirectory = Root, .UseShellExecute = False}).WaitForExit()
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = Bin
        While Not IO.Directory.Exists(IO.Path.Combine(dir, "db"))
            dir = IO.Path.GetDirectoryName(dir)
        End While
        Return dir
    End Function

    ''' <summary>Runs sql with values as @p0, @p1, ...; returns the first column of the first row.</summary>
    Public Function Exec(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using conn As New SqlConnection(ConnStr), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class
