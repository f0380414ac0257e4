' Turns single fixed-width lines from bank and card debit response files into ArchivoRespBco
' records and appends them to the shared lstArchivoRespBco list. Each importer slices fixed
' character positions from the line, looks up the invoice (and, for some layouts, the client or
' account) through getConn, fills the accounting accounts from parametro, the amount and the
' response code, and marks the record confirmed only when the code is "000". Rejection codes,
' including the internal R997 to R999 ones the importers produce themselves, get their text from
' SeleccionarErrorBcos. Callers invoke one importer per line.
Imports modEntities

Partial Class ClsRendiciones
    Inherits ClsMain
    ''' <summary>
    ''' Expects a line at least 94 characters long, because the date slice reads up to offset 93;
    ''' shorter lines make Substring throw. Unlike the other importers, the client is resolved
    ''' first, and a line whose client is missing or has no account is written to a desktop error
    ''' file instead of being added to lstArchivoRespBco.
    ''' </summary>
    Private Sub ImportarArchivoBancoEntreRios(linea As String, archivoNombre As String)
        Dim ArchivoRespBcoClass As New ArchivoRespBco
        With ArchivoRespBcoClass
            .NombreArchivo = archivoNombre
            Dim entidadClass As New entidad
            ' The 22-character field at offset 54 identifies the client; the error message further
            ' down calls it the client's CBU.
            Dim entidadId As String = linea.Substring(54, 22).Trim()
            entidadClass.FillByEntidad(entidadId, getConn)

            If Not entidadClass Is Nothing AndAlso entidadClass.id > 0 Then
                .Entidad = entidadClass

                If .Entidad.lstEntidadCuenta.Any Then
                    ' The record's CBU comes from the client's first stored account, not from the
                    ' line.
                    .Cbu = .Entidad.lstEntidadCuenta.First().cbu
                    .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_BCO_ENTRERIOS", "11410037", "CUENTA CONVENIO BCO ENTRE RIOS PARA CTA CTE")
                    .CuentaCredito = parametro.GetValor("CTA_CREDITO_BCO_ENTRERIOS", "11210037", "CUENTA CREDITO BCO ENTRE RIOS PARA LA RENDICION")
                    .DescripcionConvenio = "BCO ENTRE RIOS"
                    ' The 14-character field holds the amount in cents, so "00000000012345"
                    ' becomes 123.45 after the division on the next line.
                    .Importe = linea.Substring(25, 14)
                    .Importe = .Importe / 100

                    Dim facturaCLass As New factura
                    Dim facturaId As String = linea.Substring(39, 14).Trim
                    ' Keeps only the text after the first dash: "0001-00001234" gives "00001234".
                    ' Without a dash IndexOf returns -1, so the start becomes 0 and the whole
                    ' trimmed field is kept.
                    facturaId = facturaId.Substring(facturaId.IndexOf("-") + 1)
                    facturaCLass.FillByfactura(facturaId, getConn)

                    If Not facturaCLass Is Nothing AndAlso facturaCLass.id > 0 Then
                        .FacturaId = facturaCLass.id
                        .Factura = facturaCLass
                        'CONVENIO 3 BCO ENTRE RIOS
                        .CodigoConfirmacion = linea.Substring(76, 3)
                        ' Only code "000" counts as paid. In that case the payment date is read
                        ' from the line as YYYYMMDD at offset 86. Any other code is a rejection
                        ' dated today.
                        If .CodigoConfirmacion = "000" Then
                            Dim anio As String = linea.Substring(86, 4)
                            Dim mes As String = linea.Substring(90, 2)
                            Dim dia As String = linea.Substring(92, 2)
                            If dia.Length > 0 And mes.Length > 0 And anio.Length > 0 Then
                                Try
                                    ' DateSerial rolls out-of-range parts forward, so a month of
                                    ' 13 lands in the next year. Text that cannot be converted to
                                    ' a number throws, and the Catch falls back to FechaHoy.
                                    .FechaRendicion = DateSerial(anio, mes, dia)
                                Catch ex As Exception
                                    .FechaRendicion = FechaHoy
                                End Try
                            Else
                                .FechaRendicion = FechaHoy
                            End If
                            .Confirmado = "SI"
                        Else
                            .Confirmado = "NO"
                            .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion)
                            .FechaRendicion = FechaHoy
                        End If
                    Else
                        ' R999 has four characters, so it can never equal a three-character bank
                        ' code read from the line. It marks an invoice that was not found, and the
                        ' searched number is appended to its description.
                        .CodigoConfirmacion = "R999"
                        .Confirmado = "NO"
                        .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion) & " (" & facturaId & ")"
                        .FechaRendicion = FechaHoy
                    End If

                    ' Only lines with a known client that has an account reach the list; an
                    ' unknown invoice is still added, as a rejected record.
                    lstArchivoRespBco.Add(ArchivoRespBcoClass)
                Else
                    Dim mensaje As String = String.Format("Falta configurar el CBU del cliente {0}", entidadClass.AyN)
                    .ErrorEntidad = "SI"
                    ' The file name comes from FechaHoy's text with "/" turned into "-" and ":"
                    ' removed. Because WriteAllText is called with append True, several bad lines
                    ' in the same run accumulate in one file, each followed by the raw line and a
                    ' blank line.
                    Dim archivoError = "Errores_" & FechaHoy.ToString.Replace("/", "-").Replace(":", "") & ".txt"
                    My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & archivoError, mensaje & vbNewLine & linea & vbNewLine & vbNewLine, True)

                End If
            Else
                Dim mensaje As String = "Falta dar de alta el cliente CBU Nº: " & entidadId
                .ErrorEntidad = "SI"
                Dim archivoError = "Errores_" & FechaHoy.ToString.Replace("/", "-").Replace(":", "") & ".txt"
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & archivoError, mensaje & vbNewLine & linea & vbNewLine & vbNewLine, True)
            End If
        End With


    End Sub

    ''' <summary>
    ''' Needs lines of at least 98 characters, up to the response code at offset 95. Every line
    ''' produces a record, even a rejected one. The invoice is looked up by the trimmed 15-character
    ''' number at offset 80, and the account by the 22-character CBU at offset 34.
    ''' </summary>
    Private Sub ImportarArchivoBcoRioDebitoDirecto(linea As String, archivoNombre As String)
        'ARCHIVO PARA EL CONVENIO: BANCO RIO DEBITO DIRECTO
        Dim ArchivoRespBcoClass As New ArchivoRespBco
        With ArchivoRespBcoClass
            .NombreArchivo = archivoNombre
            Dim facturaCLass As New factura
            Dim nroFactura = linea.Substring(80, 15)
            nroFactura = nroFactura.Trim
            facturaCLass.FillByfactura(nroFactura, getConn)
            Dim CBU As String = linea.Substring(34, 22)
            Dim cliente_cuenta_cbu As New entidad_cuenta
            cliente_cuenta_cbu = entidad_cuenta.FillByCBU(CBU)

            ' A record is accepted only if the invoice exists, the CBU matches a stored account,
            ' and both belong to the same client. The client is then taken from the invoice rather
            ' than from the account.
            If Not facturaCLass Is Nothing AndAlso facturaCLass.id > 0 AndAlso
                    Not cliente_cuenta_cbu Is Nothing AndAlso cliente_cuenta_cbu.id > 0 AndAlso
                    facturaCLass.entidad_id = cliente_cuenta_cbu.entidad_id Then

                .FacturaId = facturaCLass.id
                .Factura = facturaCLass
                .Entidad = facturaCLass.Entidad
                .Cbu = cliente_cuenta_cbu.cbu
                .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_BCO_RIO_DD", "11410025", "CUENTA CONVENIO BCO RIO DEBITO DIRECTO PARA CTA CTE")
                .CuentaCredito = parametro.GetValor("CTA_CREDITO_BCO_RIO_DD", "11210025", "CUENTA CREDITO BCO RIO DEBITO DIRECTO PARA LA RENDICION")
                .DescripcionConvenio = "BCO RIO DEBITO DIRECTO"
                ' Amount in cents over 16 characters, so "0000000000250000" becomes 2500.00.
                .Importe = linea.Substring(64, 16)
                .Importe = .Importe / 100
                'CONVENIO 5 BANCO RIO
                .CodigoConfirmacion = linea.Substring(95, 3)
                ' The date is stored as YYYYMMDD at offset 56, with the year first. It is
                ' converted without a Try block, so non-numeric date text raises out of this
                ' method.
                Dim dia As String = linea.Substring(62, 2)
                Dim mes As String = linea.Substring(60, 2)
                Dim anio As String = linea.Substring(56, 4)
                If dia.Length > 0 And mes.Length > 0 And anio.Length > 0 Then
                    .FechaRendicion = DateSerial(anio, mes, dia)
                Else
                    .FechaRendicion = FechaHoy
                End If

                If .CodigoConfirmacion = "000" Then
                    .Confirmado = "SI"
                Else
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion)
                End If

            Else
                ' The checks run in a fixed order and only the first failure is reported: a
                ' missing invoice (R999), then an unknown CBU (R998), then a client mismatch
                ' (R997). Rejected records here leave FechaRendicion unset.
                If facturaCLass Is Nothing Or facturaCLass.id = 0 Then
                    .CodigoConfirmacion = "R999"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion) & " (" & nroFactura & ")"
                ElseIf cliente_cuenta_cbu Is Nothing OrElse cliente_cuenta_cbu.id = 0 Then
                    .CodigoConfirmacion = "R998"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion) & " (" & CBU & ")"
                ElseIf cliente_cuenta_cbu.entidad_id <> facturaCLass.entidad_id Then
                    .CodigoConfirmacion = "R997"
                    .Confirmado = "NO"
                    ' R997 shows both the invoice number and the CBU, separated by "/ ", so the
                    ' mismatch can be traced from the description alone.
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion) & " (" & nroFactura & "/ " & CBU & ")"
                End If
            End If

            lstArchivoRespBco.Add(ArchivoRespBcoClass)
        End With
    End Sub

    ''' <summary>
    ''' Needs lines of at least 115 characters. The invoice is matched on the trimmed 30-character
    ''' field at offset 37, and the 16-character card number at offset 1 is stored as read, without
    ''' any lookup. Every line produces a record.
    ''' </summary>
    Private Sub ImportarArchivoNaranja(linea As String, archivoNombre As String)
        Dim ArchivoRespBcoClass As New ArchivoRespBco
        With ArchivoRespBcoClass
            .NombreArchivo = archivoNombre
            Dim facturaCLass As New factura
            Dim nroFactura = linea.Substring(37, 30)
            nroFactura = nroFactura.Trim
            facturaCLass.FillByfactura(nroFactura, getConn)
            Dim NroTarjeta As String = linea.Substring(1, 16)

            If Not facturaCLass Is Nothing AndAlso facturaCLass.id > 0 Then
                .FacturaId = facturaCLass.id
                .Factura = facturaCLass
                .Entidad = facturaCLass.Entidad
                .NroTarjeta = NroTarjeta
                .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_NARANJA_DEBITO", "11410029", "CUENTA CONVENIO NARANJA DEBITO PARA CTA CTE")
                .CuentaCredito = parametro.GetValor("CTA_CREDITO_NARANJA_DEBITO", "11210029", "CUENTA CREDITO NARANJA DEBITO PARA LA RENDICION")
                .DescripcionConvenio = "NARANJA DEBITO"
                ' Twelve characters in cents, so "000000004550" becomes 45.50.
                .Importe = linea.Substring(17, 12)
                .Importe = .Importe / 100
                'CONVENIO NARANJA DEBITO
                .CodigoConfirmacion = linea.Substring(112, 3)
                ' This layout carries no payment date that is read here, so every confirmed or
                ' rejected record is dated FechaHoy.
                .FechaRendicion = FechaHoy

                If .CodigoConfirmacion = "000" Then
                    .Confirmado = "SI"
                Else
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion)
                End If

            Else
                ' Only the missing-invoice case can reach this branch, since the found-invoice
                ' case is handled above. The rejected record gets no date.
                If facturaCLass Is Nothing Or facturaCLass.id = 0 Then
                    .CodigoConfirmacion = "R999"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion) & " (" & nroFactura & ")"
                End If
            End If
            lstArchivoRespBco.Add(ArchivoRespBcoClass)
        End With
    End Sub

    ''' <summary>
    ''' Turns a cents string into a decimal by inserting a comma before the last two digits: "12345"
    ''' becomes "123,45". The parameter is late-bound Object, and the implicit conversion to Decimal
    ''' follows the current culture's decimal separator. An input shorter than two characters gives
    ''' a negative position, and Insert throws.
    ''' </summary>
    Private Function ConvertirADecimal(strImporte As Object) As Decimal
        Dim decimalPosition = strImporte.Length - 2
        Return strImporte.Insert(decimalPosition, ",")
    End Function

    ''' <summary>
    ''' Maps a response code to its description text. One table serves every layout: three-digit
    ''' card codes, R-prefixed bank rejection codes, and the R997 to R999 codes set by the importers
    ''' for lookup failures. Any code not listed, including an empty one, returns "OTRO".
    ''' </summary>
    Private Function SeleccionarErrorBcos(codigo As String) As String
        Select Case codigo
            Case "008"
                Return "Rechazada - Tarjeta Inexistente. El NRO DE TARJETA no pertenece a ninguna cuenta de Tarjeta Naranja S.A."
            Case "035"
                Return "Rechazada - Tarjeta Rechazada. El NRO DE TARJETA pertenece a una cuenta no aprobada."
            Case "081"
                Return "Rechazada - Cliente dado de baja. La cuenta se encuentra en estado de baja."
            Case "102"
                Return "Rechazada - Crédito con datos en Cero. El campo IMPORTE esta en cero."
            Case "145"
                Return "Rechazada - Error en Longitud de numero de referencia. La longitud del nro de debito enviado no coincide con la longitud acordada con la empresa"
            Case "R02"
                Return "Cta. Cerrada por Orden Judicial"
            Case "R03"
                Return "Cta. Inexistente"
            Case "R04"
                Return "Nro. Cta Inválido-Digito Verif. CBU Incorrecto"
            Case "R07"
                Return "Solicitiud Ent. Originante"
            Case "R08"
                Return "Orden de No Pagar"
            Case "R10"
                Return "Falta de Fondos"
            Case "R13"
                Return "Sucursal Destino Inexistente"
            Case "R14"
                Return "Id Cliente Erroneo"
            Case "R15"
                Return "Baja de Servicio"
            Case "R17"
                Return "Error de Formato"
            Case "R19"
                Return "Importe Erroneo"
            Case "R20"
                Return "Moneda distinta a la cuenta de debito"
            Case "R22"
                Return "Devolucion por Solicitud del Beneficiario"
            Case "R23"
                Return "Sucursal no habilitada"
            Case "R24"
                Return "Transacción Duplicada"
            Case "R25"
                Return "Error en Registro Adicional"
            Case "R26"
                Return "Error por Campo Obligatorio"
            Case "R27"
                Return "Error en Contador de Registro"
            Case "R28"
                Return "Rechazo primer vencimiento"
            Case "R29"
                Return "Reversion ya Efectuada"
            Case "R31"
                Return "Veulta Atras de Camara"
            Case "R75"
                Return "Fecha Invalida"
            Case "R76"
                Return "Error en CUIT o Dig. Verif."
            Case "R77"
                Return "Error en Campo 4 Reg.Individ."
            Case "R78"
                Return "Error en Campo 5 Reg.Individ."
            Case "R79"
                Return "Error en campo 7. Registo Individual (ref. univoca debito)"
            Case "R80"
                Return "Error en campo 3 Reg. Adic. Concepto"
            Case "R87"
                Return "Moneda Invalida"
            Case "R88"
                Return "Error en campo 2 Reg. Individual"
            Case "R89"
                Return "Errores en Adhesion"
            Case "R90"
                Return "Transacc. no corresp. No existe Original"
            Case "R91"
                Return "Cod. Entidad Incompatible con moneda"
            Case "R93"
                Return "Día NO laborable"
            Case "R98"
                Return "Solicitud entidad originante"
            ' R999, R998 and R997 are never sent by a bank here. The importers assign them when
            ' the invoice is missing, the CBU is unknown, or the invoice and the CBU belong to
            ' different clients.
            Case "R999"
                Return "Zentanix NO se encontro la factura_id"
            Case "R998"
                Return "CBU No coincide con el que tiene el cliente en la BD"
            Case "R997"
                Return "No Coincide los Datos del Cliente de la Factura con los Datos del Cliente del CBU"
            Case Else
                Return "OTRO"
        End Select
    End Function

End Class
