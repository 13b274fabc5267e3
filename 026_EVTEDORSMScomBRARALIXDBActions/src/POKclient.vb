' Stores one sent-SMS record by filling seven parameters that line up with the placeholders of a
' stored insert query. It then hands them to SQL_INSERT_UPDATE_USE_PARAMS, whose single-row result
' becomes the return value.
Option Strict On

Imports EVTEDOR.SMScom.Common

Partial Public Class POKclient

    Public Shared Function Insert_SentSMS(ByVal conString As String, ByVal SMSsentTime As DateTime, ByVal braralixUser As Integer, ByVal recipientID As Integer, ByVal SMStext As String, SMSlength As Integer, ByVal SentResult As Boolean, ByVal ErrorType As Byte) As Boolean


        ' SMStext is passed ByVal, so this call cannot replace the string later placed in the
        ' parameters.
        SMS.TruncateValuesForStoringIntoDB(SMStext)

        Dim query As String = ""
        query = My.Resources.Queries.braralixClient_storeSentSMS
        '@braralixUser, @recID, @text,@length, @date, @sentResult, @errorType

        Dim sqlParamNames(6), sqlTypes(6) As String
        Dim sqlParamValues(6) As Object
        sqlParamNames(0) = "braralixUser" : sqlParamValues(0) = braralixUser : sqlTypes(0) = "Integer"
        sqlParamNames(1) = "recID" : sqlParamValues(1) = recipientID : sqlTypes(1) = "Integer"
        sqlParamNames(2) = "text" : sqlParamValues(2) = SMStext : sqlTypes(2) = "String"
        sqlParamNames(3) = "length" : sqlParamValues(3) = SMSlength : sqlTypes(3) = "Integer"
        sqlParamNames(4) = "date" : sqlTypes(4) = "DateTime"

        ' Times on or before 1900-01-01 are stored as that date. For example, DateTime.MinValue is
        ' saved as 1900-01-01.
        If SMSsentTime > New DateTime(1900, 1, 1) Then
            sqlParamValues(4) = SMSsentTime
        Else
            sqlParamValues(4) = New DateTime(1900, 1, 1)
        End If

        ' The type "Boolean" makes FillSqlParameter send this flag as a Byte 1 or 0.
        sqlParamNames(5) = "sentResult" : sqlParamValues(5) = SentResult : sqlTypes(5) = "Boolean"
        sqlParamNames(6) = "errorType" : sqlParamValues(6) = ErrorType : sqlTypes(6) = "Byte"

        Return SQL_INSERT_UPDATE_USE_PARAMS(conString, query, sqlParamNames, sqlParamValues, sqlTypes)


    End Function

End Class
