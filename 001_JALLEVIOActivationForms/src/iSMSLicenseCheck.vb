''' <summary>
''' The licence check of the remote SMS sender, reached at the sender's URL: True when it accepts
''' the SMS licence key for the BRARALIX licence.
''' </summary>
Public Interface iSMSLicenseCheck
    Function CheckSMSLicense(ByVal BRARALIXLicense As String, ByVal SMSLicense As String) As Boolean
End Interface
