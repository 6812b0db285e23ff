' Runs the job named by the first argument on the other arguments and prints what it returns.
Module Ejemplo
    Sub Main(ByVal args() As String)
        Dim resultado = CallByName(New SentSubzonaClientes.SubzonaClientes, args(0), CallType.Method, args.Skip(1).ToArray())
        If TypeOf resultado Is DataTable Then
            For Each fila As DataRow In resultado.Rows
                Console.WriteLine(String.Join(" | ", fila.ItemArray))
            Next
        Else
            Console.WriteLine(resultado)
        End If
    End Sub
End Module
