' Usage: mono Ejemplo.exe codEmpresa codVendedor desde hasta (dates as yyyy-MM-dd)
Module Program
    Sub Main(a As String())
        Dim h As New SentHistoricoVendedor.HistoricoVendedor
        For Each v As DataRow In h.DsRecorrerCodigo(a(0)).Rows
            Console.WriteLine(String.Join(" | ", v.ItemArray))
            For Each r As DataRow In h.DsRecorrerHistoricoSucursal(0, v(0)).Rows
                Console.WriteLine("    " & String.Join(" | ", r.ItemArray))
            Next
        Next
        Console.WriteLine("Overlap: " & h.validarfechaingresada(a(1), a(2), a(3), a(0)))
    End Sub
End Module
