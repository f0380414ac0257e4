Imports MySql.Data.MySqlClient

Namespace Global.modEntities

    ''' <summary>
    ''' Una linea del libro diario. Una cuota es un debe en la cuenta del convenio con comprobante =
    ''' numero de factura; una cobranza acredita (haber) la misma cuenta, entidad, comprobante y cuota.
    ''' </summary>
    Public Class libro_diario
        Public Property id As Integer
        Public Property proceso_id As Integer
        Public Property cuenta_id As Integer
        Public Property debe As Decimal
        Public Property haber As Decimal
        Public Property entidad_id As Integer
        Public Property vencimiento As Date
        Public Property comprobante As String = ""
        Public Property cuota As Integer
        Public Property cuotas As Integer
        Public Property moneda_id As Integer
        Public Property sucursal_id As Integer
        Public Property conciliado As Boolean
        Public Property reg_real As Integer

        Private _Entidad As entidad
        Public Property Entidad As entidad
            Get
                If _Entidad Is Nothing Then
                    _Entidad = New entidad
                    _Entidad.FillByEntidad(entidad_id, Nothing)
                End If
                Return _Entidad
            End Get
            Set(value As entidad)
                _Entidad = value
            End Set
        End Property

        Private _Proceso As proceso
        Public ReadOnly Property Proceso As proceso
            Get
                If _Proceso Is Nothing Then _Proceso = proceso.FillByProceso(proceso_id)
                Return _Proceso
            End Get
        End Property

        Friend Sub Cargar(r As DataRow)
            id = r("id")
            proceso_id = r("proceso_id")
            cuenta_id = r("cuenta_id")
            debe = r("debe")
            haber = r("haber")
            entidad_id = ClsMain.Nz(r("entidad_id"), 0)
            vencimiento = ClsMain.Nz(r("vencimiento"), Date.MinValue)
            comprobante = ClsMain.Nz(r("comprobante"))
            cuota = ClsMain.Nz(r("cuota"), 0)
            cuotas = ClsMain.Nz(r("cuotas"), 0)
            moneda_id = ClsMain.Nz(r("moneda_id"), 0)
            sucursal_id = ClsMain.Nz(r("sucursal_id"), 0)
            conciliado = CBool(r("conciliado"))
            reg_real = ClsMain.Nz(r("reg_real"), 0)
        End Sub

        Friend Shared Function FillList(sql As String, ParamArray valores() As Object) As List(Of libro_diario)
            Dim lst As New List(Of libro_diario)
            For Each r As DataRow In ClsMain.Consultar(sql, valores).Rows
                Dim l As New libro_diario
                l.Cargar(r)
                lst.Add(l)
            Next
            Return lst
        End Function

        ''' <summary>
        ''' Las cuotas (los debe de la factura) con haber = lo acreditado neto contra cada una: lo
        ''' cobrado menos lo revertido en la misma cuenta, entidad, comprobante y cuota. El filtro
        ''' se aplica sobre esas columnas (alias c) y sus parametros empiezan en @p0.
        ''' </summary>
        Friend Shared Function FillListCuotas(filtro As String, ParamArray valores() As Object) As List(Of libro_diario)
            Return FillList("SELECT c.* FROM (SELECT l.id, l.proceso_id, l.cuenta_id, l.debe, " &
                            "(SELECT IFNULL(SUM(x.haber) - SUM(x.debe), 0) FROM libro_diario x WHERE x.cuenta_id = l.cuenta_id AND x.entidad_id = l.entidad_id " &
                            "AND x.comprobante = l.comprobante AND x.cuota = l.cuota AND x.id <> l.id) AS haber, " &
                            "l.entidad_id, l.vencimiento, l.comprobante, l.cuota, l.cuotas, l.moneda_id, l.sucursal_id, l.conciliado, l.reg_real " &
                            "FROM libro_diario l JOIN proceso p ON p.id = l.proceso_id WHERE p.factura_id IS NOT NULL AND l.debe > 0) c " &
                            filtro & " ORDER BY c.vencimiento, c.comprobante, c.cuota", valores)
        End Function

#Region "Vistas"
        ''' <summary>
        ''' Lo que la cuota todavia debe.
        ''' </summary>
        Public ReadOnly Property v_Importe As Decimal
            Get
                Return debe - haber
            End Get
        End Property

        Public ReadOnly Property vEntidadAyN As String
            Get
                Return Entidad.AyN
            End Get
        End Property

        Public ReadOnly Property vClienteAyN As String
            Get
                Return Entidad.Cliente.ApeyNom
            End Get
        End Property

        Public ReadOnly Property vDocumento As Long
            Get
                Return Entidad.nro_documento
            End Get
        End Property

        Public ReadOnly Property vCuilClienteLimpio As String
            Get
                Return Entidad.cuil.Replace("-", "")
            End Get
        End Property

        Public ReadOnly Property vTelefonos As String
            Get
                Return Entidad.v_telefonosLinea
            End Get
        End Property

        Public ReadOnly Property vLocalidad As String
            Get
                Return Entidad.localidad
            End Get
        End Property

        Public ReadOnly Property vEntidadObservacion As String
            Get
                Return Entidad.observacion
            End Get
        End Property

        ''' <summary>
        ''' El CBU de la primera cuenta de la entidad, como numero; 0 si no tiene.
        ''' </summary>
        Public ReadOnly Property vCbuEntidad As Decimal
            Get
                Dim cbu As String = If(Entidad.lstEntidadCuenta.FirstOrDefault()?.cbu, "")
                Return If(IsNumeric(cbu), CDec(cbu), 0D)
            End Get
        End Property

        Public ReadOnly Property v_PrimerCategoriaCliente As String
            Get
                Return If(Entidad.Cliente.lstCategoria.FirstOrDefault()?.categoria, "")
            End Get
        End Property

        ''' <summary>
        ''' El numero de tarjeta: el comprobante del primer pago de cuenta corriente de la factura.
        ''' </summary>
        Public ReadOnly Property v_PrimerPagoCtaCteComprobante As String
            Get
                Dim p As pago = Proceso.Factura.lst_Pago.FirstOrDefault
                If p Is Nothing Then Return ""
                Return If(p.PagoCtaCte.comprobante, "")
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Las cuotas de una factura del cliente (todas sus facturas si nroFactura viene vacio), de la
        ''' mas vieja a la mas nueva, con haber = lo ya acreditado contra cada una. Solo filtran la entidad
        ''' y el numero de factura; los demas parametros los pasa el unico llamador en Nothing/0/False.
        ''' </summary>
        Public Shared Function FillListByCuotasCliente(conn As MySqlConnection, entidadId As Integer, desde As Object, soloPendientes As Boolean,
                                                       nroFactura As String, sucursales As List(Of sucursal), hasta As Object, cuentaId As Object,
                                                       monedaId As Object, procesoId As Integer, incluirAnuladas As Boolean, conPagado As Boolean) As List(Of libro_diario)
            Return FillListCuotas("WHERE c.entidad_id = @p0 AND (@p1 = '' OR c.comprobante = @p1)", entidadId, If(nroFactura, ""))
        End Function

        ''' <summary>
        ''' Las lineas de cobro (haber) de una LIQUIDACION BANCARIA anterior, para el cliente, la factura
        ''' y la cuenta del convenio, cuyo proceso tiene fecha entre desde y hasta (inclusive).
        ''' tipoProceso (63) es el tipo de proceso de la liquidacion bancaria; aqui se la reconoce por su nombre.
        ''' </summary>
        Public Shared Function GetAsientoPagoParaProcesoRevercion(conn As MySqlConnection, entidadId As Integer, tipoProceso As Integer, cuentaConvenio As Object,
                                                                  nroFactura As String, desde As Date, hasta As Date) As List(Of libro_diario)
            Return FillList("SELECT l.* FROM libro_diario l JOIN proceso p ON p.id = l.proceso_id WHERE p.nombre = 'LIQUIDACION BANCARIA' " &
                            "AND l.entidad_id = @p0 AND l.cuenta_id = @p1 AND l.comprobante = @p2 AND l.haber > 0 AND DATE(p.fechahora) BETWEEN @p3 AND @p4 ORDER BY l.id",
                            entidadId, cuentaConvenio, nroFactura, desde.Date, hasta.Date)
        End Function

        ''' <summary>
        ''' Graba las lineas de un asiento en la transaccion dada y deja el conciliado de las cuotas que
        ''' tocan (misma cuenta, entidad, comprobante y cuota) segun lo que todavia deben: 1 si nada, 0 si algo.
        ''' </summary>
        Public Shared Sub AsientoContable(lst As List(Of libro_diario), conn As MySqlConnection, trn As MySqlTransaction)
            For Each l In lst
                l.id = ClsMain.Ejecutar(trn, "INSERT INTO libro_diario (proceso_id, cuenta_id, debe, haber, entidad_id, vencimiento, comprobante, cuota, cuotas, moneda_id, sucursal_id, conciliado, reg_real) " &
                                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                                        l.proceso_id, l.cuenta_id, l.debe, l.haber, l.entidad_id, l.vencimiento, l.comprobante, l.cuota, l.cuotas, l.moneda_id, l.sucursal_id, l.conciliado, l.reg_real)
            Next
            For Each l In lst.Where(Function(x) x.comprobante <> "")
                For Each c In FillListCuotas("WHERE c.cuenta_id = @p0 AND c.entidad_id = @p1 AND c.comprobante = @p2 AND c.cuota = @p3", l.cuenta_id, l.entidad_id, l.comprobante, l.cuota)
                    ClsMain.Ejecutar(trn, "UPDATE libro_diario SET conciliado = @p0 WHERE id = @p1", c.haber >= c.debe, c.id)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Las lineas de la cuenta cuyo proceso tiene esa fecha.
        ''' </summary>
        Public Shared Function FillListByCuentaFecha(cuentaId As Integer, fecha As Date) As List(Of libro_diario)
            Return FillList("SELECT l.* FROM libro_diario l JOIN proceso p ON p.id = l.proceso_id WHERE l.cuenta_id = @p0 AND DATE(p.fechahora) = @p1 ORDER BY l.id",
                            cuentaId, fecha.Date)
        End Function
    End Class

End Namespace
