' Ejemplo: llama a la funcion publica de CierreCaja que nombra el primer argumento, con los argumentos que siguen,
' e imprime lo que devuelve: True o False, el importe, o cada fila del lector con sus columnas.
' Uso: mono CierreCajaEjemplo.exe VerificarCierreFecha 1 1 16/12/2026 =
Module Ejemplo
    Sub Main(args As String())
        Dim resultado = CallByName(New CierreCaja, args(0), CallType.Method, args.Skip(1).ToArray())
        If TypeOf resultado Is SqlClient.SqlDataReader Then
            Using dr As SqlClient.SqlDataReader = resultado
                While dr.Read()
                    Console.WriteLine(String.Join(", ", Enumerable.Range(0, dr.FieldCount).Select(Function(i) dr.GetName(i) & "=" & dr(i).ToString())))
                End While
            End Using
        Else
            Console.WriteLine(resultado)
        End If
    End Sub
End Module
