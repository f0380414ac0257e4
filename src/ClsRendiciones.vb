Imports System.Data.Common
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports modEntities
Imports modFunciones
Imports MySql.Data.MySqlClient

Partial Friend Class ClsRendiciones
    Inherits ClsMain

    Private _lstArchivoRepBco As List(Of ArchivoRespBco)
    ''' <summary>
    ''' The getter creates an empty list on first read, so callers can Add without a null check.
    ''' Assigning Nothing only makes the next read start a new empty list, which is how
    ''' ImportarArchivo clears results from an earlier run.
    ''' </summary>
    Public Property lstArchivoRespBco() As List(Of ArchivoRespBco)
        Get
            If _lstArchivoRepBco Is Nothing Then
                _lstArchivoRepBco = New List(Of ArchivoRespBco)()
            End If
            Return _lstArchivoRepBco
        End Get
        Set(value As List(Of ArchivoRespBco))
            _lstArchivoRepBco = value
        End Set
    End Property

    Private _lstLibroDiario As List(Of libro_diario)
    ''' <summary>
    ''' Uses the same lazy creation as lstArchivoRespBco. ImportarArchivo does not reset this list,
    ''' so its entries persist across imports until something assigns it.
    ''' </summary>
    Public Property lstLibroDiario() As List(Of libro_diario)
        Get
            If _lstLibroDiario Is Nothing Then
                _lstLibroDiario = New List(Of libro_diario)()
            End If
            Return _lstLibroDiario
        End Get
        Set(value As List(Of libro_diario))
            _lstLibroDiario = value
        End Set
    End Property

    Private _lstSaldoAFavor As List(Of ArchivoRespBco)
    ''' <summary>
    ''' Holds ArchivoRespBco items in a list of its own, separate from lstArchivoRespBco. It is
    ''' created lazily the same way and is not cleared at the start of ImportarArchivo.
    ''' </summary>
    Public Property lstSaldoAFavor() As List(Of ArchivoRespBco)
        Get
            If _lstSaldoAFavor Is Nothing Then
                _lstSaldoAFavor = New List(Of ArchivoRespBco)()
            End If
            Return _lstSaldoAFavor
        End Get
        Set(value As List(Of ArchivoRespBco))
            _lstSaldoAFavor = value
        End Set
    End Property

    Private _lstArchivoRespTarjetaCabal As List(Of ArchivoRespTarjetaCabal)
    ''' <summary>
    ''' Same lazy creation as the lists above, and it is not cleared by ImportarArchivo.
    ''' </summary>
    Public Property lstArchivoRespTarjetaCabal() As List(Of ArchivoRespTarjetaCabal)
        Get
            If _lstArchivoRespTarjetaCabal Is Nothing Then
                _lstArchivoRespTarjetaCabal = New List(Of ArchivoRespTarjetaCabal)()
            End If
            Return _lstArchivoRespTarjetaCabal
        End Get
        Set(value As List(Of ArchivoRespTarjetaCabal))
            _lstArchivoRespTarjetaCabal = value
        End Set
    End Property

    Private _lstArchivoRespTarjetaTuyaNBCH As List(Of ArchivoRespTarjetaTuyaNBCH)
    ''' <summary>
    ''' Same lazy creation as the lists above, and it is not cleared by ImportarArchivo.
    ''' </summary>
    Public Property lstArchivoRespTarjetaTuyaNBCH() As List(Of ArchivoRespTarjetaTuyaNBCH)
        Get
            If _lstArchivoRespTarjetaTuyaNBCH Is Nothing Then
                _lstArchivoRespTarjetaTuyaNBCH = New List(Of ArchivoRespTarjetaTuyaNBCH)()
            End If
            Return _lstArchivoRespTarjetaTuyaNBCH
        End Get
        Set(value As List(Of ArchivoRespTarjetaTuyaNBCH))
            _lstArchivoRespTarjetaTuyaNBCH = value
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so it holds Object. ImportarArchivo stores here the collection of
    ''' full paths returned by GetFiles, then iterates it.
    ''' </summary>
    Property ArchivosAProcesar
    ''' <summary>
    ''' Also typed as Object. It is set to the folder the user picked before any file is read.
    ''' </summary>
    Property DirectorioProcesar
    ''' <summary>
    ''' Asks for a folder, then routes each top-level file to an importer chosen by extension, file
    ''' name and, for text files, the content of each line; the importers fill the list properties
    ''' above. Procesado decides which files the first two branches accept: False takes only paths
    ''' without "procesado", True only paths with it. Any exception outside the inner Try blocks
    ''' reaches the final Catch, which closes the progress form and stops the whole folder.
    ''' </summary>
    Sub ImportarArchivo(Optional Procesado As Boolean = False)
        Dim frm_explorer As New FolderBrowserDialog
        ' Clears only the bank-response list; its getter will hand out a fresh empty one.
        lstArchivoRespBco = Nothing
        With frm_explorer
            .Description = "Rendcion"
            .RootFolder = Environment.SpecialFolder.Desktop
            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                ' These are placeholders, so the final Catch can call Close even when no file has
                ' shown a progress form yet. Each file then replaces Formulario with its own form.
                Dim Formulario As New Form
                Dim pgbBarraProgreso As New ProgressBar
                Dim LabelPorcentaje As New Label
                Try

                    Me.DirectorioProcesar = frm_explorer.SelectedPath
                    ' An empty wildcard array returns every file in the folder, and
                    ' SearchTopLevelOnly ignores subfolders.
                    Me.ArchivosAProcesar = My.Computer.FileSystem.GetFiles(frm_explorer.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly, {})
                    Dim Extencion As String
                    Dim NombreArchivo As String


                    '==================TRON================================
                    Dim NumeroComercioNBCH As String = cfg_Configuracion.Param_NUMERO_COMERCIO_TARJETA_CREDITO_NBCH
                    ' Takes the last seven characters of the configured commerce number, so
                    ' "0012345678" gives "D2345678". A value shorter than seven characters makes
                    ' Substring throw before the loop starts, and the outer Catch then ends the
                    ' import.
                    Dim PrefijoArchivoTuyaNBCH As String = "D" & NumeroComercioNBCH.Substring(NumeroComercioNBCH.Length - 7)
                    ' Read once for all files. The Tuya branch refuses to import while this value
                    ' is not above zero.
                    Dim lngCtaCreditoTarjetaTuyaNBCH As Integer = cfg_Configuracion.Param_CTA_CREDITO_TARJETA_TUYA_NBCH

                    For Each Archivos As String In Me.ArchivosAProcesar
                        Extencion = Path.GetExtension(Archivos)
                        NombreArchivo = Path.GetFileName(Archivos)

                        ' VB gives And precedence over Or, so this reads as "(.txt And not a MACRO
                        ' pagpa/rev name) Or (.rendi And Not DCURU)": MACRO's .txt files go on to
                        ' their own branch below, and any other .txt file lands here even when its
                        ' name starts with DCURU. Or and And do not short-circuit, so Substring(0, 5)
                        ' runs for every file. A name under five characters throws here, and the
                        ' outer Catch then ends the loop for all remaining files.
                        If Extencion.ToLower.Contains(".txt") And Not (NombreArchivo.ToLower.StartsWith("pagpa") Or NombreArchivo.ToLower.StartsWith("rev")) Or Extencion.ToLower.Contains(".rendi") And Not NombreArchivo.Substring(0, 5).ToUpper = "DCURU" Then
                            ' These convention values are recomputed for every file that enters
                            ' this branch. The 11-character string from CerosAIzq goes into both
                            ' the parameter keys and the defaults, so with the defaults the
                            ' BcoCtes ids are "D" or "R" plus 11 characters, 12 in total, the
                            ' width Mid(sCadena, 1, 12) takes below.
                            Dim NumeroConvenioCuit As String = CerosAIzq(ClsVariablesSesion.Instancia.Empresa.cuit, 11, "0", True)
                            Dim BcoCtesConvenioID As String = parametro.GetValor("BcoCtes_ID_" & NumeroConvenioCuit, "D" & NumeroConvenioCuit, "PARA PODER IDENTIFICAR SI ES UN ARCHIVO BANCO DE CORRIENTES")
                            Dim BcoCtesConvenioIDRechazo As String = parametro.GetValor("BcoCtes_Rechazo_ID_" & NumeroConvenioCuit, "R" & NumeroConvenioCuit, "PARA PODER IDENTIFICAR SI ES UN ARCHIVO CON UN RECHAZO BANCO DE CORRIENTES")
                            Dim NbchConvenioID As String = parametro.GetValor("NBCH_ID", "000000000081", "PARA PODER IDENTIFICAR SI ES UN ARCHIVO NUEVO BANCO DEL CHACO")
                            Dim NbchConvenioSRL As String = parametro.GetValor("CHSRL", "000000001125", "PARA PODER IDENTIFICAR SI ES UN DEL CONVENIO BANCO DEL CHACO SRL")
                            ' Leading zeros are removed on both sides of the comparison. The
                            ' default "000000000081" becomes "81", which matches a line whose
                            ' first six characters are "000081".
                            NbchConvenioID = NbchConvenioID.TrimStart("0")
                            NbchConvenioSRL = NbchConvenioSRL.TrimStart("0")
                            Dim lngCtaCreditoCabal As Integer = cfg_Configuracion.Param_CTA_CREDITO_CABAL

                            ' The check runs on the full path, so a folder named, say,
                            ' "Procesados" makes every file in it count as processed. The Tuya
                            ' branch repeats this filter; the branches after it apply none.
                            If (Not Procesado And Not Archivos.ToLower.Contains("procesado")) Or (Procesado And Archivos.ToLower.Contains("procesado")) Then

                                ' The reader decodes with the system's default code page. The
                                ' ReadAllText call below only sizes the progress bar.
                                Dim reader As StreamReader = New StreamReader(Archivos, Encoding.Default)
                                Dim sCadena As String = ""

                                Dim cadenaLeida As String = My.Computer.FileSystem.ReadAllText(Archivos)
                                Formulario = FormularioProgreso(pgbBarraProgreso, LabelPorcentaje)
                                pgbBarraProgreso.Maximum = cadenaLeida.Length

                                Formulario.Show()
                                ' These flags belong to the current file. Once a header line sets
                                ' one, every later line skips detection and is dispatched to that
                                ' importer by its first character.
                                Dim esBcoNacionDirecto As Boolean = False
                                Dim esBcoNacionInteligente As Boolean = False
                                Dim esNaranja As Boolean = False
                                Dim esBancoEntreRios As Boolean = False

                                Dim PrefijoBcoCtes As String
                                Dim ConvenioNbch As String
                                ' sCadena starts as an empty string, so the first pass only
                                ' updates the bar and then reads the first line. ReadLine returns
                                ' Nothing at end of file, which ends the loop.
                                While sCadena IsNot Nothing

                                    ' Lines of zero or one character are skipped, which also keeps
                                    ' the Substring(0, 1) and Substring(0, 2) calls further down
                                    ' within range.
                                    If sCadena.Length > 1 Then
                                        If (Not esBcoNacionDirecto And Not esBcoNacionInteligente And Not esNaranja And Not esBancoEntreRios) Then
                                            ' Mid reads lines shorter than the tested fields
                                            ' without throwing.
                                            PrefijoBcoCtes = Mid(sCadena, 1, 12).Trim
                                            ConvenioNbch = Mid(sCadena, 1, 6).TrimStart("0").Trim
                                            ' The ImportarArchivoNbch and ImportarArchivoBcoCtes
                                            ' cases set no flag, so each line of such a file is
                                            ' tested again from the top and imported when its own
                                            ' prefix matches. The boolean tells
                                            ' ImportarArchivoNbch which of the two NBCH
                                            ' conventions the line belongs to.
                                            If ConvenioNbch = NbchConvenioID Then
                                                ImportarArchivoNbch(sCadena, True, Archivos)
                                            ElseIf ConvenioNbch = NbchConvenioSRL Then
                                                ImportarArchivoNbch(sCadena, False, Archivos)
                                            ElseIf PrefijoBcoCtes = BcoCtesConvenioID Or PrefijoBcoCtes = BcoCtesConvenioIDRechazo Then
                                                ImportarArchivoBcoCtes(sCadena, Archivos)
                                            ElseIf sCadena.Substring(0, 1) = "1" AndAlso Mid(sCadena, 3, 11) = "00000000011" Then
                                                esBcoNacionDirecto = True
                                            ElseIf sCadena.Substring(0, 1) = "1" AndAlso (Mid(sCadena, 2, 4) = "1630" And Mid(sCadena, 19, 1) = "D") Then
                                                esBcoNacionInteligente = True
                                            ElseIf sCadena.Substring(0, 1) = "C" AndAlso Mid(sCadena, 2, 9) = "114018199" Then
                                                esNaranja = True
                                            ElseIf Mid(sCadena, 1, 4) = "5200" Then
                                                esBancoEntreRios = True
                                            ElseIf NombreArchivo.StartsWith(String.Format("COM_002_{0}", cfg_Configuracion.Param_NRO_COMERCIO_CONVENIO)) Then
                                                If (lngCtaCreditoCabal > 0) Then
                                                    ImportarArchivoResTarjetaCabal(sCadena, Archivos, lngCtaCreditoCabal)
                                                Else
                                                    Dim ESMsj As String =
                                                        "No se encuentra configurada la cuenta de credito CABAL para procesar el archivo de rendición de Cabal." & vbCrLf &
                                                        "Por favor, configure el parametro CTA_CREDITO_CABAL para poder procesar el archivo."

                                                    MessageBox.Show(ESMsj, "Atención", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                                    ' Leaves only this file's read loop: the reader is
                                                    ' disposed, the progress form is closed and the next
                                                    ' file is processed. The message therefore appears
                                                    ' once per such file.
                                                    Exit While
                                                End If

                                            End If
                                        Else
                                            ' After detection, lines whose first character is not
                                            ' the expected record type, such as headers and
                                            ' trailers, are read but not imported.
                                            If esBcoNacionDirecto And sCadena.Substring(0, 1) = "6" Then
                                                ImportarArchivoBcoNacionDirecto(sCadena, Archivos)
                                            ElseIf esBcoNacionInteligente And sCadena.Substring(0, 1) = "2" Then
                                                ImportarArchivoBcoNacionInteligente(sCadena, Archivos)
                                            ElseIf esNaranja And sCadena.Substring(0, 1) = "D" Then
                                                ImportarArchivoNaranja(sCadena, Archivos)
                                            ElseIf esBancoEntreRios AndAlso sCadena.Substring(0, 1) = "6" Then
                                                ImportarArchivoBancoEntreRios(sCadena, Archivos)
                                            End If
                                        End If
                                    End If

                                    ' The bar advances by characters read, so 250 characters of a
                                    ' 1,000-character file shows 25%. For an empty file Maximum is
                                    ' 0, and the floating-point division yields NaN rather than
                                    ' throwing.
                                    pgbBarraProgreso.Value += sCadena.Length
                                    LabelPorcentaje.Text = "Cargando Archivo:" + Math.Round((((pgbBarraProgreso.Value * 100) / pgbBarraProgreso.Maximum)), 2).ToString + "%"
                                    ' All of this work runs on the UI thread. DoEvents repaints
                                    ' the progress form and lets other window messages run between
                                    ' lines.
                                    System.Windows.Forms.Application.DoEvents()
                                    sCadena = reader.ReadLine()
                                End While
                                reader.Dispose()

                                ' The folder dialog is not read again after SelectedPath was
                                ' taken, so disposing it inside the loop does not affect later
                                ' files.
                                frm_explorer.Dispose()
                                Formulario.Close()
                            End If
                        ElseIf (NombreArchivo.StartsWith(PrefijoArchivoTuyaNBCH)) Then
                            If (Not Procesado And Not Archivos.ToLower.Contains("procesado")) Or (Procesado And Archivos.ToLower.Contains("procesado")) Then
                                If (lngCtaCreditoTarjetaTuyaNBCH > 0) Then

                                    Dim reader As StreamReader = New StreamReader(Archivos, Encoding.Default)
                                    Dim cadenaLeida As String = My.Computer.FileSystem.ReadAllText(Archivos)
                                    Formulario = FormularioProgreso(pgbBarraProgreso, LabelPorcentaje)
                                    pgbBarraProgreso.Maximum = cadenaLeida.Length
                                    Formulario.Show()

                                    Dim sCadena As String = ""
                                    ' blnErrores starts False for each file and is read only after
                                    ' the loop. The warning is shown only if it is True by then.
                                    Dim blnErrores As Boolean = False
                                    While sCadena IsNot Nothing

                                        If (sCadena.Length > 1) Then
                                            ' Every line longer than one character goes to the
                                            ' importer; this branch has no header detection.
                                            ImportarArchivoResTarjetaTuyaNBCH(sCadena, Archivos, lngCtaCreditoTarjetaTuyaNBCH, blnErrores)
                                        End If

                                        pgbBarraProgreso.Value += sCadena.Length
                                        LabelPorcentaje.Text = "Cargando Archivo:" + Math.Round((((pgbBarraProgreso.Value * 100) / pgbBarraProgreso.Maximum)), 2).ToString + "%"
                                        Application.DoEvents()
                                        sCadena = reader.ReadLine()

                                    End While

                                    reader.Dispose()
                                    Formulario.Close()

                                    If blnErrores Then
                                        ' Only names the log file for the user, using FechaHoy in
                                        ' dd-MM-yyyy form; the file itself is written elsewhere.
                                        Dim nombreLogErrores As String = $"Errores_TuyaNBCH_{FechaHoy.ToString("dd-MM-yyyy")}.txt"
                                        Dim Msj As String = $"Se encontraron errores durante la importación. Revisá el archivo con el detalle en el escritorio:{vbCrLf}{vbCrLf}{nombreLogErrores}"
                                        MessageBox.Show(Msj, "Importación con errores", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    End If
                                Else
                                    Dim Msj As String =
                                        "No se encuentra configurada la cuenta de credito Tarjeta Credito NBCH para procesar el archivo de rendición." & vbCrLf &
                                        "Por favor, configure el parametro CTA_CREDITO_TARJETA_CREDITO_NBCH para poder procesar el archivo."

                                    MessageBox.Show(Msj, "Atención", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                End If
                            End If

                        ElseIf (Extencion.ToLower.Contains(".xls")) Then

                            Dim blnEsMACRO As Boolean = False
                            Dim esCompania As Boolean = False
                            ' The suffix test is case-sensitive and exact. An .xlsx name, which
                            ' also passes the Contains(".xls") test above, is never treated as
                            ' blnEsMACRO.
                            If Microsoft.VisualBasic.Right(NombreArchivo, 9) = "02833.xls" Then
                                blnEsMACRO = True
                            End If
                            Dim ds As DataTable = New DataTable()
                            Dim dsItems As DataSet = New DataSet()
                            ' The sheet name depends on the file: blnEsMACRO files read pagpa,
                            ' compania or financiera files read Hoja1, and any other file uses
                            ' CargarExcel's default of Sheet1.
                            If blnEsMACRO Then
                                dsItems = CargarExcel(Archivos, "pagpa")
                            ElseIf (NombreArchivo.Contains("compania") Or NombreArchivo.Contains("financiera")) Then
                                esCompania = True
                                dsItems = CargarExcel(Archivos, "Hoja1")
                            Else
                                dsItems = CargarExcel(Archivos)
                            End If

                            ' CargarExcel returns Nothing when the ACE provider cannot open or
                            ' read the file, and the Jet provider is then tried. Its default
                            ' differs: given no sheet, it reads the first sheet listed rather than
                            ' Sheet1.
                            If dsItems Is Nothing Then
                                If blnEsMACRO Then
                                    dsItems = CargarExcelConJet(Archivos, "pagpa")
                                ElseIf esCompania Then
                                    dsItems = CargarExcelConJet(Archivos, "Hoja1")
                                Else
                                    dsItems = CargarExcelConJet(Archivos)
                                End If
                            End If

                            Try
                                If dsItems IsNot Nothing Then
                                    ' Only the first table of the DataSet is used, and both
                                    ' loaders fill it from a single sheet.
                                    ds = dsItems.Tables(0)
                                    If (blnEsMACRO) Then
                                        ImportarArchivoExcelMACRO(ds, Archivos, Nothing)
                                    ElseIf (esCompania) Then
                                        ImportarArchivoCompaniaFinanciera(ds, Archivos)
                                    Else
                                        Dim esNBCH_DD = False
                                        ' Direct-debit files are recognised by name: the first 15
                                        ' characters must end with the configured service code.
                                        ' Names shorter than 15 characters therefore always go to
                                        ' ImportarArchivoTarjeta.
                                        If (NombreArchivo.Length >= 15) Then
                                            Dim codServicio As String = ""
                                            Dim codServicioConfig As String = cfg_Configuracion.Param_CODIGO_SERVICIO_DD_NBCH
                                            codServicio = NombreArchivo.Substring(0, 15)
                                            If (codServicio.EndsWith(codServicioConfig)) Then
                                                esNBCH_DD = True
                                            End If
                                        End If
                                        If (esNBCH_DD) Then
                                            ProcesarArchivoNBCH_DD(ds, Archivos)
                                        Else
                                            ImportarArchivoTarjeta(ds, Archivos)
                                        End If
                                    End If
                                Else
                                    ' When the Jet fallback has failed it has already shown its
                                    ' own error, so the user sees two messages for the same file.
                                    MessageBox.Show($"No se pudo leer el archivo {NombreArchivo}. Por favor, verifique que el formato del archivo sea correcto.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                            Catch ex As Exception
                                ' Errors from the spreadsheet importers are reported here and the
                                ' loop moves on to the next file. Failures outside this Try stop
                                ' the whole folder instead.
                                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try

                        ElseIf ((Extencion.Contains(".lis") OrElse Extencion.Contains(".txt")) AndAlso (NombreArchivo.Substring(0, 5).ToLower() = "pagpa" OrElse (NombreArchivo.Substring(0, 3).ToLower = "rev"))) Then
                            ' Read before the Try, so a read failure escapes to the outer Catch
                            ' and stops the remaining files. The whole file goes to the importer
                            ' as an array of lines, with no line-by-line loop.
                            Dim lines As String() = File.ReadAllLines(Archivos)
                            Try
                                If (NombreArchivo.Substring(0, 5).ToLower() = "pagpa") Then
                                    ' This is the same importer used for blnEsMACRO spreadsheets,
                                    ' called here with no table and the raw lines instead.
                                    ImportarArchivoExcelMACRO(Nothing, Archivos, lines)
                                ElseIf (NombreArchivo.Substring(0, 3).ToLower = "rev") Then
                                    ImportarArchivoReversionMacro(Archivos, lines)
                                Else
                                    MessageBox.Show($"El archivo {NombreArchivo} no se corresponde con un archivo de cobranza (pagna) o de reversion (rev)", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If

                            Catch ex As Exception
                                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End Try

                        ElseIf ((Extencion.Contains(".246") Or Extencion.Contains(".023")) And NombreArchivo.Substring(0, 3).ToUpper = "ORI") Then

                            Dim reader As StreamReader = New StreamReader(Archivos, Encoding.Default)
                            Dim sCadena As String = ""

                            Dim cadenaLeida As String = My.Computer.FileSystem.ReadAllText(Archivos)
                            Formulario = FormularioProgreso(pgbBarraProgreso, LabelPorcentaje)
                            pgbBarraProgreso.Maximum = cadenaLeida.Length

                            Formulario.Show()

                            Dim TipoDeRegistro As String

                            While sCadena IsNot Nothing
                                If sCadena.Length > 1 Then

                                    TipoDeRegistro = sCadena.Substring(0, 1)

                                    If TipoDeRegistro = "D" Then
                                        ImportarArchivoPatagonia(sCadena, Archivos)
                                    End If
                                End If

                                pgbBarraProgreso.Value += sCadena.Length

                                LabelPorcentaje.Text = "Cargando Archivo: " + Math.Round((((pgbBarraProgreso.Value * 100) / pgbBarraProgreso.Maximum)), 2).ToString + "%"
                                System.Windows.Forms.Application.DoEvents()
                                sCadena = reader.ReadLine()
                            End While
                            reader.Dispose()

                            frm_explorer.Dispose()
                            Formulario.Close()

                        ElseIf Extencion.Contains(".deb") Then

                            Dim reader As StreamReader = New StreamReader(Archivos, Encoding.Default)
                            Dim sCadena As String = ""

                            Dim cadenaLeida As String = My.Computer.FileSystem.ReadAllText(Archivos)
                            Formulario = FormularioProgreso(pgbBarraProgreso, LabelPorcentaje)
                            pgbBarraProgreso.Maximum = cadenaLeida.Length

                            Formulario.Show()

                            Dim TipoDeRegistro As String

                            While sCadena IsNot Nothing
                                If sCadena.Length > 1 Then

                                    ' The record type is the first two characters, and only type
                                    ' 21 lines are imported.
                                    TipoDeRegistro = sCadena.Substring(0, 2)

                                    If TipoDeRegistro = "21" Then
                                        ImportarArchivoBcoRioDebitoDirecto(sCadena, Archivos)
                                    End If
                                End If

                                pgbBarraProgreso.Value += sCadena.Length

                                LabelPorcentaje.Text = "Cargando Archivo:" + Math.Round((((pgbBarraProgreso.Value * 100) / pgbBarraProgreso.Maximum)), 2).ToString + "%"
                                System.Windows.Forms.Application.DoEvents()
                                sCadena = reader.ReadLine()
                            End While
                            reader.Dispose()

                            frm_explorer.Dispose()
                            Formulario.Close()

                        ElseIf (Extencion.ToLower.Contains(".rendi") And NombreArchivo.Substring(0, 5).ToUpper = "DCURU") Then

                            Dim reader As StreamReader = New StreamReader(Archivos, Encoding.Default)
                            Dim sCadena As String = ""

                            Dim cadenaLeida As String = My.Computer.FileSystem.ReadAllText(Archivos)
                            Formulario = FormularioProgreso(pgbBarraProgreso, LabelPorcentaje)
                            pgbBarraProgreso.Maximum = cadenaLeida.Length

                            Formulario.Show()

                            Dim TipoDeRegistro As String

                            While sCadena IsNot Nothing
                                If sCadena.Length > 1 Then

                                    TipoDeRegistro = sCadena.Substring(0, 1)

                                    If TipoDeRegistro = "D" Then
                                        ImportarArchivoSuperville(sCadena, Archivos)
                                    End If
                                End If

                                pgbBarraProgreso.Value += sCadena.Length

                                LabelPorcentaje.Text = "Cargando Archivo:" + Math.Round((((pgbBarraProgreso.Value * 100) / pgbBarraProgreso.Maximum)), 2).ToString + "%"
                                System.Windows.Forms.Application.DoEvents()
                                sCadena = reader.ReadLine()
                            End While
                            reader.Dispose()

                            frm_explorer.Dispose()
                            Formulario.Close()

                        End If
                    Next
                Catch ex As Exception
                    ' At worst Formulario is the blank Form created before the Try, so Close works
                    ' even if the failure came before any file was shown. The exception message is
                    ' the only report, and no later file is processed.
                    Formulario.Close()
                    MessageBox.Show(ex.Message)
                End Try
            End If
        End With
    End Sub
    ''' <summary>
    ''' Opens the workbook through the ACE OLE DB provider with HDR=YES, so the first row supplies
    ''' column names, and reads the whole named sheet. Any failure to open or fill returns Nothing
    ''' without a message, which is the signal ImportarArchivo uses to retry with CargarExcelConJet.
    ''' </summary>
    Public Shared Function CargarExcel(archivo As String, Optional Sheet As String = "Sheet1") As DataSet

        Dim cnExcel As New OleDb.OleDbConnection
        With cnExcel
            .ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & archivo & ";Extended Properties=""Excel 8.0;HDR=YES"";"
            Try
                .Open()
            Catch ex As Exception
                Return Nothing
            End Try
        End With

        Dim strSheet As String
        Dim cmExcel As OleDbCommand
        Dim dpExcel As OleDbDataAdapter
        Dim DsItems As DataSet

        strSheet = Sheet
        cmExcel = New OleDbCommand
        With cmExcel
            .Connection = cnExcel
            .CommandType = CommandType.Text
            ' Excel sheets are addressed as bracketed tables with a trailing $, so Hoja1 becomes
            ' [Hoja1$].
            .CommandText = "SELECT * FROM [" & strSheet & "$]"
        End With

        dpExcel = New OleDbDataAdapter(cmExcel)
        DsItems = New DataSet
        Try

            dpExcel.Fill(DsItems)
            Return DsItems

        Catch ex As Exception
            Return Nothing

        Finally
            ' Runs after the Return in the Try, so the connection is closed both on success and on
            ' a failed Fill.
            cnExcel.Close()
        End Try

    End Function
    ''' <summary>
    ''' Reads a sheet through the Jet 4.0 provider, where IMEX=1 makes columns of mixed types come
    ''' back as text. Unlike CargarExcel, a failure shows the exception message before returning
    ''' Nothing.
    ''' </summary>
    Public Shared Function CargarExcelConJet(archivo As String, Optional Sheet As String = "") As DataSet
        Dim connectionString As String

        ' Conexión para archivos XLS
        connectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & archivo & ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=1"""

        ' Crear una conexión
        Dim connection As New OleDbConnection(connectionString)

        Try
            ' Abrir la conexión
            connection.Open()

            ' Obtener el nombre de la hoja (si no se proporciona, se tomará la primera hoja)
            Dim This_sheet As String
            ' With no sheet given, the first row of the provider's table list is used. Its
            ' TABLE_NAME already carries the $ suffix, so nothing is appended as it is for a named
            ' sheet. A workbook with no tables makes Rows(0) throw, and the Catch turns that into
            ' Nothing.
            If String.IsNullOrEmpty(Sheet) Then
                Dim dtSchema As DataTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
                This_sheet = dtSchema.Rows(0)("TABLE_NAME").ToString()
            Else
                This_sheet = Sheet & "$"
            End If

            ' Crear un comando para seleccionar datos de la hoja
            Dim command As New OleDbCommand("SELECT * FROM [" & This_sheet & "]", connection)

            ' Crear un adaptador para llenar un DataSet con los datos
            Dim adapter As New OleDbDataAdapter(command)
            Dim dataSet As New DataSet()

            ' Llenar el DataSet
            adapter.Fill(dataSet)

            ' Ahora, 'dataSet' contiene los datos de la hoja (primera por defecto o la especificada)
            Return dataSet

        Catch ex As Exception
            ' Manejo de errores
            MessageBox.Show(ex.Message)
            ' The Finally below still closes the connection, also when Open itself failed.
            Return Nothing
        Finally
            ' Cerrar la conexión
            connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Parses one fixed-width response line by zero-based positions, so the line must be at least
    ''' 559 characters long (the last field ends at 529 + 30). Only lines whose code at position 128
    ''' is 638 or 822 are considered; others return False with no record. When the entity is found,
    ''' an item is added to lstArchivoRespBco and True is returned. Otherwise the DNI is logged to a
    ''' desktop file and False is returned.
    ''' </summary>
    Private Function ImportarArchivoNbch_odl(ByVal linea As String, ByVal nbch As Boolean, ByVal archivoNombre As String) As Boolean

        Dim nuevoItem As New ArchivoRespBco

        'se controla que sea valido para evitar duplicar cuentas entrantes.
        Dim codigoPosBen As String = linea.Substring(128, 3)

        If codigoPosBen = "638" Or codigoPosBen = "822" Then
            With nuevoItem
                .NombreArchivo = archivoNombre
                ' The 15-character field is parsed as a number, so leading zeros vanish before the
                ' length test. An 11-digit value keeps the eight digits after the first two, so
                ' 12345678901 gives 34567890. Shorter values are used whole, and longer ones leave
                ' DNI at 0.
                Dim NumeroCuentaDNI As Long = CLng(linea.Substring(82, 15))
                Dim DNI As Integer
                If NumeroCuentaDNI.ToString.Length = 11 Then
                    DNI = NumeroCuentaDNI.ToString.Substring(2, 8)
                ElseIf NumeroCuentaDNI.ToString.Length < 11 Then
                    DNI = NumeroCuentaDNI
                End If

                Dim listaEntidades As List(Of entidad) = entidad.FillListByFilter(ClsVariablesSesion.Instancia.getConn, "", "", DNI, "", "TODOS", False, "")

                If listaEntidades.Count > 0 Then
                    ' The credit account is the same for both conventions; the nbch flag changes
                    ' only the convention account.
                    .CuentaCredito = parametro.GetValor("CTA_CREDITO_NBCH", "11210001", "CUENTA CREDITO BANCO NUEVO BANCO DEL CHACO PARA LA RENDICION")
                    If nbch Then
                        .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_NBCH", "11410003", "CUENTA CONVENIO BANCO NUEVO BANCO DEL CHACO PARA LA RENDICION")
                    Else
                        .CuentaConvenio = parametro.GetValor("CTA_CONVENIO_SRLCHACO", "11410014", "CUENTA CONVENIO SRL CHACOPARA LA RENDICION")
                    End If

                    ' The stored entity is the first row of a second query, using the same filter
                    ' as the count check above.
                    .Entidad = entidad.FillListByFilter(ClsVariablesSesion.Instancia.getConn, "", "", DNI, "", "TODOS", False, "").First
                    ' The amount is in cents: a field of 000000000012345 becomes 12345 and then
                    ' 123.45.
                    .Importe = CDec(linea.Substring(346, 15))
                    .Importe = .Importe / 100
                    .Cbu = linea.Substring(428, 23)
                    .CodigoConfirmacion = linea.Substring(526, 3)
                    .DescripcionConfirmacion = linea.Substring(529, 30)
                    ' The date field is DDMMYYYY at positions 275 to 282. DateSerial takes year,
                    ' month and day, hence the reversed order of the substrings.
                    .FechaRendicion = DateSerial(CInt(linea.Substring(279, 4)), CInt(linea.Substring(277, 2)), CInt(linea.Substring(275, 2)))

                    ' Only code 001 counts as confirmed; any other code records NO.
                    If .CodigoConfirmacion = "001" Then
                        .Confirmado = "SI"
                    Else
                        .Confirmado = "NO"
                    End If
                    lstArchivoRespBco.Add(nuevoItem)
                    Return True

                Else
                    Dim strDNI As String = "No se encontro DNI Nº: " & DNI.ToString
                    .ErrorEntidad = "SI"
                    ' The name comes from FechaHoy.Date.ToString with slashes and colons replaced,
                    ' so its exact form follows the current culture. Appending (last argument
                    ' True) collects every unmatched DNI for the same date in one file. Each entry
                    ' is followed by the raw line and a blank line.
                    Dim stArchivoErrores As String = "ErrorImportacion_NBCH_" & FechaHoy.Date.ToString.Replace("/", "-").Replace(":", "") & ".txt"
                    My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "/" & stArchivoErrores, strDNI & vbCrLf & linea & vbCrLf & vbCrLf, True)
                    Return False
                End If
            End With
        Else
            Return False
        End If
    End Function


End Class
