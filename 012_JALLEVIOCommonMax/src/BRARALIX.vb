''' <summary>
''' Conversions of values that the main application stores: the form settings string
''' "width,height,left,top" (each value times 10) and its colour codes (0x00BBGGRR).
''' </summary>
Public Class BRARALIX

    Private Shared Function GetFormSettingPair(ByVal FormSetting As String, ByVal FirstIndex As Integer) As Point
        Dim Parts As String() = FormSetting.Split(","c)
        Return New Point(CInt(Parts(FirstIndex)) \ 10, CInt(Parts(FirstIndex + 1)) \ 10)
    End Function

    ''' <summary>
    ''' Width in X and height in Y.
    ''' </summary>
    Public Shared Function GetFormSize(ByVal FormSetting As String) As Point
        Return GetFormSettingPair(FormSetting, 0)
    End Function

    Public Shared Function GetFormLocation(ByVal FormSetting As String) As Point
        Return GetFormSettingPair(FormSetting, 2)
    End Function

    ''' <summary>
    ''' Turns a stored colour code (red in the low byte, blue in the third) into an opaque packed
    ''' ARGB value for Color.FromArgb.
    ''' </summary>
    Public Shared Function BRARALIXColorToNetColor(ByVal BRARALIXColor As Integer) As Integer
        Return Color.FromArgb(255, BRARALIXColor And &HFF, (BRARALIXColor >> 8) And &HFF, (BRARALIXColor >> 16) And &HFF).ToArgb()
    End Function
End Class
