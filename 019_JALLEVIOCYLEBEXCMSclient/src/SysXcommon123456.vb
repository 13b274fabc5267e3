''' <summary>
''' Declares an empty class with no members or behaviour.
''' </summary>
Public Class SysXcommon123456
End Class
