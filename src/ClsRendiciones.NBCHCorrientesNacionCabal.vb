' Turns single fixed-width lines from bank and card debit response files into rendition records
' that pile up in the shared lstArchivoRespBco list. Each import method reads fields at fixed
' character offsets and resolves the customer entity by DNI, CBU or invoice. It picks convenio and
' credit accounts through parametro.GetValor, divides amounts by 100 and sets Confirmado to "SI"
' or "NO" from a response code. Lines whose customer or invoice can't be matched are appended to
' an error text file on the desktop, and most methods then add nothing. The card method is the
' exception: it still adds a flagged record to both its own lstArchivoRespTarjetaCabal list and
' the general list.
Imports modEntities
Imports MySql.Data.MySqlClient

Partial Class ClsRendiciones
    Inherits modEntities.ClsMain


#Region "Metodos para Rendicion Bco Nacion Convenio Nbch"
    ''' <summary>
    ''' Returns True only when the line was turned into a record and added to lstArchivoRespBco. It
    ''' returns False for payment types other than 1 or 2, and for a DNI that matches no entity.
    ''' </summary>
    Private Function ImportarArchivoNbch(linea As String, nbch As Boolean, archivoNombre As String) As Boolean
        Dim archivoResp As New ArchivoRespBco
        Dim tipoPago As String = linea.Substring(95, 3)
        ' The three-character payment type loses its leading zeros, so "001" becomes "1" and "002"
        ' becomes "2"; "000" ends up empty and is rejected below.
        tipoPago = tipoPago.TrimStart("0")
        tipoPago = tipoPago.Trim
        If tipoPago = "1" Or tipoPago = "2" Then
            With archivoResp
                .NombreArchivo = archivoNombre
                Dim dni As Long = CLng(linea.Substring(80, 15))
                Dim dniInt As Int32
                ' An 11-digit number is treated as a CUIT, and its middle eight digits are kept as
                ' the DNI: 20123456789 gives 12345678. Shorter numbers are used unchanged. Longer
                ' ones leave dniInt at 0.
                If dni.ToString.Length = 11 Then
                    ' The substring is assigned to an Int32 through the implicit string-to-number
                    ' conversion.
                    dniInt = dni.ToString.Substring(2, 8)
                ElseIf dni.ToString.Length < 11 Then
                    dniInt = dni
                End If
                Dim entidades = modEntities.entidad.FillListByFilter(ClsVariablesSesion.Instancia.getConn, "", "", dniInt, "", "TODOS", False, "")
                If entidades.Count > 0 Then
                    ' Both accounts come from parametro.GetValor, which is passed the key, a
                    ' default account number and a description.
                    archivoResp.CuentaCredito = parametro.GetValor("CTA_CREDITO_NBCH", "11210001", "CUENTA CREDITO BANCO NUEVO BANCO DEL CHACO PARA LA RENDICION")
                    ' The nbch flag decides which convenio account key is read; the credit account
                    ' is the same either way.
                    If nbch Then
                        archivoResp.CuentaConvenio = parametro.GetValor("CTA_CONVENIO_NBCH", "11410003", "CUENTA CONVENIO BANCO NUEVO BANCO DEL CHACO PARA LA RENDICION")
                    Else
                        archivoResp.CuentaConvenio = parametro.GetValor("CTA_CONVENIO_SRLCHACO", "11410014", "CUENTA CONVENIO SRL CHACOPARA LA RENDICION")
                    End If
                    ' Runs the same filtered lookup again and takes its first match as the
                    ' record's entity.
                    .Entidad = modEntities.entidad.FillListByFilter(ClsVariablesSesion.Instancia.getConn, "", "", dniInt, "", "TODOS", False, "").First
                    .Importe = linea.Substring(98, 15)
                    ' The 15-character field holds cents: "000000000012345" becomes 123.45.
                    .Importe = .Importe / 100

                    .Cbu = ""
                    .CodigoConfirmacion = linea.Substring(121, 1)
                    ' Lines of 152 characters or fewer take the rest of the line as the
                    ' description, so a short line doesn't throw on a 30-character Substring.
                    If linea.Length > 152 Then
                        .DescripcionConfirmacion = linea.Substring(122, 30)
                    Else
                        .DescripcionConfirmacion = linea.Substring(122)
                    End If
                    ' The date is read as yyyymmdd from columns 113 to 120.
                    .FechaRendicion = DateSerial(linea.Substring(113, 4), linea.Substring(117, 2), linea.Substring(119, 2))

                    ' Only code "P" counts as a confirmed payment; any other character marks the
                    ' row unconfirmed.
                    If .CodigoConfirmacion = "P" Then
                        .Confirmado = "SI"
                    Else
                        .Confirmado = "NO"
                    End If
                    Me.lstArchivoRespBco.Add(archivoResp)
                    Return True
                Else
                    Dim texto As String = "No se encontro DNI Nº: " & dniInt.ToString
                    .ErrorEntidad = "SI"
                    ' Appends to a desktop file named after today's date, with slashes turned into
                    ' dashes and colons removed, so every failure on the same day goes into one
                    ' file.
                    My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & "ErrorImportacion_NBCH_" & FechaHoy.Date.ToString.Replace("/", "-").Replace(":", "") & ".txt", texto & vbNewLine & linea & vbNewLine & vbNewLine, True)
                    Return False
                End If
            End With
        Else
            Return False
        End If
    End Function
