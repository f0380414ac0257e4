''' <summary>
''' Lectores de las respuestas de bancos y tarjetas: cada prueba escribe una linea aceptada y una
''' rechazada para un cliente y una factura propios y las pasa al lector, como ImportarArchivo.
''' </summary>
Public Class RendicionesImportarTests

    ''' <summary>
    ''' Shared by all instances so that clients created one after another get different numbers.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random
    ''' <summary>
    ''' Each fixed-width line writes this date in its format's own layout (yyyyMMdd, ddMMyyyy,
    ''' yyMMdd or ddMMyy), and Esperar compares against it.
    ''' </summary>
    Private Shared ReadOnly Fecha As New Date(2025, 3, 14)
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts with empty response lists.
    ''' </summary>
    Private ReadOnly Cls As New ClsRendiciones
    ''' <summary>
    ''' Random.Next's upper bound is exclusive, so the document runs from 40000000 to 49999998.
    ''' </summary>
    Private ReadOnly dni As Long = 40000000 + Azar.Next(9999999)
    ''' <summary>
    ''' 8 + 13 + 1 characters give a 22-character CBU; Next is never negative, so PadLeft-style
    ''' formatting with zeros is enough.
    ''' </summary>
    Private ReadOnly cbu As String = "01101234" & Azar.Next.ToString("0000000000000") & "5"
    ''' <summary>
    ''' Field initializers run in order, so dni and cbu are already set when the client is inserted.
    ''' </summary>
    Private ReadOnly entidadId As Integer = NuevoCliente("PRUEBA RENDICION", dni, cbu)

    ''' <summary>
    ''' One cuota of 1234.56 falling due on Fecha, with no card number.
    ''' </summary>
    Private Function Factura(formaPagoId As Integer) As factura
        Return NuevaFactura(entidadId, formaPagoId, 1234.56D, 1, Fecha)
    End Function

    ''' <summary>
    ''' Linea de ancho fijo con los campos de a pares (posicion, texto).
    ''' </summary>
    Private Shared Function Fijo(largo As Integer, ParamArray campos() As Object) As String
        ' Starts as largo spaces; any column not set stays blank.
        Dim l As New Text.StringBuilder(New String(" "c, largo))
        For i As Integer = 0 To campos.Length - 1 Step 2
            ' Each text replaces the same number of spaces at its position, so the line keeps its
            ' width: Fijo(5, 1, "AB") gives " AB  ". A text that runs past largo makes Remove
            ' throw.
            l.Remove(campos(i), CStr(campos(i + 1)).Length).Insert(campos(i), CStr(campos(i + 1)))
        Next
        Return l.ToString
    End Function

    Private Shared Function N(valor As Object, largo As Integer) As String
        ' Left-pads with zeros without truncating: N(123456, 10) gives "0000123456".
        Return CStr(valor).PadLeft(largo, "0"c)
    End Function

    Private Shared Function Escribir(nombre As String, lineas() As String) As String
        Dim ruta As String = Path.Combine(Path.GetTempPath, nombre)
        File.WriteAllLines(ruta, lineas)
        Return ruta
    End Function

    ''' <summary>
    ''' Escribe el archivo y pasa cada linea leida al lector (linea, archivo, extra...).
    ''' </summary>
    Private Function Importar(nombre As String, lector As String, lineas() As String, ParamArray extra() As Object) As List(Of ArchivoRespBco)
        ' The lines are written and read back, so the reader sees them as they would come from a
        ' file.
        Dim ruta As String = Escribir(nombre, lineas)
        For Each l As String In File.ReadAllLines(ruta)
            Invocar(Cls, lector, New Object() {l, ruta}.Concat(extra).ToArray)
        Next
        ' The same list instance is returned on every call, so a later Importar appends to a list
        ' a test already holds.
        Return Cls.lstArchivoRespBco
    End Function

    ''' <summary>
    ''' La linea aceptada (0) y la rechazada (1): cliente, factura (si el lector la guarda), importe,
    ''' fecha y confirmacion.
    ''' </summary>
    Private Sub Esperar(lst As List(Of ArchivoRespBco), fac As factura, fecha As Date, Optional fechaRechazo As Date? = Nothing, Optional importeRechazo As Decimal = 1234.56D)
        ' Passing fac as Nothing skips the invoice check, for readers that do not fill FacturaId.
        For Each r As ArchivoRespBco In lst
            Assert.Equal(entidadId, r.Entidad.id)
            If fac IsNot Nothing Then Assert.Equal(CStr(fac.id), r.FacturaId)
        Next
        ' importeRechazo covers rejected lines whose amount is read differently, such as the
        ' negative reversal or zero in the Macro sheet.
        Assert.Equal({1234.56D, importeRechazo}, {lst(0).Importe, lst(1).Importe})
        ' Without fechaRechazo, both lines are expected on the same date.
        Assert.Equal({fecha, If(fechaRechazo, fecha)}, {lst(0).FechaRendicion, lst(1).FechaRendicion})
        Assert.Equal({"SI", "NO"}, {lst(0).Confirmado, lst(1).Confirmado})
    End Sub

    <Fact>
    Sub NbchYSrlChacoPorDniOCuit()
        ' doc is padded to 15 characters, so either a DNI or an 11-character CUIT built from it
        ' fits; the amount 123456 at 98 is read as 1234.56.
        Dim linea = Function(conv As String, doc As String, cod As String) Fijo(152, 0, conv, 80, N(doc, 15), 95, "001", 98, N(123456, 15), 113, "20250314", 121, cod, 122, "SIN FONDOS")
        ' This reader takes (line, flag, file name) rather than (line, path), so it is invoked
        ' directly.
        Invocar(Cls, "ImportarArchivoNbch", linea("000081", "20" & dni & "1", "P"), True, "nbch.txt")
        ' The True call and the False call land in different agreement accounts, as the next
        ' assert checks.
        Invocar(Cls, "ImportarArchivoNbch", linea("001125", dni, "R"), False, "srl.txt")
        Esperar(Cls.lstArchivoRespBco, Nothing, Fecha)
        Assert.Equal(New String() {"11410003", "11410014", "SIN FONDOS"}, {Cls.lstArchivoRespBco(0).CuentaConvenio, Cls.lstArchivoRespBco(1).CuentaConvenio, Cls.lstArchivoRespBco(1).DescripcionConfirmacion.Trim})
    End Sub

    <Fact>
    Sub BancoDeCorrientesDebitoYReversionPorCbu()
        Dim fac = Factura(1)
        ' The CBU is split into its first 8 characters at 33 and the remaining 14 at 44; the
        ' invoice id is padded to 22 at 58.
        Dim linea = Function(tipo As String, pres As String, cod As String) Fijo(176, 0, tipo & "30712345679", 15, pres, 25, "14032025", 33, cbu.Substring(0, 8), 44, cbu.Substring(8), 58, N(fac.id, 22), 103, N(123456, 10), 173, cod)
        Dim lst = Importar("bcoctes.txt", "ImportarArchivoBcoCtes", {linea("D", "VELNEVIK", "ACE"), linea("R", "VENTALIBRO", "R10")})
        ' The R line is a reversal, so its amount comes back negative.
        Esperar(lst, fac, Fecha, Nothing, -1234.56D)
        Assert.Equal("11410001", lst(0).CuentaConvenio)
        Assert.Equal(New String() {"11410002", "Falta de Fondos"}, {lst(1).CuentaConvenio, lst(1).DescripcionConfirmacion})
    End Sub

    <Fact>
    Sub UnCbuDesconocidoVaAlArchivoDeErroresDelDia()
        ' Ends in 9 instead of 5, so no client has this CBU.
        Dim otro As String = "01101234" & Azar.Next.ToString("0000000000000") & "9"
        ' An unknown CBU adds no response and is reported in the day's error file instead.
        Dim lst = Importar("bcoctes.txt", "ImportarArchivoBcoCtes", {Fijo(176, 0, "D30712345679", 15, "VENTALIBRO", 25, "14032025", 33, otro.Substring(0, 8), 44, otro.Substring(8), 173, "ACE")})
        Assert.Empty(lst)
        ' Any Errores_*.txt on the Desktop may hold the line, since earlier runs share the folder.
        Assert.Contains(Directory.GetFiles(FileIO.SpecialDirectories.Desktop, "Errores_*.txt"), Function(f) File.ReadAllText(f).Contains("Falta dar de alta el cliente CBU Nº: " & otro))
    End Sub

    <Fact>
    Sub BancoNacionDirectoPorPartesDelCbuYNumeroDeFactura()
        Dim fac = Factura(5)
        ' Characters 7 and 21 of the CBU are not written. The invoice number goes at 42 without
        ' its dash, and the date as yyMMdd at 85.
        Dim linea = Function(cod As String) Fijo(91, 0, "6", 4, cbu.Substring(0, 3), 7, cbu.Substring(3, 4), 16, cbu.Substring(8, 13), 29, N(123456, 10), 42, fac.nro_factura.Replace("-", ""), 76, cod, 85, "250314")
        Dim lst = Importar("nacion.txt", "ImportarArchivoBcoNacionDirecto", {linea("000"), linea("R10")})
        Esperar(lst, fac, Fecha)
        Assert.Equal("Falta de Fondos", lst(1).DescripcionConfirmacion)
    End Sub

    <Fact>
    Sub BancoNacionInteligentePorFacturaDelConvenio()
        Dim fac = Factura(6)
        ' Code "0" is accepted and "9" rejected; the bank's text at 42 becomes the description,
        ' and the invoice id sits in 10 digits at 72.
        Dim linea = Function(cod As String) Fijo(82, 0, "2", 18, N(123456, 15), 33, "20250314", 41, cod, 42, "SALDO INSUFICIENTE", 72, N(fac.id, 10))
        Dim lst = Importar("inteligente.txt", "ImportarArchivoBcoNacionInteligente", {linea("0"), linea("9")})
        Esperar(lst, fac, Fecha)
        Assert.Equal("SALDO INSUFICIENTE", lst(1).DescripcionConfirmacion.Trim)
    End Sub

    <Fact>
    Sub NaranjaPorFactura()
        Dim fac = Factura(12)
        ' The code at 112 is the same position ConvenioTarjetasTests overwrites; the line carries
        ' no date, hence FechaHoy in the next call.
        Dim linea = Function(cod As String) Fijo(115, 0, "D", 1, "5895620000000001", 17, N(123456, 12), 37, N(fac.id, 30), 112, cod)
        Dim lst = Importar("naranja.txt", "ImportarArchivoNaranja", {linea("000"), linea("008")})
        Esperar(lst, fac, ClsMain.FechaHoy)
        Assert.StartsWith("Rechazada - Tarjeta Inexistente", lst(1).DescripcionConfirmacion)
    End Sub

    <Fact>
    Sub BancoEntreRiosPorClienteYFactura()
        Dim fac = Factura(18)
        ' Both the invoice id at 39 and the client id at 54 are written, so the reader can match
        ' the invoice to the client.
        Dim linea = Function(id As Integer, cod As String) Fijo(94, 0, "6", 25, N(123456, 14), 39, N(id, 14), 54, N(entidadId, 22), 76, cod, 86, "20250314")
        Dim lst = Importar("entrerios.txt", "ImportarArchivoBancoEntreRios", {linea(fac.id, "000"), linea(fac.id, "R10")})
        ' Only the rejected line takes today's date.
        Esperar(lst, fac, Fecha, ClsMain.FechaHoy)
        ' Cbu is not in the line, so it comes from the client's entidad_cuenta row.
        Assert.Equal(cbu, lst(1).Cbu)
        ' Una factura que no existe vuelve como R999 con la fecha de hoy.
        Importar("entrerios2.txt", "ImportarArchivoBancoEntreRios", {linea(999999999, "000")})
        ' Index 2 because the second Importar appended to the same list.
        Assert.Equal(("R999", ClsMain.FechaHoy), (lst(2).CodigoConfirmacion, lst(2).FechaRendicion))
    End Sub

    <Fact>
    Sub CabalPorFacturaEnAmbasListas()
        Dim fac = Factura(25)
        ' A blank code is accepted and "L" rejected; the invoice id goes in 9 digits at 0, and the
        ' holder's name at 149.
        Dim linea = Function(cod As String) Fijo(262, 0, N(fac.id, 9), 9, "6042010000000001", 25, N(123456, 11), 115, cod, 143, "140325", 149, "PRUEBA RENDICION", 245, N(0, 17))
        ' 11210030 reaches the reader after the path and comes back as CuentaCredito.
        Dim lst = Importar("COM_002_12345678.txt", "ImportarArchivoResTarjetaCabal", {linea(" "), linea("L")}, 11210030)
        ' Nothing because Cabal keeps the invoice id only in its own list, checked below.
        Esperar(lst, Nothing, Fecha)
        Assert.Equal(New String() {"11410027", "11210030", "Cuenta Sin Disponible"}, {lst(1).CuentaConvenio, lst(1).CuentaCredito, lst(1).DescripcionConfirmacion})
        Assert.Equal(CStr(fac.id), Cls.lstArchivoRespTarjetaCabal(1).IdentificacionSocio)
    End Sub

    <Fact>
    Sub TuyaNbchPorFacturaConLaFechaDelNombre()
        Dim fac = Factura(26)
        ' The amount is split: 9 integer digits at 50 and 2 decimals at 59, so "000001234" and
        ' "56" read as 1234.56.
        Dim linea = Function(cod As String) Fijo(85, 0, "0000012345678", 13, "2", 14, "6034880000000001", 30, N(fac.id, 12), 42, "001001", 50, N(1234, 9), 59, "56", 67, cod)
        ' The date is taken from the name's suffix, because the lines carry none.
        Dim lst = Importar("D2345678.20250314", "ImportarArchivoResTarjetaTuyaNBCH", {linea("00"), linea("51")}, 11210031, False)
        Esperar(lst, fac, Fecha)
        Assert.Equal(New String() {"11410030", "ENTIDAD NO HABILITADA"}, {lst(1).CuentaConvenio, lst(1).DescripcionConfirmacion})
        ' Both lines, accepted and rejected, are kept in the Tuya-specific list.
        Assert.Equal(2, Cls.lstArchivoRespTarjetaTuyaNBCH.Count)
    End Sub

    <Fact>
    Sub MacroPagpaPorDniConCeros()
        ' The DNI is zero-padded to 11 digits at 21, and the amount 123456 appears at both 49 and
        ' 108.
        Dim linea = Function(estado As String) Fijo(119, 21, N(dni, 11), 49, N(123456, 11), 67, cbu.Substring(7, 15), 87, estado, 108, N(123456, 11))
        Dim ruta = Escribir("pagpa0314.lis", {linea("P"), linea("R")})
        ' This reader receives the whole file at once, as (table, path, lines); a text file passes
        ' Nothing as the table.
        Invocar(Cls, "ImportarArchivoExcelMACRO", Nothing, ruta, File.ReadAllLines(ruta))
        Esperar(Cls.lstArchivoRespBco, Nothing, ClsMain.FechaHoy)
        Assert.Equal("Rechazado: devolvio un codigo de estado R", Cls.lstArchivoRespBco(1).DescripcionConfirmacion)
    End Sub

    <Fact>
    Sub MacroReversionSaltaLaCabeceraYBuscaLaFactura()
        Dim fac = Factura(9)
        ' The invoice id at 66 is written unpadded, so both a real id and 999999999 fit the same
        ' layout.
        Dim linea = Function(id As String) Fijo(111, 44, N(dni, 22), 66, id, 87, "20250314", 98, N(123456, 13))
        ' The first line is a header and produces no response; only the two detail lines do.
        Dim ruta = Escribir("rev0314.txt", {"CABECERA", linea(fac.id), linea("999999999")})
        Invocar(Cls, "ImportarArchivoReversionMacro", ruta, File.ReadAllLines(ruta))
        Dim lst = Cls.lstArchivoRespBco
        Esperar(lst, Nothing, Fecha)
        Assert.True(lst(0).EsUnaReversion)
        ' An id with no invoice still yields a response, with this description.
        Assert.Equal(New String() {fac.id, "No se encontro la factura con Id: 999999999"}, {CStr(lst(0).Factura.id), lst(1).DescripcionConfirmacion})
    End Sub

    <Fact>
    Sub PatagoniaPorClienteYFactura()
        Dim fac = Factura(7)
        ' The date is ddMMyyyy at 172.
        Dim linea = Function(id As Integer, cod As String, fecha As String) Fijo(180, 0, "D", 34, N(entidadId, 22), 89, N(id, 15), 104, N(123456, 10), 151, cod, 172, fecha)
        Dim lst = Importar("ORI0314.246", "ImportarArchivoPatagonia", {linea(fac.id, "R00", "14032025"), linea(fac.id, "R10", "14032025")})
        Esperar(lst, fac, Fecha)
        ' The credit account is filled in by the reader; no extra argument supplies it.
        Assert.Equal(New String() {"Falta de Fondos", "11210020"}, {lst(1).DescripcionConfirmacion, lst(1).CuentaCredito})
        ' Sin fecha, o con una factura que no existe, la linea toma la fecha de hoy.
        Importar("ORI0315.246", "ImportarArchivoPatagonia", {linea(fac.id, "R00", "        "), linea(999999999, "R00", "14032025")})
        ' Rows 2 and 3 come from the second file, appended to the same list.
        Assert.Equal({ClsMain.FechaHoy, ClsMain.FechaHoy}, {lst(2).FechaRendicion, lst(3).FechaRendicion})
    End Sub

    <Fact>
    Sub BancoRioPorCbuYFacturaDelMismoCliente()
        Dim fac = Factura(8)
        ' The full 22-character CBU goes at 34, and the amount in 16 digits at 64.
        Dim linea = Function(cod As String) Fijo(98, 0, "21", 34, cbu, 56, "20250314", 64, N(123456, 16), 80, N(fac.id, 15), 95, cod)
        Dim lst = Importar("rio.deb", "ImportarArchivoBcoRioDebitoDirecto", {linea("000"), linea("R10")})
        Esperar(lst, fac, Fecha)
        Assert.Equal("Falta de Fondos", lst(1).DescripcionConfirmacion)
    End Sub

    <Fact>
    Sub SupervillePorClienteYComprobante()
        Dim fac = Factura(17)
        ' The comprobante is "0001-" followed by the invoice id in 10 digits.
        Dim linea = Function(id As Integer, cod As String) Fijo(176, 0, "D", 58, N(entidadId, 22), 88, "0001-" & N(id, 10), 103, N(123456, 10), 173, cod)
        Dim lst = Importar("DCURU0314.rendi", "ImportarArchivoSuperville", {linea(fac.id, "ACE"), linea(fac.id, "R10")})
        Esperar(lst, fac, ClsMain.FechaHoy)
        Assert.Equal("Falta de Fondos", lst(1).DescripcionConfirmacion)
        Importar("DCURU0315.rendi", "ImportarArchivoSuperville", {linea(999999999, "ACE")})
        ' Like Entre Rios, an unknown invoice comes back as R999 dated today.
        Assert.Equal(("R999", ClsMain.FechaHoy), (lst(2).CodigoConfirmacion, lst(2).FechaRendicion))
    End Sub

    ''' <summary>
    ''' Rendiciones > Importar sobre la carpeta: la elige en el arbol del dialogo de carpetas de Mono
    ''' y cierra los mensajes que se abran.
    ''' </summary>
    Private Sub ImportarCarpeta(carpeta As String)
        ' Every modal form reaches the responder: the one with a TreeView is the folder dialog,
        ' and any other modal form, such as a message box, is closed.
        SinDialogos(Sub() Cls.ImportarArchivo(),
                    Sub(f)
                        Dim arbol = f.Controls.OfType(Of TreeView).FirstOrDefault
                        If arbol Is Nothing Then
                            f.Close()
                        Else
                            ' SelectedPath is looked up by reflection on the tree's runtime type;
                            ' if that type has no such property, GetProperty returns Nothing and
                            ' this line throws.
                            arbol.GetType.GetProperty("SelectedPath").SetValue(arbol, carpeta)
                            f.AcceptButton.PerformClick()
                        End If
                    End Sub)
    End Sub

    <Fact>
    Sub ImportarLeeCadaArchivoDeLaCarpetaYLosDejaLibres()
        ' Formas de pago 1, 7, 8 and 17 match the four files written below.
        Dim ctes = Factura(1), pat = Factura(7), rio = Factura(8), sup = Factura(17)
        Dim carpeta = Path.Combine(FileIO.SpecialDirectories.Desktop, "rendicion" & Azar.Next)
        Directory.CreateDirectory(carpeta)
        ' Una linea corta antes de la de Banco de Corrientes no corta la lectura.
        File.WriteAllLines(Path.Combine(carpeta, "bcoctes.txt"), {"01", Fijo(176, 0, "D30712345679", 15, "VELNEVIK", 25, "14032025", 33, cbu.Substring(0, 8), 44, cbu.Substring(8), 58, N(ctes.id, 22), 103, N(123456, 10), 173, "ACE")})
        File.WriteAllLines(Path.Combine(carpeta, "ORI0314.246"), {Fijo(180, 0, "D", 34, N(entidadId, 22), 89, N(pat.id, 15), 104, N(123456, 10), 151, "R00", 172, "14032025")})
        File.WriteAllLines(Path.Combine(carpeta, "rio.deb"), {Fijo(98, 0, "21", 34, cbu, 56, "20250314", 64, N(123456, 16), 80, N(rio.id, 15), 95, "000")})
        File.WriteAllLines(Path.Combine(carpeta, "DCURU0314.rendi"), {Fijo(176, 0, "D", 58, N(entidadId, 22), 88, "0001-" & N(sup.id, 10), 103, N(123456, 10), 173, "ACE")})

        ImportarCarpeta(carpeta)

        ' Both sides are sorted, because the order in which the folder's files are read is not
        ' fixed.
        Assert.Equal({ctes.id, pat.id, rio.id, sup.id}.Select(Function(i) CStr(i)).OrderBy(Function(i) i), Cls.lstArchivoRespBco.Select(Function(r) r.FacturaId).OrderBy(Function(i) i))
        For Each archivo In Directory.GetFiles(carpeta)
            ' Opening with FileShare.None throws if the import still holds any file open.
            Using New FileStream(archivo, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
        Next
        ' Removes the folder and everything in it, leaving the Desktop as it was.
        Directory.Delete(carpeta, True)
    End Sub

    ''' <summary>
    ''' Una planilla como la que leen CargarExcel/CargarExcelConJet: columnas separadas por "|".
    ''' </summary>
    Private Shared Function Tabla(columnas As String, ParamArray filas()() As Object) As DataTable
        Dim t As New DataTable
        For Each c As String In columnas.Split("|"c)
            ' Object columns let one table mix numbers, text and DBNull, as a read spreadsheet
            ' does.
            t.Columns.Add(c, GetType(Object))
        Next
        For Each f In filas
            ' Each inner array is passed as the row's values, in column order.
            t.Rows.Add(f)
        Next
        Return t
    End Function

    <Fact>
    Sub PlanillaDeTarjetaPorIdUser()
        Dim fac = Factura(10)
        ' Aplicado "Yes"/"No" decides SI/NO, and Observaciones becomes the rejection description.
        Invocar(Cls, "ImportarArchivoTarjeta", Tabla("Numero Fila|ID User|Nro Tarjeta|Importe|Dato Opcional|Dato Opcional 2|Observaciones|Aplicado",
                                                    {1, fac.id, "4509", 1234.56D, "A", "1", DBNull.Value, "Yes"}, {2, fac.id, "4509", 1234.56D, "A", "1", "SIN SALDO", "No"}), "visa.xls")
        Esperar(Cls.lstArchivoRespBco, fac, ClsMain.FechaHoy)
        Assert.Equal(New String() {"11410010", "SIN SALDO"}, {Cls.lstArchivoRespBco(1).CuentaConvenio, Cls.lstArchivoRespBco(1).DescripcionConfirmacion})
    End Sub

    <Fact>
    Sub PlanillaDeCompaniaFinanciera()
        Dim fac = Factura(13)
        ' DEBITADO "SI"/"NO" decides the confirmation; the file name is the only other argument.
        Invocar(Cls, "ImportarArchivoCompaniaFinanciera", Tabla("IDENTIFICADOR DEBITO|MONTO|DEBITADO|COMENTARIO",
                                                               {fac.id, 1234.56D, "SI", DBNull.Value}, {fac.id, 1234.56D, "NO", "RECHAZADO"}), "compania.xls")
        Esperar(Cls.lstArchivoRespBco, fac, ClsMain.FechaHoy)
        Assert.Equal(New String() {"11410031", "11210032"}, {Cls.lstArchivoRespBco(1).CuentaConvenio, Cls.lstArchivoRespBco(1).CuentaCredito})
    End Sub

    <Fact>
    Sub PlanillaNbchDebitoDirecto()
        Dim fac = Factura(3)
        ' The approved and rejected amounts come in separate columns; MOTIVO_RE "R10" is read as
        ' "Falta de Fondos".
        Invocar(Cls, "ImportarArchivoNBCH_DD", Tabla("RF_DEBIT|CBU|IMP_COMP|IMP_RECH|MOTIVO_RE",
                                                    {N(fac.id, 10), cbu, 1234.56D, 0, ""}, {N(fac.id, 10), cbu, 0, 1234.56D, "R10"}), "0000000000810081.xls", False)
        Esperar(Cls.lstArchivoRespBco, fac, ClsMain.FechaHoy)
        Assert.Equal(New String() {"11410003", "Falta de Fondos"}, {Cls.lstArchivoRespBco(1).CuentaConvenio, Cls.lstArchivoRespBco(1).DescripcionConfirmacion})
    End Sub

    <Fact>
    Sub PlanillaMacroPorAbonado()
        ' The rejected row has imp_aplic 0, so its amount is expected as 0 below; abonado is the
        ' DNI, as in the .lis layout.
        Invocar(Cls, "ImportarArchivoExcelMACRO", Tabla("abonado|cuenta|imp_aplic|titular|imp_mov|imp_recha",
                                                       {dni, cbu, 1234.56D, "PRUEBA", 1234.56D, 0}, {dni, cbu, 0D, "PRUEBA", 0, 1234.56D}), "02833.xls", Nothing)
        Esperar(Cls.lstArchivoRespBco, Nothing, ClsMain.FechaHoy, Nothing, 0D)
        Assert.StartsWith("Rechazado:", Cls.lstArchivoRespBco(1).DescripcionConfirmacion)
    End Sub

End Class
