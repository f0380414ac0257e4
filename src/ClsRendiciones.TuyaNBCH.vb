' Turns one fixed-width line of a card debit response file into two records: an
' ArchivoRespTarjetaTuyaNBCH with every raw field, and an ArchivoRespBco in the shared
' bank-response shape. Each record is added to its class-level list. The importer slices fields by
' position, builds the amount from integer and decimal parts, and sets confirmation from the error
' code. It then loads the invoice named by the reference field to get the entity and the account
' of its first payment, and takes the settlement date from the file name's extension. Invoice
' problems are appended to a dated desktop text file and raised through the ByRef flag, while
' rejection codes are turned into text by SeleccionarErrorTuyaNBCH.
Imports modEntities
Imports MySql.Data.MySqlClient

Partial Class ClsRendiciones
    Inherits ClsMain

    ''' <summary>
    ''' Called once per line; huboErrores is only ever set to True, never reset, so a caller that
    ''' passes the same variable for every line learns whether any line failed.
    ''' </summary>
    Private Sub ImportarArchivoResTarjetaTuyaNBCH(linea As String, archivoNombre As String, IdCuentaCredito As Integer, Optional ByRef huboErrores As Boolean = False)
        ' Shorter lines are dropped silently; the 85-character minimum also keeps every Substring
        ' below in range, the last one ending at index 68.
        If (linea.Length < 85) Then
            Return
        End If

        ' Only lines with "2" at position 13 are imported; any other value there ends the call
        ' with nothing recorded.
        If linea.Substring(13, 1) <> "2" Then
            Return
        End If

        Dim archivoRespuesta As New ArchivoRespTarjetaTuyaNBCH()
        archivoRespuesta.NombreArchivo = archivoNombre
        ' Fixed-width layout: commerce number at 0–12, card at 14–29, reference at 30–41,
        ' instalment fields at 42–49, amount at 50–60, period at 61–65, currency at 66 and error
        ' code at 67–68, each trimmed and kept as text.
        archivoRespuesta.NumrComrc = linea.Substring(0, 13).Trim()
        archivoRespuesta.NumrTarjt = linea.Substring(14, 16).Trim()
        archivoRespuesta.NumrRefrn = linea.Substring(30, 12).Trim()
        archivoRespuesta.CuotActiv = linea.Substring(42, 3).Trim()
        archivoRespuesta.CantCuots = linea.Substring(45, 3).Trim()
        archivoRespuesta.FrecDebtc = linea.Substring(48, 2).Trim()
        archivoRespuesta.ImprEntrs = linea.Substring(50, 9).Trim()
        archivoRespuesta.ImprDecml = linea.Substring(59, 2).Trim()
        archivoRespuesta.PerdDebtc = linea.Substring(61, 5).Trim()
        archivoRespuesta.Tipomoned = linea.Substring(66, 1).Trim()
        archivoRespuesta.CodgError = linea.Substring(67, 2).Trim()

        Dim impEntrs As Long = 0
        Dim impDecml As Integer = 0

        ' A failed parse leaves zero, so a blank or non-numeric amount becomes 0 instead of
        ' throwing.
        Long.TryParse(archivoRespuesta.ImprEntrs, impEntrs)
        Integer.TryParse(archivoRespuesta.ImprDecml, impDecml)

        ' Example: ImprEntrs "000001234" and ImprDecml "56" give 1234 + 56 / 100D = 1234.56;
        ' dividing by a Decimal literal keeps the cents exact.
        archivoRespuesta.Importe = impEntrs + (impDecml / 100D)

        archivoRespuesta.CodigoConfirmacion = archivoRespuesta.CodgError

        ' A blank code counts as accepted, just like "00"; any other code marks the line rejected
        ' and looks up its description.
        If archivoRespuesta.CodgError = "00" OrElse String.IsNullOrWhiteSpace(archivoRespuesta.CodgError) Then
            archivoRespuesta.Confirmado = "SI"
            archivoRespuesta.DescripcionConfirmacion = "OPERACION ACEPTADA"
        Else
            archivoRespuesta.Confirmado = "NO"
            archivoRespuesta.DescripcionConfirmacion = SeleccionarErrorTuyaNBCH(archivoRespuesta.CodgError)
        End If

        Dim facturaId As Integer = 0
        Dim factura As New factura()
        ' The reference field carries the invoice id; if it is not an integer, facturaId stays 0,
        ' no lookup runs, and the unfilled factura is tested below.
        If Integer.TryParse(archivoRespuesta.NumrRefrn, facturaId) Then
            factura.FillByfactura(facturaId, getConn)
        End If

        ' The file name uses today's date, so every failure from the same day goes into one
        ' desktop file; WriteAllText with True appends rather than overwrites.
        Dim nombreArchivoErrores As String = $"Errores_TuyaNBCH_{FechaHoy.ToString("dd-MM-yyyy")}.txt"
        Dim archivoErrores As String = My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & nombreArchivoErrores

        ' A missing invoice overrides an accepted bank code: Confirmado becomes "NO" and the
        ' description is replaced. The log quotes the raw reference text, while the description
        ' shows the parsed id, which is 0 when unparsable.
        If factura IsNot Nothing AndAlso factura.id > 0 Then
            archivoRespuesta.Entidad = factura.Entidad
        Else
            archivoRespuesta.ErrorEntidad = "SI"
            archivoRespuesta.Confirmado = "NO"
            archivoRespuesta.DescripcionConfirmacion = $"Factura no encontrada con ID: {facturaId}"
            Dim mensajeError As String = $"No se encontró la factura con ID Nº: {archivoRespuesta.NumrRefrn} | Tarjeta: {archivoRespuesta.NumrTarjt}"
            My.Computer.FileSystem.WriteAllText(archivoErrores, mensajeError & vbCrLf & linea & vbCrLf & vbCrLf, True)
            huboErrores = True
        End If

        ' Validar pagos de la factura
        If factura.lst_Pago.Any() Then
            ' The convenio account is taken only from the payment form of the first payment in
            ' lst_Pago.
            archivoRespuesta.CuentaConvenio = factura.lst_Pago.First().Forma_pago.cuenta_id
        Else
            ' With no payments the account is 0 and the line is rejected, but the earlier
            ' description is kept. If the invoice was also not found, both failures are logged
            ' separately.
            archivoRespuesta.CuentaConvenio = 0
            archivoRespuesta.ErrorEntidad = "SI"
            archivoRespuesta.Confirmado = "NO"
            Dim mensajeError As String = $"Factura ID Nº: {archivoRespuesta.NumrRefrn} no tiene pagos asociados | Tarjeta: {archivoRespuesta.NumrTarjt}"
            My.Computer.FileSystem.WriteAllText(archivoErrores, mensajeError & vbCrLf & linea & vbCrLf & vbCrLf, True)
            huboErrores = True
        End If

        archivoRespuesta.CuentaCredito = IdCuentaCredito

        ' The record is added even when rejected or unmatched; Confirmado and ErrorEntidad carry
        ' its status.
        lstArchivoRespTarjetaTuyaNBCH.Add(archivoRespuesta)

        ' Copies the shared fields into the bank-wide shape, with a fixed convenio description and
        ' the commerce number in Opcional1.
        Dim archivoRespuestaBco As New ArchivoRespBco()
        archivoRespuestaBco.NombreArchivo = archivoRespuesta.NombreArchivo
        archivoRespuestaBco.NroTarjeta = archivoRespuesta.NumrTarjt
        archivoRespuestaBco.Importe = archivoRespuesta.Importe
        archivoRespuestaBco.CodigoConfirmacion = archivoRespuesta.CodigoConfirmacion
        archivoRespuestaBco.DescripcionConfirmacion = archivoRespuesta.DescripcionConfirmacion
        archivoRespuestaBco.Confirmado = archivoRespuesta.Confirmado
        archivoRespuestaBco.CuentaConvenio = archivoRespuesta.CuentaConvenio
        archivoRespuestaBco.CuentaCredito = archivoRespuesta.CuentaCredito
        archivoRespuestaBco.DescripcionConvenio = "TUYA DEBITO CREDITO NBCH"
        archivoRespuestaBco.ErrorEntidad = archivoRespuesta.ErrorEntidad
        archivoRespuestaBco.Entidad = archivoRespuesta.Entidad
        archivoRespuestaBco.Opcional1 = archivoRespuesta.NumrComrc
        ' Holds "0" when the reference was not numeric.
        archivoRespuestaBco.FacturaId = facturaId.ToString()

        ' The settlement date comes from the file name's extension without its dot, so a name
        ' ending in an eight-digit yyyyMMdd extension sets that date; any other extension keeps
        ' FechaHoy.
        Dim fechaRend As String = System.IO.Path.GetExtension(archivoNombre).TrimStart("."c)
        Dim FechaRendicion As Date = FechaHoy

        If fechaRend.Length = 8 Then
            Dim dt As Date
            ' With an exact format, an impossible value such as month 13 fails to parse and leaves
            ' FechaHoy in place.
            If Date.TryParseExact(fechaRend, "yyyyMMdd", Nothing, System.Globalization.DateTimeStyles.None, dt) Then
                FechaRendicion = dt
            End If
        End If

        archivoRespuestaBco.FechaRendicion = FechaRendicion
        lstArchivoRespBco.Add(archivoRespuestaBco)
    End Sub

    ''' <summary>
    ''' Maps the two-character rejection code to a fixed description, trimming it first. Codes not
    ''' listed, including gaps in the numbering such as "17", return a message quoting the code as
    ''' received. The "00" case is never reached from the importer, which handles "00" before
    ''' calling.
    ''' </summary>
    Private Function SeleccionarErrorTuyaNBCH(codigo As String) As String
        Select Case codigo.Trim()
            Case "00"
                Return "OPERACION ACEPTADA"
            Case "01"
                Return "RESUMEN SIN CUPONES"
            Case "02"
                Return "DIFERENCIA EN CANTIDAD CUPONES"
            Case "03"
                Return "DIFERENCIA EN IMPORTE CUPONES"
            Case "11"
                Return "COMERCIO INEXISTENTE"
            Case "12"
                Return "ENTIDAD SUCURSAL INEXISTENTE"
            Case "13"
                Return "COMERCIO DADO DE BAJA"
            Case "14"
                Return "COMERCIO INACTIVO"
            Case "15"
                Return "EXCEDE CUOTAS COMERCIO"
            Case "16"
                Return "CANTIDAD DE CUOTAS NO PERMITIDO"
            Case "18"
                Return "NO HABILITADO P/ ESTA TARJETA"
            Case "19"
                Return "COMERCIO NO HABILITADO"
            Case "21"
                Return "PREFIJO DE TARJETA INVALIDO"
            Case "22"
                Return "NRO DE TARJETA INEXISTENTE"
            Case "23"
                Return "TARJETA DADA DE BAJA"
            Case "24"
                Return "TARJETA VENCIDA"
            Case "25"
                Return "TARJETA EN BOLETIN"
            Case "26"
                Return "TARJETA EN BOLETIN CAPTURA"
            Case "27"
                Return "TARJETA CON DENUNCIA"
            Case "28"
                Return "TARJETA EN BOLETIN OBSERVADA"
            Case "29"
                Return "TARJETA INACTIVA"
            Case "30"
                Return "TARJETA NO HABILITADA"
            Case "31"
                Return "CODIGO AUTORIZACION REQUERIDO"
            Case "32"
                Return "DIFIEREN DATOS DE AUTORIZACION"
            Case "33"
                Return "CODIGO DE AUTORIZACION INEX"
            Case "34"
                Return "CODIGO DE AUTORIZACION BAJA"
            Case "35"
                Return "CODIGO DE AUTORIZACION APLICADO"
            Case "36"
                Return "DIFIEREN DATOS AUTO. IMPORTE"
            Case "37"
                Return "DIFIEREN DATOS AUTO. MONEDA"
            Case "38"
                Return "DIFIEREN DATOS AUTO. CUOTAS"
            Case "39"
                Return "DIFIEREN DATOS AUTO. FECHA"
            Case "40"
                Return "DIFIEREN DATOS AUTO. COMERCIO"
            Case "41"
                Return "CUPON MANUSCRITO"
            Case "42"
                Return "IMPORTE 0 O ILEGIBLE"
            Case "43"
                Return "CUPON DUPLICADO"
            Case "44"
                Return "IMPORTE INFERIOR AL MINIMO"
            Case "45"
                Return "IMPORTE SUPERIOR AL MAXIMO"
            Case "46"
                Return "IMPORTE S/DTO MAYOR AL MAXIMO"
            Case "47"
                Return "NO CUMPLE NORMAS OPERATIVAS"
            Case "48"
                Return "ANTIGUEDAD DEL CUPON EXCEDIDA"
            Case "49"
                Return "CANT CUOTAS SUP AL MAXIMO"
            Case "50"
                Return "IMPORTE S/DTO MAYOR AL TOTAL"
            Case "51"
                Return "ENTIDAD NO HABILITADA"
            Case "52"
                Return "CUENTA INEXISTENTE"
            Case "53"
                Return "CUENTA DADA DE BAJA"
            Case "54"
                Return "CUENTA VENCIDA"
            Case "55"
                Return "CUENTA EN BOLETIN"
            Case "58"
                Return "EXCEDE CUOTAS CUENTA"
            Case "59"
                Return "CUENTA INACTIVA"
            Case "61"
                Return "IMPORTE MAYOR AL DISPONIBLE"
            Case "62"
                Return "IMPORTE MAYOR AL DISP. CUOTA 1"
            Case "63"
                Return "IMPORTE MAYOR AL DISP. CUOTAS"
            Case "64"
                Return "IMPORTE MAYOR AL DISP. ADEL"
            Case "65"
                Return "IMPORTE MAYOR AL DISP. TICKETS"
            Case "69"
                Return "IMPORTE MAYOR AL DISP. (CUENTA)"
            Case "71"
                Return "NUMERO DE DOCUMENTO ERRONEO"
            Case "72"
                Return "FECHA DE NACIMIENTO ERRONEA"
            Case "73"
                Return "CODIGO DE SEGURIDAD ERRONEO"
            Case "74"
                Return "CODIGO DE MONEDA ERRONEO"
            Case "80"
                Return "TRANSACCION ERRONEA"
            Case "81"
                Return "CLEARING NO PERMITIDO"
            Case "82"
                Return "T. FLOTA DATOS INCORRECTOS"
            Case "87"
                Return "ERROR DE ARCHIVO"
            Case "88"
                Return "NO EXISTE OPERACION ORIGINAL"
            Case "89"
                Return "FECHA ILOGICA"
            Case "90"
                Return "ERROR DE SISTEMA"
            Case "91"
                Return "TIPO AUTORIZACION INVALIDO"
            Case "92"
                Return "TIPO OPERACION INVALIDO"
            Case "93"
                Return "DATOS ERRONEOS"
            Case Else
                Return $"Código de rechazo desconocido: '{codigo}'"
        End Select
    End Function

End Class
