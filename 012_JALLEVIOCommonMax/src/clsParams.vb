' Builds a name-to-value Hashtable from "name=value" arguments, optionally seeded from an argument
' file that is read once and then deleted. AddAutoExecArg appends quoted arguments to that file.
' AnalizeArgs reads the file through ReadAutoExecParam, parses its lines with MakeArgTable, then
' overlays the passed arguments so they win on duplicate names. Each argument is unquoted only if
' it is wholly enclosed in quotes, then split at its first equals sign.
Imports System.Collections.ObjectModel
Imports System.IO


Public Class clsParams


    Public Shared Sub AddAutoExecArg(ByVal fileArgs As String, ByVal ArgString As String)

        ' Opening in append mode creates the file if it is absent, so repeated calls build up one
        ' quoted argument per line.
        Using swAppend As New StreamWriter(fileArgs, True)

            swAppend.WriteLine(QuoteArgs(ArgString, True))
        End Using

    End Sub

    Private Shared Function GetArgName(ByVal paramstring As String) As String

        Dim name_Renamed As String
        Dim EqualsAt As Integer

        ' Only the first "=" splits, so "a=b=c" gives name "a"; with no "=", the whole string is
        ' the name.
        EqualsAt = paramstring.IndexOf("="c)
        If EqualsAt = -1 Then
            name_Renamed = paramstring
        Else
            name_Renamed = paramstring.Substring(0, EqualsAt)
        End If

        GetArgName = name_Renamed

    End Function

    Private Shared Function GetArgValue(ByVal Argument As String) As String

        Dim value_Renamed As String
        Dim EqualsAt As Integer

        EqualsAt = Argument.IndexOf("="c)
        ' A missing or trailing "=" gives an empty value, e.g. "mode=" yields "".
        If EqualsAt = -1 OrElse EqualsAt = Argument.Length - 1 Then
            value_Renamed = ""
        Else
            value_Renamed = Argument.Substring(EqualsAt + 1, _
            Argument.Length - (EqualsAt + 1))
        End If

        GetArgValue = value_Renamed

    End Function
    Private Shared Function QuoteArgs(ByVal ArgString As String, _
    ByVal AddQuotes As Boolean) As String

        ' An empty ArgString counts as unquoted. Only a string enclosed at both ends counts as quoted, and
        ' quotes inside it are left alone.
        If ArgString.Length > 0 AndAlso ArgString.Chars(0) = """" AndAlso _
        ArgString.Chars(ArgString.Length - 1) = """" Then
            If AddQuotes Then
                Return ArgString
            Else
                Return ArgString.Substring(1, ArgString.Length - 2)
            End If
        Else
            If AddQuotes Then
                Return """" & ArgString & """"
            Else
                Return ArgString
            End If
        End If

    End Function

    Private Shared Function MakeArgTable( _
    ByVal ArgArray As String(), ByVal ArgTable As Hashtable) As Hashtable

        Dim paramstring As String
        Dim name_Renamed As String
        Dim value_Renamed As String
        Dim ArgCount As Integer
        Dim i As Integer

        If IsNothing(ArgTable) Then
            ArgTable = New Hashtable
        End If

        ArgCount = ArgArray.Length
        For i = 0 To ArgCount - 1
            ' QuoteArgs unquotes only if the entire parameter is
            ' enclosed in quotes. This allows us to still have
            ' quotes within values.
            paramstring = QuoteArgs(ArgArray(i), False)
            name_Renamed = GetArgName(paramstring)
            value_Renamed = GetArgValue(paramstring)
            ' On a duplicate name the later value replaces the earlier one, so the last occurrence
            ' wins; keys are compared as the Hashtable's default string equality does, which is
            ' case-sensitive.
            If ArgTable.ContainsKey(name_Renamed) Then
                ArgTable(name_Renamed) = value_Renamed
            Else
                ArgTable.Add(name_Renamed, value_Renamed)
            End If
        Next

        Return ArgTable

    End Function

    Public Shared Function AnalizeArgs(ByVal Args() As String, ByVal fileArgs As String) As Hashtable
        Dim AutoExecArgs() As String
        Dim ArgTable As Hashtable

        ' File arguments are loaded first so that the Args passed in, applied afterwards, override
        ' them.
        If File.Exists(fileArgs) Then
            AutoExecArgs = ReadAutoExecParam(fileArgs)
            ArgTable = MakeArgTable(AutoExecArgs, Nothing)
        Else
            Return AnalizeArgs(Args)
        End If

        AnalizeArgs = MakeArgTable(Args, ArgTable)

    End Function
    Public Shared Function AnalizeArgs(ByVal Args() As String) As Hashtable
        Dim ArgTable As Hashtable

        ArgTable = New Hashtable
        AnalizeArgs = MakeArgTable(Args, ArgTable)

    End Function

    Public Shared Function AnalizeArgs(ByVal value As ReadOnlyCollection(Of String)) As Hashtable
        Dim ArgArray() As String
        Dim i As Integer

        Dim loopTo As Integer = value.Count - 1
        ' An empty collection returns Nothing rather than an empty table, so callers must check
        ' for it.
        If loopTo = -1 Then
            Return Nothing
        End If
        ArgArray = New String(loopTo) {}
        For i = 0 To loopTo
            Dim item As String = value(i)
            ArgArray(i) = item
        Next

        Return AnalizeArgs(ArgArray)
    End Function

    Private Shared Function ReadAutoExecParam(ByVal fileArgs As String) As String()
        Dim Params() As String = New String() {}
        Dim j As Integer
        Dim sr As StreamReader

        j = 0
        sr = New StreamReader(fileArgs)
        ' Every line is kept, blank ones too; a blank line becomes an entry with an empty name and
        ' value.
        Do While sr.Peek >= 0
            ReDim Preserve Params(j)
            Params(j) = sr.ReadLine()
            j += 1
        Loop
        sr.Close()
        ' Deleting after reading means the file's arguments feed only one AnalizeArgs call.
        File.Delete(fileArgs)

        Return Params

    End Function

End Class
