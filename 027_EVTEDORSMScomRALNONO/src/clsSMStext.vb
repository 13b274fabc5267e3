''' <summary>
''' Status line of an info SMS text: its length, the SMS it needs and whether it may be sent.
''' </summary>
Public Class clsSMStext

    ''' <summary>
    ''' IsValid is True for a text that is not empty and needs at most the allowed number of SMS.
    ''' </summary>
    Public Shared Function UpdateStatus(ByVal Text As String, ByRef IsValid As Boolean) As String
        Dim Parts As Integer = Common.SMS.Counter.CountLength(Text)
        Dim MaxParts As Integer = Common.SMS.Consts.SesResult_MaxSMScount
        IsValid = (Text.Length > 0) AndAlso (Parts <= MaxParts)

        Dim Chars As String = My.Resources.text.SMStextChrs
        If Text.Length = 1 Then Chars = My.Resources.text.SMStextChr
        Dim SMSs As String = My.Resources.text.SMStextSMSsCount
        If Parts = 1 Then SMSs = My.Resources.text.SMStextSMScount
        Dim Unicode As String = ""
        If Common.SMS.Counter.TextIsUnicode(Text) Then Unicode = My.Resources.text.UnicodeChar

        Return String.Format(My.Resources.text.status, Text.Length, Chars, Parts, SMSs, _
                             String.Format(My.Resources.text.maxLenght, MaxParts), Unicode)
    End Function

End Class
