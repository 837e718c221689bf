' The portal's part: creates trunca042007, calls the public function named on the command line
' with the arguments that follow, and prints what comes back.
'   mono Exemplo.exe ListaTurmas_2_3_S_P_N "" "" <caminho> R
Module Program

    Sub Main(ByVal args As String())
        Dim argumentos(args.Length - 2) As Object
        Array.Copy(args, 1, argumentos, 0, argumentos.Length)
        Mostrar(CallByName(New ValreTec.trunca042007(), args(0), CallType.Method, argumentos), "")
    End Sub

    ' Prints each property of the result; a list prints each item, and the school its fields.
    Private Sub Mostrar(ByVal valor As Object, ByVal margem As String)
        If valor Is Nothing OrElse TypeOf valor Is String OrElse valor.GetType().IsValueType Then
            Console.WriteLine(margem & If(valor, "(nada)").ToString())
            Return
        End If
        For Each propriedade In valor.GetType().GetProperties()
            Dim conteudo As Object = propriedade.GetValue(valor, Nothing)
            If TypeOf conteudo Is IEnumerable AndAlso Not TypeOf conteudo Is String Then
                Console.WriteLine(margem & propriedade.Name & ":")
                For Each item In CType(conteudo, IEnumerable)
                    Mostrar(item, margem & "  ")
                    Console.WriteLine()
                Next
            ElseIf conteudo IsNot Nothing AndAlso Not TypeOf conteudo Is String AndAlso Not conteudo.GetType().IsValueType Then
                Console.WriteLine(margem & propriedade.Name & ":")
                Mostrar(conteudo, margem & "  ")
            Else
                Console.WriteLine(margem & propriedade.Name & " = " & If(conteudo, "(nada)").ToString())
            End If
        Next
    End Sub

End Module
