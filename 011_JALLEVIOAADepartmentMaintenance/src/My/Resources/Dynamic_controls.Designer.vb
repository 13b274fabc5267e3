Namespace My.Resources

    '''<summary>
    '''  Texts of the entries that the code adds to the lists: no filter, empty and unknown value.
    '''</summary>
    Friend Class Dynamic_controls

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JALLEVIO.AA.DepartmentMaintenance.Dynamic_controls", GetType(Dynamic_controls).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property cbNoFilter() As String
            Get
                Return ResourceManager.GetString("cbNoFilter")
            End Get
        End Property

        Friend Shared ReadOnly Property cbNullValue() As String
            Get
                Return ResourceManager.GetString("cbNullValue")
            End Get
        End Property

        Friend Shared ReadOnly Property cbUnknownValue() As String
            Get
                Return ResourceManager.GetString("cbUnknownValue")
            End Get
        End Property
    End Class
End Namespace
