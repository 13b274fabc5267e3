''' <summary>
''' Finds the cultures of satellite resource assemblies placed beside the running assembly. A
''' subfolder of that assembly's directory counts when it holds a resources DLL named after the
''' assembly. Its folder name is tried only when it is two or five characters long, and names that
''' CreateSpecificCulture rejects are skipped. Found culture names are keyed 0, 1, 2 and so on, and
''' Nothing is returned when none are found.
''' </summary>
Friend Class scanForLangPacks

    Public Shared Function GetAdditionalCultures() As Hashtable
        Dim n As New Hashtable
        Dim i As Integer = 0
        Dim s As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        s = IO.Path.GetDirectoryName(s)
        Dim name As String = System.Reflection.Assembly.GetExecutingAssembly.GetName().Name
        Dim dirs() As String = IO.Directory.GetDirectories(s)
        If dirs.Length > 0 Then
            For j As Integer = 0 To dirs.Length - 1
                If IO.File.Exists(dirs(j) & "\" & name & ".resources.dll") Then
                    Dim loc As String = dirs(j).Substring(dirs(0).LastIndexOf("\"c) + 1)
                    If (loc).Length = 5 OrElse loc.Length = 2 Then
                        Try
                            Dim cult As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture(loc)
                            n.Add(i, cult.Name)
                            i = i + 1
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        End If

        If i = 0 Then
            Return Nothing
        Else
            Return n
        End If

    End Function

End Class
