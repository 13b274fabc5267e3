''' <summary>
''' Turns a string into text of two-symbol codes padded with random filler. It then appends a
''' checksum and a password field and passes the result through Converter.EnCode32; Decode reverses
''' these steps and returns Nothing if the checksum or the password does not match. The plain pair
''' (Encode/Decode) accepts only character codes 32–126 and marks where the filler ends with
''' symbolsTable(0). The W pair (EncodeW/DecodeW) splits each code into two digits in base 32, pads
''' to a fixed size and stores the real length in a trailing field. Each Encode variant and its
''' Decode must agree on the tail layout, because Decode cuts the fields off by fixed character
''' counts.
''' </summary>
Public Class TwoWayCoding
    ''' <summary>
    ''' Has two roles: it is the lowest character code that TextForCodingIsValid accepts, and it is
    ''' the base used by ConvertTextW and DeconvertTextW, which matches the 32 entries of
    ''' symbolsTableW.
    ''' </summary>
    Private Const unicodeLengthVar = 32

    ''' <summary>
    ''' Index 0 marks where the filler ends, and indices 1–95 stand for character codes 32–126 (code
    ''' minus 31). The random filler only draws indices 1 to 94, so the first aligned index-0 pair
    ''' is always the marker.
    ''' </summary>
    Private Shared symbolsTable() As String = { _
        "YA", "W4", "53", "S0", "X4", "U4", "IS", "MI", "60", "66", _
        "YW", "X5", "WL", "VX", "IU", "WA", "M0", "LT", "46", "LF", _
        "EX", "XE", "11", "JE", "WI", "5W", "1A", "YU", "AX", "WX", _
        "SF", "XD", "K1", "XI", "F5", "62", "6V", "XU", "Y7", "XL", _
        "C4", "W7", "TV", "C7", "ST", "GK", "XC", "8I", "MH", "WU", _
        "8W", "1U", "TX", "DX", "WJ", "3M", "W3", "VM", "17", "JY", _
        "MJ", "4U", "L2", "SK", "J0", "S1", "J5", "0L", "KU", "4F", _
        "4K", "VU", "D3", "DM", "IM", "2F", "80", "JL", "WF", "UT", _
        "XW", "7U", "KV", "0B", "IE", "FU", "FI", "AI", "MU", "HX", _
        "5L", "L6", "FW", "T8", "4V", "GD"}

    ''' <summary>
    ''' Its 32 single-character symbols are the digits of the base-32 form that the W variant uses,
    ''' so each position holds a value from 0 to 31.
    ''' </summary>
    Private Shared symbolsTableW() As String = { _
        "K", "6", "C", "3", "T", "I", "A", "5", "Y", "M", _
        "G", "F", "7", "H", "Z", "1", "D", "4", "L", "U", _
        "E", "2", "N", "W", "9", "J", "X", "V", "8", "B", _
        "0", "S"}

    Public Shared Function Encode(ByVal input As String, ByVal passwd As Integer) As String
        Return Encode(input, passwd, 0)
    End Function
    ''' <summary>
    ''' A length above zero truncates the input and sizes the padding to exactly 2*length+2 symbol
    ''' characters, while zero pads to a fixed 290. The input is checked only after truncation, so
    ''' characters beyond the cut are never examined.
    ''' </summary>
    Public Shared Function Encode(ByVal input As String, ByVal passwd As Integer, ByVal length As Integer) As String
        If IsNothing(input) Or input = String.Empty Then Return Nothing
        If (passwd < 1) Then Return Nothing

        If length > 0 And input.Length > length Then input = input.Substring(0, length)
        If Not TextForCodingIsValid(input) Then Return Nothing

        Dim checkSumResult As Integer

        Dim binPasswd As String
        Dim text As String = ConvertText(input)
        Dim passwdString As String

        ' This must run before the checksum, because CheckSum covers the padded text. Decode
        ' strips the filler only after it has verified the checksum.
        FillConvertedText(text, length)
        passwdString = passwd.ToString
        Converter.FillEmptyString(passwdString, 10)
        binPasswd = Converter.IntToBin(passwdString)
        Converter.FillEmptyString(binPasswd, 35)
        passwdString = Converter.BinTo32(binPasswd)

        ' The checksum covers the padded text joined with the password field. The binary form of
        ' the sum is padded to 5 digits so that one trailing character carries it, which is the
        ' single character Decode reads back.
        checkSumResult = Converter.CheckSum(text & passwdString)
        binPasswd = Converter.IntToBin(checkSumResult)
        Converter.FillEmptyString(binPasswd, 5)
        text += Converter.BinTo32(binPasswd)
        text += Converter.DecTo32(passwdString)

        ' Before Converter.DeCode32 runs, Decode expects the last 8 characters to hold 1 for the
        ' checksum and 7 for the password.
        Return Converter.EnCode32(text)
    End Function

    Public Shared Function EncodeW(ByVal input As String, ByVal passwd As Integer) As String
        Return EncodeW(input, passwd, 0)
    End Function
    ''' <summary>
    ''' The length is capped at 1023 because it must fit the 10-digit length field, and zero means
    ''' 144. Invalid arguments return Nothing, but an exception anywhere in the body returns an
    ''' empty string instead.
    ''' </summary>
    Public Shared Function EncodeW(ByVal input As String, ByVal passwd As Integer, ByVal length As Integer) As String
        If IsNothing(input) Or input = String.Empty Then Return Nothing
        If (passwd < 1) Then Return Nothing
        Dim realLength As Integer
        Try

            If length > 1023 Then length = 1023
            If length = 0 Then length = 144
            If length > 0 And input.Length > length Then input = input.Substring(0, length)

            Dim checkSumResult As Integer
            Dim binPasswd As String
            Dim text As String = ConvertTextW(input)
            Dim passwdString As String

            ' This pads the text to exactly 2*length symbols and reports, through realLength, how
            ' many characters hold real text. A zero result means the input filled every slot.
            FillConvertedTextW(text, length, realLength)
            passwdString = passwd.ToString
            Converter.FillEmptyString(passwdString, 10)
            binPasswd = Converter.IntToBin(passwdString)
            Converter.FillEmptyString(binPasswd, 35)
            passwdString = Converter.BinTo32(binPasswd)

            checkSumResult = Converter.CheckSum(text & passwdString)
            binPasswd = Converter.IntToBin(checkSumResult)
            Converter.FillEmptyString(binPasswd, 5)
            text += Converter.BinTo32(binPasswd)
            text += Converter.DecTo32(passwdString)

            ' The real length is padded to 10 binary digits, which holds values up to 1023.
            ' DecodeW reads it from the last 2 characters.
            binPasswd = Converter.IntToBin(realLength)
            Converter.FillEmptyString(binPasswd, 10)
            text += Converter.BinTo32(binPasswd)

            Return Converter.EnCode32(text)
        Catch ex As Exception
        End Try
        Return ""
    End Function
    Private Shared Sub FillConvertedText(ByRef convText As String)
        FillConvertedText(convText, 0)
    End Sub
    ''' <summary>
    ''' With lenght 0 the target is 288 symbol characters, and otherwise it is twice the given
    ''' length. The marker adds 2 more characters.
    ''' </summary>
    Private Shared Sub FillConvertedText(ByRef convText As String, ByVal lenght As Integer)
        Dim filLenght As Integer
        If lenght = 0 Then
            filLenght = 288
        Else
            filLenght = lenght * 2
        End If

        Dim fillString As String
        Dim ra As New Random
        Dim fillChars As String = Nothing
        ' The loop runs (target+2-textLen)\2-1 times. Example: the target is 288 and the text has
        ' 5 characters (10 symbols), giving 144-5=139 filler pairs, so 278+2+10=290 characters. If
        ' the text is already longer than the target, the upper bound falls below 0 and no filler
        ' is added.
        For index As Integer = 0 To (filLenght + 2 - convText.Length) \ 2 - 2
            fillChars += symbolsTable(ra.Next(1, 95))
        Next

        ' The filler comes first, then the index-0 marker, then the real text.
        ' RecoverConvertedText relies on this order.
        fillString = fillChars & symbolsTable(0) & convText
        convText = fillString
    End Sub
    ''' <summary>
    ''' The input was already truncated to maxLength characters, so the fill count is never
    ''' negative. Filler is added one character at a time, so the total is always 2*maxLength.
    ''' realLegth is 0 when the text fills the whole space, which DecodeW reads as "take
    ''' everything".
    ''' </summary>
    Private Shared Function FillConvertedTextW(ByRef convText As String, ByVal maxLength As Integer, ByRef realLegth As Integer) As Integer
        Dim filLenght As Integer

        filLenght = (maxLength * 2) - convText.Length
        If filLenght = 0 Then
            realLegth = 0
        Else
            realLegth = convText.Length \ 2

        End If

        Dim ra As New Random
        Dim fillChars As String = Nothing
        ' For example, "Hi" with maxLength 144 converts to 4 symbols and gets 284 filler symbols,
        ' so the total is 288 and realLegth is 2.
        For index As Integer = 0 To filLenght - 1
            fillChars += symbolsTableW(ra.Next(0, 31))
        Next

        Dim fillString As String = fillChars & convText
        convText = fillString

    End Function
    ''' <summary>
    ''' This scans aligned pairs from the left and keeps everything after the first index-0 marker.
    ''' If no marker is found, the text is left unchanged.
    ''' </summary>
    Private Shared Sub RecoverConvertedText(ByRef convText As String)
        Dim recoverString As String = Nothing

        Dim key1 As String = symbolsTable(0).Chars(0)
        Dim key2 As String = symbolsTable(0).Chars(1)
        For index As Integer = 0 To convText.Length - 2 Step 2

            If key1 = convText.Chars(index) AndAlso key2 = convText.Chars(index + 1) Then
                recoverString = convText.Substring(index + 2, convText.Length - index - 2)
                Exit For
            End If
        Next
        If Not IsNothing(recoverString) Then
            convText = recoverString
        End If
    End Sub
    ''' <summary>
    ''' The real text is the last 2*length characters, because the filler is prepended. A length of
    ''' 0 means no filler was added, so the whole text is returned.
    ''' </summary>
    Private Shared Function RecoverConvertedTextW(ByVal convText As String, ByVal length As Integer) As String
        If length = 0 Then Return convText
        length = length * 2
        Return convText.Substring(convText.Length - length, length)

    End Function
    ''' <summary>
    ''' Only codes 32–126 pass. Anything else makes Encode return Nothing, because ConvertText and
    ''' DeconvertText map just this range.
    ''' </summary>
    Private Shared Function TextForCodingIsValid(ByVal text As String) As Boolean
        Dim unicode As Integer
        For index As Integer = 0 To text.Length - 1
            unicode = AscW(text.Chars(index))
            If unicode < unicodeLengthVar Or unicode > 126 Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' This rejects any character whose code lies outside 48–57, 65–78 or 83–90, including line
    ''' breaks and other whitespace.
    ''' </summary>
    Private Shared Function CodedTextIsValid(ByVal text As String) As Boolean
        Dim codedChars() As Integer = {48, 57, 65, 78, 83, 90}
        Dim charValue As Integer
        For index As Integer = 0 To text.Length - 1
            charValue = AscW(text.Chars(index))
            If (charValue < codedChars(0)) Or (charValue > codedChars(1) And charValue < codedChars(2)) Or (charValue > codedChars(3) And charValue < codedChars(4)) Or charValue > codedChars(5) Then Return False
        Next
        Return True
    End Function

    Public Shared Function Decode(ByVal input As String, ByVal passwd As Integer) As String
        If IsNothing(input) Or input = String.Empty Then Return Nothing
        If CodedTextIsValid(input) = False Then Return Nothing
        Dim inputCoded As String = Converter.DeCode32(input)

        'try to decode it
        Dim checkSumByte As Byte = 0
        Dim checkSumValue As String
        Dim passwdString As String
        ' After DeCode32 the last 8 characters are split into 1 checksum character and 7 password
        ' characters, and the rest is the padded text.
        Dim text As String = inputCoded.Substring(0, inputCoded.Length - 8)
        checkSumValue = inputCoded.Substring(inputCoded.Length - 8, 1)
        passwdString = inputCoded.Substring(inputCoded.Length - 7, 7)

        passwdString = Converter.s32ToDec(passwdString)
        checkSumValue = Converter.s32ToDec(checkSumValue)
        ' The decoded checksum character is turned into a number by finding its position in
        ' Converter.indexTableForNumbers. If it is not found, checkSumByte stays 0.
        For index As Integer = 0 To Converter.indexTableForNumbers.Length - 1
            If Asc(checkSumValue) = Converter.indexTableForNumbers(index) Then
                checkSumByte = index
                Exit For
            End If
        Next

        checkSumValue = ""
        checkSumValue = text & passwdString
        ' The checksum is recomputed over the padded text and the decoded password string, which
        ' mirrors Encode's sum over text & passwdString. Any mismatch gives Nothing.
        If checkSumByte.ToString <> Converter.CheckSum(checkSumValue) Then Return Nothing

        passwdString = Converter.s32ToBin(passwdString)
        ' The password check happens only after the checksum passes. A wrong password also returns
        ' Nothing, so callers cannot tell these two failures apart.
        If Converter.BinToInt(passwdString) <> passwd Then Return Nothing

        RecoverConvertedText(text)
        inputCoded = DeconvertText(text)

        Return inputCoded
    End Function
    ''' <summary>
    ''' This works like Decode, but the tail is 10 characters: 1 for the checksum, 7 for the
    ''' password and 2 for the real length that EncodeW appended.
    ''' </summary>
    Public Shared Function DecodeW(ByVal input As String, ByVal passwd As Integer) As String
        If IsNothing(input) Or input = String.Empty Then Return Nothing
        If CodedTextIsValid(input) = False Then Return Nothing
        Dim inputCoded As String = Converter.DeCode32(input)
        Dim realLegth As Integer
        'try to decode it
        Dim checkSumByte As Byte = 0
        Dim checkSumValue As String
        Dim passwdString As String
        Dim lengthEncoded As String
        Dim text As String = inputCoded.Substring(0, inputCoded.Length - 10)
        checkSumValue = inputCoded.Substring(inputCoded.Length - 10, 1)
        passwdString = inputCoded.Substring(inputCoded.Length - 9, 7)
        lengthEncoded = inputCoded.Substring(inputCoded.Length - 2, 2)

        passwdString = Converter.s32ToDec(passwdString)
        lengthEncoded = Converter.s32ToBin(lengthEncoded)
        ' The real length is read before the checksum is tested, but it is used only after both
        ' checks pass.
        realLegth = Converter.BinToInt(lengthEncoded)
        checkSumValue = Converter.s32ToDec(checkSumValue)
        For index As Integer = 0 To Converter.indexTableForNumbers.Length - 1
            If Asc(checkSumValue) = Converter.indexTableForNumbers(index) Then
                checkSumByte = index
                Exit For
            End If
        Next

        checkSumValue = ""
        checkSumValue = text & passwdString
        If checkSumByte.ToString <> Converter.CheckSum(checkSumValue) Then Return Nothing

        passwdString = Converter.s32ToBin(passwdString)
        If Converter.BinToInt(passwdString) <> passwd Then Return Nothing

        text = RecoverConvertedTextW(text, realLegth)
        inputCoded = DeconvertTextW(text)

        Return inputCoded
    End Function
    ''' <summary>
    ''' FileMode.Create replaces any existing file. False is returned only when opening or writing
    ''' raises an exception.
    ''' </summary>
    Public Shared Function Encode(ByVal text As String, ByVal passwd As Integer, ByVal fileName As String) As Boolean
        Try
            Using encodedTextFile As New System.IO.FileStream(fileName, IO.FileMode.Create)
                Using encodedTextWriter As New System.IO.StreamWriter(encodedTextFile)

                    encodedTextWriter.Write(Encode(text, passwd))
                End Using
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' The whole file content is passed to Decode, so any extra character, such as a trailing line
    ''' break, fails CodedTextIsValid and gives Nothing.
    ''' </summary>
    Public Shared Function Decode(ByVal passwd As Integer, ByVal fileName As String) As String
        If (System.IO.File.Exists(fileName) = False) Then Return Nothing

        Dim text As String

        Try
            Dim encodedTextReader As New System.IO.StreamReader(fileName)
            text = encodedTextReader.ReadToEnd()
            encodedTextReader.Close()
            Return Decode(text, passwd)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' This decodes the file with passwd and compares the result with key. Any read error,
    ''' including a missing file, returns False.
    ''' </summary>
    Public Shared Function KeyValidation(ByVal key As String, ByVal passwd As Integer, ByVal fileName As String) As Boolean
        Try
            Dim license As String
            Dim licenseTextFile As New System.IO.StreamReader(fileName)
            license = licenseTextFile.ReadToEnd()
            licenseTextFile.Close()

            Return Decode(license, passwd) = key

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Shared Function ConvertText(ByVal text As String) As String
        Dim convText As String = Nothing
        Dim charVal As Integer = 0

        For index As Integer = 0 To text.Length - 1
            ' Validation has already limited the codes to 32–126, so charVal runs from 1 to 95 and
            ' index 0 stays free for the marker. Example: code 65 gives 65-31=34, so
            ' symbolsTable(34) is used.
            charVal = AscW(text.Chars(index)) Mod 128 - 31
            If charVal < 0 Then
                convText += symbolsTable(-charVal)
            Else
                convText += symbolsTable(charVal)
            End If
        Next

        Return convText
    End Function
    ''' <summary>
    ''' Each character becomes two symbols, the high digit code\32 and the low digit code Mod 32.
    ''' Example: code 65 gives 2 and 1, that is symbolsTableW(2) &amp; symbolsTableW(1).
    ''' </summary>
    Private Shared Function ConvertTextW(ByVal text As String) As String
        Dim convText As New System.Text.StringBuilder
        Dim symbolsTableWLength As Integer = 0
        Dim tmpInt As Integer = 0
        Dim charVal As Integer = 0

        For index As Integer = 0 To text.Length - 1
            charVal = AscW(text.Chars(index))
            ' Codes above 1023 keep only their low 10 bits, so 1089 becomes 65 and decodes as 65.
            If charVal > 1023 Then charVal = charVal Mod 1024
            tmpInt = charVal \ unicodeLengthVar
            charVal = charVal Mod unicodeLengthVar
            convText.Append(symbolsTableW(tmpInt))
            convText.Append(symbolsTableW(charVal))

        Next

        Return convText.ToString
    End Function
    ''' <summary>
    ''' Each pair is looked up in symbolsTable and becomes Chr(index+31), which reverses
    ''' ConvertText. Pairs missing from the table are skipped without output.
    ''' </summary>
    Private Shared Function DeconvertText(ByVal convertedText As String) As String
        Dim deconvText As String = Nothing
        Dim text As String
        For index As Integer = 0 To convertedText.Length - 1 Step 2
            text = convertedText.Substring(index, 2)
            For subIndex As Integer = 0 To symbolsTable.Length - 1
                If text = symbolsTable(subIndex) Then
                    deconvText += Chr(subIndex + 31)
                    Exit For
                End If
            Next
        Next

        Return deconvText

    End Function
    ''' <summary>
    ''' An odd-length text returns an empty string. Otherwise each pair is rebuilt as high*32+low,
    ''' so the example pair for 65 gives 2*32+1=65.
    ''' </summary>
    Private Shared Function DeconvertTextW(ByVal convertedText As String) As String
        If convertedText.Length Mod 2 > 0 Then Return ""
        Dim tmpInt As Integer = 0
        Dim deconvText As New System.Text.StringBuilder
        Dim text As Integer
        For index As Integer = 0 To convertedText.Length - 2 Step 2
            text = 0
            tmpInt = GetIndex_CharW(convertedText.Chars(index)) * unicodeLengthVar + GetIndex_CharW(convertedText.Chars(index + 1))
            deconvText.Append(ChrW(tmpInt))

        Next

        Return deconvText.ToString

    End Function
    ''' <summary>
    ''' This returns the position of the symbol in symbolsTableW, or -1 when the character is not
    ''' one of its entries.
    ''' </summary>
    Private Shared Function GetIndex_CharW(ByVal convertedChar As String) As Integer
        For index As Integer = 0 To symbolsTableW.Length - 1
            If (symbolsTableW(index) = convertedChar) Then Return index
        Next
        Return -1

    End Function
    Private Shared codeAlgorithm() As Integer = { _
        19, -8, 10, 29, -13, 4, 0, -23, -1, -6, -23, _
        17, -11, 3, -9, -29, -22, 28, -15, 1, 13, _
        26, -2, -24, -19, -7, 27, 27, -5, 20, -30, _
        24, -19, 16, 8, 25, 21, -9, -9, 10, 23, _
        13, 19, 3, 2, 8, 15, 0, -8, -25, -5, _
        -14, 17, 27, -11, 22, 24, 3, 17, 24, 7, _
        2, 12, 9, -6, -17, 6, 3, 24, -5, -20, _
        17, 7, 4, 7, 29, -23, 24, 4, 2, 7, _
        -3, 5, -10, -6, 14, -23, -17, -4, 15, -29, _
        -13, 3, -3, -28, -9, -29, -20, -21, -11, -28, _
        -18, 5, 26, 24, 8, 8, -18, -11, -11, 15, _
        29, 28, -16, -14, -20, 26, -9, -16, 9, -25, _
        -8, -24, -21, -6, 22, -17, -20, 2, -14, 27, _
        26, 15, -15, 0, -5, 22, 9, -4, 16, -25, _
        24, 24, -23, -30, -29, -11, -12, -20, 22, -6, _
        10, 25, -1, -17, 10, -24, -4, 2, -29, -6, _
        -2, 10, -27, -9, 18, -16, 13, 14, 21, -12, _
        -13, 25, -2, 3, -19, -2, 28, -22, -8, 3, _
        25, 29, 9, 22, -13, -30, -15, -29, 19, -12, _
        -5, -24, -6, -9, 7, -16, 20, 16, -19, 17, _
        5, 3, -11, 4, -24, 15, -3, 26, -28, -18, _
        -23, -13, -21, -3, -1, -1, -30, -19, -27, 17, _
        28, 11, 25, 2, 22, -19, 0, -23, 26, 26, _
        7, -18, 27, 5, 28, -9, 10, -25, 15, 2, _
        3, -12, 29, 6, -19, -22, 27, 27, 21, -22, _
        -16, 9, 12, -7, 18, 23, 8, 16, 11, 25, _
        -16, -10, -30, -25, 5, 24, -10, 4, -1, -23, _
        19, 24, -5, 1, -16, 10, 12, -12, -9, 13, _
        -17, 3, -15, 18, 12, 28, 0, 3, 16, -26, _
        13, 23, -7, 20, -13, -18, -12, 23, -29, -14, _
        18, -7, -3, 14, -12, -11, -17, -19, -21, -22, _
        -19, -11, -5, 28, 11, 11, -25, -18, -7, 7, _
        -6, 16, 17, -6, -7, 25, 1, 4, -17, -29, _
        -9, 18, -13, -25, 25, 20, -25, 0, -1, -7, _
        14, -11, -7, 8, 23, -7, -2, -5, -21, 5, _
        -23, -25, 0, -6, 21, -29, 6, -28, -10, -8, _
        17, 8, 27, -23, 16, -8, -28, -11, -27, 21, _
        6, 5, 13, -30, 22, -26, -7, -22, 1, -30, _
        -3, -24, -5, 7, 24, -15, -12, 22, -17, 23, _
        -16, -28, -20, -24, 5, -25, -9, -14, 22, 1, _
        -9, -22, -9, -12, 29, 1, -8, 0, 1, 17, _
        8, -3, 1, -10, 25, 11, -18, -10, -18, 0, _
        -27, -21, -24, -21, 6, 3, -6, 6, -5, 17, _
        13, -24, -14, 29, 8, -11, 14, -23, 7, -8, _
        23, 18, -9, -4, -16, 16, 0, 19, -20, 23, _
        22, -29, -27, -9, -3, -19, -29, -18, 11, -5, _
        -23, 15, -26, 13, -27, 2, -20, 1, 11, 5, _
        27, -26, 12, 19, 7, -15, 18, 10, 25, 20, _
        -28, 5, -5, 1, 24, 11, -28, 25, 2, -3, _
        -13, 1, -4, -18, -15, -23, 13, 7, -8, 12, _
        6, 29, -23, 4, 25, 17, -11, -16, 13, -19, _
        -7, -10, -13, 21, -8, 1, -11, 3, 19, -8, _
        -1, -15, 29, -16, -12, -5, 8, -1, 3, 0, _
        2, -20, -12, -18, -16, -27, -3, 20, 5, -24, _
        -8, 18, -19, -10, -26, 27, -16, 5, 19, 14, _
        17, -21, 18, 29, -17, -10, -30, 23, -14, 0, _
        -21, 19, 10, -17, 9, -18, -28, -26, 7, -12, _
        -26, -1, 27, 13, -30, 10, -26, 8, -20, -10, _
        -20, -28, 9, 19, 13, -8, -8, -12, 28, 23, _
        -27, 3, 4, -25, 26, 2, -22, 28, 11, 21, _
        24, -20, 28, 0, 10, -12, -18, -26, 29, 2, _
        -14, -8, 13, 26, -11, -24, -21, 20, -1, -13, _
        20, 13, -25, 13, -15, 0, 24, 22, 16, -2, _
        2, -25, 26, -12, -5, -30, -26, -21, -21, -5, _
        -20, -13, -11, -4, 7, 11, 19, 7, 15, 19, _
        -8, -13, -2, -6, -30, -19, -26, -16, -15, -21, _
        -7, -11, -12, 1, -30, -20, -5, -6, 0, -12, _
        -28, -30, 11, -26, -24, 2, -6, 9, -24, 4, _
        10, -13, -24, 26, -25, -16, 6, 1, -13, -16, _
        25, 19, 23, 29, -28, 20, 29, 17, -5, -4, _
        -15, -6, -23, -3, 17, -9, 6, -6, -13, -3, _
        17, -6, -22, 11, -1, -24, -17, -8, -5, 16, _
        3, 24, -23, -15, -8, -17, -23, 11, -28, -14, _
        3, 6, -16, 9, -12, -15, -21, 9, -21, 13, _
        7, -18, -17, 20, -3, 1, 10, -19, 0, 26, _
        7, 6, -8, 9, 23, -9, -13, 22, -26, 3, _
        -16, 25, -8, -29, 23, -20, -20, -1, -8, -17, _
        26, 3, -18, 12, -22, -9, 10, -14, 18, 21, _
        2, 25, -20, -25, 8, 27, -16, 4, 16, 27, _
        27, -13, 5, 5, -1, 12, 19, -18, 26, -14, _
        -10, -20, 18, -14, 29, -27, -6, 9, 0, 2, _
        11, -29, -26, -18, -29, -12, 14, -14, -7, 26, _
        26, 5, 13, -5, -14, 9, 28, 7, -18, -4, _
        1, -2, -10, 1, 1, -8, -24, 24, -24, 5, _
        2, 4, -26, -17, -15, 26, -18, -7, 4, -20, _
        28, 3, 18, 29, -10, 14, -3, -8, -30, -10, _
        -25, 16, -3, -26, -29, -17, 10, 3, 10, 8, _
        -18, 20, -20, 18, -7, -9, 1, -1, -20, -11, _
        -4, 5, -27, -28, -3, 27, 9, -9, -20, 17, _
        25, 13, 23, 15, 0, 16, -23, 29, -18, -28, _
        -15, 9, 12, 25, 28, -23, -8, -30, 5, 28, _
        -18, 27, -18, 11, 23, -1, 12, -6, 6, -27, _
        3, -11, -8, 23, 13, -2, 26, -6, -12, 7, _
        -16, 2, -14, -23, -27, 16, 22, -22, -27, -11, _
        5, 8, 15, -18, 4, 27, 0, -18, 22, -30, _
        -27, 12, -8, -21, -2, 26, -13, 19, -19, 0, _
        -19, 27, 12, 28, 14, 10, 10, -25, 7, -23, _
        6, 4, -9, -13, -3, 25, 3, -20, -12, 15, _
        27, 14, 2, -13, 3, 1, -21, -23, 8, -23, _
        -2, -27, 26, 3, -22, 7, 26, 17, -3}

End Class
