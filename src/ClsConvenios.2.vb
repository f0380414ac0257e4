Imports System.IO
Imports System.Text
Imports modEntities

Partial Public Class ClsConvenios

#Region "Banco de Corrientes, Nacion y NBCH"
    ''' <summary>
    ''' Codigo de banco del Nuevo Banco del Chaco: los 3 primeros digitos de sus CBU.
    ''' </summary>
    Private Const CBU_BANCO_NBCH As String = "311"

    ''' <summary>
    ''' Debito automatico del Banco de Corrientes ("BCO CTES DA" y "BCO CTES DA SRL"), con la fecha
    ''' de vencimiento del banco. Devuelve las lineas escritas.
    ''' </summary>
    Public Function ArchBancoCtesDA(vto As Date, ByRef errores As Integer, ByRef mjErr As String) As Integer
        Dim presentacion = parametro.GetValor("PRESENTACION_BCSA_DA", "VELNEVIK", "CODIGO DE PRESENTACION DEL ARCHIVO DEL BANCO DE CORRIENTES DEBITO AUTOMATICO")
        Return ArchBancoCtes("BcoCtesDA_", presentacion, vto, errores, mjErr)
    End Function

    ''' <summary>
    ''' Debito directo del Banco de Corrientes; la fecha del archivo es la de generacion.
    ''' </summary>
    Public Function ArchBancoCtesDD(fechaGen As Date, ByRef errores As Integer, ByRef mjErr As String) As Integer
        Dim presentacion = parametro.GetValor("PRESENTACION_BCSA_DD", "VENTALIBRO", "CODIGO DE PRESENTACION DEL ARCHIVO DEL BANCO DE CORRIENTES DEBITO DIRECTO")
        Return ArchBancoCtes("BcoCtesDD_", presentacion, fechaGen, errores, mjErr)
    End Function

    ''' <summary>
    ''' Registro "D" de ImportarArchivoBcoCtes: CUIT de la empresa en 1, codigo de presentacion en
    ''' 15 (10), ddmmyyyy en 25, CBU en 33 (8) y 44 (14), id de factura en 58 (22), importe en 103
    ''' (10) y la respuesta del banco en 173 (3), en blanco.
    ''' </summary>
    Private Function ArchBancoCtes(prefijo As String, presentacion As String, fecha As Date, ByRef errores As Integer, ByRef mjErr As String) As Integer
        Dim cuit As String = ClsVariablesSesion.Instancia.Empresa.cuit.Replace("-", "").Trim
        Return EscribirArchivoBanco(prefijo & fecha.ToString("yyyyMMdd") & ".txt", Nothing, "CBU",
            Function(l)
                Dim cbu = CbuBanco(l, "")
                If cbu Is Nothing Then Return Nothing
                Return "D" & cuit & Space(3) & presentacion.PadRight(10) & fecha.ToString("ddMMyyyy") &
                       cbu.Substring(0, 8) & Space(3) & cbu.Substring(8, 14) & CampoBanco(l.Proceso.factura_id, 22) &
                       Space(23) & CampoBanco(l.v_Importe, 10) & Space(60) & Space(3)
            End Function, errores, mjErr)
    End Function

    ''' <summary>
    ''' Banco Nacion debito directo. Cabecera "1" con "00000000011" en 2, la fecha y el lote; detalle
    ''' "6": banco 4 (3), sucursal 7 (4) y cuenta 16 (13) del CBU, importe 29 (10), numero de factura
    ''' 42 (4 + 8), respuesta 76 (3) en blanco y vencimiento yymmdd en 85.
    ''' </summary>
    Public Sub ArchBcoNacionDirecto(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim cabecera As String = "1" & "0" & "00000000011" & vto.ToString("yyMMdd") & CampoBanco(lote, 3)
        EscribirArchivoBanco("BcoNacionDirecto_" & vto.ToString("yyyyMMdd") & "_L" & lote & ".txt", cabecera, "CBU",
            Function(l)
                Dim cbu = CbuBanco(l, "")
                If cbu Is Nothing Then Return Nothing
                Return "6" & Space(3) & cbu.Substring(0, 3) & cbu.Substring(3, 4) & Space(5) & cbu.Substring(8, 13) &
                       CampoBanco(l.v_Importe, 10) & Space(3) & CampoBanco(l.comprobante.Replace("-", ""), 12) & Space(22) &
                       Space(3) & Space(6) & vto.ToString("yyMMdd")
            End Function, errores, "")
    End Sub

    ''' <summary>
    ''' Banco Nacion debito inteligente. Cabecera "11630" con la fecha, la secuencia y "D" en 18;
    ''' detalle "2": sucursal y cuenta del CBU en 1 (17), importe 18 (15), vencimiento yyyymmdd 33,
    ''' respuesta 41 (1) y motivo 42 (30) en blanco, id de factura 72 (10).
    ''' </summary>
    Public Sub ArchBcoNacionInteligente(vto As Date, ByRef errores As Integer, sec As Integer)
        Dim cabecera As String = "11630" & vto.ToString("yyyyMMdd") & CampoBanco(sec, 5) & "D"
        EscribirArchivoBanco("BcoNacionInteligente_" & vto.ToString("yyyyMMdd") & "_S" & sec & ".txt", cabecera, "CBU",
            Function(l)
                Dim cbu = CbuBanco(l, "")
                If cbu Is Nothing Then Return Nothing
                Return "2" & cbu.Substring(3, 4) & cbu.Substring(8, 13) & CampoBanco(l.v_Importe, 15) & vto.ToString("yyyyMMdd") &
                       Space(1) & Space(30) & CampoBanco(l.Proceso.factura_id, 10)
            End Function, errores, "")
    End Sub

    ''' <summary>
    ''' NBCH debito directo ("N.B.CH." y "SRL CHACO" con Debito directo): un .csv con las columnas
    ''' RF_DEBIT (id de factura, como lo devuelve la respuesta), CBU, importe y los dos
    ''' vencimientos. Solo van los clientes con un CBU del NBCH; los demas quedan afuera y en
    ''' sinCbu. Devuelve las lineas escritas.
    ''' </summary>
    Public Function ArchNBCHDD(vto As Date, sinCbu As List(Of cliente), vto2 As Date) As Integer
        Return EscribirArchivoBanco("NBCH_DD_" & vto.ToString("yyyyMMdd") & ".csv", "RF_DEBIT;CBU;IMPORTE;VENCIMIENTO_1;VENCIMIENTO_2", "CBU del NBCH",
            Function(l)
                Dim cbu = CbuBanco(l, CBU_BANCO_NBCH)
                If cbu Is Nothing Then
                    If Not sinCbu.Contains(l.Entidad.Cliente) Then sinCbu.Add(l.Entidad.Cliente)
                    Return Nothing
                End If
                Return String.Join(";", CampoBanco(l.Proceso.factura_id, 15), cbu, CampoBanco(l.v_Importe, 15), vto.ToString("yyyyMMdd"), vto2.ToString("yyyyMMdd"))
            End Function, 0, "")
    End Function

    ''' <summary>
    ''' NBCH debito automatico, por documento: codigo de convenio en 0 (6), DNI 80 (15), tipo de pago
    ''' "001" en 95, importe 98 (15), vencimiento yyyymmdd 113, respuesta 121 (1) y texto 122 (30) en
    ''' blanco. Quedan afuera los clientes sin documento. Los que no tienen un CBU del NBCH van a
    ''' sinCbu; con categoria SC (sin cuenta) igual van al archivo, con CC quedan afuera.
    ''' </summary>
    Public Function ArchNBCHDA_NuevoFormato(vto As Date, cat As CategoriaNBCH, codigoConvenio As String, sinCbu As List(Of cliente)) As Integer
        Return EscribirArchivoBanco("NBCH_DA_" & codigoConvenio & "_" & vto.ToString("yyyyMMdd") & ".txt", Nothing, "documento o CBU del NBCH",
            Function(l)
                If CbuBanco(l, CBU_BANCO_NBCH) Is Nothing Then
                    If Not sinCbu.Contains(l.Entidad.Cliente) Then sinCbu.Add(l.Entidad.Cliente)
                    If cat = CategoriaNBCH.CC Then Return Nothing
                End If
                If l.vDocumento = 0 Then Return Nothing
                Return CampoBanco(codigoConvenio, 6) & Space(74) & CampoBanco(l.vDocumento, 15) & "001" & CampoBanco(l.v_Importe, 15) &
                       vto.ToString("yyyyMMdd") & Space(1) & Space(30)
            End Function, 0, "")
    End Function

    ''' <summary>
    ''' Escribe en el Escritorio la cabecera (si hay) y una linea por cuota de lstLibroDiario. Las
    ''' cuotas para las que linea devuelve Nothing quedan afuera: van a lstLibroDiarioErrores, se
    ''' cuentan en errores y se describen en mjErr. Devuelve las lineas de detalle escritas.
    ''' </summary>
    Private Function EscribirArchivoBanco(nombre As String, cabecera As String, falta As String, linea As Func(Of libro_diario, String),
                                          ByRef errores As Integer, ByRef mjErr As String) As Integer
        lstLibroDiarioErrores = Nothing
        Dim lineas As New List(Of String)
        For Each l As libro_diario In lstLibroDiario
            Dim texto As String = linea(l)
            If texto Is Nothing Then
                lstLibroDiarioErrores.Add(l)
                errores += 1
                mjErr &= String.Format("Sin {0}: {1} (factura {2}, cuota {3})", falta, l.vEntidadAyN, l.comprobante, l.cuota) & vbCrLf
            Else
                lineas.Add(texto)
            End If
        Next
        Dim cantidad As Integer = lineas.Count
        If cabecera IsNot Nothing Then lineas.Insert(0, cabecera)
        Dim ruta As String = Path.Combine(FileIO.SpecialDirectories.Desktop, nombre)
        File.WriteAllLines(ruta, lineas, Encoding.Default)
        MessageBox.Show("Se genero el archivo " & ruta & " con " & cantidad & " registros.", "Convenio", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return cantidad
    End Function

    ''' <summary>
    ''' El primer CBU de 22 digitos de la entidad de la cuota, del banco dado (vacio: cualquiera);
    ''' Nothing si no tiene.
    ''' </summary>
    Private Shared Function CbuBanco(l As libro_diario, banco As String) As String
        Return l.Entidad.lstEntidadCuenta.Select(Function(c) c.cbu).FirstOrDefault(Function(c) c.Length = 22 AndAlso c.All(AddressOf Char.IsDigit) AndAlso c.StartsWith(banco))
    End Function

    ''' <summary>
    ''' El campo numerico con ceros a la izquierda hasta el largo; un importe (Decimal) va en centavos.
    ''' </summary>
    Private Shared Function CampoBanco(valor As Object, largo As Integer) As String
        If TypeOf valor Is Decimal Then valor = CLng(valor * 100)
        Return CStr(valor).PadLeft(largo, "0"c)
    End Function
#End Region

End Class
