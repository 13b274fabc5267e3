' Culture helpers: one returns the UI culture, and another returns the current culture with
' "nb-NO", "nn-NO" and "NO" all mapped to "nb-NO".
Imports System.Globalization
Imports System.Threading
Public Class Localize
    Public Shared Function CurrentCulture() As CultureInfo
        Return Thread.CurrentThread.CurrentUICulture
    End Function

    Public Shared Function CatchLanguage() As CultureInfo
        Dim thrCulture As CultureInfo = CultureInfo.CurrentCulture
        Select Case thrCulture.ToString()
            Case "nb-NO", "nn-NO", "NO"
                Return New CultureInfo("nb-NO")
            Case Else
                Return CultureInfo.CurrentCulture
        End Select

    End Function

    Public Shared Sub SetLCID(ByVal sConfigFile As String)
    End Sub
End Class
