' Turns bank response files into ArchivoRespBco records and appends them to the shared
' lstArchivoRespBco list: MACRO collections (an Excel table or fixed-width text lines), MACRO
' reversions, and Banco Patagonia lines, which arrive one per call. Each record finds its customer
' by DNI/CUIT or account, then gets Confirmado set to "SI" or "NO" with a readable
' DescripcionConfirmacion. In the MACRO paths, a failure on any row is rethrown with the DNI in
' the message, so the import stops partway and earlier rows stay in the list. In the Patagonia
' path, a customer that can't be found is written to an error text file on the desktop instead of
' being added.
Imports MySql.Data.MySqlClient
Imports Telerik.WinControls.UI
Imports modEntities

Partial Friend Class ClsRendiciones
    Inherits ClsMain

    ''' <summary>
    ''' Converts a rejection code to its description without regard to case, since the code is
    ''' upper-cased before matching. For example "r10" gives "Falta de Fondos", and a code not in
    ''' the table, such as "R99", comes back unchanged. codigo must not be Nothing, because ToUpper
    ''' is called on it directly.
    ''' </summary>
    Private Function GetDescripcionRechazoNBCH_DD(codigo As String) As String

        Select Case codigo.ToUpper
            Case "R02"
                Return "Cta Cerrada p/Orden judicial"
            Case "R03"
                Return "Cuenta Inexistente"
            Case "R04"
                Return "Numero de Cuenta Invalido"
            Case "R07"
                Return "Solicitud de la Enti. origin."
            Case "R08"
                Return "Orden de no pagar"
            Case "R09"
                Return "Dia no Laborable"
            Case "R10"
                Return "Falta de Fondos"
            Case "R13"
                Return "Suc/Entid/Destino Inexistente"
            Case "R14"
                Return "Id. Cliente en Empr. Erronea"
            Case "R15"
                Return "Baja de Servicios"
            Case "R17"
                Return "Error de Formato"
            Case "R18"
                Return "Fecha de Compensacion Erronea"
            Case "R19"
                Return "Importe Erroneo"
            Case "R20"
                Return "Mon Distinta a la Cta de Deb."
            Case "R23"
                Return "Sucursal no Habilitada"
            Case "R24"
                Return "Transaccion Duplicada"
            Case "R25"
                Return "Error en Registro Adicional"
            Case "R26"
                Return "Error en campo Mandatario"
            Case "R27"
                Return "Error en Contador de Registro"
            Case "R28"
                Return "Rechazo 1º vencimiento"
            Case "R29"
                Return "Reversion ya efectuada"
            Case "R31"
                Return "Vuelta Atras de Camara"
            Case "R34"
                Return "Cliente no Adherido"
            Case "R75"
                Return "Fecha invalida"
            Case "R76"
                Return "Err. FLD11 de CAB de lote"
            Case "R77"
                Return "Error en FLD 4 Reg.Individual"
            Case "R78"
                Return "Error en FLD 5 Reg. Individual"
            Case "R79"
                Return "Error en FLD 7 Reg. Individual"
            Case "R80"
                Return "Err. FLD3 del Reg. adicional"
            Case "R86"
                Return "Id. de la Empresa Erronea"
            Case "R87"
                Return "Error en FLD 9 de R.I. 1º byte"
            Case "R88"
                Return "Error FLD 2 de Reg.Individual"
            Case "R89"
                Return "Error en Trans. no monetarias"
            Case "R90"
                Return "Trns. no corresp. no existe Or"
            Case "R91"
                Return "Cod. Ent.Incomp.c/mon.Transac."
            Case "R93"
                Return "Dia no laborable"
            Case "R95"
                Return "Revers. Rcptor. Fuera termino"
        End Select

        ' Reached only when no Case matched, so callers always get a non-empty label for a
        ' non-empty code.
        Return codigo
    End Function

    ''' <summary>
    ''' Known numeric types are converted directly so they never go through culture-dependent text
    ''' parsing. Any other value is trimmed and parsed first with the current culture, then with the
    ''' invariant culture. Nothing, DBNull, blank text and unparseable text such as "abc" all return
    ''' 0 rather than throwing.
    ''' </summary>
    Private Shared Function ParseDecimalSafe(value As Object) As Decimal
        If value Is Nothing OrElse value Is DBNull.Value Then Return 0D
        If TypeOf value Is Decimal Then Return CDec(value)
        If TypeOf value Is Double Then Return CDec(CDbl(value))
        If TypeOf value Is Single Then Return CDec(CSng(value))
        If TypeOf value Is Long Then Return CDec(CLng(value))
        If TypeOf value Is Integer Then Return CDec(CInt(value))

        Dim s As String = value.ToString().Trim()
        If String.IsNullOrEmpty(s) Then Return 0D

        Dim parsed As Decimal
        If Decimal.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, parsed) Then
            Return parsed
        End If
        If Decimal.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, parsed) Then
            Return parsed
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Returns "" for Nothing or DBNull and otherwise the trimmed text, so callers never have to
    ''' handle a null.
    ''' </summary>
    Private Shared Function ParseStringSafe(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return ""
        Return value.ToString().Trim()
    End Function
    ''' <summary>
    ''' Works in one of two modes. When a DataTable is given, its named columns are read and
    ''' DatosArchivo is ignored. With no table, each string in DatosArchivo is parsed as a
    ''' fixed-width line. If both are missing or empty, nothing is added.
    ''' </summary>
    Private Sub ImportarArchivoExcelMACRO(T As DataTable, archivoNombre As String, Optional DatosArchivo() As String = Nothing)

        If T IsNot Nothing Then
            ' Checks every row before building any record, so a single non-numeric abonado rejects
            ' the whole table and adds nothing to lstArchivoRespBco.
            If (From fila As DataRow In T.Rows Where Not IsNumeric(fila("abonado"))).Select(Function(fila) fila("abonado")).Any() Then
                Throw New Exception("NO SE ENCONTRO LA COLUMNA ABONADO O ALGUNO DE LOS DATOS DE LA COLUMNA NO ES NUMERICO")

            Else

                ' Declared outside the loop so the Catch can report which DNI was being processed.
                Dim dNI As String = ""

                For Each fila As DataRow In T.Rows
                    Try
                        Dim objArchivoRespBco As New ArchivoRespBco
                        With objArchivoRespBco
                            .NombreArchivo = archivoNombre
                            .FechaRendicion = ClsMain.FechaHoy
                            ' List.Find returns Nothing when no payment method is named "MACRO",
                            ' so reading cuenta_id would throw; that exception is caught below and
                            ' rethrown with the DNI.
                            .CuentaConvenio = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.nombre = "MACRO").cuenta_id
                            .CuentaCredito = parametro.GetValor("CTA_CREDITO_MACRO", "11210028", "CUENTA CREDITO DONDE LE DEPOSITAN LAS RENDICIONES DE MACRO")
                            .Cbu = fila("cuenta")
                            .Importe = CDec(fila("imp_aplic"))
                            .NroFila = fila("titular")
                            .Entidad = New entidad

                            dNI = ""

                            ' The abonado column holds the DNI or CUIT used for the customer
                            ' lookup that follows.
                            dNI = fila("abonado")

                            objArchivoRespBco.Entidad = entidad.FillByCUIDNI(dNI, False)

                            ' A lookup counts as not found both when it returns Nothing and when
                            ' it returns an entity whose id is 0.
                            If objArchivoRespBco.Entidad Is Nothing OrElse objArchivoRespBco.Entidad.id = 0 Then
                                objArchivoRespBco.Confirmado = "NO"
                                objArchivoRespBco.DescripcionConfirmacion = "No se encontro el Cliente"
                            Else

                                ' Only imp_aplic decides the outcome. imp_mov and imp_recha appear
                                ' only in the description text. For example, imp_aplic 0 gives
                                ' "NO" with a "Rechazado" description.
                                If objArchivoRespBco.Importe > 0 Then
                                    objArchivoRespBco.Confirmado = "SI"
                                    objArchivoRespBco.DescripcionConfirmacion = "Aplicado: (mov) " & fila("imp_mov") & " - (aplicado) " & fila("imp_aplic") & " = (rechazado) " & fila("imp_recha")
                                Else
                                    objArchivoRespBco.Confirmado = "NO"
                                    objArchivoRespBco.DescripcionConfirmacion = "Rechazado: (mov) " & fila("imp_mov") & " - (aplicado) " & fila("imp_aplic") & " = (rechazado) " & fila("imp_recha")
                                End If

                            End If

                        End With
                        lstArchivoRespBco.Add(objArchivoRespBco)
                    Catch ex As Exception
                        Throw New Exception(String.Format("Error con dni {0}. {1} {2}", dNI, vbCrLf, ex.Message))
                    End Try

                Next

            End If

        Else

            ' Offsets are zero-based Substring positions. The farthest field ends at character
            ' 119, so any shorter line throws, and the Catch rethrows the error with the DNI.
            If DatosArchivo IsNot Nothing AndAlso DatosArchivo.Length > 0 Then

                Dim dNI As String = ""

                For Each linea As String In DatosArchivo

                    Try
                        Dim objArchivoRespBco As New ArchivoRespBco

                        With objArchivoRespBco
                            .NombreArchivo = archivoNombre
                            .FechaRendicion = ClsMain.FechaHoy
                            .CuentaConvenio = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.nombre = "MACRO").cuenta_id
                            .CuentaCredito = parametro.GetValor("CTA_CREDITO_MACRO", "11210028", "CUENTA CREDITO DONDE LE DEPOSITAN LAS RENDICIONES DE MACRO")
                            .Cbu = linea.Substring(67, 15)
                            ' ConvertirADecimal receives the raw fixed-width text of each amount
                            ' field, ImpAplic from position 49 and ImpMov from position 108.
                            Dim ImpAplic As Decimal = ConvertirADecimal(linea.Substring(49, 11))
                            Dim ImpMov As Decimal = ConvertirADecimal(linea.Substring(108, 11))
                            ' This difference is only used in the description. For example,
                            ' ImpAplic 1500 and ImpMov 1000 give ImpRec 500.
                            Dim ImpRec As Decimal = ImpAplic - ImpMov
                            ' The recorded amount is the one taken from position 108, not the one
                            ' from position 49.
                            .Importe = ImpMov
                            .Entidad = New entidad

                            dNI = ""


                            ' The DNI/CUIT occupies 11 characters starting at position 21. It is
                            ' trimmed so that padding does not affect the lookup.
                            dNI = linea.Substring(21, 11).Trim()

                            .Entidad = entidad.FillByCUIDNI(dNI, False)

                            If .Entidad Is Nothing OrElse .Entidad.id = 0 Then
                                .Confirmado = "NO"
                                .DescripcionConfirmacion = "No se encontro el Cliente"
                            Else
                                ' A single status character at position 87 decides the outcome:
                                ' "P" means processed, and even then the record is confirmed only
                                ' when the amount is positive. "R" means rejected, and any other
                                ' character is recorded as an unidentified status.
                                Dim Estado As String = linea.Substring(87, 1).Trim.ToUpper

                                If Estado = "P" Then
                                    If objArchivoRespBco.Importe > 0 Then
                                        .Confirmado = "SI"
                                        .DescripcionConfirmacion = String.Format("Aplicado: (mov) {0} - (aplicado) {1}  = (rechazado) {2}", ImpAplic, ImpMov, ImpRec)
                                    Else
                                        .Confirmado = "NO"
                                        .DescripcionConfirmacion = String.Format("Rechazado: (mov) {0} - (aplicado)  {1} = (rechazado) {2} ", ImpAplic, ImpMov, ImpRec)
                                    End If
                                ElseIf Estado = "R" Then
                                    .Confirmado = "NO"
                                    .DescripcionConfirmacion = "Rechazado: devolvio un codigo de estado R"
                                Else
                                    .Confirmado = "NO"
                                    .DescripcionConfirmacion = String.Format("No se pudo identificar el codido de estado {0}", Estado)
                                End If


                            End If
                        End With

                        lstArchivoRespBco.Add(objArchivoRespBco)
                    Catch ex As Exception
                        Throw New Exception(String.Format("Error con dni {0}. {1} {2}", dNI, vbCrLf, ex.Message))
                    End Try
                Next


            End If

        End If

    End Sub

    ''' <summary>
    ''' Each line after the first becomes a reversion record. The date comes from characters 87 to
    ''' 94 (year, month, day), the amount from 98, the DNI from 44 and the invoice id from 66. Any
    ''' line that is too short or holds an invalid date throws, and the error is rethrown with its
    ''' DNI.
    ''' </summary>
    Private Sub ImportarArchivoReversionMacro(archivoNombre As String, Optional DatosArchivo() As String = Nothing)

        If DatosArchivo IsNot Nothing AndAlso DatosArchivo.Length > 0 Then

            Dim dni As String = ""
            Dim NroLinea As Integer = 0
            For Each linea As String In DatosArchivo

                Try

                    NroLinea += 1

                    If NroLinea = 1 Then
                        Continue For
                    End If
                    Dim objArchivoRespBco As New ArchivoRespBco
                    With objArchivoRespBco

                        .NombreArchivo = archivoNombre

                        .CuentaConvenio = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.nombre = "MACRO").cuenta_id

                        .CuentaCredito = parametro.GetValor("CTA_CREDITO_MACRO", "11210028", "CUENTA CREDITO DONDE LE DEPOSITAN LAS RENDICIONES DE MACRO")

                        Dim dAnio As String = linea.Substring(87, 4)
                        Dim dMes As String = linea.Substring(91, 2)
                        Dim dDia As String = linea.Substring(93, 2)

                        ' The string parts are converted implicitly to integers by the Date
                        ' constructor. A value such as month "13" throws and stops the import.
                        Dim fecha As New Date(dAnio, dMes, dDia)
                        .FechaRendicion = fecha

                        .Importe = ConvertirADecimal(linea.Substring(98, 13))

                        .Entidad = New entidad

                        dni = ""


                        dni = linea.Substring(44, 22).Trim()

                        .Entidad = entidad.FillByCUIDNI(dni, False)

                        ' Marks the record as a reversion so that later processing can tell it
                        ' apart from a collection.
                        .EsUnaReversion = True
                        .FacturaId = linea.Substring(66, 15).Trim()

                        ' The invoice is loaded only when the trimmed field is numeric. Otherwise
                        ' Factura is left as it was, and the check below reads whatever id it
                        ' already holds.
                        If Not String.IsNullOrWhiteSpace(.FacturaId) AndAlso IsNumeric(.FacturaId) Then
                            .Factura.FillByfactura(CInt(.FacturaId), ClsVariablesSesion.Instancia.getConn)
                        End If


                        ' The customer is checked first. The invoice check runs only once a
                        ' customer is found, so a record missing both reports only the customer.
                        If .Entidad Is Nothing OrElse .Entidad.id = 0 Then
                            .Confirmado = "NO"
                            .DescripcionConfirmacion = "No se encontro el Cliente"
                        Else
                            If .Factura.id = 0 Then
                                .Confirmado = "NO"
                                .DescripcionConfirmacion = String.Format("No se encontro la factura con Id: {0}", .FacturaId)
                            Else
                                .Confirmado = "SI"
                                .DescripcionConfirmacion = "REVERSION DE COBRANZA"
                            End If
                        End If

                    End With

                    lstArchivoRespBco.Add(objArchivoRespBco)

                Catch ex As Exception
                    Throw New Exception(String.Format("Error con dni {0}. {1} {2}", dni, vbCrLf, ex.Message))
                End Try


            Next


        End If


    End Sub

    ''' <summary>
    ''' Handles a single Patagonia line, so the caller must supply the lines one at a time. The
    ''' customer account at position 34 is converted with CInt, and non-numeric text throws here
    ''' without being caught. Only lines whose customer is found are added to lstArchivoRespBco.
    ''' </summary>
    Private Sub ImportarArchivoPatagonia(linea As String, archivoNombre As String)

        Dim objArchivoRespBco As New ArchivoRespBco

        With objArchivoRespBco

            .NombreArchivo = archivoNombre

            Dim unAdheridoCBU As New entidad

            Dim CuentaCliente As String = linea.Substring(34, 22).Trim

            unAdheridoCBU.FillByEntidad(CInt(CuentaCliente), getConn())

            If unAdheridoCBU IsNot Nothing AndAlso unAdheridoCBU.id > 0 Then
                .Entidad = unAdheridoCBU
                ' Uses the first account of the entity. First throws if the entity has no
                ' accounts.
                .Cbu = .Entidad.lstEntidadCuenta.First.cbu
                .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_BCO_PATAGONIA", "11410020", "CUENTA CONVENIO BCO PATAGONIA PARA CTA CTE")
                .CuentaCredito = parametro.GetValor("CTA_CREDITO_BCO_PATAGONIA", "11210020", "CUENTA CREDITO BCO PATAGONIA PARA LA RENDICION")
                .DescripcionConvenio = "BCO PATAGONIA"

                ' The 10-digit field carries two implied decimals, so "0000012345" becomes 12345 /
                ' 100 = 123.45.
                .Importe = CDec(linea.Substring(104, 10))
                .Importe = .Importe / 100 'aplicarle los dos ultimos numeros de decimales

                Dim f As New factura
                Dim idcobro As String = linea.Substring(89, 15)

                ' Keeps the text after the first "-". When there is no "-", IndexOf returns -1, so
                ' Substring(0) keeps the whole field. For example, "ABC-000000123" becomes 123
                ' after CInt.
                idcobro = idcobro.Substring(idcobro.IndexOf("-") + 1)


                f.FillByfactura(CInt(idcobro), getConn)
                If f IsNot Nothing AndAlso f.id > 0 Then
                    'SI ENCONTRO LA FACTURA BUENO DOY LA RENDICION
                    .FacturaId = f.id
                    .Factura = f
                    ' A three-character bank response code at position 151. Only "R00" counts as
                    ' accepted.
                    .CodigoConfirmacion = linea.Substring(151, 3)
                    'FECHA ARCHIVO (172, 8) DDMMAAAA
                    Dim dia As String = linea.Substring(172, 2).Trim
                    Dim mes As String = linea.Substring(174, 2).Trim
                    Dim anio As String = linea.Substring(176, 4).Trim
                    ' Falls back to today if any date part is blank. Non-blank parts must still
                    ' form a valid date, or DateSerial's conversion fails.
                    If dia.Length > 0 And mes.Length > 0 And anio.Length > 0 Then
                        .FechaRendicion = DateSerial(anio, mes, dia)
                    Else
                        .FechaRendicion = ClsMain.FechaHoy
                    End If

                    ' For any code other than "R00", the description is looked up with
                    ' SeleccionarErrorBcos.
                    If .CodigoConfirmacion = "R00" Then
                        .Confirmado = "SI"
                    Else
                        .Confirmado = "NO"
                        .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion)
                    End If

                Else
                    'SI NO SE ENCONTRO EL CONTRATO COMO LO MANEJO, LO MEJOR ES DAR RECHAZADO BAJA DE SERVICIO
                    .CodigoConfirmacion = "R999" 'le doy codigo de error para que se pueda recuperar la descripcion y que lo acredite
                    .Confirmado = "NO"
                    ' The unmatched invoice id is added in parentheses so the failing line can be
                    ' traced.
                    .DescripcionConfirmacion = SeleccionarErrorBcos(.CodigoConfirmacion) & " (" & idcobro & ")"
                    .FechaRendicion = ClsMain.FechaHoy

                End If

                ' Runs only on the branch where the customer was found, whether or not the invoice
                ' was.
                lstArchivoRespBco.Add(objArchivoRespBco)

            Else

                Dim mensaje = "Falta dar de alta el cliente CBU Nº: " & CuentaCliente

                .ErrorEntidad = "SI"

                ' The file name is built from FechaHoy's text, with "/" replaced by "-" and ":"
                ' removed so it is a valid file name.
                Dim archivoError = "Errores_" & ClsMain.FechaHoy.ToString.Replace("/", "-").Replace(":", "") & ".txt"

                ' Writes in append mode, so every missing customer that produces the same file
                ' name adds its message and raw line to one file.
                My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & archivoError, mensaje & vbCrLf & linea & vbCrLf & vbCrLf, True)

            End If

        End With

    End Sub

End Class
