Imports JALLEVIO.CYLEBEX.SQLClient

Namespace Global.JALLEVIO.CYLEBEX.DataManager
    ''' <summary>
    ''' Settings of the BRARALIX installation that the CMS client looks at.
    ''' </summary>
    Public Class BRARALIXConfiguration
        ''' <summary>
        ''' True when a flex rule set edition uses the time bank (USE_TIMEBANK not 0; empty counts as used).
        ''' </summary>
        Public Shared Function IsTimeBankUsed(ByVal userId As Integer, ByVal connStr As String) As Boolean
            Dim dt As DataTable = Nothing
            If Not POKdb.ExecuteQuery("SELECT COUNT(*) FROM FLEX_RULE_SET_EDITIONS WHERE USE_TIMEBANK IS NULL OR USE_TIMEBANK <> 0", dt, "TimeBank", connStr) Then Return False
            Return dt.Rows.Count > 0 AndAlso CInt(dt.Rows(0)(0)) > 0
        End Function
    End Class
End Namespace
