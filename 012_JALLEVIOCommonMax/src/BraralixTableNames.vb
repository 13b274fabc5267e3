''' <summary>
''' Holds fixed table names as string constants so callers share one spelling.
''' </summary>
Public Class BraralixTableNames
    Public Const DEPARTMENTS As String = "AVDELING"
    Public Const AUTOLOGG As String = "AUTOLOGG"
    Public Const AUTOLISTE As String = "AUTOLISTE"
    Public Const BRUKERLOG As String = "BrukerLogg"
End Class
