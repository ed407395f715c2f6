Imports Xunit

Public Class HistoricoVendedorTests
    ReadOnly h As New SentHistoricoVendedor.HistoricoVendedor

    Shared Function Col(t As DataTable, c As String) As String()
        Return t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(c))).ToArray()
    End Function

    <Fact> Sub DsRecorrerCodigo_DaSoloLosVendedoresDeLaEmpresaSinBlancosAlInicio()
        Assert.Equal({"Juan Perez", "Maria Lopez"}, Col(h.DsRecorrerCodigo(1), "VENDEDOR"))
        Assert.Equal({"Ana Ruiz"}, Col(h.DsRecorrerCodigo(2), "VENDEDOR"))
    End Sub

    <Fact> Sub DsRecorrerHistoricoSucursal_DaFechasDdMmYyyyEnOrdenDeInicio()
        Dim t = h.DsRecorrerHistoricoSucursal(0, 1)
        Assert.Equal({"01/01/2023", "01/01/2024"}, Col(t, "FECHAVIGENCIADESDE"))
        Assert.Equal({"31/12/2023", ""}, Col(t, "FECHAVIGENCIAHASTA"))
    End Sub

    <Fact> Sub validarfechaingresada_DiceSiElRangoSeSolapa()
        Assert.True(h.validarfechaingresada(2, "2024-03-15", "2024-04-10", 1))
        Assert.False(h.validarfechaingresada(2, "2024-04-15", "2024-05-20", 1)) ' May's entry is company 2's
        Assert.True(h.validarfechaingresada(2, "2024-03-31", "2024-04-05", 1)) ' touches an end
        Assert.True(h.validarfechaingresada(2, "2024-05-15", "2024-06-15", 1)) ' an open entry starts inside
        Assert.True(h.validarfechaingresada(2, "2024-04-15", Nothing, 1)) ' no hasta: sent as ''
    End Sub
End Class
