Imports System.Reflection
Imports Telerik.WinControls.UI

''' <summary>
''' FrmConvenio: la busqueda de cuotas, la grilla y su menu, y la regla del saldo a favor.
''' </summary>
Public Class ConvenioBusquedaTests

    ''' <summary>
    ''' These are forma_pago ids. The CuentaCorriente calls below pass account 11410036 directly and
    ''' find PEHUENCHE invoices there.
    ''' </summary>
    Const PEHUENCHE As Integer = 17, MACRO As Integer = 9, VISA As Integer = 10

    ''' <summary>
    ''' Abre FrmConvenio, elige el convenio y el mes y pulsa Buscar.
    ''' </summary>
    Private Function Buscar(formaPagoId As Integer, fecha As Date) As FrmConvenio
        ' The caller owns the returned form and disposes it with Using. Showing it and searching
        ' run inside SinDialogos, so any dialog raised while loading or searching is closed.
        Dim frm As New FrmConvenio
        Datos.SinDialogos(Sub()
                              frm.Show()
                              frm.cbxFormaPago.SelectedItem = frm.cbxFormaPago.Items.Cast(Of forma_pago).Single(Function(f) f.id = formaPagoId)
                              frm.dtpGeneracion.Value = fecha
                              Datos.Invocar(frm, "btnBuscarProceso_Click", Nothing, Nothing)
                          End Sub)
        Return frm
    End Function

    Private Function Cls(frm As FrmConvenio) As ClsConvenios
        ' The private field "Cls" is read by reflection. If it is renamed, GetField returns
        ' Nothing and GetValue throws NullReferenceException.
        Return frm.GetType.GetField("Cls", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(frm)
    End Function

    Private Function Cuotas(lst As List(Of libro_diario), fac As factura) As List(Of libro_diario)
        ' Matching on nro_factura collects every cuota of the invoice, whatever its number.
        Return lst.FindAll(Function(l) l.comprobante = fac.nro_factura)
    End Function

    ''' <summary>
    ''' Como SinDialogos, pero al dialogo de tipo T le aplica responder (en vez de cerrarlo).
    ''' </summary>
    Private Sub Responder(Of T As Form)(responder As Action(Of T), accion As Action)
        ' Dialogs of type T go to responder; any other dialog is closed.
        Datos.SinDialogos(accion, Sub(f) If TypeOf f Is T Then responder(f) Else f.Close())
    End Sub

    Private Sub ElegirFila(frm As FrmConvenio, fac As factura)
        ' First throws if the invoice has no row in the grid.
        Dim fila = frm.dgvProceso.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, libro_diario).comprobante = fac.nro_factura)
        ' Clearing the selection before setting CurrentCell and selecting the row leaves this row
        ' as the only selected one, which the menu handlers act on.
        frm.dgvProceso.ClearSelection()
        frm.dgvProceso.CurrentCell = fila.Cells(0)
        fila.Selected = True
    End Sub

    <Fact>
    Sub BuscarListaLasCuotasDelConvenioQueVencenHastaFinDeMes()
        Dim ent = Datos.NuevoCliente("BUSCAR", 30100100)
        ' With the search date in April, the test expects cuotas 1 and 2 of these three and not
        ' cuota 3, so the third falls after April 30.
        Dim fac = Datos.NuevaFactura(ent, PEHUENCHE, 100, 3, New Date(2003, 3, 10))
        ' Same client and date but the MACRO convenio, so it must not appear in the PEHUENCHE
        ' search.
        Dim otra = Datos.NuevaFactura(ent, MACRO, 100, 1, New Date(2003, 3, 10))
        Using frm = Buscar(PEHUENCHE, New Date(2003, 4, 15))
            Dim lst = Cls(frm).lstLibroDiario
            Assert.Equal({1, 2}, Cuotas(lst, fac).Select(Function(l) l.cuota))
            Assert.Empty(Cuotas(lst, otra))
            Assert.Equal(String.Format("Total Convenio: {0:c}", lst.Sum(Function(l) l.v_Importe)), frm.lblTotal.Text)
            Assert.Equal("Total Registro: " & lst.Count, frm.lblTotalReg.Text)
            ' Buscar otra vez en la misma ventana rehace los totales.
            Datos.SinDialogos(Sub() Datos.Invocar(frm, "btnBuscarProceso_Click", Nothing, Nothing))
            ' The second search must give the same count again rather than adding to the earlier
            ' one.
            Assert.Equal("Total Registro: " & lst.Count, frm.lblTotalReg.Text)
        End Using
    End Sub

    <Fact>
    Sub BuscarSinCategoriaMarcadaMuestraElError()
        Using frm = Buscar(PEHUENCHE, New Date(2003, 4, 15))
            ' Every category item is unchecked so that the search has no category left to use.
            For Each item In frm.pnlCatCliente.Controls.OfType(Of RadCheckedDropDownList).Single.Items
                item.Checked = False
            Next
            Datos.SinDialogos(Sub() Datos.Invocar(frm, "btnBuscarProceso_Click", Nothing, Nothing))
            Assert.Equal("Debe seleccionar al menos una categoría de cliente.", frm.ErrorProvider1.GetError(frm.btnBuscarProceso))
            ' The list is empty after a search that failed on missing categories.
            Assert.Empty(Cls(frm).lstLibroDiario)
        End Using
    End Sub

    <Fact>
    Sub SinCategoriasConfiguradasBuscaEnTodasYUnaComaDeMasNoImpideAbrir()
        Dim fac = Datos.NuevaFactura(Datos.NuevoCliente("SIN CATEGORIAS", 30800800), PEHUENCHE, 100, 1, New Date(2003, 12, 10))
        Try
            ' Both an empty value and a trailing comma ("1,2,") must still open the form and find
            ' this client's cuota.
            For Each valor In {"", "1,2,"}
                ClsMain.Ejecutar(Nothing, "UPDATE cfg_configuracion SET valor = @p0 WHERE clave = 'CAT_CLIENTE_IDS_GENERACION_ARCHIVO_BANCO'", valor)
                Using frm = Buscar(PEHUENCHE, New Date(2003, 12, 1))
                    Assert.Single(Cuotas(Cls(frm).lstLibroDiario, fac))
                End Using
            Next
        Finally
            ' This restores the usual value even when an assertion fails, so other tests see the
            ' normal configuration.
            ClsMain.Ejecutar(Nothing, "UPDATE cfg_configuracion SET valor = '1,2' WHERE clave = 'CAT_CLIENTE_IDS_GENERACION_ARCHIVO_BANCO'")
        End Try
    End Sub

    <Fact>
    Sub UnPuntoDeVentaSinConveniosBuscaSinCerrarLaVentana()
        ClsMain.Ejecutar(Nothing, "INSERT INTO pto_vta VALUES (2, 2, 'MOSTRADOR', 1, 1, 'forma_pago=99')")
        ' The cached list of points of sale is reloaded so the form sees the new point of sale 2.
        ClsEnumerados.Instancia.lstPtoVtaSucursal = pto_vta.FillListBySucursal(1)
        Try
            Using frm As New FrmConvenio
                Datos.SinDialogos(Sub()
                                      frm.Show()
                                      frm.cbxPtoVenta.SelectedItem = frm.cbxPtoVenta.Items.Cast(Of pto_vta).Single(Function(p) p.id = 2)
                                      Datos.Invocar(frm, "btnBuscarProceso_Click", Nothing, Nothing)
                                  End Sub)
                ' The form is still usable after the search: no forma de pago is selected and the
                ' list is empty.
                Assert.Null(frm.cbxFormaPago.SelectedItem)
                Assert.Empty(Cls(frm).lstLibroDiario)
            End Using
        Finally
            ClsMain.Ejecutar(Nothing, "DELETE FROM pto_vta WHERE id = 2")
            ' Point of sale 2 is deleted and the cache is reloaded again so later tests do not see
            ' it.
            ClsEnumerados.Instancia.lstPtoVtaSucursal = pto_vta.FillListBySucursal(1)
        End Try
    End Sub

    <Fact>
    Sub CuentaCorrienteFiltraPorCategoria()
        ' The fourth argument puts the client in category 2. Filtering by {1} must then exclude
        ' the invoice, and filtering by {2} must include it.
        Dim fac = Datos.NuevaFactura(Datos.NuevoCliente("ADHERENTE", 30200200, "", 2), PEHUENCHE, 100, 1, New Date(2003, 5, 10))
        Dim c As New ClsConvenios
        c.CuentaCorriente(New Date(2003, 5, 31), 11410036, False, New List(Of Integer) From {1})
        Assert.Empty(Cuotas(c.lstLibroDiario, fac))
        c.CuentaCorriente(New Date(2003, 5, 31), 11410036, False, New List(Of Integer) From {2})
        Assert.Single(Cuotas(c.lstLibroDiario, fac))
    End Sub

    <Fact>
    Sub LasCuotasPagadasNoSeListanYLasParcialesMuestranLoQueFalta()
        Dim ent = Datos.NuevoCliente("PAGADOR", 30300300)
        Dim fac = Datos.NuevaFactura(ent, PEHUENCHE, 100, 3, New Date(2003, 6, 10))
        Dim proc = ClsMain.Ejecutar(Nothing, "INSERT INTO proceso (nombre, fechahora) VALUES ('COBRANZA', NOW())")
        ' Cuota 1 pagada, cuota 2 pagada en parte, cuota 3 pagada y revertida.
        For Each m In {(1, 100D, 0D), (2, 40D, 0D), (3, 100D, 0D), (3, 0D, 100D)}
            ClsMain.Ejecutar(Nothing, "INSERT INTO libro_diario (proceso_id, cuenta_id, haber, debe, entidad_id, vencimiento, comprobante, cuota, cuotas) VALUES (@p0, 11410036, @p1, @p2, @p3, '2003-06-10', @p4, @p5, 3)",
                             proc, m.Item2, m.Item3, ent, fac.nro_factura, m.Item1)
        Next
        Dim c As New ClsConvenios
        ' An empty category list (not Nothing) is passed here, and the invoice is still listed.
        c.CuentaCorriente(New Date(2003, 8, 31), 11410036, False, New List(Of Integer))
        Assert.Equal({(2, 60D), (3, 100D)}, Cuotas(c.lstLibroDiario, fac).Select(Function(l) (l.cuota, l.v_Importe)))
    End Sub

    <Fact>
    Sub SaldoAFavorEsMasAcreditadoQueAdeudadoEnLasCuentasDeConvenioHastaLaFecha()
        Dim conSaldo = Datos.NuevoCliente("SALDO", 30400400), enBanco = Datos.NuevoCliente("BANCO", 30400401)
        Dim proc = ClsMain.Ejecutar(Nothing, "INSERT INTO proceso (nombre, fechahora) VALUES ('COBRANZA', NOW())")
        ' Each client owes 100 due on 10 July and has 150 credited on 15 July, but in different
        ' accounts: conSaldo in 11410036 and enBanco in 11210001.
        For Each m In {(conSaldo, 11410036), (enBanco, 11210001)}
            Datos.NuevaFactura(m.Item1, PEHUENCHE, 100, 1, New Date(2003, 7, 10))
            ClsMain.Ejecutar(Nothing, "INSERT INTO libro_diario (proceso_id, cuenta_id, haber, entidad_id, vencimiento) VALUES (@p0, @p1, 150, @p2, '2003-07-15')", proc, m.Item2, m.Item1)
        Next
        ' A throwaway libro_diario is built only to reach the client through Entidad.Cliente.
        Dim cliente = Function(id As Integer) (New libro_diario With {.entidad_id = id}).Entidad.Cliente
        ' On 31 July, 150 credited against 100 owed gives a saldo a favor. On 12 July the credit
        ' of the 15th is not counted yet, and enBanco's credit sits in 11210001, so both of those
        ' checks give False.
        Assert.True(cliente(conSaldo).TieneSaldoAFavorEnCtaCte(New Date(2003, 7, 31), Nothing, Nothing, Date.MinValue))
        Assert.False(cliente(conSaldo).TieneSaldoAFavorEnCtaCte(New Date(2003, 7, 12), Nothing, Nothing, Date.MinValue))
        Assert.False(cliente(enBanco).TieneSaldoAFavorEnCtaCte(New Date(2003, 7, 31), Nothing, Nothing, Date.MinValue))
    End Sub

    <Fact>
    Sub GenerarDejaAfueraYExportaLosClientesConSaldoAFavor()
        Dim conSaldo = Datos.NuevoCliente("CON SALDO", 30500500), sinSaldo = Datos.NuevoCliente("SIN SALDO", 30500501)
        Dim fac = Datos.NuevaFactura(conSaldo, PEHUENCHE, 100, 1, New Date(2003, 9, 10))
        Dim otra = Datos.NuevaFactura(sinSaldo, PEHUENCHE, 100, 1, New Date(2003, 9, 10))
        Dim proc = ClsMain.Ejecutar(Nothing, "INSERT INTO proceso (nombre, fechahora) VALUES ('COBRANZA', NOW())")
        ' A 500 credit against 100 owed gives conSaldo a saldo a favor on the search date.
        ClsMain.Ejecutar(Nothing, "INSERT INTO libro_diario (proceso_id, cuenta_id, haber, entidad_id, vencimiento) VALUES (@p0, 11410036, 500, @p1, '2003-09-01')", proc, conSaldo)
        Using frm = Buscar(PEHUENCHE, New Date(2003, 9, 1))
            ' Confirming removes conSaldo's cuota from the list and lists that client by name in
            ' dgvArchivoTarjeta.
            Datos.SinDialogos(Sub() Datos.Invocar(frm, "btnConfirmar_Click", Nothing, Nothing))
            Assert.Empty(Cuotas(Cls(frm).lstLibroDiario, fac))
            Assert.Single(Cuotas(Cls(frm).lstLibroDiario, otra))
            Dim exportados = frm.dgvArchivoTarjeta.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Cliente").Value)).ToList
            Assert.Contains("CON SALDO", exportados)
            Assert.DoesNotContain("SIN SALDO", exportados)
        End Using
    End Sub

    <Fact>
    Sub ModificarNroDeTarjetaLoGuarda()
        Dim fac = Datos.NuevaFactura(Datos.NuevoCliente("TARJETA", 30600600), VISA, 100, 1, New Date(2003, 10, 10))
        Using frm = Buscar(VISA, New Date(2003, 10, 1))
            ElegirFila(frm, fac)
            ' FrmIngresar gets the new number in its only TextBox and is accepted through its
            ' AcceptButton.
            Responder(Of modFunciones.FrmIngresar)(Sub(f)
                                                      f.Controls.OfType(Of TextBox).Single.Text = "4540123412341234"
                                                      CType(f.AcceptButton, Button).PerformClick()
                                                  End Sub,
                                                  Sub() Datos.Invocar(frm, "btnModificarNroTarjeta_Click", Nothing, Nothing))
        End Using
        ' This is checked after the form is disposed. The number is stored as
        ' pago_ctacte.comprobante, found through pago.factura_id.
        Assert.Equal("4540123412341234", ClsMain.Consultar("SELECT c.comprobante FROM pago_ctacte c JOIN pago p ON p.id = c.pago_id WHERE p.factura_id = @p0", fac.id).Rows(0)(0))
    End Sub

    <Fact>
    Sub ModificarClienteGuardaElCbuYBuscaDeNuevo()
        Dim ent = Datos.NuevoCliente("SIN CBU", 30700700)
        Dim fac = Datos.NuevaFactura(ent, PEHUENCHE, 100, 1, New Date(2003, 11, 10))
        Using frm = Buscar(PEHUENCHE, New Date(2003, 11, 1))
            ElegirFila(frm, fac)
            Responder(Of FrmAsociado)(Sub(f)
                                          ' This relies on the CBU box being the sixth TextBox
                                          ' directly in FrmAsociado's Controls.
                                          f.Controls.OfType(Of TextBox).ElementAt(5).Text = "0110599520000001234567"
                                          CType(f.AcceptButton, Button).PerformClick()
                                      End Sub,
                                      Sub() Datos.Invocar(frm, "btnModificarCliente_Click", Nothing, Nothing))
            ' vCbuEntidad is numeric, so the leading zero of "0110599520000001234567" is lost and
            ' the value is 110599520000001234567.
            Assert.Equal(110599520000001234567D, Cuotas(Cls(frm).lstLibroDiario, fac).Single.vCbuEntidad)
            ' Buscando un mes sin cuotas, el menu que quedo habilitado no hace nada.
            frm.dtpGeneracion.Value = New Date(2001, 1, 1)
            ' Searching January 2001 finds no cuotas. The modify-client handler, still enabled,
            ' must then run without throwing.
            Datos.SinDialogos(Sub() Datos.Invocar(frm, "btnBuscarProceso_Click", Nothing, Nothing))
            Datos.SinDialogos(Sub() Datos.Invocar(frm, "btnModificarCliente_Click", Nothing, Nothing))
        End Using
        ' The stored CBU is text and keeps its leading zero.
        Assert.Equal("0110599520000001234567", ClsMain.Consultar("SELECT cbu FROM entidad_cuenta WHERE entidad_id = @p0", ent).Rows(0)(0))
    End Sub

End Class
