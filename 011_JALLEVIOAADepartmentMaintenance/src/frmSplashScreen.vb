Public NotInheritable Class frmSplashScreen

    Private Sub frmSplashScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Set title.
        ApplicationTitle.Text = If(My.Application.Info.Title <> "", My.Application.Info.Title, System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName))

        ' Version.Text is the format template; the minor number pads to two digits, so 3.5 shows
        ' "Version 3.05".
        Version.Text = System.String.Format(Version.Text, My.Application.Info.Version.Major, My.Application.Info.Version.Minor)

        Copyright.Text = My.Application.Info.Copyright

    End Sub

End Class
