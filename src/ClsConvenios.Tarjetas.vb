Imports modEntities

Partial Public Class ClsConvenios

#Region "Tarjetas y compania financiera"
    ''' <summary>
    ''' Archivo de debito de Tarjeta Naranja: cabecera "C114018199" y un detalle "D" por cuota, con
    ''' la tarjeta en 1-16, el importe en centavos en 17-28, el vencimiento en 29-36, el id de la
    ''' factura en 37-66 y el codigo de respuesta (en blanco) en 112-114, como lo lee
    ''' ImportarArchivoNaranja.
    ''' </summary>
    Public Sub ArchivoNaranja(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim detalle As New List(Of String)
        Dim total As Decimal = 0

        For Each l As libro_diario In CuotasConTarjeta(errores, "")
            detalle.Add(Campo("D" & Campo(Tarjeta(l), 16) & Numero(Centavos(l.v_Importe), 12) & vto.ToString("yyyyMMdd") &
                              Campo(l.Proceso.factura_id, 30), 115))
            total += l.v_Importe
        Next

        EscribirArchivo("NARANJA_" & vto.ToString("yyyyMMdd") & "_" & lote & ".txt",
                        Campo("C114018199" & vto.ToString("yyyyMMdd") & Numero(detalle.Count, 7) & Numero(Centavos(total), 15), 115), detalle)
    End Sub

    ''' <summary>
    ''' Nuevo diseño de Cabal: un registro de 262 caracteres por cuota, como lo lee
    ''' ImportarArchivoResTarjetaCabal (id de la factura en 0-8, tarjeta en 9-24, importe en 25-35 y
    ''' 245-261, fecha de presentacion ddmmyy en 143-148, titular en 149-173, comercio en 176-186).
    ''' El resultado de novedad (115) queda en blanco. El nombre empieza con
    ''' COM_002_[NRO_COMERCIO_CONVENIO], que es como ImportarArchivo reconoce la respuesta.
    ''' </summary>
    Public Sub GenerarArchivoCABAL(vto As Date, ByRef errores As Integer, ByRef mjErr As String, dgv As DataGridView)
        Dim comercio As String = cfg_Configuracion.Param_NRO_COMERCIO_CONVENIO
        Dim lineas As New List(Of String)

        For Each l As libro_diario In CuotasConTarjeta(errores, mjErr)
            lineas.Add(Numero(l.Proceso.factura_id, 9) & Campo(Tarjeta(l), 16) & Numero(Centavos(l.v_Importe), 11) & Space(39) &
                       Campo(l.Entidad.localidad, 20) & Space(23) & Campo("CUOTA " & l.cuota & "/" & l.cuotas, 25) &
                       vto.ToString("ddMMyy") & Campo(l.Entidad.AyN, 25) & Space(2) & Numero(comercio, 11) & Space(58) &
                       Numero(Centavos(l.v_Importe), 17))
        Next

        EscribirArchivo("COM_002_" & comercio & "_" & vto.ToString("yyyyMMdd") & ".txt", Nothing, lineas)
    End Sub

    ''' <summary>
    ''' Diseño antiguo de las tarjetas de credito: la planilla con las columnas que lee
    ''' ImportarArchivoTarjeta (el emisor agrega Aplicado y Observaciones al responder).
    ''' </summary>
    Public Sub GenerarArchivoTarjetaCredito(vto As Date, ByRef errores As Integer, ByRef mjErr As String, dgv As DataGridView)
        ExportarGrilla(dgv, CuotasConTarjeta(errores, mjErr).Select(Function(l, i) New With {.Numero_Fila = i + 1, .ID_User = l.Proceso.factura_id,
                                                .Nro_Tarjeta = Tarjeta(l), .Importe = l.v_Importe,
                                                .Dato_Opcional = l.comprobante, .Dato_Opcional_2 = l.cuota}).ToList)
    End Sub

    ''' <summary>
    ''' La planilla de la compañia financiera: una fila CompaniaFinanciera por cuota, con las
    ''' columnas que lee ImportarArchivoCompaniaFinanciera; DEBITADO y COMENTARIO son la respuesta y
    ''' quedan en blanco.
    ''' </summary>
    Public Sub GenerarExcelCompaniaFinanciera(vto As Date, ByRef errores As Integer, ByRef mjErr As String, dgv As DataGridView)
        Dim filas As New List(Of CompaniaFinanciera)

        For Each l As libro_diario In lstLibroDiario
            filas.Add(New CompaniaFinanciera With {
                      .IDENTIFICADOR_DEBITO = l.Proceso.factura_id, .CUIL = l.Entidad.cuil, .NOMBRE_APELLIDO = l.Entidad.AyN,
                      .NUMERO_DOCUMENTO = l.Entidad.nro_documento, .MONTO = l.v_Importe.ToString("0.00"),
                      .PERIODO_ABONADO = l.vencimiento.ToString("MM/yyyy"), .DEBITADO = "", .COMENTARIO = "",
                      .DATO_OPCIONAL = l.comprobante, .DATO_OPCIONAL_2 = l.cuota})
        Next

        ExportarGrilla(dgv, filas)
    End Sub

    ''' <summary>
    ''' Tarjeta Tuya del NBCH: un registro tipo "2" por cuota, como lo lee
    ''' ImportarArchivoResTarjetaTuyaNBCH (comercio 0-12, tarjeta 14-29, id de la factura 30-41,
    ''' cuota 42-44 de 45-47, importe en pesos 50-58 y centavos 59-60, codigo de error en blanco en
    ''' 67-68). El archivo se llama D[ultimos 7 del comercio].[yyyymmdd], como la respuesta.
    ''' Devuelve la cantidad de registros escritos.
    ''' </summary>
    Public Function ArchTarjetaCreditoNBCH(vto As Date) As Integer
        Dim comercio As String = cfg_Configuracion.Param_NUMERO_COMERCIO_TARJETA_CREDITO_NBCH
        Dim lineas As New List(Of String)

        For Each l As libro_diario In CuotasConTarjeta(0, "")
            lineas.Add(Campo(Numero(comercio, 13) & "2" & Campo(Tarjeta(l), 16) & Numero(l.Proceso.factura_id, 12) &
                             Numero(l.cuota, 3) & Numero(l.cuotas, 3) & "01" & Numero(Centavos(l.v_Importe) \ 100, 9) &
                             Numero(Centavos(l.v_Importe) Mod 100, 2) & vto.ToString("MM/yy", Globalization.CultureInfo.InvariantCulture), 85))
        Next

        Return EscribirArchivo("D" & comercio.Substring(comercio.Length - 7) & "." & vto.ToString("yyyyMMdd"), Nothing, lineas)
    End Function

    ''' <summary>
    ''' Las cuotas con numero de tarjeta; las demas quedan fuera del archivo (ver CuotasConDato).
    ''' </summary>
    Private Function CuotasConTarjeta(ByRef errores As Integer, ByRef mjErr As String) As List(Of libro_diario)
        Return CuotasConDato("Nro. de Tarjeta", Function(l) Tarjeta(l) <> "", errores, mjErr)
    End Function

    ''' <summary>
    ''' El numero de tarjeta de la cuota: el comprobante del primer pago de la factura.
    ''' </summary>
    Private Shared Function Tarjeta(l As libro_diario) As String
        Return l.v_PrimerPagoCtaCteComprobante.Trim
    End Function

    ''' <summary>
    ''' Muestra las filas en la grilla, con "_" como espacio en los titulos de las columnas, y la
    ''' exporta con DataGridView2Excel.
    ''' </summary>
    Private Sub ExportarGrilla(dgv As DataGridView, filas As Object)
        dgv.AutoGenerateColumns = True
        dgv.DataSource = filas
        For Each c As DataGridViewColumn In dgv.Columns
            c.HeaderText = c.DataPropertyName.Replace("_", " ")
        Next
        modFunciones.FuncUtiles.DataGridView2Excel(dgv)
    End Sub
#End Region

End Class
