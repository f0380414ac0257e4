Imports System.Text
Imports modReportes

''' <summary>
''' Archivos de Banco de Corrientes, Banco Nacion y NBCH: cada uno, con la respuesta del banco puesta,
''' vuelve por su lector de ClsRendiciones al cliente, la factura y el importe.
''' </summary>
Public Class ConvenioBancosTests

    Private Shared ReadOnly azar As New Random
    ''' <summary>
    ''' Generar sets ent and cuenta, and Leer checks against them, so every test must call Generar
    ''' before Leer. xUnit makes a new instance for each test, so these fields and cls never carry
    ''' over between tests.
    ''' </summary>
    Private ent As Integer, cuenta As Integer
    Private fac As factura
    ''' <summary>
    ''' The same instance is filled by CuentaCorriente in Generar and then used by the test's
    ''' lambda, so the generator writes from the list already cut down to this test's client.
    ''' </summary>
    Private cls As New ClsConvenios

    ''' <summary>
    ''' Un cliente con una cuota de 123,45 del convenio, buscada como FrmConvenio (solo las cuotas de
    ''' ese cliente); genera el archivo del Escritorio y devuelve sus lineas.
    ''' </summary>
    Private Function Generar(formaPagoId As Integer, cbu As String, accion As Action, archivo As String) As String()
        ' A random eight-digit document, from 10000000 to 99999998, keeps repeated runs from
        ' reusing a client's number.
        ent = NuevoCliente("CLIENTE " & formaPagoId, azar.Next(10000000, 99999999), cbu)
        fac = NuevaFactura(ent, formaPagoId, 123.45D, 1, ClsMain.FechaHoy)
        cuenta = ClsEnumerados.Instancia.Formas_Pago.Find(Function(f) f.id = formaPagoId).cuenta_id
        cls.CuentaCorriente(ClsMain.FechaHoy, cuenta, False, Nothing)
        ' Any other cuotas due today for the same account are dropped here, so the file holds only
        ' this client's line and archivo.Single can work.
        cls.lstLibroDiario.RemoveAll(Function(l) l.entidad_id <> ent)
        SinDialogos(accion)
        Dim ruta As String = Path.Combine(FileIO.SpecialDirectories.Desktop, archivo)
        ' The platform default encoding is given explicitly; ReadAllLines without an encoding
        ' would read the file as UTF-8.
        Dim lineas = File.ReadAllLines(ruta, Encoding.Default)
        ' The file name depends only on the date and the convenio, so deleting it keeps a later
        ' run on the same day from reading stale content.
        File.Delete(ruta)
        Return lineas
    End Function

    ''' <summary>
    ''' Pone el codigo de respuesta en la linea, la pasa por el lector y controla lo leido: el cliente, el
    ''' importe, aceptado, y la cuenta del convenio de la cuota.
    ''' </summary>
    Private Function Leer(lector As String, linea As String, pos As Integer, codigo As String, Optional nbch As Boolean = False) As ArchivoRespBco
        Dim rend As New ClsRendiciones
        ' Removing and then inserting the same number of characters overwrites in place and keeps
        ' the fixed-width line length. For example, pos 173 with "ACE" replaces characters 173 to
        ' 175.
        linea = linea.Remove(pos, codigo.Length).Insert(pos, codigo)
        ' Only the NBCH reader takes the extra Boolean before the file name; every other reader
        ' gets just the line and the name.
        If lector = "ImportarArchivoNbch" Then Invocar(rend, lector, linea, nbch, "archivo") Else Invocar(rend, lector, linea, "archivo")
        Dim r = rend.lstArchivoRespBco.Single
        Assert.Equal(ent, r.Entidad.id)
        Assert.Equal(123.45D, r.Importe)
        Assert.Equal("SI", r.Confirmado)
        ' CuentaConvenio is a string, so the account id is compared as text.
        Assert.Equal(cuenta.ToString, r.CuentaConvenio)
        Return r
    End Function

    Private Shared Function Cbu(banco As String) As String
        ' Three bank digits, seven random digits (always seven, since Next returns 1000000 to
        ' 9999998) and twelve fixed digits make a 22-character CBU, for example "094" & "1234567"
        ' & "000000000001".
        Return banco & azar.Next(1000000, 9999999) & "000000000001"
    End Function

    <Fact>
    Sub BancoCtesDAVuelveConClienteFacturaEImporte()
        Dim errores As Integer, mjErr As String = "", lineas As Integer
        ' ArchBancoCtesDA returns the number of lines written, which the lambda captures into
        ' lineas.
        Dim archivo = Generar(1, Cbu("094"), Sub() lineas = cls.ArchBancoCtesDA(ClsMain.FechaHoy, errores, mjErr), "BcoCtesDA_" & ClsMain.FechaHoy.ToString("yyyyMMdd") & ".txt")
        Assert.Equal(1, lineas)
        Assert.Equal(fac.id, Leer("ImportarArchivoBcoCtes", archivo.Single, 173, "ACE").Factura.id)
    End Sub

    <Fact>
    Sub BancoCtesDDVuelveConClienteFacturaEImporte()
        Dim errores As Integer, mjErr As String = ""
        Dim archivo = Generar(2, Cbu("094"), Sub() cls.ArchBancoCtesDD(ClsMain.FechaHoy, errores, mjErr), "BcoCtesDD_" & ClsMain.FechaHoy.ToString("yyyyMMdd") & ".txt")
        Assert.Equal(fac.id, Leer("ImportarArchivoBcoCtes", archivo.Single, 173, "ACE").Factura.id)
    End Sub

    <Fact>
    Sub SinCbuLaCuotaQuedaAfueraYSeInforma()
        Dim errores As Integer, mjErr As String = "", lineas As Integer
        ' With an empty CBU nothing is written, errores becomes 1, and mjErr names the client
        ' "CLIENTE 1", the name Generar builds from forma de pago 1.
        Dim archivo = Generar(1, "", Sub() lineas = cls.ArchBancoCtesDA(ClsMain.FechaHoy, errores, mjErr), "BcoCtesDA_" & ClsMain.FechaHoy.ToString("yyyyMMdd") & ".txt")
        Assert.Empty(archivo)
        Assert.Equal(0, lineas)
        Assert.Equal(1, errores)
        Assert.Contains("CLIENTE 1", mjErr)
        Assert.Equal(fac.nro_factura, cls.lstLibroDiarioErrores.Single.comprobante)
    End Sub

    <Fact>
    Sub BcoNacionDirectoVuelvePorElNumeroDeFactura()
        Dim errores As Integer
        Dim archivo = Generar(5, Cbu("011"), Sub() cls.ArchBcoNacionDirecto(ClsMain.FechaHoy, errores, 3), "BcoNacionDirecto_" & ClsMain.FechaHoy.ToString("yyyyMMdd") & "_L3.txt")
        ' La cabecera que ImportarArchivo reconoce.
        Assert.Equal("00000000011", archivo(0).Substring(2, 11))
        Assert.Equal(fac.id, Leer("ImportarArchivoBcoNacionDirecto", archivo(1), 76, "000").Factura.id)
    End Sub

    <Fact>
    Sub BcoNacionInteligenteVuelvePorElIdDeFactura()
        Dim errores As Integer
        Dim archivo = Generar(6, Cbu("011"), Sub() cls.ArchBcoNacionInteligente(ClsMain.FechaHoy, errores, 2), "BcoNacionInteligente_" & ClsMain.FechaHoy.ToString("yyyyMMdd") & "_S2.txt")
        Assert.True(archivo(0).StartsWith("11630") AndAlso archivo(0).Substring(18, 1) = "D")
        Assert.Equal(fac.id, Leer("ImportarArchivoBcoNacionInteligente", archivo(1), 41, "0").Factura.id)
    End Sub

    <Fact>
    Sub NbchDAVaPorDocumentoYListaAlClienteSinCbuDelNbch()
        Dim sinCbu As New List(Of cliente)
        ' The CBU starts with "094", not "311", so the client must end up in sinCbu. The NbchDD
        ' test below uses "311" and expects sinCbu to stay empty.
        Dim archivo = Generar(3, Cbu("094"), Sub() cls.ArchNBCHDA_NuevoFormato(ClsMain.FechaHoy, ClsConvenios.CategoriaNBCH.SC, "000081", sinCbu), "NBCH_DA_000081_" & ClsMain.FechaHoy.ToString("yyyyMMdd") & ".txt")
        Leer("ImportarArchivoNbch", archivo.Single, 121, "P", True)
        Assert.Equal(ent, sinCbu.Single.Entidad.id)
    End Sub

    <Fact>
    Sub NbchDDEscribeLasColumnasQueLeeLaRespuesta()
        Dim sinCbu As New List(Of cliente), cbuNbch = Cbu("311")
        Dim archivo = Generar(3, cbuNbch, Sub() cls.ArchNBCHDD(ClsMain.FechaHoy, sinCbu, ClsMain.FechaHoy.AddDays(10)), "NBCH_DD_" & ClsMain.FechaHoy.ToString("yyyyMMdd") & ".csv")
        ' La respuesta del banco (un .xls) trae esas columnas, con lo cobrado y el motivo en blanco.
        Dim t As New DataTable
        ' The CSV header row, split on semicolons, becomes the column names, so the columns match
        ' exactly what the generator wrote.
        For Each c In archivo(0).Split(";"c) : t.Columns.Add(c) : Next
        ' The detail row added below has fewer values than the table has columns. IMP_COMP
        ' therefore takes this default "123,45", and MOTIVO_RE stays DBNull.
        t.Columns.Add("IMP_COMP").DefaultValue = "123,45"
        t.Columns.Add("MOTIVO_RE")
        t.Rows.Add(archivo(1).Split(";"c))
        Dim rend As New ClsRendiciones
        Invocar(rend, "ImportarArchivoNBCH_DD", t, "archivo", False)
        Dim r = rend.lstArchivoRespBco.Single
        ' r.Importe.ToString uses the current culture, so "123,45" matches only where the decimal
        ' separator is a comma.
        Assert.Equal({fac.id.ToString, ent.ToString, cbuNbch, "123,45", "SI"}, {r.Factura.id.ToString, r.Entidad.id.ToString, r.Cbu, r.Importe.ToString, r.Confirmado})
        ' The second due date passed to ArchNBCHDD, today plus 10 days, is written as yyyyMMdd in
        ' VENCIMIENTO_2.
        Assert.Equal(ClsMain.FechaHoy.AddDays(10).ToString("yyyyMMdd"), t.Rows(0)("VENCIMIENTO_2"))
        Assert.Empty(sinCbu)
    End Sub

    <Fact>
    Sub ElReporteMuestraConvenioFechasLineasYTotal()
        ' The same line is used twice, each with 100 - 40 = 60 outstanding. The total checked
        ' below is therefore 2 × 60 = 120.
        Dim l As New libro_diario With {.debe = 100D, .haber = 40D, .comprobante = "0001-00000001", .cuota = 2, .cuotas = 3}
        Dim rpt As New rptArchivoConvenioConBancoNacionInteligente(ClsVariablesSesion.Instancia)
        rpt.CargarDatos(New List(Of libro_diario) From {l, l}, "BCO. NACION INTELIGENTE", #3/1/2025#, 2, #3/21/2025#)
        Assert.Contains("BCO. NACION INTELIGENTE", rpt.DocumentName)
        Assert.Contains("21/03/2025", rpt.DocumentName)
        Assert.Contains("Lineas: 2", rpt.DocumentName)
        Assert.Contains(String.Format("{0:c}", 120D), rpt.DocumentName)
        ' Both rows reach the report's DataSource as an IList.
        Assert.Equal(2, DirectCast(rpt.DataSource, IList).Count)
    End Sub

End Class
