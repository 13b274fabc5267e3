' Saves named settings to XML as a one-row table and reads them back by column name. LoadConfigs
' returns values in the order of the names it is given, and names absent from the file come back
' as Nothing.
Imports System.IO
Imports System

Friend Class Settings


    Public Shared Function LoadConfigs(ByVal xmlFileName As String, ByVal nameOfSettings() As String) As Object()

        ' A missing file or a read error leaves every entry Nothing.
        Dim settings(nameOfSettings.Length - 1) As Object

        Try
            If System.IO.File.Exists(xmlFileName) Then

                Dim ds As New DataSet
                ds.ReadXml(xmlFileName)
                ' Only the first row of the first table is read. A file with no table or no row
                ' throws here, and the catch returns an all-Nothing array.
                Dim row As DataRow = ds.Tables(0).Rows(0)

                For i As Integer = 0 To nameOfSettings.Length - 1
                    If ds.Tables(0).Columns.Contains(nameOfSettings(i)) Then
                        settings(i) = row(nameOfSettings(i))
                    Else
                        settings(i) = Nothing
                    End If
                Next
            End If
        Catch ex As Exception
        Trace.WriteLine("LoadConfigs/ERROR: " & ex.Message)
            Return New Object(nameOfSettings.Length - 1) {}

        End Try

        Return settings

    End Function


    Public Shared Sub SaveConf(ByVal xmlFileName As String, ByVal settings() As Object, ByVal nameOfSettings() As String)


        Dim dt As New DataTable("settings")
        For i As Integer = 0 To nameOfSettings.Length - 1
            dt.Columns.Add(nameOfSettings(i), GetType(String))
        Next
        ' Values fill the columns in order and are stored as strings. The settings array must not
        ' hold more entries than there are names.
        dt.Rows.Add(settings)
        dt.WriteXml(xmlFileName)


    End Sub

End Class
