Imports System.Text

''' <summary>
''' Shared functions that turn a serial string into a license object. Each GetInfo function strips
''' dashes and spaces, checks every symbol, and decodes the string with Converter.DeCode32 using its
''' own second argument. It then cuts fixed-width fields from the end of the decoded text, compares
''' a check digit with Converter.CheckSum and only then builds the license.
''' </summary>
Public Class LicenseChecker
#Region " Structures "
    ''' <summary>
    ''' Holds one decoded license. The constructor sets every field and nothing else writes them, so
    ''' the values can only be read through the read-only properties.
    ''' </summary>
    Public Class SysXLicense
        Private users As Integer
        Private employees As Integer
        Private departments As Integer
        Private expDate As DateTime

        Private bActivated As Boolean

        Public ReadOnly Property IsActivated() As Boolean
            Get
                Return bActivated
            End Get
        End Property

        Public ReadOnly Property GetUsersCount() As Integer
            Get
                Return users
            End Get
        End Property

        Public ReadOnly Property GetEmployeesCount() As Integer
            Get
                Return employees
            End Get
        End Property

        Public ReadOnly Property GetDepartmentsCount() As Integer
            Get
                Return departments
            End Get
        End Property

        Public ReadOnly Property GetExpirationDate() As DateTime
            Get
                Return expDate
            End Get
        End Property

        ''' <summary>
        ''' Stores the counts as given and keeps only the date part of ExpirationDate, so any time
        ''' of day is dropped.
        ''' </summary>
        Public Sub New(ByVal UsersCount As Integer, ByVal EmployeesCount As Integer, ByVal DepartmentsCount As Integer, ByVal ExpirationDate As DateTime, ByVal activationCode As String)
            users = UsersCount
            employees = EmployeesCount
            departments = DepartmentsCount
            expDate = ExpirationDate.Date

            ' Activation starts False and turns True only when activationCode is not Nothing and
            ' differs from the fixed comparison string, so a Nothing code always gives a
            ' non-activated license.
            bActivated = False

            If Not IsNothing(activationCode) Then
                If activationCode <> "    " Then bActivated = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Same pattern as SysXLicense but with task and email counts. Fields are set once in the
    ''' constructor and exposed read-only.
    ''' </summary>
    Public Class QLLicense
        Private tasks As Integer
        Private emails As Integer
        Private expDate As DateTime

        Private bActivated As Boolean

        Public ReadOnly Property IsActivated() As Boolean
            Get
                Return bActivated
            End Get
        End Property

        Public ReadOnly Property GetTasksCount() As Integer
            Get
                Return tasks
            End Get
        End Property

        Public ReadOnly Property GetEmailsCount() As Integer
            Get
                Return emails
            End Get
        End Property

        Public ReadOnly Property GetExpirationDate() As DateTime
            Get
                Return expDate
            End Get
        End Property

        Public Sub New(ByVal TasksCount As Integer, ByVal EmailCount As Integer, ByVal ExpirationDate As DateTime, ByVal activationCode As String)
            tasks = TasksCount
            emails = EmailCount
            expDate = ExpirationDate.Date

            ' As in SysXLicense: a Nothing code or one equal to the fixed comparison string leaves
            ' the license non-activated.
            bActivated = False

            If Not IsNothing(activationCode) Then
                If activationCode <> "       " Then bActivated = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Holds a client number and hash. The parameterless constructor gives an empty, non-activated
    ''' instance.
    ''' </summary>
    Public Class SmsCOMLicense
        Private iClient As Integer
        Private sHash As String

        Private bActivated As Boolean

        Public ReadOnly Property IsActivated() As Boolean
            Get
                Return bActivated
            End Get
        End Property

        Public ReadOnly Property GetClientID() As Integer
            Get
                Return iClient
            End Get
        End Property

        Public ReadOnly Property GetClientHash() As String
            Get
                Return sHash
            End Get
        End Property

        Public Sub New()
            iClient = 0
            sHash = ""
            bActivated = False
        End Sub

        Public Sub New(ByVal ClientID As Integer, ByVal clientHash As String)
            iClient = ClientID
            sHash = clientHash

            bActivated = False

            If Not IsNothing(clientHash) Then
                ' When the hash equals the fixed string, activation stays False and the stored
                ' hash is cleared, so GetClientHash never returns that value.
                If clientHash <> "8CW234TC80ZTCTYT" Then bActivated = True Else sHash = ""
            End If
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Always returns exactly length characters. The upper-cased name is cut off when too long and
    ''' padded with underscores (code 95) when too short. Example: "ab1" with length 5 becomes "AB1"
    ''' and then "AB*__". With length 0 the loop does not run and Nothing is returned, and a Nothing
    ''' clientName throws at ToUpper.
    ''' </summary>
    Public Shared Function ModifyClientName(ByVal clientName As String, ByVal length As Byte) As String
        Dim str As String = Nothing

        clientName = clientName.ToUpper

        For i As Integer = 0 To length - 1
            Dim ch As Char

            Dim acii As Integer

            If i >= clientName.Length Then acii = 95 Else acii = Asc(clientName.Chars(i))

            ch = Chr(0)
            ' Upper-casing runs first, so codes above 96 no longer include a-z. The "\" branch
            ' catches characters such as "{" (123), while the backtick (96) and most punctuation
            ' fall through to "#".
            If acii = 32 Or acii = 95 Then ' space or underscore
                ch = Chr(acii)
            ElseIf acii < 32 Then
                ch = "\"
            ElseIf acii > 96 Then
                ch = "\"
            ElseIf acii >= 48 And acii <= 57 Then ' numbers
                ch = "*"
            ElseIf acii >= 65 And acii <= 90 Then ' big english letters
                ch = Chr(acii)
            Else
                ch = "#"
            End If

            str &= ch
        Next

        Return str
    End Function

    ''' <summary>
    ''' Nothing and empty input return Nothing at once. Any later failure is caught, and the
    ''' function returns Nothing because the license is built as the last step.
    ''' </summary>
    Public Shared Function GetInfoSysX(ByVal serialNumber As String) As SysXLicense
        If String.IsNullOrEmpty(serialNumber) Then Return Nothing

        Dim license As LicenseChecker.SysXLicense = Nothing
        Dim sCRTemp As String

        Dim sEmployees, sDepartments, sUsers As String
        Dim checksum As Byte
        Dim crc, Expdays, users As String
        Dim i As Integer

        Try
            checksum = 0

            'Step 1: Replace "-" and spaces with "" (For Format of Serial Number)
            serialNumber = serialNumber.Replace("-", "")
            serialNumber = serialNumber.Replace(" ", "")

            'Step 2: "LicenseIsValid" Function fetch (For Valid Serial Number)
            If LicenseIsValid(serialNumber) = False Then
                Return Nothing
            End If

            'step 3: DeCode32 Function fetch convert (Serial Num to "DeCode32" )
            serialNumber = Converter.DeCode32(serialNumber, 87)

            'step 4 - extracting Client Name, Starting at 0 and Length is Serialn.Length - 19.
            sCRTemp = serialNumber.Substring(0, serialNumber.Length - 19)

            Expdays = serialNumber.Substring(serialNumber.Length - 19, 1)
            users = serialNumber.Substring(serialNumber.Length - 18, 5)

            sEmployees = serialNumber.Substring(serialNumber.Length - 13, 5)
            sDepartments = serialNumber.Substring(serialNumber.Length - 8, 5)
            sUsers = serialNumber.Substring(serialNumber.Length - 3, 3)

            users = Converter.s32ToDec(users)
            sEmployees = Converter.s32ToDec(sEmployees)
            sDepartments = Converter.s32ToDec(sDepartments)
            sUsers = Converter.s32ToDec(sUsers)
            Expdays = Converter.s32ToDec(Expdays)

            'Calculate Checksum
            For i = 0 To Converter.indexTableForNumbers.Length - 1
                If Asc(Expdays) = Converter.indexTableForNumbers(i) Then
                    checksum = CByte(i)
                    Exit For
                End If
            Next i

            crc = ""
            ' The check string joins the name, then the second 5-symbol field, then the first,
            ' then the third, then the 3-symbol field in decimal form. This order is part of the
            ' check, and changing it changes what CheckSum receives.
            crc = sCRTemp & sEmployees & users & sDepartments & sUsers

            ' The comparison is on text: the table index as a decimal string against CheckSum's
            ' result.
            If checksum.ToString <> Converter.CheckSum(crc) Then
                Return Nothing
            End If

            users = Converter.s32ToBin(users)
            sEmployees = Converter.s32ToBin(sEmployees)
            sDepartments = Converter.s32ToBin(sDepartments)
            sUsers = Converter.s32ToBin(sUsers)

            ' The 3-symbol field is a day offset added to this base date; a decoded value of 30
            ' gives the date 30 days after di.
            Dim di As New Date(2009, 5, 1)
            ' The fields map in order: first 5-symbol field to users, second to employees, third
            ' to departments, and the 3-symbol field to the expiry offset. The name part, decoded
            ' by s32ToString, becomes the activation code.
            license = New SysXLicense(Converter.BinToInt(users), Converter.BinToInt(sEmployees), _
                                                 Converter.BinToInt(sDepartments), _
                                                  di.AddDays(Converter.BinToInt(sUsers)), _
                                                                           Converter.s32ToString(sCRTemp))
        Catch sEx As Exception
        End Try

        Return license
    End Function

    ''' <summary>
    ''' There is no early null check. A Nothing serial throws at Replace inside the Try and Nothing
    ''' is returned.
    ''' </summary>
    Public Shared Function GetInfoQL(ByVal serialNumber As String) As QLLicense
        Dim license As QLLicense = Nothing
        Dim sCRTemp As String

        Dim sEmails, sTasks As String
        Dim checksum As Byte
        Dim crc, Expdays, users As String
        Dim i As Integer

        Try
            checksum = 0

            serialNumber = serialNumber.Replace("-", "")
            serialNumber = serialNumber.Replace(" ", "")

            If LicenseIsValid(serialNumber) = False Then
                Return Nothing
            End If

            serialNumber = Converter.DeCode32(serialNumber, 52)

            ' The last 16 decoded characters are 1 check symbol, two 6-symbol fields and a
            ' 3-symbol day offset; everything before them is the name part.
            sCRTemp = serialNumber.Substring(0, serialNumber.Length - 16)

            Expdays = serialNumber.Substring(serialNumber.Length - 16, 1)
            sEmails = serialNumber.Substring(serialNumber.Length - 15, 6)
            sTasks = serialNumber.Substring(serialNumber.Length - 9, 6)
            users = serialNumber.Substring(serialNumber.Length - 3, 3)

            sEmails = Converter.s32ToDec(sEmails)
            sTasks = Converter.s32ToDec(sTasks)
            users = Converter.s32ToDec(users)
            Expdays = Converter.s32ToDec(Expdays)

            For i = 0 To Converter.indexTableForNumbers.Length - 1
                If Asc(Expdays) = Converter.indexTableForNumbers(i) Then
                    checksum = CByte(i)
                    Exit For
                End If
            Next i

            crc = ""
            ' The check string is the name, then the second 6-symbol field, then the first, then
            ' the offset, all in decimal form.
            crc = sCRTemp & sTasks & sEmails & users

            If checksum.ToString <> Converter.CheckSum(crc) Then
                Return Nothing
            End If

            sEmails = Converter.s32ToBin(sEmails)
            sTasks = Converter.s32ToBin(sTasks)
            users = Converter.s32ToBin(users)

            Dim di As New Date(2009, 5, 1)

            ' The first 6-symbol field goes to TasksCount and the second to EmailCount. The expiry
            ' is the fixed base date plus the 3-symbol offset.
            license = New QLLicense(Converter.BinToInt(sEmails), Converter.BinToInt(sTasks),
                                                  di.AddDays(Converter.BinToInt(users)), Converter.s32ToString(sCRTemp))
        Catch sEx As Exception
        End Try

        Return license
    End Function

    Public Shared Function GetInfoSmsCOM(ByVal serialNumber As String) As SmsCOMLicense
        Dim license As SmsCOMLicense = Nothing
        Dim iClientID As String

        Dim iClient As String
        Dim checksum As Byte
        Dim crc, sClientID As String
        Dim i As Integer

        Try
            checksum = 0

            serialNumber = serialNumber.Replace("-", "")
            serialNumber = serialNumber.Replace(" ", "")

            If LicenseIsValid(serialNumber) = False Then
                Return Nothing
            End If

            ' This product decodes with 43. The last 7 characters are 1 check symbol and a
            ' 6-symbol client number; the remaining prefix is kept undecoded as the client hash.
            serialNumber = Converter.DeCode32(serialNumber, 43)

            sClientID = serialNumber.Substring(0, serialNumber.Length - 7)
            iClient = serialNumber.Substring(serialNumber.Length - 7, 1)
            iClientID = serialNumber.Substring(serialNumber.Length - 6, 6)

            iClientID = Converter.s32ToDec(iClientID)
            iClient = Converter.s32ToDec(iClient)

            For i = 0 To Converter.indexTableForNumbers.Length - 1
                If Asc(iClient) = Converter.indexTableForNumbers(i) Then
                    checksum = CByte(i)
                    Exit For
                End If
            Next i

            iClient = ""
            crc = ""
            ' The check string places the hash prefix on both sides of the decimal client number.
            crc = sClientID + iClientID + sClientID

            If checksum.ToString <> Converter.CheckSum(crc) Then
                Return Nothing
            End If

            iClientID = Converter.s32ToBin(iClientID)

            ' The raw prefix, not its s32ToString form, is passed as the hash, so activation
            ' depends on that encoded text.
            license = New SmsCOMLicense(CInt(Converter.BinToInt(iClientID)), sClientID)
        Catch sEx As Exception
        End Try

        Return license
    End Function

    ''' <summary>
    ''' Only 0-9 and A-Z pass, so dashes, spaces and lower case make it return Nothing, unlike the
    ''' GetInfo functions, which strip dashes and spaces. The result has two entries: the decoded
    ''' name and a digit string. After an exception the array is still returned, with whichever
    ''' entries were filled.
    ''' </summary>
    Public Shared Function LicenseToArgumentList(ByVal license As String) As String()
        If IsNothing(license) OrElse String.Empty = license Then Return Nothing

        For i As Integer = 0 To license.Length - 1
            Dim c As Integer = Asc(license(i))
            If (c < 48 OrElse c > 57) AndAlso (c < 65 OrElse c > 90) Then Return Nothing
        Next

        If Not LicenseIsValid(license) Then Return Nothing

        Dim args(1) As String
        args(0) = String.Empty
        args(1) = String.Empty

        Try
            license = Converter.DeCode32(license)

            ' The first decoded symbol gives iValue, the name length, through the table lookup; it
            ' stays 0 when no entry matches.
            Dim c As String = license(0)
            c = Converter.s32ToDec(c)

            Dim iValue, imaxValue As Integer

            For i As Integer = 0 To Converter.indexTableForNumbers.Length - 1
                If Asc(c) = Converter.indexTableForNumbers(i) Then
                    iValue = i
                    Exit For
                End If
            Next i

            Dim str, iIndex As String

            str = String.Empty
            iIndex = Nothing

            ' Layout: a length symbol, iValue name symbols, a check symbol, a count symbol, then
            ' the payload. Example: with iValue 3 the name is at 1-3, the check at 4, the count at
            ' 5 and the payload from 6. With iValue 0 both branches below read the same positions.
            str = license.Substring(1, iValue)
            c = license.Substring(iValue + 1, 1)

            If iValue > 0 Then
                iIndex = Converter.s32ToDec(license.Substring(iValue + 2, 1))
            Else
                iIndex = Converter.s32ToDec(license.Substring(2, 1))
            End If

            For i As Integer = 0 To Converter.indexTableForNumbers.Length - 1
                If Asc(iIndex) = Converter.indexTableForNumbers(i) Then
                    imaxValue = i
                    Exit For
                End If
            Next i

            If iValue > 0 Then
                iIndex = license.Substring(iValue + 3, license.Length - (iValue + 3))
            Else
                iIndex = license.Substring(3, license.Length - 3)
            End If

            iIndex = Converter.s32ToDec(iIndex)
            c = Converter.s32ToDec(c)

            Dim checksum As Byte
            For i As Integer = 0 To Converter.indexTableForNumbers.Length - 1
                If Asc(c) = Converter.indexTableForNumbers(i) Then
                    checksum = CByte(i)
                    Exit For
                End If
            Next i

            c = ""
            ' The checksum covers the encoded name followed by the decimal payload.
            c = str & iIndex

            If checksum.ToString <> Converter.CheckSum(c) Then Return Nothing

            args(0) = Converter.s32ToString(str)

            ' iEnd counts the digits still to produce (imaxValue + 1). Each pass takes len payload
            ' symbols and emits a lenIndx-digit group: more than 5 left gives 4 symbols for 6
            ' digits, 4-5 left gives 3 for 4, 3 left gives 2 for 3, and 1-2 left gives 1 for 1.
            ' Example: imaxValue 9 gives 10 digits, read as 4 symbols and then 3.
            Dim iEnd As Integer = imaxValue + 1
            Dim start As Integer = 0
            Dim strArgs As New StringBuilder
            Dim len As Byte, lenIndx As Byte

            While iEnd > 0
                Select Case iEnd
                    Case Is > 5
                        len = 4
                        lenIndx = 6
                    Case 4, 5
                        len = 3
                        lenIndx = 4
                    Case 3
                        len = 2
                        lenIndx = 3
                    Case 1, 2
                        len = 1
                        lenIndx = 1
                End Select

                ' A payload shorter than the chunks require throws here and leaves args(1) empty.
                Dim s As String = iIndex.Substring(start, len)
                start += len
                iEnd -= lenIndx

                s = Converter.s32ToBin(s)
                s = Converter.BinToInt(s).ToString
                If imaxValue >= 0 Then
                    Converter.FillEmptyString(s, lenIndx)
                Else
                    Converter.FillEmptyString(s, CByte(lenIndx + imaxValue))
                End If

                strArgs.Append(s)
            End While

            args(1) = strArgs.ToString
        Catch sEx As Exception
        End Try

        Return args
    End Function

    ''' <summary>
    ''' Every character must be found by Converter.SearchIndexBySymbol; the first one returning -1
    ''' fails the check. An empty string passes and a Nothing string throws.
    ''' </summary>
    Private Shared Function LicenseIsValid(ByVal serialNumber As String) As Boolean
        For i As Integer = 0 To serialNumber.Length - 1
            If Converter.SearchIndexBySymbol(serialNumber.Chars(i)) = -1 Then Return False
        Next

        Return True
    End Function

End Class
