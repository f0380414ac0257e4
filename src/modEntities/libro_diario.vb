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

        Public Shared Function FillListByCuotasCliente(conn As MySqlConnection, entidadId As Integer, desde As Object, soloPendientes As Boolean,
                                                       nroFactura As String, sucursales As List(Of sucursal), hasta As Object, cuentaId As Object,
                                                       monedaId As Object, procesoId As Integer, incluirAnuladas As Boolean, conPagado As Boolean) As List(Of libro_diario)
            Throw New NotImplementedException("Issue 4: Rendiciones, asentar las respuestas")
        End Function

        Public Shared Function GetAsientoPagoParaProcesoRevercion(conn As MySqlConnection, entidadId As Integer, dias As Integer, cuentaConvenio As Object,
                                                                  nroFactura As String, desde As Date, hasta As Date) As List(Of libro_diario)
            Throw New NotImplementedException("Issue 4: Rendiciones, asentar las respuestas")
        End Function

        Public Shared Sub AsientoContable(lst As List(Of libro_diario), conn As MySqlConnection, trn As MySqlTransaction)
            Throw New NotImplementedException("Issue 4: Rendiciones, asentar las respuestas")
        End Sub

        Public Shared Function FillListByCuentaFecha(cuentaId As Integer, fecha As Date) As List(Of libro_diario)
            Throw New NotImplementedException("Issue 4: Rendiciones, asentar las respuestas")
        End Function
    End Class

End Namespace
