Imports MySql.Data.MySqlClient

Namespace Global.modEntities

    ''' <summary>
    ''' Agrupa las lineas de un asiento; el de una factura guarda sus cuotas.
    ''' </summary>
    Public Class proceso
        Public Property id As Integer
        Public Property nombre As String = ""
        Public Property tipo As String = ""
        Public Property fechahora As Date
        Public Property observacion As String = ""
        ''' <summary>
        ''' Zero means no factura: InsertConFecha writes it as NULL, and FillByProceso reads a NULL
        ''' back through Nz with 0.
        ''' </summary>
        Public Property factura_id As Integer

        ''' <summary>
        ''' Passing Nothing for factura leaves factura_id at 0 and the Factura property unloaded.
        ''' fechahora is not set here, so a caller assigns it before InsertConFecha, or Date's
        ''' default value is written.
        ''' </summary>
        Public Sub New(nombre As String, tipo As String, factura As factura, observacion As String)
            Me.nombre = nombre
            Me.tipo = tipo
            Me.observacion = observacion
            If factura IsNot Nothing Then
                factura_id = factura.id
                _Factura = factura
            End If
        End Sub

        Private _Factura As factura
        Public ReadOnly Property Factura As factura
            Get
                ' Loaded on first read. A proceso built from an object reuses that object. One
                ' filled by FillByProceso loads a new factura from factura_id and keeps it for
                ' later reads, so changing factura_id after the first read is not reflected.
                If _Factura Is Nothing Then
                    _Factura = New factura
                    _Factura.FillByfactura(factura_id, Nothing)
                End If
                Return _Factura
            End Get
        End Property

        Friend Shared Function FillByProceso(id As Integer) As proceso
            Dim p As New proceso("", "", Nothing, "")
            ' If no row matches, the blank proceso comes back with id 0 and no error. If several
            ' rows matched, the last one's values would win.
            For Each r As DataRow In ClsMain.Consultar("SELECT * FROM proceso WHERE id = @p0", id).Rows
                p.id = r("id") : p.nombre = r("nombre") : p.tipo = ClsMain.Nz(r("tipo"))
                p.fechahora = r("fechahora") : p.observacion = ClsMain.Nz(r("observacion")) : p.factura_id = ClsMain.Nz(r("factura_id"), 0)
            Next
            Return p
        End Function

        ''' <summary>
        ''' Graba el proceso con su fechahora en la transaccion dada y toma el id nuevo. Sin factura,
        ''' factura_id queda en NULL.
        ''' </summary>
        Public Sub InsertConFecha(conn As MySqlConnection, trn As MySqlTransaction)
            id = ClsMain.Ejecutar(trn, "INSERT INTO proceso (nombre, tipo, fechahora, observacion, factura_id) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                  nombre, tipo, fechahora, observacion, If(factura_id = 0, Nothing, CObj(factura_id)))
        End Sub
    End Class

    ''' <summary>
    ''' Una linea de rendicion procesada.
    ''' </summary>
    Public Class rendicion_proceso
        Public Property id As Integer
        Public Property factura_id As Integer
        Public Property entidad_id As Integer
        Public Property proceso_id As Integer
        Public Property cuenta_id As Integer
        Public Property fecha_hora As Date
        Public Property fecha_rendicion As Date
        Public Property respuesta As String = ""
        Public Property cbu As String = ""
        Public Property nro_tarjeta As String = ""
        Public Property importe As Decimal
        Public Property adicional As String = ""

        ''' <summary>
        ''' Each call rebuilds adicional from its current text through Adicionales.Escribir, so the
        ''' value reaches the table only if this is called before Insert.
        ''' </summary>
        Public Sub setAdicional(clave As String, valor As Object)
            adicional = Adicionales.Escribir(adicional, clave, valor)
        End Sub

        Public Sub Insert(trn As MySqlTransaction)
            ' Writes every field as it stands, with 0 for any id left unset, and then replaces id
            ' with what Ejecutar returns.
            id = ClsMain.Ejecutar(trn, "INSERT INTO rendicion_proceso (factura_id, entidad_id, proceso_id, cuenta_id, fecha_hora, fecha_rendicion, respuesta, cbu, nro_tarjeta, importe, adicional) " &
                                  "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                                  factura_id, entidad_id, proceso_id, cuenta_id, fecha_hora, fecha_rendicion, respuesta, cbu, nro_tarjeta, importe, adicional)
        End Sub
    End Class

    ''' <summary>
    ''' Filtro de busqueda de facturas.
    ''' </summary>
    Public Class FiltroFactura
        Public Property cuenta_id As String = ""

        ''' <summary>
        ''' True cuando algun pago de la factura es de la forma de pago de la cuenta convenio cuenta_id.
        ''' </summary>
        Public Function CompareSearchFactura(f As factura) As Boolean
            ' Compared as text against CStr of the pago's cuenta_id, so "12" matches a forma de
            ' pago whose cuenta_id is 12. A factura with no pagos never matches, because Any on an
            ' empty list is False.
            Return f.lst_Pago.Any(Function(p) CStr(p.Forma_pago.cuenta_id) = cuenta_id)
        End Function
    End Class

End Namespace
