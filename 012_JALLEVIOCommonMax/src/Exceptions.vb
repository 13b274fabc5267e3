''' <summary>
''' Offers one shared method, callable without an instance, that accepts an exception.
''' </summary>
Public Class Exceptions
    ''' <summary>
    ''' The body is empty, so each call, even with Nothing, returns at once with no effect.
    ''' </summary>
    Public Shared Sub ReportExceptionToDebug(ByVal ex As Exception)

    End Sub


End Class