#End Region

#Region "Metodos para Rendicion Bco Corrientes"
    ''' <summary>
    ''' Throws if the file belongs to a different company's CUIT, which stops the caller's import
    ''' unless it catches the exception. Unmatched CBUs are logged and skipped.
    ''' </summary>
    Private Sub ImportarArchivoBcoCtes(linea As String, archivoNombre As String)
        Dim cuit As String = linea.Substring(1, 11)
        ' The company CUIT is compared without dashes, because the line carries only the 11 digits
        ' found at columns 1 to 11.
        Dim cuit_empresa As String = ClsVariablesSesion.Instancia.Empresa.cuit.Replace("-", "").Trim
        If cuit <> cuit_empresa Then
            Throw New Exception("El Cuit del Archivo NO coincide con el del la Empresa")
        End If
        Dim archivoResp As New ArchivoRespBco
        With archivoResp
            .NombreArchivo = archivoNombre
            ' The 22-digit CBU is built from two slices, columns 33 to 40 and 44 to 57, skipping
            ' the characters between them.
            .Cbu = linea.Substring(33, 8) & linea.Substring(44, 14)
            Dim existeCbu = modEntities.entidad.FillListByCBU(.Cbu, ClsVariablesSesion.Instancia.getConn, False)
            If existeCbu.Count > 0 Then
                .Entidad = modEntities.entidad.FillListByCBU(.Cbu, ClsVariablesSesion.Instancia.getConn, False).First
                Dim presentacion_presad_da = parametro.GetValor("PRESENTACION_BCSA_DA", "VELNEVIK", "CODIGO DE PRESENTACION DEL ARCHIVO DEL BANCO DE CORRIENTES DEBITO AUTOMATICO")
                Dim presentacion_presad_dd = parametro.GetValor("PRESENTACION_BCSA_DD", "VENTALIBRO", "CODIGO DE PRESENTACION DEL ARCHIVO DEL BANCO DE CORRIENTES DEBITO DIRECTO")
                ' The presentation code in columns 15 to 24 must equal one of the two configured
                ' codes. Any other code sets ErrorPresentacion, and the record is still added
                ' without a convenio account.
                Select Case linea.Substring(15, 10)
                    Case presentacion_presad_da
                        ' The key ends in the company CUIT as stored, dashes included, so each
                        ' company keeps its own convenio account.
                        Dim keyParametroBcoCte = "CTA_CONVENIO_BCSA_DebitoAutomatico_" & ClsVariablesSesion.Instancia.Empresa.cuit
                        .CuentaConvenio = parametro.GetValor(keyParametroBcoCte, "11410001", "CUENTA CONVENIO DEBITO AUTOMATICO BANCO DE CORRIENTES PARA LA RENDICION")
                    Case presentacion_presad_dd
                        Dim keyParametroBcoCte = "CTA_CONVENIO_BCSA_DebitoDirecto_" & ClsVariablesSesion.Instancia.Empresa.cuit
                        .CuentaConvenio = parametro.GetValor(keyParametroBcoCte, "11410002", "CUENTA CONVENIO DEBITO DIRECTO BANCO DE CORRIENTES PARA LA RENDICION")
                    Case Else
                        .ErrorPresentacion = "SI"
                End Select
                .CuentaCredito = parametro.GetValor("CTA_CREDITO_BCSA", "11210002", "CUENTA CREDITO BANCO DE CORRIENTES PARA LA RENDICION")
                .DescripcionConvenio = linea.Substring(15, 10).Trim
                .Importe = linea.Substring(103, 10)
                .Importe = .Importe / 100
                ' The 22-character reference is kept as an invoice id only if it parses as an
                ' Int32 and the loaded invoice belongs to the entity found by CBU. Otherwise
                ' FacturaId is cleared.
                .FacturaId = linea.Substring(58, 22)
                Dim numeroFactura As Int32
                If Int32.TryParse(.FacturaId, numeroFactura) Then
                    .FacturaId = numeroFactura
                    Dim factura As New modEntities.factura
                    factura.FillByfactura(.FacturaId, getConn)
                    If factura.entidad_id = .Entidad.id Then
                        .Factura = factura
                    Else
                        .FacturaId = ""
                    End If
                Else
                    .FacturaId = ""
                End If
                ' A record type of "R" in the first column makes the amount negative, so reversals
                ' offset earlier debits.
                If linea.Substring(0, 1) = "R" Then
                    .Importe *= -1
                End If
                .CodigoConfirmacion = linea.Substring(173, 3)
                ' This layout stores the date as ddmmyyyy in columns 25 to 32, so the year is read
                ' last.
                .FechaRendicion = DateSerial(linea.Substring(29, 4), linea.Substring(27, 2), linea.Substring(25, 2))
                If .CodigoConfirmacion = "ACE" Then
                    .Confirmado = "SI"
                Else
                    .Confirmado = "NO"
                    ' Rejected codes get their text from SeleccionarErrorBcos. Accepted rows
                    ' ("ACE") keep no description.
                    .DescripcionConfirmacion = Me.SeleccionarErrorBcos(.CodigoConfirmacion)
                End If
                Me.lstArchivoRespBco.Add(archivoResp)
            Else
                Dim texto As String = "Falta dar de alta el cliente CBU Nº: " & archivoResp.Cbu
                .ErrorEntidad = "SI"
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & "Errores_" & FechaHoy.ToString.Replace("/", "-").Replace(":", "") & ".txt", texto & vbNewLine & linea & vbNewLine & vbNewLine, True)
            End If
        End With
    End Sub
