' Builds the in-memory list of card payment responses from the database: one query joins invoices,
' payments, entities and card records, and each returned row becomes an ArchivoRespBco. For every
' row it also loads the full invoice and its entity, takes the account from the invoice's first
' payment, and reads the credit account parameter. Rows are numbered in query order starting at 1.
Imports MySql.Data.MySqlClient
Imports modEntities
Imports modEntities.ClsMain
Partial Friend Class ClsRendiciones
    Inherits modEntities.ClsMain

    Public Sub CargarTablaMigracion()
        ' The list is recreated on every call, so results from an earlier load are discarded
        ' rather than appended to.
        lstArchivoRespBco = New List(Of ArchivoRespBco)
        Using COM As New MySqlCommand

            With COM
                ' The card record is matched by the card folio, or by ticket_proforma when there
                ' is no folio. Because the WHERE clause tests v.Importe, rows without a card match
                ' are dropped despite the LEFT JOIN. The amount test requires Importe times
                ' DatoOpcional2 to equal the payment, for example 500 × 3 = 1500.
                .CommandText = "SELECT v.DatoOpcional as 'Dato Opcional',v.DatoOpcional2 as 'Dato Opcional 2',f.id as 'ID User',v.NroTarjeta as 'Nro Tarjeta',v.Importe, v.Aplicado as Aplicado,Observaciones  FROM factura f JOIN pago pg ON pg.factura_id = f.id JOIN forma_pago fp ON fp.id = pg.forma_pago_id JOIN pago_ctacte pc ON pc.pago_id = pg.id JOIN entidad e on e.id = f.entidad_id LEFT JOIN tarjetaclientes t ON t.DNI = e.nro_documento left join tarjetavisa v on v.IDUSER = IFNULL(t.Folio,f.ticket_proforma) WHERE pg.forma_pago_id IN (10,11,20,21,22,24,23)  AND v.Importe * v.DatoOpcional2 = pg.importe AND f.id <> 13193 AND ISNULL(f.anulado)" 'Periodico Tarjeta Visa
                .Connection = ClsVariablesSesion.Instancia.getConn
                Dim DtA As New MySqlDataAdapter(COM), DT As New DataTable

                DtA.Fill(DT)
                ' Row counter stored as text, so the third row gets NroFila "3".
                Dim NroFila As Integer = 1
                If DT.Rows.Count > 0 Then
                    For Each MiRow As DataRow In DT.Rows

                        Dim NewArc As New ArchivoRespBco
                        With NewArc
                            Dim FacturaFila As New factura

                            .FechaRendicion = FechaHoy
                            .NroFila = CStr(NroFila)

                            ' Missing optional data is stored as "0" instead of an empty string.
                            If MiRow("Dato Opcional") IsNot DBNull.Value Then
                                .Opcional1 = CStr(MiRow("Dato Opcional"))
                            Else
                                .Opcional1 = "0"
                            End If


                            If MiRow("Dato Opcional 2") IsNot DBNull.Value Then
                                .Opcional2 = CStr(MiRow("Dato Opcional 2"))
                            Else
                                .Opcional2 = "0"
                            End If

                            .FacturaId = CStr(MiRow("ID User"))


                            ' Each row issues its own invoice query, so the number of queries
                            ' grows with the number of rows.
                            FacturaFila.FillByfactura(.FacturaId, ClsVariablesSesion.Instancia.getConn)
                            .Factura = FacturaFila
                            ' First throws if the loaded invoice has no payments; only the first
                            ' payment's account is used.
                            .CuentaConvenio = FacturaFila.lst_Pago.First.Forma_pago.cuenta_id
                            .CuentaCredito = parametro.GetValor("CTA_CREDITO_TARJETA", "11210002", "CUENTA CREDITO DONDE LE DEPOSITAN LAS RENDICIONES DE LAS TARJETAS")

                            If MiRow("Nro Tarjeta") IsNot DBNull.Value Then
                                .NroTarjeta = CStr(MiRow("Nro Tarjeta"))
                            Else
                                .NroTarjeta = ""
                            End If

                            If MiRow("Importe") IsNot DBNull.Value Then
                                .Importe = CDec(MiRow("Importe"))
                            Else
                                .Importe = 0
                            End If

                            If MiRow("Observaciones") IsNot DBNull.Value Then
                                .DescripcionConfirmacion = CStr(MiRow("Observaciones"))
                            Else
                                .DescripcionConfirmacion = ""
                            End If

                            If MiRow("Aplicado") IsNot DBNull.Value Then
                                ' Only the exact text "Yes" maps to "SI"; any other non-null value
                                ' becomes "NO".
                                .Confirmado = CStr(IIf(MiRow("Aplicado") = "Yes", "SI", "NO"))
                            Else
                                .Confirmado = ""
                            End If

                            ' Depends on Factura being loaded above, since entidad_id is read from
                            ' it.
                            .Entidad.FillByEntidad(.Factura.entidad_id, ClsVariablesSesion.Instancia.getConn)

                        End With
                        lstArchivoRespBco.Add(NewArc)

                        NroFila += 1
                    Next
                End If
            End With
        End Using

    End Sub

End Class
