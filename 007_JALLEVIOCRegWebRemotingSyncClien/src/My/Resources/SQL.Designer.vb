Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class for the SQL texts of the client.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class SQL

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JALLEVIO.CRegWeb.Remoting.SyncClient.SQL", GetType(SQL).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property GetTermType() As String
            Get
                Return ResourceManager.GetString("GetTermType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InsertClockings() As String
            Get
                Return ResourceManager.GetString("InsertClockings", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