#End Region


    ''' <summary>
    ''' Finds the entity from three CBU pieces and the invoice from a point-of-sale and number pair.
    ''' A line whose entity exists but whose invoice doesn't is dropped without an entry in the
    ''' error file.
    ''' </summary>
    Private Sub ImportarArchivoBcoNacionDirecto(linea As String, archivoNombre As String)
        Dim archivoResp As New ArchivoRespBco
        With archivoResp
            .NombreArchivo = archivoNombre
            Dim entidades = modEntities.entidad.FillListByCBUSeparado(linea.Substring(4, 3), linea.Substring(7, 4), linea.Substring(16, 13))
            If entidades.Count > 0 Then
                .Entidad = entidades.First
                ' The stored CBU comes from the entity's first registered account, not from the
                ' line.
                .Cbu = .Entidad.lstEntidadCuenta.First.cbu
                .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_BCONACION_DIRECTO", "11410015", "CUENTA CONVENIO BCO NACION DEBITO DIRECTO PARA CTA CTE")
                .CuentaCredito = parametro.GetValor("CTA_CREDITO_BCONACION", "11210003", "CUENTA CREDITO BANCO NACION PARA LA RENDICION")
                .DescripcionConvenio = "NACION DIRECTO"
                .Importe = linea.Substring(29, 10)
                .Importe = .Importe / 100
                Dim factura As New List(Of modEntities.factura)
                ' The invoice number is formatted as "pppp-nnnnnnnn" from columns 42 to 45 and 46
                ' to 53 and passed as the only meaningful filter; every other argument is a
                ' neutral value.
                factura = modEntities.factura.FillListByParameters(ClsVariablesSesion.Instancia.getConn, linea.Substring(42, 4) & "-" & linea.Substring(46, 8), Date.MinValue, Date.MinValue, 0, False, "", 0, "AMBOS", True, 0, 0, Nothing, 0, 0, False, 0, 0, Nothing, 0, False, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                If factura.Count > 0 Then


                    Dim facturaObj As New modEntities.factura
                    facturaObj = factura.First
                    .FacturaId = facturaObj.id
                    .Factura = facturaObj


                    .CodigoConfirmacion = linea.Substring(76, 3)
                    ' The file has a two-digit year, so the century comes from today's year: in
                    ' 2025 a year field of "24" gives 2024.
                    .FechaRendicion = DateSerial(ClsMain.FechaHoy.Year.ToString.Substring(0, 2) & linea.Substring(85, 2), linea.Substring(87, 2), linea.Substring(89, 2))
                    ' Any response code containing "R" is a rejection; all other codes are taken
                    ' as accepted.
                    If .CodigoConfirmacion.Contains("R") Then
                        .Confirmado = "NO"
                        .DescripcionConfirmacion = Me.SeleccionarErrorBcos(.CodigoConfirmacion)
                    Else
                        .Confirmado = "SI"
                    End If
                    Me.lstArchivoRespBco.Add(archivoResp)
                End If
            Else
                Dim texto As String = "Falta dar de alta el cliente CBU Nº: " & linea.Substring(4, 3) & linea.Substring(7, 4) & linea.Substring(16, 13)
                .ErrorEntidad = "SI"
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & "Errores_" & FechaHoy.ToString.Replace("/", "-").Replace(":", "") & ".txt", texto & vbNewLine & linea & vbNewLine & vbNewLine, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Loads the invoice by the numeric id in columns 72 to 81. The invoice supplies the entity, so
    ''' no CBU or DNI lookup is needed.
    ''' </summary>
    Private Sub ImportarArchivoBcoNacionInteligente(linea As String, archivoNombre As String)
        Dim filtro As New FiltroFactura
        Dim archivoResp As New ArchivoRespBco
        ' The convenio account is kept in filtro.cuenta_id before filtering and reused below as
        ' CuentaConvenio.
        filtro.cuenta_id = parametro.GetValor("CTA_CONVENIO_BCONACION_INTELIGENTE", "11410016", "CUENTA CONVENIO BCO NACION DEBITO INTELIGENTE PARA CTA CTE")
        Dim cuentaCreditoId As Int32 = parametro.GetValor("CTA_CREDITO_BCONACION", "11210003", "CUENTA CREDITO BANCO NACION PARA LA RENDICION")
        With archivoResp
            .NombreArchivo = archivoNombre
            Dim factura As List(Of modEntities.factura)
            ' The 10-character id is converted to Int32 implicitly inside the list initializer.
            factura = modEntities.factura.FillListByIds(New List(Of Int32) From {linea.Substring(72, 10)}, ClsVariablesSesion.Instancia.getConn)

            ' Only invoices that pass filtro.CompareSearchFactura are kept; if none pass, the line
            ' is logged as a missing invoice.
            factura = factura.Where(AddressOf filtro.CompareSearchFactura).ToList

            If factura.Count > 0 Then
                Dim facturaObj As New modEntities.factura
                facturaObj = factura.First
                .FacturaId = facturaObj.id
                .Factura = facturaObj
                .Entidad = facturaObj.Entidad
                ' As in the direct variant, the CBU is taken from the entity's first account.
                .Cbu = .Entidad.lstEntidadCuenta.First.cbu
                .CuentaConvenio = filtro.cuenta_id
                .CuentaCredito = cuentaCreditoId
                .DescripcionConvenio = "NACION INTELIGENTE"
                ' The 15-character amount holds cents and is scaled by 100 below.
                .Importe = linea.Substring(18, 15)
                .Importe = .Importe / 100
                .CodigoConfirmacion = linea.Substring(41, 1)
                .FechaRendicion = DateSerial(linea.Substring(33, 4), linea.Substring(37, 2), linea.Substring(39, 2))
                ' "9" is the only rejection code here, and its reason is the 30 characters after
                ' it; any other code confirms the debit.
                If .CodigoConfirmacion = "9" Then
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = linea.Substring(42, 30)
                Else
                    .Confirmado = "SI"
                End If
                Me.lstArchivoRespBco.Add(archivoResp)
            Else
                ' The message rebuilds an invoice number from the same field: "0012345678" prints
                ' as "0000-12345678".
                Dim texto As String = "No se encontro la factura Nº: 00" & linea.Substring(72, 2) & "-" & linea.Substring(74, 8)
                .ErrorEntidad = "SI"
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & "Errores_" & FechaHoy.ToString.Replace("/", "-").Replace(":", "") & ".txt", texto & vbNewLine & linea & vbNewLine & vbNewLine, True)
            End If
        End With
    End Sub


#Region "Rendición Tarjeta Cabal"
    ' Procesa una línea del archivo de respuesta Tarjeta Cabal
    Private Sub ImportarArchivoResTarjetaCabal(linea As String, archivoNombre As String, IdCuentaCredito As Int32)
        ' 262 is where the last field ends (17 characters starting at 245), so shorter lines are
        ' skipped before any Substring can throw.
        If linea.Length < 262 Then
            Return ' Línea inválida
        End If

        Dim archivoResp As New ArchivoRespTarjetaCabal

        With archivoResp
            .NombreArchivo = archivoNombre

            ' Primera columna: ID socio (se reemplaza por la identificación extendida si ésta viene informada)
            Dim idSocio = linea.Substring(0, 9).Trim.TrimStart("0")
            .IdentificacionSocio = idSocio

            ' Número de tarjeta
            .NroTarjeta = linea.Substring(9, 16).Trim

            ' Importe original

            Dim importeOriginalCadena = linea.Substring(25, 11).Trim
            ' A blank original amount leaves ImporteOriginal at its default instead of failing in
            ' CDec.
            If Not String.IsNullOrWhiteSpace(importeOriginalCadena) Then
                .ImporteOriginal = CDec(importeOriginalCadena) / 100
            End If

            ' Domicilio
            .Domicilio = linea.Substring(36, 35).Trim

            ' Sucursal emisora
            .SucursalEmisora = linea.Substring(72, 3).Trim

            ' Localidad
            .Localidad = linea.Substring(75, 20).Trim

            ' Resultado de novedad
            .ResultadoNovedad = linea.Substring(115, 1)

            ' Indicativo nueva tarjeta/reemplazo de fecha
            .IndicativoNuevaTarjeta = linea.Substring(116, 1).Trim


            ' Leyenda de resumen
            .LeyendaResumen = linea.Substring(118, 25).Trim

            ' Fecha de presentación (si está vacía o en ceros, se toma la fecha actual)
            Dim fechaPresentacionTexto = linea.Substring(143, 6).Trim

            Dim dia As Integer
            Dim mes As Integer
            Dim anio As Integer

            ' The presentation date is ddmmyy with an assumed 2000s century: "150324" gives 15
            ' March 2024. A blank, shortened or all-zero field falls back to today.
            If fechaPresentacionTexto.Length = 6 AndAlso fechaPresentacionTexto <> "000000" Then
                dia = CInt(fechaPresentacionTexto.Substring(0, 2))
                mes = CInt(fechaPresentacionTexto.Substring(2, 2))
                anio = 2000 + CInt(fechaPresentacionTexto.Substring(4, 2))
                .FechaPresentacion = DateSerial(anio, mes, dia)
            Else
                .FechaPresentacion = FechaHoy
            End If


            ' Nombre del titular
            .NombreTitular = linea.Substring(149, 25).Trim

            ' Ciclo de facturación
            .CicloFacturacion = linea.Substring(174, 2).Trim

            ' Número de comercio
            .NroComercio = linea.Substring(176, 11).Trim

            ' Código de moneda
            .CodigoMoneda = linea.Substring(187, 1).Trim

            ' Fecha de vencimiento de la tarjeta
            .FechaVtoTarjeta = linea.Substring(188, 4).Trim

            ' Número de usuario actual
            .NroUsuarioActual = linea.Substring(192, 16).Trim

            ' Signo del importe
            .SignoImporte = linea.Substring(208, 1)

            ' Número de cupón
            .NroCupon = linea.Substring(209, 4).Trim

            ' Número de componente
            .NroComponente = linea.Substring(213, 2).Trim

            ' Código postal
            .CodigoPostal = linea.Substring(215, 8).Trim

            ' Código de operación
            .CodOperacion = linea.Substring(223, 2).Trim

            ' ¿Es un contracargo?
            .EsContracargo = .CodOperacion = "51"

            ' Identificación del socio extendida (si viene informada, se utiliza en lugar del ID Socio)
            Dim idSocioExtendido = linea.Substring(225, 20).Trim.TrimStart("0")
            ' The raw extended value is always stored; it replaces IdentificacionSocio only when
            ' it isn't blank.
            .IdentificacionSocioExtendida = idSocioExtendido
            If Not String.IsNullOrWhiteSpace(idSocioExtendido) Then
                .IdentificacionSocio = idSocioExtendido
            End If

            ' Importe (si está vacío o en cero, se toma el importe original)
            Dim importeCadena = linea.Substring(245, 17).Trim
            ' A final amount that is blank or all zeros falls back to the original amount.
            ' Otherwise the 17 characters are read as cents.
            If Not String.IsNullOrWhiteSpace(importeCadena) AndAlso CLng(importeCadena) <> 0 Then
                .Importe = CDec(importeCadena) / 100
            Else
                .Importe = archivoResp.ImporteOriginal
            End If

            ' Resultado de novedad
            .CodigoConfirmacion = .ResultadoNovedad

            ' Interpretación del resultado de novedad (Select Case)
            Select Case .ResultadoNovedad
                ' A blank result code and "W" are the only accepting codes; every letter listed
                ' below and any unknown code mark the debit unconfirmed.
                Case " "
                    .Confirmado = "SI"
                    .DescripcionConfirmacion = "Aceptado"

                Case "W"
                    .Confirmado = "SI"
                    .DescripcionConfirmacion = "Último Débito Aceptado"

                Case "B"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Cuenta Inhabilitada"
                Case "C"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Moneda Distinta al Comercio"
                Case "D"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Débito Duplicado"
                Case "E"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Cuenta Bloqueada Transitoriamente (Moroso)"
                Case "F"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Usuario Extranjero"
                Case "G"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Importe No Válido"
                Case "H"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Fecha de Presentación Mayor a 35 Días"
                Case "I"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Tarjeta Inexistente"
                Case "L"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Cuenta Sin Disponible"
                Case "M"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Cuenta en Situación Irregular"
                Case "N"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Comercio Desactivado"
                Case "R"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Stop Debit - Débito Bloqueado"
                Case "V"
                    .Confirmado = "NO"
                    .DescripcionConfirmacion = "Tarjeta Vencida Sin Reemplazo"
                Case Else
                    .Confirmado = "NO"
                    ' Unknown codes keep the raw character in the description so it can be traced
                    ' in the file.
                    .DescripcionConfirmacion = $"Código de rechazo desconocido: '{archivoResp.ResultadoNovedad}'"
            End Select

            ' Buscar factura
            Dim idFactura As Int32 = 0
            Dim factura As New modEntities.factura
            ' The socio identification doubles as the invoice id. If it doesn't parse,
            ' FillByfactura is skipped and the empty invoice object goes to the check below.
            If Int32.TryParse(.IdentificacionSocio, idFactura) Then

                factura.FillByfactura(idFactura, getConn)
            End If

            ' A missing invoice is flagged and logged, but processing continues so the row still
            ' reaches both lists.
            If factura Is Nothing OrElse factura.id <= 0 Then
                .ErrorEntidad = "SI"
                .Confirmado = "NO"
                ' The Cabal error file is named with the date as dd-MM-yyyy, separate from the
                ' other banks' files.
                Dim archivoError = $"Errores_Cabal_{FechaHoy:dd-MM-yyyy}.txt"
                Dim texto = $"No se encontró la factura con ID  Nº: {archivoResp.IdentificacionSocio} | Tarjeta: {archivoResp.NroTarjeta} | Titular: {archivoResp.NombreTitular}"
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & archivoError, texto & vbNewLine & linea & vbNewLine & vbNewLine, True)
            Else
                .Entidad = factura.Entidad
            End If

            'Buscar cuentas
            If factura.lst_Pago.Any Then
                .CuentaConvenio = factura.lst_Pago.First.Forma_pago.cuenta_id
            Else
                .CuentaConvenio = 0
                .ErrorEntidad = "SI"
                .Confirmado = "NO"
            End If
            ' The credit account comes from the caller rather than from parametro.
            .CuentaCredito = IdCuentaCredito


            ' The full card record goes to the card-specific list. A reduced copy follows so the
            ' general rendition list also holds Cabal rows.
            Me.lstArchivoRespTarjetaCabal.Add(archivoResp)
            Dim archivoRespBase As New ArchivoRespBco

            archivoRespBase.NombreArchivo = archivoResp.NombreArchivo
            archivoRespBase.NroTarjeta = archivoResp.NroTarjeta
            archivoRespBase.Importe = archivoResp.Importe
            ' The presentation date serves as the rendition date in the general record.
            archivoRespBase.FechaRendicion = archivoResp.FechaPresentacion
            archivoRespBase.CodigoConfirmacion = archivoResp.CodigoConfirmacion
            archivoRespBase.DescripcionConfirmacion = archivoResp.DescripcionConfirmacion
            archivoRespBase.Confirmado = archivoResp.Confirmado
            archivoRespBase.CuentaConvenio = archivoResp.CuentaConvenio
            archivoRespBase.CuentaCredito = archivoResp.CuentaCredito
            archivoRespBase.DescripcionConvenio = "CABAL CREDITO DEBITO"
            archivoRespBase.ErrorEntidad = archivoResp.ErrorEntidad
            archivoRespBase.Entidad = archivoResp.Entidad
            ' The general record has no fields for the merchant number or holder name, so they
            ' travel in Opcional1 and Opcional2.
            archivoRespBase.Opcional1 = archivoResp.NroComercio
            archivoRespBase.Opcional2 = archivoResp.NombreTitular
            Me.lstArchivoRespBco.Add(archivoRespBase)

        End With
    End Sub


#End Region

End Class
