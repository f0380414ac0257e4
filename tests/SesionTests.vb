''' <summary>
''' Checks that parametro.GetValor stores the given default for a new key and keeps returning it
''' afterwards, and that the one reconciled point of sale offers exactly 21 current-account payment
''' forms, among them three named ones.
''' </summary>
Public Class SesionTests

    <Fact>
    Sub GetValorGuardaElValorPorDefectoDeUnaClaveNueva()
        ' The GUID suffix makes the key new on each run.
        Dim clave As String = "PRUEBA_" & Guid.NewGuid.ToString("N")
        Assert.Equal("11410099", parametro.GetValor(clave, "11410099", "Cuenta de prueba"))
        ' Ya guardada: el nuevo valor por defecto no la cambia.
        Assert.Equal("11410099", parametro.GetValor(clave, "1", ""))
    End Sub

    <Fact>
    Sub ElPuntoDeVentaOfreceLosConveniosDeCuentaCorriente()
        Dim pv As pto_vta = ClsEnumerados.Instancia.lstPtoVtaSucursal.FindAll(Function(x) x.conciliado = True And x.getAdicional("forma_pago") <> "").Single
        Dim ofrecidas = ClsEnumerados.Instancia.Formas_Pago.FindAll(Function(x) pv.hasAdicional("forma_pago", x.id) And x.tipo = "CTA CTE").Select(Function(f) f.nombre).ToList
        Assert.Contains("BCO CTES DA", ofrecidas)
        Assert.Contains("N.B.CH.", ofrecidas)
        Assert.Contains("TUYA CREDITO DEBITO", ofrecidas)
        Assert.Equal(21, ofrecidas.Count)
    End Sub

End Class
