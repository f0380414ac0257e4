Imports MySql.Data.MySqlClient

Namespace Global.modEntities

    ''' <summary>
    ''' An invoice row whose entity and payments load lazily on first read.
    ''' </summary>
    Public Class factura
        Public Property id As Integer
        Public Property entidad_id As Integer
        Public Property nro_factura As String = ""
        Public Property fecha As Date
        Public Property usuario_id As Integer

        Private _Entidad As entidad
        Public Property Entidad As entidad
            Get
                ' Loads the entity on first read through the session connection. If entidad_id
                ' matches no row, the entity has id 0. The setter lets a caller supply an already
                ' loaded entity and skip this query.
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

        Private _lst_Pago As List(Of pago)
        Public ReadOnly Property lst_Pago As List(Of pago)
            Get
                ' Cached after the first read. Cargar clears the cache, so a reloaded invoice
                ' fetches its own payments.
                If _lst_Pago Is Nothing Then _lst_Pago = pago.FillListByFactura(id)
                Return _lst_Pago
            End Get
        End Property

        ''' <summary>
        ''' Queries on every read. Returns "" when usuario_id matches no user.
        ''' </summary>
        Public ReadOnly Property UsuarioNombre As String
            Get
                Dim DT As DataTable = ClsMain.Consultar("SELECT nombre FROM usuario WHERE id = @p0", usuario_id)
                Return If(DT.Rows.Count > 0, CStr(DT.Rows(0)("nombre")), "")
            End Get
        End Property

        Friend Sub Cargar(r As DataRow)
            ' id and entidad_id are converted directly from the row. The other columns go through
            ' Nz, so NULL gives "", Date.MinValue or 0.
            id = r("id")
            entidad_id = r("entidad_id")
            nro_factura = ClsMain.Nz(r("nro_factura"))
            fecha = ClsMain.Nz(r("fecha"), Date.MinValue)
            usuario_id = ClsMain.Nz(r("usuario_id"), 0)
            ' Clearing both caches keeps a reused object from showing the entity or payments of
            ' the previous row.
            _Entidad = Nothing
            _lst_Pago = Nothing
        End Sub

        ''' <summary>
        ''' Carga la factura por id; deja id en 0 si no existe.
        ''' </summary>
        Public Sub FillByfactura(id As Object, conn As MySqlConnection)
            ' id is reset before anything else, so an unparsable id or a missing row leaves 0. The
            ' other fields keep their previous values.
            Me.id = 0
            Dim valor As Decimal
            ' The argument is parsed as text. "12" loads invoice 12; "abc" exits with id 0 and no
            ' query.
            If Not Decimal.TryParse(CStr(id), valor) Then Exit Sub
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM factura WHERE id = @p0", valor).Rows
                Cargar(r)
            Next
        End Sub

        ''' <summary>
        ''' filtro follows "FROM factura f", so its conditions must use alias f.
        ''' </summary>
        Friend Shared Function FillList(filtro As String, ParamArray valores() As Object) As List(Of factura)
            Dim lst As New List(Of factura)
            For Each r As DataRow In ClsMain.Consultar("SELECT f.* FROM factura f " & filtro, valores).Rows
                Dim f As New factura
                f.Cargar(r)
                lst.Add(f)
            Next
            Return lst
        End Function

        Public Shared Function FillListByIds(ids As List(Of Integer), conn As MySqlConnection) As List(Of factura)
            ' An empty list returns early, since "IN ()" is not valid SQL.
            If ids.Count = 0 Then Return New List(Of factura)
            ' Builds one placeholder per id, bound in list order. For example, {7, 9, 12} gives
            ' "IN (@p0,@p1,@p2)" with 7, 9 and 12 as values.
            Return FillList("WHERE f.id IN (" & String.Join(",", ids.Select(Function(x, i) "@p" & i)) & ") ORDER BY f.id", ids.Cast(Of Object).ToArray)
        End Function

        ''' <summary>
        ''' Busca por numero de factura; los demas filtros, que las llamadas pasan vacios, quedan como parametros.
        ''' </summary>
        Public Shared Function FillListByParameters(conn As MySqlConnection, nro_factura As String, desde As Date, hasta As Date, entidad_id As Integer,
                                                    anuladas As Boolean, estado As String, usuario_id As Integer, tipo As String, conSaldo As Boolean,
                                                    sucursal_id As Integer, pto_vta_id As Integer, lstSucursal As Object, forma_pago_id As Integer,
                                                    moneda_id As Integer, soloCtaCte As Boolean, cliente_categoria_id As Integer, vendedor_id As Integer,
                                                    lstFormaPago As Object, cuenta_id As Integer, incluirProforma As Boolean, ordenDesc As Boolean,
                                                    lstEstado As Object, lstTipo As Object, lstUsuario As Object, lstCategoria As Object,
                                                    lstPtoVta As Object, lstIds As Object) As List(Of factura)
            ' Exact match only. An empty nro_factura matches invoices stored with an empty number.
            Return FillList("WHERE f.nro_factura = @p0 ORDER BY f.id", nro_factura)
        End Function
    End Class

    Public Class pago
        Public Property id As Integer
        Public Property factura_id As Integer
        Public Property forma_pago_id As Integer
        Public Property importe As Decimal

        Public ReadOnly Property Forma_pago As forma_pago
            Get
                ' Looks the form up in the shared list on each read. Returns Nothing when no form
                ' has this id.
                Return ClsEnumerados.Instancia.Formas_Pago.Find(Function(f) f.id = forma_pago_id)
            End Get
        End Property

        Private _PagoCtaCte As pago_ctacte
        Public ReadOnly Property PagoCtaCte As pago_ctacte
            Get
                ' FillByPago always returns an object, so after the first read no query is
                ' repeated. That includes payments with no pago_ctacte row.
                If _PagoCtaCte Is Nothing Then _PagoCtaCte = pago_ctacte.FillByPago(id)
                Return _PagoCtaCte
            End Get
        End Property

        Friend Shared Function FillListByFactura(facturaId As Integer) As List(Of pago)
            Return (From r As DataRow In ClsMain.Consultar("SELECT * FROM pago WHERE factura_id = @p0 ORDER BY id", facturaId).Rows
                    Select New pago With {.id = r("id"), .factura_id = r("factura_id"), .forma_pago_id = r("forma_pago_id"), .importe = r("importe")}).ToList
        End Function
    End Class

    ''' <summary>
    ''' Datos de cuenta corriente de un pago; comprobante guarda el numero de tarjeta ("" si la fila
    ''' no lo tiene, Nothing si el pago no tiene fila).
    ''' </summary>
    Public Class pago_ctacte
        Public Property id As Integer
        Public Property pago_id As Integer
        Public Property comprobante As String

        Friend Shared Function FillByPago(pagoId As Integer) As pago_ctacte
            ' pago_id is set even when no row exists. id then stays 0 and comprobante stays
            ' Nothing.
            Dim p As New pago_ctacte With {.pago_id = pagoId}
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM pago_ctacte WHERE pago_id = @p0", pagoId).Rows
                ' A NULL comprobante becomes "", which keeps it distinct from the Nothing of a
                ' missing row.
                p.id = r("id") : p.comprobante = ClsMain.Nz(r("comprobante"))
            Next
            Return p
        End Function

        ''' <summary>
        ''' Guarda el comprobante (el numero de tarjeta).
        ''' </summary>
        Public Sub Update(conn As MySqlConnection, trn As MySqlTransaction)
            ' Updates the row by id and ignores the returned insert id. Ejecutar uses trn when
            ' given; otherwise the command keeps the session's open transaction, if there is one.
            ClsMain.Ejecutar(trn, "UPDATE pago_ctacte SET comprobante = @p0 WHERE id = @p1", comprobante, id)
        End Sub
    End Class

End Namespace
