' host: one short example program that does the COM client's part (the desktop application, not in the tree).
' Usage: host ProgId Method [argument ...] [/ Method [argument ...] ...]
' (an argument that reads as an integer is passed as one; "/" starts the next call on the same object)
Module Program

    Function Main(args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: host ProgId Method [argument ...] [/ Method [argument ...] ...]")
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
        Dim i As Integer = 1
        Do While i < args.Length
            Dim method As String = args(i)
            Dim callArgs As New List(Of Object)
            i += 1
            Do While i < args.Length AndAlso args(i) <> "/"
                Dim number As Integer
                callArgs.Add(If(Integer.TryParse(args(i), number), CObj(number), CObj(args(i))))
                i += 1
            Loop
            i += 1
            Dim result As Object = CallByName(comObject, method, CallType.Method, callArgs.ToArray())
            If result IsNot Nothing Then Console.WriteLine(result)
            ' Message loop while the method has left a modeless window open; it ends when the last one closes.
            If Application.OpenForms.Count > 0 Then
                AddHandler Application.Idle, AddressOf EndWhenNoWindowIsOpen
                Application.Run()
                RemoveHandler Application.Idle, AddressOf EndWhenNoWindowIsOpen
            End If
        Loop
        Return 0
    End Function

    Private Sub EndWhenNoWindowIsOpen(ByVal sender As Object, ByVal e As EventArgs)
        If Application.OpenForms.Count = 0 Then Application.ExitThread()
    End Sub

End Module
