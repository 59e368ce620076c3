' The start of the host stand-in: it does the host's part on the step folder given first. It calls
' initSet and loadObject; then, with no more arguments, run, and prints the output table files;
' with more, it hands them to callDotNetDLLMethod (or to operation, after "operation") and prints
' what came back.
Public Module Program
    Public Sub Main(ByVal args As String())
        Console.OutputEncoding = New System.Text.UTF8Encoding(False)
        Dim host As New VmsHost(args(0))
        Dim plugin As New ODBCSql.ODBCSql()
        plugin.initSet(host)
        Console.WriteLine("loadObject: " + plugin.loadObject(host).ToString())
        Dim rest As Object() = args.Skip(1).ToArray()
        If rest.Length = 0 Then
            plugin.run()
            Console.WriteLine("runisOk: " + host.runisOk.ToString())
            For i As Integer = 0 To host.m_outputNames.Length - 1
                Dim path As String = host.getOutputVdtFile(i)
                Console.WriteLine("== " + path)
                If System.IO.File.Exists(path) Then
                    Console.Write(System.IO.File.ReadAllText(path, System.Text.Encoding.GetEncoding(932)))
                End If
            Next
        ElseIf rest(0).Equals("operation") Then
            Dim operationArgs As Object() = rest.Skip(1).ToArray()
            Show(plugin.operation(operationArgs), "")
        Else
            Show(plugin.callDotNetDLLMethod(rest), "")
        End If
    End Sub

    ' Prints arrays element by element, one to a line, nested arrays indented.
    Private Sub Show(ByVal value As Object, ByVal indent As String)
        If TypeOf value Is Array Then
            For Each item As Object In CType(value, Array)
                Show(item, indent + "  ")
            Next
        Else
            Console.WriteLine(indent + If(value Is Nothing, "Nothing", value.ToString()))
        End If
    End Sub
End Module
