''' <summary>
''' ProcesarRptaBco sobre lineas leidas por los lectores de ClsRendiciones (Banco Entre Rios y los
''' archivos pagpa y rev de MACRO), en la transaccion de la sesion como lo hace el inicio.
''' </summary>
Public Class RendicionesProcesarTests

    ''' <summary>
    ''' Ledger account that the overpayment test expects to take the 250 credit, in a line with the
    ''' client's entity and an empty voucher.
    ''' </summary>
    Private Const CtaConvenioEntreRios As Integer = 11410037

    ''' <summary>
    ''' Arma una linea de ancho fijo: pares (posicion, texto) sobre espacios.
    ''' </summary>
    Private Function Linea(largo As Integer, ParamArray campos() As Object) As String
        ' The builder starts as `largo` spaces. Each (position, text) pair overwrites exactly as
        ' many characters as the text has, so the length stays fixed; for example, Linea(5, 1,
        ' "ab") gives " ab  ". A field that runs past `largo` makes Remove throw.
        Dim s As New Text.StringBuilder(New String(" "c, largo))
        For i As Integer = 0 To campos.Length - 1 Step 2
            Dim t As String = CStr(campos(i + 1))
            s.Remove(campos(i), t.Length).Insert(campos(i), t)
        Next
        Return s.ToString
    End Function

    Private Function Centavos(importe As Decimal, largo As Integer) As String
        ' Writes the amount in whole cents, zero-padded on the left; for example, 1500D with a
        ' width of 14 gives "00000000150000".
        Return CLng(importe * 100).ToString.PadLeft(largo, "0"c)
    End Function

    Private Function LineaEntreRios(entidadId As Integer, facturaId As Integer, importe As Decimal, fecha As Date) As String
        ' Builds a 94-character record: "6" at 0, the amount at 25 (14 digits), the invoice id at
        ' 39 (14), the entity at 54 (22), "000" at 76, and the date at 86, whose 8 characters end
        ' it exactly.
        Return Linea(94, 0, "6", 25, Centavos(importe, 14), 39, facturaId.ToString.PadLeft(14, "0"c), 54, entidadId.ToString.PadLeft(22, "0"c), 76, "000", 86, fecha.ToString("yyyyMMdd"))
    End Function

    Private Function LineaPagpa(dni As Long, importe As Decimal) As String
        ' Builds a 119-character record. The DNI is right-aligned with spaces at 21, "P" sits at
        ' 87, and the amount in cents appears twice, at 49 and at 108 (11 digits each).
        Return Linea(119, 21, dni.ToString.PadLeft(11), 49, Centavos(importe, 11), 87, "P", 108, Centavos(importe, 11))
    End Function

    ''' <summary>
    ''' Un archivo rev de MACRO leido: la cabecera y la reversion de la factura del cliente, con fecha de hoy.
    ''' </summary>
    Private Function LeerReversion(dni As Long, fac As factura) As ClsRendiciones
        Dim cls As New ClsRendiciones
        ' The reader gets a header line and one 111-character record: the DNI at 44, the invoice
        ' id at 66, today's date at 87, and a zero amount at 98 (13 digits).
        Invocar(cls, "ImportarArchivoReversionMacro", "rev.lis", {"CABECERA", Linea(111, 44, dni.ToString.PadLeft(22), 66, fac.id.ToString.PadLeft(15), 87, Today.ToString("yyyyMMdd"), 98, Centavos(0, 13))})
        Return cls
    End Function

    Private Function NuevoDni() As Long
        ' Rnd is in [0, 1), so this gives an 8-digit DNI from 10000000 upward, making a clash with
        ' existing clients unlikely.
        Return CLng(10000000 + Rnd() * 89999999)
    End Function

    ''' <summary>
    ''' Lo que hace "Procesar" del inicio: asienta y confirma la transaccion, o la deshace si falla.
    ''' </summary>
    Private Function Procesar(cls As ClsRendiciones, Optional ByRef errores As String = "") As Decimal
        ' Filled in by ProcesarRptaBco. It is the amount the tests assert on, such as 1500 for a
        ' single collection or -1000 for a reversal.
        Dim total As Decimal
        Try
            cls.ProcesarRptaBco(total, errores)
            ClsVariablesSesion.Instancia.TerminarTransaccion(True)
        Catch
            ' Rolls back on any exception and then rethrows, so the test fails with the original
            ' error and leaves no half-applied rows.
            ClsVariablesSesion.Instancia.TerminarTransaccion(False)
            Throw
        End Try
        Return total
    End Function

    Private Function Cuotas(fac As factura) As List(Of libro_diario)
        ' The tests index the result positionally, expecting the oldest installment first.
        Return libro_diario.FillListCuotas("WHERE c.comprobante = @p0", fac.nro_factura)
    End Function

    ''' <summary>
    ''' Un cliente con una factura de cuotas de 1000 en Banco Entre Rios, y la linea de su cobro leida.
    ''' </summary>
    Private Function LeerCobroEntreRios(cuotas As Integer, importe As Decimal, fecha As Date, ByRef fac As factura) As ClsRendiciones
        Dim ent = NuevoCliente("RENDICION ENTRE RIOS", NuevoDni, "3860001211000012345678")
        fac = NuevaFactura(ent, 18, 1000D, cuotas, fecha)
        Dim cls As New ClsRendiciones
        ' The reader receives the single fixed-width line and a file name, and fills the
        ' lstArchivoRespBco list.
        Invocar(cls, "ImportarArchivoBancoEntreRios", LineaEntreRios(ent, fac.id, importe, fecha), "rendicion.txt")
        Return cls
    End Function

    <Fact>
    Sub UnCobroSaldaLasCuotasDeLaMasViejaYDejaElRestoAdeudado()
        Dim fac As factura = Nothing
        ' Three installments of 1000 paid with 1500: the first should end at 0, the second at 500,
        ' and the third stay at 1000.
        Dim cls = LeerCobroEntreRios(3, 1500D, Today, fac)

        Assert.Equal(1500D, Procesar(cls))

        Dim c = Cuotas(fac)
        Assert.True(c(0).conciliado)
        Assert.Equal(0D, c(0).v_Importe)
        Assert.False(c(1).conciliado)
        Assert.Equal(500D, c(1).v_Importe)
        Assert.Equal(1000D, c(2).v_Importe)
        Assert.Equal(1, ClsMain.Consultar("SELECT id FROM rendicion_proceso WHERE factura_id = @p0", fac.id).Rows.Count)
    End Sub

    <Fact>
    Sub UnSobrepagoDejaSaldoAFavorYElAsientoBalancea()
        Dim fac As factura = Nothing
        ' One installment of 1000 paid with 1250 leaves 250 over. The journal entry must debit
        ' 1250 in total and credit the same, 1000 against the installment plus 250 on the
        ' agreement account.
        Dim cls = LeerCobroEntreRios(1, 1250D, Today, fac)

        Procesar(cls)

        Assert.True(Cuotas(fac).Single.conciliado)
        Assert.Equal(250D, cls.lstSaldoAFavor.Single.Importe)
        Dim procesoId = ClsMain.Consultar("SELECT proceso_id FROM rendicion_proceso WHERE factura_id = @p0", fac.id).Rows(0)(0)
        Dim asiento = libro_diario.FillList("SELECT * FROM libro_diario WHERE proceso_id = @p0", procesoId)
        Assert.Single(asiento, Function(l) l.cuenta_id = CtaConvenioEntreRios AndAlso l.entidad_id = fac.entidad_id AndAlso l.comprobante = "" AndAlso l.haber = 250D)
        Assert.Equal(1250D, asiento.Sum(Function(l) l.debe))
        Assert.Equal(asiento.Sum(Function(l) l.debe), asiento.Sum(Function(l) l.haber))
    End Sub

    <Fact>
    Sub UnaReversionVuelveAAdeudarLaCuotaCobrada()
        Dim dni = NuevoDni()
        Dim fac = NuevaFactura(NuevoCliente("RENDICION MACRO", dni), 9, 1000D, 1, Today)
        Dim cobro As New ClsRendiciones
        Invocar(cobro, "ImportarArchivoExcelMACRO", Nothing, "pagpa.lis", {LineaPagpa(dni, 1000D)})
        ' The collection must be committed first; the reversal below then returns -1000 and puts
        ' the installment back to owing 1000.
        Procesar(cobro)
        Assert.True(Cuotas(fac).Single.conciliado)

        Assert.Equal(-1000D, Procesar(LeerReversion(dni, fac)))
        Dim cuota = Cuotas(fac).Single
        Assert.False(cuota.conciliado)
        Assert.Equal(1000D, cuota.v_Importe)
    End Sub

    <Fact>
    Sub UnaReversionSinCobroPrevioQuedaEnElArchivoDelDia()
        Dim dni = NuevoDni()
        Dim fac = NuevaFactura(NuevoCliente("RENDICION SIN COBRO", dni), 9, 1000D, 1, Today)
        Dim cls = LeerReversion(dni, fac)
        Dim errores As String = ""

        ' With nothing to reverse, the invoice number ends up in `errores` and no
        ' rendicion_proceso row is written. GuardarArchivoLog then writes it to a dated file on
        ' the desktop.
        Procesar(cls, errores)
        cls.GuardarArchivoLog(errores)

        Assert.Contains(fac.nro_factura, errores)
        Assert.Equal(0, ClsMain.Consultar("SELECT id FROM rendicion_proceso WHERE factura_id = @p0", fac.id).Rows.Count)
        Dim archivo = Path.Combine(FileIO.SpecialDirectories.Desktop, Now.ToString("dd-MM-yyyy") & " REVERSIONES_NO_REALIZADAS.txt")
        Assert.Contains(fac.nro_factura, File.ReadAllText(archivo))
    End Sub

    <Fact>
    Sub ArchProcesadoReconoceLaCuentaYFechaYaProcesadas()
        ' Arch_procesado is expected to report false for this date and credit account before
        ' processing, and true once the commit has recorded them.
        Dim fecha As New Date(2001, 2, 3)
        Dim fac As factura = Nothing
        Dim cls = LeerCobroEntreRios(1, 1000D, fecha, fac)
        Dim cuentaCredito As String = cls.lstArchivoRespBco.Single.CuentaCredito
        Assert.False(cls.Arch_procesado(fecha, cuentaCredito))

        Procesar(cls)

        Assert.True(cls.Arch_procesado(fecha, cuentaCredito))
    End Sub

    <Fact>
    Sub LaTablaDeMigracionSeCobraEnLaCuentaDeTarjetas()
        Dim dni = NuevoDni()
        Dim ent = NuevoCliente("MIGRACION VISA", dni)
        Dim fac = NuevaFactura(ent, 10, 1500D, 2, Today)
        ' Links card 555 to the client's DNI and adds an approved card row of 1500 for the
        ' invoice, which CargarTablaMigracion then turns into a response line.
        ClsMain.Ejecutar(Nothing, "INSERT INTO tarjetaclientes VALUES (@p0, 555)", dni)
        ClsMain.Ejecutar(Nothing, "INSERT INTO tarjetavisa VALUES (555, @p0, 2, '4509000000000001', 1500, 'Yes', 'APROBADO')", fac.nro_factura)
        Dim cls As New ClsRendiciones
        cls.CargarTablaMigracion()
        Dim linea = cls.lstArchivoRespBco.Single(Function(l) l.FacturaId = CStr(fac.id))
        ' Comparing two object arrays checks both values at once: the confirmation flag and the
        ' linked entity.
        Assert.Equal(New Object() {"SI", ent}, {linea.Confirmado, linea.Entidad.id})
        Assert.False(cls.Arch_procesado(linea.FechaRendicion, linea.CuentaCredito))

        Assert.Equal(1500D, Procesar(cls))

        Assert.True(Cuotas(fac)(0).conciliado)
        Dim procesoId = ClsMain.Consultar("SELECT proceso_id FROM rendicion_proceso WHERE factura_id = @p0", fac.id).Rows(0)(0)
        ' The committed entry must hold exactly one debit of 1500 on account 11210002.
        Assert.Single(libro_diario.FillList("SELECT * FROM libro_diario WHERE proceso_id = @p0", procesoId), Function(l) l.cuenta_id = 11210002 AndAlso l.debe = 1500D)
    End Sub

End Class
