''' <summary>
''' Shared helpers for SMS text: they cut values to fixed lengths before storing and count how many
''' messages a text needs. CountLength allows 160 characters in one message, or 70 when
''' TextIsUnicode finds any character outside the ANSI code page. Longer text is split into parts 7
''' characters shorter than that limit.
''' </summary>
Public Class SMS
    Public Shared Sub TruncateValuesForStoringIntoDB(ByRef smsText As String)
        CheckAndTruncate(smsText, 1600)
    End Sub

    Public Shared Sub TruncateValuesForStoringIntoDB(ByRef licenseID As String, _
                                                     ByRef managerPhone As String, _
                                                     ByRef recipientPhone As String, _
                                                     ByRef smsText As String)
        CheckAndTruncate(licenseID, 25)
        CheckAndTruncate(managerPhone, 12)
        CheckAndTruncate(recipientPhone, 12)
        CheckAndTruncate(smsText, 1600)
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string, and longer text keeps its first length characters, so
    ''' callers always get a non-null value within the limit.
    ''' </summary>
    Private Shared Sub CheckAndTruncate(ByRef value As String, ByVal length As Integer)
        If IsNothing(value) Then
            value = ""
        ElseIf value.Length > length Then
            value = value.Substring(0, length)
        End If
    End Sub

    Public Class Consts
        Public Const SesResult_MaxSMScount As Integer = 10
        Public Const settingFile As String = "ComObjectsUserSettings.xml"
    End Class

    Public Class SettingsValues
        Public Shared userSettingsCaptions() As String = {"UICulture"}
        Public Shared userSettings() As Object
        Public Shared userConfigFile As String
    End Class

    Public Class Counter

        Public Shared Function CountLength(ByVal text As String) As Integer
            Dim intMaxLen As Integer = 160
            If TextIsUnicode(text) Then
                intMaxLen = 70
            End If

            Dim strLength As Integer = text.Length

            If strLength <= intMaxLen Then
                Return 1
            Else
                ' Plain text of 161 characters gives 161 \ 153 = 1, plus 1 for the remainder, so 2
                ' parts. 71 Unicode characters give 71 \ 63 + 1 = 2.
                CountLength = strLength \ (intMaxLen - 7)
                If strLength Mod (intMaxLen - 7) > 0 Then
                    CountLength += 1
                End If
            End If

        End Function

        Public Shared Function TextIsUnicode(ByVal text As String) As Boolean
            Dim i As Integer
            For i = 0 To text.Length - 1
                ' Asc maps through the current ANSI code page and AscW gives the UTF-16 code, so
                ' they differ only for characters outside that page. Empty text returns False.
                If Asc(text(i)) <> AscW(text(i)) Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Class
