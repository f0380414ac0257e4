' Builds and sends the monthly collection file for a bank or card agreement. The user picks a
' sales point, which loads its CTA CTE payment forms into cbxFormaPago, and optionally a set of
' client categories. The search asks ClsConvenios.CuentaCorriente for the ledger entries due up to
' the end of the chosen month and shows them in dgvProceso with totals, error counts and
' highlighted rows. Confirming drops every client with a credit balance and picks a ClsConvenios
' generator from the payment form's name or account id. It then shows a report and offers Excel
' lists of clients with no CBU and clients with a credit balance. Cls.lstLibroDiario is the state
' shared by every step, so a search must run before Confirm has anything to send.
Imports System.ComponentModel
Imports MySql.Data.MySqlClient
Imports base.ClsConvenios
Imports modEntities
Imports modFunciones
Imports modReportes
Imports Telerik.WinControls.UI


Imports Telerik.Reporting
Imports Telerik.ReportViewer.WinForms


Public Class FrmConvenio
    ''' <summary>
    ''' Holds the working lists (lstLibroDiario, lstLibroDiarioErrores) that search fills, the grid
    ''' binds, Confirm trims and the generators and reports read.
    ''' </summary>
    Dim Cls As New ClsConvenios
    Dim bgsProceso As BindingSource

    ''' <summary>
    ''' Built when the form is created but only placed on pnlCatCliente when the configuration names
    ''' categories; elsewhere its Visible flag is the switch that turns the category filter on or
    ''' off.
    ''' </summary>
    Private WithEvents cbxRadCategoriasCliente As New RadCheckedDropDownList
    ''' <summary>
    ''' Set by the search to the last day of the chosen month and read again by Confirm for the
    ''' credit-balance check, so both steps use the same cut-off.
    ''' </summary>
    Public fechaGeneracion As Date
    Dim BsExcel As BindingSource

    Public Sub New()
        InitializeComponent()

        ' Only the columns defined in the designer are shown, which lets ControlErrores toggle
        ' colNroTarjeta and colCliCat by payment form.
        dgvProceso.AutoGenerateColumns = False

        ' No entries are held until a search runs.
        Cls.lstLibroDiario = Nothing
        LblError2.Visible = False
        LblmsjErr.Visible = False
    End Sub

    Private Sub FrmConvenio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        modEstilos.ClsEstilo.AplicarEstilo(Me, modEntities.ClsVariablesSesion.Instancia)
        ' Adding 21 days keeps the same weekday as today, so on a Saturday or Sunday the default
        ' bank date is also a weekend day and the ValueChanged warning can fire at load.
        dtpVencBanco.Value = ClsMain.FechaHoy.AddDays(21)

        ' Created here rather than in the constructor, so every handler that touches it runs after
        ' Load.
        bgsProceso = New BindingSource

        pnlCatCliente.BackColor = gbxFiltros.BackColor

        With cbxPtoVenta
            .DisplayMember = "vDescripcionNro"
            .ValueMember = "id"
            ' Only reconciled sales points that have a non-empty forma_pago extra setting are
            ' offered. Assigning DataSource selects the first one, which fills cbxFormaPago
            ' through cbxPtoVenta_SelectedIndexChanged.
            .DataSource = ClsEnumerados.Instancia.lstPtoVtaSucursal.FindAll(Function(x) x.conciliado = True And x.getAdicional("forma_pago") <> "")
        End With

        ToolTip1.SetToolTip(dtpVencBanco, "Sábado o Domingo o Feriado")

        CargarComboCategoriasClientes()
    End Sub

    ''' <summary>
    ''' Puts a multi-select category list in place of cbxCatCliente, copying its position, size and
    ''' anchor. The list holds only the user's own categories whose ids appear in the configuration
    ''' parameter, sorted by full name, and all of them start checked. With no ids configured, the
    ''' panel is hidden and searches run with no category filter.
    ''' </summary>
    Private Sub CargarComboCategoriasClientes()
        Dim lstCateCli As New List(Of cliente_categoria)
        ' The parameter is a comma-separated list of category ids. Empty entries, such as in "1,,2"
        ' or "1,2,", are skipped; a non-numeric entry makes Convert.ToInt32 throw and stops the form
        ' from loading.
        Dim CateCliIdsParam = cfg_Configuracion.Param_CAT_CLIENTE_IDS_GENERACION_ARCHIVO_BANCO
        Dim CliCatIds As New List(Of Integer)

        If Not String.IsNullOrWhiteSpace(CateCliIdsParam) Then
            ' For example "3,7" becomes [3, 7] and "3,,7," gives the same result.
            CliCatIds = CateCliIdsParam.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Convert.ToInt32(x)).ToList
        End If


        If CliCatIds.Any Then
            ' Configured ids the user has no access to are dropped here. If none match, the list
            ' shows empty and every search is refused because no category can be checked.
            lstCateCli =
                (From c As cliente_categoria In ClsVariablesSesion.Instancia.Usuario.vLstClienteCategoria
                 Where CliCatIds.Contains(c.id)
                 Order By c.vNombreCompleto).ToList


            With cbxRadCategoriasCliente
                .FormattingEnabled = True
                .Location = cbxCatCliente.Location
                .Name = "cbxRadCategoriasCliente"
                .Height = cbxCatCliente.Height
                .Width = cbxCatCliente.Width
                .Anchor = cbxCatCliente.Anchor
                .ValueMember = "id"
                .DisplayMember = "categoria"
                .DropDownSizingMode = SizingMode.UpDownAndRightBottom
                .ShowCheckAllItems = True
                .AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
                ' The suggest mode is Contains, so typed text matches anywhere in a category name,
                ' not only at its start.
                .DropDownListElement.AutoCompleteSuggest = New CustomAutoCompleteSuggestHelper(cbxRadCategoriasCliente.DropDownListElement)
                .DropDownListElement.AutoCompleteSuggest.SuggestMode = SuggestMode.Contains
                .Visible = True
            End With

            cbxCatCliente.Visible = False

            'Agrega el control al Form
            pnlCatCliente.Controls.Add(cbxRadCategoriasCliente)

            'Configura Datasource
            With cbxRadCategoriasCliente
                .DataSource = lstCateCli
                ' The drop-down grows by 2 pixels per item over a 100-pixel base; for example, 10
                ' categories give 120.
                .DropDownListElement.DropDownHeight = 100 + (lstCateCli.Count * 2)
            End With

            Call modFunciones.FuncUtiles.cbxAjustaAnchoLista(cbxRadCategoriasCliente)

            Application.DoEvents()
            ' Checking everything after binding means a search without touching the filter
            ' includes every configured category.
            modFunciones.FuncUtiles.SeleccionarTodosRadCombobox(cbxRadCategoriasCliente)
            Application.DoEvents()

        Else
            pnlCatCliente.Visible = False
            ' Marked hidden explicitly so that every later Visible test treats the filter as off,
            ' even though the control was never added to the form.
            cbxRadCategoriasCliente.Visible = False
        End If


    End Sub

    ''' <summary>
    ''' Returns the checked category ids, or an empty list when the filter is hidden. The search
    ''' rejects an empty selection while the filter is shown, so an empty list reaches
    ''' CuentaCorriente only when the filter is off.
    ''' </summary>
    Private Function ObtenerCategoriasIdsSeleccionadas() As List(Of Integer)
        Dim nuevoLstCatFiltro As New List(Of Integer)

        If cbxRadCategoriasCliente.Visible Then
            'Obtiene las Categ ids selecc.
            For Each c As RadCheckedListDataItem In cbxRadCategoriasCliente.CheckedItems
                nuevoLstCatFiltro.Add(Convert.ToInt32(c.Value))
            Next
        End If

        Return nuevoLstCatFiltro
    End Function

    ''' <summary>
    ''' Clears the previous result, checks the category filter, then loads and binds the entries for
    ''' the month-end date. Any exception leaves the grid bound to nothing, so Confirm stays
    ''' disabled.
    ''' </summary>
    Private Sub btnBuscarProceso_Click(sender As Object, e As EventArgs) Handles btnBuscarProceso.Click
        Try

            VaciarRegistros()

            Dim lstCatCliIds As New List(Of Integer)

            If cbxRadCategoriasCliente.Visible Then
                ' Removes a previous "select a category" error so it does not stay after a valid
                ' search.
                ErrorProvider1.Clear()
                lstCatCliIds = ObtenerCategoriasIdsSeleccionadas()
                If lstCatCliIds.Count = 0 Then
                    ErrorProvider1.SetError(btnBuscarProceso, "Debe seleccionar al menos una categoría de cliente.")
                    Exit Sub
                End If
            End If

            ' Day 0 of the following month is the last day of the selected month. For December,
            ' month 13 rolls into the next year and day 0 steps back to 31 December.
            fechaGeneracion = DateSerial(dtpGeneracion.Value.Year, dtpGeneracion.Value.Month + 1, 0)
            ' With no payment form selected, the cast gives Nothing and reading cuenta_id throws,
            ' which the Catch turns into a message box.
            Cls.CuentaCorriente(fechaGeneracion, CType(cbxFormaPago.SelectedItem, forma_pago).cuenta_id, False, lstCatCliIds)


            bgsProceso.DataSource = New SortList(Of libro_diario)(Cls.lstLibroDiario)

            ' Binding raises DataBindingComplete, which fills the totals, colors the rows and
            ' enables Confirm only when rows exist.
            dgvProceso.DataSource = bgsProceso
            bgsProceso.ResetBindings(False)

            btnConfirmar.Focus()

        Catch ex As Exception
            bgsProceso.DataSource = Nothing
            dgvProceso.DataSource = bgsProceso

            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the lists, the error labels, the totals and the Confirm button before each search, so
    ''' entries from an earlier search can never be sent after a later one fails.
    ''' </summary>
    Private Sub VaciarRegistros()
        btnConfirmar.Enabled = False
        Cls.lstLibroDiario = Nothing
        Cls.lstLibroDiarioErrores = Nothing
        bgsProceso.DataSource = Cls.lstLibroDiario

        LblError2.Visible = False
        LblmsjErr.Visible = False

        lblTotal.Text = "Total Convenio: 0"
        lblTotalReg.Text = "Total Registro: 0"
    End Sub


    ''' <summary>
    ''' Drops clients with a credit balance, checks the bank date, asks for confirmation and then
    ''' runs exactly one generator branch, chosen in order by display text or account id. It then
    ''' shows the report, offers the list of clients without a CBU, and always exports the
    ''' credit-balance clients, even when the user answers No or the weekend check stops generation.
    ''' </summary>
    Private Sub btnConfirmar_Click(sender As Object, e As EventArgs) Handles btnConfirmar.Click

        Dim ClientesConSaldoAFavorEnCtaCte As List(Of cliente)

        Dim fechavencimientoBanco As Date
        Dim ConBien As Boolean = False
        Dim cantidadLineas As Integer

        Dim Corriente As Boolean
        Dim Errores As Integer
        Dim mjErr As String

        ' This needs a prior search; Count is read directly from the list that the search filled.
        If Cls.lstLibroDiario.Count > 0 Then

            ' A client with several entries appears once per entry; the Group By in the export
            ' below removes those duplicates.
            ClientesConSaldoAFavorEnCtaCte = (From l As libro_diario In Cls.lstLibroDiario
                                              Where l.Entidad.Cliente.TieneSaldoAFavorEnCtaCte(fechaGeneracion, Nothing, Nothing, Date.MinValue)
                                              Select l.Entidad.Cliente).ToList

            'Remueve todos los CLientes con Saldo a Favor del listado.
            Cls.lstLibroDiario.RemoveAll(Function(x) ClientesConSaldoAFavorEnCtaCte.Contains(x.Entidad.Cliente))

            fechavencimientoBanco = dtpVencBanco.Value.Date

            ' The check only applies while the bank date picker is visible; agreements that hide it
            ' use the client's own due date.
            If dtpVencBanco.Visible AndAlso (fechavencimientoBanco.DayOfWeek = DayOfWeek.Sunday OrElse fechavencimientoBanco.DayOfWeek = DayOfWeek.Saturday) Then
                MessageBox.Show("Seleccione un dia distinto a Sabado y Domingo", "Atencion", MessageBoxButtons.OK)
            Else
                ' Becomes True only when the dispatch block finishes without an exception, and it
                ' alone controls whether a report is shown.
                Corriente = False

                ' The message shows dtpVencBanco's value even when that picker is hidden for the
                ' chosen payment form.
                If MessageBox.Show("¿Esta seguro que desea generar el Archivo " & cbxFormaPago.Text & " con fecha de vencimiento bancaria " & CStr(dtpVencBanco.Value) & " ?", "Convenio", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                    ' ValidateChildren runs the Validating events of the child controls; if any
                    ' fails, nothing is generated and no message is shown.
                    If ValidateChildren Then
                        ConBien = False
                        Errores = 0
                        mjErr = ""

                        ' The first matching branch wins. For example, a form with account
                        ' 11410028 goes to the Macro generator even if its name is also in the
                        ' card parameter.
                        Dim cuentaArchivo = cbxFormaPago.Text
                        Dim cuentaSI = CType(cbxFormaPago.SelectedItem, forma_pago).cuenta_id
                        ' Comma-separated payment-form names that use the older card-file layout.
                        ' Entries are not trimmed, so "A, B" yields " B", which never matches a
                        ' name.
                        Dim cuentasParam = parametro.GetValor("FORMAS PAGO ARCHIVO TRAJETA CREDITO", "", "").Split(","c)

                        Dim LstClientesSinCbu As New List(Of cliente)

                        Try

                            ' Re-enabled only when a later search rebinds the grid, so one search
                            ' allows one generation.
                            btnConfirmar.Enabled = False
                            If (cuentaArchivo = "BCO CTES DA" Or cuentaArchivo = "BCO CTES DA SRL") Then

                                ' cantidadLineas starts at 0, so this equals the count the
                                ' generator returns.
                                cantidadLineas = cantidadLineas + Cls.ArchBancoCtesDA(dtpVencBanco.Value, Errores, mjErr)

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaArchivo = "DEBITO DIRECTO BCO CTES" Then
                                ' This generator gets the generation date, not the bank due date.
                                cantidadLineas = cantidadLineas + Cls.ArchBancoCtesDD(dtpGeneracion.Value, Errores, mjErr)
                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaArchivo = "BCO. NACION DIRECTO" Then
                                Call Cls.ArchBcoNacionDirecto(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                ' For example, 120 entries with 5 errors give 115 lines. The
                                ' subtraction reads lstLibroDiarioErrores, which VaciarRegistros
                                ' set to Nothing, so it depends on the generator having assigned
                                ' that list; otherwise the exception goes to the Catch and
                                ' Corriente stays False.
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaArchivo = "BCO. NACION INTELIGENTE" Then
                                Call Cls.ArchBcoNacionInteligente(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count
                                ConBien = True
                                cbxFormaPago.Focus()
                            ElseIf cuentaArchivo = "N.B.CH." Or cuentaArchivo = "SRL CHACO" Then

                                ' The parameters supply the agreement code, with the given
                                ' defaults for N.B.CH. and SRL CHACO.
                                Dim codigoC = ""
                                If cuentaArchivo = "N.B.CH." Then
                                    codigoC = parametro.GetValor("CODIGO CONVENIO NBCH", "000081", "Codigo de Convenio NBCH")
                                End If
                                If cuentaArchivo = "SRL CHACO" Then
                                    codigoC = parametro.GetValor("CODIGO CONVENIO SRL CHACO", "001125", "Codigo de Convenio SRL CHACO")
                                End If

                                ' The debit option is offered for both N.B.CH. and SRL CHACO. Its
                                ' generator does not receive codigoC.
                                If Me.chkEsDebitoDirecto.Checked Then

                                    ' The second due date picker is only shown for SRL CHACO, but
                                    ' its current value is passed for N.B.CH. as well.
                                    Dim fechaVtoBanco2 As Date = dtpSegundoVto.Value

                                    ' Clients without a valid bank CBU are collected into
                                    ' LstClientesSinCbu and offered as an Excel export after the
                                    ' report.
                                    cantidadLineas = cantidadLineas + Cls.ArchNBCHDD(dtpVencBanco.Value, LstClientesSinCbu, fechaVtoBanco2)

                                Else

                                    cantidadLineas = cantidadLineas + Cls.ArchNBCHDA_NuevoFormato(dtpVencBanco.Value, _
                                        ClsConvenios.CategoriaNBCH.SC, codigoC, LstClientesSinCbu)

                                End If

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaArchivo = "BCO RIO DEBITO DIRECTO" Then
                                Call Cls.ArchivoBcoRioDebitoDirecto(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count

                                ConBien = True
                                cbxFormaPago.Focus()
                            ElseIf cuentaArchivo = "BCO ENTRE RIOS" _
                                OrElse cuentaSI = "11210037" Then

                                Call Cls.ArchivoBcoEntreRios(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaSI = "11410028" Then
                                'MACRO
                                Call Cls.GenerarArchivoMacro(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count

                                ConBien = True
                                cbxFormaPago.Focus()
                            ElseIf cuentaSI = "11410029" Then
                                'ARCHIVO NARANJA (en realidad lo genera REDELCO)
                                Call Cls.ArchivoNaranja(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaArchivo = "CABAL CREDITO DEBITO" Then
                                'NUEVO DISEÑO
                                If cfg_Configuracion.Param_UTILIZA_NUEVO_DISEÑO_CABAL Then

                                    ' The card generators fill dgvArchivoTarjeta and do not set
                                    ' cantidadLineas.
                                    Call Cls.GenerarArchivoCABAL(dtpVencBanco.Value, Errores, mjErr, dgvArchivoTarjeta)
                                    ConBien = True
                                    cbxFormaPago.Focus()

                                ElseIf cuentasParam.Contains(cuentaArchivo) Then
                                    'DISEÑO ANTIGUO

                                    Call Cls.GenerarArchivoTarjetaCredito(dtpVencBanco.Value, Errores, mjErr, dgvArchivoTarjeta)
                                    ConBien = True
                                    cbxFormaPago.Focus()
                                End If

                            ElseIf cuentasParam.Contains(cuentaArchivo) Then
                                'DISEÑO ANTIGUO

                                Call Cls.GenerarArchivoTarjetaCredito(dtpVencBanco.Value, Errores, mjErr, dgvArchivoTarjeta)
                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaArchivo = "BCO PATAGONIA" Or
                                cuentaSI = "11410026" Then

                                ' This branch does not set cantidadLineas, so the report receives 0
                                ' lines.
                                Call Cls.ArchivoBcoPatagonia(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaSI = "11410031" Then

                                Call Cls.GenerarExcelCompaniaFinanciera(dtpVencBanco.Value, Errores, mjErr, dgvArchivoTarjeta)
                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaSI = "11410033" Then

                                'GALICIA
                                Call Cls.GenerarArchivoGalicia(dtpVencBanco.Value, Errores, nudLoteSec.Value)

                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaSI = "11410034" Or
                                cuentaSI = "11410035" Then

                                Call Cls.GenerarArchivoComafi(dtpVencBanco.Value, Errores, nudLoteSec.Value)
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaArchivo = "TUYA CREDITO DEBITO" Then
                                'TUYA
                                cantidadLineas = cantidadLineas + Cls.ArchTarjetaCreditoNBCH(dtpVencBanco.Value)

                                ConBien = True
                                cbxFormaPago.Focus()

                            ElseIf cuentaSI = "11410036" Then
                                'PEHUENCHE
                                cantidadLineas = Cls.lstLibroDiario.Count - Cls.lstLibroDiarioErrores.Count
                                ConBien = True
                                cbxFormaPago.Focus()
                            End If


                            ' Set even when no branch matched, so the report step still runs for
                            ' unmatched payment forms.
                            Corriente = True

                        Catch ex As Exception
                            ' After an exception ConBien is usually still False, so the "not
                            ' found" message follows this one.
                            MessageBox.Show(ex.Message)
                        End Try

                        If ConBien = False Then
                            MessageBox.Show("No se encontro el proceso de generacion para " & cbxFormaPago.Text, "Atencion", MessageBoxButtons.OK)
                        Else
                            ' Errores and mjErr change only if the called generator writes back to
                            ' them; LblError2 then shows the generation errors in place of the
                            ' grid's error count.
                            If Errores > 0 Then
                                LblError2.Visible = True
                                LblError2.Text = "Cantidad de Errores: " & Errores
                                LblmsjErr.Visible = True
                                LblmsjErr.Text = mjErr
                            End If
                        End If

                        If Corriente = True Then
                            ' Macro passes its account id, which matches the empty Macro branch in
                            ' MostrarReporteLibroDiario, so no report opens for it.
                            If cuentaSI = "11410028" Then
                                MostrarReporteLibroDiario(CStr(cuentaSI), cantidadLineas)
                            Else
                                MostrarReporteLibroDiario(cbxFormaPago.Text, cantidadLineas)
                            End If

                            ' Only the N.B.CH. and SRL CHACO branches add to this list.
                            If LstClientesSinCbu.Any Then
                                If MessageBox.Show(String.Format("Se encontraron {0} clientes sin CBU del banco registrado (o el cbu registrado no es valido). ¿Desea exportar un excel con el listado de clientes? ", LstClientesSinCbu.Count), "Atencion", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                                    dgvClienteNBCHSinCBU.AutoGenerateColumns = True

                                    ' Grouping by client id keeps one row per client even when a
                                    ' client had several entries.
                                    dgvClienteNBCHSinCBU.DataSource =
                                        (From c In LstClientesSinCbu
                                         Group By c.id Into Group
                                         Select DNI = Group.First.nro_documento, Cliente = Group.First.ApeyNom).ToList


                                    Call modFunciones.FuncUtiles.DataGridView2Excel(
                                        "Clientes del NBCH que no tienen un cbu del banco registrado.",
                                        dgvClienteNBCHSinCBU, Nothing, "", "")

                                    bgsProceso.ResetBindings(False)

                                End If
                            End If

                        End If
                    End If
                End If
            End If


            ' Runs outside the confirmation checks, so the export appears even when generation was
            ' declined or blocked.
            If ClientesConSaldoAFavorEnCtaCte.Count <> 0 Then
                dgvArchivoTarjeta.AutoGenerateColumns = True

                dgvArchivoTarjeta.DataSource =
                    (From c In ClientesConSaldoAFavorEnCtaCte
                     Group By c.id Into Group
                     Select DNI = Group.First.nro_documento, Cliente = Group.First.ApeyNom).ToList

                Call modFunciones.FuncUtiles.DataGridView2Excel(
                    "Clientes Con Saldo a Favor En Algún Convenio. " & vbCrLf &
                    "Revisar Cada Caso y de ser necesario Conciliar con Recibos.",
                    dgvArchivoTarjeta, Nothing, "", "")

                bgsProceso.ResetBindings(False)

            End If
        Else
            MessageBox.Show("No existen Registros o No realizó la búsqueda del Convenio", "Atencion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Chooses a report by agreement name. Names not listed here, such as BCO. NACION DIRECTO or
    ''' the card forms, get no report.
    ''' </summary>
    Private Sub MostrarReporteLibroDiario(ByVal convenio As String, Optional ByVal CantidadLineas As Integer = 0)

        If convenio = "BCO CTES DA" Or convenio = "DEBITO DIRECTO BCO CTES" Or convenio = "BCO CTES DA SRL" Or
            convenio = "N.B.CH." Or convenio = "SRL CHACO" Or convenio = "N.B.CH. DD" Then

            Dim rpt_convenio As New FrmConsultaReports
            With rpt_convenio
                Dim rpt_fac As New rptArchivoConvenioConBancos(ClsVariablesSesion.Instancia)
                ' CargarDatos reads the already trimmed lstLibroDiario, so clients with a credit
                ' balance are absent from the report as well.
                rpt_fac.CargarDatos(Cls.lstLibroDiario, convenio, dtpGeneracion.Value, dtpVencBanco.Value, CantidadLineas)
                .ReportViewer1.Report = rpt_fac
                .ReportViewer1.RefreshReport()

                ' Shown without blocking, so the form stays usable while the report is open.
                .Show()

            End With

        ElseIf convenio = ("BCO. NACION INTELIGENTE") Then

            Dim rpt_convenio As New FrmConsultaReports
            With rpt_convenio
                Dim rpt_fac As New rptArchivoConvenioConBancoNacionInteligente(ClsVariablesSesion.Instancia)
                ' This report's CargarDatos takes the line count before the bank date, the reverse
                ' of the other report's argument order.
                rpt_fac.CargarDatos(Cls.lstLibroDiario, convenio, dtpGeneracion.Value, CantidadLineas, dtpVencBanco.Value)
                .ReportViewer1.Report = rpt_fac
                .ReportViewer1.RefreshReport()

                .Show()
            End With

        ElseIf convenio = "11410028" Then
            'MACRO
        End If

    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click

        If MessageBox.Show("¿Esta seguro que desea salir?", "Salir", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs after each rebinding. The totals come from Cls.lstLibroDiario rather than the grid
    ''' rows, and the {0:c} format uses the current culture's currency.
    ''' </summary>
    Private Sub dgvProceso_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgvProceso.DataBindingComplete
        ' Mostramos el Total de todos los Debitos
        lblTotal.Text = String.Format("Total Convenio: {0:c}",
                                      Cls.lstLibroDiario.Sum(Function(l As libro_diario) l.v_Importe))

        lblTotalReg.Text = String.Format("Total Registro: {0}",
                                         Cls.lstLibroDiario.Count)

        ControlErrores()
        Pintar()

        ' Confirm depends on the bound row count, so an empty search cannot be confirmed.
        If dgvProceso.RowCount > 0 Then
            btnConfirmar.Enabled = True
            lblMensaje.Visible = False
        Else
            btnConfirmar.Enabled = False
            lblMensaje.Visible = True
        End If
    End Sub


    ''' <summary>
    ''' Colors rows with missing data. Red marks a zero CBU for the direct-debit agreements, orange
    ''' marks a zero document for N.B.CH., and red marks an empty card number for any form whose
    ''' name contains CREDITO or DEBITO. The first matching rule decides a row's color.
    ''' </summary>
    Private Sub Pintar()
        Dim TipoDeActGerman = ""

        For Each dgr As DataGridViewRow In dgvProceso.Rows
            If (cbxFormaPago.Text = "BCO CTES DA" Or
                cbxFormaPago.Text = "DEBITO DIRECTO BCO CTES" Or
                cbxFormaPago.Text = "BCO. NACION DD" Or
                cbxFormaPago.Text = "N.B.CH. DD") And
                DirectCast(dgr.DataBoundItem, libro_diario).vCbuEntidad = 0 Then

                dgr.DefaultCellStyle.BackColor = Color.Red

            ElseIf cbxFormaPago.Text = "N.B.CH." And dgr.DataBoundItem.vDocumento = 0 Then
                dgr.DefaultCellStyle.BackColor = Color.Orange

            ElseIf (CType(cbxFormaPago.SelectedItem, forma_pago).nombre.ToUpper.Contains("CREDITO") Or
                CType(cbxFormaPago.SelectedItem, forma_pago).nombre.ToUpper.Contains("DEBITO")) _
                And dgr.DataBoundItem.v_PrimerPagoCtaCteComprobante = "" Then

                dgr.DefaultCellStyle.BackColor = Color.Red
            End If

            If CType(cbxFormaPago.SelectedItem, forma_pago).nombre.ToUpper = "BCO. NACION INTELIGENTE" AndAlso
                DirectCast(dgr.DataBoundItem, libro_diario).Entidad.lstEntidadCuenta.Count > 0 AndAlso
                DirectCast(dgr.DataBoundItem, libro_diario).Entidad.lstEntidadCuenta.First.v_cbuBanco <> "011" Then

                TipoDeActGerman = "REE"
            Else
                TipoDeActGerman = "OTRO"
            End If
        Next
    End Sub


    ''' <summary>
    ''' Hides both optional columns, then shows the one that fits the payment form and counts the
    ''' entries missing that data. These counts test for an empty account list, while Pintar tests
    ''' vCbuEntidad, so the count and the red rows can differ.
    ''' </summary>
    Private Sub ControlErrores()
        Dim filatotal As Integer = 0
        colNroTarjeta.Visible = False
        colCliCat.Visible = False
        If (cbxFormaPago.Text = "BCO CTES DA" Or
            cbxFormaPago.Text = "DEBITO DIRECTO BCO CTES" Or
            cbxFormaPago.Text = "BCO. NACION DD") Then

            filatotal = Cls.lstLibroDiario.Where(Function(l As libro_diario) l.Entidad.lstEntidadCuenta.Count = 0).ToList.Count

            LblError2.Visible = filatotal <> 0

            LblError2.Text = "Clientes sin CBU: " & filatotal

        ElseIf cbxFormaPago.Text = "N.B.CH. DD" Then

            filatotal = Cls.lstLibroDiario.Where(Function(l As libro_diario) l.Entidad.lstEntidadCuenta.Count = 0).ToList.Count

            LblError2.Visible = filatotal <> 0

            LblError2.Text = "Clientes sin CBU: " & filatotal

        ElseIf cbxFormaPago.Text = "N.B.CH." Then

            colCliCat.Visible = True

            filatotal = Cls.lstLibroDiario.Where(Function(l As libro_diario) l.vDocumento = 0).ToList.Count

            LblError2.Visible = filatotal <> 0

            LblError2.Text = "Clientes sin Documento: " & filatotal

        ElseIf cbxFormaPago.SelectedItem IsNot Nothing AndAlso (CType(cbxFormaPago.SelectedItem, forma_pago).nombre.ToUpper.Contains("CREDITO") Or
            CType(cbxFormaPago.SelectedItem, forma_pago).nombre.ToUpper.Contains("DEBITO")) Then

            colNroTarjeta.Visible = True

            filatotal = Cls.lstLibroDiario.Where(Function(l As libro_diario) l.v_PrimerPagoCtaCteComprobante = "").ToList.Count

            LblError2.Visible = filatotal <> 0

            LblError2.Text = "Clientes sin Nro. Tarjeta: " & filatotal
        End If
    End Sub

    ''' <summary>
    ''' Escape goes through the same exit confirmation as the Cancel button.
    ''' </summary>
    Private Sub FrmConvenio_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            btnCancelar_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Enter moves focus like Tab. Marking the key handled keeps the control from processing the
    ''' Enter itself.
    ''' </summary>
    Private Sub NavegarConEnter(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Return) Then
            e.Handled = True : SendKeys.Send("{TAB}")
        End If
    End Sub

    Private Sub cbxFormaPago_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cbxFormaPago.KeyPress
        Call NavegarConEnter(sender, e)
    End Sub

    Private Sub btnBuscarProceso_KeyPress(sender As Object, e As KeyPressEventArgs) Handles btnBuscarProceso.KeyPress
        Call NavegarConEnter(sender, e)
    End Sub

    ''' <summary>
    ''' Warns on every weekend value, including values set in code, and does not check whether the
    ''' picker is visible, unlike the check in Confirm.
    ''' </summary>
    Private Sub dtpVencBanco_ValueChanged(sender As Object, e As EventArgs) Handles dtpVencBanco.ValueChanged
        Dim fechavencimientoBanco As Date
        fechavencimientoBanco = dtpVencBanco.Value.Date
        If fechavencimientoBanco.DayOfWeek = DayOfWeek.Sunday OrElse fechavencimientoBanco.DayOfWeek = DayOfWeek.Saturday Then
            MessageBox.Show("Seleccione un dia distinto a Sabado y Domingo", "Atencion", MessageBoxButtons.OK)
        End If
    End Sub

    Private Sub dtpGeneracion_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dtpGeneracion.KeyPress
        Call NavegarConEnter(sender, e)
    End Sub

    Private Sub dtpVencBanco_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dtpVencBanco.KeyPress
        Call NavegarConEnter(sender, e)
    End Sub

    ''' <summary>
    ''' Sets which date and lot controls a payment form needs. The direct-debit account and forms
    ''' named with CREDITO or DEBITO hide the bank date, which also turns off Confirm's weekend
    ''' check.
    ''' </summary>
    Private Sub cbxFormaPago_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxFormaPago.SelectedIndexChanged
        If cbxFormaPago.SelectedItem Is Nothing Then Exit Sub


        ' cuenta_id is compared with the configured account, which defaults to 11410002.
        If CType(cbxFormaPago.SelectedItem, forma_pago).cuenta_id = modEntities.parametro.GetValor("CUENTA_DEBITO_DIRECTO", "11410002", "Identifica la cuenta que se utiliza para registrar el debito directo") Then

            dtpVencBanco.Visible = False
            lblVtoBco.Text = "La fecha de vencimiento bancaria sera la fecha del vencimiento del cliente."

        ElseIf (CType(cbxFormaPago.SelectedItem, forma_pago).nombre.ToUpper.Contains("CREDITO") Or
            CType(cbxFormaPago.SelectedItem, forma_pago).nombre.ToUpper.Contains("DEBITO")) Then

            dtpVencBanco.Visible = False
            lblVtoBco.Text = ""

        Else
            dtpVencBanco.Visible = True
            lblVtoBco.Text = "Vencimiento Banco:"
        End If

        If cbxFormaPago.Text = "BCO. NACION INTELIGENTE" Then
            lblLoteSec.Visible = True
            nudLoteSec.Visible = True
            lblLoteSec.Text = "SEC."
        ElseIf cbxFormaPago.Text = "BCO. NACION DIRECTO" Then
            lblLoteSec.Visible = True
            nudLoteSec.Visible = True
            lblLoteSec.Text = "LOTE"

        ElseIf CType(cbxFormaPago.SelectedItem, forma_pago).cuenta_id = 11410033 Then
            lblLoteSec.Visible = True
            nudLoteSec.Visible = True
            lblLoteSec.Text = "SEC."
        Else
            ' N.B.CH. and SRL CHACO only show the debit option; the lot controls keep whatever
            ' state the previous payment form left.
            If cbxFormaPago.Text = "N.B.CH." OrElse cbxFormaPago.Text = "SRL CHACO" Then
                chkEsDebitoDirecto.Visible = True
            Else
                chkEsDebitoDirecto.Visible = False
                chkEsDebitoDirecto.Checked = False
                lblSegundoVto.Visible = False
                dtpSegundoVto.Visible = False
                lblLoteSec.Visible = False
                nudLoteSec.Visible = False
                lblLoteSec.Text = ""
            End If

        End If
    End Sub

    ''' <summary>
    ''' The second due date is shown only when the debit option is checked for SRL CHACO. It
    ''' defaults to ten days after the bank date, so a Monday bank date gives the Thursday of the
    ''' following week.
    ''' </summary>
    Private Sub chkEsDebitoDirecto_CheckedChanged(sender As Object, e As EventArgs) Handles chkEsDebitoDirecto.CheckedChanged
        Dim MuestraSegundoVto As Boolean
        MuestraSegundoVto = chkEsDebitoDirecto.Visible AndAlso chkEsDebitoDirecto.Checked AndAlso cbxFormaPago.Text = "SRL CHACO"

        lblSegundoVto.Visible = MuestraSegundoVto
        dtpSegundoVto.Visible = MuestraSegundoVto
        If MuestraSegundoVto AndAlso dtpVencBanco.Value > Date.MinValue Then
            dtpSegundoVto.Value = dtpVencBanco.Value.AddDays(10)
        End If

    End Sub

    ''' <summary>
    ''' Enables the edit option for a single selected row. The card-number option appears only when
    ''' the card column is shown and the row has no card number.
    ''' </summary>
    Private Sub cmsModificarCliente_Opening(sender As Object, e As CancelEventArgs) Handles cmsModificarCliente.Opening
        If dgvProceso.SelectedRows.Count = 1 Then
            btnModificarCliente.Enabled = True
            If colNroTarjeta.Visible AndAlso DirectCast(dgvProceso.CurrentRow.DataBoundItem, libro_diario).v_PrimerPagoCtaCteComprobante = "" Then
                btnModificarNroTarjeta.Visible = True
            Else
                btnModificarNroTarjeta.Visible = False
            End If
        End If
    End Sub

    Private Sub btnModificarCliente_Click(sender As Object, e As EventArgs) Handles btnModificarCliente.Click
        If dgvProceso.CurrentRow Is Nothing Then Exit Sub
        ' The client form opens modally, and the search that follows reloads every entry,
        ' including any that a previous Confirm removed.
        Dim frmC As New FrmAsociado(DirectCast(dgvProceso.CurrentRow.DataBoundItem, libro_diario).Entidad.Cliente, ClsVariablesSesion.Instancia)

        frmC.ShowDialog()
        Call btnBuscarProceso_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Stores the chosen entry in Cls.LibroDiario, asks for a new card number and writes it to the
    ''' first payment's CTA CTE record through Cls's connection.
    ''' </summary>
    Private Sub btnModificarNroTarjeta_Click(sender As Object, e As EventArgs) Handles btnModificarNroTarjeta.Click
        If dgvProceso.SelectedRows.Count = 1 Then
            Cls.LibroDiario = DirectCast(dgvProceso.CurrentRow.DataBoundItem, libro_diario)
            Dim frmI As New modFunciones.FrmIngresar("Modificar Nro. de Tarjeta de " & Cls.LibroDiario.vEntidadAyN, "Nuevo Nro.:", Cls.LibroDiario.v_PrimerPagoCtaCteComprobante, "S"c, 0D, True, True)
            If frmI.ShowDialog = DialogResult.OK Then
                ' Checks that the first payment's comprobante is not Nothing; an empty string
                ' still passes, which is the case this option is offered for.
                If (From p As pago In Cls.LibroDiario.Proceso.Factura.lst_Pago Select p.PagoCtaCte.comprobante).First IsNot Nothing Then
                    Cls.LibroDiario.Proceso.Factura.lst_Pago.First.PagoCtaCte.comprobante = frmI.Tag
                    Cls.LibroDiario.Proceso.Factura.lst_Pago.First.PagoCtaCte.Update(Cls.getConn, Nothing)
                    ' Rebinding raises DataBindingComplete, which recolors the row and updates the
                    ' missing-card count.
                    bgsProceso.ResetBindings(False)
                End If
            End If
        End If
    End Sub

    Private Sub cbxPtoVenta_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxPtoVenta.SelectedIndexChanged
        If cbxPtoVenta.SelectedItem IsNot Nothing Then
            With cbxFormaPago
                .DisplayMember = "nombre"
                .ValueMember = "id"
                ' Offers only CTA CTE payment forms linked to the selected sales point. Replacing
                ' the data source fires cbxFormaPago_SelectedIndexChanged, which resets the date and
                ' lot controls.
                .DataSource = modEntities.ClsEnumerados.Instancia.Formas_Pago.FindAll(Function(x) CType(cbxPtoVenta.SelectedItem, pto_vta).hasAdicional("forma_pago", x.id) And x.tipo = "CTA CTE")
            End With
        Else
            With cbxFormaPago
                .DisplayMember = "nombre"
                .ValueMember = "id"
                ' With no sales point, the payment-form list is emptied, so the search cannot read
                ' a cuenta_id.
                .DataSource = Nothing
            End With
        End If
    End Sub

    Private Sub ExcelToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExcelToolStripMenuItem.Click
        ' Exports the grid as currently bound, after any trimming done by Confirm.
        FuncUtiles.DataGridView2Excel(dgvProceso)
    End Sub
End Class
