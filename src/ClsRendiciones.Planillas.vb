' Turns the rows of bank, card and finance-company response tables into ArchivoRespBco records and
' appends them to the shared lstArchivoRespBco list. Each importer gathers invoice ids from one
' column and loads those invoices in one batch with factura.FillListByIds. It then walks the rows,
' linking each record to its invoice, its entity, the account of the invoice's first payment and a
' credit account. The card and finance-company importers stop at the first bad row by throwing.
' The NBCH direct-debit importer instead marks the row, appends the message to a text file on the
' desktop and raises a flag, which ProcesarArchivoNBCH_DD reports after running the import on a
' background task.
Imports System.Data.OleDb
Imports System.Threading.Tasks
Imports modEntities
Imports modEntities.ClsMain
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncUtiles

Partial Friend Class ClsRendiciones
    Inherits ClsMain

    ''' <summary>
    ''' Rows are added to lstArchivoRespBco one at a time, so when a later row throws, the records
    ''' for earlier rows stay in the list. Each invoice is read on its own with FillByfactura.
    ''' </summary>
    Private Sub ImportarArchivoTarjeta(T As DataTable, archivoNombre As String)
        Dim listaIdsFacturas As New List(Of Integer)
        Dim listaFacturas As New List(Of factura)
        ' A single non-numeric "ID User" rejects the whole table before any database lookup, so
        ' nothing from this table is added.
        If T.Rows.Cast(Of DataRow) _
            .Where(Function(fila) Not IsNumeric(fila("ID User"))) _
            .Select(Function(fila) fila("ID User")).Any() Then
            Throw New Exception("Se encontraron caracteres no numericos en ID User")
        End If

        listaIdsFacturas.AddRange(T.Rows.Cast(Of DataRow) _
            .Select(Function(fila) CType(fila("ID User"), Integer)).ToList)

        listaFacturas = factura.FillListByIds(listaIdsFacturas, getConn)
        For Each fila As DataRow In T.Rows
            Dim archivorespbco As New ArchivoRespBco
            With archivorespbco
                .NombreArchivo = archivoNombre
                Dim facturaAlta As New factura
                .FechaRendicion = FechaHoy
                .NroFila = fila("Numero Fila")
                .Opcional1 = fila("Dato Opcional")
                .Opcional2 = fila("Dato Opcional 2")
                .FacturaId = fila("ID User")
                Dim num As Integer
                ' If the value passed IsNumeric but is not a whole Integer, FacturaId is cleared
                ' and .Factura is left unset.
                If Integer.TryParse(.FacturaId, num) Then
                    .FacturaId = num
                    facturaAlta.FillByfactura(.FacturaId, getConn)
                    ' An id still at 0 after the fill counts as "invoice not found".
                    If facturaAlta.id = 0 Then
                        .FacturaId = ""
                        Throw New Exception("No se encontro la factura con id=" & num)
                    Else
                        .Factura = facturaAlta
                    End If

                Else
                    .FacturaId = ""
                End If
                ' The agreement account comes from the payment method of the invoice's first
                ' registered payment.
                .CuentaConvenio = facturaAlta.lst_Pago.First.Forma_pago.cuenta_id
                ' The CTA_CREDITO_TARJETA parameter is read by key, with "11210002" passed as the
                ' default and a description as the third argument.
                .CuentaCredito = parametro.GetValor("CTA_CREDITO_TARJETA", "11210002", "CUENTA CREDITO DONDE LE DEPOSITAN LAS RENDICIONES DE LAS TARJETAS")
                .NroTarjeta = fila("Nro Tarjeta")
                .Importe = CDec(fila("Importe"))
                If fila("Observaciones") IsNot DBNull.Value Then
                    .DescripcionConfirmacion = fila("Observaciones")
                Else
                    .DescripcionConfirmacion = ""
                End If
                ' Only the exact text "Yes" in "Aplicado" maps to "SI". Any other value maps to
                ' "NO".
                .Confirmado = IIf(fila("Aplicado") = "Yes", "SI", "NO")
                ' The entity is loaded through the session connection rather than getConn.
                .Entidad.FillByEntidad(.Factura.entidad_id, ClsVariablesSesion.Instancia.getConn)
            End With
            Me.lstArchivoRespBco.Add(archivorespbco)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same all-or-nothing id check as the card import. Each row is then matched against
    ''' the batch-loaded invoice list instead of being read one by one, and a missing invoice
    ''' throws.
    ''' </summary>
    Private Sub ImportarArchivoCompaniaFinanciera(T As DataTable, archivoNombre As String)
        Dim listaIdsFacturas As New List(Of Integer)
        Dim listaFacturas As New List(Of factura)

        If T.Rows.Cast(Of DataRow) _
                                .Where(Function(fila) Not IsNumeric(fila("IDENTIFICADOR DEBITO"))) _
                                .Select(Function(fila) fila("IDENTIFICADOR DEBITO")).Any() Then
            Throw New Exception("Se encontraron caracteres no numericos en IDENTIFICADOR DEBITO")
        End If
        listaIdsFacturas.AddRange(T.Rows.Cast(Of DataRow) _
                          .Select(Function(fila) CType(fila("IDENTIFICADOR DEBITO"), Integer)).ToList)

        listaFacturas = factura.FillListByIds(listaIdsFacturas, getConn)

        For Each fila As DataRow In T.Rows
            Dim archivorespbco As New ArchivoRespBco
            With archivorespbco
                .NombreArchivo = archivoNombre
                .FacturaId = fila("IDENTIFICADOR DEBITO")
                If Not listaFacturas.Exists(Function(f) f.id = .FacturaId) Then
                    .FacturaId = ""
                    Throw New Exception("No se encontro la factura con id=" & CStr(fila("IDENTIFICADOR DEBITO")))
                Else
                    .Factura = listaFacturas.Find(Function(f) f.id = .FacturaId)
                End If
                .Entidad.FillByEntidad(.Factura.entidad_id, ClsVariablesSesion.Instancia.getConn)
                .Importe = fila("MONTO")
                .FechaRendicion = FechaHoy
                ' "DEBITADO" is copied into Confirmado as it is, with no mapping to SI/NO.
                .Confirmado = fila("DEBITADO")
                .CuentaConvenio = .Factura.lst_Pago.First.Forma_pago.cuenta_id
                ' The credit account comes from cfg_Configuracion rather than from the parametro
                ' table.
                .CuentaCredito = cfg_Configuracion.Param_CTA_CREDITO_COMPANIA_FINANCIERA
                If fila("COMENTARIO") IsNot DBNull.Value Then
                    .DescripcionConfirmacion = fila("COMENTARIO")
                Else
                    .DescripcionConfirmacion = ""
                End If
            End With
            Me.lstArchivoRespBco.Add(archivorespbco)
        Next
    End Sub

    ''' <summary>
    ''' Every row yields exactly one record. Invalid or unmatched rows get their record added early
    ''' and skip to the next row; all other rows, including those caught by the Catch, are added at
    ''' the end of the loop. huboErrores is reset on entry and set by any logged problem.
    ''' </summary>
    Private Sub ImportarArchivoNBCH_DD(T As DataTable, archivoNombre As String, Optional ByRef huboErrores As Boolean = False)
        Dim listaIdsFacturas As New List(Of Integer)
        Dim listaFacturas As New List(Of factura)

        ' The error file is named after today's date and written in append mode, so several
        ' imports on the same day collect in one file.
        Dim rutaErrores As String = $"Errores_NBCH_DD_{FechaHoy:dd-MM-yyyy}.txt"
        Dim rutaCompletaErrores As String = My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & rutaErrores
        huboErrores = False

        For Each fila As DataRow In T.Rows
            ' Leading zeros are stripped before parsing: "000123" becomes 123, while "0000"
            ' becomes "" and fails. Each id is collected only once even when it repeats.
            Dim referenciaStr As String = ParseStringSafe(fila("RF_DEBIT")).TrimStart("0"c)
            Dim referenciaNum As Integer
            If Integer.TryParse(referenciaStr, referenciaNum) AndAlso referenciaNum > 0 Then
                If Not listaIdsFacturas.Contains(referenciaNum) Then
                    listaIdsFacturas.Add(referenciaNum)
                End If
            End If
        Next

        listaFacturas = factura.FillListByIds(listaIdsFacturas, getConn)

        For Each fila As DataRow In T.Rows
            Dim archivorespbco As New ArchivoRespBco
            Try
                With archivorespbco
                    .NombreArchivo = archivoNombre
                    .FechaRendicion = FechaHoy

                    Dim referenciaStr As String = ParseStringSafe(fila("RF_DEBIT")).TrimStart("0"c)
                    Dim referenciaNum As Integer
                    ' An unparsable or zero reference gets an error record without any database
                    ' lookup.
                    If Not Integer.TryParse(referenciaStr, referenciaNum) OrElse referenciaNum = 0 Then
                        .ErrorEntidad = "SI"
                        .Confirmado = "NO"
                        .DescripcionConfirmacion = $"Valor inválido en RF_DEBIT: {fila("RF_DEBIT")}"
                        My.Computer.FileSystem.WriteAllText(rutaCompletaErrores, .DescripcionConfirmacion & vbCrLf & vbCrLf, True)
                        huboErrores = True
                        ' Continue For skips the Add at the bottom of the loop, so the record must
                        ' be added here.
                        Me.lstArchivoRespBco.Add(archivorespbco)
                        Continue For
                    End If
                    .FacturaId = referenciaNum

                    If Not listaFacturas.Exists(Function(f) f.id = referenciaNum) Then
                        .ErrorEntidad = "SI"
                        .Confirmado = "NO"
                        .DescripcionConfirmacion = $"No se encontró la factura con id={referenciaNum} (RF_DEBIT: {fila("RF_DEBIT")})"
                        My.Computer.FileSystem.WriteAllText(rutaCompletaErrores, .DescripcionConfirmacion & vbCrLf & vbCrLf, True)
                        huboErrores = True
                        Me.lstArchivoRespBco.Add(archivorespbco)
                        Continue For
                    End If

                    .Factura = listaFacturas.Find(Function(f) f.id = referenciaNum)
                    .Entidad.FillByEntidad(.Factura.entidad_id, ClsVariablesSesion.Instancia.getConn)

                    ' A missing payment marks the row as an error but processing goes on. The
                    ' MOTIVO_RE branch below then overwrites Confirmado and
                    ' DescripcionConfirmacion, so that message survives only in the error file.
                    If .Factura.lst_Pago.Any Then
                        .CuentaConvenio = .Factura.lst_Pago.First.Forma_pago.cuenta_id
                    Else
                        .CuentaConvenio = ""
                        .ErrorEntidad = "SI"
                        .Confirmado = "NO"
                        .DescripcionConfirmacion = $"La factura id={referenciaNum} no tiene formas de pago registradas."
                        My.Computer.FileSystem.WriteAllText(rutaCompletaErrores, .DescripcionConfirmacion & vbCrLf & vbCrLf, True)
                        huboErrores = True
                    End If

                    .CuentaCredito = parametro.GetValor("CTA_CREDITO_NBCH", "11210001", "CUENTA CREDITO BANCO NUEVO BANCO DEL CHACO PARA LA RENDICION")
                    .Cbu = ParseStringSafe(fila("CBU"))
                    Dim motivoRechazo As String = ParseStringSafe(fila("MOTIVO_RE"))
                    ' An empty MOTIVO_RE means the debit was taken, with the amount from IMP_COMP.
                    ' Otherwise the amount is read from IMP_RECH and the code is kept with its
                    ' description from GetDescripcionRechazoNBCH_DD.
                    If String.IsNullOrEmpty(motivoRechazo) Then
                        .Importe = ParseDecimalSafe(fila("IMP_COMP"))
                        .Confirmado = "SI"
                        .DescripcionConfirmacion = ""
                    Else
                        .Importe = ParseDecimalSafe(fila("IMP_RECH"))
                        .Confirmado = "NO"
                        .CodigoConfirmacion = motivoRechazo
                        .DescripcionConfirmacion = GetDescripcionRechazoNBCH_DD(motivoRechazo)
                    End If
                End With
            Catch ex As Exception
                ' Any other failure, such as the entity fill, marks the row as an error and logs
                ' it. The record is still added, keeping whatever fields were set before the
                ' failure.
                archivorespbco.ErrorEntidad = "SI"
                archivorespbco.Confirmado = "NO"
                archivorespbco.DescripcionConfirmacion = $"Error inesperado procesando RF_DEBIT={fila("RF_DEBIT")}: {ex.Message}"
                My.Computer.FileSystem.WriteAllText(rutaCompletaErrores, archivorespbco.DescripcionConfirmacion & vbCrLf & vbCrLf, True)
                huboErrores = True
            End Try

            Me.lstArchivoRespBco.Add(archivorespbco)
        Next
    End Sub

    ''' <summary>
    ''' The lambda captures the local huboErrores and passes it ByRef, so flags set on the worker
    ''' thread are visible here once the task ends.
    ''' </summary>
    Private Sub ProcesarArchivoNBCH_DD(Table As DataTable, archivoNombre As String)
        Dim formProgress As New Form
        Dim huboErrores As Boolean = False
        Try
            formProgress = CargarBarraDeProgreso()
            Dim tarea = New Task(Sub()
                                     ImportarArchivoNBCH_DD(Table, archivoNombre, huboErrores)
                                 End Sub)
            tarea.Start()
            ' Messages are pumped with DoEvents so the progress form stays responsive. The loop
            ' ends only on RanToCompletion, and a faulted task rethrows its AggregateException
            ' into the Catch below.
            While tarea.Status <> TaskStatus.RanToCompletion
                Application.DoEvents()
                If tarea.IsFaulted Then Throw tarea.Exception
            End While
            CerrarBarraDeProgreso(formProgress)
        Catch ex As AggregateException
            CerrarBarraDeProgreso(formProgress)
            ' Shows the first inner exception's message, which is the error raised inside the
            ' import.
            MessageBox.Show(If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            CerrarBarraDeProgreso(formProgress)
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Runs after either path, so rows logged before a failure still raise the warning. The
        ' file name shown matches the one built in ImportarArchivoNBCH_DD.
        If huboErrores Then
            MessageBox.Show(
            $"Se encontraron errores durante la importación. Revisá el archivo con el detalle en el escritorio:{vbCrLf}{vbCrLf}Errores_NBCH_DD_{FechaHoy:dd-MM-yyyy}.txt",
            "Importación con errores",
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning
            )
        End If
    End Sub
End Class
