Imports System.Reflection
Imports System.IO

''' <summary>
''' About box filled from the assembly information when it loads.
''' </summary>
Public NotInheritable Class frmAbout

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ApplicationTitle As String

        ' Set the title of the form.
        If My.Application.Info.Title <> "" Then
            ApplicationTitle = My.Application.Info.Title
        Else
            ApplicationTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        ' Appends to the designer title rather than replacing it.
        Me.Text &= String.Format(" {0}", ApplicationTitle)
        ' Initialize all of the text displayed on the About Box.
        Me.LabelProductName.Text = My.Application.Info.ProductName
        Me.LabelVersion.Text &= String.Format(" {0}", My.Application.Info.Version.ToString)
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.TextBoxDescription.Text = My.Application.Info.Description

        ' Get details on all referenced assemblies, sort by name, and output into the details window
        Dim alAssemblies As New ArrayList
        Dim sDetails As String = ""
        Dim strName As String
        ' Names are cut or padded to 38 characters so the versions line up in one column. Sorting
        ' then orders the lines by name.
        Dim iAssemblyNameMaxLength As Integer = 38 ' Length to pad assembly names to

        For Each refAssembly As System.Reflection.AssemblyName In Assembly.GetExecutingAssembly.GetReferencedAssemblies()
            ' This line and the while loop below is to pad the length of the assembly name so the version numbers
            ' of the referenced assemblies line up
            strName = refAssembly.Name.Substring(0, System.Math.Min(refAssembly.Name.Length, iAssemblyNameMaxLength))
            While strName.Length < iAssemblyNameMaxLength
                strName &= " "
            End While

            alAssemblies.Add(strName & " " & refAssembly.Version.ToString)
        Next
        alAssemblies.Sort()
        For j As Integer = 0 To alAssemblies.Count - 1
            sDetails &= alAssemblies.Item(j).ToString & vbNewLine
        Next
        ' Overwrites the description set above, so the box lists the referenced assemblies
        ' instead.
        Me.TextBoxDescription.Text = sDetails

        ' Names of 4 or 5 characters are padded to 8, so the time stamp starts in the same column.
        Select Case Me.LabelCompanyName.Text.Length
            Case 4
                Me.LabelCompanyName.Text &= "    "
            Case 5
                Me.LabelCompanyName.Text &= "   "
        End Select

        ' The stamp is the executable's last write time.
        Me.LabelCompanyName.Text &= File.GetLastWriteTime(Assembly.GetExecutingAssembly.Location).ToString("yyyy-MM-dd HH:mm")
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

End Class
