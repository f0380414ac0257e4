Imports FileIO = Microsoft.VisualBasic.FileIO

''' <summary>
''' Issue 8: archivos de Naranja, Cabal, Tuya NBCH, el diseño antiguo de tarjetas y la compañia
''' financiera. Los de texto se leen de vuelta con el lector de ClsRendiciones que les corresponde.
''' </summary>
Public Class ConvenioTarjetasTests

    ''' <summary>
    ''' Read once per test instance; Buscar, Naranja's file name and the rendition-date asserts all
    ''' use this same value, so the generated files and the read-back lines carry one date.
    ''' </summary>
    Private ReadOnly vto As Date = ClsMain.FechaHoy
    ''' <summary>
    ''' Generators write their files here, and each test deletes the file it reads so later runs
    ''' find only their own output.
    ''' </summary>
    Private ReadOnly escritorio As String = FileIO.SpecialDirectories.Desktop

    ''' <summary>
    ''' Una cuota de 1234,56 de un cliente nuevo en el convenio dado, buscada como FrmConvenio.
    ''' </summary>
    Private Function Buscar(formaPagoId As Integer, tarjeta As String, ByRef fac As factura) As ClsConvenios
        ' The eight hex characters from a new Guid keep each client's name apart between runs, and
        ' the document number falls in 20000000..29999999.
        Dim entidadId = Datos.NuevoCliente("TARJETA " & Guid.NewGuid.ToString("N").Substring(0, 8), 20000000 + CLng(Rnd() * 9999999))
        fac = Datos.NuevaFactura(entidadId, formaPagoId, 1234.56D, 1, vto, tarjeta)
        Dim cls As New ClsConvenios
        ' Loads lstLibroDiario for the agreement's account, which is the account_id of the forma
        ' de pago passed in.
        cls.CuentaCorriente(vto, ClsEnumerados.Instancia.Formas_Pago.Find(Function(f) f.id = formaPagoId).cuenta_id, False, New List(Of Integer))
        ' Other clients' open cuotas on the same account stay in the database, so the list is cut
        ' to this client's row and the generated file holds one detail line.
        cls.lstLibroDiario.RemoveAll(Function(l) l.entidad_id <> entidadId)
        Return cls
    End Function

    ''' <summary>
    ''' Genera el archivo, le pone el codigo de respuesta que acepta en su posicion y pasa cada
    ''' linea (salvo la cabecera) al lector; devuelve el lector con lo leido.
    ''' </summary>
    Private Function IdaYVuelta(formaPagoId As Integer, generar As Action(Of ClsConvenios), archivo As String, posicion As Integer, codigo As String,
                                lector As String, cabecera As String, ParamArray extra() As Object) As ClsRendiciones
        Dim fac As factura = Nothing
        Dim cls = Buscar(formaPagoId, "5896570012345678", fac)
        Datos.SinDialogos(Sub() generar(cls))
        Dim ruta = Path.Combine(escritorio, archivo)
        ' The file is read and deleted before any assert, so a failing assert does not leave it on
        ' the Desktop.
        Dim lineas = File.ReadAllLines(ruta, Text.Encoding.Default).ToList
        File.Delete(ruta)
        ' An empty cabecera means the format has no header line, and every line is a detail line.
        If cabecera <> "" Then
            Assert.StartsWith(cabecera, lineas(0))
            lineas.RemoveAt(0)
        End If
        Dim rend As New ClsRendiciones
        For Each linea In lineas
            ' Overwrites codigo.Length characters at posicion with the accepted code; for Naranja,
            ' the three characters from position 112 become "000". The reader receives (line,
            ' path, extra...), and each line must reach posicion + codigo.Length or Remove throws.
            Datos.Invocar(rend, lector, New Object() {linea.Remove(posicion, codigo.Length).Insert(posicion, codigo), ruta}.Concat(extra).ToArray)
        Next
        ' Single fails unless exactly one response came back, which also checks that the header
        ' was the only line dropped.
        Dim r = rend.lstArchivoRespBco.Single
        Assert.Equal(fac.entidad_id, r.Entidad.id)
        Assert.Equal("5896570012345678", r.NroTarjeta)
        Assert.Equal(1234.56D, r.Importe)
        Assert.Equal("SI", r.Confirmado)
        ' Cabal no pasa el id de la factura a lstArchivoRespBco: queda en su propia lista.
        Assert.Equal(fac.id.ToString, If(rend.lstArchivoRespTarjetaCabal.Any, rend.lstArchivoRespTarjetaCabal.Single.IdentificacionSocio, r.FacturaId))
        Return rend
    End Function

    <Fact>
    Sub NaranjaSeLeeConSuFactura()
        ' Forma de pago 12 with the file name NARANJA_<vto as yyyyMMdd>_1.txt that ArchivoNaranja
        ' writes.
        IdaYVuelta(12, Sub(c) c.ArchivoNaranja(vto, 0, 1), "NARANJA_" & vto.ToString("yyyyMMdd") & "_1.txt", 112, "000",
                   "ImportarArchivoNaranja", "C114018199")
    End Sub

    <Fact>
    Sub CabalSeLeeConSuFactura()
        ' Cabal accepts a blank at 115; the credit account goes to the reader as the extra
        ' argument after the path.
        Dim rend = IdaYVuelta(25, Sub(c) c.GenerarArchivoCABAL(vto, 0, "", Nothing), "COM_002_" & cfg_Configuracion.Param_NRO_COMERCIO_CONVENIO & "_" & vto.ToString("yyyyMMdd") & ".txt",
                              115, " ", "ImportarArchivoResTarjetaCabal", "", cfg_Configuracion.Param_CTA_CREDITO_CABAL)
        Dim cabal = rend.lstArchivoRespTarjetaCabal.Single
        Assert.Equal(cabal.Entidad.AyN, cabal.NombreTitular)
        Assert.Equal(vto, cabal.FechaPresentacion)
    End Sub

    <Fact>
    Sub TuyaSeLeeConSuFactura()
        Dim comercio = cfg_Configuracion.Param_NUMERO_COMERCIO_TARJETA_CREDITO_NBCH
        Dim escritas As Integer
        ' The name is "D", the last seven characters of the merchant number, then the date: a
        ' merchant number ending in 2345678 with vto in March 2025 gives "D2345678.20250314". The
        ' extras are the credit account and False.
        Dim rend = IdaYVuelta(26, Sub(c) escritas = c.ArchTarjetaCreditoNBCH(vto), "D" & comercio.Substring(comercio.Length - 7) & "." & vto.ToString("yyyyMMdd"),
                              67, "00", "ImportarArchivoResTarjetaTuyaNBCH", "", cfg_Configuracion.Param_CTA_CREDITO_TARJETA_TUYA_NBCH, False)
        ' ArchTarjetaCreditoNBCH returns how many lines it wrote; the single cuota gives 1.
        Assert.Equal(1, escritas)
        Dim t = rend.lstArchivoRespTarjetaTuyaNBCH.Single
        Assert.Equal(comercio, t.NumrComrc)
        Assert.Equal("001", t.CuotActiv)
        ' The line itself carries no date checked here; the rendition date equals vto, the date
        ' written in the file name.
        Assert.Equal(vto, rend.lstArchivoRespBco.Single.FechaRendicion)
    End Sub

    <Fact>
    Sub LaCuotaSinTarjetaQuedaFueraDelArchivo()
        Dim fac As factura = Nothing
        ' With no card number, pago_ctacte.comprobante is left null, and GenerarArchivoCABAL
        ' counts the cuota as an error instead of writing it.
        Dim cls = Buscar(25, Nothing, fac)
        Dim errores As Integer, mjErr As String = ""
        Datos.SinDialogos(Sub() cls.GenerarArchivoCABAL(vto, errores, mjErr, Nothing))
        Dim ruta = Path.Combine(escritorio, "COM_002_" & cfg_Configuracion.Param_NRO_COMERCIO_CONVENIO & "_" & vto.ToString("yyyyMMdd") & ".txt")
        ' The file is still created, but with no lines.
        Assert.Empty(File.ReadAllLines(ruta))
        File.Delete(ruta)
        Assert.Equal(1, errores)
        Assert.Contains(fac.Entidad.AyN, mjErr)
        ' The rejected row keeps the invoice number as its comprobante.
        Assert.Equal(fac.nro_factura, cls.lstLibroDiarioErrores.Single.comprobante)
    End Sub

    ''' <summary>
    ''' Genera la planilla en una grilla de un formulario mostrado y devuelve las lineas del .csv
    ''' que DataGridView2Excel deja en el Escritorio.
    ''' </summary>
    Private Function Planilla(formaPagoId As Integer, generar As Action(Of ClsConvenios, DataGridView), ByRef fac As factura) As String()
        Dim cls = Buscar(formaPagoId, "4509950012345678", fac)
        Using frm As New Form
            Dim dgv As New DataGridView With {.Name = "dgvArchivoTarjeta"}
            frm.Controls.Add(dgv)
            ' The grid sits on a form that is shown, and the Using disposes that form once
            ' generation returns.
            frm.Show()
            Datos.SinDialogos(Sub() generar(cls, dgv))
        End Using
        ' Earlier runs can leave csvs with the same prefix, so the newest by write time is taken.
        Dim ruta = Directory.GetFiles(escritorio, "dgvArchivoTarjeta_*.csv").OrderBy(Function(f) File.GetLastWriteTime(f)).Last
        Dim lineas = File.ReadAllLines(ruta)
        File.Delete(ruta)
        Return lineas
    End Function

    <Fact>
    Sub TarjetaCreditoEscribeLasColumnasQueLeeLaImportacion()
        Dim fac As factura = Nothing
        Dim lineas = Planilla(10, Sub(c, dgv) c.GenerarArchivoTarjetaCredito(vto, 0, "", dgv), fac)
        ' Semicolon-separated, with a decimal comma: 1234.56 is written as "1234,56".
        Assert.Equal({"Numero Fila;ID User;Nro Tarjeta;Importe;Dato Opcional;Dato Opcional 2",
                      "1;" & fac.id & ";4509950012345678;1234,56;" & fac.nro_factura & ";1"}, lineas)
    End Sub

    <Fact>
    Sub CompaniaFinancieraEscribeLasColumnasQueLeeLaImportacion()
        Dim fac As factura = Nothing
        Dim lineas = Planilla(13, Sub(c, dgv) c.GenerarExcelCompaniaFinanciera(vto, 0, "", dgv), fac)
        Dim e = fac.Entidad
        Assert.Equal({"IDENTIFICADOR DEBITO;CUIL;NOMBRE APELLIDO;NUMERO DOCUMENTO;MONTO;PERIODO ABONADO;DEBITADO;COMENTARIO;DATO OPCIONAL;DATO OPCIONAL 2",
                      String.Join(";", fac.id, e.cuil, e.AyN, e.nro_documento, "1234,56", vto.ToString("MM/yyyy"), "", "", fac.nro_factura, 1)}, lineas)
    End Sub

End Class
