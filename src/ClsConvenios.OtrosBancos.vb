Imports modEntities

Partial Public Class ClsConvenios

#Region "Banco Rio, Entre Rios, Patagonia, MACRO, Galicia, Comafi"
    ''' <summary>
    ''' Archivo .deb del Banco Rio: un registro "21" por cuota con el CBU (34,22), el vencimiento de
    ''' la cuota aaaammdd (56,8; este convenio no usa la fecha del banco), el importe en centavos
    ''' (64,16) y el id de la factura (80,15); la respuesta (95,3) queda en blanco. Las cuotas sin CBU
    ''' quedan afuera.
    ''' </summary>
    Public Sub ArchivoBcoRioDebitoDirecto(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim lineas As New List(Of String)
        For Each l As libro_diario In CuotasConCbu(errores, "")
            lineas.Add("21" & Space(32) & Campo(CbuDe(l), 22) & l.vencimiento.ToString("yyyyMMdd") &
                       Numero(Centavos(l.v_Importe), 16) & Numero(l.Proceso.factura_id, 15) & Space(3))
        Next
        EscribirArchivo("BCORIO_" & vto.ToString("yyyyMMdd") & "_" & lote & ".deb", Nothing, lineas)
    End Sub

    ''' <summary>
    ''' Archivo .txt del Banco Entre Rios: cabecera "5200" con el vencimiento aaaammdd y el lote, y un
    ''' detalle "6" por cuota con el importe en centavos (25,14), el id de la factura (39,14) y el id
    ''' del cliente (54,22); la respuesta (76,3) y la fecha de debito (86,8) quedan en blanco. El
    ''' lector busca la cuenta del cliente, asi que las cuotas sin CBU quedan afuera.
    ''' </summary>
    Public Sub ArchivoBcoEntreRios(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim lineas As New List(Of String)
        For Each l As libro_diario In CuotasConCbu(errores, "")
            lineas.Add("6" & Space(24) & Numero(Centavos(l.v_Importe), 14) & Numero(l.Proceso.factura_id, 14) & Space(1) &
                       Numero(l.entidad_id, 22) & Space(3) & Space(15))
        Next
        EscribirArchivo("BCOENTRERIOS_" & vto.ToString("yyyyMMdd") & "_" & lote & ".txt", "5200" & vto.ToString("yyyyMMdd") & lote, lineas)
    End Sub

    ''' <summary>
    ''' Archivo ORI*.246 del Banco Patagonia: un registro "D" por cuota con el id del cliente adherido
    ''' (34,22), el id de la factura (89,15), el importe en centavos (104,10) y el vencimiento
    ''' ddmmaaaa (172,8); la respuesta (151,3) queda en blanco. El lector toma la primera cuenta del
    ''' cliente, asi que las cuotas sin CBU quedan afuera.
    ''' </summary>
    Public Sub ArchivoBcoPatagonia(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim lineas As New List(Of String)
        For Each l As libro_diario In CuotasConCbu(errores, "")
            lineas.Add("D" & Space(33) & Numero(l.entidad_id, 22) & Space(33) & Numero(l.Proceso.factura_id, 15) &
                       Numero(Centavos(l.v_Importe), 10) & Space(37) & Space(3) & Space(18) & vto.ToString("ddMMyyyy"))
        Next
        EscribirArchivo("ORI" & vto.ToString("yyyyMMdd") & lote & ".246", Nothing, lineas)
    End Sub

    ''' <summary>
    ''' Archivo pagpa*.lis de MACRO, sin cabecera: una linea por cuota con el DNI (21,11, sin ceros
    ''' porque once digitos se leen como CUIT), el importe en centavos (49,11), el CBU (67,15) y el
    ''' importe a mover (108,11), que el banco corrige con lo debitado; el estado (87,1) queda en
    ''' blanco. Las cuotas de clientes sin documento quedan afuera.
    ''' </summary>
    Public Sub GenerarArchivoMacro(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim lineas As New List(Of String)
        For Each l As libro_diario In CuotasConDato("documento", Function(x) x.vDocumento <> 0, errores, "")
            lineas.Add(Space(21) & Campo(l.vDocumento, 11) & Space(17) & Numero(Centavos(l.v_Importe), 11) & Space(7) &
                       Campo(Right(CbuDe(l), 15), 15) & Space(5) & Space(1) & Space(20) & Numero(Centavos(l.v_Importe), 11))
        Next
        EscribirArchivo("pagpa" & vto.ToString("yyyyMMdd") & "_" & lote & ".lis", Nothing, lineas)
    End Sub

    ''' <summary>
    ''' Archivo de Galicia, que no tiene lector: un registro por cuota con CBU, id de factura, importe
    ''' en centavos y vencimiento (ver RegistroSinLector). sec es la secuencia del dia.
    ''' </summary>
    Public Sub GenerarArchivoGalicia(vto As Date, ByRef errores As Integer, sec As Integer)
        EscribirArchivo("GALICIA_" & vto.ToString("yyyyMMdd") & "_" & sec & ".txt", Nothing,
                        CuotasConCbu(errores, "").Select(Function(l) RegistroSinLector(l, vto)).ToList)
    End Sub

    ''' <summary>
    ''' Archivo de Comafi y Comafi SRL, que no tienen lector: el mismo registro que Galicia. El nombre
    ''' lleva la cuenta del convenio para que los dos no se pisen.
    ''' </summary>
    Public Sub GenerarArchivoComafi(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim cuenta As Integer = If(lstLibroDiario.FirstOrDefault?.cuenta_id, 0)
        EscribirArchivo("COMAFI_" & cuenta & "_" & vto.ToString("yyyyMMdd") & "_" & lote & ".txt", Nothing,
                        CuotasConCbu(errores, "").Select(Function(l) RegistroSinLector(l, vto)).ToList)
    End Sub

    ''' <summary>
    ''' Registro fijo de 60 caracteres: CBU (0,22), id de factura (22,15), importe en centavos
    ''' (37,15) y vencimiento aaaammdd (52,8).
    ''' </summary>
    Private Function RegistroSinLector(l As libro_diario, vto As Date) As String
        Return Campo(CbuDe(l), 22) & Numero(l.Proceso.factura_id, 15) & Numero(Centavos(l.v_Importe), 15) & vto.ToString("yyyyMMdd")
    End Function
#End Region

End Class
