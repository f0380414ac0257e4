''' <summary>
''' Archivos de cobranza de Banco Rio, Entre Rios, Patagonia, MACRO, Galicia y Comafi: lo que el
''' generador escribe, contestado por el banco, lo lee el lector de ClsRendiciones del convenio.
''' </summary>
Public Class ConvenioBancos2Tests

    Private Shared ReadOnly Vto As Date = #4/6/2026#

    ''' <summary>
    ''' Da de alta, en una categoria nueva (la busqueda trae solo sus cuotas), un cliente con el CBU
    ''' dado y una factura de una cuota de 1234,56 en el convenio; busca como FrmConvenio, genera y
    ''' devuelve las lineas del archivo, que borra.
    ''' </summary>
    Private Function Generar(formaPagoId As Integer, archivo As String, generador As Action(Of ClsConvenios), cbu As String,
                             Optional sinDocumento As Boolean = False) As (Lineas As String(), Fac As factura, Cls As ClsConvenios)
        ClsMain.Ejecutar(Nothing, "INSERT INTO cliente_categoria SELECT MAX(id) + 1, 'PRUEBA ISSUE 7' FROM cliente_categoria")
        Dim cat As Integer = ClsMain.Consultar("SELECT MAX(id) FROM cliente_categoria").Rows(0)(0)
        Dim ent = NuevoCliente("CLIENTE " & archivo, If(sinDocumento, 0, 30000000 + cat), cbu, cat)
        Dim fac = NuevaFactura(ent, formaPagoId, 1234.56D, 1, #3/10/2026#)
        Dim cls As New ClsConvenios
        cls.CuentaCorriente(#3/31/2026#, ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.id = formaPagoId).cuenta_id, False, New List(Of Integer) From {cat})
        SinDialogos(Sub() generador(cls))
        Dim ruta = Path.Combine(FileIO.SpecialDirectories.Desktop, archivo)
        Dim lineas = File.ReadAllLines(ruta)
        File.Delete(ruta)
        Return (lineas, fac, cls)
    End Function

    ''' <summary>
    ''' Ida y vuelta: genera, pone la respuesta del banco en la ultima linea, se la da al lector y
    ''' verifica cliente, importe y confirmacion. Devuelve lo leido y la factura.
    ''' </summary>
    Private Function IdaYVuelta(formaPagoId As Integer, archivo As String, generador As Action(Of ClsConvenios),
                                pos As Integer, respuesta As String, leer As Action(Of ClsRendiciones, String())) As (Resp As ArchivoRespBco, Fac As factura)
        Dim g = Generar(formaPagoId, archivo, generador, "2850" & (Date.Now.Ticks Mod 1000000000000000000L).ToString("D18"))
        Dim lineas = g.Lineas.ToArray
        lineas(lineas.Length - 1) = lineas.Last.Remove(pos, respuesta.Length).Insert(pos, respuesta)
        Dim rend As New ClsRendiciones
        leer(rend, lineas)
        Dim r = rend.lstArchivoRespBco.Single
        Assert.Equal(g.Fac.entidad_id, r.Entidad.id)
        Assert.Equal(1234.56D, r.Importe)
        Assert.Equal("SI", r.Confirmado)
        Return (r, g.Fac)
    End Function

    <Fact>
    Sub BancoRioDebitoDirectoVuelveConfirmadoConLaFechaDeLaCuota()
        Dim errores As Integer
        Dim x = IdaYVuelta(8, "BCORIO_20260406_1.deb", Sub(c) c.ArchivoBcoRioDebitoDirecto(Vto, errores, 1), 95, "000",
                           Sub(r, l) Invocar(r, "ImportarArchivoBcoRioDebitoDirecto", l.Single, "BCORIO.deb"))
        Assert.Equal(CStr(x.Fac.id), x.Resp.FacturaId)
        Assert.Equal(#3/10/2026#, x.Resp.FechaRendicion)
    End Sub

    <Fact>
    Sub BancoEntreRiosLlevaCabecera5200YVuelveConfirmado()
        Dim errores As Integer
        Dim x = IdaYVuelta(18, "BCOENTRERIOS_20260406_1.txt", Sub(c) c.ArchivoBcoEntreRios(Vto, errores, 1), 76, "000",
                           Sub(r, l)
                               Assert.Equal(2, l.Length)
                               Assert.StartsWith("5200", l(0))
                               Invocar(r, "ImportarArchivoBancoEntreRios", l(1), "BCOENTRERIOS.txt")
                           End Sub)
        Assert.Equal(CStr(x.Fac.id), x.Resp.FacturaId)
    End Sub

    <Fact>
    Sub BancoPatagoniaVuelveConfirmadoConR00()
        Dim errores As Integer
        Dim x = IdaYVuelta(7, "ORI202604061.246", Sub(c) c.ArchivoBcoPatagonia(Vto, errores, 1), 151, "R00",
                           Sub(r, l) Invocar(r, "ImportarArchivoPatagonia", l.Single, "ORI.246"))
        Assert.Equal(CStr(x.Fac.id), x.Resp.FacturaId)
        Assert.Equal(Vto, x.Resp.FechaRendicion)
    End Sub

    <Fact>
    Sub MacroPagpaVuelveConfirmadoConEstadoP()
        Dim errores As Integer
        Dim x = IdaYVuelta(9, "pagpa20260406_1.lis", Sub(c) c.GenerarArchivoMacro(Vto, errores, 1), 87, "P",
                           Sub(r, l) Invocar(r, "ImportarArchivoExcelMACRO", Nothing, "pagpa.lis", l))
        ' El importe a cobrar (49,11) y el movido (108,11) coinciden: nada rechazado.
        Assert.EndsWith("(rechazado) 0,00", x.Resp.DescripcionConfirmacion)
    End Sub

    <Theory>
    <InlineData(14, "GALICIA_20260406_2.txt")>
    <InlineData(16, "COMAFI_11410035_20260406_2.txt")>
    Sub GaliciaYComafiEscribenCbuFacturaImporteYVencimiento(formaPagoId As Integer, archivo As String)
        Dim errores As Integer
        Dim g = Generar(formaPagoId, archivo, Sub(c) If formaPagoId = 14 Then c.GenerarArchivoGalicia(Vto, errores, 2) Else c.GenerarArchivoComafi(Vto, errores, 2),
                        "0070000000000000000001")
        Assert.Equal("0070000000000000000001" & g.Fac.id.ToString("D15") & "000000000123456" & "20260406", g.Lineas.Single)
    End Sub

    <Fact>
    Sub LaCuotaSinCbuQuedaAfueraYSeCuentaComoError()
        Dim errores As Integer = 1
        Dim g = Generar(8, "BCORIO_20260406_3.deb", Sub(c) c.ArchivoBcoRioDebitoDirecto(Vto, errores, 3), "")
        Assert.Empty(g.Lineas)
        Assert.Equal(2, errores)
        Assert.Equal(g.Fac.entidad_id, g.Cls.lstLibroDiarioErrores.Single.entidad_id)
    End Sub

    <Fact>
    Sub MacroDejaAfueraAlClienteSinDocumento()
        Dim errores As Integer
        Dim g = Generar(9, "pagpa20260406_2.lis", Sub(c) c.GenerarArchivoMacro(Vto, errores, 2), "2850000000000000000003", True)
        Assert.Empty(g.Lineas)
        Assert.Equal(1, errores)
    End Sub

End Class
