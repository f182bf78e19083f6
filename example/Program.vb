' The point-of-sale program's part: sells two products through the scale's display program.
Imports nordedor

Module Program
    Sub Main(ByVal args() As String)
        Dim scale As New Display()
        Console.WriteLine("Set_Start: " & scale.Set_Start())

        scale.Set_PLU("Pears", 3.99, 0, Display.tipo_produto.kilograma)
        Console.WriteLine("Pears  weight " & scale.Get_Peso() & "  PPI " & scale.Get_PPI() & "  total " & scale.Get_Total())

        scale.Set_PLU("Bread", 0.8, 0, Display.tipo_produto.unidade)
        Console.WriteLine("Bread  weight " & scale.Get_Peso() & "  PPI " & scale.Get_PPI() & "  total " & scale.Get_Total())

        If args.Contains("lineo") Then
            ' Lineo's text files in the current folder are exchanged each second until Enter.
            scale.LineoStart()
            Console.ReadLine()
            scale.LineoStop()
        End If

        scale.Set_Stop()
    End Sub
End Module
