' Turns bank collection-response records, held in lstArchivoRespBco, into accounting entries.
' ImportarArchivoSuperville parses one fixed-width response line into an ArchivoRespBco and
' appends it to that list, so it must run before ProcesarRptaBco. ProcesarRptaBco works through
' each collection account and rendition date. For each pair it creates a proceso, applies every
' grouped payment to the invoice's open installments or mirrors earlier payment lines for a
' reversion, records a rendicion_proceso, and adds a balancing line before posting the journal
' through libro_diario.AsientoContable. Amounts left over after paying the installments go through
' GeneraSaldoFavor and CargarListaSaldoFavor, which fill the journal and lstSaldoAFavor. Database
' writes share the getConn connection and the gettrn transaction.
Imports System.Runtime.InteropServices
Imports MySql.Data.MySqlClient
Imports modEntities
Imports modFunciones

Partial Friend Class ClsRendiciones
    Inherits ClsMain

#Region "Metodos y Funciones"

#Region "Metodos BCO NACION"

    ''' <summary>
    ''' TotalCobrado is ByRef and grows by the net haber minus debe of each journal posted here.
    ''' strErroresReversion gets one line for each reversion whose paid installments could not be
    ''' found, so the caller can log them, for example through GuardarArchivoLog.
    ''' </summary>
    Public Sub ProcesarRptaBco(ByRef TotalCobrado As Decimal, Optional ByRef strErroresReversion As String = "")
        Try
            'vuelvo mas fácil el movimiento de la rendición primero separando
            'en base a la forma de pago 
            For Each FormaPago In lstArchivoRespBco.Where(Function(l) l.Confirmado = "SI").Select(Function(l) l.CuentaConvenio).Distinct()

                ' Accounts are taken only from confirmed records, but the per-date lists below
                ' also include that account's unconfirmed records. If no payment method has this
                ' cuenta_id, Find returns Nothing, reading nombre throws, and the whole run ends
                ' in the Catch.
                Dim NombreFormaPago As String = ClsEnumerados.Instancia.Formas_Pago.Find(Function(f) f.cuenta_id = FormaPago).nombre
                'Luego hay que separar por fecha y generar un libro diario por fecha

                Dim ListaFechas As List(Of Date) = lstArchivoRespBco.OrderBy(Function(l) l.FechaRendicion).Select(Function(l) l.FechaRendicion).Distinct().ToList()

                'luego procedemos a generar el proceso y el libro diario por cada fecha

                For Each Fecha In ListaFechas
                    Dim ListaTrabajo As New List(Of ArchivoRespBco)

                    ' ListaFechas holds dates from every account, so some account/date pairs have
                    ' no records; the check below skips them and no empty proceso is created.
                    ListaTrabajo = lstArchivoRespBco.Where(Function(a) a.CuentaConvenio = FormaPago And a.FechaRendicion = Fecha).ToList

                    If ListaTrabajo.Count = 0 Then Continue For
                    ' One proceso per account/date pair, stamped with the rendition date by
                    ' InsertConFecha. Its id links every journal line and every rendicion_proceso
                    ' written for the pair.
                    Dim proc As New proceso("LIQUIDACION BANCARIA", "", Nothing, "")
                    proc.fechahora = ListaTrabajo.First.FechaRendicion
                    proc.observacion = "Liquidación bancaria correspondiente a la forma de pago " & NombreFormaPago & " " & "Procesado: " & FechaHora.ToString
                    proc.InsertConFecha(getConn, gettrn)

                    ' The journal list is reset for each pair, so each AsientoContable call posts
                    ' only that pair's lines plus its balancing line.
                    lstLibroDiario = New List(Of libro_diario)
                    ' Records with the same invoice number, entity id and confirmation status
                    ' collapse into one row. Amounts are summed and the other fields come from the
                    ' first record. Example: two confirmed records of 100 and 50 for one invoice
                    ' become one row with TotalImporte 150. EsUnaReversion is read only from the
                    ' first record of the group.
                    Dim ListaAgrupada = (From a In ListaTrabajo
                                         Group By nro_factura = a.Factura.nro_factura,
                                                  id = a.Entidad.id,
                                                  Confirmado = a.Confirmado
                                         Into Group).Select(Function(a) New With {
                                                    .TotalImporte = a.Group.Sum(Function(x) x.Importe),
                                                    .Entidad = a.Group.First.Entidad,
                                                    .Factura = a.Group.First.Factura,
                                                    .NombreArchivo = a.Group.First.NombreArchivo,
                                                    .FechaRendicion = a.Group.First.FechaRendicion,
                                                    .Cbu = a.Group.First.Cbu,
                                                    .NroTarjeta = a.Group.First.NroTarjeta,
                                                    .DescripcionConfirmacion = a.Group.First.DescripcionConfirmacion,
                                                    .CuentaConvenio = a.Group.First.CuentaConvenio,
                                                    .Confirmado = a.Group.First().Confirmado,
                                                    .EsUnaReversion = a.Group.First().EsUnaReversion
                                                     })


                    For Each ObjArchivoRespBco In ListaAgrupada
                        If Not ObjArchivoRespBco.EsUnaReversion Then
                            ' Unconfirmed or non-positive payments create no journal lines, but
                            ' they still reach the rendicion_proceso insert below.
                            If ObjArchivoRespBco.Confirmado = "SI" AndAlso ObjArchivoRespBco.TotalImporte > 0 Then

                                Dim ImportePagado As Decimal = ObjArchivoRespBco.TotalImporte

                                Dim lstLibroDiarioFactura As New List(Of libro_diario)

                                'buscar las cuotas pendientes de la factura del cliente

                                With ClsVariablesSesion.Instancia

                                    lstLibroDiarioFactura = libro_diario.FillListByCuotasCliente(.getConn, ObjArchivoRespBco.Entidad.id, Nothing, False, ObjArchivoRespBco.Factura.nro_factura, ClsEnumerados.Instancia.lst_Sucursal, Nothing, Nothing, Nothing, 0, False, True)

                                End With

                                ' Only installments not yet reconciled and with a positive debe
                                ' can take the payment.
                                lstLibroDiarioFactura = lstLibroDiarioFactura.FindAll(Function(f) f.conciliado = False AndAlso f.debe > 0)


                                'si las hay, aplicamos el pago a cada cuota
                                If lstLibroDiarioFactura.Count > 0 Then
                                    ' Installments are paid in list order. Each one's outstanding
                                    ' amount is debe minus haber. Example: a payment of 150 over
                                    ' outstanding amounts of 100 and 80 gives haber 100 (leaving
                                    ' 50), then haber 50 (leaving 0), and the loop then stops.
                                    For Each ObjLibroDiario In lstLibroDiarioFactura
                                        If ImportePagado > 0 Then
                                            Dim Cta As New libro_diario
                                            With Cta
                                                .proceso_id = proc.id
                                                .cuenta_id = ObjLibroDiario.cuenta_id
                                                .debe = 0
                                                If ImportePagado >= ObjLibroDiario.debe - ObjLibroDiario.haber Then
                                                    .haber = ObjLibroDiario.debe - ObjLibroDiario.haber
                                                    ImportePagado -= (ObjLibroDiario.debe - ObjLibroDiario.haber)
                                                Else
                                                    .haber = ImportePagado
                                                    ImportePagado -= (ImportePagado)
                                                End If
                                                .entidad_id = ObjLibroDiario.entidad_id
                                                .vencimiento = ObjLibroDiario.vencimiento
                                                .comprobante = ObjLibroDiario.comprobante
                                                .cuota = ObjLibroDiario.cuota
                                                .cuotas = ObjLibroDiario.cuotas
                                                .moneda_id = ObjLibroDiario.moneda_id
                                                .sucursal_id = ObjLibroDiario.sucursal_id
                                                ' The new line keeps the installment's conciliado
                                                ' flag, which the filter above guarantees is False.
                                                .conciliado = ObjLibroDiario.conciliado
                                            End With

                                            lstLibroDiario.Add(Cta)

                                        Else
                                            Exit For
                                        End If
                                    Next

                                    'si queda algo pendiente, se genera saldo a favor
                                    If ImportePagado > 0 Then
                                        ' Whatever the installments did not absorb is credited to
                                        ' the collection account. Example: 150 paid against a
                                        ' single open 100 leaves 50 as saldo a favor.
                                        GeneraSaldoFavor(lstLibroDiario, proc, ObjArchivoRespBco.Entidad, ImportePagado, FechaHoy, FormaPago)
                                        'y lo guardamos para generar un recibo emitido mas adelante.
                                        CargarListaSaldoFavor(ObjArchivoRespBco.Entidad, ObjArchivoRespBco.Factura, ImportePagado)
                                    End If

                                Else
                                    ' The invoice has no open installment, so the whole payment
                                    ' becomes saldo a favor.
                                    GeneraSaldoFavor(lstLibroDiario, proc, ObjArchivoRespBco.Entidad, ImportePagado, FechaHoy, FormaPago)
                                    'y lo guardamos para generar un recibo emitido mas adelante.
                                    CargarListaSaldoFavor(ObjArchivoRespBco.Entidad, ObjArchivoRespBco.Factura, ImportePagado)

                                End If
                            End If
                        Else
                            Dim FechaDesde As Date = ObjArchivoRespBco.FechaRendicion
                            ' All of ListaTrabajo shares one rendition date, so the search window
                            ' runs from that date to 20 days after it.
                            Dim FechaHasta As Date = ListaTrabajo.First.FechaRendicion.AddDays(20)
                            Dim lstCuotaPagas As List(Of libro_diario) = libro_diario.GetAsientoPagoParaProcesoRevercion(ClsVariablesSesion.Instancia.getConn, ObjArchivoRespBco.Entidad.id, 63, FormaPago, ObjArchivoRespBco.Factura.nro_factura, FechaDesde, FechaHasta)
                            If lstCuotaPagas.Count <> 0 Then
                                Dim Cta As libro_diario

                                For Each ObjLibroDiario In lstCuotaPagas
                                    Cta = New libro_diario
                                    With Cta
                                        .proceso_id = proc.id
                                        .cuenta_id = ObjLibroDiario.cuenta_id
                                        ' Each paid line is mirrored: its haber becomes a debe on
                                        ' the same account and installment, which reopens the
                                        ' amount that was paid. reg_real is carried over only on
                                        ' this path.
                                        .debe = ObjLibroDiario.haber
                                        .haber = 0
                                        .entidad_id = ObjLibroDiario.entidad_id
                                        .vencimiento = ObjLibroDiario.vencimiento
                                        .comprobante = ObjLibroDiario.comprobante
                                        .cuota = ObjLibroDiario.cuota
                                        .cuotas = ObjLibroDiario.cuotas
                                        .moneda_id = ObjLibroDiario.moneda_id
                                        .sucursal_id = ObjLibroDiario.sucursal_id
                                        .conciliado = ObjLibroDiario.conciliado
                                        .reg_real = ObjLibroDiario.reg_real
                                    End With
                                    lstLibroDiario.Add(Cta)
                                Next

                            Else
                                ' The group is reported and skipped with Continue For, so no
                                ' rendicion_proceso is written for it.
                                strErroresReversion &= $"- No se pudo encontrar la cuota a revertir del cliente {ObjArchivoRespBco.Entidad.AyN} - comprobante: {ObjArchivoRespBco.Factura.nro_factura} (Id. Fac.: {ObjArchivoRespBco.Factura.id}){vbNewLine}"
                                Continue For
                            End If
                        End If

                        ' Every group that got this far gets one rendicion_proceso row, including
                        ' unconfirmed ones, and it is inserted in the same transaction as the
                        ' journal.
                        Dim objRendicionProc As New rendicion_proceso

                        With objRendicionProc
                            .factura_id = ObjArchivoRespBco.Factura.id
                            .entidad_id = ObjArchivoRespBco.Entidad.id
                            .fecha_hora = FechaHora
                            .respuesta = ObjArchivoRespBco.DescripcionConfirmacion
                            .fecha_rendicion = ObjArchivoRespBco.FechaRendicion
                            .cbu = ObjArchivoRespBco.Cbu
                            .nro_tarjeta = ObjArchivoRespBco.NroTarjeta
                            .cuenta_id = ObjArchivoRespBco.CuentaConvenio
                            .setAdicional("archivo_nombre", ObjArchivoRespBco.NombreArchivo)
                            .setAdicional("confirmado", ObjArchivoRespBco.Confirmado)
                            ' The reversion flag is stored as 1 or 0 in the additional data.
                            .setAdicional("es_reversion", IIf(ObjArchivoRespBco.EsUnaReversion, 1, 0))
                            .importe = ObjArchivoRespBco.TotalImporte
                            .proceso_id = proc.id
                            .Insert(gettrn)
                        End With


                    Next

                    ' Payments add haber and reversions add debe, so the net can be negative.
                    ' Example: 150 collected and 40 reversed gives 110, and the balancing line
                    ' takes debe 110. A net of -40 gives haber 40, and a net of 0 leaves both
                    ' sides at 0.
                    Dim TotalFactura = lstLibroDiario.Sum(Function(l) l.haber - l.debe)
                    Dim CtaCred As New libro_diario
                    With CtaCred
                        .proceso_id = proc.id
                        ' The balancing account is read from the first record of the pair only.
                        .cuenta_id = ListaTrabajo.First.CuentaCredito
                        If TotalFactura > 0 Then
                            .debe = TotalFactura
                        Else
                            .haber = Math.Abs(TotalFactura)
                        End If
                        .entidad_id = ClsVariablesSesion.Instancia.Sucursal.entidad_id
                        .vencimiento = FechaHoy
                        .moneda_id = ClsEnumerados.Instancia.lst_Moneda.First.id
                        .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                        .conciliado = True
                    End With
                    lstLibroDiario.Add(CtaCred)
                    ' The journal is posted even when the only line in it is the balancing line,
                    ' as happens when every group was unconfirmed.
                    libro_diario.AsientoContable(lstLibroDiario, getConn, gettrn)
                    TotalCobrado += TotalFactura
                Next
            Next

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adds one haber line for the given amount on the given account, marked reconciled and in the
    ''' first listed currency. Its only effect is on the list passed in.
    ''' </summary>
    Private Sub GeneraSaldoFavor(ByVal lstDiario As List(Of libro_diario), ByVal Proc As proceso, ByVal Entidad As entidad, ByVal Importe As Decimal, ByVal Vencimiento As Date, ctaconvenio As Integer)
        Dim Cta As New libro_diario
        With Cta
            .proceso_id = Proc.id
            .cuenta_id = ctaconvenio
            .debe = 0
            .haber = Importe
            .entidad_id = Entidad.id
            .vencimiento = Vencimiento
            .moneda_id = ClsEnumerados.Instancia.lst_Moneda.First.id
            .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
            .conciliado = True
        End With
        lstDiario.Add(Cta)
    End Sub

    ''' <summary>
    ''' Reuses ArchivoRespBco as a holder and fills only Entidad, Factura and Importe, then queues
    ''' it in lstSaldoAFavor for the later receipt.
    ''' </summary>
    Private Sub CargarListaSaldoFavor(ByVal Entidad As entidad, ByVal Factura As factura, ByVal importe As Decimal)
        Dim Objeto As New ArchivoRespBco
        Objeto.Entidad = Entidad
        Objeto.Factura = Factura
        Objeto.Importe = importe
        lstSaldoAFavor.Add(Objeto)
    End Sub

    ''' <summary>
    ''' Returns True when the account whose id matches Ctabco already has journal lines dated
    ''' Vencimiento. First throws if no account matches.
    ''' </summary>
    Public Function Arch_procesado(ByVal Vencimiento As Date, ByVal Ctabco As String) As Boolean
        Dim Cta As cuenta = (From c In ClsEnumerados.Instancia.Cuentas
                             Where c.id = Ctabco).ToList.First
        If libro_diario.FillListByCuentaFecha(Cta.id, Vencimiento).Count > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Parses one fixed-width line. The customer identifier is at offset 58 (22 chars), the voucher
    ''' at 88 (15 chars), the amount at 103 (10 digits) and the status code at 173 (3 chars). A
    ''' record is queued only when the customer is found.
    ''' </summary>
    Private Sub ImportarArchivoSuperville(linea As String, archivoNombre As String)
        Dim objArchivo As New ArchivoRespBco
        With objArchivo
            .NombreArchivo = archivoNombre

            Dim Entidad As New entidad
            Dim ClienteCuit As String = linea.Substring(58, 22).Trim

            Entidad.FillByEntidad(ClienteCuit, getConn)

            If Not Entidad Is Nothing AndAlso Entidad.id > 0 Then
                .Entidad = Entidad

                ' A customer account whose v_cbuBanco equals "027" is preferred, otherwise the
                ' first account is used. First throws when the customer has no accounts.
                If .Entidad.lstEntidadCuenta.Exists(Function(x) x.v_cbuBanco = "027") Then
                    .Cbu = .Entidad.lstEntidadCuenta.Find(Function(x) x.v_cbuBanco = "027").cbu
                Else
                    .Cbu = .Entidad.lstEntidadCuenta.First.cbu
                End If
                ' Both accounts come from parametro.GetValor, which is called with a key, a
                ' literal fallback value and a description.
                .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_BCO_SUPERVILLE", "11410036", "CUENTA CONVENIO BCO PATAGONIA PARA CTA CTE")
                .CuentaCredito = parametro.GetValor("CTA_CREDITO_BCONACION", "11210020", "CUENTA CREDITO BCO PATAGONIA PARA LA RENDICION")
                .DescripcionConvenio = "BCO SUPERVILLE"
                ' The field is converted implicitly to Decimal and then divided by 100. Example:
                ' "0000012345" becomes 12345 and then 123.45.
                .Importe = linea.Substring(103, 10)
                .Importe /= 100
                Dim Factura As New factura
                Dim ComprobanteNro As String = linea.Substring(88, 15)
                ' Only the text after the first "-" is kept. Without a dash, IndexOf returns -1,
                ' so Substring(0) keeps the whole field.
                ComprobanteNro = ComprobanteNro.Substring(ComprobanteNro.IndexOf("-") + 1)

                Factura.FillByfactura(ComprobanteNro, getConn)

                If Not Factura Is Nothing AndAlso Factura.id > 0 Then
                    .FacturaId = Factura.id
                    .Factura = Factura
                    .CodigoConfirmacion = linea.Substring(173, 3)
                    .FechaRendicion = FechaHoy
                    ' Only status "ACE" counts as confirmed. Any other code gets its text from
                    ' SeleccionarErrorBcos.
                    If .CodigoConfirmacion = "ACE" Then
                        .Confirmado = "SI"
                    Else
                        .Confirmado = "NO"
                        .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion)
                    End If
                Else
                    ' When the invoice is not found, the record is still queued, unconfirmed, with
                    ' code R999 and the voucher number appended to the description.
                    .CodigoConfirmacion = "R999"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion) & " (" & ComprobanteNro & ")"
                    .FechaRendicion = FechaHoy

                End If

                lstArchivoRespBco.Add(objArchivo)

            Else
                ' When the customer is unknown, nothing is queued. The message and the raw line
                ' are appended to a text file on the desktop.
                Dim strError As String = "Falta dar de alta el cliente CBU Nº: " & ClienteCuit
                .ErrorEntidad = "SI"
                ' Slashes and colons are taken out of the date text so that it can form part of a
                ' file name.
                Dim nomArchivo As String = ("Errores_" & FechaHoy.ToString.Replace("/", "-").Replace(":", "") & ".txt")
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop + "/" + nomArchivo, strError + vbNewLine + linea + vbNewLine + vbNewLine, True)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Este metodo se usa cuando se producen reversas no realizadas
    ''' Debido a que la factura no esta en la cuenta corriente del cliente
    ''' </summary>
    ''' <param name="strLog"></param>
    Public Sub GuardarArchivoLog(strLog As String)
        Dim DirectorioGuardar = My.Computer.FileSystem.SpecialDirectories.Desktop
        ' The file name carries only the current day, so every log written on one day goes to the
        ' same file.
        Dim NombreGuardar = $"{DateTime.Now.ToString("dd-MM-yyyy")} REVERSIONES_NO_REALIZADAS.txt"

        FuncUtiles.CrearArchivoTxt(False, "", DirectorioGuardar, $"{strLog} {vbNewLine}", NombreGuardar, ".txt", Nothing, False, True, "")

    End Sub

#End Region

#End Region

End Class
