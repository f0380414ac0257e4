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
        Dim lineas As New List(Of String)
        For Each l As libro_diario In CuotasConCbu(errores, mjErr)
            Dim cbu = CbuDe(l)
            lineas.Add("D" & cuit & Space(3) & Campo(presentacion, 10) & fecha.ToString("ddMMyyyy") &
                       cbu.Substring(0, 8) & Space(3) & cbu.Substring(8, 14) & Numero(l.Proceso.factura_id, 22) &
                       Space(23) & Numero(Centavos(l.v_Importe), 10) & Space(60) & Space(3))
        Next
        Return EscribirArchivo(prefijo & fecha.ToString("yyyyMMdd") & ".txt", Nothing, lineas)
    End Function

    ''' <summary>
    ''' Banco Nacion debito directo. Cabecera "1" con "00000000011" en 2, la fecha y el lote; detalle
    ''' "6": banco 4 (3), sucursal 7 (4) y cuenta 16 (13) del CBU, importe 29 (10), numero de factura
    ''' 42 (4 + 8), respuesta 76 (3) en blanco y vencimiento yymmdd en 85.
    ''' </summary>
    Public Sub ArchBcoNacionDirecto(vto As Date, ByRef errores As Integer, lote As Integer)
        Dim lineas As New List(Of String)
        For Each l As libro_diario In CuotasConCbu(errores, "")
            Dim cbu = CbuDe(l)
            lineas.Add("6" & Space(3) & cbu.Substring(0, 3) & cbu.Substring(3, 4) & Space(5) & cbu.Substring(8, 13) &
                       Numero(Centavos(l.v_Importe), 10) & Space(3) & Numero(l.comprobante.Replace("-", ""), 12) & Space(22) &
                       Space(3) & Space(6) & vto.ToString("yyMMdd"))
        Next
        EscribirArchivo("BcoNacionDirecto_" & vto.ToString("yyyyMMdd") & "_L" & lote & ".txt",
                        "1" & "0" & "00000000011" & vto.ToString("yyMMdd") & Numero(lote, 3), lineas)
    End Sub

    ''' <summary>
    ''' Banco Nacion debito inteligente. Cabecera "11630" con la fecha, la secuencia y "D" en 18;
    ''' detalle "2": sucursal y cuenta del CBU en 1 (17), importe 18 (15), vencimiento yyyymmdd 33,
    ''' respuesta 41 (1) y motivo 42 (30) en blanco, id de factura 72 (10).
    ''' </summary>
    Public Sub ArchBcoNacionInteligente(vto As Date, ByRef errores As Integer, sec As Integer)
        Dim lineas As New List(Of String)
        For Each l As libro_diario In CuotasConCbu(errores, "")
            Dim cbu = CbuDe(l)
            lineas.Add("2" & cbu.Substring(3, 4) & cbu.Substring(8, 13) & Numero(Centavos(l.v_Importe), 15) & vto.ToString("yyyyMMdd") &
                       Space(1) & Space(30) & Numero(l.Proceso.factura_id, 10))
        Next
        EscribirArchivo("BcoNacionInteligente_" & vto.ToString("yyyyMMdd") & "_S" & sec & ".txt",
                        "11630" & vto.ToString("yyyyMMdd") & Numero(sec, 5) & "D", lineas)
    End Sub

    ''' <summary>
    ''' NBCH debito directo ("N.B.CH." y "SRL CHACO" con Debito directo): un .csv con las columnas
    ''' RF_DEBIT (id de factura, como lo devuelve la respuesta), CBU, importe y los dos
    ''' vencimientos. Solo van los clientes con un CBU del NBCH; los demas quedan afuera y en
    ''' sinCbu. Devuelve las lineas escritas.
    ''' </summary>
    Public Function ArchNBCHDD(vto As Date, sinCbu As List(Of cliente), vto2 As Date) As Integer
        Dim cuotas = CuotasConDato("CBU del NBCH",
            Function(l)
                If CbuDe(l, CBU_BANCO_NBCH) IsNot Nothing Then Return True
                If Not sinCbu.Contains(l.Entidad.Cliente) Then sinCbu.Add(l.Entidad.Cliente)
                Return False
            End Function, 0, "")
        Return EscribirArchivo("NBCH_DD_" & vto.ToString("yyyyMMdd") & ".csv", "RF_DEBIT;CBU;IMPORTE;VENCIMIENTO_1;VENCIMIENTO_2",
            cuotas.Select(Function(l) String.Join(";", Numero(l.Proceso.factura_id, 15), CbuDe(l, CBU_BANCO_NBCH), Numero(Centavos(l.v_Importe), 15),
                                                  vto.ToString("yyyyMMdd"), vto2.ToString("yyyyMMdd"))).ToList)
    End Function

    ''' <summary>
    ''' NBCH debito automatico, por documento: codigo de convenio en 0 (6), DNI 80 (15), tipo de pago
    ''' "001" en 95, importe 98 (15), vencimiento yyyymmdd 113, respuesta 121 (1) y texto 122 (30) en
    ''' blanco. Quedan afuera los clientes sin documento. Los que no tienen un CBU del NBCH van a
    ''' sinCbu; con categoria SC (sin cuenta) igual van al archivo, con CC quedan afuera.
    ''' </summary>
    Public Function ArchNBCHDA_NuevoFormato(vto As Date, cat As CategoriaNBCH, codigoConvenio As String, sinCbu As List(Of cliente)) As Integer
        Dim cuotas = CuotasConDato("documento o CBU del NBCH",
            Function(l)
                If CbuDe(l, CBU_BANCO_NBCH) Is Nothing Then
                    If Not sinCbu.Contains(l.Entidad.Cliente) Then sinCbu.Add(l.Entidad.Cliente)
                    If cat = CategoriaNBCH.CC Then Return False
                End If
                Return l.vDocumento <> 0
            End Function, 0, "")
        Return EscribirArchivo("NBCH_DA_" & codigoConvenio & "_" & vto.ToString("yyyyMMdd") & ".txt", Nothing,
            cuotas.Select(Function(l) Numero(codigoConvenio, 6) & Space(74) & Numero(l.vDocumento, 15) & "001" & Numero(Centavos(l.v_Importe), 15) &
                                      vto.ToString("yyyyMMdd") & Space(1) & Space(30)).ToList)
    End Function
#End Region

End Class
