Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Filas de prueba: cada prueba da de alta sus propios clientes, facturas y cuotas.
''' </summary>
Friend Module Datos

    ''' <summary>
    ''' Alta de un cliente (entidad, cliente y categoria) con CBU opcional; devuelve el id de la entidad.
    ''' </summary>
    Function NuevoCliente(ayn As String, dni As Long, Optional cbu As String = "", Optional categoriaId As Integer = 1) As Integer
        Dim entidadId = ClsMain.Ejecutar(Nothing, "INSERT INTO entidad (AyN, nro_documento, cuil, telefono, localidad, observacion) VALUES (@p0, @p1, @p2, '3794-111111', 'CORRIENTES', '')",
                                         ayn, dni, "20-" & dni & "-1")
        Dim clienteId = ClsMain.Ejecutar(Nothing, "INSERT INTO cliente (entidad_id) VALUES (@p0)", entidadId)
        ClsMain.Ejecutar(Nothing, "INSERT INTO cliente_cliente_categoria VALUES (@p0, @p1)", clienteId, categoriaId)
        If cbu <> "" Then ClsMain.Ejecutar(Nothing, "INSERT INTO entidad_cuenta (entidad_id, cbu) VALUES (@p0, @p1)", entidadId, cbu)
        Return entidadId
    End Function

    ''' <summary>
    ''' Alta de una factura pagada en cuenta corriente con la forma de pago dada, y sus cuotas
    ''' (un debe por cuota en la cuenta del convenio). Devuelve la factura.
    ''' </summary>
    Function NuevaFactura(entidadId As Integer, formaPagoId As Integer, importeCuota As Decimal, cuotas As Integer, primerVto As Date,
                          Optional nroTarjeta As String = Nothing) As factura
        Dim cuentaId As Integer = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.id = formaPagoId).cuenta_id
        Dim nro As String = "0001-" & Format(Rnd() * 99999999, "00000000")
        Dim facturaId = ClsMain.Ejecutar(Nothing, "INSERT INTO factura (entidad_id, nro_factura, fecha, usuario_id) VALUES (@p0, @p1, @p2, 1)", entidadId, nro, primerVto)
        Dim pagoId = ClsMain.Ejecutar(Nothing, "INSERT INTO pago (factura_id, forma_pago_id, importe) VALUES (@p0, @p1, @p2)", facturaId, formaPagoId, importeCuota * cuotas)
        ClsMain.Ejecutar(Nothing, "INSERT INTO pago_ctacte (pago_id, comprobante) VALUES (@p0, @p1)", pagoId, nroTarjeta)
        Dim procesoId = ClsMain.Ejecutar(Nothing, "INSERT INTO proceso (nombre, fechahora, factura_id) VALUES ('FACTURA', NOW(), @p0)", facturaId)
        For c As Integer = 1 To cuotas
            ClsMain.Ejecutar(Nothing, "INSERT INTO libro_diario (proceso_id, cuenta_id, debe, haber, entidad_id, vencimiento, comprobante, cuota, cuotas, moneda_id, sucursal_id, conciliado) " &
                             "VALUES (@p0, @p1, @p2, 0, @p3, @p4, @p5, @p6, @p7, 1, 1, 0)", procesoId, cuentaId, importeCuota, entidadId, primerVto.AddMonths(c - 1), nro, c, cuotas)
        Next
        Dim fac As New factura
        fac.FillByfactura(facturaId, Nothing)
        Return fac
    End Function

    ''' <summary>
    ''' Ejecuta la accion cerrando los dialogos modales (MessageBox) que abra, para que la prueba no
    ''' quede esperando una respuesta. Con responder, es este el que atiende cada dialogo.
    ''' </summary>
    Sub SinDialogos(accion As Action, Optional responder As Action(Of Form) = Nothing)
        Dim t As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                   If responder Is Nothing Then f.Close() Else responder(f)
                               Next
                           End Sub
        t.Start()
        Try
            accion()
        Finally
            t.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Llama a un miembro privado de la clase (los lectores de ClsRendiciones).
    ''' </summary>
    Function Invocar(obj As Object, metodo As String, ParamArray args() As Object) As Object
        Return obj.GetType.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(obj, args)
    End Function

End Module
