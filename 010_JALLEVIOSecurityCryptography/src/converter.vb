''' <summary>
''' Converts between hexadecimal, binary, character codes and a 32-symbol alphabet held in
''' convetionTable, and wraps that alphabet in a keyed, randomized substitution. Most routines go
''' through SearchIndexBySymbol, which turns a symbol into its position 0 to 31, and then use that
''' position as an index into a parallel table or as a 5-bit number. EnCode32 shifts each symbol by
''' a codeAlgorithm entry chosen from two random seeds and the key, and stores both seeds inside its
''' output so DeCode32 can reverse the shift with the same key. CheckSum gives a value from 1 to 31,
''' and SmsComHashIsValid checks that a string is 16 alphabet symbols.
''' </summary>
Public Class Converter
    ''' <summary>
    ''' Holds 32 character codes, one per convetionTable position. s32ToString reads it by symbol
    ''' position, and StringTo32 searches it by character code, so the two calls invert each other
    ''' for characters listed here.
    ''' </summary>
    Private Shared indexTableForText() As Integer = New Integer() {68, 42, 85, 32, 81, 72, _
                                                 35, 78, 67, 71, 79, 90, 87, 92, _
                                                 65, 88, 95, 89, 77, 70, 80, 74, _
                                                 82, 76, 73, 75, 86, 47, 69, 84, _
                                                 83, 66}

    ''' <summary>
    ''' Plays the same role as indexTableForText for s32ToDec and DecTo32. It also has 32 entries,
    ''' one per convetionTable position.
    ''' </summary>
    Public Shared indexTableForNumbers() As Integer = New Integer() {78, 66, 84, 56, 67, 65, _
                                                48, 76, 77, 68, 55, 74, _
                                                70, 69, 86, 54, 89, 87, _
                                                50, 49, 51, 85, 88, 72, _
                                                53, 90, 71, 57, 83, 75, _
                                                52, 73}

    ''' <summary>
    ''' Defines the 32-symbol alphabet. A symbol's position here is its value everywhere in the
    ''' class, so reordering or changing an entry changes every encoded result. Lookups compare
    ''' characters exactly, so they are case-sensitive.
    ''' </summary>
    Private Shared convetionTable() As Char = New Char() {"V", "N", "L", "F", "I", "W", "1", "D", _
                                                          "X", "7", "A", "6", "G", "C", "Y", "8", _
                                                          "T", "U", "4", "K", "2", "Z", "J", "0", _
                                                          "B", "3", "M", "5", "9", "S", "E", "H"}

    ''' <summary>
    ''' Throws a FormatException for non-hex text, and an OverflowException for values beyond 32
    ''' bits.
    ''' </summary>
    Public Shared Function HexTODec(ByVal hexData As String) As Integer
        Return Convert.ToInt32(hexData, 16)
    End Function

    Public Shared Function HexTOx32(ByVal hexData As String) As String
        Dim result As String = Nothing
        ' Any length other than 32 returns Nothing rather than a partial result.
        If hexData.Length <> 32 Then
            Return result
        End If
        Try
            Dim sb As New System.Text.StringBuilder
            ' Reads characters n and n+1 for n from 0 to 15, so only the first 17 characters are
            ' used. For example, "A" then "3" gives 10 + 3 + 1 = 14, which selects "Y".
            For n As Integer = 0 To 15
                sb.Append(convetionTable(HexTODec(hexData(n)) + HexTODec(hexData(n + 1)) + 1))
            Next
            result = sb.ToString()
        Catch ex As Exception
            Trace.WriteLine("Failed to convert hex data to x32 data")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds the binary digits from least to most significant by prepending each remainder. For
    ''' example, 6 gives remainders 0, 1, 1 and returns "110". The Do...Loop While form makes 0
    ''' return "0" rather than Nothing.
    ''' </summary>
    Public Shared Function IntToBin(ByVal IntegerNumber As Long) As String
        Dim result As String = Nothing
        Dim calculateResult As Long = 0
        Dim d As Long = IntegerNumber
        Do
            calculateResult = d Mod 2
            result = calculateResult & result
            d = d \ 2
        Loop While d <> 0
        Return (result)
    End Function

    Public Shared Function BinToInt(ByVal BinaryNumber As String) As Long
        Dim Result As Long = 0

        ' Gives the digit at offset i from the right the weight 2^i. For example, "110" gives 0*1
        ' + 1*2 + 1*4 = 6. The result is Double and is narrowed into the Long sum.
        For i As Integer = 0 To BinaryNumber.Length - 1
            Result = Result + Val(BinaryNumber.Substring(BinaryNumber.Length - i - 1, 1)) * (2 ^ i)
        Next
        Return Result
    End Function

    Public Shared Function s32ToDec(ByVal sNumber As String) As String
        Return s32ToDecString(sNumber, False)
    End Function

    Public Shared Function s32ToString(ByVal sNumber As String) As String
        Return s32ToDecString(sNumber, True)
    End Function

    ''' <summary>
    ''' Maps each symbol to its position, then emits the character whose code sits at that position
    ''' in the chosen table. This reverses DecStringTo32.
    ''' </summary>
    Private Shared Function s32ToDecString(ByVal value As String, ByVal isText As Boolean) As String
        Dim returnValue As String = Nothing
        ' Byte cannot hold the -1 that SearchIndexBySymbol returns for an unknown symbol. Such a
        ' symbol therefore raises an overflow exception here instead of being skipped.
        Dim indexValue As Byte = Nothing
        For n As Integer = 0 To value.Length - 1
            indexValue = SearchIndexBySymbol(value(n))
            If isText Then
                returnValue += Chr(indexTableForText(indexValue))
            Else
                returnValue += Chr(indexTableForNumbers(indexValue))
            End If
        Next
        Return returnValue
    End Function

    Public Shared Function DecTo32(ByVal sNumber As String) As String
        Return DecStringTo32(sNumber, False)
    End Function

    Public Shared Function StringTo32(ByVal text As String) As String
        Return DecStringTo32(text, True)
    End Function

    ''' <summary>
    ''' For each character, finds the position whose table entry equals its character code and emits
    ''' the convetionTable symbol at that position.
    ''' </summary>
    Private Shared Function DecStringTo32(ByVal value As String, ByVal isText As Boolean) As String
        Dim returnValue As String = Nothing
        ' index is not reset between characters. A character found in neither table therefore
        ' reuses the previous character's index, or 0 for the first character.
        Dim index As Byte = Nothing
        For n As Integer = 0 To value.Length - 1
            ' Both branches stop at the first match. Duplicate codes in a table would always
            ' resolve to the lower position.
            For i As Byte = 0 To indexTableForText.Length - 1
                If isText Then
                    If Asc(value(n)) <> indexTableForText(i) Then
                        Continue For
                    Else
                        index = i
                    End If
                Else
                    If Asc(value(n)) = indexTableForNumbers(i) Then
                        index = i
                    Else
                        Continue For
                    End If
                End If
                Exit For
            Next
            returnValue += convetionTable(index)
        Next
        Return returnValue
    End Function

    Public Shared Function BinTo32(ByVal binNumber As String) As String
        Dim result As String = Nothing
        Dim temp As Long = Nothing
        ' Reads the bits in 5-bit groups, each a value from 0 to 31 that selects one symbol. For
        ' example, "0000100010" gives 1 and 2, which is "NL".
        For n As Integer = 0 To binNumber.Length - 1 Step 5
            ' A final group shorter than 5 bits is dropped, so 12 bits produce only 2 symbols.
            If (n + 4 >= binNumber.Length) Then Exit For
            temp = BinToInt(binNumber.Substring(n, 5))
            result += convetionTable(temp)
        Next
        Return result
    End Function

    Public Shared Function s32ToBin(ByVal s32 As String) As String
        Dim result As String = Nothing
        Dim tempValue As String = Nothing
        For n As Integer = 0 To s32.Length - 1
            ' Each symbol becomes its position as exactly 5 binary digits. For example, "L" at
            ' position 2 becomes "00010", which is the inverse of BinTo32.
            tempValue = IntToBin(SearchIndexBySymbol(s32(n)))
            FillEmptyString(tempValue, 5)
            result += tempValue
        Next
        Return result
    End Function

    ''' <summary>
    ''' Holds the per-symbol offsets for EnCode32 and DeCode32. Entries range from -30 to 31, and
    ''' each is indexed by the product of two seeds minus 1.
    ''' </summary>
    Private Shared codeAlgorithm() As Integer = New Integer() {25, 20, -30, 15, -23, -22, 22, -7, 13, -23, 13, _
                                                29, -29, 25, -14, -16, 9, 11, 28, -10, 2, -27, -16, _
                                                -19, 3, -17, -1, -3, -23, -10, 0, 12, 24, 17, 20, -7, _
                                                5, -8, -5, 16, 10, -8, 29, -3, 19, -27, 16, 7, -30, -26, _
                                                -28, -20, 20, 15, 8, 22, 6, 21, -18, 25, 11, -5, -15, _
                                                -8, 8, -29, -25, -15, -25, 24, 10, -13, -15, -19, 12, _
                                                -21, -25, 18, -7, -1, -1, 23, -4, -28, -12, -11, 23, _
                                                -21, -21, 29, 19, 16, -21, 2, -25, -16, -24, 7, 21, 18, _
                                                30, 0, 1, -22, -5, 17, 26, 9, -28, -2, 17, 19, -3, 15, _
                                                -4, 19, 30, -18, -26, -12, -21, 27, -24, -22, -26, 26, _
                                                -23, 15, -25, -3, -28, -1, 29, 7, 1, 30, -9, -12, 8, 2, _
                                                -5, -16, -24, 12, -18, -30, -12, -4, -25, -12, -15, 25, _
                                                3, 2, 8, -28, -6, -7, -27, 1, 9, -19, 3, 6, -5, -13, 22, _
                                                22, -17, -3, -3, 12, 5, 3, 25, 27, 21, -5, 28, -26, 7, _
                                                13, 9, 19, -18, -22, 28, -3, 31, -2, 6, 30, -15, -23, _
                                                25, -17, 13, 1, -14, 26, -20, -2, -18, 10, 23, 5, -10, _
                                                -30, 8, 13, -17, 30, -3, 30, 25, 28, 3, 16, -6, -14, _
                                                -10, -6, 23, 16, 23, -1, -3, -2, 10, 11, -17, -11, -21, _
                                                -29, 26, -21, 0, 31, 28, 8, 20, 28, 20, -13, -15, 8, 2, _
                                               -14, -17, 29, 12, 28, -24, 31, 5, 17, 6, -3, 18, -6, -22, _
                                                23, -8, 28, -1, 25, 21, -4, -26, 16, -3, 3, 20, 17, -3, _
                                                -6, 6, 5, 1, -15, 28, -20, -15, 12, 31, -14, -18, -21, _
                                                -3, -21, 4, -27, -18, 4, 0, 29, 6, 23, 20, -8, 18, -24, _
                                                -18, -1, 2, -22, -22, -9, 4, -19, -20, -29, 28, 3, -3, _
                                                29, 8, 11, 29, -18, 12, 12, 30, 26, -19, -6, -10, -14, _
                                                -14, 0, 19, 14, 17, -21, -2, 21, 30, 18, -20, 23, -22, _
                                                23, 7, -15, 30, 3, -24, 11, -24, 3, -9, 27, 26, 7, 11, _
                                                -24, -22, -13, -13, -23, 19, 24, -26, -27, -6, -2, -15, _
                                                19, -25, 8, 30, 22, 0, -25, -26, 20, -26, 14, 27, 10, -13, _
                                                11, -21, 15, -21, 24, 19, -21, -1, -9, 13, 12, 0, -28, -27, _
                                                -15, 19, 3, 23, 2, -13, -12, 6, 0, 5, 1, -3, 20, 3, 22, -29, _
                                                -5, -8, 9, 22, -23, 14, -10, 26, 2, 10, -24, -10, 15, 26, -13, _
                                                -9, -3, -28, 20, -29, 3, 23, -6, -8, 31, -25, 11, -20, 9, -3, _
                                                30, 8, 9, -11, -12, -10, 22, -18, 27, 2, -1, 8, -9, 24, -19, _
                                                30, 22, 5, -13, -21, 31, 18, 14, 21, 0, 3, 29, -13, 22, -28, _
                                                -27, -20, -14, -26, 11, -1, 12, -5, 8, 28, 0, -16, -24, -13, 3, _
                                                26, 1, 2, -19, -29, -16, -24, 24, 0, -3, -19, 25, 19, 21, 16, -7, 5, _
                                                -8, 25, -1, -12, -8, -14, -18, 13, -13, -3, 28, -10, 10, 16, 12, _
                                                -3, -13, 5, -28, -3, -25, 21, 20, 28, -13, 18, 9, -1, 6, 25, _
                                                6, 24, 5, 26, 24, -18, 19, -15, 4, -15, -11, -1, 16, 19, -21, _
                                                4, 21, 12, 1, -2, 2, -15, 14, 27, -1, 3, -25, 3, -29, 5, 8, 15, _
                                                -23, -6, 22, -26, 16, 16, 24, -1, 9, -28, -29, 18, -22, 8, -25, _
                                                -30, 19, 15, 29, 28, 30, -22, -8, -10, -20, 9, -4, -9, -23, -14, _
                                                -16, 30, 8, 5, -8, -9, 28, -25, 19, -25, 20, -29, 20, 0, -16, 27, 19, _
                                                23, -2, -26, 16, -13, 8, 12, 16, 31, -29, 1, 26, -23, -11, 3, -9, -7, _
                                                19, -28, -20, 4, -14, 15, -26, 13, 27, 24, -22, 28, -11, 24, -24, -16, _
                                                21, 5, 25, -27, 2, 28, -8, 28, 20, -8, -10, -4, -20, 12, 17, -13, 11, _
                                                -3, 12, -19, 17, -15, 7, 14, -30, -28, -8, 15, 3, 20, 12, -22, -5, 11, _
                                                -13, 15, 9, -12, 22, 23, 11, -17, 15, 25, -6, 9, 3, -15, -24, 23, -14, _
                                                23, -18, 26, -1, 6, 30, -20, -28, -1, 6, 9, -5, -30, 12, -18, -29, 0, -5, _
                                                -28, 9, -7, 6, 21, 2, 3, 1, 14, -10, -7, 1, -23, 9, 11, 3, 20, 27, 0, -18, _
                                                12, 17, -1, -15, -7, -13, -28, 20, 15, -18, -19, 7, -28, 22, -26, -16, _
                                                25, -14, -7, -6, 27, -25, -14, 22, 11, 30, -1, 31, 15, -2, 24, -14, 3, -12, _
                                                14, -14, -20, -23, -17, 4, -1, 14, 18, 1, -22, 17, -2, -13, 5, -3, 9, 3, 4, _
                                                -25, -14, 7, 1, 8, 6, -6, 20, -28, -25, -14, -11, 27, -26, 15, -23, 19, -27, _
                                                18, -27, 21, 27, -17, -12, 16, 13, 26, 1, -19, -4, -13, 20, -10, 14, -3, -28, _
                                                -24, 17, 3, 2, 21, 16, -3, 9, 2, -18, -17, 12, 15, -21, 18, -7, 23, 0, 15, -20, _
                                                -27, -11, 17, 27, 11, 24, 8, 7, 19, -3, 30, -17, 8, 13, -30, -29, 2, -15, -17, _
                                                -25, -1, 6, 18, 3, 0, -17, 18, -28, 10, 25, 29, 22, 30, -13, 30, 19, -30, 8, 23, _
                                                28, -22, 21, 21, -26, -17, 31, -26, -29, -22, 16, 23, 7, -14, 10, 12, -1, 2, -17, _
                                                -4, -2, -24, 5, 29, 25, -1, -22, -16, -10, 14, -18, -29, 26, -6, -14, 29, 10, 16, _
                                                14, -10, 0, -21, 16, 25, 25, -28, -9, 5, -10, 7, 1, -13, 18, -19, -5, 22, 4, 23, 27, _
                                                6, -25, 17, 15, -11, 28, 15, 29, -17, -30, 12, -29, 14, 20, 25, 27, -11, -9, 11, -27, _
                                                23, -22, 4, 25, 15, -18, 27, -16, 14, 31, -5, -6, 19, 20, -23, -16, 15, -5, -3, 29, -20, _
                                                -25, -22, 5, 9, 5, 19, -1, 25, -14, -24, 1, 24, 19, -26, -2, 2, 23, -30, -24, -30, 0, -16, _
                                                -16, 6, -12, -16, 26, 12, 10, -18, 25, 26, 14, 25, 18, 31, 31, -15, -21, -5, -2, -9}

    Public Shared Function EnCode32(ByVal s32 As String) As String
        Return EnCode32(s32, 0)
    End Function

    ''' <summary>
    ''' Requires at least 8 symbols. A shorter string makes the Substring calls below throw, and
    ''' that exception is not caught here.
    ''' </summary>
    Public Shared Function EnCode32(ByVal s32 As String, ByVal key As Integer) As String
        If IsNothing(s32) Then Return Nothing
        If s32 = String.Empty Then Return Nothing
        Dim resultText As String = Nothing
        Dim multiple As Integer = -1
        Dim calData As Integer = 0
        ' A new Random on each call picks fresh seeds, so the same input and key give different
        ' outputs on different calls, yet every one decodes back.
        Dim random As New Random
        ' Random.Next excludes its upper bound, so both seeds fall between 1 and 31. Either seed
        ' can then be stored as a single alphabet symbol.
        Dim rgN As Integer = random.Next(1, 32)
        Dim rgW As Integer = random.Next(1, 32)
        Dim newW As Integer = rgW
        For n As Integer = 0 To s32.Length - 1
            multiple = SearchIndexBySymbol(s32(n))
            If multiple = -1 Then Return Nothing
            ' The offset moves to the next table entry for each symbol because rgW increases. With
            ' rgN = 1, rgW = 1 and key 0, symbol 10 uses entry 0, which is 25, giving 35. The loop
            ' below reduces 35 to 3.
            calData = multiple + codeAlgorithm(rgW * rgN - 1) + Math.Abs(key)
            ' The smallest possible sum is 0 - 30 + 0 = -30, so one addition of 32 always brings a
            ' negative sum into range.
            If calData < 0 Then calData += 32
            While calData > 31
                calData -= 32
            End While
            resultText += convetionTable(calData)
            rgW += 1
            ' rgW runs from its seed up to 32 and then wraps to 1. DeCode32 wraps newW the same
            ' way so that both sides pick the same entry.
            If rgW > 32 Then
                rgW = 1
            End If
        Next

        ' Inserts the rgN symbol 8 places from the end and the starting rgW symbol 5 places from
        ' the end. The output is 2 characters longer, and the two seed symbols sit at Length - 10
        ' and Length - 6, where DeCode32 reads them.
        resultText = resultText.Substring(0, resultText.Length - 8) + convetionTable(rgN) _
                     + resultText.Substring(resultText.Length - 8, 3) + convetionTable(newW) _
                     + resultText.Substring(resultText.Length - 5, 5)

        Return resultText
    End Function

    ''' <summary>
    ''' Returns the first matching position, or -1 for a character outside the alphabet. Callers
    ''' check for -1 themselves.
    ''' </summary>
    Public Shared Function SearchIndexBySymbol(ByVal ch As Char) As Integer
        For i As Byte = 0 To convetionTable.Length - 1
            If convetionTable(i) = ch Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Shared Function DeCode32(ByVal s32 As String) As String
        Return DeCode32(s32, 0)
    End Function

    Public Shared Function DeCode32(ByVal s32 As String, ByVal key As Integer) As String
        Dim resultText As String = Nothing
        Dim rgN As Integer = Nothing
        Dim newW As Integer = Nothing
        Dim calResult As Integer = Nothing
        Dim dataIndex As Integer = Nothing
        Try
            ' Both seeds must be read before any Remove, because each removal shifts the positions
            ' of the characters after it.
            rgN = SearchIndexBySymbol(s32(s32.Length - 10))
            newW = SearchIndexBySymbol(s32(s32.Length - 6))
            ' After the first removal the string is one character shorter. The second seed symbol,
            ' which started at Length - 6 of the original string, is now at Length - 6 of the
            ' shortened string, so the same expression removes it.
            s32 = s32.Remove(s32.Length - 10, 1)
            s32 = s32.Remove(s32.Length - 6, 1)

            For i As Integer = 0 To s32.Length - 1
                dataIndex = SearchIndexBySymbol(s32(i))
                ' Mirrors the encoding sum. Continuing the EnCode32 example, 3 - 25 - 0 = -22, and
                ' adding 32 gives back 10.
                calResult = dataIndex - codeAlgorithm(newW * rgN - 1) - Math.Abs(key)
                ' dataIndex is at most 31 and the entry at least -30, so the result never exceeds
                ' 61. One subtraction therefore suffices.
                If calResult > 31 Then
                    calResult -= 32
                Else
                    While calResult < 0
                        calResult += 32
                    End While
                End If
                resultText += convetionTable(calResult)
                newW += 1
                If newW > 32 Then
                    newW = 1
                End If
            Next
        Catch ex As Exception
            resultText = ""
        End Try
        Return resultText
    End Function

    Public Shared Sub FillEmptyString(ByRef text As String, ByVal length As Byte)
        ' Pads on the left with zeros. A string that is already at least length long is left
        ' unchanged.
        text = text.PadLeft(length, "0")
    End Sub

    Public Shared Function CheckSum(ByVal value As String) As String
        Dim sum As Long = 0
        Dim multiplier As Byte = 0
        Dim d As Byte = 0
        Dim m As Byte = 0
        Dim handleValue As Double = 0
        For n As Integer = 0 To value.Length - 1
            sum += Asc(value(n))
        Next
        ' The remainder of the character-code total selects one of five fixed multipliers.
        Select Case (sum Mod 5)
            Case 0
                multiplier = 227
            Case 1
                multiplier = 9
            Case 2
                multiplier = 67
            Case 3
                multiplier = 56
            Case 4
                multiplier = 24
        End Select
        sum *= multiplier

        ' The position read is (sum Mod 7) + 1, which lies between 1 and 7. A value shorter than 8
        ' characters can therefore raise an exception here, and this method does not catch it.
        d = Asc(value(sum Mod 7 + 1))
        Try
            ' Takes three square roots, which gives the eighth root of sum * 29. The next line
            ' takes the two characters before the last one of its text form.
            handleValue = Math.Sqrt(Math.Sqrt(Math.Sqrt(sum * 29)))
            m = CInt(handleValue.ToString().Substring(handleValue.ToString().Length - 3, 2))
        Catch ex As Exception
            ' Used when that text is too short or its two characters don't convert to a number.
            m = 148
        End Try

        sum = sum + multiplier + d + m

        ' The added parts are folded into a range from 1 to 31, so the result is always one or two
        ' digits.
        Return ((sum Mod 31) + 1).ToString()
    End Function

    Public Shared Function SmsComHashIsValid(ByVal hash As String) As Boolean
        ' Nothing, or any length other than 16, is rejected before the symbols are checked.
        If IsNothing(hash) OrElse hash.Length <> 16 Then Return False
        Dim value As Integer = 0
        Try
            For n As Integer = 0 To 15
                value = Converter.SearchIndexBySymbol(hash(n))
                ' Exits at the first character outside the alphabet.
                If value = -1 Then Return False
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
End Class
