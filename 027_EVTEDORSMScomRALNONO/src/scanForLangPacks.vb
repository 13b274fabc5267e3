' Finds the installed UI languages by checking each subdirectory of the running assembly's folder
' for a satellite resource DLL named after the assembly. Folder names of two or five characters
' become specific culture names, stored in a Hashtable keyed 0, 1, 2… in discovery order.
Imports System.IO
Imports System.Globalization
Imports System.Resources
Imports System.Reflection

Friend Class scanForLangPacks
    Public Shared Function GetAdditionalCultures() As Hashtable
        Dim foundCultures As New Hashtable
        Dim i As Integer = 0

        Dim sdirPath As String = Assembly.GetExecutingAssembly.Location

        sdirPath = Path.GetDirectoryName(sdirPath)
        Dim laAssemblyName As String = Assembly.GetExecutingAssembly.GetName.Name

        Dim sDirList() As String = Directory.GetDirectories(sdirPath)

        If sDirList.Length > 0 Then
            For n As Integer = 0 To sDirList.Length - 1
                If File.Exists(sDirList(n) & "\" & laAssemblyName & ".resources.dll") Then
                    Dim sdirName As String = sDirList(n).Substring(sDirList(0).LastIndexOf("\"c) + 1)
                    If sdirName.Length = 5 OrElse sdirName.Length = 2 Then
                        Try
                            ' An invalid culture name throws and is skipped without advancing the
                            ' key, so the keys stay consecutive.
                            Dim ci As CultureInfo = CultureInfo.CreateSpecificCulture(sdirName)
                            foundCultures.Add(i, ci.Name)
                            i += 1
                        Catch ex As Exception
                            'nop
                        End Try
                    End If
                End If
            Next
        End If
        ' Callers get Nothing rather than an empty table when no language pack qualifies.
        If i = 0 Then Return Nothing

        Return foundCultures
    End Function
End Class
