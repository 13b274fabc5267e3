' host: one short example program that does the COM client's part (the desktop application, not in the tree).
' Usage: host ProgId Method [argument ...]   (an argument that reads as an integer is passed as one)
Module Program

    Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: host ProgId Method [argument ...]")
            Return 2
        End If
        ' Load the COM assemblies beside the host, so that CreateObject finds their classes.
        For Each dll As String In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Try
                Reflection.Assembly.LoadFrom(dll)
            Catch ex As BadImageFormatException
            End Try
        Next
        Dim comObject As Object = CreateObject(args(0))
        Dim callArgs As New List(Of Object)
        For Each arg As String In args.Skip(2)
            Dim number As Integer
            callArgs.Add(If(Integer.TryParse(arg, number), CObj(number), CObj(arg)))
        Next
        Dim result As Object = CallByName(comObject, args(1), CallType.Method, callArgs.ToArray())
        If result IsNot Nothing Then Console.WriteLine(result)
        ' Message loop while the method has left a modeless window open.
        Do While Application.OpenForms.Count > 0
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return 0
    End Function

End Module
