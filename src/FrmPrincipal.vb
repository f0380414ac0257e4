Imports modEntities

''' <summary>
''' Ventana principal: abre FrmConvenio y ejecuta las rendiciones, con sus lineas en tres solapas.
''' </summary>
Public Class FrmPrincipal
    Inherits Form

    ''' <summary>
    ''' One instance holds the three lists the tabs show, and every menu action works on it.
    ''' </summary>
    Private Cls As New ClsRendiciones
    Private dgvBco As New DataGridView
    Private dgvCabal As New DataGridView
    Private dgvTuya As New DataGridView

    Public Sub New()
        Text = "Convenios y rendiciones"
        Size = New Size(1000, 600)
        Dim menu As New MenuStrip
        ' Each click opens a new, non-modal FrmConvenio.
        menu.Items.Add("Convenios", Nothing, Sub() Call New FrmConvenio().Show())
        Dim rendiciones As New ToolStripMenuItem("Rendiciones")
        rendiciones.DropDownItems.Add("Importar", Nothing, Sub() Ejecutar(Sub() Cls.ImportarArchivo()))
        rendiciones.DropDownItems.Add("Importar procesados", Nothing, Sub() Ejecutar(Sub() Cls.ImportarArchivo(True)))
        rendiciones.DropDownItems.Add("Cargar tabla de migración", Nothing, Sub() Ejecutar(AddressOf Cls.CargarTablaMigracion))
        rendiciones.DropDownItems.Add("Procesar", Nothing, Sub() Ejecutar(AddressOf Procesar))
        menu.Items.Add(rendiciones)

        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        ' Each tuple pairs a tab title with the read-only grid it holds.
        For Each par In {Tuple.Create("Bancos", dgvBco), Tuple.Create("Cabal", dgvCabal), Tuple.Create("Tuya NBCH", dgvTuya)}
            par.Item2.Dock = DockStyle.Fill
            par.Item2.ReadOnly = True
            Dim tab As New TabPage(par.Item1)
            tab.Controls.Add(par.Item2)
            tabs.TabPages.Add(tab)
        Next
        Controls.Add(tabs)
        ' The menu is added after the fill-docked tabs, so it is docked first at the top and the
        ' tabs fill the rest.
        Controls.Add(menu)
        MainMenuStrip = menu
    End Sub

    ''' <summary>
    ''' The error is shown, and the grids are rebound whether the action failed or not. ToList hands
    ''' each grid a new copy of its list, so reassigning DataSource shows the current contents.
    ''' </summary>
    Private Sub Ejecutar(accion As Action)
        Try
            accion()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Rendiciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        dgvBco.DataSource = Cls.lstArchivoRespBco.ToList
        dgvCabal.DataSource = Cls.lstArchivoRespTarjetaCabal.ToList
        dgvTuya.DataSource = Cls.lstArchivoRespTarjetaTuyaNBCH.ToList
    End Sub

    ''' <summary>
    ''' Asienta las lineas cargadas en la transaccion de la sesion. Pide confirmar cada fecha y
    ''' cuenta que ya tiene movimientos.
    ''' </summary>
    Private Sub Procesar()
        ' Only confirmed lines are checked, grouped by distinct date and credit account; the Key
        ' fields make Distinct compare by value. Answering anything but Yes to any prompt stops
        ' before anything is posted.
        For Each g In Cls.lstArchivoRespBco.Where(Function(l) l.Confirmado = "SI").Select(Function(l) New With {Key l.FechaRendicion, Key l.CuentaCredito}).Distinct
            If Cls.Arch_procesado(g.FechaRendicion, g.CuentaCredito) AndAlso
                MessageBox.Show(String.Format("La cuenta {0} ya tiene movimientos del {1:dd/MM/yyyy}. ¿Procesar de todos modos?", g.CuentaCredito, g.FechaRendicion),
                                "Procesar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Next
        Dim TotalCobrado As Decimal
        Dim ErroresReversion As String = ""
        ' The transaction is committed only if ProcesarRptaBco returns; on any error it is rolled
        ' back and the exception is rethrown for Ejecutar to show.
        Try
            Cls.ProcesarRptaBco(TotalCobrado, ErroresReversion)
            ClsVariablesSesion.Instancia.TerminarTransaccion(True)
        Catch
            ClsVariablesSesion.Instancia.TerminarTransaccion(False)
            Throw
        End Try
        ' Reversal errors are written to the log only after a successful commit.
        If ErroresReversion <> "" Then Cls.GuardarArchivoLog(ErroresReversion)
        MessageBox.Show(String.Format("Total cobrado: {0:c}", TotalCobrado), "Procesar", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
