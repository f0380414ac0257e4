Imports System.IO
Imports System.Text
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
        Dim mjErr As String = ""
        Dim detalle As New List(Of String)
        Dim total As Decimal = 0

        For Each l As libro_diario In lstLibroDiario
            Dim tarjeta As String = TarjetaDeLaCuota(l, errores, mjErr)
            If tarjeta = "" Then Continue For
            detalle.Add(("D" & tarjeta.PadRight(16) & Format(l.v_Importe * 100, "000000000000") & vto.ToString("yyyyMMdd") &
                         l.Proceso.factura_id.ToString.PadRight(30)).PadRight(115))
            total += l.v_Importe
        Next

        detalle.Insert(0, ("C114018199" & vto.ToString("yyyyMMdd") & detalle.Count.ToString("0000000") & Format(total * 100, "000000000000000")).PadRight(115))
        File.WriteAllLines(Path.Combine(FileIO.SpecialDirectories.Desktop, "NARANJA_" & vto.ToString("yyyyMMdd") & "_" & lote & ".txt"), detalle, Encoding.Default)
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

        For Each l As libro_diario In lstLibroDiario
            Dim tarjeta As String = TarjetaDeLaCuota(l, errores, mjErr)
            If tarjeta = "" Then Continue For
            lineas.Add(l.Proceso.factura_id.ToString("000000000") & tarjeta.PadRight(16) & Format(l.v_Importe * 100, "00000000000") & Space(39) &
                       Strings.Left(l.Entidad.localidad.PadRight(20), 20) & Space(23) & Strings.Left(("CUOTA " & l.cuota & "/" & l.cuotas).PadRight(25), 25) &
                       vto.ToString("ddMMyy") & Strings.Left(l.Entidad.AyN.PadRight(25), 25) & Space(2) & comercio.PadLeft(11, "0"c) & Space(58) &
                       Format(l.v_Importe * 100, "00000000000000000"))
        Next

        File.WriteAllLines(Path.Combine(FileIO.SpecialDirectories.Desktop, "COM_002_" & comercio & "_" & vto.ToString("yyyyMMdd") & ".txt"), lineas, Encoding.Default)
    End Sub

    ''' <summary>
    ''' Diseño antiguo de las tarjetas de credito: la planilla con las columnas que lee
    ''' ImportarArchivoTarjeta (el emisor agrega Aplicado y Observaciones al responder).
    ''' </summary>
    Public Sub GenerarArchivoTarjetaCredito(vto As Date, ByRef errores As Integer, ByRef mjErr As String, dgv As DataGridView)
        Dim conTarjeta As New List(Of libro_diario)

        For Each l As libro_diario In lstLibroDiario
            If TarjetaDeLaCuota(l, errores, mjErr) <> "" Then conTarjeta.Add(l)
        Next

        ExportarGrilla(dgv, conTarjeta.Select(Function(l, i) New With {.Numero_Fila = i + 1, .ID_User = l.Proceso.factura_id,
                                                .Nro_Tarjeta = l.v_PrimerPagoCtaCteComprobante.Trim, .Importe = l.v_Importe,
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
        Dim errores As Integer = 0
        Dim mjErr As String = ""
        Dim lineas As New List(Of String)

        For Each l As libro_diario In lstLibroDiario
            Dim tarjeta As String = TarjetaDeLaCuota(l, errores, mjErr)
            If tarjeta = "" Then Continue For
            lineas.Add((comercio.PadLeft(13, "0"c) & "2" & tarjeta.PadRight(16) & l.Proceso.factura_id.ToString("000000000000") &
                        l.cuota.ToString("000") & l.cuotas.ToString("000") & "01" & Format(Math.Truncate(l.v_Importe), "000000000") &
                        Format((l.v_Importe - Math.Truncate(l.v_Importe)) * 100, "00") & vto.ToString("MM/yy", Globalization.CultureInfo.InvariantCulture)).PadRight(85))
        Next

        File.WriteAllLines(Path.Combine(FileIO.SpecialDirectories.Desktop, "D" & comercio.Substring(comercio.Length - 7) & "." & vto.ToString("yyyyMMdd")), lineas, Encoding.Default)
        Return lineas.Count
    End Function

    ''' <summary>
    ''' El numero de tarjeta de la cuota (el comprobante del primer pago de la factura). Si no
    ''' tiene, la cuota queda fuera del archivo: se agrega a lstLibroDiarioErrores, se cuenta en
    ''' errores, se describe en mjErr y se devuelve "".
    ''' </summary>
    Private Function TarjetaDeLaCuota(l As libro_diario, ByRef errores As Integer, ByRef mjErr As String) As String
        Dim tarjeta As String = l.v_PrimerPagoCtaCteComprobante.Trim
        If tarjeta = "" Then
            lstLibroDiarioErrores.Add(l)
            errores += 1
            mjErr &= "Sin Nro. de Tarjeta: " & l.vEntidadAyN & " (factura " & l.comprobante & ", cuota " & l.cuota & ")" & vbCrLf
        End If
        Return tarjeta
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
