Imports modEntities

Namespace Global.modReportes

    ''' <summary>
    ''' Ventana que muestra un reporte.
    ''' </summary>
    Public Class FrmConsultaReports
        Inherits Form

        Friend ReportViewer1 As Telerik.ReportViewer.WinForms.ReportViewer

        Public Sub New()
            Text = "Reporte"
            Size = New Size(900, 500)
            ReportViewer1 = New Telerik.ReportViewer.WinForms.ReportViewer With {.Dock = DockStyle.Fill}
            Controls.Add(ReportViewer1)
        End Sub

    End Class

    ''' <summary>
    ''' Lo que va en el archivo de un convenio con un banco: en el titulo el convenio, las fechas de
    ''' generacion y de vencimiento del banco, las lineas y el total de la lista; en las filas, cada
    ''' cuota.
    ''' </summary>
    Public Class rptArchivoConvenioConBancos
        Inherits Telerik.Reporting.Report

        Private ReadOnly empresa As String

        Public Sub New(sesion As ClsVariablesSesion)
            Name = "rptArchivoConvenioConBancos"
            empresa = sesion.Empresa.nombre
        End Sub

        Public Sub CargarDatos(lst As List(Of libro_diario), convenio As String, fechaGeneracion As Date, fechaVtoBanco As Date, cantidadLineas As Integer)
            DocumentName = String.Format("{0} - Archivo {1} - Generado: {2:dd/MM/yyyy} - Vto. banco: {3:dd/MM/yyyy} - Lineas: {4} - Total: {5:c}",
                                         empresa, convenio, fechaGeneracion, fechaVtoBanco, cantidadLineas, lst.Sum(Function(l) l.v_Importe))
            DataSource = (From l In lst
                          Select New With {.Cliente = l.vEntidadAyN, .Documento = l.vDocumento,
                                           .CBU = If(l.Entidad.lstEntidadCuenta.FirstOrDefault()?.cbu, ""), .Vencimiento = l.vencimiento,
                                           .Importe = l.v_Importe, .Factura = l.comprobante, .Cuota = l.cuota & "/" & l.cuotas}).ToList
        End Sub
    End Class

    ''' <summary>
    ''' El mismo reporte para Banco Nacion debito inteligente, que recibe la cantidad de lineas antes
    ''' que el vencimiento.
    ''' </summary>
    Public Class rptArchivoConvenioConBancoNacionInteligente
        Inherits rptArchivoConvenioConBancos

        Public Sub New(sesion As ClsVariablesSesion)
            MyBase.New(sesion)
            Name = "rptArchivoConvenioConBancoNacionInteligente"
        End Sub

        Public Overloads Sub CargarDatos(lst As List(Of libro_diario), convenio As String, fechaGeneracion As Date, cantidadLineas As Integer, fechaVto As Date)
            MyBase.CargarDatos(lst, convenio, fechaGeneracion, fechaVto, cantidadLineas)
        End Sub
    End Class

End Namespace
