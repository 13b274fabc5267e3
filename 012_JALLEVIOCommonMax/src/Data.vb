' Shared helper routines for a data layer, kept without state between calls. They turn values read
' from a database, where Nothing and DBNull.Value both mean null, into typed values with defaults.
' They split and rebuild address-and-port strings, and convert integer collections to and from
' comma-separated or range text. They also query and edit DataTables by column and filter,
' classify .NET and SqlDbType types, and format objects as text. Most routines stand alone, but
' several lean on each other: IsNotNull guards every DBResultTo* conversion, IpIntIsValid checks
' ports for both SplitIP overloads' callers and GatherIP, and ObjectToString picks its path
' through TypeIsNumeric and TypesEqual.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

''' <summary>
''' Every member is Shared, so callers reach them as Data.Member without creating an instance.
''' </summary>
Public Class Data
    ''' <summary>
    ''' Determines if the object 'obj' is not a null value
    ''' (neither actually null nor DBNull.Value)
    ''' </summary>
    ''' <param name="obj">The object that will be examined</param>
    ''' <returns>True if 'obj' does not represent a null value</returns>
    Public Shared Function IsNotNull(ByVal obj As Object) As Boolean
        ' Both tests are needed: ADO.NET returns DBNull.Value for an SQL NULL, while a missing
        ' value arrives as Nothing.
        If obj Is Nothing OrElse obj Is DBNull.Value Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Null or DBNull gives 0; any other value goes through CInt, so a numeric string such as "12"
    ''' converts, while a non-numeric string throws InvalidCastException rather than falling back to
    ''' 0.
    ''' </summary>
    Public Shared Function DBResultToInt(ByVal Value As Object) As Integer
        If IsNotNull(Value) Then
            ' CInt rounds a fractional value half to even, so 2.5 becomes 2 and 3.5 becomes 4.
            Return CInt(Value)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Same conversion as the one-argument overload, but null input yields the caller's default
    ''' instead of 0; the default applies only to null, never to a value that fails to convert.
    ''' </summary>
    Public Shared Function DBResultToInt(ByVal Value As Object, _
                                         ByVal iDefault As Integer) As Integer
        If IsNotNull(Value) Then
            Return CInt(Value)
        Else
            Return iDefault
        End If
    End Function
    Public Shared Function DBResultToShort(ByVal Value As Object) As Short
        If IsNotNull(Value) Then
            Return CShort(Value)
        Else
            Return 0
        End If
    End Function
    Public Shared Function DBResultToShort(ByVal Value As Object, _
                                           ByVal nDefault As Short) As Short
        If IsNotNull(Value) Then
            Return CShort(Value)
        Else
            Return nDefault
        End If
    End Function
    Public Shared Function DBResultToDec(ByVal Value As Object) As Decimal
        If IsNotNull(Value) Then
            Return CDec(Value)
        Else
            Return 0
        End If
    End Function
    Public Shared Function DBResultToDec(ByVal Value As Object, _
                                         ByVal nDefault As Decimal) As Decimal
        If IsNotNull(Value) Then
            Return CDec(Value)
        Else
            Return nDefault
        End If
    End Function
    Public Shared Function DBResultToDouble(ByVal Value As Object) As Double
        If IsNotNull(Value) Then
            Return CDbl(Value)
        Else
            Return 0
        End If
    End Function
    Public Shared Function DBResultToDouble(ByVal Value As Object, _
                                            ByVal nDefault As Double) As Double
        If IsNotNull(Value) Then
            Return CDbl(Value)
        Else
            Return nDefault
        End If
    End Function
    Public Shared Function DBResultToString(ByVal Value As Object) As String
        If IsNotNull(Value) Then
            Return CStr(Value)
        Else
            Return ""
        End If
    End Function
    Public Shared Function DBResultToString(ByVal Value As Object, _
                                            ByVal sDefault As String) As String
        If IsNotNull(Value) Then
            Return CStr(Value)
        Else
            Return sDefault
        End If
    End Function
    ''' <summary>
    ''' Unlike the other DBResultTo* functions, this one never throws on odd input: anything it
    ''' cannot read as a boolean becomes False.
    ''' </summary>
    Public Shared Function DBResultToBoolean(ByVal Value As Object) As Boolean
        If Not IsNotNull(Value) Then
            Return False
        End If

        ' CStr of a Boolean gives "True" or "False", so bit columns read as Boolean are matched by
        ' the lower-cased text below.
        Dim sValue As String = CStr(Value)
        Select Case sValue.ToLower
            Case "true"
                Return True
            Case "false"
                Return False
        End Select

        ' Must be of form of 1 (for true) or 0 (for false)
        Dim iVal As Integer
        ' Numeric text falls through to here: "1" or "-3" gives True, "0" gives False, and text
        ' such as "yes" fails TryParse and gives False.
        If Integer.TryParse(sValue, iVal) = False Then
            Return False
        Else
            Return (iVal <> 0)
        End If
    End Function
    ''' <summary>
    ''' Null input returns DefaultValue; other values go through CDate, which also accepts date
    ''' strings and throws on text it cannot parse.
    ''' </summary>
    Public Shared Function DBResultToDateTime(ByVal Value As Object, _
                                              ByVal DefaultValue As Date) As Date
        If IsNotNull(Value) Then
            Return CDate(Value)
        Else
            Return CDate(DefaultValue)
        End If
    End Function
    Public Shared Function DBResultToByte(ByVal Value As Object) As Byte
        If IsNotNull(Value) Then
            Return CByte(Value)
        Else
            Return 0
        End If
    End Function
    Public Shared Function DBResultToByte(ByVal Value As Object, _
                                          ByVal iDefault As Byte) As Byte
        If IsNotNull(Value) Then
            Return CByte(Value)
        Else
            Return iDefault
        End If
    End Function
    Public Shared Function DBResultToLong(ByVal Value As Object) As Long
        If IsNotNull(Value) Then
            Return CLng(Value)
        Else
            Return 0
        End If
    End Function
    Public Shared Function DBResultToSingle(ByVal Value As Object) As Single
        If IsNotNull(Value) Then
            Return CSng(Value)
        Else
            Return 0.0F
        End If
    End Function
    Public shared Function StrToInt(Byval Str As String) As Integer
        ' An empty string gives 0; other text goes to CInt, which throws InvalidCastException on
        ' text that is not a number.
        If Str.Length = 0 Then
            Return 0
        End if
        Return Cint(Str)
    End Function


    Public Shared Function SplitIP(ByVal IPString As String, _
                                   ByRef IP1 As String, _
                                   ByRef IP2 As String, _
                                   ByRef IP3 As String, _
                                   ByRef IP4 As String, _
                                   ByRef Port As String) As Boolean
        Dim ipSplit As Char = "."c
        Dim portSplit As Char = ":"c

        If IPString.Length = 0 Then
            Return False
        End If

        Dim VectorOfIPs() As String = IPString.Split(ipSplit)

        ' Exactly four dot-separated pieces are required, so a host name or an address with a
        ' missing octet returns False here.
        If VectorOfIPs.Length <> 4 Then
            Return False
        End If

        ' The outputs are assigned before the numeric checks, so on a False result the caller may
        ' still see partly filled values.
        IP1 = VectorOfIPs(0)
        IP2 = VectorOfIPs(1)
        IP3 = VectorOfIPs(2)
        IP4 = VectorOfIPs(3)

        If IP4.Contains(CStr(portSplit)) Then
            Dim FourthIPAndPort() As String = IP4.Split(portSplit)
            If FourthIPAndPort.Length = 2 Then
                IP4 = FourthIPAndPort(0)
                Port = FourthIPAndPort(1)
            Else
                Return False
            End If
        Else
            Port = "" ' A validity check will be done later
        End If

        Dim Val As Integer = 0
        If Integer.TryParse(IP1, Val) = False Then
            Return False
        End If
        If Integer.TryParse(IP2, Val) = False Then
            Return False
        End If
        If Integer.TryParse(IP3, Val) = False Then
            Return False
        End If
        If Integer.TryParse(IP4, Val) = False Then
            Return False
        End If
        ' An empty port means none was given and is accepted; only a present port must parse.
        If Port.Length > 0 Then
            If Integer.TryParse(Port, Val) = False Then
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Splits "address:port" into its address and a numeric port. With no colon the whole string is
    ''' the address and iDefaultPort is used, so "db" with default 1433 gives ("db", 1433) and
    ''' "db:80" gives ("db", 80). On any error both outputs are cleared through SetIPDataToNull.
    ''' </summary>
    Public Shared Sub SplitIP(ByVal sIP As String, _
                              ByRef sAddress As String, _
                              ByRef iPort As Integer, _
                              ByVal iDefaultPort As Integer)
        Dim port As Integer
        Dim sep As String = ":"

        If Not sIP.Contains(sep) Then
            sAddress = sIP
            iPort = iDefaultPort
            Return
        End If

        Dim ips() As String = sIP.Split(":"c)

        ' More than one colon, for example an IPv6-style string, is rejected here.
        If ips.Length > 2 Then
            ' Too many colons
            SetIPDataToNull(sAddress, iPort)
            Return
        End If

        Dim portStr As String = ips(1)

        If Integer.TryParse(portStr, port) = False Then
            ' We can't parse the port, so set the output values to empty strings
            SetIPDataToNull(sAddress, iPort)
            Return
        end if

        ' Port 0 parses but fails IpIntIsValid, so "host:0" also clears the outputs.
        if IpIntIsValid(port) = False then
            ' The parsed port is invalid (outside 1-65535)
            SetIPDataToNull(sAddress, iPort)
            Return
        End If

        ' Now we can safely shove values in.
        sAddress = ips(0)
        iPort = port
    End Sub
    ''' <summary>
    ''' Clears both outputs together so a rejected address never pairs with a stale port.
    ''' </summary>
    Private Shared Sub SetIPDataToNull(ByRef sIp As String, _
                                       ByRef iPort As Integer)
        sIp = String.Empty
        iPort = 0
    End Sub
    ''' <summary>
    ''' Validates four octet strings and an optional port, then joins them into Result. Result is
    ''' written only when every check passes, so on False the caller's variable is unchanged.
    ''' </summary>
    Public Shared Function GatherIP(ByVal IP1 As String, _
                                    ByVal IP2 As String, _
                                    ByVal IP3 As String, _
                                    ByVal IP4 As String, _
                                    ByVal Port As String, _
                                    ByRef Result As String) As Boolean

        Dim MaxIPVal As Integer = 255
        Dim Val As Integer = 0

        ' Each octet must parse and lie in 0..255; TryParse accepts surrounding whitespace and
        ' leading zeros, and Result keeps the original text, so "010" stays "010".
        If Integer.TryParse(IP1, Val) = False OrElse Val < 0 OrElse Val > MaxIPVal Then
            Return False
        End If
        If Integer.TryParse(IP2, Val) = False OrElse Val < 0 OrElse Val > MaxIPVal Then
            Return False
        End If
        If Integer.TryParse(IP3, Val) = False OrElse Val < 0 OrElse Val > MaxIPVal Then
            Return False
        End If
        If Integer.TryParse(IP4, Val) = False OrElse Val < 0 OrElse Val > MaxIPVal Then
            Return False
        End If
        ' An empty Port is allowed and leaves the ":port" suffix off; a present one must lie in
        ' 1..65535.
        If Port.Length > 0 Then
            If Integer.TryParse(Port, Val) = False _
                OrElse IpIntIsValid(Val) = False Then
                Return False
            End If
        End If

        Result = IP1 & "." & IP2 & "." & IP3 & "." & IP4
        If Port.Length > 0 Then
            Result = Result & ":" & Port
        End If

        Return True
    End Function
    ''' <summary>
    ''' Joins with ", " (comma and space), unlike CollectionToCommaSepString and
    ''' GetCommaSeparatedIdString, which use a bare comma; an empty input gives "".
    ''' </summary>
    Public Shared Function IntCollectionToCommaSepString(ByVal Ints As IEnumerable(Of Integer)) _
    As String
        Dim ResultBuilder As New Text.StringBuilder
        Const Separator As String = ", "
        For Each Int As Integer In Ints
            ' Checking the builder length puts separators only between items, never before the
            ' first.
            If ResultBuilder.Length > 0 Then
                ResultBuilder.Append(Separator)
            End If
            ResultBuilder.Append(CStr(Int))
        Next
        Return ResultBuilder.ToString
    End Function
    ''' <summary>
    ''' Keeps the first occurrence of each value in input order: {3, 1, 3, 2} gives {3, 1, 2}.
    ''' List.Contains scans the list, so cost grows with the square of the input size.
    ''' </summary>
    Public Shared Function IntCollectionToUniqueList(ByVal Ints As IEnumerable(Of Integer)) _
    As List(Of Integer)
        Dim Result As New List(Of Integer)
        For Each Int As Integer In Ints
            If Result.Contains(Int) = False Then
                Result.Add(Int)
            End If
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Splits on commas and keeps only pieces that parse: "1, x,3" gives {1, 3}, and an empty
    ''' string gives an empty list.
    ''' </summary>
    Public Shared Function CommaSepStringToIntArray(ByVal InputString As String) As List(Of Integer)
        Dim r As New List(Of Integer)
        Dim ss As String() = InputString.Split(CChar(","))
        Dim i As Integer
        For Each s As String In ss
            If Integer.TryParse(s.Trim(), i) Then
                r.Add(i)
            End If
        Next
        Return r
    End Function
    ''' <summary>
    ''' Expands "a-b" into every integer from a to b inclusive, in either direction: "3-5" gives {3,
    ''' 4, 5} and "5-3" gives {5, 4, 3}. Malformed input returns Nothing rather than an empty list,
    ''' so callers must test for Nothing.
    ''' </summary>
    Public Shared Function IntervalStringToIntList(ByVal InputString As String) As List(Of Integer)
        Dim ChrToSeparateOn As Char = "-"c
        Dim Incr As Integer
        If InputString.Contains(CStr(ChrToSeparateOn)) = False Then
            Return Nothing
        End If
        Dim ss() As String = InputString.Split(ChrToSeparateOn)
        ' A minus sign also splits the text, so "-2-3" yields three pieces and returns Nothing.
        If ss.Length <> 2 Then
            Return Nothing
        End If
        Dim left, right As Integer
        If Integer.TryParse(ss(0), left) = False _
        OrElse Integer.TryParse(ss(1), right) = False Then
            Return Nothing
        End If
        ' A descending step is needed because For with Step 1 would run zero times when left >
        ' right; equal bounds give a single item.
        If left <= right Then
            Incr = 1
        Else
            Incr = -1
        End If

        Dim Result As New List(Of Integer)
        For i As Integer = left To right Step Incr
            Result.Add(i)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Returns 0 instead of raising DivideByZeroException when divider is zero, so 10 / 0 gives 0.
    ''' </summary>
    Public Shared Function DivideByZero(ByVal dividend As Decimal, ByVal divider As Decimal) As Decimal
        If divider = 0 Then
            Return 0
        Else
            Return (dividend / divider)
        End If
    End Function
    ''' <summary>
    ''' Collects ColName values from rows matching Filter, which uses DataTable.Select expression
    ''' syntax. A missing table, a missing column or a column whose type is not exactly Integer all
    ''' return an empty list, never Nothing.
    ''' </summary>
    Public Shared Function GetIdList(ByVal dt As DataTable, _
                                     ByVal ColName As String, _
                                     ByVal Filter As String) _
                                     As List(Of Integer)
        Dim result As New List(Of Integer)
        If dt Is Nothing Then
            Return result
        End If
        If dt.Columns.Contains(ColName) = False Then
            Return result
        End If
        ' The exact type test means an Int64 or Int16 column also yields an empty list.
        If dt.Columns(ColName).DataType.Equals(GetType(Integer)) = False Then
            Return result
        End If
        Dim rows() As DataRow
        rows = dt.Select(Filter)
        If rows.Length = 0 Then
            Return result
        End If
        Dim ID As Integer
        For Each row As DataRow In rows
            ' A DBNull cell in a matching row is added as 0 through DBResultToInt.
            ID = DBResultToInt(row(ColName))
            result.Add(ID)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Builds a comma-joined list of IDs in DefaultView order, so any filter already on the view
    ''' limits the rows.
    ''' </summary>
    Public Shared Function GetCommaSeparatedIdString(ByVal dt As DataTable, ByVal IDColName As String, ByVal Sort As Boolean) As String
        If Sort Then
            ' Sort is set only when the view has none, and the assignment stays on the table's
            ' DefaultView after this call returns.
            If dt.DefaultView.Sort.Length = 0 Then
                dt.DefaultView.Sort = IDColName
            End If
        End If
        Dim sb As New Text.StringBuilder
        ' IndexOf returns -1 for an unknown column; the lookup then throws inside the Try and the
        ' result is an empty string.
        Dim idColumn As Integer = dt.Columns.IndexOf(IDColName)
        Dim obj As Object
        Dim id As Integer
        Dim s As String
        ' Any exception while reading, including a value CInt cannot convert, discards the partial
        ' list and yields String.Empty.
        Try
            For i As Integer = 0 To dt.DefaultView.Count - 1
                obj = dt.DefaultView(i)(idColumn)
                id = DBResultToInt(obj)
                If sb.Length > 0 Then
                    sb.Append(",")
                End If
                sb.Append(CStr(id))
            Next
            s = sb.ToString
        Catch ex As Exception
            s = String.Empty
        End Try
        Return s
    End Function
    ''' <summary>
    ''' Exact type match against the built-in numeric types; Nullable(Of Integer), enums and Boolean
    ''' all return False.
    ''' </summary>
    Public Shared Function TypeIsNumeric(ByVal TypeToCheck As Type) As Boolean
        If TypeToCheck.Equals(GetType(Byte)) _
        OrElse TypeToCheck.Equals(GetType(SByte)) _
        OrElse TypeToCheck.Equals(GetType(Int16)) _
        OrElse TypeToCheck.Equals(GetType(UInt16)) _
        OrElse TypeToCheck.Equals(GetType(Int32)) _
        OrElse TypeToCheck.Equals(GetType(UInt32)) _
        OrElse TypeToCheck.Equals(GetType(Int64)) _
        OrElse TypeToCheck.Equals(GetType(UInt64)) _
        OrElse TypeToCheck.Equals(GetType(Single)) _
        OrElse TypeToCheck.Equals(GetType(Double)) _
        OrElse TypeToCheck.Equals(GetType(Decimal)) Then

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Bit and SmallMoney are not in this list and return False.
    ''' </summary>
    Public Shared Function SqlTypeIsNumeric(ByVal TypeToCheck As SqlDbType) As Boolean
        Select Case TypeToCheck
            Case SqlDbType.BigInt, _
                 SqlDbType.Decimal, _
                 SqlDbType.Float, _
                 SqlDbType.Int, _
                 SqlDbType.Money, _
                 SqlDbType.Real, _
                 SqlDbType.SmallInt, _
                 SqlDbType.TinyInt
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Only these character types return True; Xml, UniqueIdentifier and binary types return False.
    ''' </summary>
    Public Shared Function SqlTypeIsString(ByVal TypeToCheck As SqlDbType) As Boolean
        Select Case TypeToCheck
            Case SqlDbType.Char, _
                 SqlDbType.NChar, _
                 SqlDbType.NVarChar, _
                 SqlDbType.NText, _
                 SqlDbType.Text, _
                 SqlDbType.VarChar
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' SmallDateTime, DateTimeOffset and Time return False.
    ''' </summary>
    Public Shared Function SqlTypeIsDate(ByVal TypeToCheck As SqlDbType) As Boolean
        Return (TypeToCheck = SqlDbType.Date _
                OrElse TypeToCheck = SqlDbType.DateTime _
                OrElse TypeToCheck = SqlDbType.DateTime2)
    End Function
    ''' <summary>
    ''' Nothing and a table with zero rows are both treated as empty; rows merely marked Deleted
    ''' still count.
    ''' </summary>
    Public Shared Function IsTableEmpty(ByVal dtTable As DataTable) As Boolean
        If dtTable Is Nothing OrElse dtTable.Rows.Count = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A thread that was never created, or that has finished, reports False.
    ''' </summary>
    Public Shared Function IsThreadRunning(ByVal Thrd As Threading.Thread) As Boolean
        If Thrd Is Nothing OrElse Thrd.IsAlive = False Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Builds 'A' through 'Z' by adding 0..25 to code 65.
    ''' </summary>
    Public Shared Function GetAsciiCharArray() As Char()
        Dim count As Integer = 26
        Dim Result(count - 1) As Char
        Dim cBIndex As Integer = 65 ' "A"
        Dim iTemp As Integer
        For iIncr As Integer = 0 To count - 1
            iTemp = iIncr + cBIndex
            Result(iIncr) = Convert.ToChar(iTemp)
        Next
        Return Result
    End Function
    Public Shared Function FillIntArray(ByVal i1 As Integer, _
                                        ByVal i2 As Integer) As Integer()
        ' Pre: None.
        ' Post: Returns an array from the smaller integer to the larger.
        ' For example:
        ' FillIntArray(1, 10) should return (1, 2, 3, 4, ... 9, 10)
        ' FillIntArray(250, 10) should return (10, 11, 12, 13... 249, 250)

        Dim Lo As Integer
        Dim Hi As Integer
        If i1 <= i2 Then
            Lo = i1
            Hi = i2
        Else
            Lo = i2
            Hi = i1
        End If

        ' For (250, 10) Lo is 10 and Hi is 250, so count is 240 and the array holds 241 items;
        ' equal inputs give a single-item array.
        Dim count As Integer = Hi - Lo
        Dim Result(count) As Integer
        For iIncr As Integer = 0 To count
            Result(iIncr) = Lo + iIncr
        Next iIncr

        Return Result
    End Function
    ''' <summary>
    ''' Wraps a column name in square brackets, as SQL Server quotes identifiers.
    ''' </summary>
    Public Shared Function SqBr(ByVal sColName As String) As String
        Return "[" & sColName & "]"
    End Function
    ''' <summary>
    ''' Accepts 1..65535, the range of a non-zero TCP or UDP port.
    ''' </summary>
    Public Shared Function IpIntIsValid(ByVal iPort As Integer) As Boolean
        Return (0 < iPort AndAlso iPort < 65536)
    End Function
    ''' <summary>
    ''' Asks DataTable.Compute to count rows where ColName equals Value; Count over no matching rows
    ''' gives 0, so the result is False.
    ''' </summary>
    Public Shared Function DatatableContainsInt(ByVal dtSrc As DataTable, _
                                                ByVal ColName As String, _
                                                ByVal Value As Integer) _
                                                As Boolean
        ' ColName is placed into the expression unbracketed, so it must be a name the expression
        ' syntax reads as a column, for example "Id" giving "Count(Id)" and "Id = 5".
        Dim sCompute As String = "Count(" & ColName & ")"
        Dim sFilter As String = ColName & " = " & Value
        Dim objResult As Object = dtSrc.Compute(sCompute, sFilter)
        Dim iContains As Integer = Data.DBResultToInt(objResult)
        Return (iContains > 0)
    End Function
    ''' <summary>
    ''' True for 0 through Count - 1; an empty collection makes every index out of bounds.
    ''' </summary>
    Public Shared Function InBounds(ByVal Index As Integer, _
                                    ByVal Collection As ICollection) As Boolean
        Return Not (Index < 0 OrElse Index >= Collection.Count)
    End Function
    ''' <summary>
    ''' Exact runtime type comparison, so an instance of a derived class does not equal its base
    ''' type.
    ''' </summary>
    Public Shared Function TypesEqual(ByVal Obj As Object, _
                                      ByVal ObjType As Type) As Boolean
        Return (Obj.GetType.Equals(ObjType))
    End Function
    ''' <summary>
    ''' Converts through Dates.DateToSqlString and, when asked, wraps the result in single quotes
    ''' for use as an SQL literal.
    ''' </summary>
    Friend Shared Function ObjDateToString(ByVal ObjDate As Object, _
                                           ByVal bUseQuotes As Boolean) As String
        Dim sDate As String = Dates.DateToSqlString(CDate(ObjDate))
        If bUseQuotes Then
            sDate = String.Format("'{0}'", sDate)
        End If
        Return sDate
    End Function
    ''' <summary>
    ''' Wraps the text in single quotes when asked; quotes inside the text are passed through
    ''' unchanged.
    ''' </summary>
    Friend Shared Function ObjStringToString(ByVal ObjString As Object, _
                                             ByVal bUseQuotes As Boolean) As String
        Dim sResult As String = ObjString.ToString
        If bUseQuotes Then
            sResult = String.Format("'{0}'", sResult)
        End If
        Return sResult
    End Function
    ''' <summary>
    ''' Chooses a format by runtime type: numbers use ToString and are never quoted, strings and
    ''' dates are quoted only when bQuotesNeeded, and any other type uses ToString. For example 5
    ''' gives "5" and "abc" with quotes gives "'abc'".
    ''' </summary>
    Public Shared Function ObjectToString(ByVal ObjValue As Object, _
                                          ByVal bQuotesNeeded As Boolean) As String
        Dim sResult As String = String.Empty
        ' ObjValue.GetType is called at once, so a Nothing value throws NullReferenceException
        ' here.
        If TypeIsNumeric(ObjValue.GetType) Then
            sResult = ObjValue.ToString
        Else
            If TypesEqual(ObjValue, GetType(String)) Then
                sResult = ObjStringToString(ObjValue, bQuotesNeeded)
            Else
                If TypesEqual(ObjValue, GetType(Date)) Then
                    sResult = ObjDateToString(ObjValue, bQuotesNeeded)
                Else
                    sResult = ObjValue.ToString
                End If
            End If
        End If
        Return sResult
    End Function
    ''' <summary>
    ''' Items are formatted without quotes and joined with the caller's separator; an empty
    ''' collection gives "".
    ''' </summary>
    Public Shared Function ObjCollectionToString(ByVal Values As IEnumerable, _
                                                 ByVal Separator As String) As String
        Dim Result As New Text.StringBuilder
        Dim value As Object
        For Each value In Values
            If Result.Length > 0 Then
                Result.Append(Separator)
            End If
            Result.Append(ObjectToString(value, False))
        Next
        Return Result.ToString
    End Function
    ''' <summary>
    ''' Compares element by element through IEquatable, stopping at the first difference; two empty
    ''' arrays are equal, and different lengths are unequal.
    ''' </summary>
    Public Shared Function ArraysEqual(Of T As {IEquatable(Of T), Structure})( _
                                ByVal Value1() As T, _
                                ByVal Value2() As T) As Boolean
        If Value1.Length <> Value2.Length Then
            Return False
        End If

        Dim i As Integer
        For i = 0 To Value1.Length - 1
            If Value1(i).Equals(Value2(i)) = False Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Maps True to 1 and False to 0, the values of an SQL bit column.
    ''' </summary>
    Public Shared Function BoolToNumber(ByVal Value As Boolean) As Byte
        If Value Then
            Return CByte(1)
        Else
            Return CByte(0)
        End If
    End Function
    ''' <summary>
    ''' True only when both objects have exactly the same runtime type; Nothing for either argument
    ''' throws.
    ''' </summary>
    Public Shared Function ObjectTypesAreEqual(ByVal Object1 As Object, _
                                               ByVal Object2 As Object) As Boolean
        Return (Object1.GetType.Equals(Object2.GetType))
    End Function
    ''' <summary>
    ''' Joins item ToString results with a bare comma, so {1, 2, 3} gives "1,2,3".
    ''' </summary>
    Public Shared Function CollectionToCommaSepString(Of T)(ByVal Collection As IEnumerable(Of T)) As String
        Dim Result As New System.Text.StringBuilder
        Dim Item As T
        Dim Separator As String = ","
        For Each Item In Collection
            If Result.Length > 0 Then
                Result.Append(",")
            End If
            Result.Append(Item.ToString)
        Next
        Return Result.ToString
    End Function
    ''' <summary>
    ''' Rows are gathered by Select first and then deleted, so removing them does not disturb the
    ''' loop. Rows added since the last AcceptChanges are removed at once, and others stay as
    ''' Deleted until changes are accepted.
    ''' </summary>
    Public Shared Sub DeleteRows(ByVal Filter As String, ByVal dt As DataTable)
        Dim rows As DataRow() = dt.Select(Filter)
        If rows.Length = 0 Then
            Return
        End If
        For i As Integer = 0 To rows.Length - 1
            rows(i).Delete()
        Next
    End Sub
    ''' <summary>
    ''' True when x1 or x2 lies within y1..y2, or y1 lies within x1..x2, bounds included. When
    ''' y1 &gt; y2 only y1 lying within x1..x2 can give True.
    ''' </summary>
    Public Shared Function Intersects(Of T As IComparable)( _
                            ByVal x1 As T, _
                            ByVal x2 As T, _
                            ByVal y1 As T, _
                            ByVal y2 As T) As Boolean
        ' Example: x = 1..3 and y = 2..5 gives True because x2 = 3 lies in 2..5; x = 1..2 and y =
        ' 3..4 gives False on all three tests.
        Dim x1IntersectsY As Boolean = (y1.CompareTo(x1) <= 0 AndAlso x1.CompareTo(y2) <= 0)
        Dim x2IntersectsY As Boolean = (y1.CompareTo(x2) <= 0 AndAlso x2.CompareTo(y2) <= 0)
        Dim y1IntersectsX As Boolean = (x1.CompareTo(y1) <= 0 AndAlso y1.CompareTo(x2) <= 0)
        Return (x1IntersectsY OrElse x2IntersectsY OrElse y1IntersectsX)
    End Function
    ''' <summary>
    ''' Scans every declared value of the enum's type, widened to Long, and returns the smallest and
    ''' largest through the ByRef outputs.
    ''' </summary>
    Public Shared Sub GetMinMaxOfByteEnum(ByVal Collection As [Enum], _
                                          ByRef Min As Long, _
                                          ByRef Max As Long)
        ' The start values are the opposite extremes so that the first enum value replaces both;
        ' an enum with no members would leave Min at Long.MaxValue and Max at Long.MinValue.
        Dim tempMax As Long = Long.MinValue
        Dim tempMin As Long = Long.MaxValue

        Dim value As Long
        For Each value In [Enum].GetValues(Collection.GetType)
            tempMax = Math.Max(tempMax, value)
            tempMin = Math.Min(tempMin, value)
        Next

        Min = tempMin
        Max = tempMax
    End Sub
    ''' <summary>
    ''' Linear scan over the declared values only, so for a flags enum a combined value such as 3 is
    ''' True only if 3 is itself declared.
    ''' </summary>
    Public Shared Function NumberBelongsToEnum(ByVal Enumeration As [Enum], _
                                               ByVal Value As Long) As Boolean
        Dim EnumValue As Long
        For Each EnumValue In [Enum].GetValues(Enumeration.GetType)
            If Value = EnumValue Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
