' Stores a flat set of named settings as a one-row XML table and reads them back by name. SaveConf
' writes one string column per name and one row with the values in the same order. LoadConfigs
' returns an array aligned with the requested names, so both calls rely on names and values
' sharing indexes.
Imports System.IO

Public Class Settings
    'class members
    Public Shared Function LoadConfigs(ByVal xmlFileName As String, ByVal nameOfSettings() As String) As Object()
        Dim loadedSettings(0 To nameOfSettings.Length - 1) As Object

        Try

            ' A missing file, or any exception such as bad XML or no rows, returns the array with
            ' every slot Nothing.
            If (File.Exists(xmlFileName) = True) Then
                Dim dsSettings As New DataSet()
                dsSettings.ReadXml(xmlFileName)
                ' Only the first row of the first table is read; later rows are ignored.
                Dim laRow As DataRow = dsSettings.Tables(0).Rows(0)
                For i As Integer = 0 To nameOfSettings.Length - 1
                    If (dsSettings.Tables(0).Columns.Contains(nameOfSettings(i))) Then
                        ' Values come back as strings, since SaveConf wrote string columns; for
                        ' example, True saved under "A" loads as "True".
                        loadedSettings(i) = laRow(nameOfSettings(i))
                    Else
                        loadedSettings(i) = Nothing
                    End If
                Next
            End If

        Catch ex As Exception
            Trace.WriteLine("LoadConfigs/ERROR" & ": " & ex.Message)
            Return New Object(nameOfSettings.Length - 1) {}
        End Try

        Return loadedSettings

    End Function
    Public Shared Sub SaveConf(ByVal xmlFileName As String, ByVal settings() As Object, ByVal nameOfSettings() As String)
        'create temporary datatable
        Dim prepareDT As New DataTable("settings")
        For i As Integer = 0 To nameOfSettings.Length - 1
            'create string columns
            prepareDT.Columns.Add(nameOfSettings(i), GetType(String))
        Next
        prepareDT.Rows.Add(settings)

        ' WriteXml replaces any existing file at this path.
        prepareDT.WriteXml(xmlFileName)

    End Sub
End Class
